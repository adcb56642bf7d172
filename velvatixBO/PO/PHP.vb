' Keeps a single reference record, identified by a transaction-type key, as one row of the shared
' velvatix_RFMSC table. Each row is filtered by the business-entity code captured at construction,
' the constant table tag and the key string. Every other field is packed into one PSM_DATA string
' through ClassSchema(Of PHP).GetSubData/SetSubData, using the private field names as section
' names. The factory methods go through the CSLA DataPortal to Create, Fetch, Insert/Update and
' Delete. Save checks dirtiness and validity and invalidates the PHPInfoList cache. NewPHP first
' runs ExistsCommand against the database so that an existing key is refused.
Imports System.Security
Imports System.ComponentModel
Imports Csla.Validation
Imports System.Linq
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper
Imports Csla
Imports velvatix.Helper.Context
Imports velvatix.BO.ACC

Namespace PO
<Serializable()> Public Class PHP

  Inherits BusinessBase(Of PHP)
  Implements Helper.IGenPartObject, IComparable

#Region " Business Methods "
  'prefix
  Private _DTB As String = String.Empty
  ''' <summary>
  ''' This value is stored as VELVATIX_TB in every row, so changing it hides all rows saved under
  ''' the old tag.
  ''' </summary>
  Private Const bde As String = "PHP"

  'fields
  Private _transType As String = String.Empty
  ''' <summary>
  ''' Marks TransType as the primary key for data binding. The property has no setter, so the key
  ''' changes only through Criteria in DataPortal_Create/DataPortal_Fetch or through ClonePHP.
  ''' </summary>
  <DataObjectField(True, False)> _
  Public ReadOnly Property TransType() As String
    Get
      Return _transType
    End Get
  End Property

  'other fields
  Private _supplier As String = String.Empty
  ''' <summary>
  ''' CanWriteProperty with True throws when writing is not permitted. A Nothing value becomes an
  ''' empty string, so the stored field is never Nothing and Equals can always be called on it.
  ''' PropertyHasChanged, which marks the object dirty and re-runs its rules, fires only on a real
  ''' change, so assigning the same value again leaves IsDirty alone. Every other editable property
  ''' below follows this same pattern.
  ''' </summary>
  Public Property Supplier() As String
    Get
      Return _supplier
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Supplier", True)
      If value Is Nothing Then value = String.Empty
      If Not _supplier.Equals(value) Then
        _supplier = value
        PropertyHasChanged("Supplier")
      End If
    End Set
  End Property
  Private _delAddr As String = String.Empty
  Public Property DelAddr() As String
    Get
      Return _delAddr
    End Get
    Set(ByVal value As String)
      CanWriteProperty("DelAddr", True)
      If value Is Nothing Then value = String.Empty
      If Not _delAddr.Equals(value) Then
        _delAddr = value
        PropertyHasChanged("DelAddr")
      End If
    End Set
  End Property
  Private _orderDate As String = String.Empty
  ''' <summary>
  ''' The date properties are plain strings with no parsing. Any format check comes only from a
  ''' RegexPattern in the ClassSchema field list, wired up in AddBusinessRules.
  ''' </summary>
  Public Property OrderDate() As String
    Get
      Return _orderDate
    End Get
    Set(ByVal value As String)
      CanWriteProperty("OrderDate", True)
      If value Is Nothing Then value = String.Empty
      If Not _orderDate.Equals(value) Then
        _orderDate = value
        PropertyHasChanged("OrderDate")
      End If
    End Set
  End Property
  Private _secondRef As String = String.Empty
  Public Property SecondRef() As String
    Get
      Return _secondRef
    End Get
    Set(ByVal value As String)
      CanWriteProperty("SecondRef", True)
      If value Is Nothing Then value = String.Empty
      If Not _secondRef.Equals(value) Then
        _secondRef = value
        PropertyHasChanged("SecondRef")
      End If
    End Set
  End Property
  Private _delDate As String = String.Empty
  Public Property DelDate() As String
    Get
      Return _delDate
    End Get
    Set(ByVal value As String)
      CanWriteProperty("DelDate", True)
      If value Is Nothing Then value = String.Empty
      If Not _delDate.Equals(value) Then
        _delDate = value
        PropertyHasChanged("DelDate")
      End If
    End Set
  End Property
  Private _ackRef As String = String.Empty
  Public Property AckRef() As String
    Get
      Return _ackRef
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AckRef", True)
      If value Is Nothing Then value = String.Empty
      If Not _ackRef.Equals(value) Then
        _ackRef = value
        PropertyHasChanged("AckRef")
      End If
    End Set
  End Property
  Private _ackDate As String = String.Empty
  Public Property AckDate() As String
    Get
      Return _ackDate
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AckDate", True)
      If value Is Nothing Then value = String.Empty
      If Not _ackDate.Equals(value) Then
        _ackDate = value
        PropertyHasChanged("AckDate")
      End If
    End Set
  End Property
  Private _invDate As String = String.Empty
  Public Property InvDate() As String
    Get
      Return _invDate
    End Get
    Set(ByVal value As String)
      CanWriteProperty("InvDate", True)
      If value Is Nothing Then value = String.Empty
      If Not _invDate.Equals(value) Then
        _invDate = value
        PropertyHasChanged("InvDate")
      End If
    End Set
  End Property
  Private _suppInvRef As String = String.Empty
  Public Property SuppInvRef() As String
    Get
      Return _suppInvRef
    End Get
    Set(ByVal value As String)
      CanWriteProperty("SuppInvRef", True)
      If value Is Nothing Then value = String.Empty
      If Not _suppInvRef.Equals(value) Then
        _suppInvRef = value
        PropertyHasChanged("SuppInvRef")
      End If
    End Set
  End Property
  Private _paymentDate As String = String.Empty
  Public Property PaymentDate() As String
    Get
      Return _paymentDate
    End Get
    Set(ByVal value As String)
      CanWriteProperty("PaymentDate", True)
      If value Is Nothing Then value = String.Empty
      If Not _paymentDate.Equals(value) Then
        _paymentDate = value
        PropertyHasChanged("PaymentDate")
      End If
    End Set
  End Property
  Private _comments As String = String.Empty
  Public Property Comments() As String
    Get
      Return _comments
    End Get
    Set(ByVal value As String)
      CanWriteProperty("Comments", True)
      If value Is Nothing Then value = String.Empty
      If Not _comments.Equals(value) Then
        _comments = value
        PropertyHasChanged("Comments")
      End If
    End Set
  End Property
  ''' <summary>
  ''' AnalM0 to AnalM9 are ten interchangeable string slots. Each is saved in the packed payload
  ''' under its own field name, so renaming one of the private fields moves where its value is read
  ''' and written.
  ''' </summary>
  Private _analM0 As String = String.Empty
  Public Property AnalM0() As String
    Get
      Return _analM0
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM0", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM0.Equals(value) Then
        _analM0 = value
        PropertyHasChanged("AnalM0")
      End If
    End Set
  End Property
  Private _analM1 As String = String.Empty
  Public Property AnalM1() As String
    Get
      Return _analM1
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM1", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM1.Equals(value) Then
        _analM1 = value
        PropertyHasChanged("AnalM1")
      End If
    End Set
  End Property
  Private _analM2 As String = String.Empty
  Public Property AnalM2() As String
    Get
      Return _analM2
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM2", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM2.Equals(value) Then
        _analM2 = value
        PropertyHasChanged("AnalM2")
      End If
    End Set
  End Property
  Private _analM3 As String = String.Empty
  Public Property AnalM3() As String
    Get
      Return _analM3
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM3", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM3.Equals(value) Then
        _analM3 = value
        PropertyHasChanged("AnalM3")
      End If
    End Set
  End Property
  Private _analM4 As String = String.Empty
  Public Property AnalM4() As String
    Get
      Return _analM4
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM4", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM4.Equals(value) Then
        _analM4 = value
        PropertyHasChanged("AnalM4")
      End If
    End Set
  End Property
  Private _analM5 As String = String.Empty
  Public Property AnalM5() As String
    Get
      Return _analM5
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM5", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM5.Equals(value) Then
        _analM5 = value
        PropertyHasChanged("AnalM5")
      End If
    End Set
  End Property
  Private _analM6 As String = String.Empty
  Public Property AnalM6() As String
    Get
      Return _analM6
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM6", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM6.Equals(value) Then
        _analM6 = value
        PropertyHasChanged("AnalM6")
      End If
    End Set
  End Property
  Private _analM7 As String = String.Empty
  Public Property AnalM7() As String
    Get
      Return _analM7
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM7", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM7.Equals(value) Then
        _analM7 = value
        PropertyHasChanged("AnalM7")
      End If
    End Set
  End Property
  Private _analM8 As String = String.Empty
  Public Property AnalM8() As String
    Get
      Return _analM8
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM8", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM8.Equals(value) Then
        _analM8 = value
        PropertyHasChanged("AnalM8")
      End If
    End Set
  End Property
  Private _analM9 As String = String.Empty
  Public Property AnalM9() As String
    Get
      Return _analM9
    End Get
    Set(ByVal value As String)
      CanWriteProperty("AnalM9", True)
      If value Is Nothing Then value = String.Empty
      If Not _analM9.Equals(value) Then
        _analM9 = value
        PropertyHasChanged("AnalM9")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Holds the packed payload string. Fetch fills it from PSM_DATA, and Insert passes it to
  ''' SetSubData for each field without clearing it first. On an update it therefore still holds the
  ''' string read by Fetch.
  ''' </summary>
  Private _data As String = String.Empty
#End Region

#Region " Validation Rules "

  ''' <summary>
  ''' CSLA uses this value as the object's identity. Two PHP objects with the same key count as the
  ''' same business object.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _transType
  End Function

  ''' <summary>
  ''' The argument is turned into text with ToString and both sides are trimmed before comparing, so
  ''' a plain key string can be passed. For example, " AB" against "AB " gives 0, and "AA" against
  ''' "AB" gives -1. A Nothing argument throws on ToString.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
    Dim sID As String = IDObject.ToString
    Dim sID2 As String = sID.Trim
    If _transType.Trim < sID2 Then
      Return -1
    ElseIf _transType.Trim > sID2 Then
      Return 1
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' The key rules run in two priority levels: first a non-empty check (priority 0), then a
  ''' membership check of the key against PDInfoList (priority 1).
  ''' </summary>
  Private Sub AddSharedCommonRules()
    ValidationRules.AddRule(AddressOf CommonRules.StringRequired, "TransType", 0)
    ValidationRules.AddRule(AddressOf PDInfoList.ContainsCode, "TransType", 1)

  End Sub

  ''' <summary>
  ''' The per-field rules come from the ClassSchema field list. A field marked Required gets
  ''' StringRequired, and a field with a RegexPattern gets RegExMatch with that pattern at priority
  ''' 1. The base rules are added after these.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    Dim cf As ClassField
    AddSharedCommonRules()
    For Each cf In ClassSchema(Of PHP)._fieldList
      If cf.Required Then
        ValidationRules.AddRule(AddressOf CommonRules.StringRequired, cf.FieldName, 0)
      End If
      If Not String.IsNullOrEmpty(cf.RegexPattern) Then
        ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(cf.FieldName, cf.RegexPattern), 1)
      End If
    Next
    MyBase.AddBusinessRules()
  End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

  ''' <summary>
  ''' The private constructor forces creation through the factory methods and the DataPortal. It
  ''' captures the current business-entity code once, and every later fetch, save and delete filters
  ''' on that captured code, even if the context changes afterwards.
  ''' </summary>
  Private Sub New()
    'prefix
    _DTB = velvatixContext.CurrentBECode

  End Sub

  ''' <summary>
  ''' Skips DataPortal_Create, so TransType stays empty and no rules have been checked yet.
  ''' </summary>
  Public Shared Function BlankPHP() As PHP
    Return New PHP
  End Function

  ''' <summary>
  ''' Before creating, asks the database through ExistsCommand whether the key is already stored for
  ''' this business entity and tag, and throws a SecurityException if so. The key is used exactly as
  ''' given, so "AB" and "AB " are treated as different keys.
  ''' </summary>
  Public Shared Function NewPHP(ByVal pTransType As String) As PHP
    If KeyDuplicated(pTransType) Then
      Throw New SecurityException(String.Format(ResStr("NOACCESS"), ResStr("PHP")))
    End If
    Return DataPortal.Create(Of PHP)(New Criteria(pTransType))
  End Function

  ''' <summary>
  ''' Trims the id before delegating, unlike NewPHP, which uses the key untrimmed.
  ''' </summary>
  Public Shared Function NewBO(ByVal ID As String) As PHP
    Dim idx As String = ID.Trim()
    Return NewPHP(idx)
  End Function

  ''' <summary>
  ''' If no row matches, the fetch loop never runs. The object then comes back with an empty
  ''' TransType and empty fields, not the requested key.
  ''' </summary>
  Public Shared Function GetPHP(ByVal pTransType As String) As PHP
    Return DataPortal.Fetch(Of PHP)(New Criteria(pTransType))
  End Function

  Public Shared Function GetBO(ByVal ID As String) As PHP
    Dim idx As String = ID.Trim()
    Return GetPHP(idx)
  End Function

  Public Shared Sub DeletePHP(ByVal pTransType As String)
    DataPortal.Delete(New Criteria(pTransType))
  End Sub

  ''' <summary>
  ''' The order matters. The dirty and savable checks throw ValidationExceptions before anything is
  ''' written. ApplyEdit then commits any open edit level, because CSLA refuses to save an object
  ''' that is still being edited. The cache is invalidated before the base Save runs the DataPortal.
  ''' </summary>
  Public Overrides Function Save() As PHP

    If Not Me.IsDirty Then
      Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
    End If

    If Not IsSavable Then
      Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("PHP")))
    End If

    ApplyEdit()

    PHPInfoList.InvalidateCache()

    Return MyBase.Save()

  End Function

  ''' <summary>
  ''' Clone returns a serialized deep copy. The copy gets the trimmed new key and is marked new, so
  ''' saving it goes through DataPortal_Insert. No duplicate-key check is made here.
  ''' </summary>
  Public Function ClonePHP(ByVal ID As String) As PHP
    Dim bo As PHP = Me.Clone
    Dim idx As String = ID.Trim
    bo._transType = idx
    bo.MarkNew()
    bo.ApplyEdit()
    Return bo
  End Function

#End Region

#Region " Data Access "

  ''' <summary>
  ''' Carries the key through the DataPortal. It is serializable so that it can cross to a remote
  ''' data portal.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public _transType As String = String.Empty
    Public Sub New(ByVal pTransType As String)
      _transType = pTransType
    End Sub
  End Class


  ''' <summary>
  ''' RunLocal keeps creation on the client with no database access: it only sets the key and runs
  ''' the validation rules, so a blank required field shows up as broken at once.
  ''' </summary>
  <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

    _transType = criteria._transType

    ValidationRules.CheckRules()
  End Sub

  ''' <summary>
  ''' Filters on the business-entity code, the table tag and the exact key string. If several rows
  ''' match, each overwrites the fields in turn and the last one wins. TrimEnd(Nothing) removes
  ''' trailing whitespace, which may pad stored values.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

    Using crm As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext

      Dim ctx As REF_DATADataContext = crm.DataContext
      Dim qry As IQueryable(Of velvatix_RFMSC)
      qry = From _PHP In ctx.velvatix_RFMSCs _
          Where _PHP.VELVATIX_DB = Me._DTB AndAlso _PHP.VELVATIX_TB = bde AndAlso _PHP.KEY_FIELDS = criteria._transType

      Dim row As velvatix_RFMSC
      For Each row In qry
        _data = row.PSM_DATA.TrimEnd(Nothing)
        ' The key is unpacked from KEY_FIELDS, not from the payload, using the same section name
        ' that Insert writes it under.
        _transType = ClassSchema(Of PHP).GetSubData("_transType", row.KEY_FIELDS).TrimEnd(Nothing)
        _supplier = ClassSchema(Of PHP).GetSubData("_supplier", _data).TrimEnd(Nothing)
        _delAddr = ClassSchema(Of PHP).GetSubData("_delAddr", _data).TrimEnd(Nothing)
        _orderDate = ClassSchema(Of PHP).GetSubData("_orderDate", _data).TrimEnd(Nothing)
        _secondRef = ClassSchema(Of PHP).GetSubData("_secondRef", _data).TrimEnd(Nothing)
        _delDate = ClassSchema(Of PHP).GetSubData("_delDate", _data).TrimEnd(Nothing)
        _ackRef = ClassSchema(Of PHP).GetSubData("_ackRef", _data).TrimEnd(Nothing)
        _ackDate = ClassSchema(Of PHP).GetSubData("_ackDate", _data).TrimEnd(Nothing)
        _invDate = ClassSchema(Of PHP).GetSubData("_invDate", _data).TrimEnd(Nothing)
        _suppInvRef = ClassSchema(Of PHP).GetSubData("_suppInvRef", _data).TrimEnd(Nothing)
        _paymentDate = ClassSchema(Of PHP).GetSubData("_paymentDate", _data).TrimEnd(Nothing)
        _comments = ClassSchema(Of PHP).GetSubData("_comments", _data).TrimEnd(Nothing)
        _analM0 = ClassSchema(Of PHP).GetSubData("_analM0", _data).TrimEnd(Nothing)
        _analM1 = ClassSchema(Of PHP).GetSubData("_analM1", _data).TrimEnd(Nothing)
        _analM2 = ClassSchema(Of PHP).GetSubData("_analM2", _data).TrimEnd(Nothing)
        _analM3 = ClassSchema(Of PHP).GetSubData("_analM3", _data).TrimEnd(Nothing)
        _analM4 = ClassSchema(Of PHP).GetSubData("_analM4", _data).TrimEnd(Nothing)
        _analM5 = ClassSchema(Of PHP).GetSubData("_analM5", _data).TrimEnd(Nothing)
        _analM6 = ClassSchema(Of PHP).GetSubData("_analM6", _data).TrimEnd(Nothing)
        _analM7 = ClassSchema(Of PHP).GetSubData("_analM7", _data).TrimEnd(Nothing)
        _analM8 = ClassSchema(Of PHP).GetSubData("_analM8", _data).TrimEnd(Nothing)
        _analM9 = ClassSchema(Of PHP).GetSubData("_analM9", _data).TrimEnd(Nothing)
      Next
    End Using

  End Sub

  ''' <summary>
  ''' Builds the key string and the payload, then makes one stored-procedure call with the
  ''' business-entity code, the table tag, the key, an empty string, today's date through ToSunDate,
  ''' and the payload. DataPortal_Update calls the same routine, so inserts and updates take one
  ''' path.
  ''' </summary>
  Protected Overrides Sub DataPortal_Insert()

    Using crm As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
      Dim ctx As REF_DATADataContext = crm.DataContext

      ' kf starts empty for each save, so the key string passed to the procedure is built only
      ' from the _transType section.
      Dim kf As String = String.Empty
      ClassSchema(Of PHP).SetSubData("_transType", _transType, kf)
      ClassSchema(Of PHP).SetSubData("_supplier", _supplier, _data)
      ClassSchema(Of PHP).SetSubData("_delAddr", _delAddr, _data)
      ClassSchema(Of PHP).SetSubData("_orderDate", _orderDate, _data)
      ClassSchema(Of PHP).SetSubData("_secondRef", _secondRef, _data)
      ClassSchema(Of PHP).SetSubData("_delDate", _delDate, _data)
      ClassSchema(Of PHP).SetSubData("_ackRef", _ackRef, _data)
      ClassSchema(Of PHP).SetSubData("_ackDate", _ackDate, _data)
      ClassSchema(Of PHP).SetSubData("_invDate", _invDate, _data)
      ClassSchema(Of PHP).SetSubData("_suppInvRef", _suppInvRef, _data)
      ClassSchema(Of PHP).SetSubData("_paymentDate", _paymentDate, _data)
      ClassSchema(Of PHP).SetSubData("_comments", _comments, _data)
      ClassSchema(Of PHP).SetSubData("_analM0", _analM0, _data)
      ClassSchema(Of PHP).SetSubData("_analM1", _analM1, _data)
      ClassSchema(Of PHP).SetSubData("_analM2", _analM2, _data)
      ClassSchema(Of PHP).SetSubData("_analM3", _analM3, _data)
      ClassSchema(Of PHP).SetSubData("_analM4", _analM4, _data)
      ClassSchema(Of PHP).SetSubData("_analM5", _analM5, _data)
      ClassSchema(Of PHP).SetSubData("_analM6", _analM6, _data)
      ClassSchema(Of PHP).SetSubData("_analM7", _analM7, _data)
      ClassSchema(Of PHP).SetSubData("_analM8", _analM8, _data)
      ClassSchema(Of PHP).SetSubData("_analM9", _analM9, _data)

      ' The stored date is always the save date, not any of the object's own date fields.
      ctx.velvatix_RFMSC_InsertUpdate(_DTB, bde, kf, String.Empty, Today.ToSunDate, _data)

    End Using
  End Sub

  ''' <summary>
  ''' Updates reuse the insert path, so the stored procedure must handle both a new key and an
  ''' existing one.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()
    DataPortal_Insert()
  End Sub

  ''' <summary>
  ''' Deletes by the object's current key, using the same filter as a shared-method delete.
  ''' </summary>
  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria(_transType))
  End Sub

  ''' <summary>
  ''' Removes every row matching the business entity, the tag and the key, and SubmitChanges
  ''' executes the delete. When nothing matches, nothing is removed and no error is raised.
  ''' </summary>
  Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using crm As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
      Dim ctx As REF_DATADataContext = crm.DataContext
      Dim qry As IQueryable(Of velvatix_RFMSC)
      qry = From _PHP In ctx.velvatix_RFMSCs _
          Where _PHP.VELVATIX_DB = Me._DTB AndAlso _PHP.VELVATIX_TB = bde AndAlso _PHP.KEY_FIELDS = criteria._transType

      ctx.velvatix_RFMSCs.DeleteAllOnSubmit(qry)
      ctx.SubmitChanges()
    End Using
  End Sub

  ''' <summary>
  ''' Runs after every DataPortal call. The cache is invalidated only where the code runs on the
  ''' server, which adds to the client-side invalidation in Save.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
    If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
      PHPInfoList.InvalidateCache()
    End If
  End Sub

  ''' <summary>
  ''' Answers from the PHPInfoList cache, while KeyDuplicated queries the table directly. The two
  ''' can differ until the cache is refreshed.
  ''' </summary>
  Public Shared Function Exists(ByVal pTransType As String) As Boolean
    Return PHPInfoList.ContainsCode(pTransType, Nothing)
  End Function

  ''' <summary>
  ''' Runs ExistsCommand through the DataPortal, so the count query runs wherever the data portal
  ''' executes, and the answer comes back in the returned command.
  ''' </summary>
  Public Shared Function KeyDuplicated(ByVal pTransType As String) As Boolean

    Dim cmd As ExistsCommand = Csla.DataPortal.Execute(Of ExistsCommand) _
      (New ExistsCommand(pTransType))
    Return cmd.Exists

  End Function

  ''' <summary>
  ''' The business-entity code is captured in the constructor on the calling side and serialized
  ''' with the command. The query on the server therefore uses the caller's entity, not the server's
  ''' context.
  ''' </summary>
  <Serializable()> _
  Private Class ExistsCommand
    Inherits CommandBase

    'prefix
    Public _DTB As String = String.Empty
    Public _transType As String = String.Empty
    Private mExists As Boolean

    Public ReadOnly Property Exists() As Boolean
      Get
        Return mExists
      End Get
    End Property

    Public Sub New(ByVal pTransType As String)
      'prefix
      _DTB = velvatixContext.CurrentBECode

      _transType = pTransType
    End Sub

    Protected Overrides Sub DataPortal_Execute()

      Using crm As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext

        Dim ctx As REF_DATADataContext = crm.DataContext
        Dim qry As IQueryable(Of velvatix_RFMSC)
        qry = From _row In ctx.velvatix_RFMSCs _
            Where _row.VELVATIX_DB = Me._DTB AndAlso _row.VELVATIX_TB = bde AndAlso _row.KEY_FIELDS = Me._transType

        ' True when one or more rows match, so a key that is stored more than once still reports
        ' True.
        mExists = qry.Count > 0

      End Using

    End Sub

  End Class

#End Region

#Region "IHelperToCompil"
  ''' <summary>
  ''' Lets generic code clone through the interface. The new id is trimmed inside ClonePHP.
  ''' </summary>
  Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
    Return ClonePHP(newId)
  End Function

  Public Function getBO1(ByVal id As String) As Object
    Return GetBO(id)
  End Function

  ''' <summary>
  ''' Routes the interface call through getBO1 to GetBO, which trims the id before fetching.
  ''' </summary>
  Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
    Return getBO1(id)
  End Function

  Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
    Return Helper.Action.StandardReferenceCommands
  End Function

  Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
    Return GetType(PHP).ToString
  End Function

  Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
    Return GetType(PHP).ToString.Leaf
  End Function

  ''' <summary>
  ''' Returns the cached PHPInfoList, the same list that Exists checks and that Save and the
  ''' DataPortal callback invalidate.
  ''' </summary>
  Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
    Return PHPInfoList.GetPHPInfoList
  End Function
#End Region
End Class
End Namespace
