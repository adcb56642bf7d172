''' <summary>
''' Holds fixed identifier strings as constants so that callers share one spelling.
''' </summary>
Public Class SimpleLookupID
    Public Const AUDIT As String = "AUDIT"
    Public Const RD As String = "RD1.20"
    Public Const AccountType As String = "ACCNTTYPE"
End Class
