' Represents one row of a velvatix_EAM_WPM table, keyed by an integer line number, as a CSLA
' editable business object whose properties expose the columns as strings or a Boolean. It can act
' as a root object, created, fetched, saved and deleted through the DataPortal factory methods, or
' as a child, built by NewChildWPM or GetChildWPM and persisted with Insert, Update and DeleteSelf
' on a connection the parent passes in. Both insert and update call the same InsertUpdate stored
' procedure, with parameters filled by AddInsertParameters, while reads and deletes use SQL text
' whose table name ends with the _DTB suffix. Validation rules come from the class schema's field
' list, and a change to ItemCode reloads Descriptn through the PropertyChanged handler.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Security
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.BO.DataAccess
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.PB
Imports velvatix.Helper.Context

Namespace EAM

<Serializable()> _
Partial Public Class WPM
    Inherits BusinessBase(Of WPM)
    Implements IComparable

    ''' <summary>
    ''' Appended to velvatix_EAM_WPM in every instance-level SQL statement and stored procedure
    ''' name, so it selects which physical table this object reads and writes.
    ''' </summary>
    Friend _DTB As String
    Private _lineNo As Integer
    Friend _woNum As String
    Private _taskNum As String
    Private _itemCode As String
    Private _descriptn As String
    Private _location As String
    Private _orderUnit As String
    ''' <summary>
    ''' The numeric columns are held as SmartFloat and exposed as text; Amount, Cost and LineCost
    ''' read their Float values for arithmetic.
    ''' </summary>
    Private _quantity As SmartFloat
    Private _unitCost As SmartFloat
    Private _issueTo As String
    Private _directReq As String
    Private _pr As String
    Private _prLine As String
    Private _vendor As String
    Private _requestedBy As String
    ''' <summary>
    ''' The date columns are read from the database as Int32 values assigned to Text, and written
    ''' back through DBValue.
    ''' </summary>
    Private _requiredDate As SmartDate
    Private _manufacturer As String
    Private _modelNum As String
    Private _catalogCode As String
    Private _vendorUnitCode As String
    Private _vendorPackCode As String
    Private _vendorPackQty As SmartFloat
    Private _wpmDate1 As SmartDate
    Private _wpmDate2 As SmartDate
    Private _wpmDate3 As SmartDate
    Private _wpmExtDesc1 As String
    Private _wpmExtDesc2 As String
    Private _wpmExtDesc3 As String
    Private _wpmValue1 As SmartFloat
    Private _wpmValue2 As SmartFloat
    Private _wpmValue3 As SmartFloat
    ''' <summary>
    ''' Shared by every instance in the process, so root inserts and updates through
    ''' DataPortal_Insert run one at a time.
    ''' </summary>
    Shared _lockObj As New Object

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Marked as the primary key and not an identity column for data-binding designers; the integer
    ''' key is returned through a String-typed property.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property

    ''' <summary>
    ''' Each string setter follows the same pattern: check write permission, turn Nothing into an
    ''' empty string, and raise PropertyHasChanged only when the stored value actually differs, so
    ''' assigning the same text leaves the object clean.
    ''' </summary>
    Public Property WoNum() As String
        Get
            Return _woNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WoNum", True)
            If value Is Nothing Then value = String.Empty
            If Not _woNum.Equals(value) Then
                _woNum = value
                PropertyHasChanged("WoNum")
            End If
        End Set
    End Property

    Public Property TaskNum() As String
        Get
            Return _taskNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty("TaskNum", True)
            If value Is Nothing Then value = String.Empty
            If Not _taskNum.Equals(value) Then
                _taskNum = value
                PropertyHasChanged("TaskNum")
            End If
        End Set
    End Property

    Public Property ItemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ItemCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _itemCode.Equals(value) Then
                _itemCode = value
                PropertyHasChanged("ItemCode")
            End If
        End Set
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Descriptn", True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property Location() As String
        Get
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

    Public Property OrderUnit() As String
        Get
            Return _orderUnit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("OrderUnit", True)
            If value Is Nothing Then value = String.Empty
            If Not _orderUnit.Equals(value) Then
                _orderUnit = value
                PropertyHasChanged("OrderUnit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter passes the Float value to ToFormatedStr with 2, while the setter assigns the raw
    ''' text, so what is read back may not match what was set.
    ''' </summary>
    Public Property Quantity() As String
        Get
            Return _quantity.Float.ToFormatedStr(2)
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

    Public Property UnitCost() As String
        Get
            Return _unitCost.Float.ToFormatedStr(2)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UnitCost", True)
            If value Is Nothing Then value = String.Empty
            If Not _unitCost.Equals(value) Then
                _unitCost.Text = value
                PropertyHasChanged("UnitCost")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns only the per-unit cost; the extended value for the line is Amount.
    ''' </summary>
    Function Cost() As Decimal
        Cost = _unitCost.Float
    End Function

    Public Property IssueTo() As String
        Get
            Return _issueTo
        End Get
        Set(ByVal value As String)
            CanWriteProperty("IssueTo", True)
            If value Is Nothing Then value = String.Empty
            If Not _issueTo.Equals(value) Then
                _issueTo = value
                PropertyHasChanged("IssueTo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backed by a string code rather than a Boolean: True stores "Y", False stores an empty
    ''' string, and that code is what DIRECT_REQ is read from and written to.
    ''' </summary>
    Public Property DirectReq() As Boolean
        Get
            ' The comparison ignores case, so a stored "y" also reads as True.
            Return _directReq.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("DirectReq", True)
            If Not _directReq.Equals(value) Then
                If (_directReq = "Y") <> value Then
                    If value Then
                        _directReq = "Y"
                    Else
                        _directReq = String.Empty
                    End If
                    PropertyHasChanged("DirectReq")
                End If
                PropertyHasChanged("DirectReq")
            End If
        End Set
    End Property

    Public Property Pr() As String
        Get
            Return _pr
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Pr", True)
            If value Is Nothing Then value = String.Empty
            If Not _pr.Equals(value) Then
                _pr = value
                PropertyHasChanged("Pr")
            End If
        End Set
    End Property

    Public Property PrLine() As String
        Get
            Return _prLine
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PrLine", True)
            If value Is Nothing Then value = String.Empty
            If Not _prLine.Equals(value) Then
                _prLine = value
                PropertyHasChanged("PrLine")
            End If
        End Set
    End Property

    Public Property Vendor() As String
        Get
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

    Public Property RequestedBy() As String
        Get
            Return _requestedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequestedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _requestedBy.Equals(value) Then
                _requestedBy = value
                PropertyHasChanged("RequestedBy")
            End If
        End Set
    End Property

    Public Property RequiredDate() As String
        Get
            Return _requiredDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("RequiredDate", True)
            If value Is Nothing Then value = String.Empty
            If Not _requiredDate.Equals(value) Then
                _requiredDate.Text = value
                PropertyHasChanged("RequiredDate")
            End If
        End Set
    End Property

    Public Property Manufacturer() As String
        Get
            Return _manufacturer
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Manufacturer", True)
            If value Is Nothing Then value = String.Empty
            If Not _manufacturer.Equals(value) Then
                _manufacturer = value
                PropertyHasChanged("Manufacturer")
            End If
        End Set
    End Property

    Public Property ModelNum() As String
        Get
            Return _modelNum
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ModelNum", True)
            If value Is Nothing Then value = String.Empty
            If Not _modelNum.Equals(value) Then
                _modelNum = value
                PropertyHasChanged("ModelNum")
            End If
        End Set
    End Property

    Public Property CatalogCode() As String
        Get
            Return _catalogCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("CatalogCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _catalogCode.Equals(value) Then
                _catalogCode = value
                PropertyHasChanged("CatalogCode")
            End If
        End Set
    End Property

    Public Property VendorUnitCode() As String
        Get
            Return _vendorUnitCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("VendorUnitCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _vendorUnitCode.Equals(value) Then
                _vendorUnitCode = value
                PropertyHasChanged("VendorUnitCode")
            End If
        End Set
    End Property

    Public Property VendorPackCode() As String
        Get
            Return _vendorPackCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("VendorPackCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _vendorPackCode.Equals(value) Then
                _vendorPackCode = value
                PropertyHasChanged("VendorPackCode")
            End If
        End Set
    End Property

    Public Property VendorPackQty() As String
        Get
            Return _vendorPackQty.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("VendorPackQty", True)
            If value Is Nothing Then value = String.Empty
            If Not _vendorPackQty.Equals(value) Then
                _vendorPackQty.Text = value
                PropertyHasChanged("VendorPackQty")
            End If
        End Set
    End Property

    Public Property WpmDate1() As String
        Get
            Return _wpmDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmDate1.Equals(value) Then
                _wpmDate1.Text = value
                PropertyHasChanged("WpmDate1")
            End If
        End Set
    End Property

    Public Property WpmDate2() As String
        Get
            Return _wpmDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmDate2.Equals(value) Then
                _wpmDate2.Text = value
                PropertyHasChanged("WpmDate2")
            End If
        End Set
    End Property

    Public Property WpmDate3() As String
        Get
            Return _wpmDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmDate3.Equals(value) Then
                _wpmDate3.Text = value
                PropertyHasChanged("WpmDate3")
            End If
        End Set
    End Property

    Public Property WpmExtDesc1() As String
        Get
            Return _wpmExtDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmExtDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmExtDesc1.Equals(value) Then
                _wpmExtDesc1 = value
                PropertyHasChanged("WpmExtDesc1")
            End If
        End Set
    End Property

    Public Property WpmExtDesc2() As String
        Get
            Return _wpmExtDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmExtDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmExtDesc2.Equals(value) Then
                _wpmExtDesc2 = value
                PropertyHasChanged("WpmExtDesc2")
            End If
        End Set
    End Property

    Public Property WpmExtDesc3() As String
        Get
            Return _wpmExtDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmExtDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmExtDesc3.Equals(value) Then
                _wpmExtDesc3 = value
                PropertyHasChanged("WpmExtDesc3")
            End If
        End Set
    End Property

    Public Property WpmValue1() As String
        Get
            Return _wpmValue1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmValue1.Equals(value) Then
                _wpmValue1.Text = value
                PropertyHasChanged("WpmValue1")
            End If
        End Set
    End Property

    Public Property WpmValue2() As String
        Get
            Return _wpmValue2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmValue2.Equals(value) Then
                _wpmValue2.Text = value
                PropertyHasChanged("WpmValue2")
            End If
        End Set
    End Property

    Public Property WpmValue3() As String
        Get
            Return _wpmValue3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("WpmValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _wpmValue3.Equals(value) Then
                _wpmValue3.Text = value
                PropertyHasChanged("WpmValue3")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Multiplies quantity by unit cost and returns the product's SignedText; for example, quantity
    ''' 3 and unit cost 2.5 give 7.5.
    ''' </summary>
    Public ReadOnly Property LineCost() As String
        Get
            Dim c As New SmartFloat(_quantity.Float * _unitCost.Float)
            Return c.SignedText
        End Get
    End Property

    ''' <summary>
    ''' Gives the same quantity times unit cost product as LineCost, but as a Decimal for totals; 3
    ''' × 2.5 returns 7.5, whereas Cost returns 2.5.
    ''' </summary>
    Function Amount() As Decimal
        Amount = _quantity.Float * _unitCost.Float
    End Function

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two instances with the same line number
    ''' count as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _lineNo
    End Function

    Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim s As String = IDObject.ToString, n As String
        n = s.Trim.ToInteger
        If _lineNo < n Then
            Return -1
        ElseIf _lineNo > n Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#Region "Business Rules"
    ''' <summary>
    ''' Re-runs every registered rule, so broken rules and IsValid reflect the current field values
    ''' after changes made outside the property setters.
    ''' </summary>
    Sub CheckRules()
        ValidationRules.CheckRules()
    End Sub

    Private Sub AddSharedCommonRules()
    End Sub

    ''' <summary>
    ''' Builds the rules from ClassSchema(Of WPM)._fieldList: priority 0 for required fields, 1 for
    ''' regex patterns and 2 for lookup checks, so lower-numbered checks run before higher ones.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        For Each fld As ClassField In ClassSchema(Of WPM)._fieldList
            If fld.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            End If
            ' Only one lookup rule is added per field: a name found in CATMAPInfoList takes the
            ' LKUInfoList check, and the ItemCode and Location checks apply only when that first
            ' test fails.
            If CATMAPInfoList.ContainsCode(fld.FieldName) Then
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, fld.FieldName, 2)
            ElseIf fld.FieldName = "ItemCode" Then
                ValidationRules.AddRule(AddressOf velvatix.BO.PB.IRInfoList.ContainsLiveCode, fld.FieldName, 2)
            ElseIf fld.FieldName = "Location" Then
                ValidationRules.AddRule(AddressOf velvatix.BO.PB.LOInfoList.ContainsLiveCode, fld.FieldName, 2)
            End If
        Next
        ' The base rules are added after the schema-driven ones.
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Creates an instance with the constructor alone, without going through the data portal, so
    ''' DataPortal_Create does not run and no rules are checked.
    ''' </summary>
    Public Shared Function BlankWPM() As WPM
        Return New WPM()
    End Function

    ''' <summary>
    ''' Refuses to create a new object when a row with this line number already exists, throwing a
    ''' SecurityException built from the NOACCESS and WPM resource strings.
    ''' </summary>
    Public Shared Function NewWPM(ByVal pLineNo As String) As WPM
        If KeyDuplicated(pLineNo) Then Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("WPM")))
        Return DataPortal.Create(Of WPM)(New Criteria(pLineNo))
    End Function

    ''' <summary>
    ''' Trims the ID before handing it to NewWPM, so padded keys resolve to the same line number.
    ''' </summary>
    Public Overloads Shared Function NewBO(ByVal ID As String) As WPM
        Dim k = ID.Trim
        Return NewWPM(k)
    End Function

    ''' <summary>
    ''' The string key is converted to an integer inside Criteria before the fetch runs.
    ''' </summary>
    Public Shared Function GetWPM(ByVal pLineNo As String) As WPM
        Return DataPortal.Fetch(Of WPM)(New Criteria(pLineNo))
    End Function
    Public Overloads Shared Function GetBO(ByVal ID As String) As WPM
        Dim k = ID.Trim
        Return GetWPM(k)
    End Function

    Public Shared Sub DeleteWPM(ByVal pLineNo As String)
        DataPortal.Delete(New Criteria(pLineNo))
    End Sub

    ''' <summary>
    ''' Rejects a save when nothing has changed or the object is invalid, using localized
    ''' ValidationException messages, before delegating to the CSLA save.
    ''' </summary>
    Public Overrides Function Save() As WPM
        If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WPM")))
        ' Commits any open edit levels first, since the base save works on the committed state.
        ApplyEdit()
        Return MyBase.Save
    End Function

    ''' <summary>
    ''' Copies this object, gives the copy the trimmed ID as its line number and marks it new, so
    ''' saving the copy inserts a separate row and leaves the source untouched.
    ''' </summary>
    Public Overloads Function CloneWPM(ByVal ID As String) As WPM
        Dim result = Me.Clone
        Dim k = ID.Trim
        result._lineNo = k
        result.MarkNew()
        result.ApplyEdit()
        Return result
    End Function

    ''' <summary>
    ''' Creates a child with no database access, no duplicate-key check and no rule check; the line
    ''' number defaults to 0 when none is given.
    ''' </summary>
    Friend Shared Function NewChildWPM(Optional ByVal pLineNo As String = "0") As WPM
        Dim result = New WPM
        result._lineNo = pLineNo.ToInteger

        ' As a child it cannot be saved on its own; the parent persists it through Insert, Update
        ' or DeleteSelf.
        result.MarkAsChild()
        Return result
    End Function

    ''' <summary>
    ''' Builds a child from the reader's current row; SuppressValidation is passed to the
    ''' constructor along with the reader.
    ''' </summary>
    Friend Shared Function GetChildWPM(ByVal dr As SafeDataReader, Optional ByVal SuppressValidation As Boolean = False) As WPM
        Return New WPM(dr, SuppressValidation)
    End Function

    ''' <summary>
    ''' Lets the owning collection flag this object as new so the next save treats it as an insert.
    ''' </summary>
    Friend Sub SetAsNew()
        MarkNew()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal keeps creation on the client: it sets the key and checks the rules at once, so
    ''' required fields left blank make a fresh object invalid and unsavable until they are filled.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _lineNo = criteria._lineNo
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Loads the row whose LINE_NO equals the criteria's integer key from the table named by _DTB.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn = ConnectionManager.GetManager()
            Using cm = cn.Connection.CreateSQLCommand
                cm.CommandText = (<SqlText>SELECT * FROM velvatix_EAM_WPM<%= _DTB %> WHERE LINE_NO=<%= criteria._lineNo %></SqlText>).Value.Trim
                Using dr = New SafeDataReader(cm.ExecuteReader)
                    ' When no row matches, FetchObject and MarkOld are skipped, so the caller gets
                    ' the object in whatever state construction left it.
                    If dr.Read Then
                        FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Root-level save path: opens its own connection through ConnectionManager and calls the
    ''' InsertUpdate stored procedure inside the shared lock.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        SyncLock _lockObj
            Using cn = ConnectionManager.GetManager()
                Using cm = cn.Connection.CreateSQLCommand
                    cm.CommandType = System.Data.CommandType.StoredProcedure
                    cm.CommandText = (<script>velvatix_EAM_WPM<%= _DTB %>_InsertUpdate</script>)
                    AddInsertParameters(cm)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' An update runs the same InsertUpdate procedure, so the procedure must handle both an
    ''' existing and a missing row.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes by this object's current line number through the criteria-based delete.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub

    ''' <summary>
    ''' Removes every row with the matching LINE_NO from the table named by _DTB.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn = ConnectionManager.GetManager()
            Dim sql As String = (<Script>DELETE velvatix_EAM_WPM<%= _DTB %> WHERE LINE_NO=<%= criteria._lineNo %></Script>).Value
            Using cm = cn.Connection.CreateSQLCommand()
                cm.CommandText = sql.Trim
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loads the fields and then marks the object old, so a later save runs as an update and the
    ''' object starts out clean.
    ''' </summary>
    Private Sub Fetch(ByVal dr As SafeDataReader)
        'reload from database
        FetchObject(dr)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Copies every column into the fields; string columns are TrimEnd-ed to drop padding, decimal
    ''' columns go into SmartFloat.Text, and integer date columns go into SmartDate.Text.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        _lineNo = dr.GetInt32("LINE_NO")
        _woNum = dr.GetString("WO_NUM").TrimEnd
        _taskNum = dr.GetString("TASK_NUM").TrimEnd
        _itemCode = dr.GetString("ITEM_CODE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _orderUnit = dr.GetString("ORDER_UNIT").TrimEnd
        _quantity.Text = dr.GetDecimal("QUANTITY")
        _unitCost.Text = dr.GetDecimal("UNIT_COST")
        _issueTo = dr.GetString("ISSUE_TO").TrimEnd
        _directReq = dr.GetString("DIRECT_REQ").TrimEnd
        _pr = dr.GetString("PR").TrimEnd
        _prLine = dr.GetString("PR_LINE").TrimEnd
        _vendor = dr.GetString("VENDOR").TrimEnd
        _requestedBy = dr.GetString("REQUESTED_BY").TrimEnd
        _requiredDate.Text = dr.GetInt32("REQUIRED_DATE")
        _manufacturer = dr.GetString("MANUFACTURER").TrimEnd
        _modelNum = dr.GetString("MODEL_NUM").TrimEnd
        _catalogCode = dr.GetString("CATALOG_CODE").TrimEnd
        _vendorUnitCode = dr.GetString("VENDOR_UNIT_CODE").TrimEnd
        _vendorPackCode = dr.GetString("VENDOR_PACK_CODE").TrimEnd
        _vendorPackQty.Text = dr.GetDecimal("VENDOR_PACK_QTY")
        _wpmDate1.Text = dr.GetInt32("WPM_DATE1")
        _wpmDate2.Text = dr.GetInt32("WPM_DATE2")
        _wpmDate3.Text = dr.GetInt32("WPM_DATE3")
        _wpmExtDesc1 = dr.GetString("WPM_EXT_DESC1").TrimEnd
        _wpmExtDesc2 = dr.GetString("WPM_EXT_DESC2").TrimEnd
        _wpmExtDesc3 = dr.GetString("WPM_EXT_DESC3").TrimEnd
        _wpmValue1.Text = dr.GetDecimal("WPM_VALUE1")
        _wpmValue2.Text = dr.GetDecimal("WPM_VALUE2")
        _wpmValue3.Text = dr.GetDecimal("WPM_VALUE3")
    End Sub
    ''' <summary>
    ''' Child save path: does nothing for a clean object, otherwise writes through the caller's
    ''' connection and marks the object old.
    ''' </summary>
    Friend Sub Insert(ByVal cn As SqlConnection)
        If Not IsDirty Then Exit Sub
        ExecuteInsert(cn)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Same stored procedure and parameters as DataPortal_Insert, but on the passed-in connection
    ''' and without taking the shared lock.
    ''' </summary>
    Private Overloads Sub ExecuteInsert(ByVal cn As SqlConnection)
        Using cm = cn.CreateSQLCommand
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = (<script>velvatix_EAM_WPM<%= _DTB %>_InsertUpdate</script>)
            AddInsertParameters(cm)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Strings are trimmed on both ends before they are sent, so leading spaces are lost on save
    ''' even though FetchObject keeps them; numeric and date values go through DBValue.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
        cm.Parameters.AddWithValue("@WO_NUM", _woNum.Trim)
        cm.Parameters.AddWithValue("@TASK_NUM", _taskNum.Trim)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@ORDER_UNIT", _orderUnit.Trim)
        cm.Parameters.AddWithValue("@QUANTITY", _quantity.DBValue)
        cm.Parameters.AddWithValue("@UNIT_COST", _unitCost.DBValue)
        cm.Parameters.AddWithValue("@ISSUE_TO", _issueTo.Trim)
        cm.Parameters.AddWithValue("@DIRECT_REQ", _directReq.Trim)
        cm.Parameters.AddWithValue("@PR", _pr.Trim)
        cm.Parameters.AddWithValue("@PR_LINE", _prLine.Trim)
        cm.Parameters.AddWithValue("@VENDOR", _vendor.Trim)
        cm.Parameters.AddWithValue("@REQUESTED_BY", _requestedBy.Trim)
        cm.Parameters.AddWithValue("@REQUIRED_DATE", _requiredDate.DBValue)
        cm.Parameters.AddWithValue("@MANUFACTURER", _manufacturer.Trim)
        cm.Parameters.AddWithValue("@MODEL_NUM", _modelNum.Trim)
        cm.Parameters.AddWithValue("@CATALOG_CODE", _catalogCode.Trim)
        cm.Parameters.AddWithValue("@VENDOR_UNIT_CODE", _vendorUnitCode.Trim)
        cm.Parameters.AddWithValue("@VENDOR_PACK_CODE", _vendorPackCode.Trim)
        cm.Parameters.AddWithValue("@VENDOR_PACK_QTY", _vendorPackQty.DBValue)
        cm.Parameters.AddWithValue("@WPM_DATE1", _wpmDate1.DBValue)
        cm.Parameters.AddWithValue("@WPM_DATE2", _wpmDate2.DBValue)
        cm.Parameters.AddWithValue("@WPM_DATE3", _wpmDate3.DBValue)
        cm.Parameters.AddWithValue("@WPM_EXT_DESC1", _wpmExtDesc1.Trim)
        cm.Parameters.AddWithValue("@WPM_EXT_DESC2", _wpmExtDesc2.Trim)
        cm.Parameters.AddWithValue("@WPM_EXT_DESC3", _wpmExtDesc3.Trim)
        cm.Parameters.AddWithValue("@WPM_VALUE1", _wpmValue1.DBValue)
        cm.Parameters.AddWithValue("@WPM_VALUE2", _wpmValue2.DBValue)
        cm.Parameters.AddWithValue("@WPM_VALUE3", _wpmValue3.DBValue)
    End Sub

    ''' <summary>
    ''' Delegates to Insert, which already skips clean objects and marks the object old, because the
    ''' same stored procedure serves both inserts and updates.
    ''' </summary>
    Friend Sub Update(ByVal cn As SqlConnection)
        If Not IsDirty Then Exit Sub
        Insert(cn)
        MarkOld()
    End Sub

    ''' <summary>
    ''' Deletes only a dirty object that already exists in the database; a new object has no row, so
    ''' it is skipped.
    ''' </summary>
    Friend Sub DeleteSelf(ByVal cn As SqlConnection)
        If Not IsDirty Then Exit Sub
        If IsNew Then Exit Sub
        Dim sql As String = (<Script>DELETE velvatix_EAM_WPM<%= _DTB %> WHERE LINE_NO=<%= _lineNo %></Script>).Value
        Using cm = cn.CreateSQLCommand()
            cm.CommandText = sql.Trim
            cm.ExecuteNonQuery()
        End Using
        ' After its row is removed the object counts as new, so saving it again would insert it.
        MarkNew()
    End Sub

    ''' <summary>
    ''' Same test as KeyDuplicated, exposed under a general-purpose name.
    ''' </summary>
    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
        Return KeyDuplicated(pLineNo)
    End Function

    ''' <summary>
    ''' Counts rows with the given line number, converted with ToInteger; any count above zero means
    ''' the key is taken.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pLineNo As String) As Boolean
        ' Being shared, this method has no _DTB, so the table suffix comes from
        ' velvatixContext.CurrentBECode() instead.
        Dim sql = (<SqlText>SELECT COUNT(*) FROM velvatix_EAM_WPM<%= velvatixContext.CurrentBECode() %> WHERE LINE_NO=<%= pLineNo.ToInteger %></SqlText>).Value.Trim
        Return SQLCommander.GetScalarInteger(sql, "") > 0
    End Function

    ''' <summary>
    ''' Change events are routed to WPL_PropertyChanged, which keeps the description in step with
    ''' the item.
    ''' </summary>
    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
        ' Removing the handler before adding it keeps at most one subscription, so each change
        ' runs the handler once; because this comes before the base call, even the first ItemCode
        ' change reaches it.
        RemoveHandler Me.PropertyChanged, AddressOf WPL_PropertyChanged
        AddHandler Me.PropertyChanged, AddressOf WPL_PropertyChanged
        MyBase.PropertyHasChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Only ItemCode is acted on, so setting Descriptn here raises another change event without
    ''' recursing.
    ''' </summary>
    Private Sub WPL_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            Select Case e.PropertyName
                Case "ItemCode"
                    ' Goes through the Descriptn setter, so the description change is tracked and
                    ' validated like a user edit.
                    Descriptn = IRInfoList.GetDescription(_itemCode)
            End Select
        Catch ex As Exception
            ' Lookup failures are logged and swallowed: the ItemCode change stays in place and
            ' Descriptn keeps its previous value.
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing task is ignored; otherwise only TaskNum is copied, through its setter, so the
    ''' object is marked dirty when the value changes.
    ''' </summary>
    Sub CopyDataFromTask(ByVal task As TSK)
        If task Is Nothing Then Return
        TaskNum = task.TaskNum
    End Sub

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Serializable so it can cross the data portal; it carries only the integer line number.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _lineNo As Integer
        Public Sub New(ByVal pLineNo As String)
            ' The key is converted once here, so fetch and delete always build their SQL from an
            ' integer.
            _lineNo = pLineNo.ToInteger
        End Sub

    End Class

#End Region

End Class
End Namespace
