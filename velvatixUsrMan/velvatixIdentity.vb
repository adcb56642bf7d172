Imports Csla
Imports Csla.Collections
Imports Csla.Core
Imports Csla.Data
Imports Csla.Security
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports velvatix.Helper
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Serializable so the CSLA data portal can carry the identity between client and server. The
''' private constructor leaves the shared factory methods below as the only way to create one.
''' </summary>
<Serializable()> _
Friend Class velvatixIdentity
  Inherits ReadOnlyBase(Of velvatixIdentity)
  Implements IIdentity


  ''' <summary>
  ''' _employeeCode and _group are set only by the two directory factories. _email is also set by
  ''' the Google, Windows Live and mail factories. DataPortal_Fetch sets none of these three.
  ''' </summary>
  Private _employeeCode As String = String.Empty
  Private _email As String = String.Empty
  Private _group As String = String.Empty
  Private _userID As String = String.Empty
  ''' <summary>
  ''' Roles are added only by DataPortal_Fetch, one role per successful fetch. Identities built by
  ''' the directory, Google, Windows Live and mail factories have no roles, so IsInRole returns
  ''' False for them.
  ''' </summary>
  Private _Roles As New List(Of String)
  Private _IsAuthenticated As Boolean
  Private _Name As String = ""


  ''' <summary>
  ''' The user ID is the value the base class uses to identify this object. It is empty for an
  ''' unauthenticated identity.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _userID
  End Function

  ''' <summary>
  ''' Matching uses List.Contains, so it is exact and case-sensitive. The role text was trimmed when
  ''' it was added in DataPortal_Fetch.
  ''' </summary>
  Friend Function IsInRole(ByVal role As String) As Boolean
    Return _Roles.Contains(role)
  End Function

  Public ReadOnly Property AuthenticationType() As String Implements System.Security.Principal.IIdentity.AuthenticationType
    Get
      Return "Csla"
    End Get
  End Property

  Public ReadOnly Property IsAuthenticated() As Boolean Implements System.Security.Principal.IIdentity.IsAuthenticated
    Get
      Return _IsAuthenticated
    End Get
  End Property

  ''' <summary>
  ''' Name returns the mapped user ID, not _Name, whichever factory created the identity. No member
  ''' of this class exposes _Name.
  ''' </summary>
  Public ReadOnly Property Name() As String Implements System.Security.Principal.IIdentity.Name
    Get
      Return _userID
    End Get
  End Property

  ''' <summary>
  ''' A fresh instance keeps every default: empty user ID, no roles and IsAuthenticated False.
  ''' </summary>
  Friend Shared Function UnauthenticatedIdentity() As velvatixIdentity
    Return New velvatixIdentity
  End Function

  ''' <summary>
  ''' The data portal creates an instance and runs DataPortal_Fetch with these credentials. A wrong
  ''' password does not raise an error; it yields an identity whose IsAuthenticated is False.
  ''' </summary>
  Public Shared Function GetIdentity(ByVal username As String, ByVal password As String) As velvatixIdentity

    Return Csla.DataPortal.Fetch(Of velvatixIdentity)(New Criteria(username, password))

  End Function

  ''' <summary>
  ''' Binds to the directory with the caller's credentials first, then resolves the application user
  ''' ID, checks that it exists, and only then copies the optional profile attributes. Failed
  ''' authentication ends in the generic exception at the bottom.
  ''' </summary>
  Public Shared Function GetIdentityOpenLDAP(ByVal username As String, ByVal password As String, ByVal Path As String) As velvatixIdentity


    Dim result As SearchResult = Nothing
    If AuthenticateUserOpenLDAP(Path, username, password, result) Then

      Dim py As New velvatixIdentity()
      ' The login is expected as a distinguished name, and the lookbehind takes the value after
      ' "cn=" up to the first comma. For example, "cn=user1,ou=people,dc=ex" gives "user1". This
      ' first value is the key for the mapping lookup below.
      py._Name = Regex.Match(username, "(?<=cn\=)[^,]+").Value
      Dim properties As PropertyCollection = result.GetDirectoryEntry.Properties
      Dim uId As String
      ' The user ID comes from a directory attribute when the entry has one. Otherwise the common
      ' name is looked up in the mapping table, with "WEB" passed to StrUtilities.Nz as the
      ' alternative value.
      If properties.Contains("LanletecID") Then
        py._userID = StrUtilities.Nz(result.GetDirectoryEntry.Properties("LanletecID").Value, "WEB")
      Else
        uId = UserMapping.GetUserId(py._Name)
        py._userID = StrUtilities.Nz(uId, "WEB")
      End If

      ' The existence check runs after the ID is resolved, whichever way it was obtained, and
      ' before any profile attributes are read.
      If Not MappedUserCheck.Exists(py._userID) Then
        ExceptionThower.SecurityStop("Cannot find a Lanletec user, associated with the login '{0}'. Please contact Lanletec Admin", username)
      End If

      ' This replaces the common name kept for the lookup with the directory's display attribute
      ' when the entry has one.
      If properties.Contains("UserName") Then
        py._Name = StrUtilities.Nz(result.GetDirectoryEntry.Properties("UserName").Value, Regex.Match(username, "(?<=cn\=)[^,]+").Value)
      Else
        py._Name = Regex.Match(username, "(?<=cn\=)[^,]+").Value
      End If

      If properties.Contains("EmployeeCode") Then
        py._employeeCode = StrUtilities.Nz(result.GetDirectoryEntry.Properties("EmployeeCode").Value, String.Empty)
      End If

      ' The open LDAP path reads the "mail" attribute, while GetIdentityAD reads "Email".
      If properties.Contains("mail") Then
        py._email = StrUtilities.Nz(result.GetDirectoryEntry.Properties("mail").Value, String.Empty)
      End If

      If properties.Contains("UserGroup") Then
        py._group = StrUtilities.Nz(result.GetDirectoryEntry.Properties("UserGroup").Value, String.Empty)
      End If

      py._IsAuthenticated = True
      Return py
    End If
    Throw New Exception("Can not login. check your Open LDAP login account")
  End Function

  ''' <summary>
  ''' Returns True and hands the search result back through pDirectoryEntry when the bind succeeds
  ''' and finds an entry. Any exception during bind or search is turned into False.
  ''' </summary>
  Public Shared Function AuthenticateUserOpenLDAP(ByVal path As String, ByVal user As String, ByVal pass As String, ByRef pDirectoryEntry As SearchResult) As Boolean
    ' Empty credentials are rejected before binding, because a directory bind with an empty
    ' password can succeed as an anonymous bind.
    If String.IsNullOrEmpty(user) OrElse String.IsNullOrEmpty(pass) Then
      Return False
    End If
    Dim directoryEntry As DirectoryEntry = New DirectoryEntry(path, user, pass, AuthenticationTypes.ServerBind)
    Try
      Using ds As DirectorySearcher = New DirectorySearcher(directoryEntry)
        ' No filter is set, so FindOne returns the first entry the searcher reaches under the
        ' bound path. A Nothing result counts as failed authentication.
        Dim SearchResults = ds.FindOne
        pDirectoryEntry = SearchResults
        Return SearchResults IsNot Nothing
      End Using
    Catch ex As Exception
      Return False
    Finally
      ' This runs on every exit, including the Return inside the Using, so the bound entry is
      ' always released.
      directoryEntry.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Follows the same sequence as GetIdentityOpenLDAP, but it authenticates against Active
  ''' Directory by domain and account name. The display name is taken from the part of the login
  ''' after the last backslash.
  ''' </summary>
  Public Shared Function GetIdentityAD(ByVal username As String, ByVal password As String, ByVal domain As String, ByVal _path As String) As velvatixIdentity


    Dim result As SearchResult = Nothing

    If AuthenticateUserAD(domain, username, password, _path, result) Then

      Dim py As New velvatixIdentity()
      py._Name = Regex.Match(username, "[^\\]+", RegexOptions.RightToLeft).Value
      Dim properties As PropertyCollection = result.GetDirectoryEntry.Properties
      Dim uId As String
      If properties.Contains("LanletecID") Then
        py._userID = StrUtilities.Nz(result.GetDirectoryEntry.Properties("LanletecID").Value, "WEB")
      Else
        uId = UserMapping.GetUserId(py._Name)
        py._userID = StrUtilities.Nz(uId, "WEB")
      End If

      If Not MappedUserCheck.Exists(py._userID) Then
        ExceptionThower.SecurityStop("Cannot find a Lanletec user, associated with the login '{0}'. Please contact Lanletec Admin", username)
      End If

      If properties.Contains("UserName") Then
        py._Name = StrUtilities.Nz(result.GetDirectoryEntry.Properties("UserName").Value, Regex.Match(username, "[^\\]+", RegexOptions.RightToLeft).Value)
      Else
        py._Name = Regex.Match(username, "[^\\]+", RegexOptions.RightToLeft).Value
      End If

      If properties.Contains("EmployeeCode") Then
        py._employeeCode = StrUtilities.Nz(result.GetDirectoryEntry.Properties("EmployeeCode").Value, String.Empty)
      End If

      ' This factory reads the "Email" attribute, not "mail".
      If properties.Contains("Email") Then
        py._email = StrUtilities.Nz(result.GetDirectoryEntry.Properties("Email").Value, String.Empty)
      End If

      If properties.Contains("UserGroup") Then
        py._group = StrUtilities.Nz(result.GetDirectoryEntry.Properties("UserGroup").Value, String.Empty)
      End If

      py._IsAuthenticated = True
      Return py
    End If
    Throw New Exception("Can not login. check you Active Directory login account")
  End Function

  ''' <summary>
  ''' Unlike the open LDAP variant, errors here are rethrown with the original message, not turned
  ''' into False. False is returned only when the bind works but no account matches.
  ''' </summary>
  Public Shared Function AuthenticateUserAD(ByVal domain As String, ByVal username As String, ByVal pass As String, ByVal _path As String, ByRef pDirectoryEntry As SearchResult) As Boolean

    Dim domainAndUsername = domain & "\" & username
    Dim entry As DirectoryEntry = New DirectoryEntry(_path, domainAndUsername, pass)

    Try

      'Bind to the native AdsObject to force authentication.
      Dim obj As Object = entry.NativeObject

      Using search As DirectorySearcher = New DirectorySearcher(entry)

        ' The account name is escaped before it goes into the filter, so its special characters
        ' are matched literally instead of changing the filter.
        search.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(username) & ")"
        ' Only "cn" is loaded into the search result. The callers still reach the other attributes
        ' through GetDirectoryEntry.
        search.PropertiesToLoad.Add("cn")
        pDirectoryEntry = search.FindOne()
      End Using

      If (pDirectoryEntry Is Nothing) Then

        Return False
      End If

    Catch ex As Exception
      ' The original exception's message is carried into the new exception text.
      Throw New Exception("Error authenticating user. " & ex.Message)
    Finally
      entry.Dispose()
    End Try

    ' Reached only when the search found the account, because every other path has already
    ' returned or thrown.
    Return True
  End Function

  Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
    If value Is Nothing Then Return value
    ' Backslash is replaced first so the backslashes added by the later replacements are not
    ' escaped again. For example, "a*(b" becomes "a\2a\28b".
    Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
  End Function

  ''' <summary>
  ''' The mapping and existence check run before the password is tested, so an unmapped login is
  ''' reported even when the password is wrong. Authentication succeeds when a notification mail can
  ''' be sent with the account's credentials.
  ''' </summary>
  Public Shared Function GetIdentityGoogleAccount(ByVal username As String, ByVal password As String) As velvatixIdentity
    Dim mappedUserId As String = UserMapping.GetUserId(username)
    ' "GMA" is passed to StrUtilities.Nz as the alternative when no mapped ID is found.
    mappedUserId = StrUtilities.Nz(mappedUserId, "GMA")
    If Not MappedUserCheck.Exists(mappedUserId) Then
      ExceptionThower.SecurityStop("Cannot find a Lanletec user, associated with the login '{0}'. Please contact Lanletec Admin", username)
    End If

    If AuthenticateUserGoogleAccount(username, password, mappedUserId) Then
      Dim py As New velvatixIdentity()
      py._Name = username
      py._userID = mappedUserId
      py._email = username
      py._IsAuthenticated = True
      Return py
    End If
    Throw New Exception("Can not login. check your google account")
  End Function

  ''' <summary>
  ''' This method makes no credential check of its own. It maps the account to a user ID, runs the
  ''' existence check, and marks the identity authenticated from the wl_account object alone.
  ''' </summary>
  Public Shared Function GetIdentityWindowsLiveAccount(ByVal wl_account As WindowsLiveAccount) As velvatixIdentity
    Dim mappedUserId As String = UserMapping.GetUserIdByWindowsLiveAccount(wl_account.GetAccount)
    If Not MappedUserCheck.Exists(mappedUserId) Then
      ExceptionThower.SecurityStop("Cannot find a Lanletec user, associated with the windows live account '{0}'. Please contact Lanletec Admin", wl_account.GetAccount)
    End If
    Dim py As New velvatixIdentity()
    ' _Name stays empty when the account carries no name.
    If Not String.IsNullOrEmpty(wl_account.name) Then py._Name = wl_account.name
    py._userID = mappedUserId
    py._email = wl_account.GetAccount
    py._IsAuthenticated = True
    Return py
  End Function

  ''' <summary>
  ''' The mapping uses the full mail address, while authentication sends only the part before "@" to
  ''' the POP3 server.
  ''' </summary>
  Public Shared Function GetIdentityMailAccount(ByVal username As String, ByVal password As String, ByVal mailserver As String, ByVal port As Integer, ByVal ssl As Boolean, ByVal _acknowledgementEmail As String) As velvatixIdentity
    Dim py As New velvatixIdentity()
    py._IsAuthenticated = False
    Dim mappedUserId As String = UserMapping.GetUserIdByMailAccount(username)
    mappedUserId = StrUtilities.Nz(mappedUserId, "GMA")
    If Not MappedUserCheck.Exists(mappedUserId) Then
      ExceptionThower.SecurityStop("Cannot find a Lanletec user, associated with the login '{0}'. Please contact Lanletec Admin", username)
    End If

    If AuthenticateUserMailAccount(username, password, mappedUserId, mailserver, port, ssl, _acknowledgementEmail) Then
      py._Name = username
      py._userID = mappedUserId
      py._email = username
      py._IsAuthenticated = True
    Else
      ' A failed POP3 check throws, so this factory returns only an authenticated identity.
      Throw New Exception(SatResourceProxy.ResStr("Cannot login. check your mail account"))
    End If
    Return py

  End Function


  Private Shared Function AuthenticateUserGoogleAccount(ByVal username As String, ByVal password As String, ByVal mappedUserId As String) As Boolean
    ' The mail proxy is built from the user's own credentials, so a successful Send shows the
    ' credentials were accepted. The sent message doubles as a login notification that includes
    ' the database, machine name, time and mapped user ID.
    Dim smtp As Helper.Mail.SMTPProxy = Helper.Mail.SMTPProxy.GetGMailProxy(username, password)

    Dim message As String = String.Format("Client login to Lanletec server {0} from {1} at {2:yyyy-MM-dd HH:mm:ss} as user id {3} ", Helper.Database.DefaultDB, My.Computer.Name, Now, mappedUserId)
    Dim guidEmail As Guid
    If smtp.Send(username, "login-notify@mailhost.example", username & " login", message, guidEmail.ToString) Then
      Return True
    Else
      Return False
    End If
  End Function

  Private Shared Function AuthenticateUserMailAccount(ByVal username As String, ByVal password As String, ByVal mappedUserId As String, ByVal mailserver As String, ByVal port As Integer, ByVal ssl As Boolean, ByVal _acknowledgementEmail As String) As Boolean
    TextLogger.Log("Authenticate user {0} with pop server {1}:{2}", username, mailserver, port)
    Try
      username = Regex.Match(username, "^[^\@]+").Value

      Dim Pop3Client As Mail.Pop3MailClient = Mail.Pop3MailClient.GetPOP3Client(mailserver, port, username, password, ssl)
      Pop3Client.Connect()
      ' A POP3 session reaches the Transaction state only after the server accepts the user name
      ' and password. That state is the success condition, and the connection is closed straight
      ' away.
      If Pop3Client.Pop3ConnectionState = Mail.Pop3ConnectionStateEnum.Transaction Then
        Pop3Client.Disconnect()

        Dim refHost As String = My.Computer.Name
        ' In a web request, the log entry records the referrer and the client address. Otherwise
        ' both fall back to the machine name.
        If Context.velvatixContext.IsWebClient AndAlso HttpContext.Current.Request.UrlReferrer IsNot Nothing Then
          refHost = HttpContext.Current.Request.UrlReferrer.ToString
        End If
        Dim userIPAddress As String = My.Computer.Name
        If Context.velvatixContext.IsWebClient Then
          userIPAddress = HttpContext.Current.Request.UserHostAddress
        End If

        TextLogger.Log("Client login to Lanletec server {0} from {1} at {2:yyyy-MM-dd HH:mm:ss} as user id {3}. Entry address: {4} ", Helper.Database.DefaultDB, userIPAddress, Now, mappedUserId, refHost)

        Return True
      End If
    Catch ex As Exception
      ' Connection or protocol errors are logged and treated as a failed login, returning False.
      TextLogger.Log(ex)
    End Try
    Return False
  End Function


  ''' <summary>
  ''' Turns an employee code into a user ID through the mapping table. It then checks the password
  ''' the normal way through GetIdentity, using that mapped ID in place of the code.
  ''' </summary>
  Public Shared Function GetIdentityByEmplCode(ByVal username As String, ByVal password As String) As velvatixIdentity
    If String.IsNullOrEmpty(username) Then
      Throw New System.Security.Authentication.AuthenticationException(SatResourceProxy.ResStr("Please fill in your user name"))
    End If
    Dim mappedUserId As String = UserMapping.GetUserIdByEmplCode(username)
    If Not MappedUserCheck.Exists(mappedUserId) Then
      ExceptionThower.SecurityStop("Cannot find a Lanletec user, associated with employee code '{0}'. Please contact Lanletec Admin", username)
    End If
    Return GetIdentity(mappedUserId, password)
  End Function


  Private Sub New()
    ' require use of factory methods
  End Sub

  ''' <summary>
  ''' Delegates to SuperUserCheck, which counts rows whose key prefix equals its fixed parameter
  ''' value.
  ''' </summary>
  Private Shared Function ExistsSuperUser() As Boolean
    Return SuperUserCheck.Exists()
  End Function

  ''' <summary>
  ''' Looks up the row whose first five key characters equal the user ID and whose stored hash slice
  ''' equals the hash of the given password. On a match it records the trimmed ID and one role; on
  ''' no match it clears the state.
  ''' </summary>
  Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
    Using cnTrans As New SqlConnection(Database.LanletecConnection)
      cnTrans.Open()
      ' When the application's minor version is 4 and its minor revision is at most 36, the
      ' password is compared with a 30-character slice using a hash of the password alone.
      ' Otherwise the newer branch compares a 50-character slice using a hash of user ID plus
      ' password.
      If _
        My.Application.Info.Version.Minor = 4 AndAlso _
        My.Application.Info.Version.MinorRevision <= 36 Then
        ' Old algorithm
        Using cm As SqlCommand = cnTrans.CreateCommand
          cm.CommandText = "" & _
            <Script>
                SELECT 	substring([INS_KEY],1,5) as USER_ID, substring([SUN_DATA],107,5) as ROLE_ID FROM [dbo].[SSINSTAL]
                WHERE substring([INS_KEY],1,5) = @user AND substring([SUN_DATA],200,30) = @pw AND [INS_TB] = 'POD'
                              </Script>.Value
          cm.CommandType = CommandType.Text
          cm.Parameters.AddWithValue("@user", criteria.UserID)
          ' The hash is fitted to 30 characters with space fill so it lines up with the
          ' fixed-width slice it is compared against.
          Dim pw As String = StrUtilities.FitRight(velvatixHash.Hash(criteria.Password), 30, " "c)
          cm.Parameters.AddWithValue("@pw", pw)
          Using dr As New SafeDataReader(cm.ExecuteReader())
            ' At most the first matching row is used, so only one role is recorded per login.
            If dr.Read() Then
              _userID = dr.GetString("USER_ID").Trim()
              _IsAuthenticated = True
              _Roles.Add(Trim(dr.GetString("ROLE_ID")))
              TextLogger.Log(String.Format("User {0} Login @ {1:dd-MMM-yyyy hh:mm:ss}", _userID, Now))
              TextLogger.Flush()
            Else
              TextLogger.Log("User {0} failed to login @ {1:dd-MMM-yyyy hh:mm:ss}", criteria.UserID, Now)
              TextLogger.Flush()
              _userID = ""
              _IsAuthenticated = False
              _Roles.Clear()
            End If
          End Using
        End Using
      Else
        Using cm As SqlCommand = cnTrans.CreateCommand
          cm.CommandText = "" & _
            <Script>
                SELECT 	substring([INS_KEY],1,5) as USER_ID, substring([SUN_DATA],107,5) as ROLE_ID, substring([SUN_DATA],300,1) as SUSPEND FROM [dbo].[SSINSTAL]
                WHERE substring([INS_KEY],1,5) = @user AND substring([SUN_DATA],432,50) = @pw AND [INS_TB] = 'POD'
                              </Script>.Value
          cm.CommandType = CommandType.Text
          cm.Parameters.AddWithValue("@user", criteria.UserID)
          ' The user ID is prepended before hashing, so the same password gives different stored
          ' values for different users.
          Dim pw As String = StrUtilities.FitRight(velvatixHash.Hash(criteria.UserID & criteria.Password), 50, " "c)
          cm.Parameters.AddWithValue("@pw", pw)
          Using dr As New SafeDataReader(cm.ExecuteReader())
            If dr.Read() Then
              ' The one-character status slice decides the outcome: "S" (suspended) and "C"
              ' (closed) refuse the login, and any other value is a normal login.
              Dim status As String = dr.GetString("SUSPEND").Trim.ToUpper
              ' On the suspended and closed paths _userID is not reset, but the instance the data
              ' portal just created still has it empty.
              If status.Equals("S") Then
                TextLogger.Log("User {0} failed to login @ {1:dd-MMM-yyyy hh:mm:ss}. User account has been suspended", criteria.UserID, Now)
                TextLogger.Flush()
                _IsAuthenticated = False
                _Roles.Clear()
              ElseIf status.Equals("C") Then
                TextLogger.Log("User {0} failed to login @ {1:dd-MMM-yyyy hh:mm:ss}. User account has been closed", criteria.UserID, Now)
                TextLogger.Flush()
                _IsAuthenticated = False
                _Roles.Clear()
              Else
                ' Normal user
                _userID = dr.GetString("USER_ID").Trim()
                _IsAuthenticated = True
                _Roles.Add(Trim(dr.GetString("ROLE_ID")))
                TextLogger.Log(String.Format("User {0} Login @ {1:dd-MMM-yyyy hh:mm:ss}", _userID, Now))
                TextLogger.Flush()
              End If
            Else
              TextLogger.Log("User {0} failed to login @ {1:dd-MMM-yyyy hh:mm:ss}", criteria.UserID, Now)
              TextLogger.Flush()
              _userID = ""
              _IsAuthenticated = False
              _Roles.Clear()
            End If
          End Using
        End Using
      End If
    End Using
  End Sub

#Region "Class Criteria"

  ''' <summary>
  ''' Serializable so the credentials can travel with the fetch request through the data portal.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public ReadOnly Property UserID() As String
      Get
        Return _userID
      End Get
    End Property
    Private _userID As String

    Public ReadOnly Property Password() As String
      Get
        Return _Password
      End Get
    End Property
    Private _Password As String

    Public Sub New(ByVal username As String, ByVal password As String)
      _userID = username
      _Password = password
    End Sub
  End Class

#End Region

#Region "Command classes"

  ''' <summary>
  ''' A data portal command that returns whether any row exists for its fixed key value.
  ''' </summary>
  <Serializable()> _
  Private Class SuperUserCheck
    Inherits CommandBase

    Private mResult As Boolean
    Public ReadOnly Property Result() As Boolean
      Get
        Return mResult
      End Get
    End Property

    Public Shared Function Exists() As Boolean
      Dim cmd As New SuperUserCheck()
      ' The command is reassigned from the return value because a remote data portal can hand back
      ' a separate executed instance that holds the result.
      cmd = DataPortal.Execute(Of SuperUserCheck)(cmd)
      Return cmd.Result
    End Function

    Private Sub New()
    End Sub

    Protected Overrides Sub DataPortal_Execute()
      Using cnTrans As New SqlConnection(Database.LanletecConnection)
        cnTrans.Open()
        Using cm As SqlCommand = cnTrans.CreateCommand
          cm.CommandText = "" & _
            <Script>
                SELECT count([INS_KEY]) FROM [dbo].[SSINSTAL] WHERE substring([INS_KEY],1,5) = @user AND [INS_TB] = 'POD' 
                              </Script>.Value
          cm.CommandType = CommandType.Text
          ' This fixed value is compared with the first five characters of INS_KEY.
          cm.Parameters.AddWithValue("@user", "VELVATIX")
          mResult = CInt(cm.ExecuteScalar()) > 0
        End Using

      End Using
    End Sub
  End Class


  ''' <summary>
  ''' A data portal command that maps an external login key to a user ID. Each factory sets exactly
  ''' one key field, and DataPortal_Execute chooses its query by which field is filled.
  ''' </summary>
  <Serializable()> _
 Private Class UserMapping
    Inherits CommandBase

    ''' <summary>
    ''' Only one of these four key fields is set per command. An empty value counts as not set.
    ''' </summary>
    Private _mailId As String = String.Empty
    Private _Ldap_Id As String = String.Empty
    Private _emplCode As String = String.Empty
    Private _windowsLiveAccount As String = String.Empty

    Private mResult As String = String.Empty

    Public Shared Function GetUserId(ByVal LDAP_Id As String) As String
      Dim cmd As New UserMapping()
      cmd._Ldap_Id = LDAP_Id
      ' The result is read from the returned instance, because the one passed in may not be the
      ' one that ran.
      cmd = DataPortal.Execute(Of UserMapping)(cmd)
      Return cmd.mResult
    End Function

    Public Shared Function GetUserIdByMailAccount(ByVal mailAccount As String) As String
      Dim cmd As New UserMapping()
      cmd._mailId = mailAccount
      cmd = DataPortal.Execute(Of UserMapping)(cmd)
      Return cmd.mResult
    End Function

    Public Shared Function GetUserIdByEmplCode(ByVal EmplCode As String) As String
      Dim cmd As New UserMapping()
      cmd._emplCode = EmplCode
      cmd = DataPortal.Execute(Of UserMapping)(cmd)
      Return cmd.mResult
    End Function

    Public Shared Function GetUserIdByWindowsLiveAccount(ByVal WindowsLiveAccount As String) As String
      Dim cmd As New UserMapping()
      cmd._windowsLiveAccount = WindowsLiveAccount
      cmd = DataPortal.Execute(Of UserMapping)(cmd)
      Return cmd.mResult
    End Function


    Private Sub New()
    End Sub

    Protected Overrides Sub DataPortal_Execute()
      Using cnTrans As New SqlConnection(Database.LanletecConnection)
        cnTrans.Open()
        Using cm As SqlCommand = cnTrans.CreateCommand
          Dim cmdText As String = String.Empty

          ' Precedence is employee code, then mail, then LDAP ID, then Windows Live. Windows Live
          ' is the fallback even when its value is empty, so a call like
          ' GetUserIdByMailAccount("") runs the Windows Live query with an empty string.
          If Not String.IsNullOrEmpty(_emplCode) Then
            cmdText = "" & _
  <Script>
                    SELECT MAX([INS_KEY]) as ODID FROM [dbo].[SSINSTAL] WHERE rtrim(substring([SUN_DATA],351,15))=@EmplCode AND [INS_TB] = 'POD' 
                </Script>.Value
            cm.CommandType = CommandType.Text
            cm.CommandText = cmdText
            cm.Parameters.AddWithValue("@EmplCode", _emplCode)
          ElseIf Not String.IsNullOrEmpty(_mailId) Then
            cmdText = "" & _
<Script>
                    SELECT MAX([INS_KEY]) as ODID FROM [dbo].[SSINSTAL] WHERE rtrim(substring([SUN_DATA],301,50))=@MailId AND [INS_TB] = 'POD' 
                </Script>.Value
            cm.CommandType = CommandType.Text
            cm.CommandText = cmdText
            cm.Parameters.AddWithValue("@MailId", _mailId)
          ElseIf Not String.IsNullOrEmpty(_Ldap_Id) Then
            cmdText = "" & _
<Script>
                    SELECT MAX([INS_KEY]) as ODID FROM [dbo].[SSINSTAL] WHERE rtrim(substring([SUN_DATA],366,50))=@Ldap_Id AND [INS_TB] = 'POD' 
                </Script>.Value
            cm.CommandType = CommandType.Text
            cm.CommandText = cmdText
            cm.Parameters.AddWithValue("@Ldap_Id", _Ldap_Id)
          Else
            ' Each query compares a right-trimmed fixed-width slice of SUN_DATA. MAX always yields
            ' one row, which is NULL when nothing matches, and ties resolve to the highest key.
            cmdText = "" & _
<Script>
                    SELECT MAX([INS_KEY]) as ODID FROM [dbo].[SSINSTAL] WHERE rtrim(substring([SUN_DATA],482,25))=@WindowsLiveAccount AND [INS_TB] = 'POD' 
                </Script>.Value
            cm.CommandType = CommandType.Text
            cm.CommandText = cmdText
            cm.Parameters.AddWithValue("@WindowsLiveAccount", _windowsLiveAccount)
          End If

          Using dr As New SafeDataReader(cm.ExecuteReader())
            If dr.Read() Then
              ' With CSLA's SafeDataReader a NULL from MAX reads as an empty string, so no match
              ' leaves mResult empty. The callers then apply their "WEB" or "GMA" alternatives
              ' through StrUtilities.Nz.
              mResult = dr.GetString("ODID").Trim()
            End If
          End Using
        End Using
      End Using
    End Sub
  End Class

  ''' <summary>
  ''' A data portal command that reports whether a user row exists for a given user ID, by counting
  ''' matching rows.
  ''' </summary>
  <Serializable()> _
  Private Class MappedUserCheck
    Inherits CommandBase

    Private mResult As Boolean
    Private _userId As String = String.Empty

    Public Shared Function Exists(ByVal usedId As String) As Boolean
      Dim cmd As New MappedUserCheck()
      cmd._userId = usedId
      cmd = DataPortal.Execute(Of MappedUserCheck)(cmd)
      Return cmd.mResult
    End Function

    Private Sub New()
    End Sub

    Protected Overrides Sub DataPortal_Execute()
      Using cnTrans As New SqlConnection(Database.LanletecConnection)
        cnTrans.Open()
        Using cm As SqlCommand = cnTrans.CreateCommand
          cm.CommandText = "" & _
            <Script>
                SELECT count([INS_KEY]) FROM [dbo].[SSINSTAL] WHERE substring([INS_KEY],1,5) = @user AND [INS_TB] = 'POD' 
                              </Script>.Value
          cm.CommandType = CommandType.Text
          ' The ID is trimmed before it is compared with the first five characters of INS_KEY.
          cm.Parameters.AddWithValue("@user", _userId.Trim())
          ' Any count above zero counts as existing. Duplicate rows for the same ID still give
          ' True.
          mResult = CInt(cm.ExecuteScalar()) > 0
        End Using
      End Using
    End Sub
  End Class


#End Region

End Class
