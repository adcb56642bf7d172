' Loads maintenance-event rows from velvatix_REM_EVENT into read-only PEVInfo items. It keeps one
' shared PEVInfoList and a line-number dictionary cached per business-entity code, and offers
' lookups, row locking, XML export and report datasets over them. GetPEVInfoList fills the cache
' through DataPortal_Fetch, and GetPEVDic indexes that cache by each item's Code for ContainsCode
' and GetPEVInfo. The shared _DTB records which entity code the cache belongs to; the constructor
' and factory methods compare it with the current context and call InvalidateCache when it
' changes. PEVProcessor turns one PEV into a one-row table through evaluated mapping rules and
' hands tables to an importer chosen by ObjectType.
Imports System.Data
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports IWorkSheet = velvatix.BO.IQueryWorkSheet

Namespace RE
#Region "PEVInfoList (Read Only collection)"
  <Serializable()> _
  Partial Public Class PEVInfo
    Inherits ReadOnlyBase(Of PEVInfo)
    Implements System.IComparable
    Implements Helper.IInfo
    Implements ILockable
    ''' <summary>
    ''' The event's line number and its identity. GetIdValue, CompareTo, Code (and so the cache
    ''' dictionary key) and the WHERE clauses of the lock updates all use it.
    ''' </summary>
    Private _lineNo As Integer
    Private _eventType As String
    ''' <summary>
    ''' Date fields are held as SmartDate and exposed only as their Text. The numeric fields below
    ''' are SmartFloat, exposed as Decimal through Float.
    ''' </summary>
    Private _eventDate As Helper.SmartDate
    Private _clientId As String
    Private _propertyId As String
    Private _contractId As String
    Private _location As String
    Private _assetCode As String
    Private _accntCode As String
    Private _descriptn As String
    Private _notes As String
    Private _evValue0 As Helper.SmartFloat
    Private _evValue1 As Helper.SmartFloat
    Private _evValue3 As Helper.SmartFloat
    Private _evValue2 As Helper.SmartFloat
    Private _evValue4 As Helper.SmartFloat
    Private _evValue5 As Helper.SmartFloat
    Private _evValue6 As Helper.SmartFloat
    Private _evValue7 As Helper.SmartFloat
    Private _evValue8 As Helper.SmartFloat
    Private _evValue9 As Helper.SmartFloat
    Private _evDate1 As Helper.SmartDate
    Private _evDate2 As Helper.SmartDate
    Private _evDate3 As Helper.SmartDate
    Private _evDate4 As Helper.SmartDate
    Private _evDate5 As Helper.SmartDate
    Private _ncRe0 As String
    Private _ncRe1 As String
    Private _ncRe2 As String
    Private _ncRe3 As String
    Private _ncRe4 As String
    Private _ncRe5 As String
    Private _ncRe6 As String
    Private _ncRe7 As String
    Private _ncRe8 As String
    Private _ncRe9 As String
    Private _evDesc1 As String
    Private _evDesc2 As String
    Private _evDesc3 As String
    Private _evDesc4 As String
    Private _evDesc5 As String
    ''' <summary>
    ''' LockEvent sets this to "Y" and UnLockEvent sets it to an empty string. isLocked reads lock
    ''' state from this field, not from the database.
    ''' </summary>
    Private _locked As String
    Private _lockedBy As String
    Private _updated As Helper.SmartDate
    Private _updatedBy As String

    Public ReadOnly Property LineNo() As Integer
      Get
        Return _lineNo
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Type
    ''' </summary> 	
    Public ReadOnly Property EventType() As String
      Get
        Return _eventType
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Date
    ''' </summary> 	
    Public ReadOnly Property EventDate() As String
      Get
        Return _eventDate.Text
      End Get
    End Property

    ''' <summary> 
    ''' Property Owner (Client)
    ''' </summary> 	
    Public ReadOnly Property ClientId() As String
      Get
        Return _clientId
      End Get
    End Property

    ''' <summary> 
    ''' RE Property Code
    ''' </summary> 	
    Public ReadOnly Property PropertyId() As String
      Get
        Return _propertyId
      End Get
    End Property

    Public ReadOnly Property ContractId() As String
      Get
        Return _contractId
      End Get
    End Property

    Public ReadOnly Property Location() As String
      Get
        Return _location
      End Get
    End Property

    Public ReadOnly Property AssetCode() As String
      Get
        Return _assetCode
      End Get
    End Property

    Public ReadOnly Property AccntCode() As String
      Get
        Return _accntCode
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Description
    ''' </summary> 	
    Public ReadOnly Property Descriptn() As String
      Get
        Return _descriptn
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property Notes() As String
      Get
        Return _notes
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue0() As Decimal
      Get
        Return _evValue0.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue1() As Decimal
      Get
        Return _evValue1.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue3() As Decimal
      Get
        Return _evValue3.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue2() As Decimal
      Get
        Return _evValue2.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue4() As Decimal
      Get
        Return _evValue4.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue5() As Decimal
      Get
        Return _evValue5.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue6() As Decimal
      Get
        Return _evValue6.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue7() As Decimal
      Get
        Return _evValue7.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue8() As Decimal
      Get
        Return _evValue8.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Number
    ''' </summary> 	
    Public ReadOnly Property EvValue9() As Decimal
      Get
        Return _evValue9.Float
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Date
    ''' </summary> 	
    Public ReadOnly Property EvDate1() As String
      Get
        Return _evDate1.Text
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Date
    ''' </summary> 	
    Public ReadOnly Property EvDate2() As String
      Get
        Return _evDate2.Text
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Date
    ''' </summary> 	
    Public ReadOnly Property EvDate3() As String
      Get
        Return _evDate3.Text
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Date
    ''' </summary> 	
    Public ReadOnly Property EvDate4() As String
      Get
        Return _evDate4.Text
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Date
    ''' </summary> 	
    Public ReadOnly Property EvDate5() As String
      Get
        Return _evDate5.Text
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe0() As String
      Get
        Return _ncRe0
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe1() As String
      Get
        Return _ncRe1
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe2() As String
      Get
        Return _ncRe2
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe3() As String
      Get
        Return _ncRe3
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe4() As String
      Get
        Return _ncRe4
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe5() As String
      Get
        Return _ncRe5
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe6() As String
      Get
        Return _ncRe6
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe7() As String
      Get
        Return _ncRe7
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe8() As String
      Get
        Return _ncRe8
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property NcRe9() As String
      Get
        Return _ncRe9
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property EvDesc1() As String
      Get
        Return _evDesc1
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property EvDesc2() As String
      Get
        Return _evDesc2
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property EvDesc3() As String
      Get
        Return _evDesc3
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property EvDesc4() As String
      Get
        Return _evDesc4
      End Get
    End Property

    ''' <summary> 
    ''' Maintenance Event Note
    ''' </summary> 	
    Public ReadOnly Property EvDesc5() As String
      Get
        Return _evDesc5
      End Get
    End Property

    ''' <summary> 
    ''' Locking Status
    ''' </summary> 	
    Public ReadOnly Property Locked() As String
      Get
        Return _locked
      End Get
    End Property

    ''' <summary> 
    ''' Locked By
    ''' </summary> 	
    Public ReadOnly Property LockedBy() As String
      Get
        Return _lockedBy
      End Get
    End Property

    ''' <summary> 
    ''' DateTime Updated
    ''' </summary> 	
    Public ReadOnly Property Updated() As String
      Get
        Return _updated.Text
      End Get
    End Property

    ''' <summary> 
    ''' Updated By
    ''' </summary> 	
    Public ReadOnly Property UpdatedBy() As String
      Get
        Return _updatedBy
      End Get
    End Property

    ''' <summary>
    ''' Identity is the line number alone, the same value that CompareTo and Code use.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
      Return _lineNo
    End Function

    ''' <summary>
    ''' Compares by line number only. The argument is turned into text, trimmed and converted with
    ''' ToInteger, so it may be an integer or numeric text. Example: with _lineNo 7, CompareTo(" 12
    ''' ") gives -1 and CompareTo(7) gives 0.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
      Dim lc As String
      Dim lcnum As Integer
      lc = IDObject.ToString
      lcnum = lc.Trim.ToInteger

      If _lineNo < lcnum Then
        Return -1
      ElseIf _lineNo > lcnum Then
        Return 1
      Else
        Return 0
      End If

    End Function

    ReadOnly Property Code As String Implements Helper.IInfo.Code
      Get
        Return _lineNo
      End Get
    End Property

    ''' <summary>
    ''' The generic lookup value is the event type, and Description below is the notes, so
    ''' GetDescription returns an event's notes.
    ''' </summary>
    ReadOnly Property LookUp As String Implements Helper.IInfo.LookUp
      Get
        Return _eventType
      End Get
    End Property

    ReadOnly Property Description As String Implements Helper.IInfo.Description
      Get
        Return _notes
      End Get
    End Property

    ''' <summary>
    ''' Clears the shared list and dictionary cache used by every PEVInfo, not just this item.
    ''' </summary>
    Public Sub InvalidateCache()
      PEVInfoList.InvalidateCache()


    End Sub

#Region "ILockable"

    ''' <summary>
    ''' Acts only when the event is not locked, so an existing lock and its owner are never
    ''' overwritten. The fields are set in memory before the UPDATE runs, and cleared again when
    ''' the stored row is already locked.
    ''' </summary>
    Sub LockEvent()
      If Not isLocked() Then
        _locked = "Y"
        _lockedBy = velvatix.Helper.Context.velvatixContext.CurrentUserCode
        ' The WHERE clause only matches rows whose stored LOCKED is not 'Y', with NULL counted as
        ' empty. If the row is already locked in the table, the update touches zero rows and the
        ' next line undoes the in-memory lock.
        Dim lcsql As String = <script>UPDATE velvatix_REM_EVENT SET LOCKED='<%= _locked %>', LOCKED_BY='<%= _lockedBy %>' WHERE LINE_NO = <%= _lineNo %> AND NOT ISNULL(LOCKED,'') = 'Y'</script>.Value.Trim
        If SQLCommander.RunInsertUpdate(lcsql, "", 0) = 0 Then _locked = String.Empty : _lockedBy = String.Empty
      End If
    End Sub

    ''' <summary>
    ''' Acts only when this copy is marked locked. The in-memory fields are cleared first. The row
    ''' is then cleared by line number alone, whoever holds the lock, and the affected-row count is
    ''' ignored.
    ''' </summary>
    Sub UnLockEvent()
      If isLocked() Then
        _locked = String.Empty
        _lockedBy = String.Empty
        Dim lcsql As String = <script>UPDATE velvatix_REM_EVENT SET LOCKED='', LOCKED_BY='' WHERE LINE_NO = <%= _lineNo %></script>.Value.Trim
        SQLCommander.RunInsertUpdate(lcsql, "", 0)
      End If
    End Sub

#End Region


#Region "Data access"

    ''' <summary>
    ''' Builds one item from the reader's current row. DataPortal_Fetch advances the reader and
    ''' calls this once per row.
    ''' </summary>
    Friend Shared Function GetPEVInfo(ByVal dr As Csla.Data.SafeDataReader) As PEVInfo
      Return New PEVInfo(dr)
    End Function

    ''' <summary>
    ''' Returns an item with only the line number set (0 when omitted, since Nothing is 0 for
    ''' Integer). GetPEVInfo and ContainsCode return it for line numbers not in the cache.
    ''' </summary>
    Friend Shared Function EmptyPEVInfo(Optional ByVal pLineNo As Integer = Nothing) As PEVInfo
      Dim CustomInfo As New PEVInfo
      CustomInfo._lineNo = pLineNo
      Return CustomInfo
    End Function

#End Region

#Region "ILockable Implementation"

    ''' <summary>
    ''' Lock state comes from the in-memory _locked value, matched against "Y" by the MatchesRegExp
    ''' helper. A lock placed in the table after this item was loaded is not seen here.
    ''' </summary>
    Function isLocked() As Boolean Implements ILockable.IsLocked
      Return _locked.MatchesRegExp("Y", True)
    End Function
    Function isLockedBy() As String Implements ILockable.IsLockedBy
      Return _lockedBy
    End Function

    ''' <summary>
    ''' This is always False. LockMe returns Nothing, which is False for a Boolean, and LockMyFamily
    ''' always returns True.
    ''' </summary>
    Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
      Return False
    End Function

    ''' <summary>
    ''' Returns the same localized text whatever the lock state.
    ''' </summary>
    Function LockingMessage() As String Implements ILockable.LockingMessage
      Return SatResourceProxy.ResStr("This event has been released, no further editing")
    End Function

    Function LockMe() As Boolean Implements ILockable.LockMe
      Return Nothing
    End Function

    Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
      Return True
    End Function

#End Region


  End Class

#End Region
  <Serializable()> _
  Public Class PEVInfoList
    Inherits ReadOnlyListBase(Of PEVInfoList, PEVInfo)
    Implements IQueryWorkSheet
    ''' <summary>
    ''' Shared cache of all events for the entity code in _DTB. GetPEVInfoList fills it and
    ''' InvalidateCache clears it.
    ''' </summary>
    Private Shared _list As PEVInfoList
    ''' <summary>
    ''' Index of _list keyed by each item's Code text, built lazily by GetPEVDic.
    ''' </summary>
    Private Shared _pevDic As Dictionary(Of String, PEVInfo)
    ''' <summary>
    ''' Business-entity code the cached data belongs to. It also filters the default fetch query and
    ''' both GetDataset queries.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Shared lock object that serializes DataPortal_Fetch across all instances.
    ''' </summary>
    Private Shared _lockObj As New Object

#Region " Transfer Out "
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
      Dim dt As New DataTable(GetType(PEV).ToString)
      Dim adapter As New Csla.Data.ObjectAdapter
      For Each itm In GetPEVInfoList()
        ' The range bounds are read as line numbers, so this range test compares integers.
        If itm.LineNo >= Code_From.Trim.ToInteger AndAlso itm.LineNo <= Code_To.Trim.ToInteger _
          Then adapter.Fill(dt, PEV.GetBO(itm.ToString))
      Next

      ' Drops the CSLA state columns that the business objects bring into the table. The removals
      ' run in order, so the first one that fails (for example when no item was in range and the
      ' table has no columns) skips the rest, and the error is discarded.
      Try
        dt.Columns.Remove("IsNew")
        dt.Columns.Remove("IsValid")
        dt.Columns.Remove("IsSavable")
        dt.Columns.Remove("IsDeleted")
        dt.Columns.Remove("IsDirty")
        dt.Columns.Remove("BrokenRulesCollection")
      Catch ex As Exception

      End Try

      ' Attribute mapping makes WriteXml write each field as an attribute of the row element
      ' instead of as a child element.
      For Each dc As DataColumn In dt.Columns
        dc.ColumnMapping = MappingType.Attribute
      Next
      dt.WriteXml(FileName)
      Return dt.Rows.Count
    End Function
#End Region

#Region " Report Override"
    ''' <summary>
    ''' Clears the cache first so the report reads fresh rows for the current entity. It then
    ''' flattens every cached PEVInfo into one DataTable with ObjectShredder, so the result always
    ''' holds that single table.
    ''' </summary>
    Overloads Shared Function GetMyReportDataset() As List(Of DataTable)
      InvalidateCache()
      Dim results As New List(Of DataTable)
      Dim sh As New ObjectShredder(Of PEVInfo)
      Dim mixlist = GetPEVInfoList.ToList
      results.Add(sh.Shred(mixlist, Nothing, LoadOption.OverwriteChanges))
      Return results
    End Function
#End Region

    ''' <summary>
    ''' Builds report tables for the items in this list: one query for their event rows and one for
    ''' the properties they refer to.
    ''' </summary>
    Public Function GetDataset() As List(Of DataTable)
      Dim lst = Me.ToList
      ' An empty list would leave the IN lists below empty, so it is stopped here with a
      ' business-rule message.
      If lst.Count = 0 Then velvatix.Helper.ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("The list is empty"))

      ' Distinct property IDs become a quoted, comma-separated SQL list with embedded quotes
      ' doubled. Example: A'1 and B7 give 'A''1','B7'.
      Dim ary = (From itm In lst Select String.Format("'{0}'", Replace(itm.PropertyId, "'", "''")) Distinct).ToArray
      Dim propids = String.Join(",", ary)

      ' Line numbers are integers, so they are listed unquoted, for example 3,8,11.
      Dim blnary = (From itm In lst Select String.Format("{0}", itm.LineNo) Distinct).ToArray
      Dim pevids = String.Join(",", blnary)
      Dim results As New List(Of DataTable)

      Dim sql As String = String.Empty

      ' Both queries filter on the shared _DTB rather than reading the current context.
      sql = <script>SELECT * FROM velvatix_REM_EVENT WHERE DTB = '<%= _DTB %>' AND LINE_NO IN (<%= pevids %>)</script>.Value.Trim
      Dim dtPEV = SecureSQLCommander.Extract(sql, GetType(PEV).ToString, "")
      ' Each extracted table is renamed, PEV and then PRO, and they are returned in that order.
      dtPEV.TableName = "PEV"
      results.Add(dtPEV)

      sql = <script>SELECT * FROM velvatix_REM_PROPERTY WHERE DTB = '<%= _DTB %>' AND PROPERTY_ID IN (<%= propids %>)</script>.Value.Trim
      Dim dtPRO = SecureSQLCommander.Extract(sql, GetType(PRO).ToString, "")
      dtPRO.TableName = "PRO"
      results.Add(dtPRO)

      Return results
    End Function


#Region "Factriy Methods"

    ''' <summary>
    ''' Every new list, including those created by DataPortal, records the current entity code. If
    ''' that code differs from the cached one, the shared cache is cleared first so stale items are
    ''' not served.
    ''' </summary>
    Private Sub New()
      If Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode Then InvalidateCache()
      _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Returns the cached item for a line number, or an empty item carrying that number when none
    ''' exists, so callers never get Nothing.
    ''' </summary>
    Public Shared Function GetPEVInfo(ByVal pLineNo As Integer) As PEVInfo
      Dim customInfo As PEVInfo = PEVInfo.EmptyPEVInfo(pLineNo)
      ContainsCode(pLineNo, customInfo)
      Return customInfo
    End Function
    ''' <summary>
    ''' For an unknown line number this returns the notes of an empty item.
    ''' </summary>
    Public Shared Function GetDescription(ByVal pLineNo As Integer) As String
      Return GetPEVInfo(pLineNo).Description
    End Function

    ''' <summary>
    ''' Fetches every event of the current entity once and reuses the list until the entity code
    ''' changes or InvalidateCache runs. _DTB is updated before the fetch, so the constructor and
    ''' the default query both see the new code.
    ''' </summary>
    Public Shared Function GetPEVInfoList() As PEVInfoList
      If _list Is Nothing _
      Or Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode Then
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        _list = DataPortal.Fetch(Of PEVInfoList)(New FilterCriteria())
      End If
      Return _list
    End Function

    ''' <summary>
    ''' Returns a new empty list, clearing the cache first if the entity changed.
    ''' </summary>
    Public Shared Function EmptyPEVInfoList() As PEVInfoList
      If Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode Then InvalidateCache()
      Return New PEVInfoList
    End Function

    ''' <summary>
    ''' Runs an uncached query for one property's events in the current entity, with quotes in the
    ''' property ID doubled (A'1 becomes A''1). The result does not touch _list.
    ''' </summary>
    Public Shared Function GetPEVInfoListByPropertyId(pPropertyId As String) As PEVInfoList
      If Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode Then InvalidateCache()
      Dim sqlstatement As String = <Script>SELECT * FROM velvatix_REM_EVENT WHERE DTB='<%= velvatix.Helper.Context.velvatixContext.CurrentBECode %>' AND PROPERTY_ID='<%= Replace(pPropertyId, "'", "''") %>'</Script>.Value.Trim
      Dim lcFilteCrit As FilterCriteria = New FilterCriteria
      lcFilteCrit._SqlText = sqlstatement
      Return DataPortal.Fetch(Of PEVInfoList)(lcFilteCrit)
    End Function

    ''' <summary>
    ''' Runs whatever SQL the query definition builds, bypassing the cache. The fetch uses that text
    ''' instead of the default query.
    ''' </summary>
    Public Shared Function GetPEVInfoListByQD(ByVal _qd As SQLBuilder.QD) As PEVInfoList
      If Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode Then InvalidateCache()
      Dim lpList As PEVInfoList
      Dim sqlstatement As String = _qd.BuildSQL("", "")
      Dim lcFilterCrit As FilterCriteria = New FilterCriteria
      lcFilterCrit._SqlText = sqlstatement
      lpList = DataPortal.Fetch(Of PEVInfoList)(lcFilterCrit)
      Return lpList
    End Function

    ''' <summary>
    ''' Turns name/value pairs into filters on the maintenance-event inquiry. Each key is
    ''' upper-cased and prefixed, so propertyId becomes PEV\PROPERTYID. Only keys matching a field
    ''' of qd.AnalQ0 become filters, with the value stored in FilterFrom. Unknown keys are skipped
    ''' silently, and an empty dictionary leaves the inquiry with no filters.
    ''' </summary>
    Public Shared Function GetPEVInfoListByDic(ByVal dic As Dictionary(Of String, String)) As PEVInfoList
      Dim qd = SQLBuilder.QDFactory.BuildMainternanceEventInquiry
      ' The inquiry's own filters are removed so that only the dictionary's entries apply.
      qd.Filters.Clear()

      For Each kv In dic
        Dim pk = String.Format("PEV\{0}", kv.Key.ToUpper)
        Dim fld As SQLBuilder.Field = Nothing
        If SQLBuilder.SelectionList.ContainsField(qd.AnalQ0, pk, fld) Then
          fld.FilterFrom = kv.Value
          qd.AddFilter(fld)
        End If
      Next
      Return GetPEVInfoListByQD(qd)
    End Function

    ''' <summary>
    ''' Wraps existing items in a new list. Read-only mode is lifted only while adding, and
    ''' list-changed events are suppressed during the load and turned back on at the end.
    ''' </summary>
    Public Shared Function BuildList(ByVal fulllist As List(Of PEVInfo)) As PEVInfoList
      Dim listtoreturn As New PEVInfoList
      listtoreturn.RaiseListChangedEvents = False
      listtoreturn.IsReadOnly = False
      For Each itm In fulllist
        listtoreturn.Add(itm)
      Next
      listtoreturn.IsReadOnly = True
      listtoreturn.RaiseListChangedEvents = True
      Return listtoreturn
    End Function

    ''' <summary>
    ''' Clears both caches, so the next GetPEVInfoList or GetPEVDic call fetches from the database
    ''' again.
    ''' </summary>
    Public Shared Sub InvalidateCache()
      _list = Nothing
      _pevDic = Nothing
    End Sub

    ''' <summary>
    ''' Always sets RetInfo: to the cached item when found, otherwise to an empty item with that
    ''' line number. The Integer is converted to text for the lookup, so 42 looks up the key "42",
    ''' the same form Code produces.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pLineNo As Integer, Optional ByRef RetInfo As PEVInfo = Nothing) As Boolean
      RetInfo = PEVInfo.EmptyPEVInfo(pLineNo)
      If GetPEVDic().ContainsKey(pLineNo) Then
        RetInfo = GetPEVDic()(pLineNo)
        Return True
      Else
        Return False
      End If

    End Function

    ''' <summary>
    ''' Validation rule that reads the named property from the target by late binding. An empty
    ''' value passes. A value that is not a cached line number breaks the rule with a NOSUCHITEM
    ''' message naming PEV and the value.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Dim strValue As String = CallByName(Target, e.PropertyName, CallType.Get)
      If String.IsNullOrEmpty(strValue) Then Return True ' if nothing - don't check rule
      Dim lpInfo As PEVInfo = Nothing
      ' Non-numeric text fails the parse and produces a broken-rule description.
      Dim lineNo As Integer
      If Integer.TryParse(strValue, lineNo) AndAlso ContainsCode(lineNo, lpInfo) Then
        Return True
      Else
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), _
        SatResourceProxy.ResStr("PEV"), strValue)
        Return False
      End If
    End Function

#Region " Data Access "

    ' called to load data from the database
    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
      ' Fetches are serialized on the shared lock, so concurrent loads of different lists do not
      ' interleave.
      SyncLock _lockObj
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        Using cn As New SqlClient.SqlConnection(Helper.Database.LanletecConnection)
          cn.Open()
          Using cm = cn.CreateSQLCommand
            cm.CommandType = CommandType.Text

            ' An empty _SqlText selects the default query: every event of the entity in _DTB.
            If Not String.IsNullOrEmpty(criteria._SqlText) Then
              cm.CommandText = criteria._SqlText
            Else
              cm.CommandText = <SqlText>SELECT * FROM velvatix_REM_EVENT WHERE DTB='<%= _DTB %>'</SqlText>.Value.Trim
            End If
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
              While dr.Read
                Dim pEvent = PEVInfo.GetPEVInfo(dr)
                Me.Add(pEvent)
              End While
            End Using
          End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
      End SyncLock
    End Sub

    ''' <summary>
    ''' Built on first use from the cached list, or rebuilt when the entity code differs.
    ''' Dictionary.Add throws if two items share a line number.
    ''' </summary>
    Private Shared Function GetPEVDic() As Dictionary(Of String, PEVInfo)
      If _pevDic Is Nothing _
      Or Not _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode Then
        _pevDic = New Dictionary(Of String, PEVInfo)
        For Each itm In GetPEVInfoList()
          _pevDic.Add(itm.Code, itm)
        Next
      End If
      Return _pevDic

    End Function

#End Region

#Region "IWorkSheet"


    ''' <summary>
    ''' Only "L" is mapped here, to Lock; every other shortcut goes to the shared Action mapping.
    ''' </summary>
    Public Function CommandOf(shortcut As String) As String Implements IWorkSheet.CommandOf
      If shortcut = "L" Then Return "Lock"
      Return Helper.Action.CommandOf(shortcut)
    End Function

    Public Function ExtendedDescriptn() As String Implements IWorkSheet.ExtendedDescriptn
      Return String.Empty
    End Function

    Public Function IconName() As String Implements IWorkSheet.IconName
      Return "PEV"
    End Function

    Public Function IsolatedFileName() As String Implements IWorkSheet.IsolatedFileName
      Return "MaintenanceEvents"
    End Function

    ''' <summary>
    ''' Returns the commands offered for this worksheet in this order, with the "|" and "Seperator"
    ''' entries passed through as given.
    ''' </summary>
    Public Function myCommands() As String() Implements IWorkSheet.myCommands
      Dim lst As New List(Of String)
      lst.Add("View")
      lst.Add("Create")
      lst.Add("Amend")
      lst.Add("Delete")
      lst.Add("|")
      lst.Add("Lock")
      lst.Add("Seperator")
      lst.Add("Document")
      Return lst.ToArray
    End Function

    Public Function myFullName() As String Implements IWorkSheet.myFullName
      Return Me.GetType.ToClassSchemaName
    End Function

    ''' <summary>
    ''' Nothing is posted and the result is always 0. UnlockAll below does nothing.
    ''' </summary>
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IWorkSheet.PostRevision
      Return 0
    End Function

    Public Sub UnlockAll() Implements IWorkSheet.UnlockAll

    End Sub

#End Region


    ''' <summary>
    ''' Carries optional SQL text to DataPortal_Fetch. It is Serializable so it can pass through the
    ''' DataPortal.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
      Public _SqlText As String = String.Empty

      Public Sub New()
      End Sub
    End Class

#End Region
  End Class
End Namespace

Namespace RE
  Public Class PEVProcessor
    Private _objectType As String
    ReadOnly Property ObjectType As String
      Get
        Return _objectType
      End Get
    End Property
    Private _objID As String
    ReadOnly Property ObjID As String
      Get
        Return _objID
      End Get
    End Property
    Private _mappingRules As String

    ''' <summary>
    ''' Always returns an empty dictionary, so Process(PEV) builds a table with no columns.
    ''' </summary>
    Public Function GetMappingRules() As Dictionary(Of String, String)
      Dim dic As New Dictionary(Of String, String)
      Return dic
    End Function
    ''' <summary>
    ''' Tables for the ARJILine type go to ARJI.Import; every other type goes to
    ''' RefDataImporter.Import with an empty dictionary.
    ''' </summary>
    Public Sub Process(ByVal pSourceDate As DataTable)
      Dim dic As New Dictionary(Of String, String)
      If ObjectType = GetType(ARJILine).ToString Then
        ARJI.Import(pSourceDate) ' separate logic for ARJI
      Else
        RefDataImporter.Import(ObjectType, pSourceDate, dic)
      End If
    End Sub
    ''' <summary>
    ''' Builds a one-row table from a PEV. Each mapping rule's key names a text column, and its
    ''' value is an expression, evaluated against the PEV's environment functions, that becomes the
    ''' column default. Columns are added before NewRow so the single row takes those defaults.
    ''' Example: a rule X whose expression yields "5" gives a column X holding "5". A Nothing
    ''' argument does nothing.
    ''' </summary>
    Public Sub Process(ByVal pPEV As PEV)
      If pPEV Is Nothing Then Exit Sub
      Dim dic As Dictionary(Of String, String) = BO.BOFactory.Obj2Dictionary(pPEV)
      Dim mappingrules As Dictionary(Of String, String) = GetMappingRules()
      Dim dt As New DataTable(ObjectType)
      Dim par As New Helper.Evaluator(Helper.eParserSyntax.CSharp, False)
      par.AddEnvironmentFunctions(pPEV)
      For Each kv As KeyValuePair(Of String, String) In mappingrules
        Dim col As New DataColumn(kv.Key, GetType(String)) With {.DefaultValue = par.Parse(kv.Value).ToString}
        dt.Columns.Add(col)
      Next
      Dim dr = dt.NewRow
      dt.Rows.Add(dr)
      ' Environment functions are removed only after every rule has been parsed. If Parse throws,
      ' this line is skipped.
      par.RemoveEnvironmentFunctions(pPEV)
      Process(dt)
    End Sub
  End Class

End Namespace
