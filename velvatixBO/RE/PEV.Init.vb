Imports velvatix.Helper.Context

Namespace RE

Partial Public Class PEV

    ''' <summary>
    ''' The business entity and site are taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
        _eventType = String.Empty : _clientId = String.Empty : _propertyId = String.Empty
        _contractId = String.Empty : _location = String.Empty : _assetCode = String.Empty
        _accntCode = String.Empty : _descriptn = String.Empty : _notes = String.Empty
        _ncRe0 = String.Empty : _ncRe1 = String.Empty : _ncRe2 = String.Empty
        _ncRe3 = String.Empty : _ncRe4 = String.Empty : _ncRe5 = String.Empty
        _ncRe6 = String.Empty : _ncRe7 = String.Empty : _ncRe8 = String.Empty
        _ncRe9 = String.Empty : _evDesc1 = String.Empty : _evDesc2 = String.Empty
        _evDesc3 = String.Empty : _evDesc4 = String.Empty : _evDesc5 = String.Empty
        _locked = String.Empty : _lockedBy = String.Empty : _updatedBy = String.Empty
    End Sub

End Class

End Namespace
