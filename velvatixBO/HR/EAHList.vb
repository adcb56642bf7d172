' Holds a list of EAH records and presents it as a query worksheet with an icon, a storage file
' name, a schema name and two commands. Posting checks every record first and only then saves each
' one in list order, returning their appraisal numbers.
Imports velvatix.Helper
Namespace HR
Public Class EAHList
    Inherits System.Collections.Generic.List(Of velvatix.BO.HR.EAH)
    Implements IQueryWorkSheet

    Public Sub New()
        MyBase.New()
    End Sub

#Region " IQueryWorkSheet Interface "



    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function
    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function

    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "EAH"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "EAHList"
    End Function

    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        ' The worksheet offers only these two commands, in this order.
        Return New String() {"Import", "Post"}
    End Function

    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return GetType(EAH).ToClassSchemaName
    End Function
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Dim zInvalidAry As New List(Of String)
        ' Every record is checked before anything is saved, so one invalid record stops the whole
        ' post and no record is saved.
        For Each x As EAH In Me
            If x.IsValid = False Then
                ' Positions are 1-based: the third record is reported as Appraisal# 3.
                zInvalidAry.Add(String.Format(Helper.SatResourceProxy.ResStr("Appraisal# {0}-{1} is invalid"), Me.IndexOf(x) + 1, x._join))
                zInvalidAry.Add(x.BrokenRulesMsg)
            End If
        Next
        ' All messages are joined by line breaks into a single exception.
        If zInvalidAry.Count > 0 Then Helper.ExceptionThower.Invalid(String.Join(Environment.NewLine, zInvalidAry.ToArray))

        Dim zSavedBO As New List(Of String)
        For Each x As EAH In Me
            ' Each saved record's AppraisalNo is collected and returned as text.
            Dim zInt As Integer = x.Save.AppraisalNo
            zSavedBO.Add(zInt)
        Next
        Return zSavedBO
    End Function

    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

    End Sub

#End Region

End Class
End Namespace
