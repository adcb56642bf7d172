Imports Csla.Data
Namespace HR

Partial Public Class INSInfo

    ''' <summary>
    ''' Private, so instances can only be created from inside the class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as INS.FetchObject.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Reads one row. SafeDataReader returns an empty string or zero for a null column, so the
        ' Trim calls below do not meet Nothing.
        _lineNo = dr.GetInt32("LINE_NO")
        ' Only trailing spaces are cut here, so leading spaces in the registration number are
        ' kept, unlike the fully trimmed text columns.
        _insRegNo = dr.GetString("INS_REG_NO").TrimEnd
        _insType = dr.GetString("INS_TYPE").Trim
        _insStatus = dr.GetString("INS_STATUS").Trim
        ' Date columns are stored as integers and are assigned through the Text of their date
        ' fields.
        _issuedDate.Text = dr.GetInt32("ISSUED_DATE")
        _issuedBy = dr.GetString("ISSUED_BY").Trim
        _startDate.Text = dr.GetInt32("START_DATE")
        _expiryDate.Text = dr.GetInt32("EXPIRY_DATE")
        _receivingDate.Text = dr.GetInt32("RECEIVING_DATE")
        _returnDate.Text = dr.GetInt32("RETURN_DATE")
        _emplCode = dr.GetString("EMPL_CODE").Trim
        ' The percentage and extra value columns are decimals, also assigned through Text.
        _empPercent.Text = dr.GetDecimal("EMP_PERCENT")
        _comPercent.Text = dr.GetDecimal("COM_PERCENT")
        _hospital = dr.GetString("HOSPITAL").Trim
        _notes = dr.GetString("NOTES").Trim
        _extValue1.Text = dr.GetDecimal("EXT_VALUE1")
        _extValue2.Text = dr.GetDecimal("EXT_VALUE2")
        _extValue3.Text = dr.GetDecimal("EXT_VALUE3")
        _extValue4.Text = dr.GetDecimal("EXT_VALUE4")
        _extValue5.Text = dr.GetDecimal("EXT_VALUE5")
        _extDesc1 = dr.GetString("EXT_DESC1").Trim
        _extDesc2 = dr.GetString("EXT_DESC2").Trim
        _extDesc3 = dr.GetString("EXT_DESC3").Trim
        _extDesc4 = dr.GetString("EXT_DESC4").Trim
        _extDesc5 = dr.GetString("EXT_DESC5").Trim
        _extDate1.Text = dr.GetInt32("EXT_DATE1")
        _extDate2.Text = dr.GetInt32("EXT_DATE2")
        _extDate3.Text = dr.GetInt32("EXT_DATE3")
        _extDate4.Text = dr.GetInt32("EXT_DATE4")
        _extDate5.Text = dr.GetInt32("EXT_DATE5")
        ' UPDATED is kept as a plain integer, not assigned through Text like the other integer
        ' columns.
        _updated = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").Trim
    End Sub

End Class

End Namespace
