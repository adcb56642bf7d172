Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class LBO

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _laborCode = String.Empty : _descriptn = String.Empty : _craft = String.Empty
        _labType = String.Empty : _outSide = String.Empty : _calCode = String.Empty
        _address1 = String.Empty : _address2 = String.Empty : _address3 = String.Empty
        _homePhone = String.Empty : _workPhone = String.Empty : _cellPhone = String.Empty
        _email = String.Empty : _emplCode = String.Empty : _supervisor = String.Empty
        _contactCode = String.Empty : _vendor = String.Empty : _workLoc = String.Empty
        _storeLoc = String.Empty : _suspend = String.Empty : _skills = String.Empty
        _labExtDesc1 = String.Empty : _labExtDesc2 = String.Empty : _updatedBy = String.Empty
    End Sub

End Class

End Namespace
