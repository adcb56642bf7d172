Imports Csla.Data

Namespace PCM

Partial Public Class CMMInfo

    ''' <summary>Only EmptyCMMInfo uses this: every field keeps its type default.</summary>
    Private Sub New()
    End Sub

    ''' <summary>A commitment row (velvatix_WBI_COMMITMENT), trimmed as CMM reads it.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' The period is created here so that it exists before its Text is filled from the PERIOD
        ' column further down.
        _period = New Helper.SmartPeriod
        ' Every text column is trimmed, so padded values come back without trailing spaces, while
        ' numeric columns are kept as read.
        _poNo = dr.GetString("PO_NO").Trim
        _poLine = dr.GetInt32("PO_LINE")
        _wbsId = dr.GetString("WBS_ID").Trim
        ' Dates are stored as integers and are passed to Text, so each number is converted to text
        ' before the date parses it.
        _transDate.Text = dr.GetInt32("TRANS_DATE")
        _period.Text = dr.GetInt32("PERIOD")
        _descriptn = dr.GetString("DESCRIPTN").Trim
        _apprStatus = dr.GetString("APPR_STATUS").Trim
        _apprDate.Text = dr.GetInt32("APPR_DATE")
        _apprNotes = dr.GetString("APPR_NOTES").Trim
        _apprBy = dr.GetString("APPR_BY").Trim
        ' Amounts go in as read, with no currency rounding on load.
        _amount.Text = dr.GetDecimal("AMOUNT")
        _transAmount.Text = dr.GetDecimal("TRANS_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").Trim
        ' The rate keeps its stored sign, whereas FCV's ConvRate always holds the absolute value.
        _convRate = dr.GetDecimal("CONV_RATE")
        _value1.Text = dr.GetDecimal("VALUE_1")
        _value2.Text = dr.GetDecimal("VALUE_2")
        _value3.Text = dr.GetDecimal("VALUE_3")
        _value4.Text = dr.GetDecimal("VALUE_4")
        _value5.Text = dr.GetDecimal("VALUE_5")
        _analN0 = dr.GetString("ANAL_N0").Trim
        _analN1 = dr.GetString("ANAL_N1").Trim
        _analN2 = dr.GetString("ANAL_N2").Trim
        _analN3 = dr.GetString("ANAL_N3").Trim
        _analN4 = dr.GetString("ANAL_N4").Trim
        _analN5 = dr.GetString("ANAL_N5").Trim
        _analN6 = dr.GetString("ANAL_N6").Trim
        _analN7 = dr.GetString("ANAL_N7").Trim
        _analN8 = dr.GetString("ANAL_N8").Trim
        _analN9 = dr.GetString("ANAL_N9").Trim
        _entryBy = dr.GetString("ENTRY_BY").Trim
        ' Unlike the other dates, the entry date takes the integer directly rather than through
        ' Text.
        _entryDate = dr.GetInt32("ENTRY_DATE")
        _version = dr.GetString("VERSION").Trim
        _isCurrentVer = dr.GetString("IS_CURRENT_VER").Trim
    End Sub

End Class

End Namespace
