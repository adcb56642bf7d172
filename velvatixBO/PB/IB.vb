' Represents one stock balance row, keyed by item code and location, read from SSRFLIT with a
' parameterized query and written back through one stored procedure that serves both insert and
' update. Callers get instances from the shared factories, which go through the CSLA data portal
' to the DataPortal_ methods. String IDs of the form item:location are split by the same regex in
' NewBO, GetBO and CloneBO, matching the key built by GetIdValue. Quantity balances have no
' setters; inside the class they change on fetch and in AccummulateMovement. Save requires a
' dirty, valid object and commits pending edits first.
Option Strict On
Option Explicit On

Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data
Imports System.Data.Linq
Imports System.Data.SqlClient
Imports System
Imports System.Xml.Linq
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.PI

Namespace PB
<Serializable()> Partial Public Class IB
    Inherits BusinessBase(Of IB)
    Implements IGenPartObject

#Region " Business Methods "
    Private _DTB As String
    Private _itemCode As String
    Private _location As String
    Private _lookup As String
    ''' <summary>
    ''' Friend so other code in the assembly can adjust balances directly; such changes bypass
    ''' PropertyHasChanged and leave the dirty flag untouched.
    ''' </summary>
    Friend _updated As Global.velvatix.Helper.SmartDate
    Friend _physical As Decimal
    Friend _onOrder As Decimal
    Friend _allocated As Decimal
    Friend _picked As Decimal
    ''' <summary>
    ''' Fields from here down without a property are still loaded in FetchObject and sent back in
    ''' AddInsertParameters, so their stored values survive a save unchanged.
    ''' </summary>
    Private _unapproved As Decimal
    Private _minType As String
    Private _minimum As Decimal
    Private _maxType As String
    Private _maximum As Decimal
    Private _pusage As Decimal
    Private _binName As String
    Private _stLastNo As Integer
    ''' <summary>
    ''' Held as an Integer, while the current stocktake date below is held as a String, matching the
    ''' reader calls GetInt32 and GetString in FetchObject.
    ''' </summary>
    Private _stLastDt As Integer
    Private _stCurrNo As Integer
    Private _stCurrDt As String
    ''' <summary>
    ''' Costs live in SmartFloat holders: setters assign Text, getters format Float through
    ''' ToBusinessAmountStr, and the database sees Float.
    ''' </summary>
    Private _stdCost As SmartFloat
    Private _latCost As SmartFloat
    Private _aveCost As SmartFloat


    <System.ComponentModel.DataObjectField(True, False)> Public ReadOnly Property ItemCode() As String
        Get
            CanReadProperty("ItemCode", True)
            Return _itemCode
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> Public ReadOnly Property Location() As String
        Get
            CanReadProperty("Location", True)
            Return _location
        End Get
    End Property

    Public Property Lookup() As String
        Get
            CanReadProperty("Lookup", True)
            Return _lookup
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Lookup", True)
            ' Nothing is normalised to an empty string so the comparison below and the stored
            ' column never receive a null.
            If value Is Nothing Then value = String.Empty
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property

    Public ReadOnly Property Updated() As String
        Get
            CanReadProperty("Updated", True)
            Return _updated.Text
        End Get
    End Property

    Public ReadOnly Property Physical() As Decimal
        Get
            CanReadProperty("Physical", True)
            Return _physical
        End Get
    End Property

    Public ReadOnly Property OnOrder() As Decimal
        Get
            CanReadProperty("OnOrder", True)
            Return _onOrder
        End Get
    End Property

    Public ReadOnly Property Allocated() As Decimal
        Get
            CanReadProperty("Allocated", True)
            Return _allocated
        End Get
    End Property

    Public ReadOnly Property Picked() As Decimal
        Get
            CanReadProperty("Picked", True)
            Return _picked
        End Get
    End Property

    Public Property Minimum() As Decimal
        Get
            CanReadProperty("Minimum", True)
            Return _minimum
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("Minimum", True)
            If Not _minimum.Equals(value) Then
                _minimum = value
                PropertyHasChanged("Minimum")
            End If
        End Set
    End Property

    Public Property Maximum() As Decimal
        Get
            CanReadProperty("Maximum", True)
            Return _maximum
        End Get
        Set(ByVal value As Decimal)
            CanWriteProperty("Maximum", True)
            If Not _maximum.Equals(value) Then
                _maximum = value
                PropertyHasChanged("Maximum")
            End If
        End Set
    End Property

    Public Property BinName() As String
        Get
            CanReadProperty("BinName", True)
            Return _binName
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BinName", True)
            If value Is Nothing Then value = String.Empty
            If Not _binName.Equals(value) Then
                _binName = value
                PropertyHasChanged("BinName")
            End If
        End Set
    End Property

    Public Property StLastNo() As Integer
        Get
            CanReadProperty("StLastNo", True)
            Return _stLastNo
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("StLastNo", True)
            If Not _stLastNo.Equals(value) Then
                _stLastNo = value
                PropertyHasChanged("StLastNo")
            End If
        End Set
    End Property

    Public Property StLastDt() As Integer
        Get
            CanReadProperty("StLastDt", True)
            Return _stLastDt
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("StLastDt", True)
            If Not _stLastDt.Equals(value) Then
                _stLastDt = value
                PropertyHasChanged("StLastDt")
            End If
        End Set
    End Property

    Public Property StCurrNo() As Integer
        Get
            CanReadProperty("StCurrNo", True)
            Return _stCurrNo
        End Get
        Set(ByVal value As Integer)
            CanWriteProperty("StCurrNo", True)
            If Not _stCurrNo.Equals(value) Then
                _stCurrNo = value
                PropertyHasChanged("StCurrNo")
            End If
        End Set
    End Property

    Public Property StCurrDt() As String
        Get
            CanReadProperty("StCurrDt", True)
            Return _stCurrDt
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StCurrDt", True)
            If value Is Nothing Then value = String.Empty
            If Not _stCurrDt.Equals(value) Then
                _stCurrDt = value
                PropertyHasChanged("StCurrDt")
            End If
        End Set
    End Property

    Public Property StdCost() As String
        Get
            CanReadProperty("StdCost", True)
            ' Returns the formatted numeric value, not the text last assigned, so a setter input
            ' is read back in business amount form.
            Return spcExtensions.ToBusinessAmountStr(_stdCost.Float)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("StdCost", True)
            If Not _stdCost.Equals(value) Then
                _stdCost.Text = value
                PropertyHasChanged("StdCost")
            End If
        End Set
    End Property

    Public Property LatCost() As String
        Get
            CanReadProperty("LatCost", True)
            Return spcExtensions.ToBusinessAmountStr(_latCost.Float)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LatCost", True)
            If Not _latCost.Equals(value) Then
                _latCost.Text = value
                PropertyHasChanged("LatCost")
            End If
        End Set
    End Property

    Public Property AveCost() As String
        Get
            CanReadProperty("AveCost", True)
            Return spcExtensions.ToBusinessAmountStr(_aveCost.Float)
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AveCost", True)
            If Not _aveCost.Equals(value) Then
                _aveCost.Text = value
                PropertyHasChanged("AveCost")
            End If
        End Set
    End Property


    Protected Overrides Function GetIdValue() As Object
        ' Produces the "item:location" key that NewBO, GetBO and CloneBO parse back apart, e.g.
        ' item "AB12" at "MAIN" gives "AB12:MAIN".
        Return String.Format("{0}:{1}", _itemCode, _location)
    End Function

    ''' <summary>
    ''' Lets callers flag the object dirty after changing the Friend balance fields, which do not
    ''' mark it dirty themselves.
    ''' </summary>
    Public Sub IamDirty()
        Me.MarkDirty()
    End Sub

    ''' <summary>
    ''' Applies one movement line to the balances: a line whose type affects the physical balance
    ''' adds its quantity to _physical, and one affecting the order balance subtracts it from
    ''' _onOrder; with SQuantity 5 and both flags set, physical rises by 5 and on order falls by 5.
    ''' </summary>
    Friend Sub AccummulateMovement(ByVal line As MLine)
        If line.MvmntTypeInfo().PhBalance Then _physical += line.SQuantity
        If line.MvmntTypeInfo().OrderBalance Then _onOrder -= line.SQuantity
    End Sub

#End Region

#Region " Validation Rules "


    ''' <summary>
    ''' Ensure values are input and make sense for the stock code
    ''' </summary>
    Private Sub AddSharedCommonRules()
        With ValidationRules

            ' 1. ITEM CODE identifies an existing stock item and cannot be empty
            .AddRule(AddressOf CommonRules.StringRequired, "ItemCode")
            .AddRule(AddressOf CommonRules.StringRequired, "Location")
            ' Rejects an item code not found in the item info list.
            .AddRule(AddressOf IRInfoList.ContainsCode, "ItemCode")
            ' The priority 0 required check comes before the priority 1 live-location lookup, so
            ' the lookup is ordered after the emptiness check.
            .AddRule(AddressOf CommonRules.StringRequired, "Location", 0)
            .AddRule(AddressOf LOInfoList.ContainsLiveCode, "Location", 1)
        End With

    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Shared rules are added before the base call so they are registered with the rest of the
        ' business rules.
        MyBase.AddBusinessRules()
    End Sub


#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' Returns an instance marked existing and unchanged; calling Save on it throws the NOTDIRTY
    ''' error until something marks it dirty.
    ''' </summary>
    Public Shared Function BlankIB() As Object
        Dim blank As New IB
        blank.MarkClean()
        blank.MarkOld()
        Return blank
    End Function

    Public Shared Function NewIB(ByVal itemCode As String, ByVal location As String) As IB
        Return DataPortal.Create(Of IB)(New Criteria(itemCode, location))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As IB
        ' The pattern matches either the text before the first colon or text following a colon;
        ' for "AB12:MAIN" the first match is "AB12" and the next is "MAIN". With no colon, the
        ' next match is empty, so location becomes an empty string.
        Dim itemCode As String = System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim location As String = System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString

        Return NewIB(itemCode, location)
    End Function

    Public Shared Function GetIB(ByVal itemCode As String, ByVal location As String) As IB
        Return DataPortal.Fetch(Of IB)(New Criteria(itemCode, location))
    End Function

    Public Overloads Shared Function GetBO(ByVal ID As String) As IB
        Dim itemCode As String = System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim location As String = System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString

        Return GetIB(itemCode, location)
    End Function

    Public Shared Sub DeleteIB(ByVal itemCode As String, ByVal location As String)
        DataPortal.Delete(New Criteria(itemCode, location))
    End Sub

    ''' <summary>
    ''' Refuses a clean object or one with broken rules, each with a resource message; ApplyEdit
    ''' commits any open edit level before the base Save routes to insert, update or delete.
    ''' </summary>
    Public Overloads Overrides Function Save() As IB
        If Not Me.IsDirty Then
            Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        ElseIf Not Me.IsSavable Then
            Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("IB")))
        Else
            ApplyEdit()
            Return MyBase.Save
        End If
    End Function

    ''' <summary>
    ''' The clone takes every field value from this object and only the key is replaced; MarkNew
    ''' makes Save insert it, and rules are rechecked so they validate the new key rather than the
    ''' copied state.
    ''' </summary>
    Public Function CloneIB(itemCode As String, location As String) As IB
        Dim cloned As IB = Me.Clone
        cloned._itemCode = itemCode
        cloned._location = location

        cloned.MarkNew()
        cloned.ValidationRules.CheckRules()
        Return cloned
    End Function

#End Region

#Region " Data Access - Standard "
    ''' <summary>
    ''' Runs on the client without a database call: it only stores the key and evaluates rules so an
    ''' empty or unknown key shows as broken at once.
    ''' </summary>
    <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        With criteria
            _itemCode = .ItemCode
            _location = .Location

        End With

        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx As ConnectionManager = ConnectionManager.GetManager()
            Using cn As SqlConnection = ctx.Connection
                ExecuteFetch(cn, criteria)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The key is bound as parameters, with Nothing replaced by an empty string; rules are
    ''' rechecked after loading so validity reflects the fetched values.
    ''' </summary>
    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        Using cmd As SqlCommand = cn.CreateSQLCommand()
            cmd.CommandText = _
                <script>
                    <![CDATA[SELECT * FROM SSRFLIT WHERE SUN_DB=@SUN_DB AND ITEM_CODE=@ITEM_CODE AND LOCATION=@LOCATION]]>
                </script>.Value
            cmd.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
            cmd.Parameters.AddWithValue("@ITEM_CODE", If(criteria.ItemCode, String.Empty))
            cmd.Parameters.AddWithValue("@LOCATION", If(criteria.Location, String.Empty))
            Using dr As New SafeDataReader(cmd.ExecuteReader())
                FetchObject(dr)
            End Using
            ValidationRules.CheckRules()
        End Using
    End Sub

    Private Sub FetchObject(ByVal dr As SafeDataReader)
        ' Only the first row is read; if no row matches, every field keeps its default and no
        ' error is raised. Strings are trimmed, except UPDATED, which is handed untrimmed to the
        ' SmartDate text.
        If dr.Read() Then
            _itemCode = dr.GetString("ITEM_CODE").Trim
            _location = dr.GetString("LOCATION").Trim
            _lookup = dr.GetString("LOOKUP").Trim
            _updated.Text = dr.GetString("UPDATED")
            _physical = dr.GetDecimal("PHYSICAL")
            _onOrder = dr.GetDecimal("ON_ORDER")
            _allocated = dr.GetDecimal("ALLOCATED")
            _picked = dr.GetDecimal("PICKED")
            _unapproved = dr.GetDecimal("UNAPPROVED")
            _minType = dr.GetString("MIN_TYPE").Trim
            _minimum = dr.GetDecimal("MINIMUM")
            _maxType = dr.GetString("MAX_TYPE").Trim
            _maximum = dr.GetDecimal("MAXIMUM")
            _pusage = dr.GetDecimal("PUSAGE")
            _binName = dr.GetString("BIN_NAME").Trim
            _stLastNo = dr.GetInt32("ST_LAST_NO")
            _stLastDt = dr.GetInt32("ST_LAST_DT")
            _stCurrNo = dr.GetInt32("ST_CURR_NO")
            _stCurrDt = dr.GetString("ST_CURR_DT").Trim
            _stdCost.Float = dr.GetDecimal("STD_COST")
            _latCost.Float = dr.GetDecimal("LAT_COST")
            _aveCost.Float = dr.GetDecimal("AVE_COST")
        End If
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteInsert(cn)
        End Using
    End Sub

    ''' <summary>
    ''' Insert and update call the same stored procedure with identical parameters, so the procedure
    ''' alone decides whether the row is created or overwritten.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_IB_InsertUpdate"
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            AddInsertParameters(cm)

            cm.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlCommand)
        cm.Parameters.AddWithValue("@ITEM_CODE", _itemCode)
        cm.Parameters.AddWithValue("@LOCATION", _location)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup)
        ' The stored update date is always today's date converted by ToSunDate, not the fetched
        ' _updated value.
        cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate)
        cm.Parameters.AddWithValue("@PHYSICAL", _physical)
        cm.Parameters.AddWithValue("@ON_ORDER", _onOrder)
        cm.Parameters.AddWithValue("@ALLOCATED", _allocated)
        cm.Parameters.AddWithValue("@PICKED", _picked)
        cm.Parameters.AddWithValue("@UNAPPROVED", _unapproved)
        cm.Parameters.AddWithValue("@MIN_TYPE", _minType)
        cm.Parameters.AddWithValue("@MINIMUM", _minimum)
        cm.Parameters.AddWithValue("@MAX_TYPE", _maxType)
        cm.Parameters.AddWithValue("@MAXIMUM", _maximum)
        cm.Parameters.AddWithValue("@PUSAGE", _pusage)
        cm.Parameters.AddWithValue("@BIN_NAME", _binName)
        cm.Parameters.AddWithValue("@ST_LAST_NO", _stLastNo)
        cm.Parameters.AddWithValue("@ST_LAST_DT", _stLastDt)
        cm.Parameters.AddWithValue("@ST_CURR_NO", _stCurrNo)
        cm.Parameters.AddWithValue("@ST_CURR_DT", _stCurrDt)
        cm.Parameters.AddWithValue("@STD_COST", _stdCost.Float)
        cm.Parameters.AddWithValue("@LAT_COST", _latCost.Float)
        cm.Parameters.AddWithValue("@AVE_COST", _aveCost.Float)
    End Sub

    Protected Overrides Sub DataPortal_Update()
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ' A clean object skips the stored procedure, though a connection is still opened.
            If Me.IsDirty Then ExecuteUpdate(cn)
        End Using

    End Sub

    Private Sub ExecuteUpdate(ByVal cn As SqlConnection)
        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "velvatix_IB_InsertUpdate"
            cm.Parameters.AddWithValue("@SUN_DB", _DTB)
            AddInsertParameters(cm)

            cm.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Deletion of the current object reuses the criteria-based path, keyed on the object's own
    ''' item code and location.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_itemCode, _location))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteDelete(cn, criteria)
        End Using
    End Sub

    Private Shadows Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)

        Using cm As SqlCommand = cn.CreateSQLCommand()
            cm.CommandText = _
                <script>
                    <![CDATA[DELETE SSRFLIT WHERE SUN_DB=@SUN_DB AND ITEM_CODE=@ITEM_CODE AND LOCATION=@LOCATION]]>
                </script>.Value
            cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
            cm.Parameters.AddWithValue("@ITEM_CODE", If(criteria.ItemCode, String.Empty))
            cm.Parameters.AddWithValue("@LOCATION", If(criteria.Location, String.Empty))
            cm.ExecuteNonQuery()
        End Using

    End Sub

#End Region

#Region " Common Routines "

    ''' <summary>
    ''' Determine if an item is already in the IB
    ''' </summary>
    Public Shared Function Exists(ByVal itemCode As String, ByVal location As String) As Boolean
        ' The SQL is composed as text: item code and location have single quotes doubled before
        ' being embedded, and the database code comes from the current context, not from _DTB.
        Dim sql As String = _
            <Script>
                <![CDATA[
SELECT count(*) FROM [dbo].[SSRFLIT] WHERE [SUN_DB] = ']]><%= Context.velvatixContext.CurrentBECode %><![CDATA[' AND [ITEM_CODE]=']]><%= If(itemCode, String.Empty).Replace("'", "''") %><![CDATA[' AND [LOCATION]=']]><%= If(location, String.Empty).Replace("'", "''") %><![CDATA['
                         ]]>
            </Script>.Value.Trim
        ' Any count above zero means the row exists.
        Return SQLCommander.GetScalarInteger(sql, "") > 0
    End Function

    ''' <summary>
    ''' Checks the "item:location" ID against the cached info list instead of querying the table;
    ''' the found info returned through x is discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim msg As String = ID
        Dim x As IBInfo = Nothing
        Return IBInfoList.ContainsCode(msg, x)
    End Function

#End Region

#Region " Csla Support "


    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        ' Unlike NewBO and GetBO, the parts here are trimmed, and an ID with no colon yields a
        ' single match, so reading parts(1) throws.
        Dim parts As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim itemCode As String = parts(0).Value.Trim
        Dim location As String = parts(1).Value.Trim
        Return CloneIB(itemCode, location)
    End Function

    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Function myCommands() As String() Implements IGenPartObject.myCommands
        ' Copies the standard reference command list and appends a "|" entry and "Reset", leaving
        ' the shared list unmodified.
        Dim result As List(Of String) = Global.velvatix.Helper.Action.StandardReferenceCommands.ToList
        result.Add("|")
        result.Add("Reset")
        Return result.ToArray
    End Function


    Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(IB).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
        Return GetType(IB).ToString.Leaf
    End Function

    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return IBInfoList.GetIBInfoList()
    End Function
#End Region

#Region " Criteria "
    ''' <summary>
    ''' Private and serializable so it can travel through the data portal to the DataPortal_ methods
    ''' carrying the key pair.
    ''' </summary>
    <Serializable()> Private Class Criteria
        Public ItemCode As String
        Public Location As String
        Public Sub New(ByVal itemCode As String, ByVal location As String)
            Me.ItemCode = itemCode
            Me.Location = location
        End Sub
    End Class
#End Region

End Class
End Namespace
