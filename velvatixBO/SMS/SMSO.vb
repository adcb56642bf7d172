' Editable CSLA business object for one row of the velvatix_SMSOUT table, whose name gets the _DTB
' suffix and whose rows are filtered by _SITE. Factory methods call Csla.DataPortal, which routes
' to the private DataPortal_Create, Fetch, Insert, Update and Delete handlers. Reads go through
' FetchObject, which decompresses BODY, and writes go through AddInsertParameters, which
' compresses it. Approve writes its status change straight to the table and then copies it into
' memory. Send checks for Approved status, sends through SMSSetup and stores the Sent status
' through Save. Save and server-side portal calls clear the SMSOInfoList cache.
#Region " Imports "
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
#End Region

Namespace SMS
    <Serializable()> _
    Public Class SMSO
        Inherits Csla.BusinessBase(Of SMSO)
        Implements velvatix.Helper.IGenPartObject, IComparable

#Region " Pre-Set Criteria Class and Instance "
        ''' <summary>
        ''' Carries the message id through the data portal to DataPortal_Create, DataPortal_Fetch
        ''' and DataPortal_Delete; it must be serializable because the portal may pass it across a
        ''' process boundary.
        ''' </summary>
        <Serializable()> _
        Private Class Criteria
            Public _msgId As Integer
            Public Sub New(ByVal pMsgId As Integer)
                MyBase.New()
                _msgId = pMsgId
            End Sub
        End Class
#End Region

#Region " Business Methods "

#Region " Properties and Methods "

        ''' <summary>
        ''' _DTB is appended to the table and procedure names, and _SITE limits queries to one site.
        ''' Both are read from the context once, in the constructor, so an object keeps the values
        ''' of the context in which it was built.
        ''' </summary>
        Private _DTB As String = String.Empty
        Private _SITE As String = String.Empty

        Private _msgId As Integer
        ''' <summary>
        ''' Marks MsgId as the key, but not an identity column, for data-bound controls; the stored
        ''' id is assigned by DataPortal_Insert.
        ''' </summary>
        <System.ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property MsgId() As Integer
            Get
                Return _msgId
            End Get
        End Property

        Private _msgType As String = String.Empty
        Public Property MsgType() As String
            Get
                Return _msgType
            End Get
            Set(ByVal Value As String)
                ' With True, CanWriteProperty throws when the user may not write the property.
                ' Nothing is then stored as an empty string, and PropertyHasChanged runs only on a
                ' real change, so assigning the same value leaves IsDirty as it was.
                CanWriteProperty("MsgType", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _msgType.Equals(Value) Then
                    _msgType = Value
                    PropertyHasChanged("MsgType")
                End If
            End Set
        End Property

        Private _enterBy As String = String.Empty
        Public Property EnterBy() As String
            Get
                Return _enterBy
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("EnterBy", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _enterBy.Equals(Value) Then
                    _enterBy = Value
                    PropertyHasChanged("EnterBy")
                End If
            End Set
        End Property

        Private _createDate As DateTime
        Public ReadOnly Property CreateDate() As DateTime
            Get
                Return _createDate
            End Get
        End Property

        Private _receipient As String = String.Empty
        Public Property Receipient() As String
            Get
                Return _receipient
            End Get
            Set(ByVal Value As String)
                ' Setting the same text again is ignored before any lookup happens.
                CanWriteProperty("Receipient", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _receipient.Equals(Value) Then
                    Dim u As String = Value
                    ' A value that matches the letter pattern is treated as an alias. MyBoss and
                    ' MyStaff, in any case, become the matching MyCompany cell phone numbers;
                    ' other text is looked up as an employee code and replaced by that employee's
                    ' CellPhone. A digits-only number skips this block and is stored as typed.
                    If u.MatchesRegExp("[A-Za-z]", True) Then
                        If u.Equals("MyBoss", StringComparison.OrdinalIgnoreCase) Then
                            u = MyCompany.MyBossCellPhone()
                        ElseIf u.Equals("MyStaff", StringComparison.OrdinalIgnoreCase) Then
                            u = MyCompany.MyStaffCellPhone(False)
                        Else
                            Dim empInfo As HR.EMPInfo = Nothing
                            If HR.EMPInfoList.ContainsCode(Value, empInfo) Then
                                u = empInfo.CellPhone
                            End If
                        End If
                        ' If the alias resolves to an empty number, the typed text is kept rather
                        ' than leaving the recipient blank; an unknown code never reaches here
                        ' empty, because u still holds Value.
                        If String.IsNullOrEmpty(u) Then u = Value
                    End If
                    _receipient = u
                    PropertyHasChanged("Receipient")
                End If
            End Set
        End Property

        Private _body As String = String.Empty
        Public Property Body() As String
            Get
                Return _body
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Body", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _body.Equals(Value) Then
                    _body = Value
                    PropertyHasChanged("Body")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Friend so that SMSOInfo.Send can set the status on a fetched SMSO; the values written in
        ''' this class are "Copied", "Approved" and "Sent".
        ''' </summary>
        Friend _msgStatus As String = String.Empty
        Public ReadOnly Property MsgStatus() As String
            Get
                Return _msgStatus
            End Get
        End Property

        Private _apprBy As String = String.Empty
        Public ReadOnly Property ApprBy() As String
            Get
                Return _apprBy
            End Get
        End Property

        Private _apprDate As DateTime
        Public ReadOnly Property ApprDate() As DateTime
            Get
                Return _apprDate
            End Get
        End Property

        Private _notes As String = String.Empty
        Public Property Notes() As String
            Get
                Return _notes
            End Get
            Set(ByVal Value As String)
                CanWriteProperty("Notes", True)
                If Value Is Nothing Then Value = String.Empty
                If Not _notes.Equals(Value) Then
                    _notes = Value
                    PropertyHasChanged("Notes")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Friend for the same reason as _msgStatus. An unset date equals Nothing
        ''' (DateTime.MinValue) and is then left out of the save parameters.
        ''' </summary>
        Friend _sentDate As DateTime
        Public ReadOnly Property SentDate() As DateTime
            Get
                Return _sentDate
            End Get
        End Property

        ''' <summary>
        ''' CSLA uses this id as the object's identity.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return _msgId
        End Function

        ''' <summary>
        ''' The argument is read through its ToString and trimmed, so the integer 42 or the string "
        ''' 42 " both compare against 42; text that is not a number makes CInt throw.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim myCode As String = IDObject.ToString
            Dim compareTarget As Integer = CInt(myCode.Trim)
            If _msgId < compareTarget Then
                Return -1
            ElseIf _msgId > compareTarget Then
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
        ''' Builds the rules from the SMSO field schema. Required fields get StringRequired at
        ''' priority 0, fields with a pattern get RegExMatch at priority 1, and fields found in
        ''' CATMAPInfoList get a live-code lookup at priority 2, so lower-priority checks run first.
        ''' The base rules are added last.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each _field As velvatix.BO.BusinessRules.ClassField In velvatix.BO.BusinessRules.ClassSchema(Of SMSO)._fieldList
                If _field.Required Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, _field.FieldName, 0)
                If Not String.IsNullOrEmpty(_field.RegexPattern) Then ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(_field.FieldName, _field.RegexPattern), 1)
                Dim catMapInfo As CATMAPInfo = Nothing
                If CATMAPInfoList.ContainsCode(_field, catMapInfo) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _field.FieldName, 2)
            Next
            MyBase.AddBusinessRules()
        End Sub
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so instances come only from the factory methods or the data portal.
        ''' </summary>
        Private Sub New()
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode()
            _SITE = velvatix.Helper.Context.velvatixContext.MySite
        End Sub

        ''' <summary>
        ''' Skips DataPortal_Create, so no rules have been checked yet and MsgId stays 0.
        ''' </summary>
        Public Shared Function BlankSMSO() As SMSO
            Return New SMSO()
        End Function

        Public Shared Function NewSMSO(ByVal pMsgId As Integer) As SMSO
            ' Throws a SecurityException with the NOACCESS text when the id already exists for the
            ' current site; otherwise DataPortal_Create runs locally. The id is still replaced by
            ' MAX+1 when the row is inserted.
            If KeyDuplicated(pMsgId) Then Throw New Security.SecurityException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOACCESS"), velvatix.Helper.SatResourceProxy.ResStr("SMSO")))
            Return Csla.DataPortal.Create(Of SMSO)(New Criteria(pMsgId))
        End Function

        ''' <summary>
        ''' The text is trimmed before CInt, so " 7 " gives 7; text that is not a number throws
        ''' before any lookup.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As SMSO
            Dim idValue As Integer
            idValue = CInt(ID.Trim)
            Return NewSMSO(idValue)
        End Function

        Public Shared Function GetSMSO(ByVal pMsgId As Integer) As SMSO
            Return Csla.DataPortal.Fetch(Of SMSO)(New Criteria(pMsgId))
        End Function

        Public Shared Function GetBO(ByVal ID As String) As SMSO
            Dim idValue As Integer
            idValue = CInt(ID.Trim)
            Return GetSMSO(idValue)
        End Function

        Public Shared Sub DeleteSMSO(ByVal pMsgId As Integer)
            Csla.DataPortal.Delete(New Criteria(pMsgId))
        End Sub

        ''' <summary>
        ''' Clean or invalid objects are rejected with a ValidationException before anything is
        ''' written. ApplyEdit commits any open edit level, and the cache is cleared before the base
        ''' Save runs the insert or update. Callers should keep the returned object, since CSLA may
        ''' return a new instance.
        ''' </summary>
        Public Overrides Function Save() As SMSO
            If Not Me.IsDirty Then
                Throw New Csla.Validation.ValidationException(velvatix.Helper.SatResourceProxy.ResStr("NOTDIRTY"))
            End If
            If Not Me.IsSavable Then
                Throw New Csla.Validation.ValidationException(String.Format(velvatix.Helper.SatResourceProxy.ResStr("INVALID"), velvatix.Helper.SatResourceProxy.ResStr("SMSO")))
            End If
            ApplyEdit()
            SMSOInfoList.InvalidateCache()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Builds a copy meant to be inserted as a new row. The id is reset to 0 so that
        ''' DataPortal_Insert assigns MAX+1, approval and sent data are cleared, and the status
        ''' becomes Copied. The inserted CREATE_DATE and ENTER_BY come from DataPortal_Insert, not
        ''' from this copy.
        ''' </summary>
        Public Function CloneSMSO(ByVal ID As String) As SMSO
            Dim BO As SMSO = Clone()
            Dim newId As Integer = 0
            BO._msgId = newId
            BO._createDate = Now()
            BO._apprDate = Nothing
            BO._apprBy = String.Empty
            BO._sentDate = Nothing
            BO._msgStatus = "Copied"
            ' MarkNew also marks the object dirty, so the next Save inserts the copy and passes
            ' the IsDirty check.
            BO.MarkNew()
            BO.ValidationRules.CheckRules()
            BO.ApplyEdit()
            Return BO
        End Function

        ''' <summary>
        ''' Exposes MarkDirty for code that sets the Friend fields directly. Such changes skip
        ''' PropertyHasChanged, and Save would otherwise reject the object as not dirty.
        ''' </summary>
        Public Sub MarkAsDirty()
            MarkDirty()
        End Sub

        ''' <summary>
        ''' Runs on the client without database access: it only takes the id and checks the rules,
        ''' so IsValid reflects the empty fields.
        ''' </summary>
        <Csla.RunLocal()> _
        Private Sub DataPortal_Create(ByVal criteria As Criteria)
            _msgId = criteria._msgId
            ValidationRules.CheckRules()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using cn As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    ' MSG_ID is placed in the command text as an integer, while SITE goes in as a
                    ' parameter.
                    cm.CommandText = <Script>SELECT * FROM velvatix_SMSOUT<%= _DTB %> WHERE SITE=@SITE AND MSG_ID=<%= criteria._msgId %></Script>.Value.Trim
                    cm.Parameters.AddWithValue("@SITE", _SITE)
                    Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                        dr.Read()
                        FetchObject(dr)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' SafeDataReader returns empty strings and DateTime.MinValue for NULL columns, so unset
        ''' dates come back equal to Nothing. MSG_TYPE and ENTER_BY are trimmed at both ends and the
        ''' other strings only at the end.
        ''' </summary>
        Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)
            Me._msgId = dr.GetInt32("MSG_ID")
            Me._msgType = dr.GetString("MSG_TYPE").Trim
            Me._enterBy = dr.GetString("ENTER_BY").Trim
            Me._createDate = dr.GetDateTime("CREATE_DATE")
            Me._receipient = dr.GetString("RECEIPIENT").TrimEnd
            Dim compressText As String = dr.GetString("BODY").TrimEnd()
            Me._body = velvatix.Helper.Compressor.Decompress(compressText)
            Me._msgStatus = dr.GetString("MSG_STATUS").TrimEnd
            Me._apprBy = dr.GetString("APPR_BY").TrimEnd
            Me._apprDate = dr.GetDateTime("APPR_DATE")
            Me._notes = dr.GetString("NOTES").TrimEnd
            Me._sentDate = dr.GetDateTime("SENT_DATE")
        End Sub

        ''' <summary>
        ''' Opens one connection through ConnectionManager and runs two commands on it in sequence.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()

            Using cn As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    ' The new id is the site's highest MSG_ID plus one, so 41 becomes 42; "0" is
                    ' given to DNz as the fallback for the scalar result.
                    cm.CommandText = <Script>SELECT MAX(MSG_ID) FROM velvatix_SMSOUT<%= _DTB %> WHERE SITE=@SITE</Script>.Value().Trim
                    cm.Parameters.AddWithValue("@SITE", _SITE)
                    Me._msgId = CInt(velvatix.Helper.StrUtilities.DNz(cm.ExecuteScalar, CStr(0))) + 1

                End Using
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = String.Format("velvatix_SMSO{0}_InsertUpdate", _DTB)
                    Me.AddInsertParameters(cm)
                    ' On insert, ENTER_BY is always the current user and CREATE_DATE the current
                    ' time, whatever the object holds.
                    cm.Parameters.AddWithValue("@ENTER_BY", velvatix.Helper.Context.velvatixContext.CurrentUserCode())
                    cm.Parameters.AddWithValue("@CREATE_DATE", Now())
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
            cm.Parameters.AddWithValue("@SITE", _SITE) : cm.Parameters.AddWithValue("@MSG_ID", _msgId)
            cm.Parameters.AddWithValue("@MSG_TYPE", _msgType.Trim) : cm.Parameters.AddWithValue("@RECEIPIENT", _receipient.Trim)
            cm.Parameters.AddWithValue("@BODY", velvatix.Helper.Compressor.Compress(_body))
            cm.Parameters.AddWithValue("@MSG_STATUS", _msgStatus.Trim) : cm.Parameters.AddWithValue("@APPR_BY", _apprBy.Trim)
            If Not _apprDate = Nothing Then cm.Parameters.AddWithValue("@APPR_DATE", _apprDate)
            cm.Parameters.AddWithValue("@NOTES", _notes.Trim) : If Not _sentDate = Nothing Then cm.Parameters.AddWithValue("@SENT_DATE", _sentDate)
        End Sub

        ''' <summary>
        ''' Calls the same procedure as the insert but keeps the stored ENTER_BY.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            Using cn As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = String.Format("velvatix_SMSO{0}_InsertUpdate", _DTB)
                    AddInsertParameters(cm)
                    cm.Parameters.AddWithValue("@ENTER_BY", _enterBy.Trim)
                    ' A CreateDate still at year 1 (the default) is replaced by the current time,
                    ' in the field as well as in the row.
                    If _createDate.Year = 1 Then _createDate = Now()
                    cm.Parameters.AddWithValue("@CREATE_DATE", _createDate)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Removes the row for this object's current id through the same handler as the shared
        ''' DeleteSMSO.
        ''' </summary>
        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_msgId))
        End Sub

        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using cn As ConnectionManager = ConnectionManager.GetManager()
                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    cm.CommandText = <Script>DELETE velvatix_SMSOUT<%= _DTB %> WHERE SITE=@SITE AND MSG_ID=<%= criteria._msgId %></Script>.Value.Trim
                    cm.Parameters.AddWithValue("@SITE", _SITE)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs after each portal call; when that call ran on the server, the server-side cache is
        ''' cleared too. Save has already cleared the cache on the calling side.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
            If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
                SMSOInfoList.InvalidateCache()
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Looks in the cached SMSOInfoList, whereas KeyDuplicated counts rows in the database.
        ''' </summary>
        Public Shared Function Exists(ByVal pMsgId As String) As Boolean
            Dim code As Integer = pMsgId.ToInteger
            Dim sMSOInfo As SMSOInfo = Nothing
            Return SMSOInfoList.ContainsCode(code, sMSOInfo)
        End Function

        Public Shared Function KeyDuplicated(ByVal pMsgId As Integer) As Boolean
            ' Takes the table suffix and site from the current context instead of an object's _DTB
            ' and _SITE; quotes in the site are doubled inside the literal.
            Dim cm As String = <Script>SELECT COUNT(*) FROM velvatix_SMSOUT<%= Context.velvatixContext.CurrentBECode %> WHERE SITE='<%= Replace(Context.velvatixContext.MySite, "'", "''") %>' AND MSG_ID=<%= pMsgId %></Script>.Value.Trim
            Return (SQLCommander.GetScalarInteger(cm, "") > 0)
        End Function

#Region " Implement Interface IGenPartObject "
        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return CloneSMSO(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return GetBO(id)
        End Function

        ''' <summary>
        ''' Without an HttpContext, the list also offers Examine and TransferOut.
        ''' </summary>
        Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            If System.Web.HttpContext.Current Is Nothing Then
                Dim tmpList() As String = {"Send", "Seperator", "Create", "Amend", "Examine", "Delete", "Copy", "|", "TransferIn", "TransferOut", "|", "Document"}
                Return tmpList
            Else
                Dim tmpList() As String = {"Send", "Seperator", "Create", "Amend", "Delete", "Copy", "|", "TransferIn", "|", "Document"}
                Return tmpList
            End If
        End Function

        Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(SMSO).ToString
        End Function

        Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            Return GetType(SMSO).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return SMSOInfoList.GetSMSOInfoList
        End Function

#End Region

#End Region

#Region "Status Businss"

        ''' <summary>
        ''' Writes the approval with its own UPDATE instead of Save, so IsDirty does not change.
        ''' Notes are fitted to 100 characters with space padding, end-trimmed, and written as an
        ''' N'' literal with quotes doubled. The table suffix comes from the context, but the site
        ''' comes from _SITE.
        ''' </summary>
        Public Sub Approve(ByVal notes As String)
            notes = velvatix.Helper.StrUtilities.FitRight(notes, 100, " "c).TrimEnd
            Dim cm As String = <Script>UPDATE velvatix_SMSOUT<%= Context.velvatixContext.CurrentBECode %> 
SET MSG_STATUS='Approved', NOTES=N'<%= notes.Replace("'", "''") %>',APPR_BY='<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>',APPR_DATE=getdate() WHERE SITE='<%= Replace(_SITE, "'", "''") %>' AND MSG_ID=<%= MsgId %></Script>.Value.Trim
            SQLCommander.RunInsertUpdate(cm, "", 0)
            ' Copies the change into memory; the row's APPR_DATE comes from the server's getdate()
            ' while the object keeps the local Now().
            Me._msgStatus = "Approved"
            Me._notes = notes
            Me._apprBy = Context.velvatixContext.CurrentUserCode
            Me._apprDate = Now()

        End Sub

        ''' <summary>
        ''' Refuses to send unless the status is Approved or UnApprovalSend is True. Receipient and
        ''' Body go to SMSSetup.SendSMS over the given connection; on failure, TextLogger.Text is
        ''' passed to BusinessRuleStop.
        ''' </summary>
        Public Sub Send(ByVal Com As GsmComm.GsmCommunication.GsmCommMain, Optional ByVal UnApprovalSend As Boolean = False)
            If Not (UnApprovalSend OrElse MsgStatus = "Approved") Then
                ExceptionThower.BusinessRuleStop("Only approved message can be sent")
            End If
            Dim sMSSetup As SMSSetup = SMSSetup.GetSMSSettup
            If sMSSetup.SendSMS(Com, Receipient, Body) Then
                Me._msgStatus = "Sent"
                Me._sentDate = Now()
                ' Needed because the status and sent date were set directly and Save rejects a
                ' clean object.
                MarkAsDirty()
                Save()
            Else
                ExceptionThower.BusinessRuleStop(TextLogger.Text)
            End If
        End Sub

#End Region
        
    End Class
End Namespace
