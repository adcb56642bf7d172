Namespace TM

Partial Public Class TMDInfo

    ''' <summary>
    ''' The source rows of the transfer: the linked query run on the source entity and ledger, with
    ''' the given filters (by field code) added when there are any.
    ''' </summary>
    Public Function GetMyInterfaceable(ByVal pFilters As Dictionary(Of String, String)) As DataTable
        Dim qd As velvatix.BO.SQLBuilder.QD = MyQD()
        If qd Is Nothing Then Return New DataTable
        If pFilters IsNot Nothing AndAlso pFilters.Count > 0 Then qd.AddFilterDictionary(pFilters)
        Return qd.Extract(_sourceDTB, _sourceLDG)
    End Function

End Class

End Namespace
