Imports Csla.Data
Namespace HR

Partial Public Class ALWInfo

    ''' <summary>
    ''' Empty constructor; the reader constructor below does not chain to it.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as ALW.Fetch.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Every string column is trimmed at the end only, and integer dates go to the Text of
        ' their smart fields.
        _ctrNo = dr.GetString("CTR_NO").TrimEnd
        _allowanceCode = dr.GetString("ALLOWANCE_CODE").TrimEnd
        _lookup = dr.GetString("LOOKUP").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _suspend = dr.GetString("SUSPEND").TrimEnd
        _submitDate.Text = dr.GetInt32("SUBMIT_DATE")
        _applyDate.Text = dr.GetInt32("APPLY_DATE")
        _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
        ' The five decimal allowance values are stored through Text, not through Float as ADHInfo
        ' does for its amounts.
        _alwValue1.Text = dr.GetDecimal("ALW_VALUE1")
        _alwValue2.Text = dr.GetDecimal("ALW_VALUE2")
        _alwValue3.Text = dr.GetDecimal("ALW_VALUE3")
        _alwValue4.Text = dr.GetDecimal("ALW_VALUE4")
        _alwValue5.Text = dr.GetDecimal("ALW_VALUE5")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
    End Sub

End Class

End Namespace
