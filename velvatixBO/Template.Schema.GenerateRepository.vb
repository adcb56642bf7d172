Namespace BusinessRules
    Partial Friend Class ClassSchema(Of T)
        ''' <summary>Loads the class's field list from its schema (once, on first use) and tells
        ''' whether it has fields.</summary>
        Public Shared Function GenerateRepository() As Boolean
            Return _fieldList IsNot Nothing AndAlso _fieldList.Count > 0
        End Function
    End Class
End Namespace
