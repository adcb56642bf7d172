' Read-only lookup data for property events. PREInfo copies one velvatix_REM_PROPERTY_EVENT row
' into trimmed read-only fields and exposes them through IInfo. PREInfoList keeps one shared,
' cached list of all events for the current DTB and SITE. Lookups, filters, exports and reports
' all read that cache through GetPREInfoList, which fetches through the data portal on first use
' and again whenever CurrentBECode changes. InvalidateCache on either class drops the cache so the
' next call refetches, and a lookup that finds nothing returns a placeholder carrying only the
' requested AutoId.
Imports Csla
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports System.ComponentModel
Imports Csla.Data

Namespace RE

<Serializable()> _
Public Class PREInfo
    Inherits ReadOnlyBase(Of PREInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo


    'Property Declarations 
    Private _autoId As Int32
    Private _propertyId As String = String.Empty
    Private _eventType As EventType
    Private _eventNo As Int32
    Private _subject As String = String.Empty
    ''' <summary>
    ''' SmartDate fields are set through Text in the row constructor, and the date properties read
    ''' back only their Text form.
    ''' </summary>
    Private _startDate As SmartDate = Nothing
    Private _endDate As SmartDate = Nothing
    Private _agent As String = String.Empty
    Private _customer As String = String.Empty
    Private _offer As Decimal
    Private _offerAccepted As String = String.Empty
    Private _closingType As String = String.Empty
    Private _notes As String = String.Empty
    Private _conditions As String = String.Empty

    'End of Property Declarations

    'Begin Property Definations
    Public ReadOnly Property AutoId() As Int32
        Get
            Return _autoId
        End Get
    End Property

    Public ReadOnly Property PropertyId() As String
        Get
            Return _propertyId
        End Get
    End Property

    Public ReadOnly Property EventType() As EventType
        Get
            Return _eventType
        End Get
    End Property

    Public ReadOnly Property EventNo() As Int32
        Get
            Return _eventNo
        End Get
    End Property

    Public ReadOnly Property Subject() As String
        Get
            Return _subject
        End Get
    End Property

    Public ReadOnly Property StartDate() As String
        Get
            Return _startDate.Text
        End Get
    End Property

    Public ReadOnly Property EndDate() As String
        Get
            Return _endDate.Text
        End Get
    End Property

    Public ReadOnly Property Agent() As String
        Get
            Return _agent
        End Get
    End Property

    Public ReadOnly Property Customer() As String
        Get
            Return _customer
        End Get
    End Property

    Public ReadOnly Property Offer() As Decimal
        Get
            Return _offer
        End Get
    End Property

    ''' <summary>
    ''' True only for "Y" or "y" after trimming; an empty or any other value gives False.
    ''' </summary>
    Public ReadOnly Property OfferAccepted() As Boolean
        Get
            Return _offerAccepted.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property ClosingType() As String
        Get
            Return _closingType
        End Get
    End Property

    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property

    Public ReadOnly Property Conditions() As String
        Get
            Return _conditions
        End Get
    End Property
    'End Property Definations

    Protected Overrides Function GetIdValue() As Object
        ' Pads to ten digits, e.g. AutoId 42 gives "0000000042".
        Return String.Format("{0:0000000000}", _autoId)
    End Function

    ''' <summary>
    ''' Accepts any object by its string form, trimmed and run through SmartFloat.StringToFloat, so
    ''' ContainsCode can pass a boxed Int32 such as 42 and match the event whose AutoId is 42.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sIDCode As String = IDObject.ToString()
        Dim iValue As Integer = Convert.ToInt32(SmartFloat.StringToFloat(sIDCode.Trim()))
        Return Me._autoId.CompareTo(iValue)
    End Function

    ''' <summary>
    ''' Implicit Int32-to-String conversion with no padding, so 42 gives "42", unlike the ten-digit
    ''' GetIdValue.
    ''' </summary>
    Public ReadOnly Property Code As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _autoId
        End Get
    End Property

    Public ReadOnly Property Description As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _subject
        End Get
    End Property

    Public ReadOnly Property LookUp As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _propertyId
        End Get
    End Property

    Public Sub InvalidateCache()
        PREInfoList.InvalidateCache()
    End Sub

    Friend Shared Function GetPREInfo(ByVal dr As velvatix_REM_PROPERTY_EVENT) _
                                         As PREInfo

        Return New PREInfo(dr)

    End Function


    ''' <summary>
    ''' Placeholder used when a lookup misses: only AutoId is set and every string field stays
    ''' empty.
    ''' </summary>
    Friend Shared Function EmptyPREInfo(Optional ByVal pAutoId As Int32 = 0) As PREInfo
        Dim rv As New PREInfo
        With rv
            ._autoId = pAutoId 'AutoIncrement, cannot entered, null, default.
        End With
        Return rv
    End Function

    ''' <summary>
    ''' Trims the char columns so padded values such as a fixed-width PROPERTY_ID compare equal to
    ''' user input elsewhere, e.g. in GetPREInfoListByPRO.
    ''' </summary>
    Private Sub New(ByVal _row As velvatix_REM_PROPERTY_EVENT)

        _autoId = _row.AUTO_ID 'AutoIncrement, cannot entered, null, default.
        _propertyId = _row.PROPERTY_ID.Trim() 'char, cannot entered, no null, default .
        _eventType = _row.EVENT_TYPE 'int, cannot entered, no null, default .
        _eventNo = _row.EVENT_NO 'int, cannot entered, no null, default .
        _subject = _row.SUBJECT.Trim() 'varchar, can be entered, no null, default .
        _startDate.Text = _row.START_DATE 'smalldatetime, can be entered, null, default .
        _endDate.Text = _row.END_DATE 'smalldatetime, can be entered, null, default .
        _agent = _row.AGENT.Trim() 'char, can be entered, no null, default .
        _customer = _row.CUSTOMER.Trim() 'char, can be entered, no null, default .
        _offer = _row.OFFER 'decimal, can be entered, no null, default .
        _offerAccepted = _row.OFFER_ACCEPTED.Trim() 'char, can be entered, no null, default .
        _closingType = _row.CLOSING_TYPE.Trim() 'char, can be entered, no null, default .
        _notes = _row.NOTES.Trim() 'char, can be entered, no null, default .
        _conditions = _row.CONDITIONS.Trim() 'char, can be entered, no null, default .

    End Sub

    Private Sub New()
    End Sub

End Class

<Serializable()> _
Public Class PREInfoList
    Inherits ReadOnlyListBase(Of PREInfoList, PREInfo)

    ''' <summary>
    ''' Process-wide cache shared by all callers; _DTB records which CurrentBECode it was loaded
    ''' for, and _SITE is the site filter DataPortal_Fetch uses.
    ''' </summary>
    Private Shared _list As PREInfoList
    Private Shared _DTB As String = String.Empty
    Private Shared _SITE As String = String.Empty

    ''' <summary>
    ''' Exports every cached event whose Code lies between Code_From and Code_To to an XML file and
    ''' returns the number of rows written. Codes are compared as strings, not numbers.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String,
                                         ByVal Code_To As String,
                                         ByVal FileName As String) As Integer
        Dim ds As New DataTable(GetType(PRE).ToString)
        Dim oa As New ObjectAdapter
        For Each Info As PREInfo In GetPREInfoList()
            If Info.Code >= Code_From AndAlso
                Info.Code <= Code_To Then
                ' Loads the full PRE business object for each match, so the export carries PRE's
                ' properties rather than PREInfo's.
                oa.Fill(ds, PRE.GetBO(Info.ToString))
            End If
        Next
        ' Drops CSLA state columns added by ObjectAdapter. Any exception is swallowed, so once one
        ' removal throws, the remaining removals in the block are skipped.
        Try
            ds.Columns.Remove("IsNew")
            ds.Columns.Remove("IsValid")
            ds.Columns.Remove("IsSavable")
            ds.Columns.Remove("IsDeleted")
            ds.Columns.Remove("IsDirty")
            ds.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try
        For Each Column As DataColumn In ds.Columns
            ' Writes each value as an attribute of its row element rather than as a child element.
            Column.ColumnMapping = MappingType.Attribute
        Next
        ds.WriteXml(FileName)
        Return ds.Rows.Count
    End Function

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clears the cache first so the report always reflects current database rows.
        InvalidateCache()
        Dim list As List(Of PREInfo) = _
          (From i As PREInfo In GetPREInfoList()).ToList
        Dim rf As New ObjectShredder(Of PREInfo)
        Dim rt As New List(Of System.Data.DataTable)
        rt.Add(rf.Shred(list, Nothing, System.Data.LoadOption.OverwriteChanges))
        Return rt
    End Function

    ''' <summary>
    ''' Runs for every new list, including the filtered lists built by GetPREInfoListByPRO, and
    ''' resets the shared _DTB and _SITE from the current context each time.
    ''' </summary>
    Private Sub New()
        _DTB = Context.velvatixContext.CurrentBECode
        _SITE = Context.velvatixContext.MySite
    End Sub


    ''' <summary>
    ''' Never returns Nothing: on a miss the EmptyPREInfo placeholder comes back, so GetDescription
    ''' yields an empty string.
    ''' </summary>
    Public Shared Function GetPREInfo(ByVal pAutoId As Int32) As PREInfo

        Dim rInfo As PREInfo = PREInfo.EmptyPREInfo(pAutoId)
        PREInfoList.ContainsCode(pAutoId, rInfo)
        Return rInfo

    End Function

    Public Shared Function GetDescription(ByVal pAutoId As Int32) As String

        Return GetPREInfo(pAutoId).Description

    End Function

    Public Shared Function GetPREInfoList() As PREInfoList

        ' Refetches when no list is cached or the context has switched to another CurrentBECode;
        ' _DTB is set before the fetch because DataPortal_Fetch filters on it.
        If _list Is Nothing OrElse Not _DTB = Context.velvatixContext.CurrentBECode Then
            _DTB = Context.velvatixContext.CurrentBECode
            _list = DataPortal.Fetch(Of PREInfoList)(New FilterCriteria)
        End If

        Return _list

    End Function

    ''' <summary>
    ''' Builds a new list holding the cached PREInfo objects whose trimmed PropertyId equals the
    ''' trimmed argument. The match is case-sensitive.
    ''' </summary>
    Public Shared Function GetPREInfoListByPRO(ByVal pPropertyId As String) As PREInfoList
        Dim sourceList As PREInfoList = GetPREInfoList()
        Dim rVal As New PREInfoList
        ' Read-only lists reject Add, so the flag is lifted during filling and restored
        ' afterwards, with change events muted meanwhile.
        rVal.RaiseListChangedEvents = False
        rVal.IsReadOnly = False
        For Each iInfo As PREInfo In sourceList
            If iInfo.PropertyId.Trim().Equals(pPropertyId.Trim()) Then
                rVal.Add(iInfo)
            End If
        Next
        rVal.IsReadOnly = True
        rVal.RaiseListChangedEvents = True
        Return rVal
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Returns the first cached match through RetInfo; on a miss RetInfo gets a placeholder with
    ''' the requested AutoId, so callers can use it without a null check.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pAutoId As Int32, Optional ByRef RetInfo As PREInfo = Nothing) As Boolean
        Dim Info As PREInfo = PREInfo.EmptyPREInfo(pAutoId)
        Dim sl As IEnumerable(Of PREInfo) = _
            From iInfo In PREInfoList.GetPREInfoList() _
            Where iInfo.CompareTo(pAutoId) = 0
        For Each iInfo In sl
            RetInfo = iInfo
            Return True
        Next
        RetInfo = Info
        Return False
    End Function

    ''' <summary>
    ''' CSLA validation rule: reads the rule's property from Target by late binding. An empty value
    ''' passes, and a non-empty value must be the AutoId of a cached event.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Validation.RuleArgs) As Boolean
        Dim sCode As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(sCode) Then
            Return True
        ElseIf ContainsCode(CInt(sCode)) Then
            Return True
        Else
            ' Builds the broken-rule text from the NOSUCHITEM and PRE resource strings plus the
            ' rejected code.
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("PRE"), sCode)
            Return False
        End If
    End Function

    Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False

        Using ctx As ContextManager(Of REDataContext) = ContextManager(Of REDataContext).GetDataContext

            ' Filters on the shared _DTB and _SITE, so the list holds only the current context's
            ' events.
            Dim result = From r In ctx.DataContext.velvatix_REM_PROPERTY_EVENTs _
                         Where r.DTB = _DTB AndAlso _
                         r.SITE = _SITE _
                         Select r

            For Each r As velvatix_REM_PROPERTY_EVENT In result
                Dim rRPR As PREInfo = PREInfo.GetPREInfo(r)
                Me.Add(rRPR)
            Next r

        End Using

        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

    ''' <summary>
    ''' Carries no data; it only lets DataPortal.Fetch select this list's DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria

    End Class

End Class

End Namespace
