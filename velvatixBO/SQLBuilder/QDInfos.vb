' Builds the list of saved queries offered to the current user and exposes it as a query
' worksheet. GetQDInfos filters the shared query list into a new instance, and EmptyQDInfos
' returns one with no entries. The remaining interface members return fixed names and icons and a
' single "Extract" command, and hand shortcut resolution to Action.
Imports Csla
Imports velvatix.Helper

Namespace SQLBuilder
Public Class QDInfos
    Inherits List(Of QDinfo)
    Implements velvatix.BO.IQueryWorkSheet

    Public Shared Function GetQDInfos() As QDInfos
        Dim col = New QDInfos
        ' Queries whose code begins with the current user code plus a hyphen are left out. For
        ' user code "ABC", a query coded "ABC-01" is excluded and "ABD-01" is kept.
        Dim subList = From s In QDInfoList.GetQDInfoList Where Not s.Code.StartsWith(velvatix.Helper.Context.velvatixContext.CurrentUserCode & "-")
        col.AddRange(subList)
        Return col
    End Function
    Public Shared Function EmptyQDInfos() As QDInfos
        Dim col = New QDInfos
        Return col
    End Function

    Public Function myFullName() As String Implements velvatix.BO.IQueryWorkSheet.myFullName
        ' The name reported is that of QDInfoList, not of this collection type.
        Return GetType(QDInfoList).ToString
    End Function

    Public Function IsolatedFileName() As String Implements velvatix.BO.IQueryWorkSheet.IsolatedFileName
        Return "QDRUI"
    End Function

    Public Function IconName() As String Implements velvatix.BO.IQueryWorkSheet.IconName
        Return "QDUI"
    End Function

    Public Function ExtendedDescriptn() As String Implements velvatix.BO.IQueryWorkSheet.ExtendedDescriptn
        Return "Available Queries"
    End Function

    Public Function PostRevision(Optional zPost As Boolean = False) Implements velvatix.BO.IQueryWorkSheet.PostRevision
        Return 0
    End Function

    Public Sub UnlockAll() Implements velvatix.BO.IQueryWorkSheet.UnlockAll
    End Sub

    Public Function myCommands() As String() Implements velvatix.BO.IQueryWorkSheet.myCommands
        Return {"Extract"}
    End Function

    Public Function CommandOf(shortcut As String) As String Implements velvatix.BO.IQueryWorkSheet.CommandOf
        ' Shortcut-to-command mapping comes entirely from Action, so this list adds no mappings of
        ' its own.
        Return Action.CommandOf(shortcut)
    End Function

End Class
End Namespace
