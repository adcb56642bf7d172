' Holds editable ADH objects for a worksheet that offers Import and Post, and posts them in two
' passes. PostRevision first checks every item and throws one combined message if any is invalid,
' so nothing is saved in that case. Otherwise it saves each item in order and returns the saved
' advance numbers.
Imports velvatix.Helper
Namespace HR
Public Class ADHList
    Inherits List(Of ADH)
    Implements IQueryWorkSheet
#Region " IQueryWorkSheet "

    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return velvatix.Helper.Action.CommandOf(shortcut)
    End Function
    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "ADH"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "ADHList"
    End Function
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Return New String() {"Import", "Post"}
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return GetType(ADH).ToClassSchemaName
    End Function

    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Dim errors As New List(Of String)()
        For Each itm As ADH In Me
            If Not itm.IsValid Then
                ' Items are numbered from 1 by their list position, followed by _join, and the
                ' broken-rule text is added as the next line.
                errors.Add(String.Format(SatResourceProxy.ResStr("Advance# {0}-{1} is invalid"), IndexOf(itm) + 1, itm._join))
                errors.Add(itm.BrokenRulesMsg())
            End If
        Next
        If errors.Count > 0 Then ExceptionThower.Invalid(String.Join(Environment.NewLine, errors.ToArray()))

        Dim res As New List(Of String)()
        ' An exception from Save stops the loop, and the items before it stay saved.
        For i As Integer = 0 To Count - 1
            ' The number is read from the object Save returns, because CSLA returns a new
            ' instance; that instance replaces the one held in the list.
            Dim saved As ADH = Me(i).Save()
            Me(i) = saved
            Dim advNo As String = saved.AdvNo
            res.Add(advNo)
        Next
        Return res
    End Function
    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub

#End Region

End Class
End Namespace
