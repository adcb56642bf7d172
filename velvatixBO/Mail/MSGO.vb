' Represents one outgoing mail message as a CSLA editable object. It is stored in a table named
' velvatix_MSGOUT plus a suffix, with rows scoped by site. Factory methods go through the data
' portal to create, fetch, insert, update and delete. The body, the attachment list and the linked
' resources are compressed on write and decompressed on read. Cloning sets the status "Copied",
' Approve writes "Approved" straight to the table, and Send needs "Approved" (unless overridden),
' mails the message on a worker thread, and on success stores "Sent" through Save. The suffix and
' site captured when the object is built choose the table and the site for its data portal
' queries.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports velvatix.Helper
Imports velvatix.Helper.Mail
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports Csla.Validation
Imports Csla.Data
Imports System.Net.Mail
Imports Csla.Serialization
Imports System.Xml
Imports System.Xml.Schema
Imports Csla
Imports System.Web

Namespace Mail

''' <summary>
''' Serializable so the object can travel through the CSLA data portal. MsgId is its identity for
''' GetIdValue and CompareTo.
''' </summary>
<Serializable()> _
Public Class MSGO
    Inherits Csla.BusinessBase(Of MSGO)
    Implements IGenPartObject, IComparable, IXML

#Region " Business Properties "
    ''' <summary>
    ''' This value is appended to the table and procedure names, for example velvatix_MSGOUT plus
    ''' this value.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Site code captured at construction. Fetch, insert, update and delete all filter by it or
    ''' write it, so this object never sees rows of another site.
    ''' </summary>
    Private _SITE As String = String.Empty

    Private _msgId As Integer
    Private _msgType As String = String.Empty
    Private _enterBy As String = String.Empty
    Private _createDate As Date
    Private _title As String = String.Empty
    Private _receipient As String = String.Empty
    Private _body As String = String.Empty
    ''' <summary>
    ''' Each entry is XML text that Send parses as an element whose name attribute is the file name
    ''' and whose text is compressed content. The whole list is persisted as one compressed XML
    ''' document of itm elements.
    ''' </summary>
    Private _attachments As New List(Of String)
    ''' <summary>
    ''' XML text whose itm descendants carry a key attribute, used as the inline image content id,
    ''' and compressed image bytes as text.
    ''' </summary>
    Private _linkedResources As String = String.Empty
    ''' <summary>
    ''' Friend, so other code in the assembly can set it. This class itself sets "Copied",
    ''' "Approved" and "Sent".
    ''' </summary>
    Friend _msgStatus As String = String.Empty
    Private _apprBy As String = String.Empty
    Private _apprDate As Date
    Private _notes As String = String.Empty
    ''' <summary>
    ''' Remains Date.MinValue until an SMTP send succeeds. A MinValue date is left out of the insert
    ''' and update parameters.
    ''' </summary>
    Friend _sentDate As Date

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property MsgId() As Integer
        Get
            Return _msgId
        End Get
    End Property

    Public Property MsgType() As String
        Get
            Return _msgType
        End Get
        Set(ByVal value As String)
            CanWriteProperty("MsgType", True)
            If value Is Nothing Then value = String.Empty
            If Not _msgType.Equals(value) Then
                _msgType = value
                PropertyHasChanged("MsgType")
            End If
        End Set
    End Property

    Public Property EnterBy() As String
        Get
            Return _enterBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EnterBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _enterBy.Equals(value) Then
                _enterBy = value
                PropertyHasChanged("EnterBy")
            End If
        End Set
    End Property

    Public ReadOnly Property CreateDate() As Date
        Get
            Return _createDate
        End Get
    End Property

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Title", True)
            If value Is Nothing Then value = String.Empty
            If Not _title.Equals(value) Then
                _title = value
                PropertyHasChanged("Title")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Comparison is against the raw value, but the resolved address is stored. Setting "MyBoss"
    ''' twice therefore raises PropertyHasChanged both times, because _receipient then holds the
    ''' resolved email rather than "MyBoss".
    ''' </summary>
    Public Property Receipient() As String
        Get
            Return _receipient
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Receipient", True)
            If value Is Nothing Then value = String.Empty
            If Not _receipient.Equals(value) Then
                Dim od As UsrMan.ODInfo = Nothing
                Dim email As String = value
                ' Text containing "@" is taken as an address and stored unchanged. Anything else
                ' is treated as a keyword or a code to resolve.
                If Not email.Contains("@") Then
                    ' The keywords match case-insensitively, so "myboss" and "MYBOSS" both resolve
                    ' to the company boss address.
                    If email.Equals("MyBoss", StringComparison.OrdinalIgnoreCase) Then
                        email = MyCompany.MyBossEmail
                    ElseIf email.Equals("MyStaff", StringComparison.OrdinalIgnoreCase) Then
                        email = MyCompany.MyStaffEmail(False)
                    Else
                        ' The code is looked up in the user list first. The HR employee list is
                        ' tried only when that gives no email.
                        If UsrMan.ODInfoList.ContainsCode(value, od) Then
                            email = od.Email
                        Else
                            email = String.Empty
                        End If
                        If String.IsNullOrEmpty(email) Then
                            Dim emp As HR.EMPInfo = Nothing
                            If HR.EMPInfoList.ContainsCode(value, emp) Then email = emp.Email
                        End If
                    End If
                    ' A code that resolves nowhere is kept as typed. For example, "jsmith" with no
                    ' user or employee match stays "jsmith".
                    If String.IsNullOrEmpty(email) Then email = value
                End If
                _receipient = email
                PropertyHasChanged("Receipient")
            End If
        End Set
    End Property

    Public Property Body() As String
        Get
            Return _body
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Body", True)
            If value Is Nothing Then value = String.Empty
            If Not _body.Equals(value) Then
                _body = value
                PropertyHasChanged("Body")
            End If
        End Set
    End Property

    Public ReadOnly Property Attachments() As List(Of String)
        Get
            Return _attachments
        End Get
    End Property

    Public Property LinkedResources() As String
        Get
            Return _linkedResources
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _linkedResources.Equals(value) Then
                _linkedResources = value
                PropertyHasChanged("LinkedResources")
            End If
        End Set
    End Property

    Public ReadOnly Property MsgStatus() As String
        Get
            Return _msgStatus
        End Get
    End Property

    Public ReadOnly Property ApprBy() As String
        Get
            Return _apprBy
        End Get
    End Property

    Public ReadOnly Property ApprDate() As Date
        Get
            Return _apprDate
        End Get
    End Property

    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Notes", True)
            If value Is Nothing Then value = String.Empty
            If Not _notes.Equals(value) Then
                _notes = value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property

    Public ReadOnly Property SentDate() As Date
        Get
            Return _sentDate
        End Get
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return _msgId
    End Function

    ''' <summary>
    ''' The argument is turned to text, trimmed and converted with CInt, so an Integer or text such
    ''' as " 12 " both work. With _msgId 5 and " 12 " the result is -1. Text that is not numeric
    ''' makes CInt throw.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim idText As String = IDObject.ToString
        Dim otherId As Integer = CInt(idText.Trim)
        If _msgId < otherId Then
            Return -1
        ElseIf _msgId > otherId Then
            Return 1
        Else
            Return 0
        End If
    End Function
#End Region

#Region " Validation Rules "
    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Rules are built from the field schema rather than written per property. Priorities 0, 1 and
    ''' 2 order the required check before the pattern check, and the pattern check before the
    ''' lookup-code check.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        For Each _field As ClassField In ClassSchema(Of MSGO)._fieldList
            If _field.Required Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, _field.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(_field.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(_field.FieldName, _field.RegexPattern), 1)
            End If
            Dim catmap As CATMAPInfo = Nothing
            ' Only fields named in CATMAPInfoList get a rule that checks the value against
            ' LKUInfoList live codes.
            If CATMAPInfoList.ContainsCode(_field.FieldName, catmap) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _field.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Private, so instances come only from the shared factories or the data portal. Capturing the
    ''' context here fixes which table suffix and site the object uses for its whole life.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _SITE = Context.velvatixContext.MySite
    End Sub

    ''' <summary>
    ''' Bypasses the data portal, so DataPortal_Create does not run. The id stays 0 and no rules
    ''' have been checked yet.
    ''' </summary>
    Public Shared Function BlankMSGO() As MSGO
        Return New MSGO
    End Function

    ''' <summary>
    ''' An id that already has a row for the current site is rejected with a SecurityException built
    ''' from the NOACCESS resource. The id given here is used only until insert, which assigns MAX+1
    ''' instead.
    ''' </summary>
    Public Shared Function NewMSGO(ByVal pMsgId As Integer) As MSGO
        If KeyDuplicated(pMsgId) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("MSGO")))
        End If
        Return DataPortal.Create(Of MSGO)(New Criteria(pMsgId))
    End Function

    ''' <summary>
    ''' The text is trimmed before CInt, so " 42 " creates message 42.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As MSGO
        Dim pMsgId As Integer = CInt(ID.Trim)
        Return NewMSGO(pMsgId)
    End Function

    Public Shared Function GetMSGO(ByVal pMsgId As Integer) As MSGO
        Return DataPortal.Fetch(Of MSGO)(New Criteria(pMsgId))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As MSGO
        Dim pMsgId As Integer = CInt(ID.Trim)
        Return GetMSGO(pMsgId)
    End Function

    Public Shared Sub DeleteMSGO(ByVal pMsgId As Integer)
        DataPortal.Delete(New Criteria(pMsgId))
    End Sub

    ''' <summary>
    ''' The IsDirty and IsSavable checks throw ValidationException before any data access. ApplyEdit
    ''' commits pending edit levels. The cache is cleared before MyBase.Save, so it is cleared even
    ''' when the save then fails. Callers should use the returned object.
    ''' </summary>
    Public Overrides Function Save() As MSGO
        If Not IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("MSGO")))

        Me.ApplyEdit()
        MSGOInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' The copy gets id 0, the current time as create date, no approval date and status "Copied".
    ''' MarkNew makes its save an insert, which assigns a fresh id. Approver, notes and sent date
    ''' are carried over as they are.
    ''' </summary>
    Public Function CloneMSGO(ByVal ID As String) As MSGO
        Dim cloning As MSGO = MyBase.Clone
        cloning._msgId = 0
        cloning._createDate = Now
        cloning._apprDate = Nothing
        cloning._msgStatus = "Copied"
        cloning.MarkNew()
        cloning.ApplyEdit()
        Return cloning
    End Function

    ''' <summary>
    ''' Exposes the protected MarkDirty, so Send can make Save's IsDirty check pass after setting
    ''' fields directly.
    ''' </summary>
    Public Sub MarkAsDirty()
        MarkDirty()
    End Sub
#End Region

#Region " Data Access "
    ''' <summary>
    ''' Carries only the id, and is serializable so it can cross the data portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _msgId As Integer
        Public Sub New(ByVal pMsgId As Integer)
            _msgId = pMsgId
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client with no database work. Checking rules right after
    ''' setting the id shows broken required fields at once.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _msgId = criteria._msgId
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ConnectionManager.GetManager
            Using cm = ctx.Connection.CreateSQLCommand
                With cm
                    ' The suffix is placed in the table name. Site and id go in as parameters.
                    .CommandText = <Script>SELECT * FROM velvatix_MSGOUT<%= _DTB %> WHERE SITE=@SITE AND MSG_ID=@MSG_ID</Script>.Value.Trim
                    .Parameters.AddWithValue("@SITE", _SITE)
                    .Parameters.AddWithValue("@MSG_ID", criteria._msgId)
                    Using dr As New SafeDataReader(.ExecuteReader)
                        dr.Read()
                        FetchObject(dr)
                    End Using
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Type and entered-by are trimmed on both sides, the other text columns only at the end. Body
    ''' and linked resources are stored compressed and are decompressed here.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _msgId = dr.GetInt32("MSG_ID")
        _msgType = dr.GetString("MSG_TYPE").Trim
        _enterBy = dr.GetString("ENTER_BY").Trim
        _createDate = dr.GetDateTime("CREATE_DATE")
        _title = dr.GetString("TITLE").TrimEnd
        _receipient = dr.GetString("RECEIPIENT").TrimEnd
        Dim compressedBody As String = dr.GetString("BODY").TrimEnd
        _body = Compressor.Decompress(compressedBody)
        Dim compressedAttachments As String = dr.GetString("ATTACHMENT").TrimEnd
        ' Any failure (an empty column, bad compressed text or invalid XML) is swallowed. The list
        ' then holds whatever items were added before the failure, possibly none.
        Try
            ' itm.Value unescapes the text that AddInsertParameters escaped, so each stored entry
            ' comes back as the same XML string.
            Dim attachmentList = XElement.Parse(Compressor.Decompress(compressedAttachments))
            For Each itm In attachmentList.Descendants("itm")
                Attachments.Add(itm.Value)
            Next
        Catch ex As Exception
        End Try
        Dim compressedResources As String = dr.GetString("LINKED_RESOURCES").TrimEnd
        _linkedResources = Compressor.Decompress(compressedResources)
        _msgStatus = dr.GetString("MSG_STATUS").TrimEnd
        _apprBy = dr.GetString("APPR_BY").TrimEnd
        ' SafeDataReader gives Date.MinValue for a null date, so an unapproved row yields MinValue
        ' here, and a later update then omits APPR_DATE.
        _apprDate = dr.GetDateTime("APPR_DATE")
        _notes = dr.GetString("NOTES").TrimEnd
        _sentDate = dr.GetDateTime("SENT_DATE")
    End Sub

    ''' <summary>
    ''' The id is taken before the insert on the same connection manager. DNz maps a null MAX (no
    ''' rows for the site) to 0, so the first message gets id 1. With a maximum of 41 the new id is
    ''' 42.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ConnectionManager.GetManager
            Using cm = ctx.Connection.CreateSQLCommand
                With cm
                    .CommandText = <Script>SELECT MAX(MSG_ID) FROM velvatix_MSGOUT<%= _DTB %> WHERE SITE=@SITE</Script>.Value.Trim
                    .Parameters.AddWithValue("@SITE", _SITE)
                    _msgId = CInt(StrUtilities.DNz(cm.ExecuteScalar, 0)) + 1
                End With
            End Using

            Using cm = ctx.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                ' Insert and update call the same stored procedure, whose name carries the table
                ' suffix.
                cm.CommandText = String.Format("velvatix_MSGO{0}_InsertUpdate", _DTB)

                AddInsertParameters(cm)
                ' The current user and time are sent only as parameters; _enterBy and _createDate
                ' on the object keep their earlier values.
                cm.Parameters.AddWithValue("@ENTER_BY", Context.velvatixContext.CurrentUserCode)
                cm.Parameters.AddWithValue("@CREATE_DATE", Now)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shared by insert and update, each of which adds ENTER_BY and CREATE_DATE itself. Text is
    ''' trimmed, and the three large fields are compressed to match FetchObject.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@SITE", _SITE)
        cm.Parameters.AddWithValue("@MSG_ID", _msgId)
        cm.Parameters.AddWithValue("@MSG_TYPE", _msgType.Trim)
        cm.Parameters.AddWithValue("@TITLE", _title.Trim)
        cm.Parameters.AddWithValue("@RECEIPIENT", _receipient.Trim)
        cm.Parameters.AddWithValue("@BODY", Compressor.Compress(_body))
        ' The embedded strings are escaped as element text, producing one itm per entry. An empty
        ' list gives an empty root element.
        Dim attachmentsXml As String = <Attachements><%= From itm In Attachments Select <itm><%= itm %></itm> %></Attachements>.ToString
        cm.Parameters.AddWithValue("@ATTACHMENT", Compressor.Compress(attachmentsXml))
        cm.Parameters.AddWithValue("@LINKED_RESOURCES", Compressor.Compress(_linkedResources))
        cm.Parameters.AddWithValue("@MSG_STATUS", _msgStatus.Trim)
        cm.Parameters.AddWithValue("@APPR_BY", _apprBy.Trim)
        ' A MinValue date means "not set", so the parameter is left out and the procedure's own
        ' handling of a missing argument applies.
        If _apprDate <> Date.MinValue Then cm.Parameters.AddWithValue("@APPR_DATE", _apprDate)
        cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
        If _sentDate <> Date.MinValue Then cm.Parameters.AddWithValue("@SENT_DATE", _sentDate)
    End Sub

    ''' <summary>
    ''' An update keeps the stored entered-by value. A create date in year 1, which is MinValue as
    ''' read from a null column, is replaced by now before sending.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using ctx = ConnectionManager.GetManager
            Using cm = ctx.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = String.Format("velvatix_MSGO{0}_InsertUpdate", _DTB)

                AddInsertParameters(cm)
                cm.Parameters.AddWithValue("@ENTER_BY", _enterBy.Trim)
                If _createDate.Year = 1 Then _createDate = Now
                cm.Parameters.AddWithValue("@CREATE_DATE", _createDate)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by the object's current id through the same path as the shared DeleteMSGO.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_msgId))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = ConnectionManager.GetManager
            Using cm = ctx.Connection.CreateSQLCommand
                With cm
                    .CommandText = <Script>DELETE velvatix_MSGOUT<%= _DTB %> WHERE SITE=@SITE AND MSG_ID=@MSG_ID</Script>.Value.Trim
                    .Parameters.AddWithValue("@SITE", _SITE)
                    .Parameters.AddWithValue("@MSG_ID", criteria._msgId)
                End With
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs only where the portal executes on the server. The client-side cache is cleared by Save
    ''' instead.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            MSGOInfoList.InvalidateCache()
        End If
    End Sub
#End Region

#Region " Exists "
    ''' <summary>
    ''' Answers from the cached MSGOInfoList, not from the table, so a row added since the cache was
    ''' filled may not be seen.
    ''' </summary>
    Public Shared Function Exists(ByVal pMsgId As String) As Boolean
        Dim id As Integer = pMsgId.ToInteger
        Dim info As MSGOInfo = Nothing
        Return MSGOInfoList.ContainsCode(id, info)
    End Function

    ''' <summary>
    ''' Queries the table directly, using the current context's suffix and site rather than an
    ''' instance's, and reports true when at least one row matches.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pMsgId As Integer) As Boolean
        Dim sqlText = <Script>SELECT COUNT(*) FROM velvatix_MSGOUT<%= Context.velvatixContext.CurrentBECode %> WHERE SITE='<%= Context.velvatixContext.MySite %>' AND MSG_ID=<%= pMsgId %></Script>.Value.Trim
        Return SQLCommander.GetScalarInteger(sqlText, "") > 0
    End Function
#End Region

#Region " Business Methods "
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneMSGO(newId)
    End Function

    Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Under ASP.NET, where HttpContext.Current is set, the list leaves out "Examine" and
    ''' "TransferOut".
    ''' </summary>
    Function myCommands() As String() Implements IGenPartObject.myCommands
        If Not System.Web.HttpContext.Current Is Nothing Then
            Return {"Send", "Seperator", "Create", "Amend", "Delete", "Copy", _
                "|", "TransferIn", "|", "Document"}
        Else
            Return {"Send", "Seperator", "Create", "Amend", "Examine", "Delete", "Copy", _
                "|", "TransferIn", "TransferOut", "|", "Document"}
        End If
    End Function

    Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(MSGO).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
        Return GetType(MSGO).ToString.Leaf
    End Function

    Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return MSGOInfoList.GetMSGOInfoList
    End Function

    ''' <summary>
    ''' The notes go through StrUtilities.FitRight with width 100 and have trailing spaces removed.
    ''' Approval is written with a direct UPDATE rather than Save, so the object is not marked
    ''' dirty.
    ''' </summary>
    Sub Approve(ByVal notes As String)
        notes = StrUtilities.FitRight(notes, 100, " "c).TrimEnd
        Dim cmd = <Script>
                      UPDATE velvatix_MSGOUT<%= Context.velvatixContext.CurrentBECode %> 
                      SET MSG_STATUS='Approved', NOTES=N'<%= notes.Replace("'", "''") %>',APPR_BY='<%= Context.velvatixContext.CurrentUserCode %>',APPR_DATE=getdate() WHERE SITE='<%= _SITE.Replace("'", "''") %>' AND MSG_ID=<%= MsgId %>
                  </Script>.Value.Trim
        SQLCommander.RunInsertUpdate(cmd, "", 0)
        ' The in-memory fields are set to mirror the UPDATE. The approval date uses the local
        ' clock, while the table gets the database server's getdate().
        _msgStatus = "Approved"
        _notes = notes
        _apprBy = Context.velvatixContext.CurrentUserCode
        _apprDate = Now
    End Sub

    Sub Send(Optional ByVal UnApprovalSend As Boolean = False)
        ' 0 means allowed: either the caller passes UnApprovalSend or the status is exactly
        ' "Approved". A "Copied" message with the default argument gives 1.
        Dim approvalStatus As Integer = If(UnApprovalSend OrElse MsgStatus = "Approved", 0, 1)
        If approvalStatus <> 0 Then
            ExceptionThower.BusinessRuleStop("Only approved message can be sent")
        End If

        Dim mail = MailSetup.GetMailSetup

        ' The sender address comes from the current user's email. StrUtilities.Nz falls back to
        ' the mail setup's sender address, then to the SMTP user name.
        Dim senderEmail As String = UsrMan.ODInfoList.GetODInfo(Context.velvatixContext.CurrentUserCode).Email
        senderEmail = StrUtilities.Nz(senderEmail, mail.SenderEmail)
        senderEmail = StrUtilities.Nz(senderEmail, mail.SMTP.UserName)

        Dim msg As New Helper.Mail.RxMailMessage()
        msg.From = senderEmail.ToMailAddress
        For Each ma In Receipient.ToMailAddresses
            msg.To.Add(ma)
        Next

        ' CC addresses always come from the mail setup, for every message.
        Dim CcEmail = mail.CcEmail.ToMailAddresses
        For Each ma In CcEmail
            msg.CC.Add(ma)
        Next

        msg.Subject = Title

        Dim Linkeres As String = Me.LinkedResources
        If Not String.IsNullOrEmpty(Linkeres) Then
            ' Only single-quoted Images/ paths are rewritten, so an image such as <img
            ' src='Images/logo'> becomes cid:logo and matches the linked resource whose key is
            ' "logo".
            Dim fixedBody = Body.Replace("<img src='Images/", "<img src='cid:")
            Dim av = System.Net.Mail.AlternateView.CreateAlternateViewFromString(fixedBody, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
            Try
                ' The linked-resource text is already decompressed by FetchObject; only each itm
                ' value is decompressed further, to image bytes. On failure the view is still
                ' added with whatever images were added before the error.
                Dim imageList = XElement.Parse(Linkeres)
                For Each x In imageList.Descendants("itm")
                    If Not String.IsNullOrEmpty(x.Value) Then
                        Dim imageValue() As Byte = Compressor.Decompress2Bytes(x.Value)
                        Dim imgStream As New IO.MemoryStream(imageValue)
                        av.LinkedResources.Add(New LinkedResource(imgStream) With {.ContentId = x.@key})
                    End If
                Next
            Catch ex As Exception
                TextLogger.Log("parse linked resource failed")
                TextLogger.Log(ex)
            End Try
            msg.AlternateViews.Add(av)
            msg.IsBodyHtml = True
        Else
            ' Without linked resources, the body is sent directly, still marked as HTML.
            msg.Body = Body
            msg.IsBodyHtml = True
        End If

        Try
            ' Any exception stops the remaining entries and is logged, and the message is still
            ' sent with the attachments added so far.
            For Each xmlATTM In Attachments
                If Not String.IsNullOrEmpty(xmlATTM) Then
                    Dim x = XElement.Parse(xmlATTM)
                    Dim fileName = x.@name
                    ' An entry with empty content ends the loop, so entries after it are not
                    ' attached.
                    If String.IsNullOrEmpty(x.Value) Then Exit For
                    Dim attmValue() As Byte = Compressor.Decompress2Bytes(x.Value)
                    Dim attStream As New IO.MemoryStream(attmValue)
                    msg.Attachments.Add(New System.Net.Mail.Attachment(attStream, fileName))
                End If
            Next
        Catch ex As Exception
            TextLogger.Log("parse attachment failed")
            TextLogger.Log(ex)
        End Try

        ' The SMTP send runs on a separate thread, and Send waits for it, so a sent message is
        ' already marked and saved when Send returns, and the caller's next edit or save does not
        ' race that thread.
        Dim _Mail As New ParameterizedThreadStart(AddressOf SendMail)
        Dim mailThread As New Thread(_Mail)
        mailThread.Start(New With {.msg = msg, .mail = mail, .dtb = _DTB})
        mailThread.Join()

    End Sub

    ''' <summary>
    ''' Thread entry point. The anonymous-type members are read by late binding, which needs Option
    ''' Strict Off in this file.
    ''' </summary>
    Private Sub SendMail(ByVal message As Object)
        Dim msg As Helper.Mail.RxMailMessage = message.msg
        Dim _mail As MailSetup = message.mail
        Dim dtb As String = message.dtb
        ' A failure is logged here, since an exception left on this thread would end the process.
        Try
            Send(msg, _mail, dtb)
        Catch ex As Exception
            TextLogger.Log("send mail failed")
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The status changes only when SMTP Send returns True. MarkAsDirty lets Save pass its IsDirty
    ''' check. If the object is invalid, Save throws and SendMail logs it, so the mail has gone out
    ''' while "Sent" is not stored. The object returned by Save is not used, so this instance keeps
    ''' its own fields.
    ''' </summary>
    Private Sub Send(ByVal msg As Helper.Mail.RxMailMessage, ByVal _mail As MailSetup, ByVal dtb As String)
        If _mail.SMTP.Send(msg) Then
            _msgStatus = "Sent"
            _sentDate = Now
            MarkAsDirty()
            Me.Save()
            ALOG.Log(Me, "Sent", dtb)
        End If

    End Sub

    ''' <summary>
    ''' The XML literal escapes the embedded recipient, title and body as attribute values.
    ''' </summary>
    Function ToXMLRow() As XElement Implements IXML.ToXMLRow
        Dim xml = <MailMessage receipient=<%= Receipient %> title=<%= Title %> body=<%= Body %>>
                  </MailMessage>
        Return xml
    End Function
#End Region

End Class

End Namespace
