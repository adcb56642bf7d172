' Holds Reference and TransType values, both empty strings until set.
Namespace DM
Public Class DQ_ParamsBag
    Public Reference As String
    Public TransType As String

    Public Sub New()
        Reference = String.Empty
        TransType = String.Empty
    End Sub
End Class
End Namespace
