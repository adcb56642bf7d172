Imports velvatix.Helper.Context

Namespace RE

Partial Public Class CTR

    ''' <summary>
    ''' The business entity and site are taken when the contract is built, and every text field
    ''' starts empty, so a new contract can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
        _contractId = String.Empty : _title = String.Empty : _clientId = String.Empty
        _propertyId = String.Empty : _emplId = String.Empty : _signedBy = String.Empty
        _dag = String.Empty : _taxRate = String.Empty : _convCode = String.Empty
        _paymtTerms = String.Empty : _paymtDesc = String.Empty : _contrTemplate = String.Empty
        _notes = String.Empty : _analO0 = String.Empty : _analO1 = String.Empty
        _analO2 = String.Empty : _analO3 = String.Empty : _analO4 = String.Empty
        _analO5 = String.Empty : _analO6 = String.Empty : _analO7 = String.Empty
        _analO8 = String.Empty : _analO9 = String.Empty : _extDesc01 = String.Empty
        _extDesc02 = String.Empty : _extDesc03 = String.Empty : _extDesc04 = String.Empty
        _extDesc05 = String.Empty : _extDesc06 = String.Empty : _extDesc07 = String.Empty
        _extDesc08 = String.Empty : _extDesc09 = String.Empty : _extDesc10 = String.Empty
        _updatedBy = String.Empty
    End Sub

End Class

End Namespace
