Imports velvatix.BO.SQLBuilder

Namespace Mail
    Partial Public Class MCDInfo
        ''' <summary>
        ''' The rows of the profile's query, its filters filled from QDParams; Nothing when the
        ''' query cannot be loaded.
        ''' </summary>
        Private Function GetReceipientsDT(ByVal QDParams As Dictionary(Of String, String)) As DataTable
            Dim q As QD = LinkedQD()
            If q Is Nothing Then Return Nothing
            q = q.Clone
            q.DecorateFilters(QDParams)
            Return q.Extract()
        End Function
    End Class
End Namespace
