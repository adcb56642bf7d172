' Represents one location row as an editable CSLA business object. Its properties hold the row's
' columns, its validation rules check required fields, patterns, lookup codes and the parent link,
' and its data portal methods read, write and delete the velvatix_LOCATION row. Objects come from
' the shared factories, are edited through setters that mark them dirty and re-run rules, and are
' persisted by Save, which sends both inserts and updates to one stored procedure. Save, DeleteLOC
' and the server-side completion hook invalidate the shared LOCInfoList cache, which Exists and
' the parent check read. The IGenPartObject members let generic screens fetch, clone and list
' locations through the interface.
Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.EAM
Namespace EAM
<Serializable()> _
Partial Public Class LOC
    Inherits BusinessBase(Of LOC)
    Implements velvatix.Helper.IGenPartObject, IComparable
#Region " Business Properties and Methods "
    Private _DTB As String
    Private Const _SUNTB As String = ""
    Private _location As String = String.Empty
    ''' <summary>
    ''' Marks the property as the primary key and not an identity column for data-binding tools. The
    ''' value is set only by DataPortal_Create, FetchObject and CloneLOC, so a key cannot be changed
    ''' through the property.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Location() As String
        Get
            Return _location
        End Get
    End Property
    Private _descriptn As String = String.Empty
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' Passing True makes CSLA throw instead of returning False when the user may not write
            ' this property. The same pattern repeats in every setter below.
            CanWriteProperty("Descriptn", True)
            ' Nothing is stored as an empty string, so the Equals call and the .Trim calls used
            ' when saving never see a null.
            If value Is Nothing Then value = String.Empty
            ' PropertyHasChanged runs only on a real change, because it marks the object dirty and
            ' re-runs this property's rules. Assigning the same text leaves IsDirty untouched, so
            ' Save would still reject the object.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return _descriptn.ToUnicode
        End Get
    End Property
    Private _lookup As String = String.Empty
    Public Property Lookup() As String
        Get
            Return _lookup
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lookup", True)
            If value Is Nothing Then value = String.Empty
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property
    Private _parentLocation As String = String.Empty
    Public Property ParentLocation() As String
        Get
            Return _parentLocation
        End Get
        Set(ByVal value As String)
            ' A changed parent re-runs ParentValidator through PropertyHasChanged. That check
            ' touches the location cache, so this setter is costlier than the others.
            CanWriteProperty("ParentLocation", True)
            If value Is Nothing Then value = String.Empty
            If Not _parentLocation.Equals(value) Then
                _parentLocation = value
                PropertyHasChanged("ParentLocation")
            End If
        End Set
    End Property
    Private _children As Boolean
    Public Property Children() As Boolean
        Get
            Return _children
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("Children", True)
            If Not _children.Equals(value) Then
                _children = value
                PropertyHasChanged("Children")
            End If
        End Set
    End Property
    Private _locType As String = String.Empty
    Public Property LocType() As String
        Get
            Return _locType
        End Get
        Set(ByVal value As String)
            ' A change here re-checks the LOC_TYPE lookup rule added in AddBusinessRules, unless
            ' the field is remapped through CATMAP.
            CanWriteProperty("LocType", True)
            If value Is Nothing Then value = String.Empty
            If Not _locType.Equals(value) Then
                _locType = value
                PropertyHasChanged("LocType")
            End If
        End Set
    End Property
    Private _status As String = String.Empty
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            ' A change here re-checks the LOC_STATUS lookup rule added in AddBusinessRules, unless
            ' the field is remapped through CATMAP.
            CanWriteProperty("Status", True)
            If value Is Nothing Then value = String.Empty
            If Not _status.Equals(value) Then
                _status = value
                PropertyHasChanged("Status")
            End If
        End Set
    End Property
    Private _glAcc As String = String.Empty
    Public Property GlAcc() As String
        Get
            Return _glAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("GlAcc", True)
            If value Is Nothing Then value = String.Empty
            If Not _glAcc.Equals(value) Then
                _glAcc = value
                PropertyHasChanged("GlAcc")
            End If
        End Set
    End Property
    Private _purchAcc As String = String.Empty
    Public Property PurchAcc() As String
        Get
            Return _purchAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PurchAcc", True)
            If value Is Nothing Then value = String.Empty
            If Not _purchAcc.Equals(value) Then
                _purchAcc = value
                PropertyHasChanged("PurchAcc")
            End If
        End Set
    End Property
    Private _invoiceAcc As String = String.Empty
    Public Property InvoiceAcc() As String
        Get
            Return _invoiceAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("InvoiceAcc", True)
            If value Is Nothing Then value = String.Empty
            If Not _invoiceAcc.Equals(value) Then
                _invoiceAcc = value
                PropertyHasChanged("InvoiceAcc")
            End If
        End Set
    End Property
    Private _receiptAcc As String = String.Empty
    Public Property ReceiptAcc() As String
        Get
            Return _receiptAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ReceiptAcc", True)
            If value Is Nothing Then value = String.Empty
            If Not _receiptAcc.Equals(value) Then
                _receiptAcc = value
                PropertyHasChanged("ReceiptAcc")
            End If
        End Set
    End Property
    Private _costAdjAcc As String = String.Empty
    Public Property CostAdjAcc() As String
        Get
            Return _costAdjAcc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CostAdjAcc", True)
            If value Is Nothing Then value = String.Empty
            If Not _costAdjAcc.Equals(value) Then
                _costAdjAcc = value
                PropertyHasChanged("CostAdjAcc")
            End If
        End Set
    End Property
    Private _lo0 As String = String.Empty
    Public Property Lo0() As String
        Get
            Return _lo0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo0", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo0.Equals(value) Then
                _lo0 = value
                PropertyHasChanged("Lo0")
            End If
        End Set
    End Property
    Private _lo1 As String = String.Empty
    Public Property Lo1() As String
        Get
            Return _lo1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo1", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo1.Equals(value) Then
                _lo1 = value
                PropertyHasChanged("Lo1")
            End If
        End Set
    End Property
    Private _lo2 As String = String.Empty
    Public Property Lo2() As String
        Get
            Return _lo2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo2", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo2.Equals(value) Then
                _lo2 = value
                PropertyHasChanged("Lo2")
            End If
        End Set
    End Property
    Private _lo3 As String = String.Empty
    Public Property Lo3() As String
        Get
            Return _lo3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo3", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo3.Equals(value) Then
                _lo3 = value
                PropertyHasChanged("Lo3")
            End If
        End Set
    End Property
    Private _lo4 As String = String.Empty
    Public Property Lo4() As String
        Get
            Return _lo4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo4", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo4.Equals(value) Then
                _lo4 = value
                PropertyHasChanged("Lo4")
            End If
        End Set
    End Property
    Private _lo5 As String = String.Empty
    Public Property Lo5() As String
        Get
            Return _lo5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo5", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo5.Equals(value) Then
                _lo5 = value
                PropertyHasChanged("Lo5")
            End If
        End Set
    End Property
    Private _lo6 As String = String.Empty
    Public Property Lo6() As String
        Get
            Return _lo6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo6", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo6.Equals(value) Then
                _lo6 = value
                PropertyHasChanged("Lo6")
            End If
        End Set
    End Property
    Private _lo7 As String = String.Empty
    Public Property Lo7() As String
        Get
            Return _lo7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo7", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo7.Equals(value) Then
                _lo7 = value
                PropertyHasChanged("Lo7")
            End If
        End Set
    End Property
    Private _lo8 As String = String.Empty
    Public Property Lo8() As String
        Get
            Return _lo8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo8", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo8.Equals(value) Then
                _lo8 = value
                PropertyHasChanged("Lo8")
            End If
        End Set
    End Property
    Private _lo9 As String = String.Empty
    Public Property Lo9() As String
        Get
            Return _lo9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lo9", True)
            If value Is Nothing Then value = String.Empty
            If Not _lo9.Equals(value) Then
                _lo9 = value
                PropertyHasChanged("Lo9")
            End If
        End Set
    End Property
    Private _notes As String = String.Empty
    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Notes", True)
            If value Is Nothing Then value = String.Empty
            If Not _notes.Equals(value) Then
                _notes = value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property
    Private _entryBy As String = String.Empty
    ''' <summary>
    ''' The audit fields are read-only here. They are filled by FetchObject and written by
    ''' AddInsertParameters, which decides their values from IsNew.
    ''' </summary>
    Public ReadOnly Property EntryBy() As String
        Get
            Return _entryBy
        End Get
    End Property
    Private _entryDate As velvatix.Helper.SmartDate
    Public ReadOnly Property EntryDate() As String
        Get
            Return _entryDate.Text
        End Get
    End Property
    Private _updateBy As String = String.Empty
    Public ReadOnly Property UpdateBy() As String
        Get
            Return _updateBy
        End Get
    End Property
    Private _updateDate As velvatix.Helper.SmartDate
    Public ReadOnly Property UpdateDate() As String
        Get
            Return _updateDate.Text
        End Get
    End Property

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' CSLA uses this key for the object's identity, for example in equality and hashing, so two
    ''' LOC objects with the same location code are treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _location

    End Function
    ''' <summary>
    ''' Compares trimmed codes with VB string operators, whose binary or text mode follows Option
    ''' Compare. For example, key " A1 " against "A2 " compares "A1" with "A2" and returns -1. The
    ''' argument's ToString is used, so a plain code string works, and a Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim objCode As String = IDObject.ToString
        Dim trimCode As String = objCode.Trim
        If _location.Trim < trimCode Then
            Return -1
        ElseIf _location.Trim > trimCode Then
            Return 1
        Else
            Return 0
        End If
    End Function
    Public Function GetMyEquipment() As EQUInfoList
        ' Returns the equipment list filtered by this location's key. The list is built fresh on
        ' each call and is not held by the object.
        Return EQUInfoList.GetEQUInfoListByLocation(_location)
    End Function
    ''' <summary>
    ''' The rule passes when no parent is set. Otherwise the parent must exist in the cached
    ''' location list and must not sit below this location, which would make a cycle. Example: if A
    ''' is the parent of B, setting A's parent to B fails, because B's ancestor list contains A.
    ''' </summary>
    Private Shared Function ParentValidator(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim obj As LOC = DirectCast(Target, LOC)
        If String.IsNullOrEmpty(obj.ParentLocation) Then Return True
        Dim trgPL As String = obj.ParentLocation
        Dim tmp As LOCInfo = Nothing
        ' The existence check runs before the cache is invalidated. A parent missing from the list
        ' gets the NOSUCHITEM message, formatted with the object name and the code entered.
        If Not LOCInfoList.ContainsCode(trgPL, tmp) Then
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("LOC"), obj.ParentLocation)
            Return False
        End If
        ' kiem tra ParentLocation khong duoc la ancestor cua LOCATION
        LOCInfoList.InvalidateCache()
        ' The cache is invalidated between the existence check and this lookup. The parent's
        ' ancestor list is then read as the list is reloaded, not from the copy ContainsCode used.
        Dim subOrg As LOCInfo = LOCInfoList.GetLOCInfo(obj.ParentLocation)
        Dim ancestorLocation As List(Of String) = subOrg.GetMyAncestor(False)
        If ancestorLocation.Contains(obj.Location) Then
            e.Description = String.Format(SatResourceProxy.ResStr("Location {0} can not be the parent of {1}. It's already one of {1} descendant"), obj.ParentLocation, obj.Location)
            Return False
        End If
        Return True

    End Function
    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf ParentValidator, "ParentLocation")
    End Sub
    ''' <summary>
    ''' Rules are built per field from the class schema. Required fields get priority 0 and regex
    ''' fields priority 1, and CSLA runs lower priority numbers first. Fields remapped through
    ''' CATMAP get a live-code check at priority 2; otherwise only the type and status fields get a
    ''' system-lookup rule.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each fld As velvatix.BO.BusinessRules.ClassField In ClassSchema(Of LOC)._fieldList
            If fld.Required Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, fld.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, New Csla.Validation.CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            End If
            'Deal with CATMAP - Remap value of UI to value of Single Entity
            Dim catmap As CATMAPInfo = Nothing
            If CATMAPInfoList.ContainsCode(fld.FieldName, catmap) Then
                Me.ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            Else
                ' The switch is on the private field id, while every rule is bound to the public
                ' FieldName, so each schema entry must carry both names consistently.
                Select Case fld.FieldID
                    Case "_locType"
                        Me.ValidationRules.AddRule(Of LOC, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of LOC, AnalRuleArg), New AnalRuleArg(fld.FieldName, "LOC_TYPE"))
                    Case "_status"
                        Me.ValidationRules.AddRule(Of LOC, AnalRuleArg)(AddressOf LOOKUPInfoList.ContainsSysCode(Of LOC, AnalRuleArg), New AnalRuleArg(fld.FieldName, "LOC_STATUS"))
                End Select
            End If
        Next
        ' The base rules are added last, after all the schema-driven ones.
        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Returns a bare object without the data portal. It has no key, and its rules have not been
    ''' run.
    ''' </summary>
    Public Shared Function BlankLOC() As LOC
        Return New LOC()
    End Function
    ''' <summary>
    ''' Asks the database whether the key is already taken, and throws a SecurityException with the
    ''' NOACCESS message when it is. Otherwise DataPortal_Create runs locally, stores the key and
    ''' checks all rules, so a new object starts with its broken rules already known.
    ''' </summary>
    Public Shared Function NewLOC(ByVal pLocation As String) As LOC
        If KeyDuplicated(pLocation) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("LOC")))
        Else
            Return DataPortal.Create(Of LOC)(New Criteria(pLocation))
        End If
    End Function
    Public Shared Function NewBO(ByVal ID As String) As LOC
        ' Trimming means " L1 " and "L1" create the same key. A Nothing ID throws here before any
        ' lookup.
        Dim trimID As String = ID.Trim
        Return NewLOC(trimID)
    End Function
    Public Shared Function GetLOC(ByVal pLocation As String) As LOC
        ' When no row matches, FetchObject and MarkOld are skipped. The returned object stays new
        ' with an empty Location, so callers must check IsNew or Location rather than expect an
        ' exception.
        Return DataPortal.Fetch(Of LOC)(New Criteria(pLocation))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As LOC
        Dim trimID As String = ID.Trim
        Return GetLOC(trimID)
    End Function
    ''' <summary>
    ''' Deletes immediately by key without loading the object, then invalidates the client's cache.
    ''' The server-side hook below covers a remote data portal.
    ''' </summary>
    Public Shared Sub DeleteLOC(ByVal pLocation As String)
        DataPortal.Delete(New Criteria(pLocation))
        LOCInfoList.InvalidateCache()
    End Sub
  
    ''' <summary>
    ''' Rejects an unchanged object with NOTDIRTY and an invalid or busy one with INVALID before any
    ''' database work. ApplyEdit commits pending undo levels, because CSLA refuses to save an object
    ''' that is still being edited. Callers must use the returned object, since the base Save may
    ''' hand back a new instance.
    ''' </summary>
    Public Overloads Overrides Function Save() As LOC
        If Not Me.IsDirty Then
            Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not Me.IsSavable Then
            Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("LOC")))
        End If

        ApplyEdit()
        LOCInfoList.InvalidateCache()
        Return MyBase.Save
    End Function
    Public Function CloneLOC(ByVal ID As String) As LOC
        ' The base Clone is a deep copy, so every field, including the audit values, comes from
        ' this object.
        Dim retval As LOC = MyBase.Clone()
        Dim trimID As String = ID.Trim
        retval._location = trimID
        ' MarkNew makes Save take the IsNew branch of AddInsertParameters. The copied entry user
        ' and date are therefore replaced by the current user and time.
        retval.MarkNew()
        ' Rules are re-checked because the key changed, and the parent check compares the parent's
        ' ancestors against the new Location.
        retval.ValidationRules.CheckRules()
        retval.ApplyEdit()
        Return retval
    End Function
#End Region

#Region " Data Access "
    ''' <summary>
    ''' Carries the key across the data portal, so it must stay serializable for a remote portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        Public _location As String = String.Empty
        Public Sub New(ByVal pLocation As String)
            _location = pLocation
        End Sub
    End Class
    ''' <summary>
    ''' Create new instance of Business Object
    ''' </summary>
    ''' <param name="criteria">criteria holding the key</param>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        ' Runs locally with no database access. Only the key is set, and every other field keeps
        ' its default.
        _location = criteria._location
        ValidationRules.CheckRules()
    End Sub
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandText = "SELECT * FROM velvatix_LOCATION WHERE DTB=@DTB AND LOCATION=@LOCATION"
                ' A Nothing value is sent as an empty string, because AddWithValue with Nothing
                ' would leave the parameter without a value.
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@LOCATION", If(criteria._location, String.Empty))
                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' At most one row is read. The DTB and LOCATION pair is treated as unique, and
                    ' extra rows would be ignored.
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Each text column is trimmed so that padded database values compare cleanly with trimmed keys
    ''' and codes. SafeDataReader returns empty strings, False or a minimum date for database nulls
    ''' instead of throwing. The column names must match the SELECT * result exactly.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _location = dr.GetString("LOCATION").Trim
        _descriptn = dr.GetString("DESCRIPTN").Trim
        _lookup = dr.GetString("LOOKUP").Trim
        _parentLocation = dr.GetString("PARENT_LOCATION").Trim
        _children = dr.GetBoolean("CHILDREN")
        _locType = dr.GetString("LOC_TYPE").Trim
        _status = dr.GetString("STATUS").Trim
        _glAcc = dr.GetString("GL_ACC").Trim
        _purchAcc = dr.GetString("PURCH_ACC").Trim
        _invoiceAcc = dr.GetString("INVOICE_ACC").Trim
        _receiptAcc = dr.GetString("RECEIPT_ACC").Trim
        _costAdjAcc = dr.GetString("COST_ADJ_ACC").Trim
        _lo0 = dr.GetString("LO0").Trim
        _lo1 = dr.GetString("LO1").Trim
        _lo2 = dr.GetString("LO2").Trim
        _lo3 = dr.GetString("LO3").Trim
        _lo4 = dr.GetString("LO4").Trim
        _lo5 = dr.GetString("LO5").Trim
        _lo6 = dr.GetString("LO6").Trim
        _lo7 = dr.GetString("LO7").Trim
        _lo8 = dr.GetString("LO8").Trim
        _lo9 = dr.GetString("LO9").Trim
        _notes = dr.GetString("NOTES").Trim
        _entryBy = dr.GetString("ENTRY_BY").Trim
        _entryDate.Date = dr.GetDateTime("ENTRY_DATE")
        _updateBy = dr.GetString("UPDATE_BY").Trim
        _updateDate.Date = dr.GetDateTime("UPDATE_DATE")
    End Sub
    ''' <summary>
    ''' Inserts and updates both go to one stored procedure. DataPortal_Update simply calls this
    ''' method, so the procedure must decide between insert and update from the key.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "velvatix_LOC_InsertUpdate"
                AddInsertParameters(cm)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Every text value is trimmed before it is sent, matching the trimming done in FetchObject.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup.Trim)
        cm.Parameters.AddWithValue("@PARENT_LOCATION", _parentLocation.Trim)
        cm.Parameters.AddWithValue("@CHILDREN", _children)
        cm.Parameters.AddWithValue("@LOC_TYPE", _locType.Trim)
        cm.Parameters.AddWithValue("@STATUS", _status.Trim)
        cm.Parameters.AddWithValue("@GL_ACC", _glAcc.Trim)
        cm.Parameters.AddWithValue("@PURCH_ACC", _purchAcc.Trim)
        cm.Parameters.AddWithValue("@INVOICE_ACC", _invoiceAcc.Trim)
        cm.Parameters.AddWithValue("@RECEIPT_ACC", _receiptAcc.Trim)
        cm.Parameters.AddWithValue("@COST_ADJ_ACC", _costAdjAcc.Trim)
        cm.Parameters.AddWithValue("@LO0", _lo0.Trim)
        cm.Parameters.AddWithValue("@LO1", _lo1.Trim)
        cm.Parameters.AddWithValue("@LO2", _lo2.Trim)
        cm.Parameters.AddWithValue("@LO3", _lo3.Trim)
        cm.Parameters.AddWithValue("@LO4", _lo4.Trim)
        cm.Parameters.AddWithValue("@LO5", _lo5.Trim)
        cm.Parameters.AddWithValue("@LO6", _lo6.Trim)
        cm.Parameters.AddWithValue("@LO7", _lo7.Trim)
        cm.Parameters.AddWithValue("@LO8", _lo8.Trim)
        cm.Parameters.AddWithValue("@LO9", _lo9.Trim)
        cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
        ' A new row takes the current user and the current time for both entry and update. An
        ' existing row keeps its original entry user and date and refreshes only the update pair.
        ' Now is read separately for each field, so ENTRY_DATE and UPDATE_DATE can differ by a few
        ' ticks.
        If Me.IsNew Then
            cm.Parameters.AddWithValue("@ENTRY_BY", Context.velvatixContext.CurrentUserCode)
            cm.Parameters.AddWithValue("@ENTRY_DATE", Now)
            cm.Parameters.AddWithValue("@UPDATE_BY", Context.velvatixContext.CurrentUserCode)
            cm.Parameters.AddWithValue("@UPDATE_DATE", Now)
        Else
            cm.Parameters.AddWithValue("@ENTRY_BY", _entryBy)
            cm.Parameters.AddWithValue("@ENTRY_DATE", _entryDate.Date)
            cm.Parameters.AddWithValue("@UPDATE_BY", Context.velvatixContext.CurrentUserCode)
            cm.Parameters.AddWithValue("@UPDATE_DATE", Now)
        End If

    End Sub
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub
    ''' <summary>
    ''' An object marked for deletion and then saved reaches here. It builds criteria from its own
    ''' key so that it shares the delete path used by DeleteLOC.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_location))
    End Sub
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = cn.Connection.CreateSQLCommand
                ' Deletes by DTB and key with no check for child locations or linked equipment.
                cm.CommandText = "DELETE velvatix_LOCATION WHERE DTB=@DTB AND LOCATION=@LOCATION"
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@LOCATION", If(criteria._location, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Runs after every data portal call. Cache invalidation happens here only when the call ran on
    ''' a remote server, because with a local portal the client-side invalidation in Save and
    ''' DeleteLOC already covers it.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then LOCInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Answers from the cached location list, so a row added elsewhere may not show until the cache
    ''' is invalidated. KeyDuplicated goes to the database instead.
    ''' </summary>
    Public Shared Function Exists(ByVal pLocation As String) As Boolean
        Dim tmp As LOCInfo = Nothing
        Return LOCInfoList.ContainsCode(pLocation, tmp)
    End Function
    ''' <summary>
    ''' Counts matching rows straight from the database, scoped by the current context code. The
    ''' XElement Value joins the text pieces into one SQL string. Single quotes in the key are
    ''' doubled, so O'Hare becomes 'O''Hare'. A Nothing key is treated as empty.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pLocation As String) As Boolean
        Dim cmdTxt As String
        Dim cleanTxt As String = New XElement("SqlText",
                                           New XString("SELECT COUNT(*) FROM velvatix_LOCATION WHERE DTB='"),
                                           New XString(Context.velvatixContext.CurrentBECode),
                                           New XString("' AND LOCATION='"),
                                           New XString(If(pLocation, String.Empty).Replace("'", "''")),
                                           New XString("'")).Value.Trim
        cmdTxt = cleanTxt
        Return SQLCommander.GetScalarInteger(cmdTxt, "") > 0
    End Function
#End Region

    ''' <summary>
    ''' Routes the interface clone to CloneLOC, which trims the new id and marks the copy as new.
    ''' </summary>
    Public Overloads Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return CloneLOC(newId)
    End Function

    Public Overloads Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' The interface fetch goes through getBO1 and GetBO, so the id is trimmed and a missing row
    ''' returns a new, empty object.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Location screens offer the standard reference command set.
    ''' </summary>
    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return velvatix.Helper.Action.StandardReferenceCommands
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(LOC).ToString
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(LOC).ToString.Leaf
    End Function
    ''' <summary>
    ''' Generic list screens get the cached location list, which reflects changes only after the
    ''' cache is invalidated.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return LOCInfoList.GetLOCInfoList()
    End Function
End Class
End Namespace
