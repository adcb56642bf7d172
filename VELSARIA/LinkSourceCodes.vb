Imports System.ComponentModel

''' <summary>Design-time choices of QueryLink.LinkSourceCode: the link source codes a user can pick.</summary>
Public Class LinkSourceCodes
    Inherits StringConverter

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Return New StandardValuesCollection((From i In velvatix.BO.LinkSources.LinkCode.GetMyConstInfos Select i.Code).ToArray)
    End Function
End Class
