Namespace PO

Partial Public Class ITS

    ''' <summary>A blank object of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode : _itemCode = String.Empty : _ranking = String.Empty : _lookup = String.Empty : _updated = String.Empty
        _descriptn1 = String.Empty : _suppItemCode = String.Empty : _unitPurch = String.Empty : _wholeUnit = String.Empty : _supplier = String.Empty
        _descriptn2 = String.Empty
    End Sub

End Class

End Namespace
