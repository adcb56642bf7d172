' Keeps one barcode row as an editable CSLA business object, keyed by profile and bar code. Its
' table and stored procedure names carry a suffix taken from the current context when the object
' is built. The factories take either the two key parts or a combined "profile:barcode" ID, which
' is split by the same regex everywhere, and they reach the matching DataPortal_ routines through
' the data portal. Save checks that the object is dirty and savable, drops the BRCInfoList cache
' and hands off to the base save, which picks insert, update or delete. The cache is dropped again
' on the server afterwards, while LockMe writes the closed status straight to the table.
Imports System.Security
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.DataAccess.DataPortalExtensions

Namespace BarCode
<Serializable()> _
Public Class BRC
    Inherits BusinessBase(Of BRC)
    Implements Helper.IGenPartObject, IComparable
    Implements ILockable

    ''' <summary>
    ''' Shared by every instance, so inserts made through DataPortal_Insert run one at a time within
    ''' this process.
    ''' </summary>
    Private Shared _lockObj As New Object
#Region " Business Methods "
    ''' <summary>
    ''' Holds the table-name suffix captured from the current context in the constructor. Fetch,
    ''' insert, update, delete and LockMe all append it, so an object keeps addressing the table it
    ''' was built for even if the context changes later.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _profile As String = String.Empty
    Private _seqNumber As String = String.Empty
    Private _barCode As String = String.Empty
    Private _masterItem As String = String.Empty
    ''' <summary>
    ''' IssueDate and PrintDate are exposed as text. Fetch writes the stored integer columns into
    ''' Text, and insert sends them back through DBValue.
    ''' </summary>
    Private _issueDate As New Helper.SmartDate
    Private _createdBy As String = String.Empty
    Private _status As String = String.Empty
    Private _printDate As New Helper.SmartDate
    Private _updated As String = String.Empty

    ''' <summary>
    ''' Profile and BarCode together form the key. They are read-only here and are set only by
    ''' create, fetch or CloneBRC.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Profile() As String
        Get
            Return _profile
        End Get
    End Property

    Public Property SeqNumber() As String
        Get
            Return _seqNumber
        End Get
        Set(ByVal Value As String)
            ' Nothing is turned into an empty string, so the Equals check cannot fail on null and
            ' no change is raised for Nothing versus empty.
            If Value Is Nothing Then Value = String.Empty
            If Not _seqNumber.Equals(Value) Then
                _seqNumber = Value
                PropertyHasChanged("SeqNumber")
            End If
        End Set
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property BarCode() As String
        Get
            Return _barCode
        End Get

    End Property

    Public Property MasterItem() As String
        Get
            Return _masterItem
        End Get
        Set(ByVal Value As String)
            ' CanWriteProperty with True throws when the current user may not write this property,
            ' before any value is touched.
            CanWriteProperty("MasterItem", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _masterItem.Equals(Value) Then
                _masterItem = Value
                PropertyHasChanged("MasterItem")
            End If
        End Set
    End Property

    Public Property IssueDate() As String
        Get
            Return _issueDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("IssueDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _issueDate.Equals(Value) Then
                _issueDate.Text = Value
                PropertyHasChanged("IssueDate")
            End If
        End Set
    End Property

    Public Property CreatedBy() As String
        Get
            Return _createdBy
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("CreatedBy", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _createdBy.Equals(Value) Then
                _createdBy = Value
                PropertyHasChanged("CreatedBy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Status is set only by fetch, cleared by CloneBRC and set to CLOSED by LockMe.
    ''' </summary>
    Public ReadOnly Property Status() As String
        Get
            Return _status
        End Get

    End Property

    Public Property PrintDate() As String
        Get
            Return _printDate.Text
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("PrintDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _printDate.Equals(Value) Then
                _printDate.Text = Value
                PropertyHasChanged("PrintDate")
            End If
        End Set
    End Property


    Public ReadOnly Property Updated() As String
        Get
            Return _updated
        End Get

    End Property


    ''' <summary>
    ''' Builds the ID as "profile:barcode" from the trimmed parts, e.g. profile "P1 " and bar code
    ''' "B7" give "P1:B7". The methods that take an ID split this same form.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _profile.Trim, _barCode.Trim)
    End Function

    ''' <summary>
    ''' Accepts any object whose ToString has the "profile:barcode" form and orders by profile
    ''' first, then bar code, using VB string operators on trimmed values. With this object at
    ''' "P1:B7", "P1:B9" gives -1, "P0:Z" gives 1 and "P1:B7" gives 0.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim idS As String = IDObject.ToString
        ' Returns the text before the first colon, then each run of text after a colon, so "P1:B7"
        ' yields "P1" and "B7", and any third part is ignored. An ID with no colon yields a single
        ' match, so tks(1) throws.
        Dim tks As MatchCollection = Regex.Matches(idS, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim vProfile As String = tks(0).Value.Trim
        Dim vBarCode As String = tks(1).Value.Trim

        If _profile.Trim() < vProfile Then Return -1
        If _profile.Trim() > vProfile Then Return 1

        If _barCode.Trim() < vBarCode Then Return -1
        If _barCode.Trim() > vBarCode Then Return 1

        Return 0
    End Function

#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' AddSharedCommonRules runs before the base rules are added.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The constructor is private, so instances come from the shared factories or the data portal.
    ''' The suffix is read here, at construction.
    ''' </summary>
    Private Sub New()
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Returns an object with default values and an empty key, without going through the data
    ''' portal.
    ''' </summary>
    Public Shared Function BlankBRC() As BRC
        Return New BRC
    End Function

    ''' <summary>
    ''' An existing key is refused with a SecurityException carrying the resource "NOACCESS" text.
    ''' Otherwise the portal runs DataPortal_Create, which sets the key.
    ''' </summary>
    Public Shared Function NewBRC(ByVal pProfile As String, ByVal pBarCode As String) As BRC
        If KeyDuplicated(pProfile, pBarCode) Then
            Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("BRC")))
        End If

        Return DataPortal.Create(Of BRC)(New Criteria(pProfile, pBarCode))
    End Function

    ''' <summary>
    ''' Splits a "profile:barcode" ID as CompareTo does and creates the object from its parts.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As BRC
        Dim tks As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim vProfile As String = tks(0).Value.Trim
        Dim vBarCode As String = tks(1).Value.Trim
        Return NewBRC(vProfile, vBarCode)
    End Function

    ''' <summary>
    ''' If no row matches, the returned object keeps its default values and MarkOld is not called in
    ''' the fetch.
    ''' </summary>
    Public Shared Function GetBRC(ByVal pProfile As String, ByVal pBarCode As String) As BRC
        Return DataPortal.Fetch(Of BRC)(New Criteria(pProfile, pBarCode))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As BRC
        Dim tks As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim vProfile As String = tks(0).Value.Trim
        Dim vBarCode As String = tks(1).Value.Trim
        Return GetBRC(vProfile, vBarCode)
    End Function

    ''' <summary>
    ''' Deletes by key through the portal, without loading the object first.
    ''' </summary>
    Public Shared Sub DeleteBRC(ByVal pProfile As String, ByVal pBarCode As String)
        DataPortal.Delete(New Criteria(pProfile, pBarCode))
    End Sub

    ''' <summary>
    ''' The order of steps matters. The dirty and savable checks come first, then ApplyEdit commits
    ''' any pending edit level. The cache is dropped before the base Save, so later readers of
    ''' BRCInfoList re-read the table.
    ''' </summary>
    Public Overrides Function Save() As BRC

        If Not Me.IsDirty Then
            Throw New ValidationException(Helper.SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not Me.IsSavable Then
            Throw New ValidationException(String.Format(Helper.SatResourceProxy.ResStr("INVALID"), Helper.SatResourceProxy.ResStr("BRC")))
        Else
            ApplyEdit()
        End If

        'invalidate the cache of BRC Info before creating/updating/deleting an item to ensure the info list is re-read.
        BRCInfoList.InvalidateCache()


        Return MyBase.Save()

    End Function

    ''' <summary>
    ''' Copies this object, gives the copy the new key and an empty status, and marks it new so its
    ''' save goes to DataPortal_Insert rather than update. Rules are checked again for the copy.
    ''' </summary>
    Public Function CloneBRC(ByVal pProfile As String, ByVal pBarCode As String) As BRC
        Dim oBRC As BRC = MyBase.Clone()
        oBRC._profile = pProfile
        oBRC._barCode = pBarCode
        oBRC._status = String.Empty
        oBRC.MarkNew()
        oBRC.ValidationRules.CheckRules()
        oBRC.ApplyEdit()
        Return oBRC
    End Function

    ''' <summary>
    ''' Splits a "profile:barcode" ID and clones with its two parts.
    ''' </summary>
    Public Function CloneBRC(ByVal ID As String) As BRC
        Dim tks As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim vProfile As String = tks(0).Value.Trim
        Dim vBarCode As String = tks(1).Value.Trim
        Return Me.CloneBRC(vProfile, vBarCode)
    End Function

    ''' <summary>
    ''' Marked Serializable because it is passed through the data portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _profile As String = String.Empty
        Public _barCode As String = String.Empty
        Public Sub New(ByVal pProfile As String, ByVal pBarCode As String)
            _profile = pProfile
            _barCode = pBarCode
        End Sub

    End Class


    ''' <summary>
    ''' RunLocal keeps creation on the calling side. Nothing is read from the database: only the key
    ''' is set and the rules are checked.
    ''' </summary>
    <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _profile = criteria._profile
        _barCode = criteria._barCode
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Reads at most one row. The key is matched through parameters, and a Nothing key part is sent
    ''' as an empty string.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cm As ConnectionManager = ConnectionManager.GetManager
            Using com As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                With com
                    ' The XElement only concatenates text. Its Value joins the added pieces,
                    ' giving a table name of velvatix_BARCODE followed by _DTB.
                    Dim xsqlString As New XElement("SqlText")
                    xsqlString.Add("SELECT * FROM velvatix_BARCODE")
                    xsqlString.Add(_DTB)
                    xsqlString.Add(" WHERE [PROFILE]=@PROFILE AND BAR_CODE=@BAR_CODE ")
                    .CommandText = xsqlString.Value.Trim
                    .Parameters.AddWithValue("@PROFILE", If(criteria._profile, String.Empty))
                    .Parameters.AddWithValue("@BAR_CODE", If(criteria._barCode, String.Empty))
                End With
                Using dr As New SafeDataReader(com.ExecuteReader)
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)

        ' Char columns come back padded, so strings are TrimEnd-ed. The integer columns for
        ' sequence, dates and Updated become text by implicit conversion.
        _profile = dr.GetString("PROFILE").TrimEnd
        _barCode = dr.GetString("BAR_CODE").TrimEnd
        _masterItem = dr.GetString("MASTER_ITEM").TrimEnd
        _issueDate.Text = dr.GetInt32("ISSUE_DATE")
        _createdBy = dr.GetString("CREATED_BY").TrimEnd
        _status = dr.GetString("STATUS").TrimEnd
        _seqNumber = dr.GetInt32("SEQ_NUMBER")
        _printDate.Text = dr.GetInt32("PRINT_DATE")
        _updated = dr.GetInt32("UPDATED")
    End Sub

    ''' <summary>
    ''' Calls the insert-or-update procedure whose name is built from the suffix, e.g. suffix "X"
    ''' gives velvatix_BRCX_InsertUpdate.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cm As ConnectionManager = ConnectionManager.GetManager
                Using com As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                    com.CommandType = CommandType.StoredProcedure
                    com.CommandText = "velvatix_BRC" & _DTB & "_InsertUpdate"
                    AddInsertParameters(com)
                    com.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@PROFILE", _profile.Trim)
        cm.Parameters.AddWithValue("@BAR_CODE", _barCode.Trim)
        cm.Parameters.AddWithValue("@MASTER_ITEM", _masterItem.Trim)
        cm.Parameters.AddWithValue("@SEQ_NUMBER", _seqNumber.Trim)
        cm.Parameters.AddWithValue("@ISSUE_DATE", _issueDate.DBValue)
        cm.Parameters.AddWithValue("@CREATED_BY", velvatix.Helper.Context.velvatixContext.CurrentUserCode)
        cm.Parameters.AddWithValue("@STATUS", _status)
        cm.Parameters.AddWithValue("@PRINT_DATE", _printDate.DBValue)
        cm.Parameters.AddWithValue("@UPDATED", _updated.Trim)
    End Sub

    ''' <summary>
    ''' Calls the same procedure with the same parameter set as insert, but without the shared lock.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cm As ConnectionManager = ConnectionManager.GetManager
            Using com As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                com.CommandType = CommandType.StoredProcedure
                com.CommandText = "velvatix_BRC" & _DTB & "_InsertUpdate"
                AddInsertParameters(com)
                com.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub AddUpdateParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@PROFILE", _profile.Trim)
        cm.Parameters.AddWithValue("@BAR_CODE", _barCode.Trim)
        cm.Parameters.AddWithValue("@MASTER_ITEM", _masterItem.Trim)
        cm.Parameters.AddWithValue("@ISSUE_DATE", _issueDate.DBValue)
        cm.Parameters.AddWithValue("@CREATED_BY", _createdBy.TrimEnd)
        cm.Parameters.AddWithValue("@STATUS", _status)
        cm.Parameters.AddWithValue("@PRINT_DATE", _printDate.DBValue)
        cm.Parameters.AddWithValue("@UPDATED", _updated.Trim)
    End Sub

    ''' <summary>
    ''' Called by the base save for an object marked deleted, passing its current key.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_profile, _barCode))
    End Sub

    ''' <summary>
    ''' The key comes from the criteria, but the table suffix is this instance's _DTB.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cm As ConnectionManager = ConnectionManager.GetManager
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateSQLCommand()
                With cmd
                    Dim xsqlString As New XElement("SqlText")
                    xsqlString.Add("DELETE velvatix_BARCODE")
                    xsqlString.Add(_DTB)
                    xsqlString.Add(" WHERE PROFILE = @PROFILE AND BAR_CODE = @BAR_CODE")
                    .CommandText = xsqlString.Value.Trim
                    .Parameters.AddWithValue("@PROFILE", If(criteria._profile, String.Empty))
                    .Parameters.AddWithValue("@BAR_CODE", If(criteria._barCode, String.Empty))
                End With
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' On the server the cache is dropped after every portal operation. On the client, Save has
    ''' already dropped it before calling.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            'invalidate the cache of BRC InfoList after create/update/delete an item on the server
            BRCInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from the cached BRCInfoList rather than by querying the table; the info found is
    ''' discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim tmpKey As String = ID
        Dim info As BRCInfo = Nothing
        Return BRCInfoList.ContainsID(tmpKey, info)
    End Function

    ''' <summary>
    ''' Because this method is shared, the suffix comes from the context at call time. Single quotes
    ''' in the key parts are doubled before they go into the literals, and any count above zero
    ''' means the key exists.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pProfile As String, ByVal pBarCode As String) As Boolean
        Dim strSQL As String
        Dim xsqlString As New XElement("SqlText")
        xsqlString.Add("select count(*) FROM velvatix_BARCODE")
        xsqlString.Add(velvatix.Helper.Context.velvatixContext.CurrentBECode)
        xsqlString.Add(" WHERE [PROFILE] = '")
        xsqlString.Add(Replace(pProfile, "'", "''"))
        xsqlString.Add("' AND BAR_CODE ='")
        xsqlString.Add(Replace(pBarCode, "'", "''"))
        xsqlString.Add("'")
        strSQL = xsqlString.Value.Trim
        Return SQLCommander.GetScalarInteger(strSQL, "") > 0
    End Function


    ''' <summary>
    ''' Works the same as CloneBRC(ID), but returns Object for the IGenPartObject interface.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Dim tks As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim vProfile As String = tks(0).Value.Trim
        Dim vBarCode As String = tks(1).Value.Trim
        Return Me.CloneBRC(vProfile, vBarCode)
    End Function

    Public Overridable Function getBO1(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return BRC.GetBO(id)
    End Function


    Public Overridable Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(BRC).ToString
    End Function

    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(BRC).ToString.Leaf
    End Function

    ''' <summary>
    ''' Gives the interface the list of info objects this type is queried through.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return BRCInfoList.GetBRCInfoList
    End Function


#End Region

#Region " ILockable "

    ''' <summary>
    ''' Matches only the exact text "CLOSED", which is what LockMe writes.
    ''' </summary>
    Public Function isLocked() As Boolean Implements ILockable.isLocked
        Return _status.Equals("CLOSED")
    End Function

    Public Function isLockedBy() As String Implements ILockable.isLockedBy
        Return "SYSTEM"
    End Function

    Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return False
    End Function

    Public Function LockingMessage() As String Implements ILockable.LockingMessage
        Return SatResourceProxy.ResStr("This barcode is closed")
    End Function

    Public Function LockMe() As Boolean Implements ILockable.LockMe
        Me._status = "CLOSED"
        Dim cSQL As String
        Dim xsqlString As New XElement("SqlText")
        xsqlString.Add("UPDATE velvatix_BARCODE")
        xsqlString.Add(_DTB)
        xsqlString.Add(" SET STATUS='CLOSED' WHERE [PROFILE] = '")
        xsqlString.Add(Replace(Me._profile, "'", "''"))
        xsqlString.Add("' AND BAR_CODE ='")
        xsqlString.Add(Replace(Me._barCode, "'", "''"))
        xsqlString.Add("'; SELECT @@ROWCOUNT")
        cSQL = xsqlString.Value.Trim
        Return velvatix.Helper.SQLCommander.GetScalarInteger(cSQL, "") > 0
    End Function

    Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
    End Function

#End Region

End Class
End Namespace
