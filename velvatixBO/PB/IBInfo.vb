' Holds read-only per-item, per-location stock rows from SSRFLIT, a shared cached list of them,
' and a batch routine that rebuilds stored balances from movement and order tables.
' IBInfoList.GetIBInfoList fetches every row for the current business-entity code through the data
' portal, keeps it in a shared field tagged with that code, and copies descriptions from
' IRInfoList into each entry. The lookups and TransferOut all read through that cache and match on
' the "item:location" identity string. ReCalculateIBs zeroes the stored balances, runs the
' on-order, physical and average-cost updates for each moved pair, saving through IB, and then
' clears the cache so the next read refetches.
Imports System.Text.RegularExpressions
Imports System.Text
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace PB
  <Serializable()> _
  Public Class IBInfo
    Inherits Csla.ReadOnlyBase(Of IBInfo)
    Implements velvatix.Helper.IInfo, IComparable

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Item code and location together form the identity: GetIdValue, CompareTo and EmptyIBInfo all
    ''' pair them as "item:location".
    ''' </summary>
    Private _itemCode As String = String.Empty
    Private _location As String = String.Empty
    Private _lookup As String = String.Empty
    Private _updated As New velvatix.Helper.SmartDate
    Private _physical As Decimal = 0
    Private _onOrder As Decimal = 0
    Private _allocated As Decimal = 0
    Private _picked As Decimal = 0
    Private _unapproved As Decimal = 0
    Private _minType As String = String.Empty
    Private _minimum As Decimal = 0
    Private _maxType As String = String.Empty
    Private _maximum As Decimal = 0
    Private _pusage As Decimal = 0
    Private _binName As String = String.Empty
    Private _stLastNo As Integer = 0
    Private _stLastDt As Integer = 0
    Private _stCurrNo As Integer = 0
    Private _stCurrDt As String = String.Empty
    Private _stdCost As Decimal = 0
    Private _latCost As Decimal = 0
    Private _aveCost As Decimal = 0
    ''' <summary>
    ''' SSRFLIT does not supply these; IBInfoList.GetIBInfoList fills them after the fetch, only for
    ''' items that IRInfoList contains, so they stay empty otherwise.
    ''' </summary>
    Friend _descriptn As String = String.Empty       ' get from IR info
    Friend _longDescriptn As String = String.Empty   ' get from IR info

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ItemCode() As String
      Get
        Return _itemCode
      End Get
    End Property

    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
      Get
        Return _itemCode
      End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property Location() As String
      Get
        Return _location
      End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
      Get
        Return _lookup
      End Get
    End Property

    ''' <summary>
    ''' Formats the SmartDate that FetchObject loaded from the UPDATED text column.
    ''' </summary>
    Public ReadOnly Property Updated() As String
      Get
        Return _updated.ToString("yyyy-MM-dd")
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

    Public ReadOnly Property MinType() As String
      Get
        Return _minType
      End Get
    End Property

    Public ReadOnly Property Minimum() As Decimal
      Get
        Return _minimum
      End Get
    End Property

    Public ReadOnly Property MaxType() As String
      Get
        Return _maxType
      End Get
    End Property

    ''' <summary>
    ''' The sign of allocated is dropped, so positive and negative allocations both reduce free
    ''' stock; e.g. physical 10, unapproved 2, allocated -3 gives 10 + 2 - 3 = 9.
    ''' </summary>
    Public ReadOnly Property Free() As Decimal
      Get
        Return _physical + _unapproved - Math.Abs(_allocated)
      End Get
    End Property

    Public ReadOnly Property Maximum() As Decimal
      Get
        Return _maximum
      End Get
    End Property

    Public ReadOnly Property Pusage() As Decimal
      Get
        Return _pusage
      End Get
    End Property

    Public ReadOnly Property BinName() As String
      Get
        Return _binName
      End Get
    End Property

    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
      Get
        Return _descriptn
      End Get
    End Property

    Public ReadOnly Property LongDescriptn() As String
      Get
        Return _longDescriptn
      End Get
    End Property

    Public ReadOnly Property StLastNo() As Integer
      Get
        Return _stLastNo
      End Get
    End Property

    Public ReadOnly Property StLastDt() As Integer
      Get
        Return _stLastDt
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

    ' return ID value that can be used to re-fetch the object
    Protected Overrides Function GetIdValue() As Object

      ' E.g. item A100 at location L1 gives "A100:L1"; the object's ToString returns this value,
      ' and the list lookups and TransferOut compare against it.
      Return String.Format("{0}:{1}", _itemCode, _location)

    End Function

    ''' <summary>
    ''' ID must not be Nothing; its string form is split on the colon, and then the item code is
    ''' compared first and the location only breaks ties.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo

      ' Against "A100:L1" the ^[^\:]* branch matches "A100" at the start, and the next match is
      ' "L1" after the colon; with no colon, NextMatch fails and tObj2 becomes an empty string.
      Dim tObj1 As String = Regex.Match(ID.ToString, "(?<=[\:])[^\:]*|^[^\:]*").ToString
      Dim tObj2 As String = Regex.Match(ID.ToString, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString

      ' String comparison follows the project's Option Compare setting; e.g. this object "A100:L1"
      ' against "A100:L2" has equal items and L1 < L2, so the result is -1.
      If _itemCode < tObj1 Then
        CompareTo = -1
      ElseIf _itemCode > tObj1 Then
        CompareTo = 1
      ElseIf _location < tObj2 Then
        CompareTo = -1
      ElseIf _location > tObj2 Then
        CompareTo = 1
      Else
        CompareTo = 0
      End If

    End Function

#End Region

#Region " Web Methods "

    ''' <summary>
    ''' Clears the shared list cache, and through it the IR cache, so the next GetIBInfoList call
    ''' refetches and rebinds descriptions.
    ''' </summary>
    Public Shadows Sub InvalidateCache()
      IBInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Called by IBInfoList.ExecuteFetch once per reader row.
    ''' </summary>
    Friend Shared Function GetIBInfo(ByVal dr As Csla.Data.SafeDataReader) As IBInfo

      Return New IBInfo(dr)

    End Function

    ''' <summary>
    ''' Builds a blank entry that carries only the key parsed from "item:location"; all quantities
    ''' stay zero, and the default empty ID leaves both key parts empty.
    ''' </summary>
    Friend Shared Function EmptyIBInfo(Optional ByVal ID As String = "") As IBInfo

      Dim tObj1 As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
      Dim tObj2 As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString

      Dim tObj As New IBInfo
      tObj._itemCode = tObj1
      tObj._location = tObj2

      Return tObj

    End Function

    Private Sub New(ByVal dr As Csla.Data.SafeDataReader)

      Fetch(dr)

    End Sub

    ''' <summary>
    ''' Private so that instances come only from the two factories above.
    ''' </summary>
    Private Sub New()
      ' prevent direct creation
    End Sub

#End Region

#Region " Data Access "

    Private Sub Fetch(ByVal dr As Csla.Data.SafeDataReader)

      FetchObject(dr)

    End Sub

    ''' <summary>
    ''' SafeDataReader returns empty strings and zeros for database nulls, so Trim is never called
    ''' on Nothing.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As Csla.Data.SafeDataReader)

      _itemCode = dr.GetString("ITEM_CODE").Trim
      _location = dr.GetString("LOCATION").Trim
      _lookup = dr.GetString("LOOKUP").Trim
      _updated.Text = dr.GetString("UPDATED").Trim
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
      _stdCost = dr.GetDecimal("STD_COST")
      _latCost = dr.GetDecimal("LAT_COST")
      _aveCost = dr.GetDecimal("AVE_COST")
    End Sub

#End Region

#Region " Picking Calculation "

    ''' <summary>
    ''' Not loaded from the database; these hold working figures set by callers after the fetch.
    ''' </summary>
    Private _picking As Decimal
    Private _remains As Decimal

    ''' <summary>
    ''' Setting Picking overwrites Remains with Free plus the new value, so an outgoing pick must be
    ''' negative to lower it; e.g. Free 9 with Picking -4 gives Remains 5.
    ''' </summary>
    Public Property Picking() As Decimal
      Get
        Return _picking
      End Get
      Set(ByVal value As Decimal)
        _picking = value
        _remains = Free + _picking
      End Set
    End Property

    ''' <summary>
    ''' Setting Remains directly leaves Picking unchanged, and a later Picking assignment overwrites
    ''' it again.
    ''' </summary>
    Public Property Remains() As Decimal
      Get
        Return _remains
      End Get
      Set(ByVal value As Decimal)
        _remains = value
      End Set
    End Property

#End Region

#Region " Periodically Recalculate IBs "

    ''' <summary>
    ''' When tracer is Nothing, a local builder collects the messages and they are discarded on
    ''' return.
    ''' </summary>
    Public Shared Sub ReCalculateIBs(ByVal tracer As StringBuilder)

      If tracer Is Nothing Then tracer = New StringBuilder

      '----------------------------------------------------------------------------------------------------
      ' Reset all value first to zero
      '----------------------------------------------------------------------------------------------------
      Dim tSQL As String

      ' Zeroes balances and average cost for every row of the current entity first, so pairs that
      ' the next query does not return keep zero.
      tSQL = <Script> UPDATE [dbo].[SSRFLIT] SET [PHYSICAL]=0, [ON_ORDER] =0 , [AVE_COST] =0 WHERE [SUN_DB]='<%= Context.velvatixContext.CurrentBECode %>'
                          </Script>.Value.Trim

      Call SQLCommander.RunInsertUpdate(tSQL)

      Dim tTable As DataTable
      ' Selects distinct item/location pairs whose movements are flagged for physical or order
      ' updates, with a non-blank location and an item listed in SSRFITM for this entity.
      tSQL = <Script>SELECT ITEM_CODE, LOCATION FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %>
                                  WHERE (UPDTE_PHYS = 'Y' OR UPDTE_ORDR = 'Y') AND NOT LOCATION = ''
                                    AND ITEM_CODE IN
                                    (SELECT ITEM_CODE FROM SSRFITM WHERE SUN_DB='<%= Context.velvatixContext.CurrentBECode %>')
                                  GROUP BY ITEM_CODE, LOCATION  
                          </Script>.Value.Trim
      tTable = SQLCommander.Extract(tSQL)

      Dim tItemCode As String
      Dim tLocation As String
      Dim tOnOrderQty As Decimal
      Dim tPhysicalQty As Decimal
      For Each tRow As DataRow In tTable.Rows
        tItemCode = StrUtilities.DNz(tRow("ITEM_CODE"), String.Empty).Trim
        tLocation = StrUtilities.DNz(tRow("LOCATION"), String.Empty).Trim
        ' The update functions catch their own errors, log them and return 0, so the trace then
        ' reports 0 for that pair; this Catch keeps any other failure in one pair from stopping
        ' the loop.
        Try
          tOnOrderQty = Update_On_Order_Bal(tItemCode, tLocation)
          tracer.AppendFormat("Update on-order balance for {0} @ {1} = {2}", tItemCode, tLocation, tOnOrderQty)
          tracer.AppendLine()
          tPhysicalQty = Update_PhysicalQty_Bal(tItemCode, tLocation)
          Update_IB_AVE_Value(tItemCode, tLocation)
          tracer.AppendFormat("Update Physical balance for {0} @ {1} = {2}", tItemCode, tLocation, tPhysicalQty)
          tracer.AppendLine()
        Catch ex As Exception
          tracer.AppendFormat("->Error processing {0} @ {1}.", tItemCode, tLocation)
          tracer.AppendLine(ex.Message)
          TextLogger.Log(ex)
        End Try
      Next

      ' Balances were changed both by direct SQL and by IB saves, so the cached list is dropped.
      Call IBInfoList.InvalidateCache()

    End Sub

    ''' <summary>
    ''' On-order is the sum of overseas order-detail stock quantity minus the flagged movement
    ''' quantity, rounded; e.g. 100 ordered and 30 received gives 70. The IB record is created when
    ''' missing and saved only when the value changed.
    ''' </summary>
    Public Shared Function Update_On_Order_Bal(ByVal pItemCode As String, _
                                               ByVal pLocation As String) As Decimal


      Try
        Dim tSQL As String
        tSQL = <Script>
              SELECT SUM(STOCK_QTY) FROM SPMFDET<%= Context.velvatixContext.CurrentBECode %> 
                WHERE ITEM_CODE = @ITEM_CODE AND LOCATION = @LOCATION 
                AND ORD_STATUS = '<%= OrderStatus.OverSea %>' 
                           </Script>.Value
        Dim tOrderSQL As String
        ' ORIG_LINE_NO is compared as text, so only lines sorting after '000' count as receipts
        ' against orders.
        tOrderSQL = <Script>
              SELECT SUM(QUANTITY) FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> 
                WHERE ITEM_CODE = @ITEM_CODE AND LOCATION = @LOCATION 
                AND ORIG_LINE_NO > '000' AND UPDTE_ORDR = 'Y'
                           </Script>.Value

        Dim tParams As New Dictionary(Of String, String)
        tParams.Add("@ITEM_CODE", pItemCode)
        tParams.Add("@LOCATION", pLocation)

        Dim tOrderNew As Decimal
        Dim tGRL As Decimal
        ' QueryDecimal turns a NULL SUM, meaning no matching rows, into 0.
        tOrderNew = QueryDecimal(tSQL, tParams)
        tGRL = QueryDecimal(tOrderSQL, tParams)
        Dim tQty As Decimal = (tOrderNew - tGRL).RoundBV

        If IB.Exists(pItemCode, pLocation) Then
          Dim tIB As IB = IB.GetIB(pItemCode, pLocation)
          ' The field is written directly, so IamDirty marks the object before Save writes it.
          If Not tIB.OnOrder = tQty Then
            tIB._onOrder = tQty
            tIB.IamDirty()
            tIB.Save()
          End If
        Else
          ' A missing pair gets a new IB saved with only its on-order value set.
          Dim tIB As IB = IB.NewIB(pItemCode, pLocation)
          tIB._onOrder = tQty
          tIB.Save()
        End If

        Return tQty
      Catch ex As Exception
        TextLogger.Log("Update On Order Balance for item {0}@{1} failed.", pItemCode, pLocation)
        TextLogger.Log(ex)
      End Try

    End Function

    ''' <summary>
    ''' Physical stock is the net sum of movements flagged UPDTE_PHYS; e.g. a +50 receipt and a -20
    ''' issue give 30. The save rules match Update_On_Order_Bal.
    ''' </summary>
    Public Shared Function Update_PhysicalQty_Bal(ByVal pItemCode As String, _
                                                  ByVal pLocation As String) As Decimal


      Try
        Dim tOrderSQL As String
        tOrderSQL = <Script>
              SELECT SUM(QUANTITY) FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> 
                WHERE ITEM_CODE = @ITEM_CODE AND LOCATION = @LOCATION AND UPDTE_PHYS = 'Y' 
                           </Script>.Value

        Dim tParams As New Dictionary(Of String, String)
        tParams.Add("@ITEM_CODE", pItemCode)
        tParams.Add("@LOCATION", pLocation)

        Dim tQty As Decimal = 0
        tQty = QueryDecimal(tOrderSQL, tParams)
        tQty = tQty.RoundBV

        If IB.Exists(pItemCode, pLocation) Then
          Dim tIB As IB = IB.GetIB(pItemCode, pLocation)
          If Not tIB.Physical = tQty Then
            tIB._physical = tQty
            tIB.IamDirty()
            tIB.Save()
          End If
        Else
          Dim tIB As IB = IB.NewIB(pItemCode, pLocation)
          tIB._physical = tQty
          tIB.Save()
        End If

        Return tQty
      Catch ex As Exception
        TextLogger.Log("Update On Physical Balance for item {0}@{1} failed.", pItemCode, pLocation)
        TextLogger.Log(ex)
      End Try

    End Function

    ''' <summary>
    ''' Average cost is the absolute value of total LAT_VALUE divided by total quantity across the
    ''' location's family, rounded; e.g. value 300 over quantity 30 gives 10.
    ''' </summary>
    Public Shared Sub Update_IB_AVE_Value(ByVal pItemCode As String, _
                                          ByVal pLocation As String)


      Try

#Region "Get Location Family of Bonded Location"


        Dim tLocationList As List(Of LOInfo) = LOInfoList.GetLOInfo_Full(pLocation).GetLocationFamily

        ' Distinct keeps a location that appears more than once in the family from being bound
        ' twice.
        Dim tLocationArr As String() = _
          (From info As LOInfo In tLocationList _
           Select info.LocationCode _
          ).Distinct.ToArray

        Dim tParams As New Dictionary(Of String, String)
        tParams.Add("@ITEM_CODE", pItemCode)
        Dim tLocNames As New List(Of String)
        ' One named parameter per location, e.g. two locations give "@LOC0,@LOC1" for the IN
        ' clause, so location values never enter the SQL text.
        For i As Integer = 0 To tLocationArr.Length - 1
          tLocNames.Add("@LOC" & i.ToString)
          tParams.Add("@LOC" & i.ToString, tLocationArr(i))
        Next

        Dim tLocString As String = String.Join(",", tLocNames)

#End Region

        Dim tSQL As String = <Script>
              SELECT SUM([LAT_VALUE]) AS M_VALUE, SUM(QUANTITY) AS QTY FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> 
              WHERE ITEM_CODE = @ITEM_CODE AND LOCATION IN (<%= tLocString %>)
                           </Script>.Value.Trim
        Dim tTable As DataTable = QueryTable(tSQL, tParams)


        Dim tAverageCost As Decimal
        Dim tQty As Decimal
        Dim tValue As Decimal


        If tTable.Rows.Count = 0 Then
          tAverageCost = 0
        Else
          ' DNz maps NULL sums to 0 before rounding.
          tValue = CDec(StrUtilities.DNz(tTable.Rows.Item(0)("M_VALUE"), 0)).RoundBV
          tQty = CDec(StrUtilities.DNz(tTable.Rows.Item(0)("QTY"), 0)).RoundBV

          ' A zero net quantity leaves the stored average cost unchanged, which after the batch
          ' reset is 0.
          If tQty = 0 Then
            Exit Sub
          End If

          ' A negative total value gives 0; a positive value over a negative quantity still gives
          ' a positive cost through Math.Abs.
          If tValue >= 0 Then
            tAverageCost = Math.Abs(tValue / tQty).RoundBV
          Else
            tAverageCost = 0
          End If
        End If


        ' GetIB expects the record to exist; within ReCalculateIBs, the two preceding updates
        ' create it when missing.
        Dim tIB As IB = IB.GetIB(pItemCode, pLocation)

        tIB.AveCost = tAverageCost

        If tIB.IsDirty Then
          tIB.Save()
        End If

      Catch ex As Exception
        TextLogger.Log("Update average cost for item {0}@{1} failed.", pItemCode, pLocation)
        TextLogger.Log(ex)
      End Try

    End Sub

    ''' <summary>
    ''' Opens its own connection per call and binds every parameter as a string value through
    ''' AddWithValue.
    ''' </summary>
    Private Shared Function QueryTable(ByVal pSQL As String, ByVal pParams As Dictionary(Of String, String)) As DataTable

      Dim tTable As New DataTable
      Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
        cn.Open()
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
          cm.CommandType = CommandType.Text
          cm.CommandText = pSQL
          For Each tParam As KeyValuePair(Of String, String) In pParams
            cm.Parameters.AddWithValue(tParam.Key, tParam.Value)
          Next
          Using da As New SqlClient.SqlDataAdapter(cm)
            da.Fill(tTable)
          End Using
        End Using
      End Using
      Return tTable

    End Function

    ''' <summary>
    ''' Reads the first column of the first row; no rows or a NULL value give 0.
    ''' </summary>
    Private Shared Function QueryDecimal(ByVal pSQL As String, ByVal pParams As Dictionary(Of String, String)) As Decimal

      Dim tTable As DataTable = QueryTable(pSQL, pParams)
      If tTable.Rows.Count = 0 OrElse IsDBNull(tTable.Rows(0)(0)) Then Return 0
      Return CDec(tTable.Rows(0)(0))

    End Function

#End Region

  End Class

  <Serializable()> _
  Public Class IBInfoList
    Inherits Csla.ReadOnlyListBase(Of IBInfoList, IBInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Shared by every caller in the process; _DTB records which entity code the cached list
    ''' belongs to, and ExecuteFetch filters on it.
    ''' </summary>
    Private Shared _list As IBInfoList
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Exports full editable IB objects whose "item:location" string lies in the inclusive text
    ''' range to an XML file and returns the row count. E.g. the range "A100" to "A199" includes
    ''' "A100:L1" but not "A199:L1", which sorts after "A199".
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer

      Dim tTable As New DataTable(GetType(IB).ToString)
      Dim tAdapter As New Csla.Data.ObjectAdapter

      ' Access full editable IB list from DL
      For Each tInfo As IBInfo In IBInfoList.GetIBInfoList
        If tInfo.ToString >= Code_From And _
           tInfo.ToString <= Code_To Then
          tAdapter.Fill(tTable, IB.GetBO(tInfo.ToString))
        End If
      Next

      Try
        ' Removes the framework state columns that ObjectAdapter copied from the business objects,
        ' so only data properties reach the file.
        tTable.Columns.Remove("IsNew")
        tTable.Columns.Remove("IsValid")
        tTable.Columns.Remove("IsSavable")
        tTable.Columns.Remove("IsDeleted")
        tTable.Columns.Remove("IsDirty")
        tTable.Columns.Remove("BrokenRulesCollection")
      Catch ex As Exception

      End Try

      For Each tColumn As DataColumn In tTable.Columns
        ' Attribute mapping writes each column as an attribute of its row element, not as a child
        ' element.
        tColumn.ColumnMapping = MappingType.Attribute
      Next

      tTable.WriteXml(FileName)

      Return tTable.Rows.Count

    End Function

    Public Shared Function GetPhysicalQtyByKey(ByVal Key As String) As Decimal

      ' Sums Physical over entries whose identity equals Key; it returns 0 when none match.
      GetPhysicalQtyByKey = 0

      For Each tInfo As IBInfo In IBInfoList.GetIBInfoList
        If tInfo.ToString = Key Then
          GetPhysicalQtyByKey = GetPhysicalQtyByKey + tInfo.Physical
        End If
      Next

    End Function

    Private Sub New()

      ' Prevent direct creation
      _DTB = Context.velvatixContext.CurrentBECode

    End Sub

    Public Shared Function GetIBInfoList() As IBInfoList

      ' The cache is reused only while it exists and the entity code is unchanged; a code switch
      ' forces a fresh fetch.
      If Not _list Is Nothing AndAlso _DTB = Context.velvatixContext.CurrentBECode Then

      Else
        _DTB = Context.velvatixContext.CurrentBECode
        _list = Csla.DataPortal.Fetch(Of IBInfoList)( _
          New IBInfoList.FilterCriteria())

        ' Bind IR information
        Dim tIR As IRInfo = IRInfo.EmptyIRInfo
        For Each tIB As IBInfo In _list
          If IRInfoList.ContainsCode(tIB.ItemCode, tIR) Then
            tIB._descriptn = tIR.Descriptn
            tIB._longDescriptn = tIR.LongDescriptn
          End If
        Next
      End If

      Return _list

    End Function

    Public Shared Sub InvalidateCache()

      ' Also clears the IR list cache so descriptions are rebound on the next fetch.
      _list = Nothing
      IRInfoList.InvalidateCache()

    End Sub

#Region " Retrieve IB by IBCode "

    Public Shared Function GetIBInfo(ByVal IBCode As String) As IBInfo

      ' Create an empty IBInfo
      GetIBInfo = IBInfo.EmptyIBInfo(IBCode)
      ContainsCode(IBCode, GetIBInfo)

    End Function

    Public Shared Function GetDescription(ByVal IBCode As String) As String
      Return CStr(IIf(GetIBInfo(IBCode) Is Nothing, String.Empty, GetIBInfo(IBCode).Description))
    End Function

    ''' <summary>
    ''' Matches the full "item:location" identity exactly; RetInfo is left unchanged when nothing
    ''' matches.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal ID As String, Optional ByRef RetInfo As IBInfo = Nothing) As Boolean

      For Each tInfo As IBInfo In From info As IBInfo In IBInfoList.GetIBInfoList _
                                 Where info.ToString.Equals(ID)
        If tInfo.ToString = ID Then
          RetInfo = tInfo
          Return True
        End If
      Next

      Return False

    End Function

    ''' <summary>
    ''' Returns the first entry for the item in list order; the fetch sorts by item then location,
    ''' so this is the lowest-sorting location.
    ''' </summary>
    Public Shared Function ContainsItem(ByVal Code As String, Optional ByRef RetInfo As IBInfo = Nothing) As Boolean

      'LookAt item code ONLY regardless of Location
      For Each tInfo As IBInfo In From info As IBInfo In IBInfoList.GetIBInfoList _
                                 Where info.ItemCode.Trim.Equals(Code.Trim)
        RetInfo = tInfo
        Return True
      Next

      Return False

    End Function

#End Region

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria

    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

      ' The read-only list is unlocked and its change events are suppressed while rows are added,
      ' then both are restored.
      RaiseListChangedEvents = False
      IsReadOnly = False

      Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
        cn.Open()
        Me.ExecuteFetch(cn, criteria)
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

    Private Overloads Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As FilterCriteria)

      Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
        cm.CommandType = CommandType.Text
        ' Sorting by item and location gives the list order that ContainsItem relies on.
        cm.CommandText = <Script>SELECT * FROM SSRFLIT WHERE SUN_DB ='<%= _DTB %>' ORDER BY ITEM_CODE, LOCATION</Script>.Value
        Using sdr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
          Dim tItemBin As IBInfo
          While sdr.Read
            tItemBin = IBInfo.GetIBInfo(sdr)
            Me.Add(tItemBin)
          End While
        End Using
      End Using

    End Sub


#End Region

  End Class
End Namespace
