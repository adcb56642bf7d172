Imports velvatix.BO
Imports velvatix.BO.DM
Imports velvatix.BO.Mail
Imports velvatix.BO.SMS
Imports velvatix.Helper
Imports Xunit

Public Class MessagingTests
    Private Shared Function Count(sql As String) As Integer
        ' Returns the integer result of a scalar query. It is used both for COUNT(*) and for
        ' MAX(MSG_ID), which picks the newest message of a type.
        Return SQLCommander.GetScalarInteger(sql)
    End Function

    ''' <summary>Plays an SMTP server for one connection on the listener, answering the end of the
    ''' message after the delay given.</summary>
    Private Shared Sub AcceptOneMail(server As Net.Sockets.TcpListener, delayMs As Integer)
        ' Accepts exactly one client per call. The 10-second receive timeout stops a silent client
        ' from hanging the task.
        Using client = server.AcceptTcpClient()
            client.ReceiveTimeout = 10000
            Dim stream = client.GetStream()
            Dim reader As New IO.StreamReader(stream, Text.Encoding.ASCII)
            Dim writer As New IO.StreamWriter(stream, Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            ' The 220 greeting goes out first, since an SMTP client waits for it before sending
            ' its first command.
            writer.WriteLine("220 test")
            Do
                Dim line = reader.ReadLine()
                ' ReadLine returns Nothing once the client closes the connection, which ends the
                ' session.
                If line Is Nothing Then Exit Do
                ' After DATA, the server answers 354 and swallows the message until the lone "."
                ' line. It then sleeps delayMs before answering 250, so the client must wait for
                ' the acceptance.
                If line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("354 go on")
                    Do
                        line = reader.ReadLine()
                    Loop Until line Is Nothing OrElse line = "."
                    Threading.Thread.Sleep(delayMs)
                    writer.WriteLine("250 accepted")
                ElseIf line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Every other command, such as EHLO, MAIL FROM or RCPT TO, gets 250 ok without
                    ' its content being checked.
                    writer.WriteLine("250 ok")
                End If
            Loop
        End Using
    End Sub

    ''' <summary>A one-row selection, as the add-in's Send Mail / Send SMS jobs take it from the sheet.</summary>
    Private Shared Function Selection(column As String, value As String) As DataTable
        ' The column name is what a profile reads the value by; Selection("AMOUNT", "42") gives
        ' one row with AMOUNT = 42.
        Dim t As New DataTable()
        t.Columns.Add(column)
        t.Rows.Add(value)
        Return t
    End Function

    ''' <summary>A new mail profile on a stored template with the given body, its P1 read from the AMOUNT column.</summary>
    Private Shared Function MailProfile(code As String, template As String, body As String) As MCD
        ' The template body is stored compressed under the template code, and the template cache
        ' is cleared so the profile can find the new template.
        TestDb.Run(String.Format("INSERT INTO velvatix_RFMSC (VELVATIX_DB, VELVATIX_TB, KEY_FIELDS, LOOKUP, UPDATED, PSM_DATA) VALUES ('DEM', 'MCT', '{0}', '', '20250101', '{1}')",
                                 template, Compressor.Compress(body)))
        MCTInfoList.InvalidateCache()
        Dim profile = MCD.NewMCD(code)
        profile.Template = template
        profile.P1 = "AMOUNT"
        Return profile
    End Function

    <Fact>
    Public Sub MailProfileRunPutsAMessageInTheOutbox()
        TestSession.LogIn()
        Dim profile = MailProfile("E1", "T1", "<p>Dear {Email}, amount {P1}</p>")
        profile.Descriptn = "Invoice {P1}"
        ' The address is given with a leading =, yet the assertions expect both the recipient and
        ' the filled {Email} placeholder without it.
        profile.Email = "=ann@example.com"
        profile.Save()
        Dim sheet = Selection("AMOUNT", "42")
        ' Run takes the row as a dictionary plus the whole table. It returns "Mail:" plus the
        ' description with {P1} filled from AMOUNT, here "Invoice 42".
        Assert.Equal("Mail:Invoice 42", MCDInfoList.GetMCDInfo("E1").Run(sheet.Rows(0).DataRow2Dic(Nothing), sheet))
        ' The largest MSG_ID of type E1 picks this run's message, so rows left by earlier runs are
        ' ignored.
        Dim msg = MSGO.GetMSGO(Count("SELECT MAX(MSG_ID) FROM velvatix_MSGOUTDEM WHERE MSG_TYPE='E1'"))
        Assert.Equal("ann@example.com", msg.Receipient)
        Assert.Equal("<p>Dear ann@example.com, amount 42</p>", msg.Body)
    End Sub

    <Fact>
    Public Sub MailProfileSendingImmediatelyHasItsMessageSentWhenRunReturns()
        TestSession.LogIn()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint when
        ' the setup is saved.
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        ' The server takes a moment to accept the message, as a real one may.
        Dim smtp = Threading.Tasks.Task.Run(Sub() AcceptOneMail(server, 500))
        Try
            Dim setup = MailSetup.GetMailSetup
            setup.SenderEmail = "erp@example.com"
            setup.SMTP.Host = "127.0.0.1"
            setup.SMTP.Port = DirectCast(server.LocalEndpoint, Net.IPEndPoint).Port
            setup.Save()
            Dim profile = MailProfile("E3", "T3", "<p>Paid {P1}</p>")
            profile.Descriptn = "Receipt"
            profile.Email = "=carl@example.com"
            profile.Target = "S"
            ' Target "S" with NoApproval is the setting the test expects to send at once instead
            ' of leaving the message to be approved.
            profile.NoApproval = True
            profile.Save()
            Dim sheet = Selection("AMOUNT", "9")
            Assert.Equal("Mail:Receipt", MCDInfoList.GetMCDInfo("E3").Run(sheet.Rows(0).DataRow2Dic(Nothing), sheet))
            ' Exactly one E3 row is expected, and it must already be Sent when Run returns,
            ' despite the server's 500 ms delay before accepting.
            Dim rows = SQLCommander.Extract("SELECT MSG_STATUS FROM velvatix_MSGOUTDEM WHERE MSG_TYPE='E3'").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)).Trim)
            Assert.Equal({"Sent"}, rows.ToArray)
        Finally
            ' If no connection ever came, the wait gives up after 10 seconds, and Stop then ends
            ' the blocked accept.
            smtp.Wait(10000)
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SmsProfileRunQueuesAnSms()
        TestSession.LogIn()
        Dim profile = SMD.NewSMD("S1")
        profile.Descriptn = "Reminder"
        profile.MobileNo = "=0901234567"
        profile.Save()
        ' No row dictionary is passed, only the table. The body comes from its body column, and
        ' the result, "SMS:" plus the number, is trimmed before comparing.
        Assert.Equal("SMS:0901234567", SMDInfoList.GetSMDInfo("S1").Run(Nothing, Selection("body", "hello")).Trim)
        Dim sms = SMSO.GetSMSO(Count("SELECT MAX(MSG_ID) FROM velvatix_SMSOUTDEM WHERE MSG_TYPE='S1'"))
        Assert.Equal("0901234567", sms.Receipient)
        Assert.Equal("hello", sms.Body)
    End Sub

    <Fact>
    Public Sub SmsApproveMarksOnlyThisSitesMessageAndTheObject()
        TestSession.LogIn()
        Dim profile = SMD.NewSMD("S2")
        profile.MobileNo = "=0901234568"
        profile.Save()
        SMDInfoList.GetSMDInfo("S2").Run(Nothing, Selection("body", "approve me"))
        Dim sms = SMSO.GetSMSO(Count("SELECT MAX(MSG_ID) FROM velvatix_SMSOUTDEM WHERE MSG_TYPE='S2'"))
        ' A second row with the same MSG_ID and type is added under site ZZ. Approving must leave
        ' that row untouched, so no ZZ row may end up Approved.
        TestDb.Run(String.Format("INSERT INTO velvatix_SMSOUTDEM (SITE, MSG_ID, MSG_TYPE, MSG_STATUS) VALUES ('ZZ', {0}, 'S2', 'Pending')", sms.MsgId))
        sms.Approve("ok")
        Assert.Equal("Approved", sms.MsgStatus)
        Assert.Equal(0, Count("SELECT COUNT(*) FROM velvatix_SMSOUTDEM WHERE SITE='ZZ' AND MSG_STATUS='Approved'"))
    End Sub

    <Fact>
    Public Sub MailApproveMarksOnlyThisSitesMessageAndTheObject()
        TestSession.LogIn()
        Dim msg = MSGO.NewMSGO(0)
        msg.MsgType = "E2"
        msg.Title = "Approve me"
        msg.Receipient = "bob@example.com"
        ' Save returns the stored message, whose MsgId keys the other site's row.
        msg = msg.Save()
        TestDb.Run(String.Format("INSERT INTO velvatix_MSGOUTDEM (SITE, MSG_ID, MSG_TYPE, MSG_STATUS) VALUES ('ZZ', {0}, 'E2', 'Pending')", msg.MsgId))
        ' The note contains an apostrophe, and it must be stored exactly as given.
        msg.Approve("it's ok")
        Assert.Equal("Approved", msg.MsgStatus)
        Assert.Equal("it's ok", msg.Notes)
        Assert.Equal(0, Count("SELECT COUNT(*) FROM velvatix_MSGOUTDEM WHERE SITE='ZZ' AND MSG_STATUS='Approved'"))
    End Sub

    <Fact>
    Public Sub SmsSendOnAModemNotConnectedFailsAndLeavesTheMessageUnsent()
        TestSession.LogIn()
        Dim profile = SMD.NewSMD("S3")
        profile.MobileNo = "=0901234569"
        profile.Save()
        SMDInfoList.GetSMDInfo("S3").Run(Nothing, Selection("body", "not yet"))
        Dim sms = SMSO.GetSMSO(Count("SELECT MAX(MSG_ID) FROM velvatix_SMSOUTDEM WHERE MSG_TYPE='S3'"))
        Dim setup = SMSSetup.GetSMSSettup
        Dim wasLong = setup.LongSMS
        ' LongSMS is switched off only for this send and restored in Finally whatever the send
        ' does; the setup is not saved.
        setup.LongSMS = False
        Try
            ' A GsmCommMain on COM1 at 9600 baud with a 2000 ms timeout is passed without being
            ' opened, and Send is expected to raise a validation error.
            Assert.Throws(Of Csla.Validation.ValidationException)(Sub() sms.Send(New GsmComm.GsmCommunication.GsmCommMain("COM1", 9600, 2000), True))
        Finally
            setup.LongSMS = wasLong
        End Try
        ' The refused send must not mark the S3 message Sent.
        Assert.Equal(0, Count("SELECT COUNT(*) FROM velvatix_SMSOUTDEM WHERE MSG_TYPE='S3' AND MSG_STATUS='Sent'"))
    End Sub

    <Fact>
    Public Sub DocumentLinkIsSavedAndListed()
        TestSession.LogIn()
        ' A GUID in the file name keeps runs from colliding; the file is deleted at the end.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "velvatix-dol-" & Guid.NewGuid.ToString("N") & ".txt")
        IO.File.WriteAllText(file, "scan")
        Dim link = DOL.NewDOL()
        link.DocId = DOC.SubmitFile(file, False)
        link.Reference = "INV-DOL1"
        link.Title = "Signed invoice"
        link = link.Save()
        ' GetDocURL must give back the very path that was submitted.
        Assert.Equal(file, DOL.GetDOL(link.Id).GetDocURL())
        ' The info cache is cleared so that the new link is read fresh.
        DOLInfoList.InvalidateCache()
        Dim info = DOLInfoList.GetDOLInfo(link.Id.ToString)
        Assert.Equal("INV-DOL1", info.Reference)
        Assert.Equal("Signed invoice", info.Title)
        ' Listing by reference must return exactly the link saved here, so INV-DOL1 must not be
        ' used by any other test.
        Dim listed = DOLs.GetDOLs(DMD.SQLSelectDocByReference("INV-DOL1"))
        Assert.Equal(link.Id, Assert.Single(listed).Id)
        IO.File.Delete(file)
    End Sub
End Class
