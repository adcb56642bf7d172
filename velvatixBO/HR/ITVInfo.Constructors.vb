Namespace HR

Partial Public Class ITVInfo

    Private Sub New()
    End Sub

    ''' <summary>Same columns and trimming as ITV.DataPortal_Fetch.</summary>
    Private Sub New(ByVal b As velvatix_HR_INTERVIEW)
        ' Copies one velvatix_HR_INTERVIEW row. Text columns are trimmed, so each must be
        ' non-null, because Trim on Nothing throws.
        _lineNo = b.LINE_NO
        _ivType = b.IV_TYPE.Trim
        _applyTo = b.APPLY_TO.Trim
        _cddCode = b.CDD_CODE.Trim
        ' Date, rate and value columns go through the Text of their fields instead of direct
        ' assignment.
        _ivDate.Text = b.IV_DATE
        _ivTime = b.IV_TIME.Trim
        _ivPlace = b.IV_PLACE.Trim
        _interviewer = b.INTERVIEWER.Trim
        _notes = b.NOTES.Trim
        _ivStatus = b.IV_STATUS.Trim
        _summary = b.SUMMARY.Trim
        _rate.Text = b.RATE
        _extDesc1 = b.EXT_DESC1.Trim
        _extDesc2 = b.EXT_DESC2.Trim
        _extDesc3 = b.EXT_DESC3.Trim
        _extDesc4 = b.EXT_DESC4.Trim
        _value1.Text = b.VALUE1
        _value2.Text = b.VALUE2
        _value3.Text = b.VALUE3
        _value4.Text = b.VALUE4
        _extDate1.Text = b.EXT_DATE1
        _extDate2.Text = b.EXT_DATE2
        _extDate3.Text = b.EXT_DATE3
        _extDate4.Text = b.EXT_DATE4
        ' UPDATED is also set through Text here.
        _updated.Text = b.UPDATED
        _updatedBy = b.UPDATED_BY.Trim
    End Sub

End Class

End Namespace
