Imports velvatix.Helper.Context

Namespace HR

Partial Public Class HRQ

    ''' <summary>A staff requisition of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' The requisition belongs to whichever business entity is current when it is created.
        _DTB = velvatixContext.CurrentBECode
        ' Text fields start empty, never Nothing; even the age range is text. Numeric and date
        ' fields keep their defaults.
        _reqId = String.Empty : _reqNo = String.Empty : _wloId = String.Empty : _wrkLocation = String.Empty : _reqReason1 = String.Empty : _reqReason2 = String.Empty
        _reqReason3 = String.Empty : _reqReason4 = String.Empty : _wrkTime = String.Empty : _ageFrom = String.Empty : _ageTo = String.Empty : _gender = String.Empty
        _education = String.Empty : _skill = String.Empty : _experience = String.Empty : _lang = String.Empty : _it = String.Empty : _extReq1 = String.Empty
        _extReq2 = String.Empty : _extReq3 = String.Empty : _extReq4 = String.Empty : _submitBy = String.Empty : _approvedBy = String.Empty : _updatedBy = String.Empty
        _userData = String.Empty
    End Sub

End Class

End Namespace
