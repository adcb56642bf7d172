Imports velvatix.Helper.Context

Namespace RE

Partial Public Class PRO

    ''' <summary>
    ''' The business entity and site are taken when the property is built, and every text field
    ''' starts empty, so a new property can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        ' These are read from the context at this point only, so a property keeps the business
        ' entity and site it was built under even if the context changes later.
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
        ' Each field starts as empty text rather than Nothing. Code that calls Trim on these
        ' fields or compares their text therefore works before any data is loaded. Fields not
        ' listed here keep their declared defaults.
        _dag = String.Empty : _propertyId = String.Empty : _caption = String.Empty
        _market = String.Empty : _propType = String.Empty : _propLocation = String.Empty
        _isPromote = String.Empty : _priceType = String.Empty : _age = String.Empty
        _status = String.Empty : _saleMethod = String.Empty : _branch = String.Empty
        _negotiator = String.Empty : _notes = String.Empty : _street = String.Empty
        _townCity = String.Empty : _countryState = String.Empty : _zipPostcode = String.Empty
        _longLat = String.Empty : _owner = String.Empty : _oLegalRep = String.Empty
        _purchaser = String.Empty : _pLegalRep = String.Empty : _descriptn = String.Empty
        _shortDesc = String.Empty : _built = String.Empty : _plotAreaUnit = String.Empty
        _plotAreaText = String.Empty : _floorAreaUnit = String.Empty : _floorAreaText = String.Empty
        _closedBy = String.Empty : _contrNo = String.Empty : _analP0 = String.Empty
        _analP1 = String.Empty : _analP2 = String.Empty : _analP3 = String.Empty
        _analP4 = String.Empty : _analP5 = String.Empty : _analP6 = String.Empty
        _analP7 = String.Empty : _analP8 = String.Empty : _analP9 = String.Empty
        _extDesc01 = String.Empty : _extDesc02 = String.Empty : _extDesc03 = String.Empty
        _extDesc04 = String.Empty : _extDesc05 = String.Empty : _extDesc06 = String.Empty
        _extDesc07 = String.Empty : _extDesc08 = String.Empty : _extDesc09 = String.Empty
        _extDesc10 = String.Empty : _updatedBy = String.Empty : _locked = String.Empty
    End Sub

End Class

End Namespace
