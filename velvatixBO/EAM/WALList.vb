Imports Csla.Data
Imports System.Data.SqlClient

Namespace EAM

''' <summary>
''' Actual labour lines of one work order, loaded and saved through that order.
''' </summary>
<Serializable()> _
Public Class WALList
    Inherits BusinessListBase(Of WALList, WAL)

    ''' <summary>
    ''' Only the constructor sets this. When it is Nothing, AddNewCore uses the base list behaviour
    ''' instead of building a WAL line.
    ''' </summary>
    Friend _parent As WO = Nothing

    Protected Overrides Function AddNewCore() As Object
        If _parent Is Nothing Then Return MyBase.AddNewCore()
        Dim line As WAL = WAL.NewChildWAL()
        ' The new line takes the order's current number here, and Update copies the number again
        ' on save, so a later change to the order's number still reaches every line.
        line._woNum = _parent.WoNum
        Add(line)
        ' Rules are checked right after Add, so a bound grid shows the broken rules of the new,
        ' empty line.
        line.CheckRules()
        Return line
    End Function

    Friend Shared Function NewWALList(ByVal parent As WO) As WALList
        Return New WALList(parent)
    End Function

    Friend Shared Function GetWALs(ByVal dr As SafeDataReader, ByVal parent As WO) As WALList
        Dim list As New WALList(parent)
        ' Change events stay off while rows are added in bulk.
        list.RaiseListChangedEvents = False
        While dr.Read
            list.Add(WAL.GetChildWAL(dr, True))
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
        ' Deleted lines are written first. The list is then cleared, so the next save does not
        ' send them again.
        For Each line As WAL In DeletedList
            line._DTB = parent._DTB
            line.DeleteSelf(cn)
        Next
        DeletedList.Clear()
        For Each line As WAL In Me
            line._DTB = parent._DTB
            line._woNum = parent.WoNum
            If line.IsNew Then line.Insert(cn) Else line.Update(cn)
        Next
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
