Namespace CSM

' Record types of service work orders (order, parts, expenses, labour). The audit settings
' (AUDInfo.AudWO, AudWOP, AudWOE, AudWOL) are chosen by these type names.

Public NotInheritable Class WO
    Private Sub New()
    End Sub
End Class

Public NotInheritable Class WOP
    Private Sub New()
    End Sub
End Class

Public NotInheritable Class WOE
    Private Sub New()
    End Sub
End Class

Public NotInheritable Class WOL
    Private Sub New()
    End Sub
End Class

End Namespace
