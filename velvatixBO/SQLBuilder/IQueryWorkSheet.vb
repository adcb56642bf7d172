Namespace SQLBuilder

    ''' <summary>The query worksheet as named from SQLBuilder: the same as velvatix.BO.IQueryWorkSheet.</summary>
    Public Interface IQueryWorkSheet
        Inherits velvatix.BO.IQueryWorkSheet
    End Interface

End Namespace
