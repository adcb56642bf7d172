Partial Public Class CATMAPInfoList

    ''' <summary>True when the schema field's name is a mapped field.</summary>
    Friend Shared Function ContainsCode(ByVal field As BusinessRules.ClassField, Optional ByRef RetInfo As CATMAPInfo = Nothing) As Boolean
        Return ContainsCode(field.FieldName, RetInfo)
    End Function
End Class
