Imports velvatix.Helper.Context

Namespace HR

Partial Public Class ITV

    ''' <summary>An interview of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' A new interview belongs to the entity that is current when it is constructed.
        _DTB = velvatixContext.CurrentBECode
        ' Every text field starts as an empty string rather than Nothing.
        _ivType = String.Empty : _applyTo = String.Empty : _cddCode = String.Empty : _ivTime = String.Empty : _ivPlace = String.Empty : _interviewer = String.Empty
        _notes = String.Empty : _ivStatus = String.Empty : _summary = String.Empty : _extDesc1 = String.Empty : _extDesc2 = String.Empty : _extDesc3 = String.Empty
        _extDesc4 = String.Empty : _updatedBy = String.Empty
    End Sub

End Class

End Namespace
