Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla

Namespace Context

    ''' <summary>
    ''' The session's context. Entity settings come from Csla.ApplicationContext.ClientContext, where
    ''' the entity switch (CD.SetGlobalParameters) and the login put them; the user from the
    ''' current principal.
    ''' </summary>
    Public Module velvatixContext

        Private ReadOnly _userRecords As New Dictionary(Of String, String())

        Private Function Client(key As String, Optional fallback As String = "") As String
            Dim v As Object = ApplicationContext.ClientContext(key)
            Return If(v Is Nothing OrElse v.ToString = "", fallback, v.ToString)
        End Function

        ''' <summary>Code of the current business entity (database); "***" = none selected.</summary>
        Public ReadOnly Property CurrentBECode As String
            Get
                Return Client("DTB")
            End Get
        End Property

        ''' <summary>Current ledger, "A" when none was chosen.</summary>
        Public ReadOnly Property CurrentLDG As String
            Get
                Return Client("LDG", "A")
            End Get
        End Property

        Public ReadOnly Property CurrentUserCode As String
            Get
                Dim u = ApplicationContext.User
                If u Is Nothing OrElse u.Identity Is Nothing OrElse Not u.Identity.IsAuthenticated Then Return ""
                Return u.Identity.Name
            End Get
        End Property

        ''' <summary>The DBInfo of the current entity.</summary>
        Public ReadOnly Property CurrentBusinessEntity As Object
            Get
                Return ApplicationContext.ClientContext("DTBInfo")
            End Get
        End Property

        ''' <summary>Code of the entity's own name-and-address record: the entity code.</summary>
        Public ReadOnly Property NA As String
            Get
                Return CurrentBECode
            End Get
        End Property

        ''' <summary>The user's site, as the login put it into ClientContext("SITE").</summary>
        Public ReadOnly Property MySite As String
            Get
                Return Client("SITE")
            End Get
        End Property

        ''' <summary>Employee code of the user, from the user record (POD).</summary>
        Public ReadOnly Property EmplCode As String
            Get
                Return UserRecord()(1)
            End Get
        End Property

        ''' <summary>E-mail address of the user, from the user record (POD).</summary>
        Public ReadOnly Property Email As String
            Get
                Return UserRecord()(0)
            End Get
        End Property

        ''' <summary>Mail address and employee code of the current user, read once per user.</summary>
        Private Function UserRecord() As String()
            Dim user As String = CurrentUserCode
            SyncLock _userRecords
                If _userRecords.ContainsKey(user) Then Return _userRecords(user)
            End SyncLock
            Dim rec As String() = {"", ""}
            If user <> "" Then
                Try
                    Using cn As New SqlConnection(Database.LanletecConnection), cm As SqlCommand = cn.CreateCommand
                        cn.Open()
                        cm.CommandText = "SELECT SUBSTRING([SUN_DATA],301,50), SUBSTRING([SUN_DATA],351,15) FROM [dbo].[SSINSTAL] WHERE [INS_TB] = 'POD' AND SUBSTRING([INS_KEY],1,5) = @user"
                        cm.Parameters.AddWithValue("@user", user)
                        Using dr = cm.ExecuteReader
                            If dr.Read Then rec = {Convert.ToString(dr(0)).Trim, Convert.ToString(dr(1)).Trim}
                        End Using
                    End Using
                Catch ex As Exception
                    TextLogger.Log(ex)
                    Return rec
                End Try
            End If
            SyncLock _userRecords
                _userRecords(user) = rec
            End SyncLock
            Return rec
        End Function

        Public Property DebugMode As Boolean

        ''' <summary>True inside a forms designer.</summary>
        Public ReadOnly Property DesignMode As Boolean
            Get
                Return LicenseManager.UsageMode = LicenseUsageMode.Designtime
            End Get
        End Property

        ''' <summary>True when running inside an ASP.NET request.</summary>
        Public ReadOnly Property IsWebClient As Boolean
            Get
                Return System.Web.HttpContext.Current IsNot Nothing
            End Get
        End Property

        ''' <summary>Periods per year of the entity's ledger (12 when not set).</summary>
        Public ReadOnly Property MaxNumberOfPeriods As Integer
            Get
                Dim n As Integer = CInt(Val(Client("MNP", "12")))
                Return If(n > 0, n, 12)
            End Get
        End Property

        Public ReadOnly Property DecimalPlaces As Integer
            Get
                Return CInt(Val(Client("DEC", "2")))
            End Get
        End Property

        Public ReadOnly Property DecimalPlaces_Business As Integer
            Get
                Return CInt(Val(Client("BDEC", "5")))
            End Get
        End Property

        Public ReadOnly Property Font_Textbox As Font
            Get
                Return If(TryCast(ApplicationContext.LocalContext("TextBoxFont"), Font), Control.DefaultFont)
            End Get
        End Property

        ''' <summary>The LanletecSerialInfo that the login stored.</summary>
        Public ReadOnly Property MySerialInfo As Object
            Get
                Return ApplicationContext.ClientContext("SerialInfo")
            End Get
        End Property

    End Module

End Namespace
