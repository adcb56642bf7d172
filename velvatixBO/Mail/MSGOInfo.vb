' Read-only view of one outgoing message row from the velvatix_MSGOUT table for the current BE
' code. It is loaded column by column from a SafeDataReader when MSGOInfoList fetches its lists,
' or created empty for failed lookups. Dates are kept as DateTime and exposed as formatted
' strings. Approve writes the approval straight to the database. Send builds an RxMailMessage from
' the editable MSGO record, the mail setup and the current user, sends it over SMTP and, on
' success, saves that record as Sent. Neither changes the fields of this object, so the cached
' lists must be invalidated before the new status shows.
Imports Csla
Imports System.Xml.Linq
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Mail
Imports System.Net.Mail
Imports System.IO
Namespace Mail
''' <summary>
''' MSGO (read only object).
''' </summary>
<Serializable()> Public Class MSGOInfo
    Inherits ReadOnlyBase(Of MSGOInfo)
    Implements IComparable
    Implements IInfo

#Region " Business Methods "

    ''' <summary>
    ''' Fields mirror the columns of velvatix_MSGOUT in the order they are read in New(dr).
    ''' </summary>
    Private _msgId As Integer
    Private _msgType As String = String.Empty
    Private _enterBy As String = String.Empty
    Private _createDate As DateTime
    Private _title As String = String.Empty
    Private _receipient As String = String.Empty
    Private _msgStatus As String = String.Empty
    Private _apprBy As String = String.Empty
    Private _apprDate As DateTime
    Private _notes As String = String.Empty
    Private _sentDate As DateTime

    Public ReadOnly Property MsgId() As Integer
        Get
            Return _msgId
        End Get
    End Property
    Public ReadOnly Property MsgType() As String
        Get
            Return _msgType
        End Get
    End Property
    Public ReadOnly Property EnterBy() As String
        Get
            Return _enterBy
        End Get
    End Property
    Public ReadOnly Property CreateDate() As String
        Get
            ' A DateTime compared with Nothing is tested against DateTime.MinValue, which
            ' SafeDataReader returns for a null column, so an unset date shows as an empty string.
            If _createDate = Nothing Then
                Return ""
            Else
                ' HH is the 24-hour clock, so 14:05:09 shows as 14:05:09.
                Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", _createDate)
            End If

        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Return _title
        End Get
    End Property
    Public ReadOnly Property Receipient() As String
        Get
            Return _receipient
        End Get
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
    Public ReadOnly Property ApprDate() As String
        Get
            If _apprDate = Nothing Then
                Return ""
            Else
                Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", _apprDate)
            End If

        End Get
    End Property
    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property
    Public ReadOnly Property SentDate() As String
        Get
            If _sentDate = Nothing Then
                Return ""
            Else
                Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", _sentDate)
            End If
        End Get
    End Property
    Protected Overrides Function GetIdValue() As Object

        Return _msgId

    End Function
    ''' <summary>
    ''' Accepts anything whose ToString is a number: an argument of " 12 " is trimmed to 12, so a
    ''' message with MsgId 7 returns -1. Text that is not numeric makes CInt throw.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim id As String = IDObject.ToString
        Dim ID2 As Integer = CInt(id.Trim)
        If _msgId < ID2 Then Return -1
        If _msgId > ID2 Then Return 1
        Return 0
    End Function
    ' implement IInfo
    ReadOnly Property Code() As String Implements IInfo.Code
        Get
            ' The Integer id is returned as text, so 42 becomes "42"; MSGOInfoList uses this value
            ' as its dictionary key.
            Return _msgId
        End Get
    End Property

    ' implement IInfo
    ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _enterBy
        End Get
    End Property

    ' implement IInfo
    ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _title
        End Get
    End Property
    ''' <summary>
    ''' Clears every shared list and the lookup dictionary of MSGOInfoList, not just this entry.
    ''' </summary>
    Public Sub InvalidateCache()
        MSGOInfoList.InvalidateCache()
    End Sub
    ''' <summary>
    ''' Only the database row is updated; MsgStatus on this instance keeps its loaded value, so Send
    ''' on the same object still sees the old status until the list is reloaded. Single quotes in
    ''' the notes and user code are doubled to stay inside the SQL literals, e.g. it's becomes
    ''' it''s. APPR_DATE comes from the database server clock.
    ''' </summary>
    Public Sub Approve(ByVal notes As String)
        Dim sqlText As String
        Dim sqlRecoveryTbl As XElement = <Script>UPDATE velvatix_MSGOUT<%= Context.velvatixContext.CurrentBECode %> 
SET MSG_STATUS='Approved', NOTES='<%= Replace(notes, "'", "''") %>',APPR_BY='<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>',APPR_DATE=getdate() WHERE MSG_ID=<%= Me.MsgId %></Script>
        sqlText = sqlRecoveryTbl.Value.Trim
        SQLCommander.RunInsertUpdate(sqlText, "", 0)
    End Sub

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Reads the reader's current row; the caller has already moved to it with Read.
    ''' </summary>
    Friend Shared Function GetMSGOInfo(ByVal dr As SafeDataReader) As MSGOInfo

        Return New MSGOInfo(dr)

    End Function
    ''' <summary>
    ''' Only the id is set; every other field keeps its empty-string or DateTime.MinValue default,
    ''' so the date properties return empty strings.
    ''' </summary>
    Friend Shared Function EmptyMSGOInfo(Optional pMsgId As Integer = 0) As MSGOInfo
        Dim info As New MSGOInfo
        With info
            ._msgId = pMsgId
        End With
        Return info
    End Function
    Private Sub New(ByVal dr As SafeDataReader)

        ' MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE 

        ' Load from datareader.
        _msgId = dr.GetInt32("MSG_ID")
        ' TrimEnd drops trailing blanks from each text column so that comparisons such as
        ' MsgStatus against "Approved" match.
        _msgType = dr.GetString("MSG_TYPE").TrimEnd()
        _enterBy = dr.GetString("ENTER_BY").TrimEnd()
        _createDate = dr.GetDateTime("CREATE_DATE")
        _title = dr.GetString("TITLE").TrimEnd()
        _receipient = dr.GetString("RECEIPIENT").TrimEnd()
        _msgStatus = dr.GetString("MSG_STATUS").TrimEnd()
        _apprBy = dr.GetString("APPR_BY").TrimEnd()
        _apprDate = dr.GetDateTime("APPR_DATE")
        _notes = dr.GetString("NOTES").TrimEnd()
        _sentDate = dr.GetDateTime("SENT_DATE")

    End Sub
    Private Sub New()
        ' MSG_ID,MSG_TYPE,ENTER_BY,CREATE_DATE,TITLE,RECEIPIENT,MSG_STATUS,APPR_BY,APPR_DATE,NOTES,SENT_DATE 
    End Sub
#End Region
#Region "Send"
    ''' <summary>
    ''' The approval check uses this object's loaded MsgStatus, while all mail content comes from
    ''' the MSGO record fetched by MsgId. UnApprovalSend set to True skips the check.
    ''' </summary>
    Public Sub Send(Optional ByVal UnApprovalSend As Boolean = False)
        If Not UnApprovalSend AndAlso MsgStatus <> "Approved" Then ExceptionThower.BusinessRuleStop("Only approved message can be sent")

        Dim ins As MailSetup
        ins = MailSetup.GetMailSetup
        Dim mo As MSGO = MSGO.GetMSGO(Me.MsgId)
        Dim Mail As New RxMailMessage
        Dim CcEmail As List(Of MailAddress)
        Dim SenderEmail As String

        ' The sender is the current user's email, then the mail setup's sender address, then the
        ' SMTP user name, each step taken through StrUtilities.Nz.
        SenderEmail = velvatix.UsrMan.ODInfoList.GetODInfo(Context.velvatixContext.CurrentUserCode).Email
        SenderEmail = StrUtilities.Nz(SenderEmail, ins.SenderEmail)
        SenderEmail = StrUtilities.Nz(SenderEmail, ins.SMTP.UserName)

        'MailFrom
        Mail.From = SenderEmail.ToMailAddress


        'MailTo
        For Each rcp As MailAddress In mo.Receipient.ToMailAddresses
            Mail.To.Add(rcp)
        Next

        'MailCC
        CcEmail = ins.CcEmail.ToMailAddresses
        For Each rcc As MailAddress In CcEmail
            Mail.CC.Add(rcc)
        Next

        'MailTitle
        Mail.Subject = mo.Title
        Dim linkedResources As String = mo.LinkedResources
        If Not String.IsNullOrEmpty(linkedResources) Then
            ' Image paths under Images/ become content-id references. For example, <img
            ' src='Images/logo.png'> turns into <img src='cid:logo.png'>, which resolves to the
            ' linked resource whose key is logo.png.
            Dim txt_Embed As String = mo.Body.Replace("<img src='Images/", "<img src='cid:")
            Dim av As AlternateView = AlternateView.CreateAlternateViewFromString(txt_Embed, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
            Try
                ' LinkedResources is XML whose itm elements carry a key attribute and compressed
                ' content. If parsing fails partway, the error is logged and the view is still
                ' added with the resources attached so far.
                Dim xeResources As XElement = XElement.Parse(linkedResources)
                For Each itm As XElement In xeResources.Descendants("itm")
                    If Not String.IsNullOrEmpty(itm.Value) Then
                        Dim buffer() As Byte = Compressor.Decompress2Bytes(itm.Value)
                        Dim stream As New System.IO.MemoryStream(buffer)
                        av.LinkedResources.Add(New LinkedResource(stream) With {.ContentId = itm.@key})
                    End If
                Next
            Catch ex As Exception
                TextLogger.Log("parse linked resource failed")
                TextLogger.Log(ex)
            End Try
            Mail.AlternateViews.Add(av)

            Mail.IsBodyHtml = True
        Else
            'MailBody
            Mail.Body = mo.Body

            Mail.IsBodyHtml = True
        End If
        'MailAttachments
        Try
            ' Each attachment is an XML element with a name attribute and compressed content.
            ' Empty entries are skipped. A parse failure is logged and ends the loop, so later
            ' attachments are left out while the mail is still sent.
            For Each attchment As String In mo.Attachments
                If String.IsNullOrEmpty(attchment) Then Continue For
                Dim xe As XElement = XElement.Parse(attchment)
                Dim orgName As String = xe.@name
                If String.IsNullOrEmpty(xe.Value) Then Continue For
                Dim buffer() As Byte = Compressor.Decompress2Bytes(xe.Value)
                Dim stream As New MemoryStream(buffer)
                Mail.Attachments.Add(New Attachment(stream, orgName))
            Next
        Catch ex As Exception
            TextLogger.Log("parse attachment failed")
            TextLogger.Log(ex)
        End Try

        'SendMail
        If ins.SMTP.Send(Mail) Then
            mo._msgStatus = "Sent"
            mo._sentDate = Now
            mo.MarkAsDirty()
            mo.Save()
        Else
            ExceptionThower.BusinessRuleStop(TextLogger.Text)
        End If
    End Sub
#End Region
End Class
End Namespace
