Namespace HR
    ''' <summary>The query-worksheet contract under the name the HR lists implement it by.</summary>
    Public Interface IPOWorksheet
        Inherits IQueryWorkSheet
    End Interface
End Namespace
