Imports Csla.Data

Namespace PCM

Partial Public Class BIVInfo

    ''' <summary>An empty entry: every text field empty.</summary>
    Private Sub New()
        ' Both row constructors call this first. Fields they do not read, namely _wbsCode,
        ' _wbsName and _analW0 to _analW9, therefore stay empty for entries read from budget or
        ' forecast rows.
        _recType = String.Empty : _wbsId = String.Empty : _referenceNo = String.Empty : _descriptn = String.Empty : _apprStatus = String.Empty
        _apprNotes = String.Empty : _apprBy = String.Empty : _convCode = String.Empty : _analB0 = String.Empty : _analB1 = String.Empty
        _analB2 = String.Empty : _analB3 = String.Empty : _analB4 = String.Empty : _analB5 = String.Empty : _analB6 = String.Empty
        _analB7 = String.Empty : _analB8 = String.Empty : _analB9 = String.Empty : _entryBy = String.Empty : _wbsCode = String.Empty
        _wbsName = String.Empty : _analW0 = String.Empty : _analW1 = String.Empty : _analW2 = String.Empty : _analW3 = String.Empty
        _analW4 = String.Empty : _analW5 = String.Empty : _analW6 = String.Empty : _analW7 = String.Empty : _analW8 = String.Empty
        _analW9 = String.Empty
        ' Created here because both row constructors set _period.Text, which needs an existing
        ' object.
        _period = New Helper.SmartPeriod
    End Sub

    ''' <summary>A budget or forecast row (velvatix_WBI_BUDGET / _FORECAST), trimmed as BIV reads it.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Me.New must run first, so that _period exists before its Text is set and the unread
        ' fields are empty.
        Me.New()
        _id = dr.GetInt32("ID")
        ' Trim cuts both ends here, whereas PBKInfo keeps leading spaces.
        _recType = dr.GetString("REC_TYPE").Trim
        _wbsId = dr.GetString("WBS_ID").Trim
        _referenceNo = dr.GetString("REFERENCE_NO").Trim
        _descriptn = dr.GetString("DESCRIPTN").Trim
        _apprStatus = dr.GetString("APPR_STATUS").Trim
        ' The dates and the period are Int32 columns handed to the smart fields' Text.
        _apprDate.Text = dr.GetInt32("APPR_DATE")
        _apprNotes = dr.GetString("APPR_NOTES").Trim
        _apprBy = dr.GetString("APPR_BY").Trim
        _effectiveDate.Text = dr.GetInt32("EFFECTIVE_DATE")
        _period.Text = dr.GetInt32("PERIOD")
        _amount.Text = dr.GetDecimal("AMOUNT")
        _transAmount.Text = dr.GetDecimal("TRANS_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").Trim
        ' The conversion rate is a plain Decimal field, not set through Text.
        _convRate = dr.GetDecimal("CONV_RATE")
        _value1.Text = dr.GetDecimal("VALUE_1")
        _value2.Text = dr.GetDecimal("VALUE_2")
        _value3.Text = dr.GetDecimal("VALUE_3")
        _value4.Text = dr.GetDecimal("VALUE_4")
        _value5.Text = dr.GetDecimal("VALUE_5")
        _analB0 = dr.GetString("ANAL_B0").Trim
        _analB1 = dr.GetString("ANAL_B1").Trim
        _analB2 = dr.GetString("ANAL_B2").Trim
        _analB3 = dr.GetString("ANAL_B3").Trim
        _analB4 = dr.GetString("ANAL_B4").Trim
        _analB5 = dr.GetString("ANAL_B5").Trim
        _analB6 = dr.GetString("ANAL_B6").Trim
        _analB7 = dr.GetString("ANAL_B7").Trim
        _analB8 = dr.GetString("ANAL_B8").Trim
        _analB9 = dr.GetString("ANAL_B9").Trim
        _entryBy = dr.GetString("ENTRY_BY").Trim
        _entryDate.Text = dr.GetInt32("ENTRY_DATE")
    End Sub

    ''' <summary>A forecast row read through LINQ to SQL (PCMDataContext); null columns read as empty or 0.</summary>
    Private Sub New(ByVal row As velvatix_WBI_FORECAST)
        Me.New()
        ' ID is taken without a fallback. The other columns fall back per type: If(x, 0) for the
        ' Integer ones such as the dates and period, and 0D for the decimal ones.
        _id = row.ID
        _recType = If(row.REC_TYPE, String.Empty).Trim
        _wbsId = If(row.WBS_ID, String.Empty).Trim
        _referenceNo = If(row.REFERENCE_NO, String.Empty).Trim
        _descriptn = If(row.DESCRIPTN, String.Empty).Trim
        _apprStatus = If(row.APPR_STATUS, String.Empty).Trim
        _apprDate.Text = If(row.APPR_DATE, 0)
        _apprNotes = If(row.APPR_NOTES, String.Empty).Trim
        _apprBy = If(row.APPR_BY, String.Empty).Trim
        _effectiveDate.Text = If(row.EFFECTIVE_DATE, 0)
        _period.Text = If(row.PERIOD, 0)
        _amount.Text = If(row.AMOUNT, 0D)
        _transAmount.Text = If(row.TRANS_AMOUNT, 0D)
        _convCode = If(row.CONV_CODE, String.Empty).Trim
        _convRate = If(row.CONV_RATE, 0D)
        _value1.Text = If(row.VALUE_1, 0D)
        _value2.Text = If(row.VALUE_2, 0D)
        _value3.Text = If(row.VALUE_3, 0D)
        _value4.Text = If(row.VALUE_4, 0D)
        _value5.Text = If(row.VALUE_5, 0D)
        _analB0 = If(row.ANAL_B0, String.Empty).Trim
        _analB1 = If(row.ANAL_B1, String.Empty).Trim
        _analB2 = If(row.ANAL_B2, String.Empty).Trim
        _analB3 = If(row.ANAL_B3, String.Empty).Trim
        _analB4 = If(row.ANAL_B4, String.Empty).Trim
        _analB5 = If(row.ANAL_B5, String.Empty).Trim
        _analB6 = If(row.ANAL_B6, String.Empty).Trim
        _analB7 = If(row.ANAL_B7, String.Empty).Trim
        _analB8 = If(row.ANAL_B8, String.Empty).Trim
        _analB9 = If(row.ANAL_B9, String.Empty).Trim
        _entryBy = If(row.ENTRY_BY, String.Empty).Trim
        _entryDate.Text = If(row.ENTRY_DATE, 0)
    End Sub

End Class

End Namespace
