' Defines two-character status codes as string constants, so leading zeros such as "00" and "05"
' are kept.
Namespace PI
Public Class MovStatus

    Public Const WaitReport As String = "00"
    Public Const WaitReport_Allocatable As String = "05"
    Public Const Allocatable As String = "85"
    Public Const Allocated As String = "80"
    Public Const Complete As String = "80"

End Class
End Namespace
