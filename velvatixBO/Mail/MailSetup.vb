' Holds the mail settings (sender, CC address, domain, and SMTP and POP3 connection details) and
' stores them as one compressed XML text under the key "MailSetup". GetMailSetup reads the server
' repository first, falls back to the local one, and fills a fresh object from the stored text.
' Save serializes the current values and writes the same text to both repositories, so either can
' serve the next load. Exists checks the two stores in the same order. The IGenPartObject members
' let generic code reload the settings and read a command list.
Imports System.ComponentModel
Imports System

Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla
Imports Csla.Rules
Imports Csla.Security
Imports Csla.Data
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports System.Collections
Imports velvatix.Helper.Mail

Namespace Mail
Public Class MailSetup
    Inherits BusinessBase(Of MailSetup)
    Implements IGenPartObject

#Region " Business Methods "
    Private _senderEmail As String = String.Empty
    Public Property SenderEmail() As String
        Get
            Return _senderEmail
        End Get
        Set(ByVal value As String)
            _senderEmail = value
        End Set
    End Property
    Private _ccEmail As String = String.Empty
    Public Property CcEmail() As String
        Get
            Return _ccEmail
        End Get
        Set(ByVal value As String)
            _ccEmail = value
        End Set
    End Property
    Private _domain As String = String.Empty

    Public Property Domain() As String
        Get
            Return _domain
        End Get
        Set(ByVal Value As String)
            _domain = Nz(Value, String.Empty)
        End Set
    End Property


    ''' <summary>
    ''' Each new instance starts with its own local-server proxy, and GetMailSetup writes the loaded
    ''' values straight into it.
    ''' </summary>
    Private _smtp As SMTPProxy = SMTPProxy.GetLocalServerProxy

    Public ReadOnly Property SMTP() As SMTPProxy
        Get
            If _smtp Is Nothing Then
                _smtp = SMTPProxy.GetLocalServerProxy
            End If
            Return _smtp
        End Get
    End Property


    ''' <summary>
    ''' Created at construction, so a loaded setup always has a client to fill. The getter below
    ''' builds one with an empty server name only if this field is Nothing.
    ''' </summary>
    Private _pop3 As Pop3MailClient = Pop3MailClient.GetPOP3Client("your_mail_server", 110, "", "", False)

    Public ReadOnly Property POP3() As Pop3MailClient
        Get
            If _pop3 Is Nothing Then
                _pop3 = Pop3MailClient.GetPOP3Client("", 110, "", "", False)
            End If
            Return _pop3
        End Get
    End Property


    ''' <summary>
    ''' A constant identity makes every MailSetup count as the same object, which matches the single
    ''' stored record.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return "MailSetup"
    End Function

#End Region

#Region " Factory Methods "
    Private Sub New()

    End Sub
    ''' <summary>
    ''' Returns default values without reading either repository.
    ''' </summary>
    Public Shared Function BlankBD() As MailSetup
        Dim oBD As New MailSetup
        Return oBD
    End Function

    Public Shared Function GetMailSetup() As MailSetup

        Dim oBD As New MailSetup
        Dim rp As RFMSCRepository = RFMSCRepository.GetServerRFMSC
        Dim lrp As RFMSCRepository = New RFMSCRepository
        Dim mHierachy As String = String.Empty
        ' The server copy wins, and the local one is read only when the server has none. If
        ' neither holds data, the object keeps its defaults.
        If rp.DataExists("MailSetup") Then
            mHierachy = rp.LoadFromRepository("MailSetup", False)
        ElseIf lrp.DataExists("MailSetup") Then
            mHierachy = lrp.LoadFromRepository("MailSetup", False)
        End If

        If Not String.IsNullOrEmpty(mHierachy) Then
            Try
                ' Decompression must come before parsing, because Save stores compressed text. Any
                ' failure in this block is logged, and the partly filled object is still returned,
                ' with the fields after the failing step left at their defaults.
                mHierachy = Compressor.Decompress(mHierachy)
                Dim data As XElement = XElement.Parse(mHierachy)
                oBD._senderEmail = Nz(data...<SenderEmail>.Value, String.Empty).Trim
                oBD._ccEmail = Nz(data...<CcEmail>.Value, String.Empty).Trim
                oBD._domain = Nz(data...<Domain>.Value, String.Empty).Trim

                ' Lookups are scoped to SMTP or POP because both blocks contain a Port element,
                ' and an unscoped descendant search would find both.
                oBD._smtp.Host = Nz(data...<SMTP>...<Host>.Value, String.Empty).Trim
                ' Port and the flags go through Trim, so they are handled as text and converted
                ' when assigned to the proxy properties.
                oBD._smtp.Port = Nz(data...<SMTP>...<Port>.Value, 25).Trim
                oBD._smtp.UserName = Nz(data...<SMTP>...<UserName>.Value, String.Empty).Trim
                oBD._smtp.Password = Nz(data...<SMTP>...<Password>.Value, String.Empty).Trim
                oBD._smtp.UsingSSL = Nz(data...<SMTP>...<UsingSSL>.Value, False).Trim
                oBD._smtp.AuthenticationRequired = Nz(data...<SMTP>...<AuthenticationRequired>.Value, False).Trim

                oBD._pop3.PopServer = Nz(data...<POP>...<PopServer>.Value, String.Empty).Trim
                oBD._pop3.Port = Nz(data...<POP>...<Port>.Value, 110).Trim
                oBD._pop3.Username = Nz(data...<POP>...<Username>.Value, String.Empty).Trim
                oBD._pop3.Password = Nz(data...<POP>...<Password>.Value, String.Empty).Trim
                oBD._pop3.UseSSL = Nz(data...<POP>...<UseSSL>.Value, False).Trim
                ' Reconnect is switched on for every setup loaded from stored data, and it is not
                ' part of the stored XML.
                oBD._pop3.IsAutoReconnect = True
            Catch ex As Exception
                TextLogger.Log("error when load mail setup")
                TextLogger.Log(ex)
            End Try
        End If
        Return oBD
    End Function


#End Region

    Public Overrides Function Save() As MailSetup
        ' Marks the object as changed and commits any pending edit level before the values are
        ' read. Persistence below goes to the repositories, not through the data portal.
        Me.MarkDirty()
        Me.ApplyEdit()

        Dim xData As XElement
        ' The element names here must match the ones GetMailSetup reads; IsAutoReconnect is not
        ' written.
        Dim newData As XElement = <Mail></Mail>
        newData.Add(<SenderEmail><%= _senderEmail %></SenderEmail>)
        newData.Add(<CcEmail><%= _ccEmail %></CcEmail>)
        newData.Add(<Domain><%= _domain %></Domain>)

        newData.Add(<SMTP>
                        <Host><%= _smtp.Host %></Host>
                        <Port><%= _smtp.Port %></Port>
                        <UserName><%= _smtp.UserName %></UserName>
                        <Password><%= _smtp.Password %></Password>
                        <UsingSSL><%= _smtp.UsingSSL %></UsingSSL>
                        <AuthenticationRequired><%= _smtp.AuthenticationRequired %></AuthenticationRequired>
                    </SMTP>)

        newData.Add(<POP>
                        <PopServer><%= _pop3.PopServer %></PopServer>
                        <Port><%= _pop3.Port %></Port>
                        <Username><%= _pop3.Username %></Username>
                        <Password><%= _pop3.Password %></Password>
                        <UseSSL><%= _pop3.UseSSL %></UseSSL>
                    </POP>)

        xData = newData
        Dim rpServer As RFMSCRepository = RFMSCRepository.GetServerRFMSC
        ' The same compressed text goes to the server store and then to the local one, so
        ' GetMailSetup's local fallback finds the last saved values.
        rpServer.SaveToRepository("MailSetup", Compressor.Compress(xData.ToString), False)

        Dim rpLocal As RFMSCRepository = New RFMSCRepository
        rpLocal.SaveToRepository("MailSetup", Compressor.Compress(xData.ToString), False)

        Return Me
    End Function
    Public Shared Function Exists() As Boolean
        Dim rpt As RFMSCRepository
        rpt = RFMSCRepository.GetServerRFMSC
        If rpt.DataExists("MailSetup") Then
            Return True
        Else
            'Local
            Dim lrp As RFMSCRepository = New RFMSCRepository
            ' Checked only when the server store has no entry.
            Return lrp.DataExists("MailSetup")
        End If
    End Function

#Region " IGenPartObject "
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO
        ' Ignores newId and returns this same instance, not a copy.
        Return Me
    End Function

    Public Function GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        ' Ignores id and reloads from the repositories, because there is a single stored setup.
        Return GetMailSetup()
    End Function

    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return New String() {"Amend", "|", "Test"}
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return Me.GetType.ToString.Leaf
    End Function

    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return Nothing
    End Function

#End Region
End Class
End Namespace
