Imports System
Imports Csla
Imports Csla.Data
Imports System.Data
Imports System.Data.Linq
Imports System.Data.SqlClient

Imports velvatix.Helper
Imports velvatix.BO.DataAccess.DataPortalExtensions
Imports velvatix.BO.PI

Namespace PB
''' <summary>
''' Read-only snapshot of the current balances. One instance is cached for the whole process, and
''' the item code and location are Shared, so every instance reports the last fetched key.
''' </summary>
<Serializable()> Public Class IBDynamicInfo
    Inherits Csla.ReadOnlyBase(Of IBDynamicInfo)

#Region " Business Methods "
    ''' <summary>
    ''' The database code, item code and location are Shared, so they describe the cached _info
    ''' rather than each instance. GetIBDynamicInfo compares them with the requested key, and
    ''' FetchObject writes the key. The balance fields belong to each instance and start at zero,
    ''' which is what a blank object reports.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _itemCode As String = String.Empty
    Private Shared _location As String = String.Empty
    Private _physical As Decimal = 0
    Private _onOrder As Decimal = 0
    Private _allocated As Decimal = 0
    Private _picked As Decimal = 0
    Private _unapproved As Decimal = 0
    Private _stCurrNo As Integer = 0
    Private _stCurrDt As String = String.Empty
    Private _stdCost As Decimal = 0
    Private _latCost As Decimal = 0
    Private _aveCost As Decimal = 0

    ''' <summary>
    ''' This is the single cached snapshot. Only GetIBDynamicInfo sets it, and AskServer or
    ''' InvalidateCache clear it.
    ''' </summary>
    Private Shared _info As IBDynamicInfo = Nothing

    <System.ComponentModel.DataObjectField(True, False)> Public ReadOnly Property ItemCode() As String
        Get
            Return _itemCode
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> Public ReadOnly Property Location() As String
        Get
            Return _location
        End Get
    End Property

    Public ReadOnly Property Physical() As Decimal
        Get
            Return _physical
        End Get
    End Property

    Public ReadOnly Property OnOrder() As Decimal
        Get
            Return _onOrder
        End Get
    End Property

    Public ReadOnly Property Allocated() As Decimal
        Get
            Return _allocated
        End Get
    End Property

    Public ReadOnly Property Picked() As Decimal
        Get
            Return _picked
        End Get
    End Property

    Public ReadOnly Property Unapproved() As Decimal
        Get
            Return _unapproved
        End Get
    End Property

    Public ReadOnly Property Free() As Decimal
        Get
            ' Allocated counts against stock whatever its sign. For example, physical 10,
            ' unapproved 2 and allocated -3 give 10 + 2 - 3 = 9.
            Return _physical + _unapproved - Math.Abs(_allocated)
        End Get
    End Property

    Public ReadOnly Property StCurrNo() As Integer
        Get
            Return _stCurrNo
        End Get
    End Property

    Public ReadOnly Property StCurrDt() As String
        Get
            Return _stCurrDt
        End Get
    End Property

    Public ReadOnly Property StdCost() As Decimal
        Get
            Return _stdCost
        End Get
    End Property

    Public ReadOnly Property LatCost() As Decimal
        Get
            Return _latCost
        End Get
    End Property

    Public ReadOnly Property AveCost() As Decimal
        Get
            Return _aveCost
        End Get
    End Property

    ''' <summary>
    ''' Both parts are Shared, so every instance returns the same id. For example, it is "A100:MAIN"
    ''' after a row for A100 at MAIN is fetched, and ":" while the Shared key is empty.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _itemCode, _location)
    End Function
#End Region

#Region " Factory Methods "
    Private Sub New()
        ' Sets the Shared database code that the fetch query uses.
        _DTB = Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' The private constructor runs here too, so even a blank object resets the Shared _DTB to the
    ''' current database code.
    ''' </summary>
    Public Shared Function BlankIBDynamicInfo() As Object
        Return New IBDynamicInfo
    End Function

    Public Shared Function GetIBDynamicInfo(itemCode As String, location As String, Optional AskServer As Boolean = False) As IBDynamicInfo
        ' An empty item code or location returns a zero-balance blank object that is not cached.
        If String.IsNullOrEmpty(itemCode) Or String.IsNullOrEmpty(location) Then
            Return CType(BlankIBDynamicInfo(), IBDynamicInfo)
        End If

        ' Dropping the cache makes the check below fail, so the row is always reread.
        If AskServer Then _info = Nothing

        ' Only the last key is cached, so alternating between two keys fetches every time. When no
        ' row is found the Shared key is left empty, so the next call for any key fetches again.
        If _info Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode OrElse _itemCode <> itemCode OrElse _location <> location Then
            ' Clearing the key before fetching means a fetch that throws or finds no row leaves no
            ' stale key. The old _info then never matches a later request.
            _DTB = Context.velvatixContext.CurrentBECode
            _itemCode = String.Empty
            _location = String.Empty
            ' The data portal builds a new instance through the private constructor and then calls
            ' DataPortal_Fetch. The result replaces _info even when no row matched, and it then
            ' holds zero balances.
            _info = DataPortal.Fetch(Of IBDynamicInfo)(New Criteria(itemCode, location))
        End If
        Return _info
    End Function

    Public Shared Function GetIBDynamicInfo(line As MLine, Optional AskServer As Boolean = False) As IBDynamicInfo
        ' Because the line's ItemCode and Location go to the other overload, a line with either
        ' value empty also gets an uncached blank object.
        If line Is Nothing Then Return CType(BlankIBDynamicInfo(), IBDynamicInfo) Else Return GetIBDynamicInfo(line.ItemCode, line.Location, AskServer)
    End Function

    ''' <summary>
    ''' Call after balances change so the next read goes to the database.
    ''' </summary>
    Public Shared Sub InvalidateCache()
        _info = Nothing
    End Sub

    ''' <summary>
    ''' Each fetch opens and closes its own connection from Database.LanletecConnection.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using cn As New SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using
    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
        Using cmd As SqlCommand = cn.CreateSQLCommand()
            cmd.CommandText = _
                <Script>
                    <![CDATA[SELECT * FROM SSRFLIT WHERE SUN_DB=@SUN_DB AND ITEM_CODE=@ITEM_CODE AND LOCATION=@LOCATION]]>
                </Script>.Value.Trim
            ' This reads the Shared _DTB, which the constructor and GetIBDynamicInfo have just set
            ' to the current database code. An empty string replaces Nothing so the parameter is
            ' still sent.
            cmd.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
            cmd.Parameters.AddWithValue("@ITEM_CODE", If(criteria.ItemCode, String.Empty))
            cmd.Parameters.AddWithValue("@LOCATION", If(criteria.Location, String.Empty))
            ' CSLA's SafeDataReader returns empty strings and zeros for null columns, so a null
            ' balance reads as 0 rather than throwing.
            Using dr As New SafeDataReader(cmd.ExecuteReader)
                FetchObject(dr)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only the first matching row is read. If there is none, the Shared key stays empty and every
    ''' balance keeps its default.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)
        If dr.Read() Then
            ' The key columns are trimmed so that the Shared key compares equal to an unpadded key
            ' in the next cache check. For example, "A100  " is stored as "A100", and a later
            ' request for "A100" at the same location reuses _info.
            _itemCode = dr.GetString("ITEM_CODE").Trim
            _location = dr.GetString("LOCATION").Trim
            _physical = dr.GetDecimal("PHYSICAL")
            _onOrder = dr.GetDecimal("ON_ORDER")
            _allocated = dr.GetDecimal("ALLOCATED")
            _picked = dr.GetDecimal("PICKED")
            _unapproved = dr.GetDecimal("UNAPPROVED")
            _stCurrNo = dr.GetInt32("ST_CURR_NO")
            _stCurrDt = dr.GetString("ST_CURR_DT").Trim
            _stdCost = dr.GetDecimal("STD_COST")
            _latCost = dr.GetDecimal("LAT_COST")
            _aveCost = dr.GetDecimal("AVE_COST")
        End If
    End Sub

#End Region

#Region " Criteria "
    ''' <summary>
    ''' The criteria must be serializable to cross the data portal. Its fields carry the requested
    ''' key, not the trimmed key read back from the row.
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
