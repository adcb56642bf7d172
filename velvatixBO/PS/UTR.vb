' Tracks logged-in desktop users as rows in the shared SSINSTAL table, each tagged "UTR" and keyed
' by user code. Login time, attempt, workstation and current activity are packed into SUN_DATA
' through ClassSchema. The shared helpers run the session: WriteLoginEvent creates a user's row,
' WriteActivityEvent updates its activity, and WriteLogOutEvent and ClearUsers remove rows.
' IsOverUserLimit counts rows through UTRInfoList. The session helpers check HttpContext.Current,
' and on the web WriteActivityEvent only logs through ALOG.
Imports CSLA
Imports CSLA.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports velvatix.Helper

Namespace PS
<Serializable()> _
Public Class UTR
    Inherits BusinessBase(Of UTR)
    Implements IComparable

    ''' <summary>
    ''' Tag that marks this class's rows in SSINSTAL; every fetch, existence check, delete and write
    ''' filters or stores it as INS_TB.
    ''' </summary>
    Private Const _SUNTB As String = "UTR"

#Region " Business Methods "

    ''' <summary>
    ''' The user code is the object's identity: row key, GetIdValue result and CompareTo operand.
    ''' </summary>
    Private _odCode As String = String.Empty
    Private _loginTime As Date = Date.MinValue
    Private _loginAttempt As String = String.Empty
    Private _workStation As String = String.Empty
    Private _currentActivity As String = String.Empty

    ''' <summary>
    ''' DataObjectField(True, False) marks OdCode to data-binding tools as primary key and not an
    ''' identity column.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property OdCode() As String
        Get
            Return _odCode
        End Get
    End Property

    ''' <summary>
    ''' Desktop only: with an HttpContext, it falls through and returns False. The VELVATIX account
    ''' is not counted. With a serial allowing 5 users, six other rows return True. Without serial
    ''' info, more than one row is over the limit.
    ''' </summary>
    Public Shared Function IsOverUserLimit() As Boolean
        If System.Web.HttpContext.Current Is Nothing Then
            Dim userList = From user In PS.UTRInfoList.GetUTRInfoList Where user.OdCode <> "VELVATIX"
            ' CType throws if MySerialInfo holds some other type; Nothing passes through and takes
            ' the one-user fallback below.
            Dim velvatixSerial = CType(Helper.Context.velvatixContext.MySerialInfo, velvatix.Helper.LanletecSerialInfo)
            If (Not velvatixSerial Is Nothing) Then
                Return userList.Count > velvatixSerial.Users
            Else
                Return userList.Count > 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Desktop only, and VELVATIX is never recorded. An existing row from this computer is left as
    ''' it is, with its login time not refreshed. A row from another workstation stops the login.
    ''' </summary>
    Public Shared Sub WriteLoginEvent(ByVal user As String)
        If System.Web.HttpContext.Current Is Nothing Then
            If user <> "VELVATIX" Then
                ' Exists is its own data-portal round trip, run before GetUTR so the fetch only
                ' happens when a row is there.
                If Exists(user) Then
                    Dim ActiveUTR As UTR = GetUTR(user)
                    ' The stored workstation is compared with My.Computer.Name, the same value
                    ' written below on a new login, so a repeat login from the same machine
                    ' matches.
                    If ActiveUTR.WorkStation <> My.Computer.Name Then
                        ' The message's {0}, {1} and {2} take the user code, the stored
                        ' workstation and the stored login time.
                        ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("User {0} already login to Lanletec from work station {1} since {2}."), user, ActiveUTR.WorkStation, ActiveUTR._loginTime)
                    End If
                Else
                    ' NewUTR only sets the code (DataPortal_Create runs locally), so time and
                    ' workstation are set here and Save routes the new object to
                    ' DataPortal_Insert.
                    Dim newEntry As UTR = NewUTR(user)
                    newEntry._loginTime = Now
                    newEntry._workStation = My.Computer.Name
                    newEntry.Save()
                End If
            End If

        End If
    End Sub

    Public Shared Sub WriteLogOutEvent()
        If System.Web.HttpContext.Current Is Nothing Then
            ' The SQL text is built by adding three text parts to an XElement and reading its
            ' Value; doubling quotes turns a code like O'Neil into O''Neil inside the literal.
            Dim NS As XNamespace = ""
            Dim script As XName = NS.GetName("Script")
            Dim xe As New XElement(script)
            xe.Add("DELETE SSINSTAL WHERE INS_TB='UTR' AND INS_KEY='")
            xe.Add(Replace(velvatix.Helper.Context.velvatixContext.CurrentUserCode, "'", "''"))
            xe.Add("'")
            Dim sqlString As String = xe.Value.Trim
            SQLCommander.RunInsertUpdate(sqlString, "", 0)
            ' The same user's row is removed again through DataPortal_Delete; DeleteAllOnSubmit on
            ' an empty query deletes nothing without failing.
            DeleteUTR(velvatix.Helper.Context.velvatixContext.CurrentUserCode)
        End If
    End Sub

    Public Shared Sub WriteActivityEvent(ByVal User As String, ByVal ActivityCode As String)
        ' Web requests are logged by client address only; no UTR row is read or written.
        If System.Web.HttpContext.Current IsNot Nothing Then
            ALOG.Log("WebClient", System.Web.HttpContext.Current.Request.UserHostAddress, ActivityCode, ActivityCode)
        Else
            Dim inExcel = CSLA.ApplicationContext.ClientContext.Item("_HostedInExcel_")
            ' Excel add-in calls are logged here and then still go on to update the row below.
            If inExcel IsNot Nothing AndAlso inExcel = True Then ALOG.Log("ExcelAddin", "", ActivityCode, ActivityCode)
            ' A missing row means the session was already removed by logout or ClearUsers, so the
            ' row is not recreated.
            If Exists(User) Then
                Dim ActiveUTR As UTR = GetUTR(User)
                ' The setter calls PropertyHasChanged, so Save treats the object as dirty and goes
                ' to DataPortal_Update.
                ActiveUTR.CurrentActivity = ActivityCode
                ActiveUTR.Save()
            Else
                'kick error
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("User {0} already logout from Lanletec"), User)
            End If
        End If
    End Sub

    Public Shared Sub WriteActivityEvent(ByVal User As String, ByVal ActivityCode As String, ByVal LogKey As String, ByVal Msg As String)
        WriteActivityEvent(User, ActivityCode)
    End Sub

    ''' <summary>
    ''' An empty user deletes every listed row, including VELVATIX's. Desktop only.
    ''' </summary>
    Public Shared Sub ClearUsers(Optional ByVal user As String = "")
        If System.Web.HttpContext.Current Is Nothing Then
            If user = "" Then
                ' Each listed code is deleted by its own data-portal call.
                For Each Info As UTRInfo In PS.UTRInfoList.GetUTRInfoList()
                    DeleteUTR(Info.OdCode)
                Next
            Else
                DeleteUTR(user)
            End If
        End If
    End Sub

    Public Property LoginAttempt() As String
        Get
            Return _loginAttempt
        End Get
        Set(ByVal Value As String)
            ' Nothing becomes an empty string, so Equals is never called on Nothing and the field
            ' never holds Nothing.
            If Value Is Nothing Then Value = String.Empty
            If Not _loginAttempt.Equals(Value) Then
                _loginAttempt = Value
            End If
        End Set
    End Property

    Public Property WorkStation() As String
        Get
            Return _workStation
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _workStation.Equals(Value) Then
                _workStation = Value
                ' PropertyHasChanged marks the object dirty, which is what lets Save persist the
                ' new value.
                PropertyHasChanged("WorkStation")
            End If
        End Set
    End Property

    Public Property CurrentActivity As String
        Get
            Return _currentActivity
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _currentActivity.Equals(Value) Then
                _currentActivity = Value
                PropertyHasChanged("CurrentActivity")
            End If
        End Set
    End Property

#End Region
#Region "IComparable"
    ''' <summary>
    ''' CSLA uses this value for the object's identity in equality checks.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _odCode
    End Function
    ''' <summary>
    ''' Both sides are trimmed before the comparison, so "ABC " and "ABC" give 0; a Nothing argument
    ''' fails at ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim Str As String = IDObject.ToString()
        Dim str1 As String = Str.ToString.Trim
        If (_odCode.Trim < str1) Then Return -1
        If (_odCode.Trim > str1) Then Return 1
        Return 0
    End Function
#End Region

#Region " Constructors "

    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function NewUTR(ByVal pOdCode As String) As UTR
        Return DataPortal.Create(Of UTR)(New Criteria(pOdCode))
    End Function

    ''' <summary>
    ''' Unlike NewUTR, the ID is trimmed first, so " ABC " creates code "ABC".
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As UTR
        Dim idStr = ID.ToString.Trim
        Return NewUTR(idStr)
    End Function

    Public Shared Function GetUTR(ByVal pOdCode As String) As UTR
        Return DataPortal.Fetch(Of UTR)(New Criteria(pOdCode))
    End Function

    Public Shared Sub DeleteUTR(ByVal pOdCode As String)
        DataPortal.Delete(New Criteria(pOdCode))
    End Sub

    ''' <summary>
    ''' ApplyEdit commits any open BeginEdit level before the base Save runs.
    ''' </summary>
    Public Overrides Function Save() As UTR
        ApplyEdit()
        Return MyBase.Save()
    End Function

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Carries only the user code across the data portal, hence Serializable.
    ''' </summary>
    <Serializable()> _
     Private Class Criteria
        Public _odCode As String = String.Empty
        Public Sub New(ByVal pOdCode As String)
            _odCode = pOdCode
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client, since it only copies the code and touches no
    ''' database.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _odCode = criteria._odCode
    End Sub
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' The stored INS_KEY is trimmed but the criteria code is not, so GetUTR("ABC ") misses a
        ' row stored as "ABC". Take 1 loads only the first match.
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim query = From _UTR In ctx.DataContext.SSINSTALs _
                                    Where _UTR.INS_TB = _SUNTB AndAlso _UTR.INS_KEY.Trim = criteria._odCode
                        Take 1

            Dim subData As String = String.Empty
            ' With no match the loop never runs, and every field keeps its default, including an
            ' empty OdCode.
            For Each _UTR In query
                subData = _UTR.SUN_DATA.TrimEnd()
                _odCode = _UTR.INS_KEY.TrimEnd()
                ' An empty or unreadable time falls back to MinValue.
                If Not Date.TryParse(ClassSchema(Of UTR).GetSubData("_loginTime", subData).TrimEnd(), _loginTime) Then
                    _loginTime = Date.MinValue
                End If
                _loginAttempt = ClassSchema(Of UTR).GetSubData("_loginAttempt", subData).TrimEnd()
                _workStation = ClassSchema(Of UTR).GetSubData("_workStation", subData).TrimEnd()
                _currentActivity = ClassSchema(Of UTR).GetSubData("_currentActivity", subData).TrimEnd()
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim subData As String = String.Empty

            ' Seconds precision only: 09:15:30.750 is stored as 09:15:30. The format is one
            ' Date.TryParse reads back at fetch.
            ClassSchema(Of UTR).SetSubData("_loginTime", _loginTime.ToString("yyyy-MM-dd HH:mm:ss"), subData)
            ClassSchema(Of UTR).SetSubData("_loginAttempt", _loginAttempt, subData)
            ClassSchema(Of UTR).SetSubData("_workStation", _workStation, subData)
            ClassSchema(Of UTR).SetSubData("_currentActivity", _currentActivity, subData)

            ctx.DataContext.velvatix_SSINSTAL_InsertUpdate(_SUNTB, _odCode.Trim, subData)
        End Using
    End Sub

    ''' <summary>
    ''' Update reuses Insert, so every save rewrites all packed fields, not only the changed one.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Used when a fetched object is marked deleted and saved; it deletes by its own code.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_odCode))

    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim query = From _UTR In ctx.DataContext.SSINSTALs _
                                   Where _UTR.INS_TB = _SUNTB AndAlso _UTR.INS_KEY.Trim = criteria._odCode

            ' Every matching row is queued for deletion, so duplicate rows for one code all go.
            ctx.DataContext.SSINSTALs.DeleteAllOnSubmit(query)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Runs a count query through ExistsCommand rather than fetching the row.
    ''' </summary>
    Public Shared Function Exists(ByVal pOdCode As String) As Boolean
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand)(New ExistsCommand(pOdCode))
        Return cmd.Exists
    End Function

    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public _odCode As String = String.Empty
        Private mExists As Boolean

        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(ByVal pOdCode As String)
            _odCode = pOdCode
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim query = From _row In ctx.DataContext.SSINSTALs _
                                      Where _row.INS_TB = _SUNTB AndAlso _row.INS_KEY.Trim = _odCode
                ' Any count above zero is true, so duplicate rows still read as a single existing
                ' user.
                mExists = (query.Count > 0)
            End Using
        End Sub
    End Class
#End Region

End Class
End Namespace
