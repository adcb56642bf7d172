' Edits one location record stored as a row of the SSRFMSC table. The row is identified by the
' current business-entity code (_DTB), the table tag "LOC" and the location code held in
' KEY_FIELDS. Most attributes are packed into the single SUN_DATA string, which ClassSchema(Of LO)
' unpacks field by field when fetching through the LINQ data context and packs again when writing
' through a stored procedure. Instances come from the shared factory methods or CloneLO; the
' factories route through the CSLA data portal to the DataPortal_ methods. Validation checks the
' parent hierarchy against LOInfoList, account codes against CAInfoList, and required and pattern
' rules taken from the schema; Save and DeleteLO clear the LOInfoList cache so lists and later
' hierarchy checks see the change.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.LA
Imports System.Linq

Namespace PB
<Serializable()> _
Public Class LO
    Inherits BusinessBase(Of LO)
    Implements IGenPartObject

    ''' <summary>
    ''' Table tag written to SUN_TB and used as a filter in every fetch and delete, so location rows
    ''' are kept apart from rows with other tags in the same table.
    ''' </summary>
    Friend Const _SUNTB As String = "LOC"
    ''' <summary>
    ''' Business-entity code read from velvatixContext when the object is constructed; it scopes
    ''' fetch, insert and delete to that entity's rows, and a clone keeps the source object's value.
    ''' </summary>
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Key of the record; callers can only read it, and it is set only by DataPortal_Create,
    ''' DataPortal_Fetch or CloneLO.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LocationCode() As String
        Get
            CanReadProperty("LocationCode", True)
            Return _locationCode
        End Get
    End Property
    Private _locationCode As String = String.Empty

    Public ReadOnly Property Updated() As String
        Get
            CanReadProperty("Updated", True)
            ' Returned as SmartDate text; Fetch fills it from the UPDATED column, but each insert
            ' or update stamps today's date rather than writing this value back.
            Return _updated.Text
        End Get

    End Property
    Private _updated As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate()

    Public Property Descriptn() As String
        Get
            CanReadProperty("Descriptn", True)
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            ' A Nothing value is stored as empty so the Equals call and the later packing into
            ' SUN_DATA never see a null; PropertyHasChanged fires only when the value really
            ' differs, so assigning the same value neither marks the object dirty nor re-runs its
            ' rules.
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property
    Private _descriptn As String = String.Empty

    Public Property AllowNegativeQty() As String
        Get
            CanReadProperty("AllowNegativeQty", True)
            Return _allowNegativeQty
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AllowNegativeQty", True)
            If value Is Nothing Then value = String.Empty
            If Not _allowNegativeQty.Equals(value) Then
                _allowNegativeQty = value
                PropertyHasChanged("AllowNegativeQty")
            End If
        End Set
    End Property
    Private _allowNegativeQty As String = String.Empty

    Public Property SuppressStockTaking() As String
        Get
            CanReadProperty("SuppressStockTaking", True)
            Return _suppressStockTaking
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SuppressStockTaking", True)
            If value Is Nothing Then value = String.Empty
            If Not _suppressStockTaking.Equals(value) Then
                _suppressStockTaking = value
                PropertyHasChanged("SuppressStockTaking")
            End If
        End Set
    End Property
    Private _suppressStockTaking As String = String.Empty

    Private _data As String = String.Empty
    Public Property ParentLocationCode() As String
        Get
            Return _parentLocationCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ParentLocationCode", True)
            ' A change here re-runs both rules attached to ParentLocationCode: the hierarchy check
            ' and the existence check in LOInfoList.
            If value Is Nothing Then value = String.Empty
            If Not _parentLocationCode.Equals(value) Then
                _parentLocationCode = value
                PropertyHasChanged("ParentLocationCode")
            End If
        End Set
    End Property
    Private _parentLocationCode As String = String.Empty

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
    Private _glAcc As String = String.Empty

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
    Private _receiptAcc As String = String.Empty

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
    Private _purchAcc As String = String.Empty

    Public Property Suspend() As String
        Get
            Return _suspend
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Suspend", True)
            If value Is Nothing Then value = String.Empty
            If Not _suspend.Equals(value) Then
                _suspend = value
                PropertyHasChanged("Suspend")
            End If
        End Set
    End Property
    Private _suspend As String = String.Empty

    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Dag", True)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property
    Private _dag As String = String.Empty

#Region " Validation Rules "

    ''' <summary>
    ''' The location code is the identity CSLA uses for this object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _locationCode
    End Function

    ''' <summary>
    ''' Rejects a parent that would create a cycle. Example: if B already has parent A, setting A's
    ''' parent to B fails because A's descendants are A, B and everything under B; setting A's
    ''' parent to A fails the first test.
    ''' </summary>
    Private Shared Function LocationHierarchyCheck(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim tar As LO = CType(target, LO)
        If tar.ParentLocationCode = tar.LocationCode Then
            e.Description = ResStr("Parent location should not be the same as location code")
            Return False
        ElseIf tar.GetMyDecendants().Contains(tar.ParentLocationCode) Then
            e.Description = ResStr("Parent location should not be one of children")
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Collects this location's code plus the code of every location below it, recursing through
    ''' LOInfo.GetMyDecendants over LOInfoList.GetLOInfoList_Full, so the result follows the entries
    ''' in that list and not unsaved edits on other objects.
    ''' </summary>
    Private Function GetMyDecendants() As List(Of String)
        Dim result As New List(Of String)
        ' Putting the own code in the list lets the Contains test also catch a parent equal to
        ' this location.
        result.Add(LocationCode)
        For Each loitm As LOInfo In LOInfoList.GetLOInfoList_Full()
            If loitm.ParentLocationCode = LocationCode Then
                For Each i As LOInfo In loitm.GetMyDecendants()
                    result.Add(i.LocationCode)
                Next
            End If
        Next
        Return result
    End Function

    Private Sub AddSharedCommonRules()
        ValidationRules.AddRule(AddressOf LocationHierarchyCheck, "ParentLocationCode")

        ' Each of the three account codes must pass CAInfoList.ContainsLiveCode, and the parent
        ' code must be found by LOInfoList.ContainsCode.
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "GlAcc")
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "PurchAcc")
        ValidationRules.AddRule(AddressOf CAInfoList.ContainsLiveCode, "ReceiptAcc")
        ValidationRules.AddRule(AddressOf LOInfoList.ContainsCode, "ParentLocationCode")


        ' Required and pattern rules come from the field list in ClassSchema(Of LO): a field
        ' marked Required gets StringRequired, and a non-empty RegexPattern adds a RegExMatch rule
        ' on the same field name.
        For Each clsf As ClassField In ClassSchema(Of LO)._fieldList
            If clsf.Required Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, clsf.FieldName)
            End If
            If Not String.IsNullOrEmpty(clsf.RegexPattern) Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(clsf.FieldName, clsf.RegexPattern))
            End If
        Next
    End Sub
    Protected Overrides Sub AddBusinessRules()

        ' Location rules are registered before the base class adds its own.
        AddSharedCommonRules()
        MyBase.AddBusinessRules()

    End Sub

    Protected Overrides Sub AddAuthorizationRules()

    End Sub

#End Region

#Region " Factory Methods "


    ''' <summary>
    ''' Private so callers must use the factory methods; the data portal also builds objects through
    ''' it, so _DTB is read from the context each time an object is built.
    ''' </summary>
    Private Sub New()
        ' private to force use of factory methods 
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub


    ''' <summary>
    ''' Built directly, without the data portal, so no location code is set and no rules have been
    ''' checked.
    ''' </summary>
    Public Shared Function BlankLO() As Object
        Return New LO()
    End Function

    ''' <summary>
    ''' Creation runs locally through DataPortal_Create, which only assigns the code and checks
    ''' rules; nothing is read from the database.
    ''' </summary>
    Public Shared Function NewLO(ByVal locationCode As String) As LO
        Return DataPortal.Create(Of LO)(New Criteria(locationCode))
    End Function
    Public Shared Function NewBO(ByVal ID As String) As LO
        Return NewLO(ID)
    End Function
    ''' <summary>
    ''' An unknown code does not raise an error: DataPortal_Fetch finds no row and the object keeps
    ''' empty fields.
    ''' </summary>
    Public Shared Function GetLO(ByVal locationCode As String) As LO
        Return DataPortal.Fetch(Of LO)(New Criteria(locationCode))
    End Function
    Public Shared Function GetBO(ByVal ID As String) As LO
        Return GetLO(ID)
    End Function

    ''' <summary>
    ''' Deletes by key without loading the object, then clears the LOInfoList cache.
    ''' </summary>
    Public Shared Sub DeleteLO(ByVal locationCode As String)
        DataPortal.Delete(New Criteria(locationCode))
        LOInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' An unchanged object or one with broken rules is rejected with a ValidationException, the
    ''' second carrying the broken-rule text; ApplyEdit commits open edit levels first. Callers must
    ''' use the returned object, and because an exception skips the line below, the cache is cleared
    ''' only after a successful save.
    ''' </summary>
    Public Overrides Function Save() As LO
        If Not IsDirty Then Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(Me.BrokenRulesCollection.ToString)
        ApplyEdit()
        Dim tem As LO = MyBase.Save()
        LOInfoList.InvalidateCache()
        Return tem
    End Function
    ''' <summary>
    ''' Makes a deep copy under a new code; MarkNew makes the next Save insert a new row instead of
    ''' updating the source, and CheckRules re-evaluates every rule, including the hierarchy check,
    ''' for the new code. The parent, the accounts and _DTB are copied unchanged.
    ''' </summary>
    Public Function CloneLO(ByVal locationCode As String) As LO
        Dim curLO As LO = MyBase.Clone

        curLO._locationCode = locationCode

        curLO.MarkNew()

        curLO.ValidationRules.CheckRules()
        Return curLO
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries the location code across the data portal, which is why it must be serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public LocationCode As String
        Public Sub New(ByVal pLocationCode As String)
            LocationCode = pLocationCode
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the calling side, with no database access.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _locationCode = criteria.LocationCode
        ValidationRules.CheckRules()
    End Sub


    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Matches on entity, table tag and exact key; a LINQ query result is never Nothing, so
            ' the loop does the real work, and Exit For keeps only the first matching row.
            Dim result = From f In ctx.DataContext.SSRFMSCs Where f.SUN_DB = _DTB AndAlso f.SUN_TB = _SUNTB AndAlso f.KEY_FIELDS = criteria.LocationCode
            If Not result Is Nothing Then
                For Each sbr As SSRFMSC In result
                    ' The untouched SUN_DATA is kept in _data for the next save; KEY_FIELDS and
                    ' SUN_DATA are right-trimmed, and each unpacked field is trimmed on both
                    ' sides.
                    _data = sbr.SUN_DATA.TrimEnd
                    _locationCode = sbr.KEY_FIELDS.TrimEnd
                    _updated.Text = sbr.UPDATED.Trim
                    _descriptn = ClassSchema(Of LO).GetSubData("_descriptn", _data).Trim()
                    _suppressStockTaking = ClassSchema(Of LO).GetSubData("_suppressstocktaking", _data).Trim()
                    _allowNegativeQty = ClassSchema(Of LO).GetSubData("_allowNegativeQty", _data).Trim()
                    _parentLocationCode = ClassSchema(Of LO).GetSubData("_parentLocationCode", _data).Trim()
                    _glAcc = ClassSchema(Of LO).GetSubData("_glAcc", _data).Trim()
                    _purchAcc = ClassSchema(Of LO).GetSubData("_purchAcc", _data).Trim()
                    _receiptAcc = ClassSchema(Of LO).GetSubData("_receiptAcc", _data).Trim()
                    _suspend = ClassSchema(Of LO).GetSubData("_suspend", _data).Trim()
                    _dag = ClassSchema(Of LO).GetSubData("_dag", _data).Trim()
                    Exit For
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Opens its own connection for the write; DataPortal_Update comes here too.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteInsert(cn)
        End Using
    End Sub

    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            ' New and existing locations both go through this one stored procedure, which receives
            ' the full key and data each time.
            cm.CommandText = "velvatix_SSRFMSC_InsertUpdate"

            AddInsertParameters(cm)

            cm.ExecuteNonQuery()

        End Using
    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        ' @LOOKUP and @KEY_FIELDS both receive the location code, and @UPDATED is always today's
        ' date, not the loaded Updated value.
        cm.Parameters.AddWithValue("@SUN_DB", _DTB)
        cm.Parameters.AddWithValue("@SUN_TB", _SUNTB)
        cm.Parameters.AddWithValue("@LOOKUP", _locationCode)
        cm.Parameters.AddWithValue("@UPDATED", New velvatix.Helper.SmartDate(Today).DBValue)
        cm.Parameters.AddWithValue("@KEY_FIELDS", _locationCode)
        ' Each field is written into _data by name through ClassSchema, and the packed string is
        ' then sent whole as @SUN_DATA.
        ClassSchema(Of LO).SetSubData("_descriptn", _descriptn, _data)
        ClassSchema(Of LO).SetSubData("_suppressStockTaking", _suppressStockTaking, _data)
        ClassSchema(Of LO).SetSubData("_allowNegativeQty", _allowNegativeQty, _data)
        ClassSchema(Of LO).SetSubData("_parentLocationCode", _parentLocationCode, _data)
        ClassSchema(Of LO).SetSubData("_glAcc", _glAcc, _data)
        ClassSchema(Of LO).SetSubData("_purchAcc", _purchAcc, _data)
        ClassSchema(Of LO).SetSubData("_receiptAcc", _receiptAcc, _data)
        ClassSchema(Of LO).SetSubData("_suspend", _suspend, _data)
        ClassSchema(Of LO).SetSubData("_dag", _dag, _data)

        cm.Parameters.AddWithValue("@SUN_DATA", _data)

    End Sub

    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deleting a loaded object reuses the criteria path with its own location code.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_locationCode))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteDelete(cn, criteria)
        End Using

    End Sub

    Private Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)

        Using cm2 As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlClient.SqlCommand = cm2.Connection.CreateSQLCommand

                cm.CommandType = CommandType.Text
                ' Removes the rows matching this object's _DTB, the "LOC" tag and the key from the
                ' criteria.
                cm.CommandText = <Script> DELETE SSRFMSC WHERE SUN_DB=@SUN_DB AND SUN_TB=@SUN_TB AND KEY_FIELDS=@KEY_FIELDS</Script>.Value.Trim
                cm.Parameters.AddWithValue("@SUN_DB", _DTB)
                cm.Parameters.AddWithValue("@SUN_TB", _SUNTB)
                cm.Parameters.AddWithValue("@KEY_FIELDS", criteria.LocationCode)
                cm.ExecuteNonQuery()
            End Using
        End Using

    End Sub
#End Region

    ''' <summary>
    ''' True when LOInfoList.ContainsCode finds the code; the matching info it returns is discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal locationCode As String) As Boolean
        Dim info As LOInfo = Nothing
        Return LOInfoList.ContainsCode(locationCode, info)
    End Function


    ''' <summary>
    ''' The IGenPartObject members below delegate to the factory and list methods, so generic code
    ''' can clone, fetch and list locations without naming this type.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneLO(newId)
    End Function

    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return "LO"
    End Function

    ''' <summary>
    ''' Returns LOInfoList.GetLOInfoList, not the _Full list that the hierarchy checks walk.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return LOInfoList.GetLOInfoList()
    End Function
End Class
End Namespace
