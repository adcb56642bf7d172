Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Security
Imports System.Net.Sockets

Namespace Mail

    ''' <summary>
    ''' Adds no members to MailMessage; both Send overloads work in terms of this type, so a caller
    ''' can build one and pass it to Send(message) directly.
    ''' </summary>
    Public Class RxMailMessage
        Inherits MailMessage
    End Class

    ''' <summary>Sends mail through the SMTP server its settings name (System.Net.Mail).</summary>
    Public Class SMTPProxy
        ''' <summary>
        ''' Each Send call reads these settings afresh, so a change affects the next message;
        ''' UsingSSL becomes SmtpClient.EnableSsl, and UserName and Password are sent only when
        ''' AuthenticationRequired is set.
        ''' </summary>
        Public Property Host As String = ""
        Public Property Port As Integer = 25
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property UsingSSL As Boolean
        Public Property AuthenticationRequired As Boolean

        ''' <summary>The SMTP server on this machine (port 25, no authentication).</summary>
        Public Shared Function GetLocalServerProxy() As SMTPProxy
            Return New SMTPProxy With {.Host = "127.0.0.1"}
        End Function

        ''' <summary>Google's mail server with the account given.</summary>
        Public Shared Function GetGMailProxy(user As String, password As String) As SMTPProxy
            ' Port 587 with EnableSsl on, and the account is always attached because
            ' AuthenticationRequired is set.
            Return New SMTPProxy With {.Host = "smtp.gmail.com", .Port = 587, .UsingSSL = True, .AuthenticationRequired = True, .UserName = user, .Password = password}
        End Function

        ''' <summary>True when the server accepted the message; failures are logged.</summary>
        Public Function Send(message As RxMailMessage) As Boolean
            ' Any exception from creating or using the client is logged through TextLogger and
            ' turned into False, so callers see only the Boolean.
            Try
                Using client As New SmtpClient(Host, Port)
                    client.EnableSsl = UsingSSL
                    If AuthenticationRequired Then client.Credentials = New NetworkCredential(UserName, Password)
                    client.Send(message)
                End Using
                Return True
            Catch ex As Exception
                TextLogger.Log(ex)
                Return False
            End Try
        End Function

        Public Function Send(from As String, [to] As String, subject As String, body As String, messageId As String) As Boolean
            Using m As New RxMailMessage
                ' The sender address is parsed outside Send's Try block, so a malformed from
                ' throws to the caller instead of returning False.
                m.From = New MailAddress(from)
                For Each a In [to].ToMailAddresses
                    m.To.Add(a)
                Next
                m.Subject = subject
                m.Body = body
                ' The header takes the form <messageId@machine name>, e.g. <42@PC01> for id 42
                ' sent from machine PC01.
                m.Headers("Message-ID") = "<" & messageId & "@" & Environment.MachineName & ">"
                Return Send(m)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Connect moves through these in order: Disconnected until the greeting is accepted,
    ''' Authorization while USER and PASS are sent, Transaction once PASS succeeds.
    ''' </summary>
    Public Enum Pop3ConnectionStateEnum
        Disconnected
        Authorization
        Transaction
    End Enum

    ''' <summary>A POP3 client as far as logging in: Connect signs in with USER/PASS and reaches the
    ''' Transaction state; Disconnect sends QUIT.</summary>
    Public Class Pop3MailClient
        Public Property PopServer As String = ""
        Public Property Port As Integer = 110
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property UseSSL As Boolean
        Public Property IsAutoReconnect As Boolean

        Private _state As Pop3ConnectionStateEnum
        Private _client As TcpClient
        Private _reader As StreamReader
        Private _writer As StreamWriter

        Public ReadOnly Property Pop3ConnectionState As Pop3ConnectionStateEnum
            Get
                Return _state
            End Get
        End Property

        Public Shared Function GetPOP3Client(server As String, port As Integer, user As String, password As String, ssl As Boolean) As Pop3MailClient
            Return New Pop3MailClient With {.PopServer = server, .Port = port, .Username = user, .Password = password, .UseSSL = ssl}
        End Function

        Public Sub Connect()
            ' Closing any earlier connection first lets Connect be called again on the same
            ' object; QUIT goes out only when the old session got past the greeting.
            Disconnect()
            ' Both timeouts are 30 seconds, so a silent server makes the ReadLine in Expect fail
            ' with an exception rather than wait indefinitely.
            _client = New TcpClient(PopServer, Port) With {.ReceiveTimeout = 30000, .SendTimeout = 30000}
            Dim stream As Stream = _client.GetStream
            If UseSSL Then
                Dim ssl As New SslStream(stream)
                ssl.AuthenticateAsClient(PopServer)
                stream = ssl
            End If
            _reader = New StreamReader(stream, Text.Encoding.ASCII)
            ' POP3 lines end in CRLF, and AutoFlush pushes each command out before the following
            ' ReadLine waits for its reply.
            _writer = New StreamWriter(stream, Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            Expect(Nothing)
            _state = Pop3ConnectionStateEnum.Authorization
            Expect("USER " & Username)
            ' If USER or PASS is refused, Expect throws and the state stays Authorization, so a
            ' later Disconnect still sends QUIT.
            Expect("PASS " & Password)
            _state = Pop3ConnectionStateEnum.Transaction
        End Sub

        Public Sub Disconnect()
            If _client Is Nothing Then Return
            Try
                ' An IOException from QUIT or its reply is ignored, and the Finally block closes
                ' the socket and resets the state in every case.
                If _state <> Pop3ConnectionStateEnum.Disconnected Then _writer.WriteLine("QUIT") : _reader.ReadLine()
            Catch ex As IOException
            Finally
                _client.Close()
                _client = Nothing
                _state = Pop3ConnectionStateEnum.Disconnected
            End Try
        End Sub

        ''' <summary>Sends a command (none for the greeting) and requires "+OK".</summary>
        Private Sub Expect(command As String)
            If command IsNot Nothing Then _writer.WriteLine(command)
            Dim reply As String = _reader.ReadLine
            ' A Nothing reply means the server closed the connection; it and any line not starting
            ' with +OK, such as -ERR, become an IOException carrying the reply.
            If reply Is Nothing OrElse Not reply.StartsWith("+OK") Then Throw New IOException("POP3 server refused: " & reply)
        End Sub
    End Class

End Namespace
