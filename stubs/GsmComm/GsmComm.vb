' Stand-in for GsmComm (SMS modem library, not served): opens no port; what would be sent is kept in GsmCommMain.SentMessages.
Imports GsmComm.PduConverter

Namespace GsmComm.PduConverter
    Public Class OutgoingSmsPdu
        Public ReadOnly Property Text As String
        Public ReadOnly Property Number As String
        ''' <summary>0 = GSM 7-bit text, 8 = UCS2 (Unicode) text.</summary>
        Public ReadOnly Property DataCodingScheme As Byte

        Protected Sub New(text As String, number As String, dcs As Byte)
            Me.Text = text : Me.Number = number : DataCodingScheme = dcs
        End Sub

        ''' <summary>A readable line, not the hex PDU string a modem would get.</summary>
        Public Overrides Function ToString() As String
            Return String.Format("To {0} (DCS {1}, {2} chars): {3}", Number, DataCodingScheme, Text.Length, Text)
        End Function
    End Class

    Public Class SmsSubmitPdu
        Inherits OutgoingSmsPdu
        Public Sub New(userDataText As String, destinationAddress As String, Optional dataCodingScheme As Byte = 0)
            MyBase.New(userDataText, destinationAddress, dataCodingScheme)
        End Sub
    End Class
End Namespace

Namespace GsmComm.PduConverter.SmartMessaging
    Public Class SmartMessageFactory
        Public Shared Function CreateConcatTextMessage(userDataText As String, destinationAddress As String) As OutgoingSmsPdu()
            Return CreateConcatTextMessage(userDataText, False, destinationAddress)
        End Function

        ''' <summary>One part when the text fits one SMS (160 GSM / 70 UCS2 chars), else parts of 153 / 67 chars (the rest is the concatenation header).</summary>
        Public Shared Function CreateConcatTextMessage(userDataText As String, unicode As Boolean, destinationAddress As String) As OutgoingSmsPdu()
            Dim text = If(userDataText, String.Empty)
            Dim dcs As Byte = If(unicode, CByte(8), CByte(0))
            If text.Length <= If(unicode, 70, 160) Then Return {New SmsSubmitPdu(text, destinationAddress, dcs)}
            Dim size = If(unicode, 67, 153)
            Dim parts As New List(Of OutgoingSmsPdu)
            For i = 0 To text.Length - 1 Step size
                parts.Add(New SmsSubmitPdu(text.Substring(i, Math.Min(size, text.Length - i)), destinationAddress, dcs))
            Next
            Return parts.ToArray()
        End Function
    End Class
End Namespace

Namespace GsmComm.GsmCommunication
    Public Enum LogLevel
        [Error] = 1
        Warning
        Info
        Verbose
    End Enum

    Public Enum PinStatus
        Ready
    End Enum

    Public Class LoglineAddedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Level As LogLevel
        Public ReadOnly Property Text As String
        Public Sub New(level As LogLevel, text As String)
            Me.Level = level : Me.Text = text
        End Sub
    End Class

    Public Class IdentificationInfo
        Public Property Manufacturer As String
        Public Property Model As String
        Public Property Revision As String
        Public Property SerialNumber As String
    End Class

    Public Class SignalQualityInfo
        ''' <summary>As in AT+CSQ: 99 means not known.</summary>
        Public Property SignalStrength As Integer
        Public Property BitErrorRate As Integer
    End Class

    Public Class OperatorInfo
        Public Property TheOperator As String
        Public Property AccessTechnology As String
        Public Property Format As String
    End Class

    Public Class GsmCommMain
        ''' <summary>Every message sent by any instance, in order; tests read and clear it.</summary>
        Public Shared ReadOnly Property SentMessages As New List(Of OutgoingSmsPdu)

        Private ReadOnly _port As String, _baudRate As Integer, _timeout As Integer
        Public Property LogLevel As LogLevel = LogLevel.Verbose
        Public ReadOnly Property IsOpen As Boolean
        Public Event LoglineAdded(sender As Object, e As LoglineAddedEventArgs)

        Public Sub New(portName As String, baudRate As Integer, timeout As Integer)
            _port = portName : _baudRate = baudRate : _timeout = timeout
        End Sub

        ''' <summary>No modem is reached, so an open stand-in counts as connected.</summary>
        Public Function IsConnected() As Boolean
            Return _IsOpen
        End Function

        Public Sub Open()
            ' The library's Open opens the serial port and fails when the port cannot be opened.
            ' Here only an empty port name throws, and any other name counts as open.
            If String.IsNullOrEmpty(_port) Then Throw New ArgumentException("The port name is empty.", "portName")
            _IsOpen = True
            Log(LogLevel.Info, String.Format("Port {0} opened at {1} baud, timeout {2} ms (stand-in: no device).", _port, _baudRate, _timeout))
        End Sub

        Public Sub Close()
            _IsOpen = False
            Log(LogLevel.Info, String.Format("Port {0} closed.", _port))
        End Sub

        Public Function IdentifyDevice() As IdentificationInfo
            CheckOpen("Identifying device")
            ' The library reads these four values from the device. Here they are fixed text.
            Return New IdentificationInfo With {.Manufacturer = "stand-in", .Model = "stand-in", .Revision = "stand-in", .SerialNumber = "stand-in"}
        End Function

        Public Function GetSignalQuality() As SignalQualityInfo
            CheckOpen("Reading signal quality")
            ' The library reports the modem's own reading. Here both values are always 99, the
            ' not-known value.
            Return New SignalQualityInfo With {.SignalStrength = 99, .BitErrorRate = 99}
        End Function

        Public Function GetPinStatus() As PinStatus
            CheckOpen("Reading PIN status")
            ' Always Ready here, whatever the SIM's state, whereas the library queries the device.
            Return PinStatus.Ready
        End Function

        Public Function GetCurrentOperator() As OperatorInfo
            CheckOpen("Reading operator")
            ' Fixed text, whereas the library asks the modem for the current operator.
            Return New OperatorInfo With {.TheOperator = "stand-in", .AccessTechnology = "stand-in", .Format = "stand-in"}
        End Function

        Public Sub SendMessage(pdu As OutgoingSmsPdu)
            CheckOpen("Sending message")
            SyncLock SentMessages
                ' Nothing is transmitted. The PDU is only recorded and logged, whereas the library
                ' hands it to the modem for sending.
                SentMessages.Add(pdu)
            End SyncLock
            Log(LogLevel.Info, "Message sent: " & pdu.ToString())
        End Sub

        Public Sub SendMessages(pdus As OutgoingSmsPdu())
            For Each pdu In pdus
                SendMessage(pdu)
            Next
        End Sub

        Private Sub CheckOpen(what As String)
            If Not _IsOpen Then Throw New InvalidOperationException("The port is closed.")
            Log(LogLevel.Verbose, what)
        End Sub

        Private Sub Log(level As LogLevel, text As String)
            If level <= LogLevel Then RaiseEvent LoglineAdded(Me, New LoglineAddedEventArgs(level, text))
        End Sub
    End Class
End Namespace
