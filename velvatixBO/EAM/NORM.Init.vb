Imports velvatix.Helper.Context

Namespace EAM

Partial Public Class NORM

    ''' <summary>
    ''' The business entity is taken when the object is built, and every text field starts
    ''' empty, so a new one can be edited and saved at once.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _equNo = String.Empty : _location = String.Empty : _itemCode = String.Empty
        _suspend = String.Empty : _notes = String.Empty : _updatedBy = String.Empty
    End Sub

End Class

End Namespace
