' Holds one company's settings record as a CSLA editable business object, with every value kept as
' a string field and saved together as XML attributes in one row of the velvatix_RFMSCs table.
' GetLEX serves a cached copy shared by the whole process, loaded through DataPortal_Fetch, which
' parses the row's PSM_DATA into the fields. Save commits edits and clears that cache, then lets
' CSLA call DataPortal_Insert or DataPortal_Update; both rebuild the XML and write it through
' velvatix_RFMSC_InsertUpdate. The row is found by the current company code held in the shared
' _DTB, so the code in force when an instance is created decides which row is read and written.
' NewLEX succeeds only when ExistsCommand finds no row yet, and the IGenPartObject members let
' generic callers fetch the record by an id that is ignored.
Imports System.Xml.Linq

Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Security
Imports Csla.Validation

Namespace LA

''' <summary>
''' Every instance reports the ZLE constant as its identity, so CSLA treats any two instances as the
''' same object. Most string properties share one setter pattern: Nothing becomes an empty string,
''' CanWriteProperty is checked, and PropertyHasChanged is raised only when the value really
''' differs.
''' </summary>
<Serializable()> _
Public Class LEX
    Inherits BusinessBase(Of LEX)
    Implements velvatix.Helper.IGenPartObject, System.IComparable
#Region "Declarations"
    ''' <summary>
    ''' Table code for this record: it is written as VELVATIX_TB on save, matched by the fetch and
    ''' existence queries, and returned as the object id.
    ''' </summary>
    Public Const ZLE As String = "ZLE"
    ''' <summary>
    ''' Backing store for both BaseAmountIsPivot and OtherAmountIsPivot; the two flags read one
    ''' shared code, so setting either flag to True replaces the other's letter.
    ''' </summary>
    Private _pivotAmount As String = String.Empty
	Private _forexJrnalType As String = String.Empty
	Private _reportCurrency As String = String.Empty
	Private _lexExtDesc0 As String = String.Empty
	Private _lexExtDesc1 As String = String.Empty
	Private _lexExtDesc2 As String = String.Empty
	Private _lexExtDesc3 As String = String.Empty
	Private _lexExtDesc4 As String = String.Empty
	Private _lexExtDate0 As String = String.Empty
	Private _lexExtDate1 As String = String.Empty
	Private _lexExtDate2 As String = String.Empty
	Private _lexExtDate3 As String = String.Empty
	Private _lexExtDate4 As String = String.Empty
	Private _lexDocNumber1 As String = String.Empty
	Private _lexDocNumber2 As String = String.Empty
	Private _lexDocNumber3 As String = String.Empty
	Private _lexDocNumber4 As String = String.Empty
	Private _cv4ConvCode As String = String.Empty
	Private _cv5ConvCode As String = String.Empty
	Private _v1 As String = String.Empty
	Private _v2 As String = String.Empty
	Private _v3 As String = String.Empty
	Private _v4 As String = String.Empty
	Private _v5 As String = String.Empty
	Private _decLoanTxnAmount As String = String.Empty
	Private _decLoanValue1 As String = String.Empty
	Private _decLoanValue2 As String = String.Empty
	Private _decLoanValue3 As String = String.Empty
	Private _decLoanValue4 As String = String.Empty
	Private _decLoanValue5 As String = String.Empty
	''' <summary>
	''' Single letter shared by AttachedToJournal, RenameFile and DeleteFile; an empty value reads
	''' as RenameFile.
	''' </summary>
	Private _afterImportAction As String = String.Empty
	Private _forceConvCodeForLoan As String = String.Empty
	''' <summary>
	''' Cache used by GetLEX, paired with _LEXInfoDTB, which records the company code the cached
	''' instance was fetched for; both are Shared, so one copy serves the whole process.
	''' </summary>
	Private Shared _LEXInfo As LEX
	Private Shared _LEXInfoDTB As String = String.Empty

    ''' <summary>
    ''' Raw XML text of the record: set from PSM_DATA on fetch and rebuilt on insert; it is typed
    ''' Object, so CStr converts it when it is passed to velvatix_RFMSC_InsertUpdate.
    ''' </summary>
    Private _data As Object = String.Empty
    ''' <summary>
    ''' Company code shared by all instances; the fetch query and the insert call both read it for
    ''' the database and key columns.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
#End Region

#Region "Properties"

    'True if pivot amount is Local/base
	Public Property BaseAmountIsPivot As Boolean
		Get
			Return _pivotAmount.MatchesRegExp("B", True)
		End Get
		Set(value As Boolean)
			' Comparing with the current flag first means an unchanged assignment raises no
			' notifications; both names are raised because both flags derive from the same field.
			If BaseAmountIsPivot <> value Then
				If value Then _pivotAmount = "B"
				PropertyHasChanged("BaseAmountIsPivot")
				PropertyHasChanged("OtherAmountIsPivot")
			End If
		End Set
	End Property
	Public Property OtherAmountIsPivot As Boolean
		Get
			Return _pivotAmount.MatchesRegExp("O", True)
		End Get
		Set(value As Boolean)
			If OtherAmountIsPivot <> value Then
				' Example: with _pivotAmount "B", setting OtherAmountIsPivot to True stores "O",
				' and BaseAmountIsPivot, which tests the same field, is now checked against "O".
				If value Then _pivotAmount = "O"
				PropertyHasChanged("OtherAmountIsPivot")
				PropertyHasChanged("BaseAmountIsPivot")
			End If
		End Set
	End Property
	Public Property ForexJournalType As String
		Get
			Return _forexJrnalType
		End Get
		Set(ByVal value As String)
			' Turning Nothing into an empty string keeps the field non-Nothing; Equals here and
			' the Trim calls in DataPortal_Insert depend on that.
			If value Is Nothing Then value = String.Empty
			If Not _forexJrnalType.Equals(value) Then
				_forexJrnalType = value
				PropertyHasChanged("ForexJournalType")
			End If
		End Set
	End Property
	Public Property ReportCurrency As String
		Get
			Return _reportCurrency
		End Get
		Set(ByVal value As String)
			' With True as the second argument, CanWriteProperty throws when the current user may
			' not write this property, so the value stays unchanged.
			CanWriteProperty("ReportCurrency", True)
			If value Is Nothing Then value = String.Empty
			If Not _reportCurrency.Equals(value) Then
				_reportCurrency = value
				PropertyHasChanged("ReportCurrency")
			End If
		End Set
	End Property
	Public Property LexExtDesc0 As String
		Get
			Return _lexExtDesc0
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDesc0", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDesc0.Equals(value) Then
				_lexExtDesc0 = value
				PropertyHasChanged("LexExtDesc0")
			End If
		End Set
	End Property
	Public Property LexExtDesc1 As String
		Get
			Return _lexExtDesc1
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDesc1", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDesc1.Equals(value) Then
				_lexExtDesc1 = value
				PropertyHasChanged("LexExtDesc1")
			End If
		End Set
	End Property
	Public Property LexExtDesc2 As String
		Get
			Return _lexExtDesc2
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDesc2", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDesc2.Equals(value) Then
				_lexExtDesc2 = value
				PropertyHasChanged("LexExtDesc2")
			End If
		End Set
	End Property
	Public Property LexExtDesc3 As String
		Get
			Return _lexExtDesc3
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDesc3", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDesc3.Equals(value) Then
				_lexExtDesc3 = value
				PropertyHasChanged("LexExtDesc3")
			End If
		End Set
	End Property
	Public Property LexExtDesc4 As String
		Get
			Return _lexExtDesc4
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDesc4", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDesc4.Equals(value) Then
				_lexExtDesc4 = value
				PropertyHasChanged("LexExtDesc4")
			End If
		End Set
	End Property
	Public Property LexExtDate0 As String
		Get
			Return _lexExtDate0
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDate0", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDate0.Equals(value) Then
				_lexExtDate0 = value
				PropertyHasChanged("LexExtDate0")
			End If
		End Set
	End Property
	Public Property LexExtDate1 As String
		Get
			Return _lexExtDate1
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDate1", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDate1.Equals(value) Then
				_lexExtDate1 = value
				PropertyHasChanged("LexExtDate1")
			End If
		End Set
	End Property
	Public Property LexExtDate2 As String
		Get
			Return _lexExtDate2
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDate2", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDate2.Equals(value) Then
				_lexExtDate2 = value
				PropertyHasChanged("LexExtDate2")
			End If
		End Set
	End Property
	Public Property LexExtDate3 As String
		Get
			Return _lexExtDate3
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDate3", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDate3.Equals(value) Then
				_lexExtDate3 = value
				PropertyHasChanged("LexExtDate3")
			End If
		End Set
	End Property
	Public Property LexExtDate4 As String
		Get
			Return _lexExtDate4
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexExtDate4", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexExtDate4.Equals(value) Then
				_lexExtDate4 = value
				PropertyHasChanged("LexExtDate4")
			End If
		End Set
	End Property
	Public Property LexDocNumber1 As String
		Get
			Return _lexDocNumber1
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexDocNumber1", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexDocNumber1.Equals(value) Then
				_lexDocNumber1 = value
				PropertyHasChanged("LexDocNumber1")
			End If
		End Set
	End Property
	Public Property LexDocNumber2 As String
		Get
			Return _lexDocNumber2
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexDocNumber2", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexDocNumber2.Equals(value) Then
				_lexDocNumber2 = value
				PropertyHasChanged("LexDocNumber2")
			End If
		End Set
	End Property
	Public Property LexDocNumber3 As String
		Get
			Return _lexDocNumber3
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexDocNumber3", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexDocNumber3.Equals(value) Then
				_lexDocNumber3 = value
				PropertyHasChanged("LexDocNumber3")
			End If
		End Set
	End Property
	Public Property LexDocNumber4 As String
		Get
			Return _lexDocNumber4
		End Get
		Set(ByVal value As String)
			CanWriteProperty("LexDocNumber4", True)
			If value Is Nothing Then value = String.Empty
			If Not _lexDocNumber4.Equals(value) Then
				_lexDocNumber4 = value
				PropertyHasChanged("LexDocNumber4")
			End If
		End Set
	End Property
	Public Property Cv4ConvCode As String
		Get
			Return _cv4ConvCode
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Cv4ConvCode", True)
			If value Is Nothing Then value = String.Empty
			If Not _cv4ConvCode.Equals(value) Then
				_cv4ConvCode = value
				PropertyHasChanged("Cv4ConvCode")
			End If
		End Set
	End Property
	Public Property Cv5ConvCode As String
		Get
			Return _cv5ConvCode
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Cv5ConvCode", True)
			If value Is Nothing Then value = String.Empty
			If Not _cv5ConvCode.Equals(value) Then
				_cv5ConvCode = value
				PropertyHasChanged("Cv5ConvCode")
			End If
		End Set
	End Property
	Public Property Value1 As String
		Get
			Return _v1
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Value1", True)
			If value Is Nothing Then value = String.Empty
			If Not _v1.Equals(value) Then
				_v1 = value
				PropertyHasChanged("Value1")
			End If
		End Set
	End Property
	Public Property Value2 As String
		Get
			Return _v2
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Value2", True)
			If value Is Nothing Then value = String.Empty
			If Not _v2.Equals(value) Then
				_v2 = value
				PropertyHasChanged("Value2")
			End If
		End Set
	End Property
	Public Property Value3 As String
		Get
			Return _v3
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Value3", True)
			If value Is Nothing Then value = String.Empty
			If Not _v3.Equals(value) Then
				_v3 = value
				PropertyHasChanged("Value3")
			End If
		End Set
	End Property
	Public Property Value4 As String
		Get
			Return _v4
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Value4", True)
			If value Is Nothing Then value = String.Empty
			If Not _v4.Equals(value) Then
				_v4 = value
				PropertyHasChanged("Value4")
			End If
		End Set
	End Property
	Public Property Value5 As String
		Get
			Return _v5
		End Get
		Set(ByVal value As String)
			CanWriteProperty("Value5", True)
			If value Is Nothing Then value = String.Empty
			If Not _v5.Equals(value) Then
				_v5 = value
				PropertyHasChanged("Value5")
			End If
		End Set
	End Property
	Public Property DecLoanTxnAmount As String
		Get
			' The getter returns the field passed through Nz with 2, while the setter stores and
			' DataPortal_Insert writes the raw field, so the XML holds the text as it was set, not
			' the getter's result.
			Return _decLoanTxnAmount.Nz(2)
		End Get
		Set(ByVal value As String)
			CanWriteProperty("DecLoanTxnAmount", True)
			If value Is Nothing Then value = String.Empty
			If Not _decLoanTxnAmount.Equals(value) Then
				_decLoanTxnAmount = value
				PropertyHasChanged("DecLoanTxnAmount")
			End If
		End Set
	End Property
	Public Property DecLoanValue1 As String
		Get
			Return _decLoanValue1.Nz(2)
		End Get
		Set(ByVal value As String)
			CanWriteProperty("DecLoanValue1", True)
			If value Is Nothing Then value = String.Empty
			If Not _decLoanValue1.Equals(value) Then
				_decLoanValue1 = value
				PropertyHasChanged("DecLoanValue1")
			End If
		End Set
	End Property
	Public Property DecLoanValue2 As String
		Get
			Return _decLoanValue2.Nz(2)
		End Get
		Set(ByVal value As String)
			CanWriteProperty("DecLoanValue2", True)
			If value Is Nothing Then value = String.Empty
			If Not _decLoanValue2.Equals(value) Then
				_decLoanValue2 = value
				PropertyHasChanged("DecLoanValue2")
			End If
		End Set
	End Property
	Public Property DecLoanValue3 As String
		Get
			Return _decLoanValue3.Nz(2)
		End Get
		Set(ByVal value As String)
			CanWriteProperty("DecLoanValue3", True)
			If value Is Nothing Then value = String.Empty
			If Not _decLoanValue3.Equals(value) Then
				_decLoanValue3 = value
				PropertyHasChanged("DecLoanValue3")
			End If
		End Set
	End Property
	Public Property DecLoanValue4 As String
		Get
			Return _decLoanValue4.Nz(2)
		End Get
		Set(ByVal value As String)
			CanWriteProperty("DecLoanValue4", True)
			If value Is Nothing Then value = String.Empty
			If Not _decLoanValue4.Equals(value) Then
				_decLoanValue4 = value
				PropertyHasChanged("DecLoanValue4")
			End If
		End Set
	End Property
	Public Property DecLoanValue5 As String
		Get
			Return _decLoanValue5.Nz(2)
		End Get
		Set(ByVal value As String)
			CanWriteProperty("DecLoanValue5", True)
			If value Is Nothing Then value = String.Empty
			If Not _decLoanValue5.Equals(value) Then
				_decLoanValue5 = value
				PropertyHasChanged("DecLoanValue5")
			End If
		End Set
	End Property
	Public Property AttachedToJournal As Boolean
		Get
			' All three after-import flags read _afterImportAction, so each setter writes its own
			' letter and raises all three names; assigning False is ignored, so a flag is cleared
			' only by setting another flag to True.
			Return _afterImportAction.MatchesRegExp("A", True)
		End Get
		Set(value As Boolean)
			If value Then
				_afterImportAction = "A"
				PropertyHasChanged("AttachedToJournal")
                PropertyHasChanged("RenameFile")
                PropertyHasChanged("DeleteFile")
            End If
		End Set
	End Property
	Public Property RenameFile As Boolean
		Get
            ' An empty stored action counts as rename: a record fetched without the
            ' _afterImportAction attribute reads RenameFile True and the other two flags from an
            ' empty field.
            Return _afterImportAction.MatchesRegExp("R", True) OrElse String.IsNullOrEmpty(_afterImportAction)
        End Get
		Set(value As Boolean)
            If value Then
                _afterImportAction = "R"
                PropertyHasChanged("AttachedToJournal")
                PropertyHasChanged("RenameFile")
                PropertyHasChanged("DeleteFile")
            End If
		End Set
	End Property
	Public Property DeleteFile As Boolean
		Get
            Return _afterImportAction.MatchesRegExp("D", True)
		End Get
		Set(value As Boolean)
            If value Then
                _afterImportAction = "D"
                PropertyHasChanged("AttachedToJournal")
                PropertyHasChanged("RenameFile")
                PropertyHasChanged("DeleteFile")
            End If
        End Set
	End Property
	Public Property ForceConvCodeForLoan As Boolean
		Get
            Return _forceConvCodeForLoan.MatchesRegExp("Y", True)
        End Get
		Set(ByVal value As Boolean)
			If ForceConvCodeForLoan <> value Then
				' The field stores text, "Y" when on and empty when off, and that text is what
				' DataPortal_Insert writes into the XML.
				_forceConvCodeForLoan = If(value, "Y", String.Empty)
				PropertyHasChanged("ForceConvCodeForLoan")
			End If
		End Set
	End Property
#End Region

#Region "Methods"
	''' <summary>
	''' A constant id gives every instance the same CSLA identity, whatever company it belongs to.
	''' </summary>
	Protected Overrides Function GetIdValue() As Object  ' required
		Return ZLE
	End Function

	''' <summary>
	''' Reports every pair as equal, in line with the single identity from GetIdValue.
	''' </summary>
	Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
		Dim name As String = IDObject.ToString

		Return 0
	End Function

	Private Sub AddSharedCommonRules()
		' ReportCurrency is checked by CNInfoList.ContainsCode; while that rule is broken, IsValid
		' and therefore IsSavable are False, and Save throws INVALID.
		ValidationRules.AddRule(AddressOf CNInfoList.ContainsCode, "ReportCurrency")
	End Sub

	Protected Overrides Sub AddBusinessRules()
		AddSharedCommonRules()
		MyBase.AddBusinessRules()
	End Sub

	Private Sub New()
		' This writes the shared company code that Fetch and Insert read. The code in
		' force when the instance is built decides which company's row is loaded and saved.
		_DTB = velvatixContext.CurrentBECode
	End Sub

	''' <summary>
	''' Builds an instance directly, without the data portal, so nothing is fetched and every field
	''' keeps its empty default.
	''' </summary>
	Public Shared Function BlankLEX() As LEX
		Return New LEX
	End Function

	Public Shared Function NewLEX() As LEX
		' Refuses to create a second record: when ExistsCommand finds a row for the current
		' company, it throws SecurityException with the NOACCESS text formatted with the LEX
		' label; otherwise DataPortal.Create runs DataPortal_Create.
		If KeyDuplicated() Then Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("LEX")))
		Return DataPortal.Create(Of LEX)(New Criteria())
	End Function

	''' <summary>
	''' The ID is ignored; the result is the same as NewLEX.
	''' </summary>
	Public Shared Function NewBO(ByVal ID As String) As LEX
		Return NewLEX()
	End Function

	Public Shared Function GetLEX() As LEX
		' The cache is one shared instance for the process. It is fetched again when it is empty
		' or when the current company code no longer matches the one it was fetched for.
		' Constructor calls, BlankLEX included, do not change that recorded code.
		If _LEXInfo Is Nothing OrElse velvatixContext.CurrentBECode <> _LEXInfoDTB Then
			' Example: the cache was fetched under company A and the context now reports B; the
			' comparison fails, a fresh fetch runs, and _LEXInfoDTB becomes B, so later calls
			' under B reuse this instance.
			_LEXInfo = DataPortal.Fetch(Of LEX)(New Criteria())
			_LEXInfoDTB = velvatixContext.CurrentBECode
		End If
		Return _LEXInfo
	End Function

	Public Shared Sub InvalidateCache()
		' Clears only the instance and keeps _LEXInfoDTB; the Nothing check in GetLEX is enough to
		' force the next fetch.
		_LEXInfo = Nothing
	End Sub

	''' <summary>
	''' The ID is ignored, and callers receive the shared cached instance, so an edit made through
	''' one reference is seen by every other holder until a refetch replaces it.
	''' </summary>
	Public Shared Function GetBO(ByVal ID As String) As LEX
		Return GetLEX()
	End Function

	Public Shared Sub DeleteLEX()
	End Sub

	Public Overloads Overrides Function Save() As LEX
		' The dirty check comes before the validity check, so an untouched record throws NOTDIRTY
		' even when it is valid.
		If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
		If Not IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("LEX")))
		' ApplyEdit commits any open edit level. The cache is cleared before the write, so the
		' next GetLEX reads the saved row rather than the previously cached instance. MyBase.Save
		' then routes to DataPortal_Insert or DataPortal_Update.
		Me.ApplyEdit()
		InvalidateCache()
		Return MyBase.Save
	End Function

	''' <summary>
	''' Returns this instance itself, not a copy; the ID is ignored.
	''' </summary>
	Public Function CloneLEX(ByVal ID As String) As LEX
		Return Me
	End Function

	<RunLocal()> _
	Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
		' RunLocal keeps this on the client, and it only evaluates rules, so a new object starts
		' with empty fields and any broken ReportCurrency rule already recorded.
		ValidationRules.CheckRules()
	End Sub

	Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

		Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

			' Matches the company code in both VELVATIX_DB and KEY_FIELDS, with table ZLE, and
			' takes at most one row; when no row exists the loop never runs and every field stays
			' empty.
			Dim qry = From _LEX In ctx.DataContext.velvatix_RFMSCs Where _LEX.VELVATIX_DB = _DTB AndAlso _
					_LEX.VELVATIX_TB = ZLE AndAlso _LEX.KEY_FIELDS = _DTB Take 1

			For Each _row In qry
				' TrimEnd removes trailing padding from the stored text before it is parsed.
				_data = _row.PSM_DATA.TrimEnd
				Try
					' The stored form is one element whose attributes are named after the fields,
					' such as _reportCurrency; the @ accessor yields Nothing for a missing
					' attribute, and each read passes String.Empty as the fallback to DNz or Nz
					' before trimming.
					Dim xmlData As XElement = XElement.Parse(_data)
					_pivotAmount = DNz(xmlData.@_pivotAmount, String.Empty).Trim
					_reportCurrency = DNz(xmlData.@_reportCurrency, String.Empty).Trim
					_cv4ConvCode = DNz(xmlData.@_cv4ConvCode, String.Empty).Trim
					_cv5ConvCode = DNz(xmlData.@_cv5ConvCode, String.Empty).Trim
					_lexDocNumber1 = DNz(xmlData.@_lexDocNumber1, String.Empty).Trim
					_lexDocNumber2 = DNz(xmlData.@_lexDocNumber2, String.Empty).Trim
					_lexDocNumber3 = DNz(xmlData.@_lexDocNumber3, String.Empty).Trim
					_lexDocNumber4 = DNz(xmlData.@_lexDocNumber4, String.Empty).Trim
					_lexExtDesc0 = DNz(xmlData.@_lexExtDesc0, String.Empty).Trim
					_lexExtDesc1 = DNz(xmlData.@_lexExtDesc1, String.Empty).Trim
					_lexExtDesc2 = DNz(xmlData.@_lexExtDesc2, String.Empty).Trim
					_lexExtDesc3 = DNz(xmlData.@_lexExtDesc3, String.Empty).Trim
					_lexExtDesc4 = DNz(xmlData.@_lexExtDesc4, String.Empty).Trim
					_lexExtDate0 = DNz(xmlData.@_lexExtDate0, String.Empty).Trim
					_lexExtDate1 = DNz(xmlData.@_lexExtDate1, String.Empty).Trim
					_lexExtDate2 = DNz(xmlData.@_lexExtDate2, String.Empty).Trim
					_lexExtDate3 = DNz(xmlData.@_lexExtDate3, String.Empty).Trim
					_lexExtDate4 = DNz(xmlData.@_lexExtDate4, String.Empty).Trim
					_v1 = Nz(xmlData.@_v1, String.Empty).Trim
					_v2 = Nz(xmlData.@_v2, String.Empty).Trim
					_v3 = Nz(xmlData.@_v3, String.Empty).Trim
					_v4 = Nz(xmlData.@_v4, String.Empty).Trim
					_v5 = Nz(xmlData.@_v5, String.Empty).Trim
					_forexJrnalType = DNz(xmlData.@_forexJrnalType, String.Empty).Trim
					_forceConvCodeForLoan = DNz(xmlData.@_forceConvCodeForLoan, String.Empty).Trim
					_afterImportAction = DNz(xmlData.@_afterImportAction, String.Empty).Trim
					_decLoanTxnAmount = DNz(xmlData.@_decLoanTxnAmount, String.Empty).Trim
					_decLoanValue1 = DNz(xmlData.@_decLoanValue1, String.Empty).Trim
					_decLoanValue2 = DNz(xmlData.@_decLoanValue2, String.Empty).Trim
					_decLoanValue3 = DNz(xmlData.@_decLoanValue3, String.Empty).Trim
					_decLoanValue4 = DNz(xmlData.@_decLoanValue4, String.Empty).Trim
					_decLoanValue5 = DNz(xmlData.@_decLoanValue5, String.Empty).Trim
				Catch ex As Exception
					' If Parse throws, no field has been assigned yet; any exception is only
					' logged, so the fetch still succeeds with whatever fields were set before the
					' failure.
					TextLogger.Log(ex)
				End Try
			Next
		End Using
	End Sub

	Protected Overrides Sub DataPortal_Insert()
		Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
			' BONr is the company code again, so the key column equals the database column, which
			' is what the fetch filter expects.
			Dim BONr As String = _DTB
			Dim bo As LEX = Me
			' Each field is trimmed into an attribute of a dt element. Any field added here must
			' also be read in DataPortal_Fetch, or its saved value is lost on the next load.
			Dim xmlData As XElement = <dt _pivotAmount=<%= _pivotAmount.Trim %>
										 _reportCurrency=<%= _reportCurrency.Trim %>
										 _cv4ConvCode=<%= _cv4ConvCode.Trim %>
										 _cv5ConvCode=<%= _cv5ConvCode.Trim %>
										 _forexJrnalType=<%= _forexJrnalType.Trim %>
										 _lexDocNumber1=<%= _lexDocNumber1.Trim %>
										 _lexDocNumber2=<%= _lexDocNumber2.Trim %>
										 _lexDocNumber3=<%= _lexDocNumber3.Trim %>
										 _lexDocNumber4=<%= _lexDocNumber4.Trim %>
										 _lexExtDesc0=<%= _lexExtDesc0.Trim %>
										 _lexExtDesc1=<%= _lexExtDesc1.Trim %>
										 _lexExtDesc2=<%= _lexExtDesc2.Trim %>
										 _lexExtDesc3=<%= _lexExtDesc3.Trim %>
										 _lexExtDesc4=<%= _lexExtDesc4.Trim %>
										 _lexExtDate0=<%= _lexExtDate0.Trim %>
										 _lexExtDate1=<%= _lexExtDate1.Trim %>
										 _lexExtDate2=<%= _lexExtDate2.Trim %>
										 _lexExtDate3=<%= _lexExtDate3.Trim %>
										 _lexExtDate4=<%= _lexExtDate4.Trim %>
										 _afterImportAction=<%= _afterImportAction.Trim %>
										 _v1=<%= _v1.Trim %>
										 _v2=<%= _v2.Trim %>
										 _v3=<%= _v3.Trim %>
										 _v4=<%= _v4.Trim %>
										 _v5=<%= _v5.Trim %>
										 _forceConvCodeForLoan=<%= _forceConvCodeForLoan.Trim %>
										 _decLoanTxnAmount=<%= _decLoanTxnAmount.Trim %>
										 _decLoanValue1=<%= _decLoanValue1.Trim %>
										 _decLoanValue2=<%= _decLoanValue2.Trim %>
										 _decLoanValue3=<%= _decLoanValue3.Trim %>
										 _decLoanValue4=<%= _decLoanValue4.Trim %>
										 _decLoanValue5=<%= _decLoanValue5.Trim %>/>
			' The text is kept in _data on the instance as well as sent, so after a save the
			' instance holds exactly what was written.
			bo._data = xmlData.ToString
			' The arguments are, in order: company code, table code ZLE, key (the same company
			' code), an empty string, today's date converted by ToSunDate, and the XML text.
			ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, ZLE, BONr, String.Empty, Today.ToSunDate, CStr(_data))
		End Using
	End Sub

	Protected Overrides Sub DataPortal_Update()
		' Updates reuse the insert path, so new and existing records are written by the same
		' InsertUpdate call.
		DataPortal_Insert()
	End Sub

	Protected Overrides Sub DataPortal_DeleteSelf()
	End Sub

	Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
	End Sub

	Public Shared Function Exists() As Boolean
		Return KeyDuplicated()
	End Function

	Public Shared Function KeyDuplicated() As Boolean
		' Runs ExistsCommand through the data portal and returns its flag; both Exists and NewLEX
		' rely on it.
		Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand())
		Return cmd.Exists
	End Function

	''' <summary>
	''' Carries no values; fetch and create take the company code from the shared _DTB instead.
	''' </summary>
	<Serializable()> _
	Private Class Criteria

	End Class

	''' <summary>
	''' The constructor captures the company code on the calling side, so the value travels with the
	''' serialized command to wherever DataPortal_Execute runs.
	''' </summary>
	<Serializable()> _
	Private Class ExistsCommand
		Inherits CommandBase

		Public ReadOnly Property Exists() As Boolean
			Get
				Return mExists
			End Get
		End Property

		Public _DTB As String = String.Empty
		Public Sub New()
			_DTB = velvatixContext.CurrentBECode
		End Sub

		Private mExists As Boolean
		Protected Overrides Sub DataPortal_Execute()

			Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
				' Counts rows with this company code and table ZLE, without the KEY_FIELDS filter
				' that the fetch adds, so any such row makes Exists True.
				Dim counter = From _row In ctx.DataContext.velvatix_RFMSCs _
									  Where _
										  _row.VELVATIX_DB = _DTB _
										  AndAlso _row.VELVATIX_TB = LEX.ZLE

				mExists = counter.Count > 0
			End Using
		End Sub
	End Class
#End Region

	''' <summary>
	''' Returns this instance, not a copy; newId is ignored.
	''' </summary>
	Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
		Return Me
	End Function

	Public Function getBO1(ByVal id As String) As Object
		' Delegates to the shared GetBO, so the id is ignored and the cached instance is returned.
		Return GetBO(id)
	End Function

	Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
		Return getBO1(id)
	End Function

	Public Function myCommands() As String() Implements IGenPartObject.myCommands
		' A one-element array: Amend is the only command offered.
		Dim cmds(0) As String
		cmds(0) = "Amend"

		Return cmds
	End Function

	Public Function myFullName() As String Implements IGenPartObject.myFullName
		' The namespace-qualified type name, taken from GetType(LEX).ToString.
		Return GetType(LEX).ToString
	End Function

	Public Function myName() As String Implements IGenPartObject.myName
		' The same full type name, passed through Leaf.
		Return GetType(LEX).ToString.Leaf
	End Function

	Public Function myQueryList() As IList Implements IGenPartObject.myQueryList
		Return Nothing
	End Function
End Class
End Namespace
