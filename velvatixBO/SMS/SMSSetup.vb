' Holds the GSM modem settings (port, baud rate, Unicode and long-message flags, test recipient
' and text) and uses them to probe serial ports and send SMS through GsmComm. GetSMSSettup builds
' one shared instance from a compressed XML blob, reading the server repository first and the
' local one only when the server has none. Save writes the same blob to both repositories. The
' shared helpers each open a GsmCommMain, query or send, and close it in a Finally block. SendSMS
' picks concatenated or single-PDU sending from LongSMS and UnicodeSMS, and CreateConcatMessage
' and SendMultiple serve its long-message branch.
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.IO.Ports
Imports GsmComm.PduConverter
Imports GsmComm.PduConverter.SmartMessaging
Imports GsmComm.GsmCommunication

Namespace SMS
Public Class SMSSetup
    Inherits Csla.BusinessBase(Of SMSSetup)
    Implements velvatix.Helper.IGenPartObject

    ''' <summary>
    ''' Business entity code captured at construction. GetIdValue returns it, so an instance's
    ''' identity is tied to the context that was current when it was created.
    ''' </summary>
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Name of the root element of the XML that Save writes. The loader searches by descendant
    ''' names, so it does not depend on this root name.
    ''' </summary>
    Public Const _TB As String = "SMS"

    Private _comPort As String = String.Empty
    Public Property ComPort() As String
        Get
            Return _comPort
        End Get
        Set(value As String)
            value = Nz(value, String.Empty)
            If Not _comPort.Equals(value) Then
                _comPort = value
                PropertyHasChanged("ComPort")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The default of 9600 stays in place when no stored blob exists. The property exposes it as a
    ''' String, and Visual Basic converts between the two types in both directions.
    ''' </summary>
    Private _baudRate As Integer = 9600
    Public Property BaudRate() As String
        Get
            Return _baudRate
        End Get

        Set(value As String)
            ' A value that does not convert to an integer, such as an empty string, raises an
            ' exception on the assignment below. GetSMSSettup relies on its Catch to absorb that.
            value = Nz(value, String.Empty)
            If Not _baudRate.Equals(value) Then
                _baudRate = value
                PropertyHasChanged("BaudRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Flags are stored as "Y" or an empty string, matching the text written to the XML. The getter
    ''' compares case-insensitively, so a stored "y" also reads as True.
    ''' </summary>
    Private _unicodeSMS As String = String.Empty
    Public Property UnicodeSMS() As Boolean
        Get
            Return _unicodeSMS.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            If Not _unicodeSMS.Equals(value) Then
                _unicodeSMS = If(value, "Y", String.Empty)
                PropertyHasChanged("UnicodeSMS")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "Y", so long (concatenated) messages are on unless the stored settings say
    ''' otherwise.
    ''' </summary>
    Private _longSMS As String = "Y"
    Public Property LongSMS() As Boolean
        Get
            Return _longSMS.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            If Not _longSMS.Equals(value) Then
                _longSMS = If(value, "Y", String.Empty)
                PropertyHasChanged("LongSMS")
            End If
        End Set
    End Property

    Private _sendTestSMSTo As String = String.Empty
    Public Property SendTestSMSTo() As String
        Get
            Return _sendTestSMSTo
        End Get

        Set(value As String)
            value = Nz(value, String.Empty)
            If Not _sendTestSMSTo.Equals(value) Then
                _sendTestSMSTo = value
                PropertyHasChanged("SendTestSMSTo")
            End If
        End Set
    End Property

    Private _testMessage As String = "Test SMS from Lanletec"
    Public Property TestMessage() As String
        Get
            ' Trailing spaces are dropped on read only. The stored field keeps them, and the field
            ' is what Save writes.
            Return _testMessage.TrimEnd()
        End Get
        Set(value As String)
            value = Nz(value, String.Empty)
            If Not _testMessage.Equals(value) Then
                _testMessage = value
                PropertyHasChanged("TestMessage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts the trimmed text, so it matches what TestMessage returns and what SendTestSMS sends.
    ''' </summary>
    Public ReadOnly Property TestMessageLength() As Integer
        Get
            Return _testMessage.TrimEnd.Length
        End Get
    End Property

    ''' <summary>
    ''' Private, so instances come only from GetSMSSettup (and CSLA's own mechanisms).
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
    End Sub

    Protected Overrides Function GetIdValue() As Object
        Return _DTB
    End Function

    ''' <summary>
    ''' Process-wide cache shared by all callers. It stays set until InvalidateCache clears it,
    ''' after which the next GetSMSSettup call reloads from the repositories.
    ''' </summary>
    Private Shared _smsSetup As SMSSetup = Nothing
    Public Shared Sub InvalidateCache()
        _smsSetup = Nothing
    End Sub


    Public Shared Function GetSMSSettup() As SMSSetup
        If _smsSetup Is Nothing Then
            ' The cache is assigned before loading. If parsing fails, the partially filled
            ' instance, with defaults for unread fields, stays cached and is not retried until
            ' InvalidateCache.
            _smsSetup = New SMSSetup
            Dim serverCFG = RFMSCRepository.GetServerRFMSC
            Dim localCFG = New RFMSCRepository
            Dim smsSetup = String.Empty
            ' The server copy wins whenever it exists. The local copy is read only when the server
            ' holds no entry.
            If serverCFG.DataExists("SMSSetup") Then
                smsSetup = serverCFG.LoadFromRepository("SMSSetup", False)
            ElseIf localCFG.DataExists("SMSSetup") Then
                smsSetup = localCFG.LoadFromRepository("SMSSetup", False)
            End If

            If Not String.IsNullOrEmpty(smsSetup) Then
                Try
                    smsSetup = Compressor.Decompress(smsSetup)
                    Dim el As XElement = XElement.Parse(smsSetup)
                    ' A missing element yields Nothing from Value, which Nz turns into an empty
                    ' string. Fields are written directly to skip change tracking, except
                    ' BaudRate, which goes through the property so its string is converted to an
                    ' integer.
                    _smsSetup._comPort = Nz(el.Descendants("_comPort").Value, String.Empty).Trim
                    ' An absent or non-numeric _baudRate throws here. The Catch logs it, so
                    ' _comPort is loaded but the remaining fields keep their defaults.
                    _smsSetup.BaudRate = Nz(el.Descendants("_baudRate").Value, String.Empty).Trim
                    _smsSetup._unicodeSMS = Nz(el.Descendants("_unicodeSMS").Value, String.Empty).Trim
                    _smsSetup._longSMS = Nz(el.Descendants("_longSMS").Value, String.Empty).Trim
                    _smsSetup._sendTestSMSTo = Nz(el.Descendants("_sendTestSMSTo").Value, String.Empty).Trim
                    _smsSetup._testMessage = Nz(el.Descendants("_testMessage").Value, String.Empty).Trim

                Catch ex As Exception
                    TextLogger.Log("error when load sms setup")
                    TextLogger.Log(ex)
                End Try
            End If
        End If

        Return _smsSetup
    End Function

    ''' <summary>
    ''' Reports the same server-then-local lookup that GetSMSSettup uses, without loading or
    ''' decompressing anything.
    ''' </summary>
    Public Shared Function Exists() As Boolean
        Dim rfmsc As RFMSCRepository = RFMSCRepository.GetServerRFMSC
        If rfmsc.DataExists("SMSSetup") Then
            Return True
        End If
        rfmsc = New RFMSCRepository
        If rfmsc.DataExists("SMSSetup") Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function Save() As SMSSetup
        ' MarkDirty and ApplyEdit are CSLA calls made before persisting. The data is then written
        ' straight to the repositories rather than through a data portal.
        MarkDirty()
        ApplyEdit()

        ' Element names match the names GetSMSSettup searches for. Renaming one here breaks
        ' reading settings back.
        Dim e = New XElement(_TB)
        e.Add(New XElement("_comPort", _comPort))
        e.Add(New XElement("_baudRate", _baudRate))
        e.Add(New XElement("_unicodeSMS", _unicodeSMS))
        e.Add(New XElement("_longSMS", _longSMS))
        e.Add(New XElement("_sendTestSMSTo", _sendTestSMSTo))
        e.Add(New XElement("_testMessage", _testMessage))

        Dim existingRFMSC As RFMSCRepository = RFMSCRepository.GetServerRFMSC
        ' Both repositories receive identical compressed XML, so later loads find the same data
        ' whichever one they read.
        existingRFMSC.SaveToRepository("SMSSetup", Compressor.Compress(e.ToString), False)
        Dim LocalRFMSC = New RFMSCRepository
        LocalRFMSC.SaveToRepository("SMSSetup", Compressor.Compress(e.ToString), False)
        Return Me
    End Function

    ''' <summary>
    ''' No copy is made; the caller gets this same instance whatever newId is.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return Me
    End Function

    ''' <summary>
    ''' Ignores id and returns the shared cached settings, which need not be this instance.
    ''' </summary>
    Public Function GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetSMSSettup()
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return New String() {"Amend", "|", "Scan", "Test"}
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return Me.GetType.ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds a text report (identification, PIN status, signal quality, operator) from a modem on
    ''' the given port. If any query throws, its message is appended to whatever was gathered so far
    ''' and returned instead of raised.
    ''' </summary>
    Public Shared Function GetDeviceDescriptionTestComPort(port As String, Optional baudrate As Integer = 9600, Optional timeout As Integer = 2000) As String
        Dim Comm As GsmCommMain = New GsmCommMain(port, baudrate, timeout)
        Dim rs As String = String.Empty
        Try
            Comm.Open()
            ' Library log lines are forwarded to TextLogger only in debug mode. TestComPort
            ' forwards them always.
            If velvatixContext.DebugMode Then
                Comm.LogLevel = LogLevel.Info
                AddHandler Comm.LoglineAdded, AddressOf Comm_LoglineAdded
            End If
            If Comm.IsConnected Then
                TextLogger.Debug("Com port: {0} is open and connected", port)
                Dim info As IdentificationInfo = Comm.IdentifyDevice()
                ' Each helper flushes TextLogger, logs its lines and returns TextLogger.Text, and
                ' the results are concatenated in this order.
                rs += GetDeviceDescriptn(Comm)
                rs += GetPinStatus(Comm)
                rs += GetSignalQuality(Comm)
                rs += GetOperatorDescriptn(Comm)
            End If
        Catch ex As Exception
            rs += ex.Message
        Finally
            If Comm.IsOpen Then
                Comm.Close()
            End If
        End Try
        Return rs
    End Function

    ''' <summary>
    ''' Returns True only when the port opens and reports a connection. Exceptions are logged and
    ''' give False, and the port is closed in Finally in every case.
    ''' </summary>
    Public Shared Function TestComPort(port As String, Optional baudrate As Integer = 9600, Optional timeout As Integer = 2000) As Boolean
        Dim Comm As GsmCommMain = New GsmCommMain(port, baudrate, timeout)
        Try
            TextLogger.Debug("Test comm port: {0}", port)
            Comm.Open()
            Comm.LogLevel = LogLevel.Info
            AddHandler Comm.LoglineAdded, AddressOf Comm_LoglineAdded
            If Comm.IsConnected Then
                TextLogger.Debug("Com port: {0} is open and connected", port)
                Dim info As IdentificationInfo = Comm.IdentifyDevice()
                TextLogger.Debug(GetDeviceDescriptn(Comm))
                Return True
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
        Finally
            If Comm.IsOpen Then
                Comm.Close()
            End If
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Tries ports in the order GetPortNames returns them. The first one that passes TestComPort at
    ''' 9600 baud is stored and saved, and no later port is tried.
    ''' </summary>
    Public Function ScanDevice() As Boolean
        Dim allPort As String() = SerialPort.GetPortNames()
        Dim baudRateInfo = GetBaudRates()
        For Each p In allPort
            If SMSSetup.TestComPort(p) Then
                ComPort = p
                ' Assigning an Integer to the String property converts it back into the Integer
                ' field.
                BaudRate = 9600
                Save()
                Return True
            End If
        Next
        Return False
    End Function


    Public Function GetBaudRates() As List(Of String)
        ' Returns the ComBaudRate codes from highest to lowest.
        Return SimpleInfoLists.Enum2InfoList(Of ComBaudRate)().OrderByDescending(Function(info) info.Code).Select(Function(info) info.Code).ToList()
    End Function


    ''' <summary>
    ''' On success returns manufacturer and model joined as "Manufacturer. Model". On any exception
    ''' it logs and returns the localized "N/A" string, and Finally still closes the port.
    ''' </summary>
    Public Shared Function GetDeviceName(port As String, Optional baudrate As Integer = 9600) As String
        Dim Comm As GsmCommMain = New GsmCommMain(port, baudrate, 2000)
        Try
            Comm.Open()
            Dim info As IdentificationInfo = Comm.IdentifyDevice()
            Return String.Format("{0}. {1}", info.Manufacturer, info.Model)
        Catch ex As Exception
            TextLogger.Log(ex)
        Finally
            If Comm.IsOpen Then
                Comm.Close()
            End If
        End Try
        Return "N/A".ResStr
    End Function

    ''' <summary>
    ''' Pads the level to ten characters so log texts line up in one column.
    ''' </summary>
    Private Shared Sub Comm_LoglineAdded(ByVal sender As Object, ByVal e As LoglineAddedEventArgs)
        TextLogger.Debug("{0,-10} {1}", e.Level, e.Text)
    End Sub

    Private Shared Function GetDeviceDescriptn(gsmcom As GsmCommMain) As String
        TextLogger.Flush()
        Dim info As IdentificationInfo = gsmcom.IdentifyDevice()
        TextLogger.Log("Manufacturer: {0}", info.Manufacturer)
        TextLogger.Log("Model: {0}", info.Model)
        TextLogger.Log("Software Revision: {0}", info.Revision)
        TextLogger.Log("Serial#: {0}", info.SerialNumber)
        Return TextLogger.Text()
    End Function

    Private Shared Function GetSignalQuality(gsmcom As GsmCommMain) As String
        TextLogger.Flush()
        Dim info As SignalQualityInfo = gsmcom.GetSignalQuality()
        TextLogger.Log("Signal strength: {0}", info.SignalStrength)
        TextLogger.Log("Bit error rate: {0}", info.BitErrorRate)
        Return TextLogger.Text()
    End Function

    Private Shared Function GetPinStatus(gsmcom As GsmCommMain) As String
        TextLogger.Flush()
        Dim status As PinStatus = gsmcom.GetPinStatus()
        TextLogger.Log("Pin status: {0}", status.ToString())
        Return TextLogger.Text()
    End Function

    Private Shared Function GetOperatorDescriptn(gsmcom As GsmCommMain) As String
        TextLogger.Flush()
        Dim info As OperatorInfo = gsmcom.GetCurrentOperator()
        TextLogger.Log("Operator: {0}", info.TheOperator)
        TextLogger.Log("Access Technology: {0}", info.AccessTechnology)
        TextLogger.Log("Format: {0}", info.Format)
        Return TextLogger.Text()
    End Function

    ''' <summary>
    ''' Opens the modem once with the cached settings, not this instance's, and sends the list in
    ''' order. The first exception ends the loop, so with five items and a failure on the third it
    ''' returns 2.
    ''' </summary>
    Public Shared Function SendSMSOInfos(thelist As List(Of SMSOInfo)) As Integer
        Dim SMSSetup As SMSSetup = GetSMSSettup()
        Dim gsmCom As GsmCommMain = New GsmCommMain(SMSSetup.ComPort, SMSSetup._baudRate, 2000)
        Dim count As Integer = 0
        Try
            gsmCom.Open()
            For Each s In thelist
                s.Send(gsmCom, False)
                count += 1
                ' The format string is localized through ResStr before formatting.
                TextLogger.Log("{0}SMS '{1}' has been sent to {2}".ResStr, Environment.NewLine, s.Body, s.Receipient)

            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        Finally
            If gsmCom.IsOpen Then
                gsmCom.Close()
            End If
        End Try
        Return count
    End Function

    Public Function SendTestSMS() As String
        ' Uses this instance's port and baud rate, so unsaved edits take effect in the test.
        Dim gsmCom As GsmCommMain = New GsmCommMain(ComPort, _baudRate, 2000)
        Try
            gsmCom.Open()
            ' The trimmed TestMessage is what gets sent. Any failure, including a BusinessRuleStop
            ' from SendSMS, comes back as a localized failure string rather than an exception.
            SendSMS(gsmCom, SendTestSMSTo, TestMessage)
            Return String.Format("{0}SMS '{1}' has been sent to {2}".ResStr, Environment.NewLine, TestMessage, SendTestSMSTo)
        Catch ex As Exception
            TextLogger.Log(ex)
            Return String.Format("Failed to send SMS. {0}".ResStr, ex.Message)
        Finally
            If gsmCom.IsOpen Then
                gsmCom.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever no exception escapes.
    ''' </summary>
    Public Function SendSMS(ComPort As GsmCommMain, CellPhone As String, message As String) As Boolean
        If LongSMS Then
            ' The long-message branch does not check CellPhone, message or IsConnected itself.
            ' Problems there show up as a Nothing result or as exceptions from the library.
            Dim pdus As OutgoingSmsPdu() = CreateConcatMessage(message, CellPhone, Context.velvatixContext.DebugMode)
            ' When building the parts fails or yields no parts, nothing is sent and an error is raised.
            If pdus IsNot Nothing Then
                If velvatixContext.DebugMode Then
                    ' In debug mode the parts are sent one at a time with progress logging.
                    ' SendMultiple logs exceptions and rethrows them.
                    SendMultiple(ComPort, pdus)
                Else
                    ComPort.SendMessages(pdus)
                End If
            Else
                BusinessRuleStop("Message parts could not be created")
            End If
        Else
            If String.IsNullOrEmpty(CellPhone) Then BusinessRuleStop("Cell Phone is empty")
            If String.IsNullOrEmpty(message) Then BusinessRuleStop("Message is empty")

            ' Send simple text message
            Dim pdu As SmsSubmitPdu
            If UnicodeSMS Then
                ' Chosen only when UnicodeSMS is set. Otherwise the constructor's own default
                ' coding is used.
                Const dataCodingScheme As Byte = &H8
                pdu = New SmsSubmitPdu(message, CellPhone, dataCodingScheme)
            Else
                pdu = New SmsSubmitPdu(message, CellPhone)
            End If


            ' If the modem is not connected, an error is raised and nothing is sent.
            If ComPort.IsConnected Then
                ComPort.SendMessage(pdu)
            Else
                BusinessRuleStop("Modem is not connected")
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Splits the message into concatenated PDUs, passing True for Unicode when UnicodeSMS is set.
    ''' Exceptions are logged rather than raised, and both an exception and zero parts give Nothing,
    ''' which SendSMS treats as failure.
    ''' </summary>
    Private Function CreateConcatMessage(message As String, number As String, showParts As Boolean) As OutgoingSmsPdu()
        Dim pdus As OutgoingSmsPdu() = Nothing
        Try
            If Not UnicodeSMS Then
                TextLogger.Debug("Creating concatenated message.")
                pdus = SmartMessageFactory.CreateConcatTextMessage(message, number)
            Else
                TextLogger.Debug("Creating concatenated Unicode message.")
                pdus = SmartMessageFactory.CreateConcatTextMessage(message, True, number)
            End If
        Catch ex As Exception
            TextLogger.Log(ex)
            Return Nothing
        End Try
        If pdus.Count = 0 Then
            TextLogger.Debug("Error: No PDU parts have been created!")
            Return Nothing
        End If
        If showParts Then
            For i As Integer = 0 To pdus.Count - 1
                ' Parts are numbered from 1 for logging. For example, three parts log "Part# 1" to
                ' "Part# 3", then "3 part(s) created".
                TextLogger.Log("Part# {0}: {1}{2}", i + 1, pdus(i).ToString(), Environment.NewLine)
            Next i

            TextLogger.Log("{0} part(s) created", pdus.Count)
        End If
        Return pdus
    End Function

    ''' <summary>
    ''' Sends the parts one by one with a 1-based progress counter. A failure stops at that part, so
    ''' earlier parts are already sent, and the bare Throw rethrows the original exception.
    ''' </summary>
    Private Sub SendMultiple(gsmcom As GsmCommMain, pdus As OutgoingSmsPdu())
        Try
            Dim counter As Integer = 0
            For Each pdu As OutgoingSmsPdu In pdus
                counter += 1
                ' Send
                TextLogger.Debug("Sending message {0} of {1} ...", counter, pdus.Count())
                gsmcom.SendMessage(pdu)
            Next
            TextLogger.Debug("Sent {0} message. Done", pdus.Count)
        Catch ex As Exception
            TextLogger.Log(ex)
            Throw
        End Try
    End Sub

    Public Shared Function GetComPorts() As List(Of SimpleInfo)
        ' Each port name becomes both the Code and part of the Description, so "COM3" gives Code
        ' "COM3" and Description "Com port COM3".
        Return SerialPort.GetPortNames().Select(Function(port)
                                                    Dim info As New SimpleInfo
                                                    info._Code = port
                                                    info._Description = String.Format("Com port {0}", port)
                                                    Return info
                                                End Function).ToList()
    End Function


End Class
End Namespace
