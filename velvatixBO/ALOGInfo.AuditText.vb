Imports velvatix.Helper

Partial Public Class ALOGInfo

    ''' <summary>The audit data as readable text: the message of a logged note (&lt;Audit log="..."/&gt;),
    ''' else the stored XML, expanded when it was stored compressed.</summary>
    Public Function AuditDataAsString() As String
        Dim s As String = If(_auditData, String.Empty)
        If Compressor.IsCompressedString(s) Then s = Compressor.Decompress(s)
        Try
            Dim x As XElement = XElement.Parse(s)
            If x.Name.LocalName = "Audit" AndAlso x.@log IsNot Nothing Then Return x.@log
        Catch ex As Exception
        End Try
        Return s
    End Function
End Class
