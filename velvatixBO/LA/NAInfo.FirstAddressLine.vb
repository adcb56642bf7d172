Imports velvatix.Helper
Namespace LA
Partial Public Class NAInfo
    ''' <summary>First address line (the company name of the "0000000000" record), read like Address3-6.</summary>
    Public ReadOnly Property Address1() As String
        Get
            Return StrUtilities.VNI2UniCode(_address1)
        End Get
    End Property
End Class
End Namespace
