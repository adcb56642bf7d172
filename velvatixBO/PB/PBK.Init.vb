Namespace PB

Partial Public Class PBK

    ''' <summary>A blank page of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode
        _pbCode = String.Empty : _pageNo = String.Empty : _descriptn = String.Empty
        _selection1 = String.Empty : _code1 = String.Empty : _selection2 = String.Empty : _code2 = String.Empty
        _selection3 = String.Empty : _code3 = String.Empty : _lookup = String.Empty : _rangeOf = String.Empty
        _suspend = String.Empty : _approvedBy = String.Empty : _updatedBy = String.Empty
    End Sub

End Class

End Namespace
