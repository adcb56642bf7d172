Imports velvatix.Helper

Namespace EAM

''' <summary>Work orders built by an import, checked and saved together.</summary>
Public Class WOList
    Inherits List(Of WO)

    ''' <summary>
    ''' Every order is checked before any is saved; one message lists all invalid orders. Returns
    ''' the saved order numbers in list order.
    ''' </summary>
    Public Function PostRevision() As List(Of String)
        Dim invalid As New List(Of String)
        For Each x As WO In Me
            If Not x.IsValid Then
                invalid.Add(String.Format(SatResourceProxy.ResStr("WO# {0}-{1} is invalid"), IndexOf(x) + 1, x._join))
                invalid.Add(x.BrokenRulesMsg)
            End If
        Next
        If invalid.Count > 0 Then ExceptionThower.Invalid(String.Join(Environment.NewLine, invalid.ToArray))
        Dim saved As New List(Of String)
        For Each x As WO In Me
            saved.Add(x.Save.WoNum)
        Next
        Return saved
    End Function

End Class

End Namespace
