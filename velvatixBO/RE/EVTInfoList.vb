' Loads event-type reference records from the velvatix_RFMSC table and exposes them as read-only
' EVTInfo objects, cached in one shared EVTInfoList per business-entity code. GetEVTInfoList
' fetches through the CSLA data portal into DataPortal_Fetch, which keeps rows whose VELVATIX_TB
' is "PEV" and whose VELVATIX_DB matches the current code, and builds each EVTInfo from the row's
' PSM_DATA XML attributes. GetEVTDic indexes that cached list by code, and lookups such as
' ContainsCode and GetEVTInfo go through the index. InvalidateCache clears the list and the index
' together, so the next call reloads both. TransferOut and GetMyReportDataset turn the cached list
' into DataTables for XML export and reporting.
Imports System.Linq.Expressions
Imports System.Xml.Linq
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context

Imports velvatix.Helper.IInforListExtensions

Namespace RE
''' <summary>
''' One event type. Every field is filled once when the object is built and only read afterwards.
''' </summary>
<Serializable()> _
Public Class EVTInfo
    Inherits Csla.ReadOnlyBase(Of EVTInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo
#Region " Properties and Methods "
#Region " Properties "
    'START TASK-5247 07/28/2016
    Public ReadOnly Property EventType() As String  '' Code
        Get
            Return _eventType
        End Get
    End Property
    'END TASK-5247 07/28/2016 Desc=> Change Fields
    Public ReadOnly Property Descriptn() As String   '' Description
        Get
            Return _descriptn
        End Get
    End Property
    Public ReadOnly Property Suspend() As String ''Lookup
        Get
            Return _suspend
        End Get
    End Property

    Public ReadOnly Property NameEvValue0() As String
        Get
            Return _nameEvValue0
        End Get
    End Property

    Public ReadOnly Property NameEvValue1() As String
        Get
            Return _nameEvValue1
        End Get
    End Property

    Public ReadOnly Property NameEvValue2() As String
        Get
            Return _nameEvValue2
        End Get
    End Property

    Public ReadOnly Property NameEvValue3() As String
        Get
            Return _nameEvValue3
        End Get
    End Property

    Public ReadOnly Property NameEvValue4() As String
        Get
            Return _nameEvValue4
        End Get
    End Property

    Public ReadOnly Property NameEvValue5() As String
        Get
            Return _nameEvValue5
        End Get
    End Property

    Public ReadOnly Property NameEvValue6() As String
        Get
            Return _nameEvValue6
        End Get
    End Property

    Public ReadOnly Property NameEvValue7() As String
        Get
            Return _nameEvValue7
        End Get
    End Property

    Public ReadOnly Property NameEvValue8() As String
        Get
            Return _nameEvValue8
        End Get
    End Property

    Public ReadOnly Property NameEvValue9() As String
        Get
            Return _nameEvValue9
        End Get
    End Property

    Public ReadOnly Property NameEvDate1() As String
        Get
            Return _nameEvDate1
        End Get
    End Property

    Public ReadOnly Property NameEvDate2() As String
        Get
            Return _nameEvDate2
        End Get
    End Property

    Public ReadOnly Property NameEvDate3() As String
        Get
            Return _nameEvDate3
        End Get
    End Property

    Public ReadOnly Property NameEvDate4() As String
        Get
            Return _nameEvDate4
        End Get
    End Property

    Public ReadOnly Property NameEvDate5() As String
        Get
            Return _nameEvDate5
        End Get
    End Property

    Public ReadOnly Property NameEvDesc1() As String
        Get
            Return _nameEvDesc1
        End Get
    End Property

    Public ReadOnly Property NameEvDesc2() As String
        Get
            Return _nameEvDesc2
        End Get
    End Property

    Public ReadOnly Property NameEvDesc3() As String
        Get
            Return _nameEvDesc3
        End Get
    End Property

    Public ReadOnly Property NameEvDesc4() As String
        Get
            Return _nameEvDesc4
        End Get
    End Property

    Public ReadOnly Property NameEvDesc5() As String
        Get
            Return _nameEvDesc5
        End Get
    End Property

    Public ReadOnly Property AssetEntry() As Boolean
        Get
            ' Case-insensitive "Y" gives True. Any other stored text, including the empty default,
            ' gives False. The same rule holds for the other three entry flags below.
            Return _assetEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property ContractEntry() As Boolean
        Get
            Return _contractEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property PropertyEntry() As Boolean
        Get
            Return _propertyEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property ClientEntry() As Boolean
        Get
            Return _clientEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property EvAnalysis0() As String
        Get
            Return _evAnalysis0
        End Get
    End Property

    Public ReadOnly Property EvAnalysis1() As String
        Get
            Return _evAnalysis1
        End Get
    End Property

    Public ReadOnly Property EvAnalysis2() As String
        Get
            Return _evAnalysis2
        End Get
    End Property

    Public ReadOnly Property EvAnalysis3() As String
        Get
            Return _evAnalysis3
        End Get
    End Property

    Public ReadOnly Property EvAnalysis4() As String
        Get
            Return _evAnalysis4
        End Get
    End Property

    Public ReadOnly Property EvAnalysis5() As String
        Get
            Return _evAnalysis5
        End Get
    End Property

    Public ReadOnly Property EvAnalysis6() As String
        Get
            Return _evAnalysis6
        End Get
    End Property

    Public ReadOnly Property EvAnalysis7() As String
        Get
            Return _evAnalysis7
        End Get
    End Property

    Public ReadOnly Property EvAnalysis8() As String
        Get
            Return _evAnalysis8
        End Get
    End Property

    Public ReadOnly Property EvAnalysis9() As String
        Get
            Return _evAnalysis9
        End Get
    End Property


#End Region


    Protected Overrides Function GetIdValue() As Object
        ' The trimmed KEY_FIELDS code is the CSLA identity of this object.
        Return _eventType
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer _
            Implements System.IComparable.CompareTo
        'TASK-5247  07/28/2016
        Dim sIDObject As String = IDObject.ToString
        Dim sIDObjectTrimmed As String = sIDObject.Trim

        ' Both sides are trimmed before the string comparison. For example, a code of "AB "
        ' compared with " AC" compares "AB" with "AC" and returns -1.
        If _eventType.Trim < sIDObjectTrimmed Then
            Return -1
        ElseIf _eventType.Trim > sIDObjectTrimmed Then
            Return 1
        Else
            Return 0
        End If
        'END TASK-5247 07/28/2016

    End Function

#Region "IInfo Implementation"
    ReadOnly Property Code() As String Implements IInfo.Code
        Get
            Return _eventType
        End Get
    End Property

    ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            Return _suspend
        End Get
    End Property


    ReadOnly Property Description() As String Implements IInfo.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' Invalidate Cache of EVTInfoList
    ''' </summary>
    ''' <remarks>Called from VB6</remarks>
    Public Sub InvalidateCache()
        ' Clears the shared list and dictionary of EVTInfoList, not anything held by this
        ' instance.
        EVTInfoList.InvalidateCache()
    End Sub


#End Region

#End Region

#Region " Table specific code " ' Specific to each table

    '' Properties: Name, Length, Typing must match class definition in FieldsBE
    'START TASK-5247 07/28/2016

    Private _eventType As String = String.Empty  '' Code
    ''' <summary>
    ''' The field names must match the attribute names read from PSM_DATA in the row constructor. A
    ''' property read with the @ axis finds only an attribute of exactly the same name.
    ''' </summary>
    Private _descriptn As String = String.Empty  '' Description
    Private _suspend As String = String.Empty '' lookup values

    Private _nameEvValue0 As String = String.Empty
    Private _nameEvValue1 As String = String.Empty
    Private _nameEvValue2 As String = String.Empty
    Private _nameEvValue3 As String = String.Empty
    Private _nameEvValue4 As String = String.Empty
    Private _nameEvValue5 As String = String.Empty
    Private _nameEvValue6 As String = String.Empty
    Private _nameEvValue7 As String = String.Empty
    Private _nameEvValue8 As String = String.Empty
    Private _nameEvValue9 As String = String.Empty

    Private _nameEvDate1 As String = String.Empty
    Private _nameEvDate2 As String = String.Empty
    Private _nameEvDate3 As String = String.Empty
    Private _nameEvDate4 As String = String.Empty
    Private _nameEvDate5 As String = String.Empty

    Private _nameEvDesc1 As String = String.Empty
    Private _nameEvDesc2 As String = String.Empty
    Private _nameEvDesc3 As String = String.Empty
    Private _nameEvDesc4 As String = String.Empty
    Private _nameEvDesc5 As String = String.Empty

    Private _assetEntry As String = String.Empty
    Private _contractEntry As String = String.Empty
    Private _propertyEntry As String = String.Empty
    Private _clientEntry As String = String.Empty

    Private _evAnalysis0 As String = String.Empty
    Private _evAnalysis1 As String = String.Empty
    Private _evAnalysis2 As String = String.Empty
    Private _evAnalysis3 As String = String.Empty
    Private _evAnalysis4 As String = String.Empty
    Private _evAnalysis5 As String = String.Empty
    Private _evAnalysis6 As String = String.Empty
    Private _evAnalysis7 As String = String.Empty
    Private _evAnalysis8 As String = String.Empty
    Private _evAnalysis9 As String = String.Empty

    ''' <summary>
    ''' Called from VB6 MSG_INI
    ''' Note: VB Pay flat does not export NAME_EV fields 
    '''       It uses NAME_EV fields from Set-Up
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetEVTInfo(ByVal dr As velvatix_RFMSC) As EVTInfo
        ' Builds from a database row. It is used only by DataPortal_Fetch when loading the list.
        Return New EVTInfo(dr)
    End Function

    Friend Shared Function EmptyEVTInfo(Optional pEventType As String = "") As EVTInfo
        ' Returns a placeholder with only the event type set and every other field empty. Lookups
        ' hand this back when a code is not found, so callers get an object rather than Nothing.
        Return New EVTInfo() With {._eventType = pEventType}
    End Function

    Private Sub New(ByVal _row As velvatix_RFMSC)

        ' The code is set before the Try, so even when the XML fails to parse, the object keeps
        ' its code and can still be indexed.
        _eventType = _row.KEY_FIELDS.Trim
        Try
            Dim _xml As String
            ' Trailing padding is removed before parsing the stored XML.
            _xml = _row.PSM_DATA.TrimEnd
            Dim xml As XElement = XElement.Parse(_xml)
            ' Each value is read from an attribute of the root element and trimmed.
            _descriptn = Nz(xml.@_descriptn, String.Empty).Trim
            _suspend = Nz(xml.@_suspend, String.Empty).Trim

            _nameEvValue0 = Nz(xml.@_nameEvValue0, String.Empty).Trim
            _nameEvValue1 = Nz(xml.@_nameEvValue1, String.Empty).Trim
            _nameEvValue2 = Nz(xml.@_nameEvValue2, String.Empty).Trim
            _nameEvValue3 = Nz(xml.@_nameEvValue3, String.Empty).Trim
            _nameEvValue4 = Nz(xml.@_nameEvValue4, String.Empty).Trim
            _nameEvValue5 = Nz(xml.@_nameEvValue5, String.Empty).Trim
            _nameEvValue6 = Nz(xml.@_nameEvValue6, String.Empty).Trim
            _nameEvValue7 = Nz(xml.@_nameEvValue7, String.Empty).Trim
            _nameEvValue8 = Nz(xml.@_nameEvValue8, String.Empty).Trim
            _nameEvValue9 = Nz(xml.@_nameEvValue9, String.Empty).Trim

            _nameEvDate1 = Nz(xml.@_nameEvDate1, String.Empty).Trim
            _nameEvDate2 = Nz(xml.@_nameEvDate2, String.Empty).Trim
            _nameEvDate3 = Nz(xml.@_nameEvDate3, String.Empty).Trim
            _nameEvDate4 = Nz(xml.@_nameEvDate4, String.Empty).Trim
            _nameEvDate5 = Nz(xml.@_nameEvDate5, String.Empty).Trim

            _nameEvDesc1 = Nz(xml.@_nameEvDesc1, String.Empty).Trim
            _nameEvDesc2 = Nz(xml.@_nameEvDesc2, String.Empty).Trim
            _nameEvDesc3 = Nz(xml.@_nameEvDesc3, String.Empty).Trim
            _nameEvDesc4 = Nz(xml.@_nameEvDesc4, String.Empty).Trim
            _nameEvDesc5 = Nz(xml.@_nameEvDesc5, String.Empty).Trim

            _assetEntry = Nz(xml.@_assetEntry, String.Empty).Trim
            _contractEntry = Nz(xml.@_contractEntry, String.Empty).Trim
            _propertyEntry = Nz(xml.@_propertyEntry, String.Empty).Trim
            _clientEntry = Nz(xml.@_clientEntry, String.Empty).Trim

            _evAnalysis0 = Nz(xml.@_evAnalysis0, String.Empty).Trim
            _evAnalysis1 = Nz(xml.@_evAnalysis1, String.Empty).Trim
            _evAnalysis2 = Nz(xml.@_evAnalysis2, String.Empty).Trim
            _evAnalysis3 = Nz(xml.@_evAnalysis3, String.Empty).Trim
            _evAnalysis4 = Nz(xml.@_evAnalysis4, String.Empty).Trim
            _evAnalysis5 = Nz(xml.@_evAnalysis5, String.Empty).Trim
            _evAnalysis6 = Nz(xml.@_evAnalysis6, String.Empty).Trim
            _evAnalysis7 = Nz(xml.@_evAnalysis7, String.Empty).Trim
            _evAnalysis8 = Nz(xml.@_evAnalysis8, String.Empty).Trim
            _evAnalysis9 = Nz(xml.@_evAnalysis9, String.Empty).Trim

        Catch ex As Exception
            ' A parse or read failure is only logged. Fields assigned before the failure keep
            ' their values, and the rest stay empty, so a partly filled object still joins the
            ' list.
            TextLogger.Log(ex)
        End Try
    End Sub

    Private Sub New()
        '' Do Nothing
    End Sub
    'END TASK-5247 07/28/2016

#End Region

End Class
''' <summary>
''' Shared, cached, read-only collection of EVTInfo for the current business-entity code, with
''' lookup helpers and export routines.
''' </summary>
<Serializable()> _
Public Class EVTInfoList
    Inherits Csla.ReadOnlyListBase(Of EVTInfoList, EVTInfo)

#Region " Shared TransferOut "
    'START TASK-5247 07/28/2016
    Const _SUNTB As String = "PEV"

    ''' <summary>
    ''' Writes each event type whose code lies between Code_From and Code_To, both ends included, to
    ''' FileName as XML, and returns the number of rows written. Zero means nothing matched.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, Code_To As String, ByVal FileName As String) As Integer
        Dim dt = New DataTable(GetType(EVT).ToString)
        Dim oa As New Csla.Data.ObjectAdapter
        For Each TableRow As EVTInfo In GetEVTInfoList()
            ' The bounds use plain string comparison. For example, with Code_From "B" and Code_To
            ' "D", the code "C" is kept and "E" is skipped.
            If TableRow.Code < Code_From OrElse TableRow.Code > Code_To Then Continue For
            ' Each kept code is loaded as a full EVT business object, and the ObjectAdapter adds
            ' its public properties as a row of dt.
            oa.Fill(dt, EVT.GetBO(TableRow.ToString))
        Next
        Try
            ' These columns hold CSLA object state rather than data. All six removals share one
            ' Try, so if an earlier column is missing, the removals after it do not run.
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
            '' Do nothing 
        End Try
        For Each dc As DataColumn In dt.Columns
            ' Attribute mapping makes WriteXml emit each value as an attribute of the row element,
            ' not as a child element.
            dc.ColumnMapping = Data.MappingType.Attribute
        Next
        dt.WriteXml(FileName)
        Return dt.Rows.Count
    End Function
    'END TASK-5247 07/28/2016
#End Region

#Region " Shared GetMyReportDataset "
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Invalidating first forces a fresh database read, so the report never uses a stale cached
        ' list.
        InvalidateCache()
        Dim lstEVT As List(Of EVTInfo) = GetEVTInfoList.ToList
        Dim _shredder As New ObjectShredder(Of EVTInfo)

        Dim _tb As New List(Of DataTable)
        ' The list is shredded into one DataTable, and the method returns a list holding just that
        ' table.
        _tb.Add(_shredder.Shred(lstEVT, Nothing, LoadOption.OverwriteChanges))
        Return _tb
    End Function
#End Region

#Region " Constructors and factory methods "

    'START TASK-5247 07/28/2016
    Private Shared _DTB As String = String.Empty
    ''' <summary>
    ''' Guards the reload of _list and the rebuild of _evtDic.
    ''' </summary>
    Private Shared _lockObj As New Object
    Private Shared _list As EVTInfoList

    Private Sub New()
        ' Records the current business-entity code when the data portal creates the list.
        ' DataPortal_Fetch filters on this value.
        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Called from VB6 MSG_INI
    ''' </summary>
    ''' <param name="pEventType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetEVTInfo(ByVal pEventType As String) As EVTInfo
        ' The result is never Nothing. An unknown code yields the empty placeholder carrying
        ' pEventType, because ContainsCode overwrites temp only on a match.
        Dim temp As EVTInfo = EVTInfo.EmptyEVTInfo(pEventType)
        ContainsCode(pEventType, temp)
        Return temp
    End Function
    Public Shared Function GetDescription(ByVal pEventType As String) As String
        ' For an unknown code this returns the placeholder's empty description.
        Return GetEVTInfo(pEventType).Description
    End Function

    Public Shared Function GetEVTInfoList() As EVTInfoList
        ' A reload happens when nothing is cached or when the context has switched to a different
        ' business-entity code. Switching codes therefore discards the previous code's list.
        If _list Is Nothing Or _DTB <> velvatixContext.CurrentBECode Then
            SyncLock _lockObj
                ' _DTB is updated before the fetch because DataPortal_Fetch reads it to filter
                ' rows.
                _DTB = velvatixContext.CurrentBECode
                _list = Csla.DataPortal.Fetch(Of EVTInfoList)(New FilterCriteria())
            End SyncLock
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
        ' The dictionary is cleared with the list, so the next lookup rebuilds it from the fresh
        ' list.
        _evtDic = Nothing
    End Sub

    ''' <summary>
    ''' Lookup is exact and case-sensitive against trimmed codes, so " AB" or "ab" will not match
    ''' "AB". When no match is found, the function falls through, returns False, and RetInfo stays
    ''' as the placeholder.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pEventType As String, Optional ByRef RetInfo As EVTInfo = Nothing) As Boolean
        RetInfo = EVTInfo.EmptyEVTInfo(pEventType)
        If GetEVTDic.ContainsKey(pEventType) Then
            RetInfo = GetEVTDic.Item(pEventType)
            Return True
        End If
    End Function

    ''' <summary>
    ''' CSLA validation rule. It reads the property named in e.PropertyName from Target and checks
    ''' whether that value is a known event-type code.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim pEVT As String = CStr(CallByName(Target, e.PropertyName, CallType.Get))
        Dim tRow As EVTInfo
        If String.IsNullOrEmpty(pEVT) Then
            ' An empty or missing value passes, so this rule does not make the property required.
            Return True
        Else
            tRow = Nothing
            If ContainsCode(pEVT, tRow) Then Return True
        End If
        ' Builds the failure message from the NOSUCHITEM resource format, with the EVT resource
        ' text and the rejected value filled in.
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("EVT"), pEVT)
        Return False
    End Function

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' Change notifications are turned off and the read-only flag is lifted so that Add is
        ' allowed while loading. Both are restored once loading finishes.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Only event-type rows for the business-entity code captured in _DTB are selected.
            Dim rmscResult As IQueryable(Of velvatix_RFMSC) = (From _EVT In ctx.DataContext.velvatix_RFMSCs Where _EVT.VELVATIX_DB = _DTB AndAlso _EVT.VELVATIX_TB = _SUNTB)
            For Each _row As velvatix_RFMSC In rmscResult
                Dim obj As EVTInfo = EVTInfo.GetEVTInfo(_row)
                Me.Add(obj)
            Next
        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#Region "Criteria"
    ''' <summary>
    ''' Empty criteria class. Its type is what routes Csla.DataPortal.Fetch to this list's
    ''' DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria

    End Class
#End Region

#End Region

    ''' <summary>
    ''' Index from Code to EVTInfo, built from _evtDicList.
    ''' </summary>
    Private Shared _evtDic As Dictionary(Of String, EVTInfo)
    ''' <summary>
    ''' The list instance that _evtDic was built from. A reference comparison with it detects a
    ''' reload.
    ''' </summary>
    Private Shared _evtDicList As EVTInfoList

    Private Shared Function GetEVTDic() As Dictionary(Of String, EVTInfo)
        ' The dictionary is rebuilt whenever GetEVTInfoList returns a different list than the one
        ' it was built from.
        Dim lst As EVTInfoList = GetEVTInfoList()
        SyncLock _lockObj
            Dim dic As Dictionary(Of String, EVTInfo) = _evtDic
            ' A new list instance, whether from invalidation or a change of business-entity code,
            ' fails the IsNot check and triggers a rebuild.
            If dic Is Nothing OrElse _evtDicList IsNot lst Then
                dic = New Dictionary(Of String, EVTInfo)
                For Each tRow As EVTInfo In lst
                    ' Add throws if two rows share the same trimmed code, so duplicate KEY_FIELDS
                    ' values stop the rebuild.
                    dic.Add(tRow.Code, tRow)
                Next
                _evtDicList = lst
                ' The new dictionary is published only after it is complete, so other callers
                ' never see a half-built index.
                _evtDic = dic
            End If
            Return dic
        End SyncLock
    End Function
    'END TASK-5247 07/28/2016
End Class
End Namespace
