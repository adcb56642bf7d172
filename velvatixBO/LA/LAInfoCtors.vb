Imports Csla.Data
Imports velvatix.Helper

Namespace LA

Partial Public Class CVInfo
    ''' <summary>
    ''' Private constructors mean only code inside each class can create these instances; the
    ''' parameterless one leaves every field at its default.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' All field loading from the reader is left to Fetch, so this constructor only passes the
    ''' reader on.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        Fetch(dr)
    End Sub
End Class

Partial Public Class HPInfo
    Private Sub New()
    End Sub
    Private Sub New(ByVal dr As SafeDataReader)
        Fetch(dr)
    End Sub
End Class

Partial Public Class JPLInfo
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Takes the SSRFMSC row type that JPLInfoList.DataPortal_Fetch reads, instead of a
    ''' SafeDataReader like the other info classes here.
    ''' </summary>
    Private Sub New(ByVal dr As SSRFMSC)
        Fetch(dr)
    End Sub
End Class

Partial Public Class LQ
    Private Sub New()
    End Sub
    Private Sub New(ByVal dr As SafeDataReader)
        Fetch(dr)
    End Sub
End Class

Partial Public Class LTNInfo
    Private Sub New()
    End Sub

    ''' <summary>One loan transaction row, read as LTN reads it.</summary>
    Private Sub New(ByVal dr As SafeDataReader)
        ' Text columns are TrimEnd-ed so trailing padding from fixed-width columns is dropped,
        ' while leading spaces are kept.
        _lineId = dr.GetInt32("LINE_ID")
        _ctrNo = dr.GetString("CTR_NO").TrimEnd
        _transType = dr.GetString("TRANS_TYPE").TrimEnd
        _treference = dr.GetString("TREFERENCE").TrimEnd
        ' Integer date columns are handed over as their digit text through the Text property
        ' rather than as a Date value.
        _transDate.Text = CStr(dr.GetInt32("TRANS_DATE"))
        _interestPrd = dr.GetInt32("INTEREST_PRD")
        _interestDate.Text = CStr(dr.GetInt32("INTEREST_DATE"))
        _payDate.Text = CStr(dr.GetInt32("PAY_DATE"))
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _transAmount.Text = dr.GetDecimal("TRANS_AMOUNT")
        _convCode = dr.GetString("CONV_CODE").TrimEnd
        _convRate = dr.GetDecimal("CONV_RATE")
        _amount.Text = dr.GetDecimal("AMOUNT")
        _interest = dr.GetDecimal("INTEREST")
        _txnStatus = dr.GetString("TXN_STATUS").TrimEnd
        ' INTERFACED holds two five-character fields; padding to 10 means Left and Right always
        ' find five characters each. For example, "Y" becomes "Y" followed by nine spaces, so the
        ' interfaced flag is "Y" and the entry user is empty.
        Dim mergeInterface As String = dr.GetString("INTERFACED").PadRight(10)
        _interfaced = Left(mergeInterface, 5).Trim
        ' When the column is longer than 10 characters, only its first five and last five
        ' characters are read.
        _entryBy = Right(mergeInterface, 5).Trim
        _nclt0 = dr.GetString("NCLT0").TrimEnd
        _nclt1 = dr.GetString("NCLT1").TrimEnd
        _nclt2 = dr.GetString("NCLT2").TrimEnd
        _nclt3 = dr.GetString("NCLT3").TrimEnd
        _nclt4 = dr.GetString("NCLT4").TrimEnd
        _nclt5 = dr.GetString("NCLT5").TrimEnd
        _nclt6 = dr.GetString("NCLT6").TrimEnd
        _nclt7 = dr.GetString("NCLT7").TrimEnd
        _nclt8 = dr.GetString("NCLT8").TrimEnd
        _nclt9 = dr.GetString("NCLT9").TrimEnd
        _extDesc1 = dr.GetString("EXT_DESC1").TrimEnd
        _extDesc2 = dr.GetString("EXT_DESC2").TrimEnd
        _extDesc3 = dr.GetString("EXT_DESC3").TrimEnd
        _extDesc4 = dr.GetString("EXT_DESC4").TrimEnd
        _extDesc5 = dr.GetString("EXT_DESC5").TrimEnd
        _extDate1.Text = CStr(dr.GetInt32("EXT_DATE1"))
        _extDate2.Text = CStr(dr.GetInt32("EXT_DATE2"))
        _extDate3.Text = CStr(dr.GetInt32("EXT_DATE3"))
        _extDate4.Text = CStr(dr.GetInt32("EXT_DATE4"))
        _extDate5.Text = CStr(dr.GetInt32("EXT_DATE5"))
        ' The entry date is taken from the fifth extended date, so EXT_DATE5 also serves as this
        ' row's entry date.
        _entryDate.Date = _extDate5.Date
        _value1.Text = dr.GetDecimal("VALUE1")
        _value2.Text = dr.GetDecimal("VALUE2")
        _value3.Text = dr.GetDecimal("VALUE3")
        _value4.Text = dr.GetDecimal("VALUE4")
        _value5.Text = dr.GetDecimal("VALUE5")
    End Sub
End Class

Partial Public Class LILineInfo
    Private ReadOnly Property IInfo_Description() As String Implements IInfo.Description
        Get
            ' Forwards to the class's own Description property, so the interface and the class
            ' always report the same text.
            Return Description
        End Get
    End Property
    ''' <summary>The line number within the interface rule.</summary>
    Private ReadOnly Property IInfo_LookUp() As String Implements IInfo.LookUp
        Get
            Return _lineNo
        End Get
    End Property
End Class

Partial Public Class JILine
    ''' <summary>
    ''' These private members implement ICurrencyConvertable explicitly, so they are reachable only
    ''' through the interface. Each one forwards to the matching public member.
    ''' </summary>
    Private Property ICurrencyConvertable_AccntCode() As String Implements BO.ICurrencyConvertable.AccntCode
        Get
            Return AccntCode
        End Get
        Set(ByVal value As String)
            AccntCode = value
        End Set
    End Property
    Private Function ICurrencyConvertable_SDate() As SmartDate Implements BO.ICurrencyConvertable.SDate
        ' Returns the line's own SDate value, so currency conversion sees the same date the line
        ' reports.
        Return SDate()
    End Function
    Private Function ICurrencyConvertable_SPeriod() As SmartPeriod Implements BO.ICurrencyConvertable.SPeriod
        Return SPeriod()
    End Function

    ''' <summary>A blank line entered today by the current user, in the current period.</summary>
    Private Sub New()
        ' Every string field starts empty rather than Nothing. The other constructors call
        ' Me.New() first and then overwrite only the fields they know.
        _importkey = String.Empty
        _accntCode = String.Empty
        _dc = String.Empty
        _allocation = String.Empty
        _jrnalType = String.Empty
        _treference = String.Empty
        _descriptn = String.Empty
        _assetInd = String.Empty
        _assetCode = String.Empty
        _assetSub = String.Empty
        _convCode = String.Empty
        _otherDp = String.Empty
        _roughFlag = String.Empty
        _analT0 = String.Empty
        _analT1 = String.Empty
        _analT2 = String.Empty
        _analT3 = String.Empty
        _analT4 = String.Empty
        _analT5 = String.Empty
        _analT6 = String.Empty
        _analT7 = String.Empty
        _analT8 = String.Empty
        _analT9 = String.Empty
        _holdOpId = String.Empty
        _extDescriptn1 = String.Empty
        _extDescriptn2 = String.Empty
        _extDescriptn3 = String.Empty
        _extDescriptn4 = String.Empty
        _extDescriptn5 = String.Empty
        _extDescriptn6 = String.Empty
        _ratioFilter = String.Empty
        _allocationOption = String.Empty
        _relativePeriod = String.Empty
        _relativeTransDate = String.Empty
        _reportOperator = String.Empty
        _cv4Operator = String.Empty
        _cv4Dp = String.Empty
        _cv5ConvCode = String.Empty
        _cv5Operator = String.Empty
        _cv5Dp = String.Empty
        _vchrNum = String.Empty
        _allocId = String.Empty
        _docNumPref1 = String.Empty
        _docNumPref2 = String.Empty
        _docNumPref3 = String.Empty
        _docNumPref4 = String.Empty
        _extDesc0 = String.Empty
        _extDesc1 = String.Empty
        _extDesc2 = String.Empty
        _extDesc3 = String.Empty
        _extDesc4 = String.Empty
        ' Posting and allocation periods start as empty SmartPeriods, while the entry period is
        ' set to the current period.
        _period = New SmartPeriod
        _allocPeriod = New SmartPeriod
        _entryPrd = SmartPeriod.CurrentPeriod
        _entryDate = New SmartDate(Today)
        ' The journal source is the code of the user creating the line.
        _jrnalSrce = Context.velvatixContext.CurrentUserCode
        ' CSLA child objects are saved through their parent collection rather than on their own.
        MarkAsChild()
    End Sub

    Private Sub New(ByVal pJrnalType As String, ByVal SuppressValidation As Boolean)
        Me.New()
        ' A Nothing journal type becomes an empty string, which keeps the field's non-null
        ' default.
        _jrnalType = If(pJrnalType, String.Empty)
        _suppressValidation = SuppressValidation
        ' Rules are checked only when validation is not suppressed. The flag is also kept on the
        ' line in _suppressValidation.
        If Not SuppressValidation Then ValidationRules.CheckRules()
    End Sub

    Private Sub New(ByVal xele As XElement)
        Me.New()
        ' Defaults are applied first, so any field that Fetch does not set keeps its blank value.
        Fetch(xele)
    End Sub

    Private Sub New(ByVal dr As DataRow, ByVal SuppressValidation As Boolean)
        Me.New()
        ' The flag is stored before Fetch runs, so it is already in place while the row is loaded.
        _suppressValidation = SuppressValidation
        Fetch(dr, SuppressValidation)
    End Sub

    ''' <summary>A line on the account, reference, currency, asset and analysis of a ledger line;
    ''' amounts, side, dates and description are for the caller to set.</summary>
    Private Sub New(ByVal pLQ As LQ)
        Me.New()
        ' Unlike the SJILine constructor, this one checks no rules, and it copies the conversion
        ' rate as well as the currency code.
        _jrnalType = pLQ.JrnalType
        _accntCode = pLQ.AccntCode
        _treference = pLQ.Treference
        _convCode = pLQ.ConvCode
        _convRate = pLQ.ConvRate
        _assetInd = pLQ.AssetInd
        _assetCode = pLQ.AssetCode
        _assetSub = pLQ.AssetSub
        _analT0 = pLQ.AnalT0
        _analT1 = pLQ.AnalT1
        _analT2 = pLQ.AnalT2
        _analT3 = pLQ.AnalT3
        _analT4 = pLQ.AnalT4
        _analT5 = pLQ.AnalT5
        _analT6 = pLQ.AnalT6
        _analT7 = pLQ.AnalT7
        _analT8 = pLQ.AnalT8
        _analT9 = pLQ.AnalT9
    End Sub

    ''' <summary>A line from a simple journal import line.</summary>
    Private Sub New(ByVal s As SJILine)
        Me.New()
        _jrnalType = s._jrnalType
        _relativePeriod = s._relativePeriod
        _relativeTransDate = s._relativeTransDate
        _treference = s._treference
        _descriptn = s._descriptn
        _accntCode = s._accntCode
        _convCode = s._convCode
        _dc = s._dc
        _assetInd = s._assetInd
        _assetCode = s._assetCode
        _assetSub = s._assetSub
        _analT0 = s._analT0
        _analT1 = s._analT1
        _analT2 = s._analT2
        _analT3 = s._analT3
        _analT4 = s._analT4
        _analT5 = s._analT5
        _analT6 = s._analT6
        _analT7 = s._analT7
        _analT8 = s._analT8
        _analT9 = s._analT9
        _extDesc0 = s._extDesc0
        _extDesc1 = s._extDesc1
        _extDesc2 = s._extDesc2
        _extDesc3 = s._extDesc3
        _extDesc4 = s._extDesc4
        _docNumPref1 = s._docNumPref1
        _docNumPref2 = s._docNumPref2
        _docNumPref3 = s._docNumPref3
        _docNumPref4 = s._docNumPref4
        _importkey = s._importkey
        _ratioFilter = s._ratioFilter
        ' Import options and ratio settings are copied along with the line data.
        _isImportBaseAmount = s._isImportBaseAmount
        _isImportReportAmt = s._isImportReportAmount
        _ratioValue = s._RatioValue
        _sourceAmount = s._SourceAmount
        ' Period and dates arrive as text and go in through Text; amounts go in through Float and
        ' document numbers through Int.
        _period.Text = s._period
        _transDate.Text = s._transDate
        _dueDate.Text = s._dueDate
        _amount.Float = s.Amount
        _otherAmt.Float = s.OtherAmt
        _reportAmt.Float = s.ReportAmt
        _memoAmt.Float = s.MemoAmt
        _cv4Amt.Float = s.Cv4Amt
        _cv5Amt.Float = s.Cv5Amt
        _extDate0.Text = s._extDate0
        _extDate1.Text = s._extDate1
        _extDate2.Text = s._extDate2
        _extDate3.Text = s._extDate3
        _extDate4.Text = s._extDate4
        _docNumber1.Int = s._docNumber1
        _docNumber2.Int = s._docNumber2
        _docNumber3.Int = s._docNumber3
        _docNumber4.Int = s._docNumber4
        ' Rules run only after every field has been copied, so they validate the complete imported
        ' line rather than partial values.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' A line without a due date gets one from its account's payment terms (CA PaymntTrm and
    ''' PaymntDay): "M" counts the days from the end of the transaction month, "N" adds that many
    ''' months to today, no term adds the days to the transaction date.
    ''' </summary>
    Friend Sub CalculateDueDate()
        ' An existing due date is kept, and without a transaction date there is nothing to count
        ' from.
        If Not _dueDate.IsEmpty OrElse _transDate.IsEmpty Then Return
        Dim acc As CAInfo = AccntInfo()
        ' A payment day of zero means no terms apply, and the due date stays empty.
        If acc.PaymntDay = 0 Then Return
        Dim d As Date = _transDate.Date
        ' ToUpper lets lowercase "m" and "n" match the same cases.
        Select Case acc.PaymntTrm.ToUpper
            ' Counts from the last day of the transaction month. For example, a transaction on the
            ' 10th of a 30-day month with PaymntDay 15 runs from the 30th and gives the 15th of
            ' the next month.
            Case "M" : d = New Date(d.Year, d.Month, Date.DaysInMonth(d.Year, d.Month)).AddDays(acc.PaymntDay)
            ' This branch ignores the transaction date: PaymntDay 2 gives the date two months from
            ' today.
            Case "N" : d = Today.AddMonths(acc.PaymntDay)
            ' An empty or unrecognised term adds the days directly, so the 10th with PaymntDay 15
            ' gives the 25th.
            Case Else : d = d.AddDays(acc.PaymntDay)
        End Select
        _dueDate = New SmartDate(d)
        ' Through CSLA this marks the line dirty, rechecks DueDate rules and notifies bound views
        ' of the new value.
        PropertyHasChanged("DueDate")
    End Sub
End Class

End Namespace
