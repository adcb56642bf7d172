' Keeps one request-for-quotation header row and its RQD lines as an editable CSLA business
' object. The factory methods pass a Criteria through the DataPortal to the DataPortal_ methods.
' Those methods read, insert, update or delete rows in tables whose names end with the
' business-entity code that the constructor captures in _DTB. Save writes the header first, then
' stamps the header's final RfqNo onto every line before saving the lines, because an insert picks
' the number itself. Changing VendorCode fills in the vendor contact fields, and the shared
' RQHInfoList cache is invalidated around saves and data portal calls.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports Csla.Serialization
Imports System.Text
Imports System.Data.SqlClient
Imports velvatix.BO.BusinessRules
Imports System.Linq.Enumerable
Imports velvatix.BO.LA
Imports System.IO
Imports FlexCel.Core
Imports FlexCel.XlsAdapter

Namespace PO
  <Serializable()> _
  Partial Public Class RQH
    Inherits BusinessBase(Of RQH)
    Implements IGenPartObject, IComparable

#Region " Business Methods & Properties "

#Region " Properties "

    ''' <summary>
    ''' Business-entity code taken from velvatixContext when the object is built, and appended to
    ''' every table and stored procedure name this instance uses.
    ''' </summary>
    Private _DTB As String = String.Empty

    'ID
    Private _rfqNo As String = String.Empty
    ''' <summary>
    ''' Marked as the key but not an identity column. The only writers are DataPortal_Create,
    ''' FetchObject, SetLastRFQNumber and CloneRQH, so callers cannot change it directly.
    ''' </summary>
    <DataObjectField(True, False)> _
    Public ReadOnly Property RfqNo() As String
      Get
        Return _rfqNo
      End Get
    End Property

    Public Property SupQuoteNo() As String
      Get
        Return _supQuoteNo
      End Get
      Set(ByVal value As String)
        ' Every setter follows the same pattern: check write permission and throw if it is denied,
        ' turn Nothing into an empty string, and mark the object dirty only when the value really
        ' changes.
        CanWriteProperty("SupQuoteNo", True)
        If value Is Nothing Then value = String.Empty
        If Not _supQuoteNo.Equals(value) Then
          _supQuoteNo = value
          PropertyHasChanged("SupQuoteNo")
        End If
      End Set
    End Property

    Private _supQuoteNo As String = String.Empty

    Public Property PrNo() As String
      Get
        Return _prNo
      End Get
      Set(ByVal value As String)
        CanWriteProperty("PrNo", True)
        If value Is Nothing Then value = String.Empty
        If Not _prNo.Equals(value) Then
          _prNo = value
          PropertyHasChanged("PrNo")
        End If
      End Set
    End Property

    Private _prNo As String = String.Empty
    Private _reqType As PRTInfo = Nothing
    ''' <summary>
    ''' Looks up the PRHInfo for PrNo, then the PRTInfo for its ReqType, and caches the result in
    ''' _reqType. Later changes to PrNo do not clear the cached value.
    ''' </summary>
    Public Function GetReqType() As PRTInfo
      If _reqType Is Nothing Then
        Dim h As PRHInfo = PRHInfoList.GetPRHInfo(PrNo)
        _reqType = PRTInfoList.GetPRTInfo(h.ReqType)
      End If
      Return _reqType
    End Function

    Public Property VendorCode() As String
      Get
        Return _vendorCode
      End Get
      Set(ByVal value As String)
        CanWriteProperty("VendorCode", True)
        If value Is Nothing Then value = String.Empty
        If Not _vendorCode.Equals(value) Then
          _vendorCode = value
          PropertyHasChanged("VendorCode")
        End If
      End Set
    End Property

    Private _vendorCode As String = String.Empty

    Public Property Vendor() As String
      Get
        Return _vendor
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Vendor", True)
        If value Is Nothing Then value = String.Empty
        If Not _vendor.Equals(value) Then
          _vendor = value
          PropertyHasChanged("Vendor")
        End If
      End Set
    End Property

    Private _vendor As String = String.Empty

    Public Property Address() As String
      Get
        Return _address
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Address", True)
        If value Is Nothing Then value = String.Empty
        If Not _address.Equals(value) Then
          _address = value
          PropertyHasChanged("Address")
        End If
      End Set
    End Property

    Private _address As String = String.Empty

    Public Property Telephone() As String
      Get
        Return _telephone
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Telephone", True)
        If value Is Nothing Then value = String.Empty
        If Not _telephone.Equals(value) Then
          _telephone = value
          PropertyHasChanged("Telephone")
        End If
      End Set
    End Property

    Private _telephone As String = String.Empty

    Public Property Contact() As String
      Get
        Return _contact
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Contact", True)
        If value Is Nothing Then value = String.Empty
        If Not _contact.Equals(value) Then
          _contact = value
          PropertyHasChanged("Contact")
        End If
      End Set
    End Property

    Private _contact As String = String.Empty

    Public Property Email() As String
      Get
        Return _email
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Email", True)
        If value Is Nothing Then value = String.Empty
        If Not _email.Equals(value) Then
          _email = value
          PropertyHasChanged("Email")
        End If
      End Set
    End Property

    Private _email As String = String.Empty

    Public Property TaxCode() As String
      Get
        Return _taxCode
      End Get
      Set(ByVal value As String)
        CanWriteProperty("TaxCode", True)
        If value Is Nothing Then value = String.Empty
        If Not _taxCode.Equals(value) Then
          _taxCode = value
          PropertyHasChanged("TaxCode")
        End If
      End Set
    End Property

    Private _taxCode As String = String.Empty

    Public Property Web() As String
      Get
        Return _web
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Web", True)
        If value Is Nothing Then value = String.Empty
        If Not _web.Equals(value) Then
          _web = value
          PropertyHasChanged("Web")
        End If
      End Set
    End Property

    Private _web As String = String.Empty

    Public Property RfqDate() As String
      Get
        ' The date properties expose the Text of a SmartDate. FetchObject loads it from an integer
        ' column, and AddInsertParameters writes it back through DBValue.
        Return _rfqDate.Text
      End Get
      Set(ByVal value As String)
        CanWriteProperty("RfqDate", True)
        If value Is Nothing Then value = String.Empty
        If Not _rfqDate.Equals(value) Then
          _rfqDate.Text = value
          PropertyHasChanged("RfqDate")
        End If
      End Set
    End Property

    Private _rfqDate As velvatix.Helper.SmartDate

    Public Property DueDate() As String
      Get
        Return _dueDate.Text
      End Get
      Set(ByVal value As String)
        CanWriteProperty("DueDate", True)
        If value Is Nothing Then value = String.Empty
        If Not _dueDate.Equals(value) Then
          _dueDate.Text = value
          PropertyHasChanged("DueDate")
        End If
      End Set
    End Property

    Private _dueDate As velvatix.Helper.SmartDate

    Public Property SentDate() As String
      Get
        Return _sentDate.Text
      End Get
      Set(ByVal value As String)
        CanWriteProperty("SentDate", True)
        If value Is Nothing Then value = String.Empty
        If Not _sentDate.Equals(value) Then
          _sentDate.Text = value
          PropertyHasChanged("SentDate")
        End If
      End Set
    End Property

    Private _sentDate As velvatix.Helper.SmartDate

    Public Property SentBy() As String
      Get
        Return _sentBy
      End Get
      Set(ByVal value As String)
        CanWriteProperty("SentBy", True)
        If value Is Nothing Then value = String.Empty
        If Not _sentBy.Equals(value) Then
          _sentBy = value
          PropertyHasChanged("SentBy")
        End If
      End Set
    End Property

    Private _sentBy As String = String.Empty

    Public Property ApprovedBy() As String
      Get
        Return _approvedBy
      End Get
      Set(ByVal value As String)
        CanWriteProperty("ApprovedBy", True)
        If value Is Nothing Then value = String.Empty
        If Not _approvedBy.Equals(value) Then
          _approvedBy = value
          PropertyHasChanged("ApprovedBy")
        End If
      End Set
    End Property

    Private _approvedBy As String = String.Empty

    Public Property RfqStatus() As String
      Get
        Return _rfqStatus
      End Get
      Set(ByVal value As String)
        CanWriteProperty("RfqStatus", True)
        If value Is Nothing Then value = String.Empty
        If Not _rfqStatus.Equals(value) Then
          _rfqStatus = value
          PropertyHasChanged("RfqStatus")
        End If
      End Set
    End Property

    Private _rfqStatus As String = String.Empty

    ''' <summary>
    ''' Any value set here is never saved, because AddInsertParameters always sends today's date and
    ''' the current user for UPDATED and UPDATED_BY.
    ''' </summary>
    Public Property Updated() As String
      Get
        Return _updated.Text
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Updated", True)
        If value Is Nothing Then value = String.Empty
        If Not _updated.Equals(value) Then
          _updated.Text = value
          PropertyHasChanged("Updated")
        End If
      End Set
    End Property

    Private _updated As velvatix.Helper.SmartDate

    Public Property UpdatedBy() As String
      Get
        Return _updatedBy
      End Get
      Set(ByVal value As String)
        CanWriteProperty("UpdatedBy", True)
        If value Is Nothing Then value = String.Empty
        If Not _updatedBy.Equals(value) Then
          _updatedBy = value
          PropertyHasChanged("UpdatedBy")
        End If
      End Set
    End Property

    Private _updatedBy As String = String.Empty


#End Region 'Properties

    Protected Overrides Function GetIdValue() As Object
      ' CSLA uses this value for object identity, so two headers with the same RfqNo count as the
      ' same object.
      Return _rfqNo
    End Function

    ''' <summary>
    ''' Compares the trimmed RfqNo with the trimmed text of the argument as strings. For example,
    ''' "0000000012" against " 0000000012 " returns 0. Numbers sort in numeric order only because
    ''' stored numbers are zero-padded to ten digits.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
      Dim t As String = IDObject.ToString()
      Dim u = t.Trim
      If _rfqNo.Trim < u Then Return -1
      If _rfqNo.Trim > u Then Return 1
      Return 0
    End Function

    ''' <summary>
    ''' The header counts as valid only when its own rules pass and every RQD in Lines is valid too.
    ''' Lines is created on demand, so it is never Nothing here.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If Not MyBase.IsValid Then Return False
        If Not Lines Is Nothing Then
          For Each d As RQD In Lines
            If Not d.IsValid Then Return False
          Next
        End If
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when valid. Otherwise it returns the header's broken rules, followed
    ''' by one "Line n" heading and the broken rules for each invalid line.
    ''' </summary>
    Public Function BrokenRulesMsg() As String
      If IsValid Then Return String.Empty
      Dim msg As New StringBuilder
      If Not Me.IsValid Then
        msg.Append(BrokenRulesCollection.ToString())
        msg.AppendLine()
        For Each d As RQD In Lines
          If Not d.IsValid Then
            msg.AppendFormat(SatResourceProxy.ResStr("Line {0} contains invalid data :"), d.LineNo)
            msg.AppendLine()
            msg.AppendFormat("---- {0}", d.BrokenRulesCollection.ToString)
            msg.AppendLine()
          End If
        Next
      End If
      Return msg.ToString
    End Function

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Rules come from the ClassSchema field list, not from code. Required fields get
    ''' StringRequired, fields with a pattern get RegExMatch, and fields that CATMAPInfoList knows
    ''' get a ContainsLiveCode lookup check. The last argument is the rule priority (0, 1, 2).
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      AddSharedCommonRules()
      For Each f As ClassField In ClassSchema(Of RQH)._fieldList
        If f.Required Then
          ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, f.FieldName, 0)
        End If
        If Not String.IsNullOrEmpty(f.RegexPattern) Then
          ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(f.FieldName, f.RegexPattern), 1)
        End If
        If CATMAPInfoList.ContainsCode(f.FieldName, Nothing) Then
          ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, f.FieldName, 2)
        End If
      Next
      MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so that instances are only made through the shared factories. The business-entity
    ''' code is fixed here, so later context changes do not move this object to other tables.
    ''' </summary>
    Private Sub New()
      _DTB = velvatixContext.CurrentBECode()
    End Sub

    ''' <summary>
    ''' Builds an instance directly instead of going through the DataPortal, so DataPortal_Create
    ''' does not run and no rules are checked.
    ''' </summary>
    Public Shared Function BlankRQH() As RQH
      Return New RQH
    End Function

    Public Shared Function NewRQH(ByVal pRfqNo As String) As RQH
      ' Goes through DataPortal_Create, which runs locally, sets the number and checks the rules.
      Return DataPortal.Create(Of RQH)(New Criteria(pRfqNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As RQH 'IGenPartObject Members
      ' The IGenPartObject entry points trim the ID before calling the typed factory.
      Dim t = ID.Trim
      Return NewRQH(t)
    End Function

    Public Shared Function GetRQH(ByVal pRfqNo As String) As RQH
      Return DataPortal.Fetch(Of RQH)(New Criteria(pRfqNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As RQH 'IGenPartObject Members
      Dim t = ID.Trim
      Return GetRQH(t)
    End Function

    Public Shared Sub DeleteRQH(ByVal pRfqNo As String)
      DataPortal.Delete(New Criteria(pRfqNo))
    End Sub

    ''' <summary>
    ''' Refuses to save an unchanged object or one that is not savable, with localized messages. It
    ''' commits pending edits before saving.
    ''' </summary>
    Public Overrides Function Save() As RQH
      If Not IsDirty Then
        Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
      End If
      If Not Me.IsSavable Then
        Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("RQH")))
      End If
      Me.ApplyEdit()

      RQHInfoList.InvalidateCache()
      ' The base Save returns the saved object r. For a new header, r carries the number that
      ' DataPortal_Insert just generated.
      Dim r = MyBase.Save()
      If Not Me.Lines Is Nothing Then
        Dim saved As New List(Of RQD)
        For Each itm As RQD In Lines
          ' Each line gets r.RfqNo before it is saved. For example, if the insert assigned
          ' "0000000043", every line is written under that number rather than the one it held
          ' before.
          itm.UpdateChildPrNoBeforeImporting(r.RfqNo)
          If itm.IsSavable Then
            itm.ApplyEdit()
            saved.Add(itm.Save())
          Else
            saved.Add(itm)
          End If
        Next
        ' r.Lines is rebuilt from the saved results, or the unchanged lines where a line was not
        ' savable, so the caller gets the lines that were actually saved.
        r.Lines.Clear()
        r.Lines.AddRange(saved)
      End If
      Return r
    End Function

    ''' <summary>
    ''' The clone is marked new, so its next Save inserts it. DataPortal_Insert then assigns the
    ''' next number anyway, which replaces the ID set here.
    ''' </summary>
    Public Function CloneRQH(ByVal ID As String) As RQH
      Dim d As RQH = MyBase.Clone()
      Dim t As String = ID.Trim
      d._rfqNo = t
      d.MarkNew()
      d.ValidationRules.CheckRules()
      d.ApplyEdit()
      Return d
    End Function

    ''' <summary>
    ''' Copies the PR detail lines for _prNo into this RFQ, but only when PRH.KeyDuplicated reports
    ''' that PR number. Each line is saved straight away, not added to Lines, and the method returns
    ''' how many were saved.
    ''' </summary>
    Public Function CopyRQD_From_PRH() As Integer
      Dim cnt = 0
      If PRH.KeyDuplicated(_prNo) Then
        Dim dt = PRDInfoList.GetPRDInfoListByPrNo(_prNo)
        For Each i As PRDInfo In dt
          ' Skips any item number the RFQ already has. For a PR with items 1, 2 and 3 where item 2
          ' already exists, two lines are created, and the result is 2 if both are savable.
          If Not RQD.RFQLineExists(_rfqNo, i.ItemNo) Then
            Dim dIem = RQD.NewRQD(0)
            dIem.RfqNo = _rfqNo
            dIem.ItemNo = i.ItemNo
            dIem.ItemCode = i.ItemCode
            dIem.ItemDesc = i.ItemDesc
            dIem.ItemNotes = i.ItemNotes
            dIem.PartNo = i.PartNo
            dIem.PrUnit = i.PrUnit
            dIem.Quantity = i.Quantity
            If dIem.IsSavable Then
              dIem.Save()
              cnt += 1
            End If
          End If
        Next
      End If
      Return cnt
    End Function

#End Region 'Factory Methods

#Region " Data Access: Create, Fetch, Insert, Update, Delete "

    ''' <summary>
    ''' Carries the RFQ number from the factory methods to the DataPortal_ methods.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
      Public _rfqNo As String = String.Empty
      Public Sub New(ByVal pRfqNo As String)
        _rfqNo = pRfqNo
      End Sub
    End Class

    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
      _rfqNo = criteria._rfqNo
      ' Checks the rules right after creation so that required fields show as broken before the
      ' user edits anything.
      ValidationRules.CheckRules()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
      Using cn As ConnectionManager = ConnectionManager.GetManager
        Using cm As SqlCommand = cn.Connection.CreateSQLCommand
          cm.CommandType = CommandType.Text
          ' The number is turned into an integer and zero-padded to ten digits to match the stored
          ' key. For example, "42" becomes "0000000042".
          Dim RfqNo = String.Format("{0:0000000000}", criteria._rfqNo.ToInteger)
          cm.CommandText = <SqlText>SELECT * FROM velvatix_PR_RFQHDR<%= _DTB %> WHERE RFQ_NO = '<%= RfqNo %>'</SqlText>.Value.Trim
          Using dr As New SafeDataReader(cm.ExecuteReader)
            ' When no row matches, no error is raised and the object stays new. MarkOld runs only
            ' after a row was actually read.
            If dr.Read Then
              FetchObject(dr)
              MarkOld()
            End If 'dont raise error if not found
          End Using
        End Using
      End Using
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
      ' String columns are trimmed at the end only. The date columns are read as integers and
      ' assigned to the SmartDate Text.
      _rfqNo= dr.GetString("RFQ_NO").TrimEnd
      _supQuoteNo= dr.GetString("SUP_QUOTE_NO").TrimEnd
      _prNo= dr.GetString("PR_NO").TrimEnd
      _vendorCode= dr.GetString("VENDOR_CODE").TrimEnd
      _vendor= dr.GetString("VENDOR").TrimEnd
      _address= dr.GetString("ADDRESS").TrimEnd
      _telephone= dr.GetString("TELEPHONE").TrimEnd
      _contact= dr.GetString("CONTACT").TrimEnd
      _email= dr.GetString("EMAIL").TrimEnd
      _taxCode= dr.GetString("TAX_CODE").TrimEnd
      _web= dr.GetString("WEB").TrimEnd
      _rfqDate.Text= dr.GetInt32("RFQ_DATE")
      _dueDate.Text= dr.GetInt32("DUE_DATE")
      _sentDate.Text= dr.GetInt32("SENT_DATE")
      _sentBy= dr.GetString("SENT_BY").TrimEnd
      _approvedBy= dr.GetString("APPROVED_BY").TrimEnd
      _rfqStatus= dr.GetString("RFQ_STATUS").TrimEnd
      _updated.Text = dr.GetInt32("UPDATED")
      _updatedBy= dr.GetString("UPDATED_BY").TrimEnd
    End Sub

#Region " Insert "

    ''' <summary>
    ''' Shared across all RQH instances in this process. Inserts are serialized so that reading the
    ''' current highest number and inserting the next one happen with no other insert from this
    ''' process in between.
    ''' </summary>
    Private Shared _lockObj As New Object

    Protected Overrides Sub DataPortal_Insert()
      SyncLock _lockObj
        Using cn As ConnectionManager = ConnectionManager.GetManager
          ' The number is assigned inside the lock, before the insert parameters are built, so
          ' AddInsertParameters sends the new number.
          SetLastRFQNumber(cn.Connection)
          Using cm As SqlCommand = cn.Connection.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = String.Format("velvatix_RQH{0}_InsertUpdate", _DTB)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
          End Using
        End Using
      End SyncLock
    End Sub

    ''' <summary>
    ''' Reads MAX(RFQ_NO) for this business entity, applies DNz(0) for a missing value, adds one and
    ''' pads to ten digits. For example, a maximum of "0000000041" gives "0000000042".
    ''' </summary>
    Private Sub SetLastRFQNumber(ByVal cn As SqlConnection)
      Using cmq = cn.CreateSQLCommand
        cmq.CommandType = CommandType.Text
        cmq.CommandText = <Script>SELECT MAX(RFQ_NO) FROM velvatix_PR_RFQHDR<%= _DTB %></Script>.Value.Trim
        Dim lr = cmq.ExecuteScalar.DNz(0).ToInteger
        _rfqNo = String.Format("{0:0000000000}", lr + 1)
      End Using
    End Sub

    ''' <summary>
    ''' Insert and update share this parameter set and the same InsertUpdate stored procedure.
    ''' Strings are trimmed, dates go through DBValue, and the update stamp always comes from today
    ''' and the current user.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
      cm.Parameters.AddWithValue("@RFQ_NO", _rfqNo.Trim)
      cm.Parameters.AddWithValue("@SUP_QUOTE_NO", _supQuoteNo.Trim)
      cm.Parameters.AddWithValue("@PR_NO", _prNo.Trim)
      cm.Parameters.AddWithValue("@VENDOR_CODE", _vendorCode.Trim)
      cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
      cm.Parameters.AddWithValue("@ADDRESS", _address.Trim)
      cm.Parameters.AddWithValue("@TELEPHONE", _telephone.Trim)
      cm.Parameters.AddWithValue("@CONTACT", _contact.Trim)
      cm.Parameters.AddWithValue("@EMAIL", _email.Trim)
      cm.Parameters.AddWithValue("@TAX_CODE", _taxCode.Trim)
      cm.Parameters.AddWithValue("@WEB", _web.Trim)
      cm.Parameters.AddWithValue("@RFQ_DATE", _rfqDate.DBValue)
      cm.Parameters.AddWithValue("@DUE_DATE", _dueDate.DBValue)
      cm.Parameters.AddWithValue("@SENT_DATE", _sentDate.DBValue)
      cm.Parameters.AddWithValue("@SENT_BY", _sentBy.Trim)
      cm.Parameters.AddWithValue("@APPROVED_BY", _approvedBy.Trim)
      cm.Parameters.AddWithValue("@RFQ_STATUS", _rfqStatus.Trim)
      cm.Parameters.AddWithValue("@UPDATED", Today().ToSunDate)
      cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode)
    End Sub

#End Region 'Insert

#Region " Update "

    ''' <summary>
    ''' Unlike insert, update takes no lock and keeps the existing _rfqNo.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
      Using cn As ConnectionManager = ConnectionManager.GetManager
        Using cm As SqlCommand = cn.Connection.CreateSQLCommand
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = String.Format("velvatix_RQH{0}_InsertUpdate", _DTB)
          AddInsertParameters(cm)
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

#End Region 'Update

#Region " Delete "

    Protected Overrides Sub DataPortal_DeleteSelf()
      DataPortal_Delete(New Criteria(_rfqNo))
    End Sub

    ''' <summary>
    ''' Deletes the header row and all of its detail rows in one batch, both matched by the padded
    ''' ten-digit number.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
      Using cn As ConnectionManager = ConnectionManager.GetManager
        Using cm As SqlCommand = cn.Connection.CreateSQLCommand
          Dim RfqNo = String.Format("{0:0000000000}", criteria._rfqNo.ToInteger)
          cm.CommandType = CommandType.Text
          cm.CommandText = <SqlText>DELETE velvatix_PR_RFQHDR<%= _DTB %> WHERE RFQ_NO = '<%= RfqNo %>'
DELETE velvatix_PR_RFQDET<%= _DTB %> WHERE RFQ_NO = '<%= RfqNo %>'</SqlText>.Value.Trim
          cm.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' After every data portal operation that runs on the server, the cached RQHInfoList is
    ''' invalidated so lists reflect the change.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
      If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
        RQHInfoList.InvalidateCache()
      End If
    End Sub

#End Region 'Delete

#End Region 'Data Access

#Region " Utilities"
    ''' <summary>
    ''' Answers from the cached RQHInfoList, not from the database.
    ''' </summary>
    Public Shared Function Exists(ByVal pRfqNo As String) As Boolean
      Return RQHInfoList.ContainsCode(pRfqNo, Nothing)
    End Function

    ''' <summary>
    ''' Queries the database directly, using the current context's business-entity code because a
    ''' shared method has no _DTB. Returns True when at least one header has the padded number.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pRfqNo As String) As Boolean
      pRfqNo = String.Format("{0:0000000000}", pRfqNo.ToInteger)
      Dim sql = <SqlText>SELECT COUNT(*) FROM velvatix_PR_RFQHDR<%= velvatixContext.CurrentBECode() %> WHERE RFQ_NO = '<%= pRfqNo %>'</SqlText>.Value.Trim
      Return SQLCommander.GetScalarInteger(sql, "") > 0
    End Function
#End Region 'Helper

#Region " Templates "

#Region " IGenPartObject "

    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
      Return Me.CloneRQH(newId)
    End Function

    Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
      Return GetBO(id)
    End Function

    ''' <summary>
    ''' Offers the standard reference commands plus "Create.FromTemplate".
    ''' </summary>
    Function myCommands() As String() Implements IGenPartObject.myCommands
      Dim r = New List(Of String)(velvatix.Helper.Action.StandardReferenceCommands())
      r.Add("Create.FromTemplate")
      Return r.ToArray
    End Function

    Function myFullName() As String Implements IGenPartObject.myFullName
      Return GetType(RQH).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
      Return GetType(RQH).ToString.Leaf
    End Function

    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
      Return RQHInfoList.GetRQHInfoList
    End Function

#End Region 'IGenPartObject Members

#Region " Updating child objects "

    ''' <summary>
    ''' Deserialization does not restore event handlers, so the property-changed handler is attached
    ''' again here.
    ''' </summary>
    Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.OnDeserialized(context)
      ' do any initialization here
      AddHandler PropertyChanged, AddressOf PRH_PropertyChanged
    End Sub

    ''' <summary>
    '''   update vendor info when vendorCode is changed
    ''' </summary>
    Private Sub PRH_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
      ' Only a VendorCode change is handled. When NAInfoList knows the code, the vendor name,
      ' telephone, contact, email, web page and Address2 are copied in. An unknown code leaves
      ' these fields as they were.
      Select Case e.PropertyName
        Case "VendorCode"
          Dim f As NAInfo = Nothing
          If NAInfoList.ContainsCode(VendorCode, f) Then
            Vendor = f.Description
            Telephone = f.Telephone
            Contact = f.Contact
            Email = f.EMail
            Web = f.WebPage
            Address = f.Address2
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Child lines are held in a plain list, not a CSLA child collection, so Save saves them one by
    ''' one.
    ''' </summary>
    Private _lines As List(Of RQD)

    Public ReadOnly Property Lines() As List(Of RQD)
      Get
        If _lines Is Nothing Then
          _lines = New List(Of RQD)()
        End If
        Return _lines
      End Get
    End Property

#End Region 'child objects

#Region " Import from Excel File "

    ''' <summary>
    ''' Name of the column that links header rows to their detail rows during import.
    ''' </summary>
    Private Const _joinCol = "RfqNo"
    Friend _join As String = String.Empty

    Public Shared Function ImportFromExcelFile(ByVal FileName As String) As RQHList
      ' Header rows come from the workbook's "H" mapping ranges and detail rows from its "D"
      ' mapping ranges.
      Dim r = New ExcelReader(FileName)
      Dim dtH As DataTable = r.ReadMappingRanges("H")
      Dim dtD As DataTable = r.ReadMappingRanges("D")
      Return ImportFromDataTable(dtH, dtD)
    End Function

    Public Shared Function ImportFromDataTable(ByVal header As DataTable, ByVal detail As DataTable) As RQHList
      TextLogger.Debug("Importing to Request for quotation Header table:")
      TextLogger.Debug(header)
      TextLogger.Debug("Importing to Request for quotation Detail table:")
      TextLogger.Debug(detail)
      ' CheckJoin runs before any objects are built. Build_RQHs then groups header rows by the
      ' join column into key and RQH pairs.
      CheckJoin(header, detail)
      Dim coll As New RQHList
      Dim fList = header.Build_RQHs(_joinCol)
      For Each itm In fList
        ' Each header takes the detail rows that match its key. The resulting list is returned
        ' unsaved, in the order Build_RQHs produced.
        itm.Value.ImportDetailTable(detail, itm.Key)
      Next
      For Each f In fList
        coll.Add(f.Value)
      Next
      TextLogger.Debug("Creating {0} RQH", coll.Count)
      Return coll
    End Function

#End Region 'Import from Excel

#End Region 'Template methods
  End Class
End Namespace
