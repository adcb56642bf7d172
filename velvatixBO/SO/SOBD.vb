' Keeps one set of settings per business entity as a CSLA editable object: periods and dates, a
' total column, three mail values and payment terms. These are stored as one packed text in the
' velvatix_RFMSCs row whose DB and key fields equal the entity code and whose table is BD2. After
' a fetch or create, the factories overlay the six period and date fields from LA.LD when it
' exists. Save copies those six fields back into LD, clears related caches and publishes the
' current period in the client context before the data portal writes the row.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.enumSOC
Imports velvatix.BO.PS
Imports velvatix.BO.BusinessRules

Namespace SO
#Region "Business Object"
''' <summary>
''' Serializable so CSLA's data portal can move the object between client and server; dirty tracking
''' and validation come from BusinessBase.
''' </summary>
<Serializable()> _
Public Class SOBD
  Inherits Csla.BusinessBase(Of SOBD)
  Implements IGenPartObject

#Region "Business Methods"

#Region "Properties"
  ''' <summary>
  ''' Entity code set once by the constructor; it selects the stored row and forms the object's id,
  ''' and no property writes it.
  ''' </summary>
  Private _DTB As String = String.Empty

  ''' <summary>
  ''' Marked as the key field for data-source binding. The text is the code, a dash and the
  ''' description from DB.GetDB, so code X1 with description Main gives "X1 - Main".
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property DTBName() As String
    Get
      Dim _db = DB.GetDB(_DTB)
      Return _DTB & " - " & _db.Description
    End Get
  End Property

  ''' <summary>
  ''' Table name that, with the entity code, picks this object's row in velvatix_RFMSCs for fetch,
  ''' insert and the ExistsCommand count.
  ''' </summary>
  Private Const SUNTB As String = "BD2"

  ''' <summary>
  ''' Text is what the user sets and the rules check, while Save hands DBValue, the stored form, to
  ''' LD and the client context.
  ''' </summary>
  Private _currentPeriod As New SmartPeriod
  Public Property CurrentPeriod() As String
    Get
      Return _currentPeriod.Text
    End Get
    Set(ByVal value As String)
      ' Passing True makes CanWriteProperty throw rather than return False. Each setter turns
      ' Nothing into an empty string and calls PropertyHasChanged only on a real change, which
      ' marks the object dirty and re-runs its rules.
      CanWriteProperty("CurrentPeriod", True)
      If value Is Nothing Then value = String.Empty
      If Not _currentPeriod.Equals(value) Then
        _currentPeriod.Text = value
        PropertyHasChanged("CurrentPeriod")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Read-only here: filled from the fetched row or from LD, and carried back into LD by Save.
  ''' </summary>
  Private _maxPeriod As String = String.Empty
  Public ReadOnly Property MaxPeriod() As String
    Get
      Return _maxPeriod
    End Get
  End Property

  Private _fromPeriod As String = String.Empty
  Public Property FromPeriod() As String
    Get
      Return _fromPeriod
    End Get
    Set(ByVal value As String)
      CanWriteProperty("FromPeriod", True)
      If value Is Nothing Then value = String.Empty
      If Not _fromPeriod.Equals(value) Then
        _fromPeriod = value
        PropertyHasChanged("FromPeriod")
      End If
    End Set
  End Property

  Private _toPeriod As String = String.Empty
  Public Property ToPeriod() As String
    Get
      CanReadProperty("ToPeriod", True)
      Return _toPeriod
    End Get
    Set(ByVal value As String)
      CanWriteProperty("ToPeriod", True)
      If value Is Nothing Then value = String.Empty
      If Not _toPeriod.Equals(value) Then
        _toPeriod = value
        PropertyHasChanged("ToPeriod")
      End If
    End Set
  End Property

  Private _fromDate As String = String.Empty
  Public Property FromDate() As String
    Get
      CanReadProperty("FromDate", True)
      Return _fromDate
    End Get
    Set(ByVal value As String)
      CanWriteProperty("FromDate", True)
      If value Is Nothing Then value = String.Empty
      If Not _fromDate.Equals(value) Then
        _fromDate = value
        PropertyHasChanged("FromDate")
      End If
    End Set
  End Property

  Private _toDate As String = String.Empty
  Public Property ToDate() As String
    Get
      CanReadProperty("ToDate", True)
      Return _toDate
    End Get
    Set(ByVal value As String)
      CanWriteProperty("ToDate", True)
      If value Is Nothing Then value = String.Empty
      If Not _toDate.Equals(value) Then
        _toDate = value
        PropertyHasChanged("ToDate")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Holds the packed row text; it is kept after a fetch so insert writes the fields into that same
  ''' text, and it is empty on an object never fetched.
  ''' </summary>
  Dim _data As String = String.Empty
  Private _totalColumn As String = String.Empty
  Public Property TotalColumn As String
    Get
      CanReadProperty("TotalColumn", True)
      Return _totalColumn
    End Get
    Set(value As String)
      CanWriteProperty("TotalColumn", True)
      If value Is Nothing Then value = String.Empty
      If Not _totalColumn.Equals(value) Then
        _totalColumn = value
        PropertyHasChanged("TotalColumn")
      End If
    End Set
  End Property

  Private _paymentTerms As String = String.Empty
  Public Property PaymentTerms() As String
    Get
      Return _paymentTerms
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not _paymentTerms.Equals(value) Then
        _paymentTerms = value
        PropertyHasChanged("PaymentTerms")
      End If
    End Set
  End Property

  Private _verifyMail As String = String.Empty
  Public Property VerifyMail() As String
    Get
      Return _verifyMail
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not _verifyMail.Equals(value) Then
        _verifyMail = value
        PropertyHasChanged("VerifyMail")
      End If
    End Set
  End Property

  Private _rejectMail As String = String.Empty
  Public Property RejectMail() As String
    Get
      Return _rejectMail
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not _rejectMail.Equals(value) Then
        _rejectMail = value
        PropertyHasChanged("RejectMail")
      End If
    End Set
  End Property

  Private _releaseMail As String = String.Empty
  Public Property ReleaseMail() As String
    Get
      Return _releaseMail
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not _releaseMail.Equals(value) Then
        _releaseMail = value
        PropertyHasChanged("ReleaseMail")
      End If
    End Set
  End Property

#End Region

#End Region

#Region "Validation Rules"
#Region "Common Rules"
  ''' <summary>
  ''' The id is "BD-" plus the entity code, so entity X1 gives "BD-X1".
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return String.Format("BD-{0}", _DTB)
  End Function

  Private Sub AddSharedCommonRules()
    ' Accepts 1-3 digits, a separator, then 2-4 digits (3/2024); 4 digits, a separator, then 1-3
    ' digits (2024.003); exactly seven digits (2024003); or blank. The separator class also holds
    ' a comma, so 3,2024 passes.
    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
      New CommonRules.RegExRuleArgs("CurrentPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[0-9]{7}$|^\s*$"))
    ' From and To periods take the same two separated forms, a signed number such as +2 or -1, the
    ' letter C, or blank. The seven-digit form is not accepted here.
    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
    New CommonRules.RegExRuleArgs("FromPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"))
    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
    New CommonRules.RegExRuleArgs("ToPeriod", "^[0-9]{1,3}[\-,\/,\.][0-9]{2,4}$|^[0-9]{4}[\-,\/,\.][0-9]{1,3}$|^[\-,\+][0-9]+$|^\s*$|^C$"))
    ' Accepts day, month and year of 1-2, 1-2 and 2-4 digits split by - , / or . (5/12/2024), a
    ' signed offset such as -7, the letter T, or blank. Only the shape is checked, so 99/99/99
    ' passes.
    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
    New CommonRules.RegExRuleArgs("FromDate", "^[0-9]{1,2}[\-,\/,\.][0-9]{1,2}[\-,\/,\.][0-9]{2,4}$|^[\+,-][0-9]+$|^T$|^\s*$"))
    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
    New CommonRules.RegExRuleArgs("ToDate", "^[0-9]{1,2}[\-,\/,\.][0-9]{1,2}[\-,\/,\.][0-9]{2,4}$|^[\+,-][0-9]+$|^T$|^\s*$"))
    ' Accepts one digit, that digit preceded by a single one, or 20. So 7, 17 and 20 pass, and 21 fails.
    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
    New CommonRules.RegExRuleArgs("TotalColumn", "^1?[0-9]$|^20$"))

  End Sub

  Protected Overrides Sub AddBusinessRules()
    AddSharedCommonRules()

    'background task - every time, this should be done  
    MyBase.AddBusinessRules()
  End Sub
#End Region
#End Region

#Region "Factory Methods"
  ''' <summary>
  ''' Private so instances come only through the factories or the data portal. The entity is
  ''' captured here, so later context changes do not move the object to another entity.
  ''' </summary>
  Private Sub New()
    _DTB = velvatixContext.CurrentBECode
  End Sub

  ''' <summary>
  ''' Builds the object with no data portal call, so no rules are checked, no row is read and LD is
  ''' not applied.
  ''' </summary>
  Public Shared Function BlankBD() As SOBD
    Return New SOBD()
  End Function

  Public Shared Function NewBD() As SOBD
    ' DataPortal_Create only checks rules. LD values are then written straight into the fields,
    ' bypassing the setters, so they do not mark the object dirty.
    Dim _SOBD = DataPortal.Create(Of SOBD)(New Criteria)
    If LA.LD.Exists Then
      Dim _ld = velvatix.BO.LA.LD.GetLD
      _SOBD._maxPeriod = _ld.MaxPeriod
      _SOBD._currentPeriod.Text = _ld.CurrentPeriod
      _SOBD._fromPeriod = _ld.FromPeriod
      _SOBD._toPeriod = _ld.ToPeriod
      _SOBD._fromDate = _ld.FromDate
      _SOBD._toDate = _ld.ToDate
    End If
    Return _SOBD
  End Function

  Public Shared Function NewBO() As SOBD
    Return NewBD()
  End Function

  Public Shared Function GetBD() As SOBD
    ' When LD exists its six period and date values replace the row's; total column, mail and
    ' payment terms always come from the row.
    Dim _SOBD As SOBD = DataPortal.Fetch(Of SOBD)(New Criteria)
    If LA.LD.Exists Then
      Dim _ld = velvatix.BO.LA.LD.GetLD
      _SOBD._maxPeriod = _ld.MaxPeriod
      _SOBD._currentPeriod.Text = _ld.CurrentPeriod
      _SOBD._fromPeriod = _ld.FromPeriod
      _SOBD._toPeriod = _ld.ToPeriod
      _SOBD._fromDate = _ld.FromDate
      _SOBD._toDate = _ld.ToDate
    End If
    Return _SOBD
  End Function

  Public Shared Function GetBO() As SOBD
    Return GetBD()
  End Function

  Public Shared Sub DeleteBD()
  End Sub

#End Region

#Region "Data Access Object"
  ''' <summary>
  ''' Empty because the row is chosen by the entity code the object already holds.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria

  End Class

  ''' <summary>
  ''' Order matters: an unchanged object throws NOTDIRTY and a broken rule throws INVALID before
  ''' anything is touched. Caches are then cleared and LD updated and saved. ApplyEdit ends any open
  ''' edit level before the base Save reaches DataPortal_Insert or DataPortal_Update.
  ''' </summary>
  Public Overrides Function Save() As SOBD
    If Not IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
    If Not IsSavable Then Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("SOBD")))

    SOBDInfo.InvalidateCache()
    LA.LDInfo.InvalidateCache()
    velvatix.BO.PI.BDInfo.InvalidateCache()
    Dim _LD As velvatix.BO.LA.LD
    ' LD is created when missing, so saving this object also brings LD into being.
    If LA.LD.Exists Then
      _LD = velvatix.BO.LA.LD.GetLD
    Else
      _LD = velvatix.BO.LA.LD.NewLD
    End If
    _LD.MaxPeriod = Me.MaxPeriod
    _LD.CurrentPeriod = CStr(_currentPeriod.DBValue)
    _LD.FromPeriod = _fromPeriod
    _LD.ToPeriod = _toPeriod
    _LD.FromDate = _fromDate
    _LD.ToDate = _toDate
    Csla.ApplicationContext.ClientContext.Item("CP") = _currentPeriod.DBValue
    ' LD is saved only when the copies above changed it.
    If _LD.IsDirty Then _LD.Save()
    Me.ApplyEdit()
    Return MyBase.Save()
  End Function

  ''' <summary>
  ''' An empty argument does nothing, and lacking the LD period-change permission throws before
  ''' anything is read.
  ''' </summary>
  Public Shared Sub NewPeriod(ByVal newPeriod As String)
    If String.IsNullOrEmpty(newPeriod) Then Exit Sub
    If Not LA.LD.CanChangePeriod Then
      Throw New Security.SecurityException(ResStr("ChangePeriodNotAllowed"))
    End If
    ' Any failure here, including the period failing its format rule, is rethrown as a
    ' SecurityException named CannotChangePeriod with the cause inside. If the setter sees no
    ' change, the object stays clean and Save's not-dirty check throws the same way.
    Try
      ' do not change our code in SO, just call from here
      Dim _SOBD = GetBD()
      _SOBD.CurrentPeriod = newPeriod
      _SOBD.Save()
    Catch ex As Exception

      Throw New Security.SecurityException("CannotChangePeriod", ex)
    End Try

  End Sub

#Region "  Object Factory Fetch Insert Update Delete  "
  ''' <summary>
  ''' RunLocal keeps creation on the client; with no row to read it only evaluates the rules on the
  ''' starting values.
  ''' </summary>
  <RunLocal()> _
  Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
    ValidationRules.CheckRules()
  End Sub

  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
    ' Exit For means only the first matching row is used. With no row, each field keeps its empty
    ' default and _data stays empty.
    Using _ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
      Dim _matchingRows = From _row In _ctx.DataContext.velvatix_RFMSCs _
                      Where _row.VELVATIX_DB = _DTB And _
                            _row.KEY_FIELDS = _DTB And _
                            _row.VELVATIX_TB = SUNTB
      For Each _r In _matchingRows
        ' Each field is read from the trimmed text by its own name through ClassSchema and trimmed
        ' again, which removes the left padding added on insert.
        _data = _r.PSM_DATA.TrimEnd()
        _currentPeriod.Text = ClassSchema(Of SOBD).GetSubData("_currentPeriod", _data).Trim
        _maxPeriod = ClassSchema(Of SOBD).GetSubData("_maxPeriod", _data).Trim
        _fromPeriod = ClassSchema(Of SOBD).GetSubData("_fromPeriod", _data).Trim
        _toPeriod = ClassSchema(Of SOBD).GetSubData("_toPeriod", _data).Trim
        _fromDate = ClassSchema(Of SOBD).GetSubData("_fromDate", _data).Trim
        _toDate = ClassSchema(Of SOBD).GetSubData("_toDate", _data).Trim
        _totalColumn = ClassSchema(Of SOBD).GetSubData("_totalColumn", _data).Trim
        _verifyMail = ClassSchema(Of SOBD).GetSubData("_verifyMail", _data).Trim
        _rejectMail = ClassSchema(Of SOBD).GetSubData("_rejectMail", _data).Trim
        _releaseMail = ClassSchema(Of SOBD).GetSubData("_releaseMail", _data).Trim
        _paymentTerms = ClassSchema(Of SOBD).GetSubData("_paymentTerms", _data).Trim
        Exit For
      Next
    End Using
  End Sub

  Protected Overrides Sub DataPortal_Insert()
    Using _ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
      ' The period text is left-padded to eight characters, so 3/2024 is stored with two leading
      ' spaces; the other fields go in unpadded.
      Call ClassSchema(Of SOBD).SetSubData("_currentPeriod", _currentPeriod.Text.PadLeft(8, " "c), _data)
      Call ClassSchema(Of SOBD).SetSubData("_maxPeriod", _maxPeriod, _data)
      Call ClassSchema(Of SOBD).SetSubData("_fromPeriod", _fromPeriod, _data)
      Call ClassSchema(Of SOBD).SetSubData("_toPeriod", _toPeriod, _data)
      Call ClassSchema(Of SOBD).SetSubData("_fromDate", _fromDate, _data)
      Call ClassSchema(Of SOBD).SetSubData("_toDate", _toDate, _data)
      Call ClassSchema(Of SOBD).SetSubData("_totalColumn", _totalColumn, _data)
      Call ClassSchema(Of SOBD).SetSubData("_verifyMail", _verifyMail, _data)
      Call ClassSchema(Of SOBD).SetSubData("_rejectMail", _rejectMail, _data)
      Call ClassSchema(Of SOBD).SetSubData("_releaseMail", _releaseMail, _data)
      Call ClassSchema(Of SOBD).SetSubData("_paymentTerms", _paymentTerms, _data)
      ' The procedure gets the entity code, table BD2, the code again as key, an empty string, the
      ' current time through ToSunDate, and the packed text.
      _ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, SUNTB, _DTB, String.Empty, ToSunDate(Now), _data)
    End Using


  End Sub

  ''' <summary>
  ''' Both paths share Insert because the procedure it calls handles new and existing rows alike.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()
    DataPortal_Insert()
  End Sub

#End Region

  ''' <summary>
  ''' True when at least one row exists for the entity that is current when the command is built.
  ''' </summary>
  Public Shared Function Exists() As Boolean
    Dim _cmd = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand)
    Return _cmd.Exists
  End Function

  <Serializable()> _
  Private Class ExistsCommand
    Inherits Csla.CommandBase

    ''' <summary>
    ''' The entity code is captured where the command is created and travels with it to wherever
    ''' DataPortal_Execute runs.
    ''' </summary>
    Sub New()
      _DTB = velvatixContext.CurrentBECode

    End Sub

    Public CurrentPeriod As String
    Private mExists As Boolean
    Private _DTB As String = String.Empty

    Public ReadOnly Property Exists() As Boolean
      Get
        Return mExists
      End Get
    End Property

    Protected Overrides Sub DataPortal_Execute()

      Using CTX = ContextManager(Of REF_DATADataContext).GetDataContext()

        ' Uses the same three conditions as DataPortal_Fetch, so Exists matches whether a fetch
        ' would find a row.
        Dim _cnt = Aggregate _row In CTX.DataContext.velvatix_RFMSCs _
                   Where _row.VELVATIX_DB = _DTB And _
                               _row.KEY_FIELDS = _DTB And _
                               _row.VELVATIX_TB = SUNTB _
                 Into Count()
        mExists = _cnt > 0
      End Using

    End Sub

  End Class

    
#End Region

#Region "System.Object overrides"

#End Region

#Region "IGenPartObject"
  ''' <summary>
  ''' Returns this same instance, not a copy; newId has no effect.
  ''' </summary>
  Public Function CloneBO(newId As String) As Object Implements Helper.IGenPartObject.CloneBO
    Return Me
  End Function

  ''' <summary>
  ''' Always returns the current entity's object, whatever id is passed.
  ''' </summary>
  Public Function GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
    Return GetBD()
  End Function

  ''' <summary>
  ''' Amend is the only command offered for this object.
  ''' </summary>
  Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
    Return New String() {"Amend"}
  End Function

  Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
    Return Me.GetType.ToString
  End Function

  Public Function myName() As String Implements Helper.IGenPartObject.myName
    Return Me.GetType.ToString.Leaf
  End Function

  ''' <summary>
  ''' no QueryList for SOBD
  ''' </summary>
  ''' <returns>NOTHING</returns>
  ''' <remarks></remarks>
  Public Function myQueryList() As IList Implements Helper.IGenPartObject.myQueryList
    Return Nothing
  End Function

    
#End Region

End Class
#End Region
End Namespace
