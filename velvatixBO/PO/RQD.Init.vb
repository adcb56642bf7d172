Namespace PO

Partial Public Class RQD

    ''' <summary>A blank object of the current business entity: every text field empty.</summary>
    Private Sub New()
        _DTB = Helper.Context.velvatixContext.CurrentBECode : _rfqNo = String.Empty : _itemNo = String.Empty : _itemCode = String.Empty : _partNo = String.Empty
        _itemDesc = String.Empty : _itemNotes = String.Empty : _prUnit = String.Empty : _convCode = String.Empty : _updatedBy = String.Empty
        AddHandler Me.PropertyChanged, AddressOf Prd_PropertyChanged
    End Sub

End Class

End Namespace
