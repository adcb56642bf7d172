Imports Csla.Data
Imports System.Data.SqlClient

Namespace EAM

''' <summary>
''' Actual tool lines of one work order, loaded and saved through that order.
''' </summary>
<Serializable()> _
Public Class WATList
    Inherits BusinessListBase(Of WATList, WAT)

    ''' <summary>
    ''' Only the constructor sets this. Nothing makes AddNewCore fall back to the base list
    ''' behaviour.
    ''' </summary>
    Friend _parent As WO = Nothing

    Protected Overrides Function AddNewCore() As Object
        If _parent Is Nothing Then Return MyBase.AddNewCore()
        Dim line As WAT = WAT.NewChildWAT()
        ' Update sets the number again on save, so a line added before the order has its final
        ' number is still written under that number.
        line._woNum = _parent.WoNum
        Add(line)
        ' Checking rules at once lets a bound grid show what the blank line still lacks.
        line.CheckRules()
        Return line
    End Function

    Friend Shared Function NewWATList(ByVal parent As WO) As WATList
        Return New WATList(parent)
    End Function

    Friend Shared Function GetWATs(ByVal dr As SafeDataReader, ByVal parent As WO) As WATList
        Dim list As New WATList(parent)
        ' No change events are raised until every row is in the list.
        list.RaiseListChangedEvents = False
        While dr.Read
            list.Add(WAT.GetChildWAT(dr, True))
        End While
        list.RaiseListChangedEvents = True
        Return list
    End Function

    Private Sub New(ByVal parent As WO)
        _parent = parent
        MarkAsChild()
    End Sub

    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As WO)
        RaiseListChangedEvents = False
        ' Removed lines are deleted before any write, then cleared, so a repeated save does not
        ' send their deletes again.
        For Each line As WAT In DeletedList
            line._DTB = parent._DTB
            line.DeleteSelf(cn)
        Next
        DeletedList.Clear()
        For Each line As WAT In Me
            line._DTB = parent._DTB
            line._woNum = parent.WoNum
            ' IsNew decides between Insert and Update for each remaining line.
            If line.IsNew Then line.Insert(cn) Else line.Update(cn)
        Next
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
