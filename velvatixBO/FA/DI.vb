' Prepares fixed-asset disposals. A DI instance holds disposal settings: a profit-and-loss
' account, a suspense account, a period range and ten analysis codes. GetDITemplate loads these
' from a stored XML template, and the instance then turns each asset's ledger lines into a
' balanced disposal journal. The public CreateDisposalJI points the instance at each requested
' asset in turn and calls the private overload, which checks the asset through AssetInfo and
' isDisposable, totals its ledger lines and adds reversing and offsetting lines. The account and
' period settings are Shared fields, so every DI instance reads and writes the same values. The
' two Shared Update methods rewrite asset summary rows in SQL for the current ledger and business
' entity, separately from any instance.
Imports Csla
Imports Csla.Validation
Imports QDBO
Imports System.Text
Imports velvatix.Helper
Imports velvatix.BO.LA
Namespace FA
<Serializable()> _
Public Class DI
    Inherits BusinessBase(Of DI)

#Region "Constructors & Factories"

    ''' <summary>
    ''' Repository key under which the disposal settings template is stored and read back by
    ''' GetDITemplate.
    ''' </summary>
    Public Const STR_DITemplate As String = "DITemplate"
    ''' <summary>
    ''' Journal type passed to NewSystemGeneratedJI for both the combined journal and each per-asset
    ''' journal.
    ''' </summary>
    Public Const STR_DisposalJT As String = "DSPSL"

    ''' <summary>
    ''' Every DI returns the same id, so CSLA treats any two instances as having equal identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return "DI"
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Ledger code; "A" selects the asset register path, and any other value selects the asset
    ''' budget path with this code as the budget. GetDITemplate overwrites it with the caller's
    ''' ledger.
    ''' </summary>
    Private _LDG As String = "A"

    ' register database field
    Private _assetCode As String = String.Empty
    ''' <summary>
    ''' Read-only from outside; it is set by the private constructor and reassigned for each code by
    ''' the public CreateDisposalJI.
    ''' </summary>
    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    ''' <summary>
    ''' Holds the ledger lines of the asset most recently processed by the private CreateDisposalJI;
    ''' it is replaced on each call.
    ''' </summary>
    Dim _actualDepn As velvatix.BO.LA.LQList

    ''' <summary>
    ''' Shared, so a value set through any DI instance is seen by all of them; this account receives
    ''' the offsetting lines of every disposal journal.
    ''' </summary>
    Private Shared _plDisposalAccount As String = String.Empty
    Public Property PlDisposalAccount() As String
        Get
            Return _plDisposalAccount
        End Get
        Set(ByVal value As String)
            If Not _plDisposalAccount.Equals(value) Then
                _plDisposalAccount = value
                PropertyHasChanged("PlDisposalAccount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shared like the disposal account; it is required and checked against live account codes by
    ''' the validation rules, but journal building does not read it.
    ''' </summary>
    Private Shared _disposalSuspenseAccount As String = String.Empty
    Public Property DisposalSuspenseAccount() As String
        Get
            Return _disposalSuspenseAccount
        End Get
        Set(ByVal value As String)
            If Not _disposalSuspenseAccount.Equals(value) Then
                _disposalSuspenseAccount = value
                PropertyHasChanged("DisposalSuspenseAccount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Start of the disposal period range, shared across instances; isDisposable and DispPeriod
    ''' both read it.
    ''' </summary>
    Private Shared _disposalPeriodFrom As New SmartPeriod
    Public Property DisposalPeriodFrom() As String
        Get
            Return _disposalPeriodFrom.Text
        End Get
        Set(ByVal value As String)
            If Not _disposalPeriodFrom.Equals(value) Then
                _disposalPeriodFrom.Text = value
                PropertyHasChanged("DisposalPeriodFrom")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Optional end of the range; when empty, the range is the single period in DisposalPeriodFrom.
    ''' </summary>
    Private Shared _disposalPeriodTo As New SmartPeriod
    Public Property DisposalPeriodTo() As String
        Get
            Return _disposalPeriodTo.Text
        End Get
        Set(ByVal value As String)
            If Not _disposalPeriodTo.Equals(value) Then
                _disposalPeriodTo.Text = value
                PropertyHasChanged("DisposalPeriodTo")
            End If
        End Set
    End Property


#End Region

#Region "Methods"
    ''' <summary>
    ''' Re-fetched on every access, so isDisposable may query the info list several times for one
    ''' asset. The register info is keyed by asset code alone, while the budget info also needs the
    ''' ledger code.
    ''' </summary>
    Private ReadOnly Property AssetInfo As IAssetInfo
        Get
            If _LDG.Equals("A") Then Return ARInfoList.GetARInfo(_assetCode) Else Return ABInfoList.GetABInfo(_assetCode, _LDG)
        End Get
    End Property

    ''' <summary>
    ''' An asset qualifies only if its status is "D". If it already has a disposal period, that
    ''' period must lie between From and To inclusive. When To is empty it must equal From; for
    ''' example, with From at period 5 and no To, a disposal period of 6 fails the second test.
    ''' </summary>
    Private Function isDisposable() As Boolean
        If Not AssetInfo.Status = "D" Then Return False 'in regular diposal, only D assets can be disposed
        ' An asset with no disposal period skips the range checks and passes on status alone.
        If Not String.IsNullOrEmpty(AssetInfo.SDispPerd.ToString) Then 'asset already disposed
            'disposal period range
            If AssetInfo.SDispPerd < _disposalPeriodFrom Then Return False
            If _disposalPeriodTo.IsEmpty Then
                If AssetInfo.SDispPerd > _disposalPeriodFrom Then Return False
            Else
                If AssetInfo.SDispPerd > _disposalPeriodTo Then Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' With no To period the From period is returned as is. Otherwise the later of the asset's
    ''' disposal period and From is returned, both converted with toSunPeriod before comparison; the
    ''' To value itself is not used.
    ''' </summary>
    Friend Function DispPeriod() As SmartPeriod
        If _disposalPeriodTo.IsEmpty Then
            Return _disposalPeriodFrom
        Else
            Return SmartPeriod.Max(AssetInfo.SDispPerd.toSunPeriod, _disposalPeriodFrom.toSunPeriod)
        End If
    End Function

    ' register database field
    Friend _transDate As New SmartDate
    ''' <summary>
    ''' Stored as a SmartDate and exposed as text, so the value goes through SmartDate's own text
    ''' parsing.
    ''' </summary>
    Public Property TransDate() As String
        Get
            Return _transDate.Text
        End Get
        Set(ByVal value As String)
            ' Null is turned into an empty string so the Equals test below never runs on Nothing.
            If value Is Nothing Then value = String.Empty
            If Not _transDate.Equals(value) Then
                _transDate.Text = value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property

    ' register database field
    Private _treference As String = String.Empty
    ''' <summary>
    ''' The reference can be changed only while the object is new; once the object has been saved,
    ''' assignments are silently ignored.
    ''' </summary>
    Public Property Treference() As String
        Get
            Return _treference
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _treference.Equals(value) AndAlso Me.IsNew Then
                _treference = value
                PropertyHasChanged("Treference")
            End If
        End Set
    End Property

    'change this when there is changes in TRNDTL
    ' register database field
    Private _analT0 As String = String.Empty
    ''' <summary>
    ''' AnalT0 to AnalT9 share one pattern: null becomes empty, and a change is reported only when
    ''' the value differs. Each one has a TValidator rule tied to category T0 to T9.
    ''' </summary>
    Public Property AnalT0() As String
        Get
            Return _analT0
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT0.Equals(value) Then
                _analT0 = value
                PropertyHasChanged("AnalT0")
            End If
        End Set
    End Property

    ' register database field
    Private _analT1 As String = String.Empty
    Public Property AnalT1() As String
        Get
            Return _analT1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT1.Equals(value) Then
                _analT1 = value
                PropertyHasChanged("AnalT1")
            End If
        End Set
    End Property

    ' register database field
    Private _analT2 As String = String.Empty
    Public Property AnalT2() As String
        Get
            Return _analT2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT2.Equals(value) Then
                _analT2 = value
                PropertyHasChanged("AnalT2")
            End If
        End Set
    End Property

    ' register database field
    Private _analT3 As String = String.Empty
    Public Property AnalT3() As String
        Get
            Return _analT3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT3.Equals(value) Then
                _analT3 = value
                PropertyHasChanged("AnalT3")
            End If
        End Set
    End Property

    ' register database field
    Private _analT4 As String = String.Empty
    Public Property AnalT4() As String
        Get
            Return _analT4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT4.Equals(value) Then
                _analT4 = value
                PropertyHasChanged("AnalT4")
            End If
        End Set
    End Property

    ' register database field
    Private _analT5 As String = String.Empty
    Public Property AnalT5() As String
        Get
            Return _analT5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT5.Equals(value) Then
                _analT5 = value
                PropertyHasChanged("AnalT5")
            End If
        End Set
    End Property

    ' register database field
    Private _analT6 As String = String.Empty
    Public Property AnalT6() As String
        Get
            Return _analT6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT6.Equals(value) Then
                _analT6 = value
                PropertyHasChanged("AnalT6")
            End If
        End Set
    End Property

    ' register database field
    Private _analT7 As String = String.Empty
    Public Property AnalT7() As String
        Get
            Return _analT7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT7.Equals(value) Then
                _analT7 = value
                PropertyHasChanged("AnalT7")
            End If
        End Set
    End Property

    ' register database field
    Private _analT8 As String = String.Empty
    Public Property AnalT8() As String
        Get
            Return _analT8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT8.Equals(value) Then
                _analT8 = value
                PropertyHasChanged("AnalT8")
            End If
        End Set
    End Property

    ' register database field
    Private _analT9 As String = String.Empty
    Public Property AnalT9() As String
        Get
            Return _analT9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT9.Equals(value) Then
                _analT9 = value
                PropertyHasChanged("AnalT9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds one journal covering many assets. Each asset's lines are copied into the returned
    ''' journal, and tracer collects a success line for each asset that produced lines. If an asset
    ''' fails, its exception is logged and its message is added to tracer, and the loop moves on, so
    ''' one bad asset never stops the others.
    ''' </summary>
    Public Function CreateDisposalJI(ByVal AssetCodes As IEnumerable(Of String), ByRef tracer As StringBuilder) As velvatix.BO.LA.JI
        ' tracer is ByRef so a caller passing Nothing gets the new builder back with the messages.
        If tracer Is Nothing Then tracer = New StringBuilder
        CreateDisposalJI = velvatix.BO.LA.JI.NewSystemGeneratedJI(STR_DisposalJT)
        For Each aCode As String In AssetCodes
            Try
                ' The private overload reads the asset code from instance state, so it must be set
                ' before the call; after the loop the last code stays on the instance.
                Me._assetCode = aCode
                Dim dispoJl As JI = Me.CreateDisposalJI
                For Each l As JILine In dispoJl
                    CreateDisposalJI.AddLine(l)
                Next
                ' An asset with no ledger lines returns an empty journal and gets no success
                ' message.
                If dispoJl.Count > 0 Then
                    tracer.AppendFormat(SatResourceProxy.ResStr("Disposal journal for {0} is created"), Me._assetCode)
                    tracer.AppendLine()
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
                tracer.AppendLine(ex.Message)
            End Try
        Next
    End Function

    Private Function CreateDisposalJI() As velvatix.BO.LA.JI
        If String.IsNullOrEmpty(_assetCode) Then ExceptionThower.BusinessRuleStop("Asset Code is blank")
        CreateDisposalJI = velvatix.BO.LA.JI.NewSystemGeneratedJI(STR_DisposalJT)
        ' The message names the record that failed the check: the asset record on ledger A, the
        ' asset budget record on other ledgers.
        If Not isDisposable() Then
            If _LDG.Equals("A") Then
                ExceptionThower.BusinessRuleStop("Asset {0} is not disposable. Check Asset Record", _assetCode)
            Else
                ExceptionThower.BusinessRuleStop("Asset {0} is not disposable. Check Asset Budget Record", _assetCode)
            End If
        End If
        ' Loads this asset's ledger lines; an empty result ends the method with a journal that has
        ' no lines.
        _actualDepn = velvatix.BO.LA.LQList.GetByAsset(_assetCode)
        If _actualDepn.Count = 0 Then Exit Function
        ' Only the fields needed for grouping and summing are kept, and the list is materialised
        ' once so the Distinct and Aggregate queries below reuse it.
        Dim AclDpList = (From _lq In _actualDepn Where _lq.AssetInd = "I" OrElse _lq.AssetInd = "V" Select New With {.AccntCode = _lq.AccntCode, .ConvCode = _lq.ConvCode, .Amount = _lq.Amount, .OtherAmt = _lq.OtherAmt}).ToList
        ' The Key modifier makes VB anonymous types compare by value, which Distinct needs;
        ' without it each pair would count as distinct and the same account would be reversed more
        ' than once.
        For Each accConv In (From bv In AclDpList Select New With {Key .accnt = bv.AccntCode, Key .conv = bv.ConvCode}).Distinct
            Dim tAccnt As String = accConv.accnt
            Dim tConv As String = accConv.conv
            Dim AccConvOAmtSum = Aggregate bv In AclDpList Where bv.AccntCode = tAccnt AndAlso bv.ConvCode = tConv Into AMT = Sum(bv.Amount), OAMT = Sum(bv.OtherAmt)
            CreateDisposalJI.AddReversalOfAssetValue(Me, tAccnt, "V", AccConvOAmtSum.AMT, tConv, AccConvOAmtSum.OAMT)
        Next
        ' Depreciation lines, marked D, are grouped and reversed in the same way as the value
        ' lines above, so each pair gets one reversal.
        Dim AlADList = (From _lq In _actualDepn Where _lq.AssetInd = "D" Select New With {.AccntCode = _lq.AccntCode, .ConvCode = _lq.ConvCode, .Amount = _lq.Amount, .OtherAmt = _lq.OtherAmt}).ToList
        For Each accConv In (From dv In AlADList Select New With {Key .accnt = dv.AccntCode, Key .conv = dv.ConvCode}).Distinct()
            Dim tAccnt As String = accConv.accnt
            Dim tConv As String = accConv.conv
            Dim AccConvOAmtSum = Aggregate dv In AlADList Where dv.AccntCode = tAccnt AndAlso dv.ConvCode = tConv Into AMT = Sum(dv.Amount), OAMT = Sum(dv.OtherAmt)
            CreateDisposalJI.AddReversalOfAssetValue(Me, tAccnt, "D", AccConvOAmtSum.AMT, tConv, AccConvOAmtSum.OAMT)
        Next
        ' The loop runs over a clone because it adds lines to the journal itself, and adding to
        ' the collection being enumerated would break the enumeration.
        For Each l As JILine In CreateDisposalJI.Clone
            ' Swapping C and D and moving the line to the P&L disposal account makes each reversal
            ' post against that account, so every reversal is matched by an equal and opposite
            ' line. The asset indicator is cleared on these offset lines.
            l.D_C = If(l.D_C = "C", "D", "C")
            l.AccntCode = _plDisposalAccount
            l.AssetInd = String.Empty
            CreateDisposalJI.AddLine(l)
        Next
        ' Runs the journal's own validation after all lines are in place.
        CreateDisposalJI.CheckRules()
    End Function

#End Region

#Region "Create and Update"

    ''' <summary>
    ''' Private, so instances come only from GetDITemplate.
    ''' </summary>
    Private Sub New(ByVal assetCode As String)
        _assetCode = assetCode 'must always a to set
    End Sub

    ''' <summary>
    ''' Creates a DI for the given ledger and fills its settings from the stored template. If no
    ''' template is stored, or the stored text is not valid XML, the fields keep their current
    ''' values (the Shared ones may hold values set earlier) or end up empty. Validation runs at the
    ''' end so broken rules show straight away.
    ''' </summary>
    Public Shared Function GetDITemplate(ByVal Ledger As String) As DI
        GetDITemplate = New DI(String.Empty)
        GetDITemplate._LDG = Ledger
        Dim rr As New RFMSCRepository
        ' Fallback document that has none of the expected elements, so each lookup below yields
        ' Nothing and Nz turns it into an empty string.
        Dim xr As XElement = <DI><NL/></DI>
        If rr.DataExists(STR_DITemplate) Then
            ' A parse failure is logged and swallowed, leaving the fallback document in xr.
            Dim strCriteria = rr.LoadFromRepository(STR_DITemplate, False)
            Try
                xr = XElement.Parse(strCriteria)
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
            ' The VB XML Value extension returns the text of the first matching element at any
            ' depth, or Nothing when none matches.
            GetDITemplate.PlDisposalAccount = Nz(xr.Descendants("PlDisposalAccount").Value, String.Empty)
            GetDITemplate.DisposalSuspenseAccount = Nz(xr.Descendants("DisposalSuspenseAccount").Value, String.Empty)
            GetDITemplate.AnalT0 = Nz(xr.Descendants("AnalT0").Value, String.Empty)
            GetDITemplate.AnalT1 = Nz(xr.Descendants("AnalT1").Value, String.Empty)
            GetDITemplate.AnalT2 = Nz(xr.Descendants("AnalT2").Value, String.Empty)
            GetDITemplate.AnalT3 = Nz(xr.Descendants("AnalT3").Value, String.Empty)
            GetDITemplate.AnalT4 = Nz(xr.Descendants("AnalT4").Value, String.Empty)
            GetDITemplate.AnalT5 = Nz(xr.Descendants("AnalT5").Value, String.Empty)
            GetDITemplate.AnalT6 = Nz(xr.Descendants("AnalT6").Value, String.Empty)
            GetDITemplate.AnalT7 = Nz(xr.Descendants("AnalT7").Value, String.Empty)
            GetDITemplate.AnalT8 = Nz(xr.Descendants("AnalT8").Value, String.Empty)
            GetDITemplate.AnalT9 = Nz(xr.Descendants("AnalT9").Value, String.Empty)
        End If
        GetDITemplate.ValidationRules.CheckRules()
    End Function

    ''' <summary>
    ''' Turns codes into a comma-separated list of quoted SQL literals for an IN clause. The callers
    ''' return early on an empty set, so the list is never empty there.
    ''' </summary>
    Private Shared Function ToSqlInList(ByVal codes As IEnumerable(Of String)) As String
        Return String.Join(",", codes.Select(Function(c) ToSqlLiteral(c)).ToArray)
    End Function

    ''' <summary>
    ''' Quotes one code for SQL. A code already wrapped in single quotes is unwrapped and un-doubled
    ''' first, so quoting is never applied twice. Both AB'C and 'AB''C' become 'AB''C'.
    ''' </summary>
    Private Shared Function ToSqlLiteral(ByVal code As String) As String
        If code Is Nothing Then code = String.Empty
        If code.Length >= 2 AndAlso code.StartsWith("'") AndAlso code.EndsWith("'") Then
            code = code.Substring(1, code.Length - 2).Replace("''", "'")
        End If
        Return "'" & code.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Recalculates the summary columns of the given assets from the ledger table. For ledger A it
    ''' updates SSRFFVR; for budget ledgers it updates SSRFFBR filtered by BUDGET. All statements
    ''' are sent as one script, and the method returns what SQLCommander.RunInsertUpdate returns, or
    ''' 0 when no assets are given or the ledger is H.
    ''' </summary>
    Public Shared Function UpdateAssetRecord(ByVal Assets As IEnumerable(Of String)) As Integer
        If Assets.Count = 0 Then Return 0
        Dim ldg As String = Context.velvatixContext.CurrentLDG
        If ldg = "H" Then Return 0
        Dim becode As String = Context.velvatixContext.CurrentBECode
        Dim assetsX As String = ToSqlInList(Assets)
        ' Ledger table name from the ledger code and business entity. Ledger A maps to L, so
        ' ledger A with entity X gives SALFLDGX, and ledger B gives SABFLDGX.
        Dim tDILT As String = String.Format("SA{0}FLDG{1}", ldg.Replace("A", "L"), becode)
        Dim strSQLcomand As String = String.Empty
        If ldg = "A" Then
            Dim tAssetTableName = "SSRFFVR"

            ' The script is built as text nodes of an XElement, and Value joins them into one
            ' string; values from code go in as plain text.
            Dim sC As New XElement("Script")
            ' Resetting first means an asset with no matching ledger rows ends with zero gross and
            ' depreciation, because the later joined updates skip such assets.
            sC.Add(vbLf & " --RESET VALUES" & vbLf & "UPDATE ")
            sC.Add(tAssetTableName)
            sC.Add(" " & vbLf & "SET BASE_GROSS = 0, BASE_DEP = 0, OTHER_GROS = 0, OTHER_DEP = 0, LAST_PERD = '' " & vbLf & "WHERE ")
            sC.Add(tAssetTableName)
            sC.Add(".ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(") AND SUN_DB = '")
            sC.Add(becode)
            sC.Add("'                                " & vbLf & _
"                                " & vbLf & _
"-- UPDATE GROSS VALUE" & vbLf & _
"UPDATE ")
            sC.Add(tAssetTableName)
            sC.Add(" " & vbLf & _
"SET BASE_GROSS = ABS(BOOK.VALUE_BASE), OTHER_GROS = ABS(BOOK.VALUE_OTHER)" & vbLf & _
"FROM (SELECT ASSET_CODE, SUM(AMOUNT) AS VALUE_BASE, SUM(OTHER_AMT) AS VALUE_OTHER FROM ")
            sC.Add(tDILT)
            sC.Add(vbLf & _
        vbTab & "  WHERE (ASSET_IND = 'I') OR (ASSET_IND = 'V')" & vbLf & _
        vbTab & "  GROUP BY ASSET_CODE HAVING ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(") ) BOOK" & vbLf & _
"WHERE " & vbLf & _
"    ")
            sC.Add(tAssetTableName)
            sC.Add(".ASSET_CODE = BOOK.ASSET_CODE  AND SUN_DB = '")
            sC.Add(becode)
            sC.Add("'" & vbLf & _
"" & vbLf & _
"--UPDATE DEPRECIATION VALUE" & vbLf & _
"UPDATE ")
            sC.Add(tAssetTableName)
            ' Depreciation is the absolute sum of D ledger lines, so it is stored as a positive
            ' value like gross.
            sC.Add(" " & vbLf & _
"SET BASE_DEP = ABS(DEPN.VALUE_BASE), OTHER_DEP = ABS(DEPN.VALUE_OTHER) " & vbLf & _
"FROM (SELECT ASSET_CODE, SUM(AMOUNT) AS VALUE_BASE, SUM(OTHER_AMT) AS VALUE_OTHER FROM ")
            sC.Add(tDILT)
            sC.Add(vbLf & _
"      WHERE (ASSET_IND = 'D')" & vbLf & _
"      GROUP BY ASSET_CODE HAVING ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(")) DEPN" & vbLf & _
"WHERE " & vbLf & _
"    ")
            sC.Add(tAssetTableName)
            sC.Add(".ASSET_CODE = DEPN.ASSET_CODE  AND SUN_DB = '")
            sC.Add(becode)
            sC.Add("'" & vbLf & _
"" & vbLf & _
"--CALCULATE REMAINING" & vbLf & _
"UPDATE ")
            sC.Add(tAssetTableName)
            ' Net must run after the gross and depreciation updates, since it reads the values
            ' those statements just wrote.
            sC.Add(vbLf & _
"SET BASE_NET = (BASE_GROSS - BASE_DEP),OTHER_NET = (OTHER_GROS - OTHER_DEP)" & vbLf & _
"WHERE SUN_DB = '")
            sC.Add(becode)
            sC.Add("' AND ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(")" & vbLf & _
"" & vbLf & _
"--UPDATE LAST_TRANS n TRANS_PRES" & vbLf & _
"UPDATE ")
            sC.Add(tAssetTableName)
            ' The highest period, cast to eight characters in YYYYPPP form, is reshaped to
            ' PPP/YYYY. Ledger rows with a blank asset code are left out.
            sC.Add(vbLf & _
"SET TRANS_PRES = 'Y', LAST_TRANS = LEDGER.TRANS_DATE, LAST_PERD =  substring(LEDGER.LPERIOD ,5,3) + '/' + substring(LEDGER.LPERIOD ,1,4) " & vbLf & _
"FROM (SELECT ASSET_CODE, MAX(TRANS_DATE) AS TRANS_DATE, cast(MAX(PERIOD) as char(8)) AS LPERIOD FROM ")
            sC.Add(tDILT)
            sC.Add(" " & vbLf & _
        "        WHERE NOT ASSET_CODE = ''" & vbLf & _
        "        GROUP BY ASSET_CODE HAVING ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(") ) LEDGER" & vbLf & _
"WHERE SUN_DB = '")
            sC.Add(becode)
            sC.Add("' AND  ")
            sC.Add(tAssetTableName)
            sC.Add(".ASSET_CODE = LEDGER.ASSET_CODE" & vbLf & _
"" & vbLf & _
"            ")

            strSQLcomand = sC.Value
        ElseIf ldg <> "H" Then
            ' Budget path: the same statement order as the register path, with every update also
            ' filtered on BUDGET equal to the ledger code.
            Dim tAssetTableName = "SSRFFBR"

            Dim sC As New XElement("Script")
            sC.Add(vbLf & "--RESET  VALUES" & vbLf & "UPDATE ")
            sC.Add(tAssetTableName)
            sC.Add(" " & vbLf & "SET BASE_GROSS = 0, BASE_DEP = 0, OTHER_GROS = 0, OTHER_DEP = 0, LAST_PERD = '' " & vbLf & "WHERE ")
            sC.Add(tAssetTableName)
            sC.Add(".ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(") AND SUN_DB = '")
            sC.Add(becode)
            sC.Add("' AND BUDGET = '")
            sC.Add(ldg)
            sC.Add("'                                " & vbLf & _
"                                " & vbLf & _
"-- UPDATE GROSS VALUE" & vbLf & _
"UPDATE ")
            sC.Add(tAssetTableName)
            sC.Add(" " & vbLf & _
"SET BASE_GROSS = ABS(BOOK.VALUE_BASE), OTHER_GROS = ABS(BOOK.VALUE_OTHER)" & vbLf & _
"FROM (SELECT ASSET_CODE, SUM(AMOUNT) AS VALUE_BASE, SUM(OTHER_AMT) AS VALUE_OTHER FROM ")
            sC.Add(tDILT)
            sC.Add(vbLf & _
vbTab & "  WHERE (ASSET_IND = 'I') OR (ASSET_IND = 'V')" & vbLf & _
vbTab & "  GROUP BY ASSET_CODE HAVING ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(") ) BOOK" & vbLf & _
"WHERE " & vbLf & _
"    ")
            sC.Add(tAssetTableName)
            sC.Add(".ASSET_CODE = BOOK.ASSET_CODE  AND SUN_DB = '")
            sC.Add(becode)
            sC.Add("' AND BUDGET = '")
            sC.Add(ldg)
            sC.Add("'" & vbLf & _
"" & vbLf & _
"--UPDATE DEPRECIATION VALUE" & vbLf & _
"UPDATE ")
            sC.Add(tAssetTableName)
            sC.Add(" " & vbLf & _
"SET BASE_DEP = ABS(DEPN.VALUE_BASE), OTHER_DEP = ABS(DEPN.VALUE_OTHER) " & vbLf & _
"FROM (SELECT ASSET_CODE, SUM(AMOUNT) AS VALUE_BASE, SUM(OTHER_AMT) AS VALUE_OTHER FROM ")
            sC.Add(tDILT)
            sC.Add(vbLf & _
"      WHERE (ASSET_IND = 'D')" & vbLf & _
"      GROUP BY ASSET_CODE HAVING ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(")) DEPN" & vbLf & _
"WHERE " & vbLf & _
"    ")
            sC.Add(tAssetTableName)
            sC.Add(".ASSET_CODE = DEPN.ASSET_CODE  AND SUN_DB = '")
            sC.Add(becode)
            sC.Add("' AND BUDGET = '")
            sC.Add(ldg)
            sC.Add("'" & vbLf & _
"" & vbLf & _
"--CALCULATE REMAINING" & vbLf & _
"UPDATE ")
            sC.Add(tAssetTableName)
            sC.Add(vbLf & _
"SET BASE_NET = (BASE_GROSS - BASE_DEP),OTHER_NET = (OTHER_GROS - OTHER_DEP)" & vbLf & _
"WHERE SUN_DB = '")
            sC.Add(becode)
            sC.Add("' AND BUDGET = '")
            sC.Add(ldg)
            sC.Add("' AND ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(") " & vbLf & _
"" & vbLf & _
"--UPDATE LAST_TRANS n TRANS_PRES" & vbLf & _
"UPDATE ")
            sC.Add(tAssetTableName)
            sC.Add(vbLf & _
"SET TRANS_PRES = 'Y', LAST_TRANS = LEDGER.TRANS_DATE, LAST_PERD =  substring(LEDGER.LPERIOD ,5,3) + '/' + substring(LEDGER.LPERIOD ,1,4) " & vbLf & _
"FROM (SELECT ASSET_CODE, MAX(TRANS_DATE) AS TRANS_DATE,  cast(MAX(PERIOD) as char(8)) AS LPERIOD  FROM ")
            sC.Add(tDILT)
            sC.Add(" " & vbLf & _
"        WHERE NOT ASSET_CODE = ''" & vbLf & _
"        GROUP BY ASSET_CODE HAVING ASSET_CODE IN (")
            sC.Add(assetsX)
            sC.Add(") ) LEDGER" & vbLf & _
"WHERE SUN_DB = '")
            sC.Add(becode)
            sC.Add("' AND BUDGET = '")
            sC.Add(ldg)
            sC.Add("' AND  ")
            sC.Add(tAssetTableName)
            sC.Add(".ASSET_CODE = LEDGER.ASSET_CODE" & vbLf & _
"            ")

            strSQLcomand = sC.Value
        End If
        Return SQLCommander.RunInsertUpdate(strSQLcomand, "", 0)
    End Function

    ''' <summary>
    ''' Sets the DISPOSED flag to Y for the given assets in the register or budget asset table for
    ''' the current business entity. It returns 0 when no assets are given or the ledger is H.
    ''' </summary>
    Public Shared Function UpdateAssetRecordAsDisposed(ByVal Assets As IEnumerable(Of String)) As Integer
        If Assets.Count = 0 Then Return 0
        Dim ldg As String = Context.velvatixContext.CurrentLDG
        If ldg = "H" Then Return 0
        Dim becode As String = Context.velvatixContext.CurrentBECode
        Dim assetsX As String = ToSqlInList(Assets)
        Dim tDILT As String = String.Format("SA{0}FLDG{1}", ldg.Replace("A", "L"), becode)
        Dim strSQLcomand As String = String.Empty
        If ldg = "A" Then
            Dim tAssetTableName = "SSRFFVR"
            Dim sc As New XElement("Script")
            sc.Add(vbLf & "--SET DISPOSED MARKER" & vbLf & "UPDATE ")
            sc.Add(tAssetTableName)
            sc.Add(" SET [DISPOSED] = 'Y'  WHERE [SUN_DB] = '")
            sc.Add(becode)
            sc.Add("' AND ASSET_CODE IN (")
            sc.Add(assetsX)
            sc.Add(")" & vbLf & _
"" & vbLf & _
"            ")
            strSQLcomand = sc.Value
        Else
            If ldg <> "H" Then
                Dim tAssetTableName = "SSRFFBR"
                Dim sc As New XElement("Script")
                sc.Add(vbLf & "--SET DISPOSED MARKER" & vbLf & "UPDATE ")
                sc.Add(tAssetTableName)
                sc.Add(" SET [DISPOSED] = 'Y'  WHERE [SUN_DB] = '")
                sc.Add(becode)
                sc.Add("' AND BUDGET = '")
                sc.Add(ldg)
                sc.Add("' AND ASSET_CODE IN (")
                sc.Add(assetsX)
                sc.Add(")" & vbLf & _
"" & vbLf & _
"            ")
                strSQLcomand = sc.Value
            End If
        End If
        Return SQLCommander.RunInsertUpdate(strSQLcomand, "", 0)
    End Function

#End Region

#Region "Validation"

    ''' <summary>
    ''' Shared check for the analysis codes. It passes when the category is marked non-validated or
    ''' the property is empty; otherwise the code must be live in CATMInfoList for that category.
    ''' </summary>
    Private Shared Function TValidator(Of T As DI, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        Dim aCode As String = e.AnalysisCategory
        If NDInfoList.NonValidated(aCode) Then Return True
        ' The property is read by name through late binding, so the PropertyName in each
        ' AnalRuleArg must exactly match a public property of DI.
        Dim AnalysisCode As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(AnalysisCode) Then Return True
        Return CATMInfoList.ContainsLiveCode(Target, e)
    End Function
    'add business rules
    Private Sub AddSharedCommonRules()
        ' Required-field checks run at priority 0 and live-account checks at priority 1, so an
        ' account is checked against live codes only after the required rules.
        With ValidationRules
            .AddRule(AddressOf CommonRules.StringRequired, "DisposalPeriodFrom", 0)
            .AddRule(AddressOf CommonRules.StringRequired, "PlDisposalAccount", 0)
            .AddRule(AddressOf CommonRules.StringRequired, "DisposalSuspenseAccount", 0)
            .AddRule(AddressOf CAInfoList.ContainsLiveCode, "PlDisposalAccount", 1)
            .AddRule(AddressOf CAInfoList.ContainsLiveCode, "DisposalSuspenseAccount", 1)
            ' Each rule ties a property to its analysis category, AnalT0 to T0 and so on through
            ' AnalT9 to T9.
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT0", "T0"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT1", "T1"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT2", "T2"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT3", "T3"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT4", "T4"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT5", "T5"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT6", "T6"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT7", "T7"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT8", "T8"))
            .AddRule(Of DI, AnalRuleArg)(AddressOf TValidator, New AnalRuleArg("AnalT9", "T9"))
        End With
    End Sub

    ' add business rules
    Protected Overrides Sub AddBusinessRules()
        ' This class's rules are added before the base class adds its own.
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

End Class
End Namespace
