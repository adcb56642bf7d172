Namespace PO

Partial Public Class PRD

    ''' <summary>A blank object of the current business entity: every text field empty.</summary>
    Private Sub New()
        ' _DTB captures the business entity at construction, so every later command on this object
        ' uses that entity's table even if the context changes.
        _join = String.Empty : _DTB = Helper.Context.velvatixContext.CurrentBECode : _prNo = String.Empty : _itemNo = String.Empty : _itemCode = String.Empty
        _partNo = String.Empty : _itemDesc = String.Empty : _itemNotes = String.Empty : _prUnit = String.Empty : _convCode = String.Empty
        _ncPr0 = String.Empty : _ncPr1 = String.Empty : _ncPr2 = String.Empty : _ncPr3 = String.Empty : _ncPr4 = String.Empty
        _ncPr5 = String.Empty : _ncPr6 = String.Empty : _ncPr7 = String.Empty : _ncPr8 = String.Empty : _ncPr9 = String.Empty
        _updatedBy = String.Empty
        ' Attaching the handler here makes later edits recalculate the amounts. Deserialized
        ' copies reattach it in OnDeserialized.
        AddHandler Me.PropertyChanged, AddressOf Prd_PropertyChanged
    End Sub

End Class

End Namespace
