Imports Csla.Data
Imports System.Data.SqlClient

Namespace EAM

''' <summary>
''' Tasks of one work order: the rows of the order's table with a task number. They are loaded
''' and saved through the order.
''' </summary>
<Serializable()> _
Public Class TSKList
    Inherits BusinessListBase(Of TSKList, TSK)

    Friend _parent As WO = Nothing

    Protected Overrides Function AddNewCore() As Object
        If _parent Is Nothing Then Return MyBase.AddNewCore()
        ' A new task gets the next line number, so it never takes the header's empty task number.
        Dim task As TSK = TSK.NewChildTSK(_parent.WoNum, CStr(Count + 1))
        task._woNum = _parent.WoNum
        Add(task)
        task.CheckRules()
        Return task
    End Function

    Friend Shared Function NewTSKList(ByVal parent As WO) As TSKList
        Return New TSKList(parent)
    End Function

    Friend Shared Function GetTSKList(ByVal dr As SafeDataReader, ByVal parent As WO) As TSKList
        Dim list As New TSKList(parent)
        list.RaiseListChangedEvents = False
        While dr.Read
            list.Add(TSK.GetChildTSK(dr, True))
        End While
        list.RaiseListChangedEvents = True
        Return list
    End Function

    Private Sub New(ByVal parent As WO)
        _parent = parent
        MarkAsChild()
    End Sub

    ''' <summary>
    ''' Removed tasks are deleted first; the others are written with the parent's table suffix
    ''' and order number.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection, ByVal parent As WO)
        RaiseListChangedEvents = False
        For Each task As TSK In DeletedList
            task._DTB = parent._DTB
            task.DeleteSelf(cn)
        Next
        DeletedList.Clear()
        For Each task As TSK In Me
            task._DTB = parent._DTB
            task._woNum = parent.WoNum
            If task.IsNew Then task.Insert(cn, parent) Else task.Update(cn, parent)
        Next
        RaiseListChangedEvents = True
    End Sub

End Class

End Namespace
