' Holds one contract record as a read-only CSLA object and exposes its fields as read-only
' properties, with dates given as yyyy-MM-dd text. CreatePaymentPlan turns the contract's
' payment-term profile into a receivables journal with one debit line per instalment.
' GetTargetContracts and NewerContractExists search the shared CTRInfoList cache for later issued
' contracts on the same property. TransferTo rewrites this contract's open ledger debits to point
' at such a target contract, then suspends this contract through the editable CTR object.
Imports System.Xml.Linq
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace RE
  <Serializable()> _
  Partial Public Class CTRInfo
    Inherits Csla.ReadOnlyBase(Of CTRInfo)
    Implements IComparable
    Implements IInfo
    Implements IDocLink

#Region " Properties "
    Private _contractId As String
    Public ReadOnly Property ContractId() As String
      Get
        Return _contractId
      End Get
    End Property

    Private _title As String
    Public ReadOnly Property Title() As String
      Get
        Return _title
      End Get
    End Property


    Private _clientId As String
    Public ReadOnly Property ClientId() As String
      Get
        Return _clientId
      End Get
    End Property

    ''' <summary>
    ''' Not stored: each read looks up the description for _clientId through
    ''' LA.CLInfoList.GetDescription, so the result follows that list rather than this object.
    ''' </summary>
    Public ReadOnly Property ClientName() As String
      Get
        Return LA.CLInfoList.GetDescription(_clientId)
      End Get
    End Property

    Private _propertyId As String
    Public ReadOnly Property PropertyId() As String
      Get
        Return _propertyId
      End Get
    End Property

    Private _emplId As String
    Public ReadOnly Property EmplId() As String
      Get
        Return _emplId
      End Get
    End Property

    Private _signedBy As String
    Public ReadOnly Property SignedBy() As String
      Get
        Return _signedBy
      End Get
    End Property

    Private _dag As String
    Public ReadOnly Property Dag() As String
      Get
        Return _dag
      End Get
    End Property

    Private _contrDate As SmartDate
    ''' <summary>
    ''' The SmartDate is returned as yyyy-MM-dd text, so string comparisons between these values
    ''' sort in date order. StartDate, EndDate and AnnualRevDate below follow the same pattern.
    ''' </summary>
    Public ReadOnly Property ContrDate() As String
      Get
        Return _contrDate.ToString("yyyy-MM-dd")
      End Get
    End Property

    Private _startDate As SmartDate
    Public ReadOnly Property StartDate() As String
      Get
        Return _startDate.ToString("yyyy-MM-dd")
      End Get
    End Property

    Private _endDate As SmartDate
    Public ReadOnly Property EndDate() As String
      Get
        Return _endDate.ToString("yyyy-MM-dd")
      End Get
    End Property

    Private _annualRevDate As SmartDate
    Public ReadOnly Property AnnualRevDate() As String
      Get
        Return _annualRevDate.ToString("yyyy-MM-dd")
      End Get
    End Property

    Private _notifyDays As SmartInt32
    Public ReadOnly Property NotifyDays() As String
      Get
        Return _notifyDays.Text
      End Get
    End Property

    Private _amount As SmartFloat
    ''' <summary>
    ''' Amount converts the stored SmartFloat to Decimal. CreatePaymentPlan refuses to build a plan
    ''' when this is 0.
    ''' </summary>
    Public ReadOnly Property Amount() As Decimal
      Get
        Return _amount.Float
      End Get
    End Property

    Private _taxRate As String
    Public ReadOnly Property TaxRate() As String
      Get
        Return _taxRate
      End Get
    End Property

    Private _convCode As String
    Public ReadOnly Property ConvCode() As String
      Get
        Return _convCode
      End Get
    End Property

    Private _paymtTerms As String
    Public ReadOnly Property PaymtTerms() As String
      Get
        Return _paymtTerms
      End Get
    End Property

    Private _paymtDesc As String
    Public ReadOnly Property PaymtDesc() As String
      Get
        Return _paymtDesc
      End Get
    End Property

    Private _contrTemplate As String
    Public ReadOnly Property ContrTemplate() As String
      Get
        Return _contrTemplate
      End Get
    End Property

    Private _contrStatus As CTRStatus
    Public ReadOnly Property ContrStatus() As CTRStatus
      Get
        Return _contrStatus
      End Get
    End Property

    ''' <summary>
    ''' Numeric status code: Suspended gives 2, Closed gives 1, and every other CTRStatus value,
    ''' Issued included, gives 0.
    ''' </summary>
    Public ReadOnly Property Status() As Byte
      Get
        Select Case _contrStatus
          Case CTRStatus.Suspended : Return 2
          Case CTRStatus.Closed : Return 1
          Case Else : Return 0
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Flag text is "S" only for a suspended contract and is empty in every other status.
    ''' </summary>
    Public ReadOnly Property Suspend() As String
      Get
        If (_contrStatus = CTRStatus.Suspended) Then
          Return "S"
        Else
          Return String.Empty
        End If
      End Get
    End Property

    Private _notes As String
    Public ReadOnly Property Notes() As String
      Get
        Return _notes
      End Get
    End Property

    Private _analO0 As String
    Public ReadOnly Property AnalO0() As String
      Get
        Return _analO0
      End Get
    End Property

    Private _analO1 As String
    Public ReadOnly Property AnalO1() As String
      Get
        Return _analO1
      End Get
    End Property

    Private _analO2 As String
    Public ReadOnly Property AnalO2() As String
      Get
        Return _analO2
      End Get
    End Property

    Private _analO3 As String
    Public ReadOnly Property AnalO3() As String
      Get
        Return _analO3
      End Get
    End Property

    Private _analO4 As String
    Public ReadOnly Property AnalO4() As String
      Get
        Return _analO4
      End Get
    End Property

    Private _analO5 As String
    Public ReadOnly Property AnalO5() As String
      Get
        Return _analO5
      End Get
    End Property

    Private _analO6 As String
    Public ReadOnly Property AnalO6() As String
      Get
        Return _analO6
      End Get
    End Property

    Private _analO7 As String
    Public ReadOnly Property AnalO7() As String
      Get
        Return _analO7
      End Get
    End Property

    Private _analO8 As String
    Public ReadOnly Property AnalO8() As String
      Get
        Return _analO8
      End Get
    End Property

    Private _analO9 As String
    Public ReadOnly Property AnalO9() As String
      Get
        Return _analO9
      End Get
    End Property

    Private _extDesc01 As String
    Public ReadOnly Property ExtDesc01() As String
      Get
        Return _extDesc01
      End Get
    End Property

    Private _extDesc02 As String
    Public ReadOnly Property ExtDesc02() As String
      Get
        Return _extDesc02
      End Get
    End Property

    Private _extDesc03 As String
    Public ReadOnly Property ExtDesc03() As String
      Get
        Return _extDesc03
      End Get
    End Property

    Private _extDesc04 As String
    Public ReadOnly Property ExtDesc04() As String
      Get
        Return _extDesc04
      End Get
    End Property

    Private _extDesc05 As String
    Public ReadOnly Property ExtDesc05() As String
      Get
        Return _extDesc05
      End Get
    End Property

    Private _extDesc06 As String
    Public ReadOnly Property ExtDesc06() As String
      Get
        Return _extDesc06
      End Get
    End Property

    Private _extDesc07 As String
    Public ReadOnly Property ExtDesc07() As String
      Get
        Return _extDesc07
      End Get
    End Property

    Private _extDesc08 As String
    Public ReadOnly Property ExtDesc08() As String
      Get
        Return _extDesc08
      End Get
    End Property

    Private _extDesc09 As String
    Public ReadOnly Property ExtDesc09() As String
      Get
        Return _extDesc09
      End Get
    End Property

    Private _extDesc10 As String
    Public ReadOnly Property ExtDesc10() As String
      Get
        Return _extDesc10
      End Get
    End Property

    Private _updated As Integer
    Public ReadOnly Property Updated() As Integer
      Get
        Return _updated
      End Get
    End Property

    Private _updatedBy As String
    Public ReadOnly Property UpdatedBy() As String
      Get
        Return _updatedBy
      End Get
    End Property

    ''' <summary>
    ''' Declared Friend rather than Private, so other code in the assembly can set it directly;
    ''' Trans only reads it.
    ''' </summary>
    Friend _hasTrans As Boolean
    Public ReadOnly Property Trans() As Boolean
      Get
        Return _hasTrans
      End Get
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' CSLA uses the contract id as this object's identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
      Return _contractId
    End Function

    ''' <summary>
    ''' Both sides are trimmed before comparing, so "C001 " and "C001" compare equal. The argument
    ''' can be a plain code string or any object whose ToString yields a code. A Nothing argument
    ''' fails on the ToString call.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
      Dim s As String = IDObject.ToString
      Dim s2 As String = s.Trim

      If _contractId.Trim < s2 Then
        Return -1
      ElseIf _contractId.Trim > s2 Then
        Return 1
      Else
        Return 0
      End If
    End Function

    ''' <summary>
    ''' IInfo maps Code to the contract id, LookUp to the client id and Description to the title.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements IInfo.Code
      Get
        Return _contractId
      End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
      Get
        Return _clientId
      End Get
    End Property
    Public ReadOnly Property Description() As String Implements IInfo.Description
      Get
        Return _title
      End Get
    End Property
#End Region

#Region " Data Access "
    ''' <summary>
    ''' Clears the whole shared CTRInfoList cache, not just this entry, so the next list read
    ''' reloads every contract.
    ''' </summary>
    Public Sub InvalidateCache()
      CTRInfoList.InvalidateCache()
    End Sub


    Friend Shared Function GetCTRInfo(ByVal dr As velvatix_CONTRACT) As CTRInfo
      Return New CTRInfo(dr)
    End Function


    ''' <summary>
    ''' Placeholder object: only the contract id is set, by default to an empty string, and every
    ''' other field keeps its default.
    ''' </summary>
    Public Shared Function EmptyCTRInfo(Optional ByVal pContractId As String = "") As CTRInfo
      Dim result As New CTRInfo
      With result
        ._contractId = pContractId
      End With
      Return result
    End Function

#End Region

#Region " IDocLink"

    ''' <summary>
    ''' Builds the document-link key from the transaction type and the contract id, e.g. contract
    ''' C001 gives "CTR#C001".
    ''' </summary>
    Function Get_DOL_Reference() As String Implements IDocLink.Get_Dol_Reference
      Return String.Format("{0}#{1}", Get_TransType, _contractId)
    End Function

    Function Get_TransType() As String Implements IDocLink.Get_TransType
      Return "CTR"
    End Function
#End Region

    ''' <summary>
    ''' Runs two checks first, then asks the payment-term profile for instalments based on the start
    ''' date and contract amount. It fills a blank ARJ header from the contract and adds one debit
    ''' line per instalment. When the profile covers 100%, it puts any rounding difference on the
    ''' last line.
    ''' </summary>
    Public Function CreatePaymentPlan() As ARJ

      If Amount = 0 Then
        ExceptionThower.BusinessRuleStop("Contract Value = 0. Please fix contract value first")
      End If

      If Me.ContrStatus = CTRStatus.Suspended Then
        ExceptionThower.BusinessRuleStop("Contract has been suspended")
      End If

      ' Instalment dates and amounts come from the PTDInfo profile named by _paymtTerms, using
      ' _startDate as the starting point and the full contract amount.
      Dim ptdInfo As PTDInfo = PTDInfoList.GetPTDInfo(_paymtTerms)
      Dim list As List(Of InstalmentInfo) = ptdInfo.GetInstalmentList(_startDate.DBValue, _amount.Float)

      Dim arj As ARJ = ARJ.BlankARJ

      TextLogger.Debug("Payment term profile :{0}", _paymtTerms)
      TextLogger.Debug("Total amount = {0}. First payment at: {1:yyyy-MM-dd}", _amount.Float, _startDate.Date)

      arj.JrnalType = "ARJ"
      arj.ContractId = _contractId
      arj.PropertyId = _propertyId
      arj.ClientId = _clientId
      arj.AgentId = _emplId

      TextLogger.Debug("Contract:{0}, Property: {1}, Client: {2}, Agent {3}", _contractId, _propertyId, _clientId, _emplId)

      For Each ins As InstalmentInfo In list
        Dim line As ARJLine = arj.Lines.AddNew
        line._cleardown = ins._no
        TextLogger.Debug("Payment# {0}", ins._no)

        ' The posting period is chosen in one of three ways. With _monthOfDueDate set, the due
        ' date's four-digit year is joined to a three-digit month, so a March due date gives
        ' yyyy003.
        If ins._monthOfDueDate Then
          line.Period = String.Format("{0:0000}{1:000}", ins._date.Year, ins._date.Month)
          TextLogger.Debug("Period = month of due date = {0}", line.Period)
        ElseIf ins._periodOffset <> 0 Then
          Dim temp As SmartPeriod = New SmartPeriod(String.Format("{0:0000}{1:000}", _startDate.Date.Year, _startDate.Date.Month))
          line.Period = temp.PeriodSpan(ins._periodOffset).DBValue
          TextLogger.Debug("Period = offset from start period = {0}", line.Period)
        Else
          ' With no month flag and a zero offset, the line gets the literal "C", which the log
          ' message treats as the current period.
          line.Period = "C"
          TextLogger.Debug("Period = current Period = {0}", line.Period)
        End If


        ' The transaction date is always today, while the due date comes from the instalment; both
        ' use the ToSunDate form.
        line.TransDate = Today.ToSunDate
        line.DueDate = ins._date.ToSunDate
        ' The reference joins the instalment's profile code and its number padded to two digits,
        ' e.g. code PT1 and instalment 3 give "PT1_03".
        line.Treference = String.Format("{0}_{1:00}", ins._ptiCode, ins._no)
        line.Descriptn = ins._desc
        line.AnalR0 = ins._analR0
        line.AnalR1 = ins._analR1
        line.AnalR2 = ins._analR2
        line.AnalR3 = ins._analR3
        line.AnalR4 = ins._analR4
        line.AnalR5 = ins._analR5
        line.AnalR6 = ins._analR6
        line.AnalR7 = ins._analR7
        line.AnalR8 = ins._analR8
        line.AnalR9 = ins._analR9

        ' Without a conversion code the instalment goes into the base Amount. Otherwise the code
        ' is set and the instalment goes into OtherAmt, leaving Amount unset.
        If String.IsNullOrEmpty(_convCode) Then
          line.Amount = ins._amount
          TextLogger.Debug("conversion code is empty. Contract amount is base amount  = {0}", line.Amount)
        Else
          line.ConvCode = _convCode
          line.OtherAmt = ins._amount
          TextLogger.Debug("conversion code is {1}. Contract amount is other amount  = {0}", line.OtherAmt, _convCode)
        End If
        ' Every line of the plan is a debit.
        line.D_C = "D"
      Next

      ' Only for a profile totalling 100% with at least one line: the sum of the lines is compared
      ' with the contract amount and the gap is added to the last line. E.g. 1000 split as 333.33
      ' ×3 sums to 999.99, so the last line becomes 333.34. The same column chosen above, Amount
      ' or OtherAmt, is adjusted.
      If ptdInfo.MyTotalPercentage = 100 AndAlso arj.Lines.Count > 0 Then

        'make up the difference in the last line
        If String.IsNullOrEmpty(_convCode) Then
          Dim TotalAmount As Decimal = arj.Lines.Sum(Function(line As ARJLine) line.SAmount)
          arj.Lines(arj.Lines.Count - 1).Amount = arj.Lines(arj.Lines.Count - 1).SAmount + (_amount.Float - TotalAmount)
        Else
          Dim TotalOtherAmt As Decimal = arj.Lines.Sum(Function(line As ARJLine) line.SOtherAmt)
          arj.Lines(arj.Lines.Count - 1).OtherAmt = arj.Lines(arj.Lines.Count - 1).SOtherAmt + (_amount.Float - TotalOtherAmt)
        End If
      End If
      Return arj

    End Function


    ''' <summary>
    ''' True when at least one contract passes the GetTargetContracts filter.
    ''' </summary>
    Public Function NewerContractExists() As Boolean
      Return GetTargetContracts.Count > 0
    End Function

    Public Function GetTargetContracts() As List(Of CTRInfo)
      ' Filters the full cached list: a different contract id, the same property, status Issued,
      ' and a contract date on or after this one's. A contract dated the same day therefore counts
      ' as newer.
      Dim list As List(Of CTRInfo) = CTRInfoList.GetCTRInfoList.Where(Function(ctr As CTRInfo) ctr.ContractId <> ContractId AndAlso _
                                          ctr.PropertyId = PropertyId AndAlso ctr.ContrStatus = CTRStatus.Issued AndAlso ctr._contrDate.Date >= _contrDate.Date).ToList
      Return list
    End Function

    ''' <summary>
    ''' Moves this contract's open debit ledger rows to the target's client, contract and agent, and
    ''' clears their proforma invoice fields. It then marks this contract Suspended and returns a
    ''' message with the number of rows moved.
    ''' </summary>
    Public Function TransferTo(ByVal pCTRinfo As CTRInfo) As String
      Dim result As String = String.Empty

      'Clean up client tranasctions
      'execute script
      Dim script As New XElement("Script")
      ' The SQL is gathered as text nodes of an XElement so that Value concatenates them.
      ' CurrentBECode is appended directly to the table name, and every quoted value goes through
      ' SqlText.
      script.Add(vbLf & "UPDATE velvatix_ARLDG")
      script.Add(velvatixContext.CurrentBECode)
      script.Add(" " & vbLf & "SET CLIENT_ID='")
      script.Add(SqlText(pCTRinfo.ClientId))
      script.Add("', CONTRACT_ID='")
      script.Add(SqlText(pCTRinfo.ContractId))
      script.Add("', AGENT_ID='")
      script.Add(SqlText(pCTRinfo.EmplId))
      script.Add("',PROF_INV_NO='',PROF_INV_DATE='0'" & vbLf & "WHERE CLIENT_ID='")
      script.Add(SqlText(ClientId))
      script.Add("' AND CONTRACT_ID='")
      script.Add(SqlText(ContractId))
      ' Only debit rows are moved. In SQL Server the pattern '[^APC]' matches a single-character
      ' ALLOCATION other than A, P or C.
      script.Add("' AND ALLOCATION LIKE '[^APC]' AND D_C='D' " & vbLf & _
                            "                          ")
      ' Trimming drops the leading line feed and the trailing padding of spaces.
      Dim sql As String = script.Value.Trim
      ' The count returned by RunInsertUpdate is reported in the result message as the number of
      ' transactions moved.
      Dim cnt As Integer = SQLCommander.RunInsertUpdate(sql, "", 0)
      result &= String.Format("{0} transactions have been move from client {1} to {2} ", cnt, ClientName, pCTRinfo.ClientName)

      'terminate old contract
      Try
        ' The suspension runs after the ledger update has already executed. If loading or saving
        ' fails, the exception is logged and rethrown, and no message is returned.
        Dim old_ctr As CTR = CTR.GetCTR(ContractId)
        old_ctr.ContrStatus = CTRStatus.Suspended
        old_ctr.Save()
      Catch ex As Exception
        TextLogger.Log(ex)
        Throw
      End Try
      Return result
    End Function

    ''' <summary>
    ''' Doubles single quotes so that values stay inside SQL string literals, e.g. a'b becomes a''b.
    ''' Nothing is passed back unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
      If value Is Nothing Then Return value
      Return value.Replace("'", "''")
    End Function
  End Class
End Namespace
