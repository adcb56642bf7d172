Namespace RE

Partial Public Class CTRInfo

    ''' <summary>
    ''' Every string field starts empty rather than Nothing, so an info built by EmptyCTRInfo
    ''' returns empty text from its properties; the date, number, amount and status fields keep
    ''' their defaults.
    ''' </summary>
    Private Sub New()
        _contractId = String.Empty : _title = String.Empty : _clientId = String.Empty
        _propertyId = String.Empty : _emplId = String.Empty : _signedBy = String.Empty
        _dag = String.Empty : _taxRate = String.Empty : _convCode = String.Empty
        _paymtTerms = String.Empty : _paymtDesc = String.Empty : _contrTemplate = String.Empty
        _notes = String.Empty : _analO0 = String.Empty : _analO1 = String.Empty
        _analO2 = String.Empty : _analO3 = String.Empty : _analO4 = String.Empty
        _analO5 = String.Empty : _analO6 = String.Empty : _analO7 = String.Empty
        _analO8 = String.Empty : _analO9 = String.Empty : _extDesc01 = String.Empty
        _extDesc02 = String.Empty : _extDesc03 = String.Empty : _extDesc04 = String.Empty
        _extDesc05 = String.Empty : _extDesc06 = String.Empty : _extDesc07 = String.Empty
        _extDesc08 = String.Empty : _extDesc09 = String.Empty : _extDesc10 = String.Empty
        _updatedBy = String.Empty
    End Sub

    ''' <summary>Same columns, trimming and unpacking as CTR.DataPortal_Fetch.</summary>
    Private Sub New(ByVal row As velvatix_CONTRACT)
        _contractId = row.CONTRACT_ID.Trim
        _title = row.TITLE.Trim
        _clientId = row.CLIENT_ID.Trim
        _propertyId = row.PROPERTY_ID.Trim
        _emplId = row.EMPL_ID.Trim
        ' SIGNED_BY holds two values: characters 0 to 9 are the signer and 10 to 14 the DAG code.
        ' Padding to 15 keeps both Substring calls in range for shorter values, so a 12-character
        ' value gives a DAG of two characters after trimming; characters past 15 are ignored.
        Dim bs As String = row.SIGNED_BY.PadRight(15)
        _signedBy = bs.Substring(0, 10).Trim
        _dag = bs.Substring(10, 5).Trim
        ' Dates and numbers are assigned as text, so each smart type parses the stored text
        ' itself.
        _contrDate.Text = row.CONTR_DATE
        _startDate.Text = row.START_DATE
        _endDate.Text = row.END_DATE
        _annualRevDate.Text = row.ANNUAL_REV_DATE
        _notifyDays.Text = row.NOTIFY_DAYS
        _convCode = row.CONV_CODE.Trim
        _amount.Text = row.AMOUNT
        _taxRate = row.TAX_RATE.Trim
        _paymtTerms = row.PAYMT_TERMS.Trim
        _paymtDesc = row.PAYMT_DESC.Trim
        _contrTemplate = row.CONTR_TEMPLATE.Trim
        Dim status As Integer
        ' Text that is not an integer, such as an empty value, falls back to Draft instead of
        ' throwing; any integer is kept as the status.
        If Integer.TryParse(row.CONTR_STATUS, status) Then _contrStatus = status Else _contrStatus = CTRStatus.Draft
        _notes = row.NOTES.Trim
        _analO0 = row.ANAL_O0.Trim()
        _analO1 = row.ANAL_O1.Trim()
        _analO2 = row.ANAL_O2.Trim()
        _analO3 = row.ANAL_O3.Trim()
        _analO4 = row.ANAL_O4.Trim()
        _analO5 = row.ANAL_O5.Trim()
        _analO6 = row.ANAL_O6.Trim()
        _analO7 = row.ANAL_O7.Trim()
        _analO8 = row.ANAL_O8.Trim()
        _analO9 = row.ANAL_O9.Trim()
        _extDesc01 = row.EXT_DESC01.Trim()
        _extDesc02 = row.EXT_DESC02.Trim()
        _extDesc03 = row.EXT_DESC03.Trim()
        _extDesc04 = row.EXT_DESC04.Trim()
        _extDesc05 = row.EXT_DESC05.Trim()
        _extDesc06 = row.EXT_DESC06.Trim()
        _extDesc07 = row.EXT_DESC07.Trim()
        _extDesc08 = row.EXT_DESC08.Trim()
        _extDesc09 = row.EXT_DESC09.Trim()
        _extDesc10 = row.EXT_DESC10.Trim()
        ' _hasTrans is not set here. GetCTRInfoList sets it after the whole list is fetched.
        _updated = row.UPDATED
        _updatedBy = row.UPDATED_BY.Trim()
    End Sub

End Class

End Namespace
