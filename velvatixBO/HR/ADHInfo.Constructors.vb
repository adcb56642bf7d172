Imports Csla.Data
Imports velvatix.Helper

Namespace HR

Partial Public Class ADHInfo

    ''' <summary>
    ''' The parameterless constructor only creates _period, so every instance starts with a
    ''' SmartPeriod object to hold its period.
    ''' </summary>
    Private Sub New()
        _period = New SmartPeriod
    End Sub

    ''' <summary>Same columns and trimming as ADH.DataPortal_Fetch.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Chaining to New() must come first: without it _period is Nothing, and setting its Text
        ' from the PERIOD column fails.
        Me.New()
        ' Text columns drop trailing padding with TrimEnd but keep leading spaces, so a padded
        ' 'A01   ' is stored as 'A01'.
        _advNo = dr.GetString("ADV_NO").TrimEnd
        ' Integer date columns, and later UPDATED, are passed to the Text property of their smart
        ' fields rather than stored as raw integers.
        _advDate.Text = dr.GetInt32("ADV_DATE")
        _period.Text = dr.GetInt32("PERIOD")
        _emplCode = dr.GetString("EMPL_CODE").TrimEnd
        _receivedBy = dr.GetString("RECEIVED_BY").TrimEnd
        _purpose = dr.GetString("PURPOSE").TrimEnd
        _approvedBy = dr.GetString("APPROVED_BY").TrimEnd
        _approvedDate.Text = dr.GetInt32("APPROVED_DATE")
        _submitBy = dr.GetString("SUBMIT_BY").TrimEnd
        _submitDate.Text = dr.GetInt32("SUBMIT_DATE")
        _verifiedBy = dr.GetString("VERIFIED_BY").TrimEnd
        _verifiedDate.Text = dr.GetInt32("VERIFIED_DATE")
        ' Money and value columns are read as Decimal and stored through the Float property.
        _txnAmount.Float = dr.GetDecimal("TXN_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").TrimEnd
        _value1.Float = dr.GetDecimal("VALUE1")
        _value2.Float = dr.GetDecimal("VALUE2")
        _value3.Float = dr.GetDecimal("VALUE3")
        _value4.Float = dr.GetDecimal("VALUE4")
        _value5.Float = dr.GetDecimal("VALUE5")
        _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd
        _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd
        _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd
        _advStatus = dr.GetString("ADV_STATUS").TrimEnd
        _flag1 = dr.GetString("FLAG1").TrimEnd
        _flag2 = dr.GetString("FLAG2").TrimEnd
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
    End Sub

End Class

End Namespace
