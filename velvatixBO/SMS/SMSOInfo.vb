' Read-only CSLA view of one velvatix_SMSOUT row, built from a SafeDataReader through the Friend
' GetSMSOInfo factory. Dates are exposed as formatted strings. Approve updates the row directly
' without changing this object. Send loads the full SMSO by MsgId, sends it and saves the Sent
' status through that editable object.
#Region " Imports "
Imports velvatix.Helper
#End Region
Namespace SMS
    <Serializable()> _
    Public Class SMSOInfo
        Inherits Csla.ReadOnlyBase(Of SMSOInfo)
        Implements IComparable, velvatix.Helper.IInfo

#Region " Business Properties and Methods "

#Region " Properties and Methods "

        Private _msgId As Integer
        Public ReadOnly Property MsgId() As Integer
            Get
                Return _msgId
            End Get
        End Property

        Private _msgType As String = String.Empty
        Public ReadOnly Property MsgType() As String
            Get
                Return _msgType
            End Get
        End Property

        Private _enterBy As String = String.Empty
        Public ReadOnly Property EnterBy() As String
            Get
                Return _enterBy
            End Get
        End Property

        Private _createDate As DateTime
        ''' <summary>
        ''' Returns "" for an unset date (DateTime.MinValue, as SafeDataReader gives for NULL);
        ''' otherwise it returns yyyy-MM-dd HH:mm:ss on a 24-hour clock, which sorts correctly as
        ''' text. ApprDate and SentDate follow the same rule.
        ''' </summary>
        Public ReadOnly Property CreateDate() As String
            Get
                If _createDate = Nothing Then
                    Return ""
                End If
                Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", _createDate)
            End Get
        End Property

        Private _receipient As String = String.Empty
        Public ReadOnly Property Receipient() As String
            Get
                Return _receipient
            End Get
        End Property

        Private _body As String = String.Empty
        Public ReadOnly Property Body() As String
            Get
                Return _body
            End Get
        End Property

        Private _msgStatus As String = String.Empty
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
        Public ReadOnly Property ApprDate() As String
            Get
                If _apprDate = Nothing Then
                    Return ""
                End If
                Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", _apprDate)
            End Get
        End Property

        Private _notes As String = String.Empty
        Public ReadOnly Property Notes() As String
            Get
                Return _notes
            End Get
        End Property

        Private _sentDate As DateTime
        Public ReadOnly Property SentDate() As String
            Get
                If _sentDate = Nothing Then
                    Return ""
                End If
                Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", _sentDate)
            End Get
        End Property

        Protected Overrides Function GetIdValue() As Object
            Return _msgId
        End Function

        ''' <summary>
        ''' Same rule as SMSO.CompareTo: the argument's trimmed text must parse as an integer id, or
        ''' CInt throws.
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
#End Region 'Properties and Methods

#Region " Implements velvatix.Helper.IInfo "

        ''' <summary>
        ''' IInfo mapping: Code is the id as text, LookUp is the user who entered the message, and
        ''' Description is the notes.
        ''' </summary>
        Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
            Get
                Return CStr(_msgId)
            End Get
        End Property

        Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
            Get
                Return _enterBy
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
            Get
                Return _notes
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Clears the shared list cache so that the next list request fetches again.
        ''' </summary>
        Public Sub InvalidateCache()
            SMSOInfoList.InvalidateCache()
        End Sub

#Region "Status Businss"

        Public Sub Approve(ByVal notes As String)
            ' Unlike SMSO.Approve, this version does not fit the notes to 100 characters, writes
            ' them without the N prefix, and takes the site from the current context. This
            ' object's fields are not updated, so MsgStatus keeps its old value until the list is
            ' fetched again.
            Dim cm As String = <Script>UPDATE velvatix_SMSOUT<%= Context.velvatixContext.CurrentBECode %> 
SET MSG_STATUS='Approved', NOTES='<%= Replace(notes, "'", "''") %>',APPR_BY='<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>',APPR_DATE=getdate() WHERE SITE='<%= Replace(Context.velvatixContext.MySite, "'", "''") %>' AND MSG_ID=<%= MsgId %></Script>.Value.Trim
            SQLCommander.RunInsertUpdate(cm, "", 0)

        End Sub
        ''' <summary>
        ''' The status check uses this view's MsgStatus, but the recipient and body come from a
        ''' fresh SMSO fetch. The Sent status is saved on that fetched object, and this view stays
        ''' unchanged.
        ''' </summary>
        Public Sub Send(ByVal Com As GsmComm.GsmCommunication.GsmCommMain, Optional ByVal UnApprovalSend As Boolean = False)
            If Not (UnApprovalSend OrElse MsgStatus = "Approved") Then
                ExceptionThower.BusinessRuleStop("Only approved message can be sent")
            End If
            Dim sMSSetup As SMSSetup = SMSSetup.GetSMSSettup
            Dim sMSOfull As SMSO = SMSO.GetSMSO(MsgId)
            If sMSSetup.SendSMS(Com, sMSOfull.Receipient, sMSOfull.Body) Then
                ' Sets the Friend fields of the fetched SMSO directly; MarkAsDirty is then needed
                ' so that its Save passes the IsDirty check.
                sMSOfull._msgStatus = "Sent"
                sMSOfull._sentDate = Now()
                sMSOfull.MarkAsDirty()
                sMSOfull.Save()
            Else
                ExceptionThower.BusinessRuleStop(TextLogger.Text)
            End If
        End Sub
#End Region

#Region " Factory Methods "

        Friend Shared Function GetSMSOInfo(ByVal dr As Csla.Data.SafeDataReader) As SMSOInfo
            Return New SMSOInfo(dr)
        End Function

        ''' <summary>
        ''' Placeholder that carries only an id: its strings are empty and its dates unset, so the
        ''' date properties return "".
        ''' </summary>
        Friend Shared Function EmptySMSOInfo(Optional ByVal pMsgId As Integer = 0) As SMSOInfo
            Dim empInfo As SMSOInfo = New SMSOInfo()
            With empInfo
                ._msgId = pMsgId
            End With
            Return empInfo
        End Function

        ''' <summary>
        ''' Uses the same column mapping as SMSO.FetchObject, including decompressing BODY, except
        ''' that MSG_TYPE and ENTER_BY are trimmed only at the end.
        ''' </summary>
        Private Sub New(ByVal dr As Csla.Data.SafeDataReader)
            _msgId = dr.GetInt32("MSG_ID")
            _msgType = dr.GetString("MSG_TYPE").TrimEnd
            _enterBy = dr.GetString("ENTER_BY").TrimEnd
            _createDate = dr.GetDateTime("CREATE_DATE")
            _receipient = dr.GetString("RECEIPIENT").TrimEnd
            _body = velvatix.Helper.Compressor.Decompress(dr.GetString("BODY").TrimEnd)
            _msgStatus = dr.GetString("MSG_STATUS").TrimEnd
            _apprBy = dr.GetString("APPR_BY").TrimEnd
            _apprDate = dr.GetDateTime("APPR_DATE")
            _notes = dr.GetString("NOTES").TrimEnd
            _sentDate = dr.GetDateTime("SENT_DATE")
        End Sub

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

    End Class
End Namespace
