Imports velvatix.Helper.Context

Namespace HR

Partial Public Class EHR

    ''' <summary>A health record of the current business entity and site: every text field empty.</summary>
    Private Sub New()
        ' _DTB and _SITE are fixed when the object is built, and DataPortal_Fetch,
        ' DataPortal_Insert and DataPortal_Delete all filter by _DTB, so the object keeps working
        ' against the business entity that was current at construction.
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
        ' Fields start as empty strings rather than Nothing because every setter calls Equals on
        ' the stored field.
        _emplCode = String.Empty : _doctorName = String.Empty : _doctorContact = String.Empty : _thoraxAspiration = String.Empty : _thoraxExhale = String.Empty : _thoraxAverage = String.Empty
        _bloodGroup = String.Empty : _bloodPressure = String.Empty : _tensionOfPulse = String.Empty : _heart = String.Empty : _opticLeftEye = String.Empty : _opticRightEye = String.Empty
        _lung = String.Empty : _digest = String.Empty : _nervous = String.Empty : _reproduction = String.Empty : _urethra = String.Empty : _dermal = String.Empty
        _ear = String.Empty : _nose = String.Empty : _throat = String.Empty : _tooth = String.Empty : _disability = String.Empty : _allergy = String.Empty
        _notes = String.Empty : _updatedBy = String.Empty
    End Sub

End Class

End Namespace
