Namespace PO

Partial Public Class ITSInfo

    ''' <summary>Only EmptyITSInfo uses this: every field but the key stays Nothing.</summary>
    Private Sub New()
    End Sub

    ''' <summary>An item-supplier row, trimmed as ITS reads it.</summary>
    Private Sub New(ByVal row As SSRFITS)
        _itemCode = If(row.ITEM_CODE, String.Empty).Trim
        _ranking = If(row.RANKING, String.Empty).Trim
        _lookup = If(row.LOOKUP, String.Empty).Trim
        _updated = If(row.UPDATED, String.Empty).Trim
        _descriptn1 = If(row.DESCRIPTN_1, String.Empty).Trim
        _suppItemCode = If(row.SUPP_ITEM_CODE, String.Empty).Trim
        _leadTime = If(row.LEAD_TIME, String.Empty).Trim
        _purchCost.Text = row.PURCH_COST
        _unitPurch = If(row.UNIT_PURCH, String.Empty).Trim
        _minQty.Text = row.MIN_QTY
        _wholeUnit = If(row.WHOLE_UNIT, String.Empty).Trim
        _supplier = If(row.SUPPLIER, String.Empty).Trim
        _descriptn2 = If(row.DESCRIPTN_2, String.Empty).Trim
    End Sub

End Class

End Namespace
