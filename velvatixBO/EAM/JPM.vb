' Business object for one row of velvatix_EAM_JOBMATERIAL, identified by job plan number, task and
' item code within the DTB code of the current context, with a read-only JPMInfo counterpart for
' list display. JPM is created, fetched, saved and deleted through the CSLA data portal: shared
' factories wrap the key in a Criteria, and the DataPortal_ methods run the SQL. Insert and update
' share one stored procedure. The three-part key travels as the string "num:task:item", which
' GetIdValue builds and which every ID-taking method splits with the same regex. Save and every
' data portal call that runs on the server invalidate the JPMInfoList cache, so cached lists are
' rebuilt after changes.
Imports Csla
Imports Csla.Data
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Imports velvatix.Helper
Imports velvatix.Helper.Action
Imports velvatix.Helper.Context
Imports System.Text.RegularExpressions


Namespace EAM
''' <summary>
''' Editable CSLA object. Its three key fields are set only by the constructor, the create and fetch
''' paths, and cloning, because their properties are read-only.
''' </summary>
<Serializable()> _
Public Class JPM
    Inherits BusinessBase(Of JPM)
    Implements IGenPartObject, IComparable

#Region " Business Properties and Methods "

    ''' <summary>
    ''' DTB code captured from the context when the instance is constructed. Fetch, insert and
    ''' delete by criteria filter or write by it, so changing the context later does not move this
    ''' instance to another DTB.
    ''' </summary>
    Private _DTB As String

    'The natural  KEY

    Private _jpNum As String
    ''' <summary>
    ''' DataObjectField(True) marks each of the three key properties as part of the primary key for
    ''' data-bound controls.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True)> _
    Public ReadOnly Property JpNum() As String
        Get
            Return _jpNum
        End Get
    End Property

    Private _jpTask As String
    <System.ComponentModel.DataObjectField(True)> _
    Public ReadOnly Property JpTask() As String
        Get
            Return _jpTask
        End Get
    End Property

    Private _itemCode As String
    <System.ComponentModel.DataObjectField(True)> _
    Public ReadOnly Property ItemCode() As String
        Get
            Return _itemCode
        End Get
    End Property

    'Other properties
    Private _location As String
    ''' <summary>
    ''' Pattern shared by the editable properties. Both accessors call CanWriteProperty with
    ''' throwOnFalse, so reading as well as writing throws when write access is denied. The setter
    ''' turns Nothing into an empty string and calls PropertyHasChanged only on a real change, so
    ''' assigning the same value neither marks the object dirty nor re-runs its rules.
    ''' </summary>
    Public Property Location() As String
        Get
            CanWriteProperty("Location", True)
            Return _location
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Location", True)
            If value Is Nothing Then value = String.Empty
            If Not _location.Equals(value) Then
                _location = value
                PropertyHasChanged("Location")
            End If
        End Set
    End Property

    ''' <summary>
    ''' SmartFloat holds the numeric value. The property exposes its Text, and AddInsertParameters
    ''' sends its DBValue to the database.
    ''' </summary>
    Private _quantity As New SmartFloat()
    Public Property Quantity() As String
        Get
            CanWriteProperty("Quantity", True)
            Return _quantity.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Quantity", True)
            If value Is Nothing Then value = String.Empty
            If Not _quantity.Equals(value) Then
                _quantity.Text = value
                PropertyHasChanged("Quantity")
            End If
        End Set
    End Property

    Private _directReq As String
    Public Property DirectReq() As String
        Get
            CanWriteProperty("DirectReq", True)
            Return _directReq
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DirectReq", True)
            If value Is Nothing Then value = String.Empty
            If Not _directReq.Equals(value) Then
                _directReq = value
                PropertyHasChanged("DirectReq")
            End If
        End Set
    End Property

    Private _vendor As String
    Public Property Vendor() As String
        Get
            CanWriteProperty("Vendor", True)
            Return _vendor
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Vendor", True)
            If value Is Nothing Then value = String.Empty
            If Not _vendor.Equals(value) Then
                _vendor = value
                PropertyHasChanged("Vendor")
            End If
        End Set
    End Property

    Private _jmDesc1 As String
    Public Property JmDesc1() As String
        Get
            CanWriteProperty("JmDesc1", True)
            Return _jmDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JmDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _jmDesc1.Equals(value) Then
                _jmDesc1 = value
                PropertyHasChanged("JmDesc1")
            End If
        End Set
    End Property

    Private _jmDesc2 As String
    Public Property JmDesc2() As String
        Get
            CanWriteProperty("JmDesc2", True)
            Return _jmDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JmDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _jmDesc2.Equals(value) Then
                _jmDesc2 = value
                PropertyHasChanged("JmDesc2")
            End If
        End Set
    End Property

    Private _jmDesc3 As String
    Public Property JmDesc3() As String
        Get
            CanWriteProperty("JmDesc3", True)
            Return _jmDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JmDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _jmDesc3.Equals(value) Then
                _jmDesc3 = value
                PropertyHasChanged("JmDesc3")
            End If
        End Set
    End Property

    Private _jmValue1 As New SmartFloat
    Public Property JmValue1() As String
        Get
            CanWriteProperty("JmValue1", True)
            Return _jmValue1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JmValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _jmValue1.Equals(value) Then
                _jmValue1.Text = value
                PropertyHasChanged("JmValue1")
            End If
        End Set
    End Property

    Private _jmValue2 As New SmartFloat
    Public Property JmValue2() As String
        Get
            CanWriteProperty("JmValue2", True)
            Return _jmValue2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JmValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _jmValue2.Equals(value) Then
                _jmValue2.Text = value
                PropertyHasChanged("JmValue2")
            End If
        End Set
    End Property

    Private _jmValue3 As New SmartFloat
    Public Property JmValue3() As String
        Get
            CanWriteProperty("JmValue3", True)
            Return _jmValue3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("JmValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _jmValue3.Equals(value) Then
                _jmValue3.Text = value
                PropertyHasChanged("JmValue3")
            End If
        End Set
    End Property

    'This is used for IComparable() implementation
    'DO NOT USE SHARED VARIABLES in this function
    Protected Overrides Function GetIdValue() As Object
        ' Produces the identity key, e.g. "J100:T1:ITEM5" with surrounding blanks trimmed from
        ' each part. The regex used by CompareTo, NewBO, GetBO and the clone methods splits this
        ' exact format, so key parts must not contain a colon.
        Return String.Format("{0}:{1}:{2}", _
        _jpNum.Trim, _jpTask.Trim, _itemCode.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ids As String
        ids = IDObject.ToString

        ' The first alternative matches text following a colon, and the second matches the text
        ' before the first colon. "J100:T1:ITEM5" yields "J100", "T1" and "ITEM5"; "J100::ITEM5"
        ' yields an empty middle part. With fewer than three parts, mc(2) throws, and parts after
        ' the third are ignored.
        Dim mc As MatchCollection = Regex.Matches(ids, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pJpNum, pJpTask, pItemCode As String

        pJpNum = mc(0).Value.Trim
        pJpTask = mc(1).Value.Trim
        pItemCode = mc(2).Value.Trim

        ' Ordering is by job plan number, then task, then item code, using VB string comparison.
        ' Only this object's side is trimmed here; the parsed parts were already trimmed above.
        If _jpNum.Trim < pJpNum Then
            Return -1
        ElseIf _jpNum.Trim > pJpNum Then
            Return 1
        Else
            If _jpTask.Trim < pJpTask Then
                Return -1
            ElseIf _jpTask.Trim > pJpTask Then
                Return 1
            Else
                If _itemCode.Trim < pItemCode Then
                    Return -1
                ElseIf _itemCode.Trim > pItemCode Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End If

    End Function

#End Region

#Region "Validation Rules..."

    'Add here the Shared validation rules e.g. regex
    Private Sub AddSharedCommonRules()
        'Add here the Shared validation rules e.g. regex
    End Sub

    'Validation rules...
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Builds rules from the field schema. Required fields get a string-required rule at
        ' priority 0, fields with a pattern get a regex rule at priority 1, and fields listed in
        ' CATMAPInfoList get a lookup-code rule at priority 2. The presence check therefore sorts
        ' ahead of the pattern and lookup checks.
        For Each fld As ClassField In ClassSchema(Of JPM)._fieldList
            If fld.Required Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, fld.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, _
                                   New Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            End If

            If CATMAPInfoList.ContainsCode(fld.FieldName, Nothing) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Private so instances come only from the factories or the data portal. Every string field
    ''' starts empty so that the Equals and Trim calls elsewhere never hit Nothing.
    ''' </summary>
    Private Sub New()
        ' Require use of factory methods.
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        _jpNum = String.Empty : _jpTask = String.Empty : _itemCode = String.Empty : _location = String.Empty : _directReq = String.Empty : _vendor = String.Empty
        _jmDesc1 = String.Empty : _jmDesc2 = String.Empty : _jmDesc3 = String.Empty
    End Sub

    ''' <summary>
    ''' Returns an unsaved object with all fields empty and no key.
    ''' </summary>
    Public Shared Function BlankJPM() As JPM
        Return New JPM()
    End Function

    Public Shared Function NewJPM(ByVal pJpNum As String, ByVal pJpTask As String, _
    ByVal pItemCode As String) As JPM
        ' Refuses to create an object whose key already has a row in the current DTB. This is
        ' reported as a SecurityException built from the NOACCESS resource.
        If KeyDuplicated(pJpNum, pJpTask, pItemCode) Then
            Throw New System.Security.SecurityException(String.Format( _
                            ResStr("NOACCESS"), ResStr("JPM")))
        End If

        ' DataPortal_Create is marked RunLocal, so the key is copied and the rules are checked on
        ' the client without a server round trip.
        Return DataPortal.Create(Of JPM)(New Criteria(pJpNum, pJpTask, pItemCode))
    End Function

    ''' <summary>
    ''' Accepts the "num:task:item" string form of the key, split as in CompareTo, and then goes
    ''' through the duplicate check in NewJPM.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As JPM
        Dim mc As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pJpNum, pJpTask, pItemCode As String

        pJpNum = mc(0).Value.Trim
        pJpTask = mc(1).Value.Trim
        pItemCode = mc(2).Value.Trim

        Return NewJPM(pJpNum, pJpTask, pItemCode)
    End Function

    ''' <summary>
    ''' When no row matches, the returned object keeps its constructor defaults, with an empty key.
    ''' </summary>
    Public Shared Function GetJPM(ByVal pJpNum As String, ByVal pJpTask As String, _
    ByVal pItemCode As String) As JPM
        Return DataPortal.Fetch(Of JPM)(New Criteria( _
                 pJpNum, pJpTask, pItemCode))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As JPM
        Dim mc As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pJpNum, pJpTask, pItemCode As String

        pJpNum = mc(0).Value.Trim
        pJpTask = mc(1).Value.Trim
        pItemCode = mc(2).Value.Trim

        Return GetJPM(pJpNum, pJpTask, pItemCode)
    End Function

    Public Shared Sub DeleteJPM(ByVal pJpNum As String, ByVal pJpTask As String, _
        ByVal pItemCode As String)
        DataPortal.Delete(New Criteria(pJpNum, pJpTask, pItemCode))
    End Sub

    ''' <summary>
    ''' Rejects unchanged or unsavable objects before reaching the portal. ApplyEdit commits any
    ''' pending BeginEdit level, because CSLA will not save an object that is still being edited.
    ''' The cache is cleared here for the client and again on the server in
    ''' DataPortal_OnDataPortalInvokeComplete.
    ''' </summary>
    Public Overrides Function Save() As JPM
        If Not Me.IsDirty Then
            Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        End If

        If Not Me.IsSavable Then
            Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("JPM")))
        End If

        Me.ApplyEdit()

        JPMInfoList.InvalidateCache()

        Return MyBase.Save()
    End Function

#End Region

#Region "Clone Methods"

    ''' <summary>
    ''' String-key overload. It splits the ID like the other ID-taking methods and then delegates to
    ''' the three-part overload.
    ''' </summary>
    Public Overloads Function CloneJPM(ByVal ID As String) As JPM
        Dim mc As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pJpNum, pJpTask, pItemCode As String

        pJpNum = mc(0).Value.Trim
        pJpTask = mc(1).Value.Trim
        pItemCode = mc(2).Value.Trim

        Return CloneJPM(pJpNum, pJpTask, pItemCode)
    End Function

    Public Overloads Function CloneJPM(ByVal pJpNum As String, ByVal pJpTask As String, _
    ByVal pItemCode As String) As JPM
        Dim myclone As JPM

        ' MyBase.Clone makes a deep copy, so the clone carries all non-key values of this object.
        myclone = MyBase.Clone

        'you can modify here some settings on the clone

        myclone._jpNum = pJpNum
        myclone._jpTask = pJpTask
        myclone._itemCode = pItemCode

        ' MarkNew makes saving the clone go through DataPortal_Insert rather than update. Rules
        ' are re-checked against the new key, and ApplyEdit commits the copied state. No
        ' duplicate-key check is made here, unlike NewJPM.
        myclone.MarkNew()
        myclone.ValidationRules.CheckRules()
        myclone.ApplyEdit()

        Return myclone
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Serializable so the key can cross the data portal to the server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _jpNum As String = String.Empty
        Public _jpTask As String = String.Empty
        Public _itemCode As String = String.Empty

        Public Sub New(ByVal pJpNum As String, ByVal pJpTask As String, _
        ByVal pItemCode As String)
            _jpNum = pJpNum
            _jpTask = pJpTask
            _itemCode = pItemCode
        End Sub
    End Class

    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _jpNum = criteria._jpNum
        _jpTask = criteria._jpTask
        _itemCode = criteria._itemCode

        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = _
                ConnectionManager.GetManager

            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                ' The filter covers the full key plus DTB, so at most the first matching row is
                ' read. Null criteria values are sent as empty strings.
                cm.CommandText = <SqlText>SELECT * FROM velvatix_EAM_JOBMATERIAL WHERE DTB=@DTB AND JP_NUM = @JP_NUM AND JP_TASK = @JP_TASK AND ITEM_CODE = @ITEM_CODE</SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@JP_NUM", If(criteria._jpNum, String.Empty))
                cm.Parameters.AddWithValue("@JP_TASK", If(criteria._jpTask, String.Empty))
                cm.Parameters.AddWithValue("@ITEM_CODE", If(criteria._itemCode, String.Empty))

                Using dr As New SafeDataReader(cm.ExecuteReader)
                    If dr.Read() Then
                        ' When no row is returned, FetchObject and MarkOld are skipped and the
                        ' object keeps its empty key.
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        With dr
            ' TrimEnd strips trailing padding from fixed-width columns. SafeDataReader yields
            ' empty strings and zero for database nulls, so fields never become Nothing here.
            _jpNum = .GetString("JP_NUM").TrimEnd
            _jpTask = .GetString("JP_TASK").TrimEnd
            _itemCode = .GetString("ITEM_CODE").TrimEnd
            _location = .GetString("LOCATION").TrimEnd
            ' The decimal read from the column is converted to text and stored in the SmartFloat.
            _quantity.Text = .GetDecimal("QUANTITY")
            _directReq = .GetString("DIRECT_REQ").TrimEnd
            _vendor = .GetString("VENDOR").TrimEnd
            _jmDesc1 = .GetString("JM_DESC1").TrimEnd
            _jmDesc2 = .GetString("JM_DESC2").TrimEnd
            _jmDesc3 = .GetString("JM_DESC3").TrimEnd
            _jmValue1.Text = .GetDecimal("JM_VALUE1")
            _jmValue2.Text = .GetDecimal("JM_VALUE2")
            _jmValue3.Text = .GetDecimal("JM_VALUE3")
        End With
    End Sub

    ''' <summary>
    ''' Shared lock object. It serializes inserts and updates from every JPM instance within this
    ''' process, but not across separate processes.
    ''' </summary>
    Private Shared _lockObj As New Object

    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cn As ConnectionManager = _
            ConnectionManager.GetManager

                Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                    ' A single stored procedure handles both insert and update, so
                    ' DataPortal_Update simply calls this method.
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_EAM_JPM_InsertUpdate"

                    AddInsertParameters(cm)

                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        ' Key and text values are trimmed before writing, matching the trimmed form used by
        ' GetIdValue. Numeric fields go through DBValue.
        cm.Parameters.AddWithValue("@JP_NUM", _jpNum.Trim)
        cm.Parameters.AddWithValue("@JP_TASK", _jpTask.Trim)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@QUANTITY", Me._quantity.DBValue)
        cm.Parameters.AddWithValue("@DIRECT_REQ", _directReq.Trim)
        cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
        cm.Parameters.AddWithValue("@JM_DESC1", _jmDesc1.Trim)
        cm.Parameters.AddWithValue("@JM_DESC2", _jmDesc2.Trim)
        cm.Parameters.AddWithValue("@JM_DESC3", _jmDesc3.Trim)
        cm.Parameters.AddWithValue("@JM_VALUE1", Me._jmValue1.DBValue)
        cm.Parameters.AddWithValue("@JM_VALUE2", Me._jmValue2.DBValue)
        cm.Parameters.AddWithValue("@JM_VALUE3", Me._jmValue3.DBValue)
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Sending updates through the insert path keeps one parameter list and one stored
        ' procedure for both cases.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        ' Deletes by the object's current key fields, reusing the criteria-based delete.
        DataPortal_Delete(New Criteria(_jpNum, _jpTask, _itemCode))
    End Sub

    ''' <summary>
    ''' Reached both from the shared DeleteJPM and from DeleteSelf. It removes the row matching the
    ''' key within the instance's DTB.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = _
        ConnectionManager.GetManager

            Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = <SqlText>DELETE velvatix_EAM_JOBMATERIAL WHERE DTB=@DTB AND JP_NUM = @JP_NUM AND JP_TASK = @JP_TASK AND ITEM_CODE = @ITEM_CODE</SqlText>.Value.Trim
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@JP_NUM", If(criteria._jpNum, String.Empty))
                cm.Parameters.AddWithValue("@JP_TASK", If(criteria._jpTask, String.Empty))
                cm.Parameters.AddWithValue("@ITEM_CODE", If(criteria._itemCode, String.Empty))

                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Runs after each data portal operation, fetch included. The ExecutionLocation check
        ' limits the invalidation to the server side, where the data was changed.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            JPMInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Answers from the cached JPMInfoList rather than the database, so the ID must be in the
    ''' "num:task:item" form.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Return JPMInfoList.ContainsID(ID, Nothing)
    End Function

    Public Shared Function KeyDuplicated(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pItemCode As String) As Boolean
        Dim myCmd As String

        ' Queries the database directly, filtered by the context's current DTB code. Values are
        ' embedded as literals, each passed through SqlQuote.
        myCmd = <SqlText>SELECT COUNT(*) FROM velvatix_EAM_JOBMATERIAL WHERE DTB='<%= SqlQuote(velvatixContext.CurrentBECode) %>' AND JP_NUM = '<%= SqlQuote(pJpNum) %>' AND JP_TASK = '<%= SqlQuote(pJpTask) %>' AND ITEM_CODE = '<%= SqlQuote(pItemCode) %>'</SqlText>.Value.Trim

        Return SQLCommander.GetScalarInteger(myCmd, "") > 0
    End Function

    Private Shared Function SqlQuote(ByVal value As String) As String
        ' Doubles single quotes so a value stays inside its SQL literal, e.g. O'Neil becomes
        ' O''Neil. Nothing becomes an empty literal.
        Return If(value, String.Empty).Replace("'", "''")
    End Function

#End Region

#Region "IGenPartObject"

    ''' <summary>
    ''' Generic clone entry point. It accepts the "num:task:item" key string and returns a new,
    ''' unsaved copy under that key.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Dim mc As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pJpNum, pJpTask, pItemCode As String

        pJpNum = mc(0).Value.Trim
        pJpTask = mc(1).Value.Trim
        pItemCode = mc(2).Value.Trim

        Return CloneJPM(pJpNum, pJpTask, pItemCode)
    End Function

    ''' <summary>
    ''' Generic fetch by the "num:task:item" key string.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return JPM.GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        ' Full type name, including namespace. myName below derives from it through Leaf.
        Return GetType(JPM).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return Leaf(GetType(JPM).ToString)
    End Function

    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return JPMInfoList.GetJPMInfoList
    End Function

#End Region

End Class

' A readonly Info version of the object above, it may 
' contains some extra info to be shown in the InfoGrid of the query page
<Serializable()> _
Partial Public Class JPMInfo
    Inherits ReadOnlyBase(Of JPMInfo)
    Implements IComparable, IInfo

#Region "Variables"
    ''' <summary>
    ''' Read-only row for lists. Fields are filled from a data reader through GetJPMInfo or, for the
    ''' key only, through EmptyJPMInfo.
    ''' </summary>
    Private _jpNum As String
    Private _jpTask As String
    Private _itemCode As String
    Private _location As String
    Private _quantity As New SmartFloat
    Private _directReq As String
    Private _vendor As String
    Private _jmDesc1 As String
    Private _jmDesc2 As String
    Private _jmDesc3 As String
    Private _jmValue1 As New SmartFloat
    Private _jmValue2 As New SmartFloat
    Private _jmValue3 As New SmartFloat

#End Region

#Region "Public Read Only Property "
    Public ReadOnly Property JpNum() As String
        Get
            Return _jpNum
        End Get
    End Property

    Public ReadOnly Property JpTask() As String
        Get
            Return _jpTask
        End Get
    End Property

    Public ReadOnly Property ItemCode() As String
        Get
            Return _itemCode
        End Get
    End Property

    Public ReadOnly Property Location() As String
        Get
            Return _location
        End Get
    End Property

    Public ReadOnly Property Quantity() As String
        Get
            Return _quantity.Text
        End Get
    End Property

    Public ReadOnly Property DirectReq() As Boolean
        Get
            ' The stored flag is exposed as a Boolean that is True only for "Y", in either case.
            Return _directReq.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property Vendor() As String
        Get
            Return _vendor
        End Get
    End Property

    Public ReadOnly Property JmDesc1() As String
        Get
            Return _jmDesc1
        End Get
    End Property

    Public ReadOnly Property JmDesc2() As String
        Get
            Return _jmDesc2
        End Get
    End Property

    Public ReadOnly Property JmDesc3() As String
        Get
            Return _jmDesc3
        End Get
    End Property

    Public ReadOnly Property JmValue1() As String
        Get
            Return _jmValue1.Text
        End Get
    End Property

    Public ReadOnly Property JmValue2() As String
        Get
            Return _jmValue2.Text
        End Get
    End Property

    Public ReadOnly Property JmValue3() As String
        Get
            Return _jmValue3.Text
        End Get
    End Property

#End Region

#Region "CSLA Methods "

    Protected Overrides Function GetIdValue() As Object
        ' Same "num:task:item" identity format as JPM, so IDs from either class compare and parse
        ' alike.
        Return String.Format("{0}:{1}:{2}", _
         _jpNum.Trim, _jpTask.Trim, _itemCode.Trim)
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim ids As String
        ids = IDObject.ToString

        Dim mc As MatchCollection = Regex.Matches(ids, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim pJpNum, pJpTask, pItemCode As String

        pJpNum = mc(0).Value.Trim
        pJpTask = mc(1).Value.Trim
        pItemCode = mc(2).Value.Trim

        ' Delegates to the three-part overload after splitting the ID as in JPM.
        Return CompareTo(pJpNum, pJpTask, pItemCode)
    End Function

    ''' <summary>
    ''' Unlike the JPM version, this overload trims both sides, so callers may pass untrimmed parts.
    ''' The order is job plan number, then task, then item code.
    ''' </summary>
    Public Function CompareTo(ByVal pJpNum As String, ByVal pJpTask As String, ByVal pItemCode As String) As Integer
        If _jpNum.Trim < pJpNum.Trim Then
            Return -1
        ElseIf _jpNum.Trim > pJpNum.Trim Then
            Return 1
        Else
            If _jpTask.Trim < pJpTask.Trim Then
                Return -1
            ElseIf _jpTask.Trim > pJpTask.Trim Then
                Return 1
            Else
                If _itemCode.Trim < pItemCode.Trim Then
                    Return -1
                ElseIf _itemCode.Trim > pItemCode.Trim Then
                    Return 1
                Else

                    Return 0
                End If
            End If
        End If

    End Function

    Public ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _itemCode
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            ' Combines job plan number and task with an underscore, e.g. "J100_T1".
            Return String.Format("{0}_{1}", _jpNum, _jpTask)
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IInfo.Description
        Get
            ' The description is looked up by item code in PB.IRInfoList; none is stored on this
            ' row.
            Return PB.IRInfoList.GetDescription(_itemCode)
        End Get
    End Property

#End Region

#Region "Shared Methods "

    Public Sub InvalidateCache()
        JPMInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetJPMInfo(ByVal dr As SafeDataReader) As JPMInfo
        Return New JPMInfo(dr)
    End Function

    ''' <summary>
    ''' Builds a row holding only the key parts. All other string fields stay Nothing and the
    ''' numeric fields keep their initial SmartFloat values.
    ''' </summary>
    Friend Shared Function EmptyJPMInfo(Optional ByVal pJpNum As String = "", Optional ByVal pJpTask As String = "", Optional ByVal pItemCode As String = "") As JPMInfo
        Dim info As New JPMInfo

        With info
            ._jpNum = pJpNum
            ._jpTask = pJpTask
            ._itemCode = pItemCode
        End With

        Return info
    End Function

#End Region

End Class

End Namespace
