Namespace PS
    ''' <summary>Where a vocabulary term of TranslationInfo comes from.</summary>
    Public Enum TranslationType
        UserTranslation
        Resource
        DataField
        Code
    End Enum
End Namespace
