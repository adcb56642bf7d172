' Holds one reference record keyed by an event type string, loaded from and saved to a row of
' velvatix_RFMSC. Each row is found by the business-entity code captured in _DTB, the table name
' "EVT" and the key. Every other field travels as an attribute of a single XML element in the
' PSM_DATA column. The shared factories route through the CSLA DataPortal: NewEVT rejects keys
' already in the database and then runs DataPortal_Create, GetEVT runs DataPortal_Fetch, and Save
' runs DataPortal_Insert or DataPortal_Update, which both write through the same InsertUpdate
' call. Save and the server-side portal completion hook both invalidate the EVTInfoList cache, so
' lists see changes.
Imports Csla
Imports Csla.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports System.Security
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace HR
''' <summary>
''' Editable CSLA object whose identity is _eventType; IComparable lets collections order instances
''' by trimmed key, and IGenPartObject exposes it to generic reference-data handling.
''' </summary>
<Serializable()> _
Public Class EVT
    Inherits BusinessBase(Of EVT)
    Implements IGenPartObject, IComparable

#Region " Business Methods "

    ''' <summary>
    ''' Carries the key through the DataPortal to Create, Fetch and Delete; it must stay
    ''' serializable because the portal may move it to a remote server.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _eventType As String = String.Empty
        Public Sub New(ByVal pEventType As String)
            _eventType = pEventType
        End Sub
    End Class

#Region " Business Methods "

    ''' <summary>
    ''' Business-entity code taken from velvatixContext when the object is constructed; it scopes
    ''' every fetch, write and delete this instance makes, even if the context changes later.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty
    ''' <summary>
    ''' Stored in the VELVATIX_TB column to separate these rows from other tables sharing
    ''' velvatix_RFMSC, and also used as the resource key for the object's display name in error
    ''' messages.
    ''' </summary>
    Private Const _objectName As String = "EVT"

    Private _eventType As String = String.Empty
    ''' <summary>
    ''' Marks EventType as the primary key (not an identity column) for data binding; it is
    ''' read-only because the key is only set by DataPortal_Create, DataPortal_Fetch or CloneEVT.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property EventType() As String
        Get
            Return _eventType
        End Get
    End Property

    Private _descriptn As String = String.Empty
    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty with True throws a security exception when the user may not write
            ' this property. Nothing is turned into an empty string so Equals here and Trim in
            ' DataPortal_Insert never meet a null. PropertyHasChanged runs only on a real change,
            ' so IsDirty and rule checks fire only then.
            CanWriteProperty("Descriptn", True)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Private _suspend As String = String.Empty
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

    ''' <summary>
    ''' NameEvValue0 to NameEvValue9 each use the same setter pattern as Descriptn; each is
    ''' persisted as an XML attribute of the same name as its backing field, so renaming a field
    ''' means changing both DataPortal_Fetch and DataPortal_Insert.
    ''' </summary>
    Private _nameEvValue0 As String = String.Empty
    Public Property NameEvValue0() As String
        Get
            Return _nameEvValue0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue0", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue0.Equals(value) Then
                _nameEvValue0 = value
                PropertyHasChanged("NameEvValue0")
            End If
        End Set
    End Property

    Private _nameEvValue1 As String = String.Empty
    Public Property NameEvValue1() As String
        Get
            Return _nameEvValue1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue1.Equals(value) Then
                _nameEvValue1 = value
                PropertyHasChanged("NameEvValue1")
            End If
        End Set
    End Property

    Private _nameEvValue2 As String = String.Empty
    Public Property NameEvValue2() As String
        Get
            Return _nameEvValue2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue2.Equals(value) Then
                _nameEvValue2 = value
                PropertyHasChanged("NameEvValue2")
            End If
        End Set
    End Property

    Private _nameEvValue3 As String = String.Empty
    Public Property NameEvValue3() As String
        Get
            Return _nameEvValue3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue3.Equals(value) Then
                _nameEvValue3 = value
                PropertyHasChanged("NameEvValue3")
            End If
        End Set
    End Property

    Private _nameEvValue4 As String = String.Empty
    Public Property NameEvValue4() As String
        Get
            Return _nameEvValue4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue4", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue4.Equals(value) Then
                _nameEvValue4 = value
                PropertyHasChanged("NameEvValue4")
            End If
        End Set
    End Property

    Private _nameEvValue5 As String = String.Empty
    Public Property NameEvValue5() As String
        Get
            Return _nameEvValue5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue5", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue5.Equals(value) Then
                _nameEvValue5 = value
                PropertyHasChanged("NameEvValue5")
            End If
        End Set
    End Property

    Private _nameEvValue6 As String = String.Empty
    Public Property NameEvValue6() As String
        Get
            Return _nameEvValue6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue6", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue6.Equals(value) Then
                _nameEvValue6 = value
                PropertyHasChanged("NameEvValue6")
            End If
        End Set
    End Property

    Private _nameEvValue7 As String = String.Empty
    Public Property NameEvValue7() As String
        Get
            Return _nameEvValue7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue7", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue7.Equals(value) Then
                _nameEvValue7 = value
                PropertyHasChanged("NameEvValue7")
            End If
        End Set
    End Property

    Private _nameEvValue8 As String = String.Empty
    Public Property NameEvValue8() As String
        Get
            Return _nameEvValue8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue8", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue8.Equals(value) Then
                _nameEvValue8 = value
                PropertyHasChanged("NameEvValue8")
            End If
        End Set
    End Property

    Private _nameEvValue9 As String = String.Empty
    Public Property NameEvValue9() As String
        Get
            Return _nameEvValue9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvValue9", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvValue9.Equals(value) Then
                _nameEvValue9 = value
                PropertyHasChanged("NameEvValue9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' NameEvDate1 to NameEvDate5 are held and stored as plain strings; no date parsing or format
    ''' check happens in this class beyond any regex rule from the schema.
    ''' </summary>
    Private _nameEvDate1 As String = String.Empty
    Public Property NameEvDate1() As String
        Get
            Return _nameEvDate1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDate1.Equals(value) Then
                _nameEvDate1 = value
                PropertyHasChanged("NameEvDate1")
            End If
        End Set
    End Property

    Private _nameEvDate2 As String = String.Empty
    Public Property NameEvDate2() As String
        Get
            Return _nameEvDate2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDate2.Equals(value) Then
                _nameEvDate2 = value
                PropertyHasChanged("NameEvDate2")
            End If
        End Set
    End Property

    Private _nameEvDate3 As String = String.Empty
    Public Property NameEvDate3() As String
        Get
            Return _nameEvDate3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDate3.Equals(value) Then
                _nameEvDate3 = value
                PropertyHasChanged("NameEvDate3")
            End If
        End Set
    End Property

    Private _nameEvDate4 As String = String.Empty
    Public Property NameEvDate4() As String
        Get
            Return _nameEvDate4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDate4.Equals(value) Then
                _nameEvDate4 = value
                PropertyHasChanged("NameEvDate4")
            End If
        End Set
    End Property

    Private _nameEvDate5 As String = String.Empty
    Public Property NameEvDate5() As String
        Get
            Return _nameEvDate5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDate5", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDate5.Equals(value) Then
                _nameEvDate5 = value
                PropertyHasChanged("NameEvDate5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' NameEvDesc1 to NameEvDesc5 follow the same string pattern and persistence as the other name
    ''' fields.
    ''' </summary>
    Private _nameEvDesc1 As String = String.Empty
    Public Property NameEvDesc1() As String
        Get
            Return _nameEvDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDesc1.Equals(value) Then
                _nameEvDesc1 = value
                PropertyHasChanged("NameEvDesc1")
            End If
        End Set
    End Property

    Private _nameEvDesc2 As String = String.Empty
    Public Property NameEvDesc2() As String
        Get
            Return _nameEvDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDesc2.Equals(value) Then
                _nameEvDesc2 = value
                PropertyHasChanged("NameEvDesc2")
            End If
        End Set
    End Property

    Private _nameEvDesc3 As String = String.Empty
    Public Property NameEvDesc3() As String
        Get
            Return _nameEvDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDesc3.Equals(value) Then
                _nameEvDesc3 = value
                PropertyHasChanged("NameEvDesc3")
            End If
        End Set
    End Property

    Private _nameEvDesc4 As String = String.Empty
    Public Property NameEvDesc4() As String
        Get
            Return _nameEvDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDesc4.Equals(value) Then
                _nameEvDesc4 = value
                PropertyHasChanged("NameEvDesc4")
            End If
        End Set
    End Property

    Private _nameEvDesc5 As String = String.Empty
    Public Property NameEvDesc5() As String
        Get
            Return _nameEvDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NameEvDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _nameEvDesc5.Equals(value) Then
                _nameEvDesc5 = value
                PropertyHasChanged("NameEvDesc5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The backing string for this flag is either "Y" or empty when set through the property, but
    ''' DataPortal_Fetch can load any stored text into it.
    ''' </summary>
    Private _assetEntry As String = String.Empty
    Public Property AssetEntry() As Boolean
        Get
            ' The getter ignores case, so a stored "y" reads as True, while any other text,
            ' including "N", reads as False.
            Return (_assetEntry.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("AssetEntry", True)
            ' This comparison is case-sensitive, unlike the getter: with a loaded "y", setting
            ' True compares False <> True, rewrites the field to "Y" and marks the object dirty
            ' even though the getter already returned True.
            If (_assetEntry = "Y") <> value Then
                If value Then
                    _assetEntry = "Y"
                Else
                    ' False is stored as an empty string rather than "N", and DataPortal_Insert
                    ' writes that empty value into the XML.
                    _assetEntry = String.Empty
                End If
                PropertyHasChanged("AssetEntry")
            End If
        End Set
    End Property

    Private _accountPerLine As String = String.Empty
    ''' <summary>
    ''' Same "Y"/empty flag scheme and case behaviour as AssetEntry.
    ''' </summary>
    Public Property AccountPerLine() As Boolean
        Get
            Return (_accountPerLine.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("AccountPerLine", True)
            If (_accountPerLine = "Y") <> value Then
                If value Then
                    _accountPerLine = "Y"
                Else
                    _accountPerLine = String.Empty
                End If
                PropertyHasChanged("AccountPerLine")
            End If
        End Set
    End Property

    Private _wrkLocationEntry As String = String.Empty
    ''' <summary>
    ''' Same "Y"/empty flag scheme as AssetEntry.
    ''' </summary>
    Public Property WrkLocationEntry() As Boolean
        Get
            Return (_wrkLocationEntry.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("WrkLocationEntry", True)
            If (_wrkLocationEntry = "Y") <> value Then
                If value Then
                    _wrkLocationEntry = "Y"
                Else
                    _wrkLocationEntry = String.Empty
                End If
                PropertyHasChanged("WrkLocationEntry")
            End If
        End Set
    End Property

    Private _documentEntry As String = String.Empty
    ''' <summary>
    ''' Same "Y"/empty flag scheme as AssetEntry.
    ''' </summary>
    Public Property DocumentEntry() As Boolean
        Get
            Return (_documentEntry.Equals("Y", StringComparison.OrdinalIgnoreCase))
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("DocumentEntry", True)
            If (_documentEntry = "Y") <> value Then
                If value Then
                    _documentEntry = "Y"
                Else
                    _documentEntry = String.Empty
                End If
                PropertyHasChanged("DocumentEntry")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EvAnalysis0 to EvAnalysis9 repeat the plain string pattern; any schema field with codes in
    ''' CATMAPInfoList also gets the live-code rule from AddBusinessRules.
    ''' </summary>
    Private _evAnalysis0 As String = String.Empty
    Public Property EvAnalysis0() As String
        Get
            Return _evAnalysis0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis0", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis0.Equals(value) Then
                _evAnalysis0 = value
                PropertyHasChanged("EvAnalysis0")
            End If
        End Set
    End Property

    Private _evAnalysis1 As String = String.Empty
    Public Property EvAnalysis1() As String
        Get
            Return _evAnalysis1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis1", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis1.Equals(value) Then
                _evAnalysis1 = value
                PropertyHasChanged("EvAnalysis1")
            End If
        End Set
    End Property

    Private _evAnalysis2 As String = String.Empty
    Public Property EvAnalysis2() As String
        Get
            Return _evAnalysis2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis2", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis2.Equals(value) Then
                _evAnalysis2 = value
                PropertyHasChanged("EvAnalysis2")
            End If
        End Set
    End Property

    Private _evAnalysis3 As String = String.Empty
    Public Property EvAnalysis3() As String
        Get
            Return _evAnalysis3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis3", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis3.Equals(value) Then
                _evAnalysis3 = value
                PropertyHasChanged("EvAnalysis3")
            End If
        End Set
    End Property

    Private _evAnalysis4 As String = String.Empty
    Public Property EvAnalysis4() As String
        Get
            Return _evAnalysis4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis4", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis4.Equals(value) Then
                _evAnalysis4 = value
                PropertyHasChanged("EvAnalysis4")
            End If
        End Set
    End Property

    Private _evAnalysis5 As String = String.Empty
    Public Property EvAnalysis5() As String
        Get
            Return _evAnalysis5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis5", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis5.Equals(value) Then
                _evAnalysis5 = value
                PropertyHasChanged("EvAnalysis5")
            End If
        End Set
    End Property

    Private _evAnalysis6 As String = String.Empty
    Public Property EvAnalysis6() As String
        Get
            Return _evAnalysis6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis6", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis6.Equals(value) Then
                _evAnalysis6 = value
                PropertyHasChanged("EvAnalysis6")
            End If
        End Set
    End Property

    Private _evAnalysis7 As String = String.Empty
    Public Property EvAnalysis7() As String
        Get
            Return _evAnalysis7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis7", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis7.Equals(value) Then
                _evAnalysis7 = value
                PropertyHasChanged("EvAnalysis7")
            End If
        End Set
    End Property

    Private _evAnalysis8 As String = String.Empty
    Public Property EvAnalysis8() As String
        Get
            Return _evAnalysis8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis8", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis8.Equals(value) Then
                _evAnalysis8 = value
                PropertyHasChanged("EvAnalysis8")
            End If
        End Set
    End Property

    Private _evAnalysis9 As String = String.Empty
    Public Property EvAnalysis9() As String
        Get
            Return _evAnalysis9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvAnalysis9", True)
            If value Is Nothing Then value = String.Empty
            If Not _evAnalysis9.Equals(value) Then
                _evAnalysis9 = value
                PropertyHasChanged("EvAnalysis9")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The base class uses this value as the object's identity; it returns the key as stored,
    ''' untrimmed, whereas CompareTo trims both sides.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _eventType

    End Function

   ''' <summary>
   ''' Orders by trimmed key using VB string comparison. Example: own key "AB " against argument
   ''' "AB" trims to "AB" = "AB" and returns 0. A Nothing argument throws on ToString.
   ''' </summary>
   Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim strID As String = IDObject.ToString
        Dim mID As String = strID.Trim
        If _eventType.Trim < mID Then
            Return -1
        ElseIf _eventType.Trim > mID Then
            Return 1
        Else
            Return 0
        End If
    End Function


    'Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        'Add validation rules
        For Each itm As ClassField In ClassSchema(Of EVT)._fieldList
            ' Rules are driven by ClassSchema metadata rather than per property. Required fields
            ' get an Error rule, which makes the object invalid and blocks Save. Regex patterns
            ' give a Warning. Fields whose codes appear in CATMAPInfoList get an Information-level
            ' live-code check.
            If itm.Required Then _
               ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, itm.FieldName, Validation.RuleSeverity.Error)
            If Not String.IsNullOrEmpty(itm.RegexPattern) Then _
               ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(itm.FieldName, itm.RegexPattern), Validation.RuleSeverity.Warning)
            If CATMAPInfoList.ContainsCode(itm, Nothing) Then _
               ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, itm.FieldName, Validation.RuleSeverity.Information)
        Next
        ' Base rules are added after the schema-driven ones, so both sets apply.
        MyBase.AddBusinessRules()
    End Sub

    'End Region

    'Region " Factory Methods "

    Private Sub New()
        ' The private constructor forces creation through the shared factories and the DataPortal;
        ' the context values are captured here so later fetches and writes use the entity active
        ' at construction.
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite

    End Sub

    ''' <summary>
    ''' Returns an instance without going through DataPortal_Create, so the key stays empty and no
    ''' validation rules have been checked yet.
    ''' </summary>
    Public Shared Function BlankEVT() As EVT
        Return New EVT()
    End Function


    ''' <summary>
    ''' Checks the database (not the cache) for the key under the current entity code first; a
    ''' duplicate is reported as a SecurityException with the NOACCESS message formatted with the
    ''' object's display name.
    ''' </summary>
    Public Shared Function NewEVT( _
                            ByVal pEventType As String) As EVT
        If KeyDuplicated(pEventType) Then
            Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(_objectName)))
        End If

        ' DataPortal_Create is marked RunLocal, so this creation never makes a server round trip.
        Return DataPortal.Create(Of EVT)(New Criteria(pEventType))

    End Function

    ''' <summary>
    ''' Trims the ID before creating; a Nothing ID throws here before any duplicate check.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As EVT
        Return NewEVT(ID.Trim)
    End Function

    ''' <summary>
    ''' The key is not trimmed here, so it must match KEY_FIELDS exactly; when no row matches, the
    ''' returned object keeps an empty key and default fields.
    ''' </summary>
    Public Shared Function GetEVT( _
                            ByVal pEventType As String) As EVT
        Return DataPortal.Fetch(Of EVT)(New Criteria(pEventType))

    End Function

    ''' <summary>
    ''' Trimmed wrapper used by the IGenPartObject GetBO implementation.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As EVT
        Return GetEVT(ID.Trim)
    End Function


    ''' <summary>
    ''' Deletes straight from the database without loading the object first; it runs
    ''' DataPortal_Delete with the given key untrimmed.
    ''' </summary>
    Public Shared Sub DeleteEVT( _
                            ByVal pEventType As String)
        DataPortal.Delete(New Criteria(pEventType))
    End Sub

    ''' <summary>
    ''' The guards run in order: an unchanged object fails with NOTDIRTY, then an invalid or busy
    ''' one fails with INVALID. ApplyEdit commits any open edit level before saving. The cache is
    ''' cleared before the base Save picks Insert for a new object, Update for an existing one or
    ''' DeleteSelf for one marked deleted.
    ''' </summary>
    Public Overloads Overrides Function Save() As EVT
        If Not Me.IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        If Not Me.IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(_objectName)))
        End If
        ApplyEdit()
        EVTInfoList.InvalidateCache()
        Return MyBase.Save
    End Function

    'End Region

    'Region " Methods not requiring a reload of data from Database "

    '    CloneEVT method does not require a reload from Database to create a clone
Public Function CloneEVT(ByVal ID As String) As EVT
    ' Clone makes a full copy of current values, so the new object carries any unsaved edits. It
    ' then gets the trimmed new key and MarkNew so Save takes the insert path. Unlike NewEVT, no
    ' KeyDuplicated check runs here.
    Dim newObj As EVT = Clone()
    newObj._eventType = ID.Trim
    newObj.MarkNew()
    newObj.ApplyEdit()
    Return newObj
End Function

    'End Region

    'Region " Data Access "

    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        'places code here to initialize the new EVT before the bo is returned to the UI
        _eventType = criteria._eventType
        ' Running the rules at once means required fields show as broken on a fresh object, and
        ' IsSavable stays False until they are filled.
        ValidationRules.CheckRules()

    End Sub


    ''' <summary>
    ''' Loads the first row matching entity, table name and exact key, and fills every field from
    ''' the XML attributes; if no row matches, nothing is changed.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        'load values on a default row

        Using mCtx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            For Each _EVT As velvatix_RFMSC In (From cust In mCtx.DataContext.velvatix_RFMSCs _
                                        Where cust.VELVATIX_DB = _DTB _
                                           AndAlso cust.VELVATIX_TB = _objectName _
                                           AndAlso cust.KEY_FIELDS = criteria._eventType _
                                        )

                ' The key is set from the stored value, trimmed, before the XML is parsed, so a
                ' parse failure still leaves the object carrying its key.
                _eventType = _EVT.KEY_FIELDS.Trim()
                Try
                    ' Trailing padding is trimmed from the stored text before XElement.Parse.
                    Dim _sxml As String = _EVT.PSM_DATA.TrimEnd
                    Dim dsElement As XElement = XElement.Parse(_sxml)

                    ' A missing attribute yields Nothing, which Nz turns into an empty string, so
                    ' rows written before a field existed still load with that field blank.
                    _descriptn = Nz(dsElement.@_descriptn, String.Empty).Trim
                    _suspend = Nz(dsElement.@_suspend, String.Empty).Trim
                    _nameEvValue0 = Nz(dsElement.@_nameEvValue0, String.Empty).Trim
                    _nameEvValue1 = Nz(dsElement.@_nameEvValue1, String.Empty).Trim
                    _nameEvValue2 = Nz(dsElement.@_nameEvValue2, String.Empty).Trim
                    _nameEvValue3 = Nz(dsElement.@_nameEvValue3, String.Empty).Trim
                    _nameEvValue4 = Nz(dsElement.@_nameEvValue4, String.Empty).Trim
                    _nameEvValue5 = Nz(dsElement.@_nameEvValue5, String.Empty).Trim
                    _nameEvValue6 = Nz(dsElement.@_nameEvValue6, String.Empty).Trim
                    _nameEvValue7 = Nz(dsElement.@_nameEvValue7, String.Empty).Trim
                    _nameEvValue8 = Nz(dsElement.@_nameEvValue8, String.Empty).Trim
                    _nameEvValue9 = Nz(dsElement.@_nameEvValue9, String.Empty).Trim
                    _nameEvDate1 = Nz(dsElement.@_nameEvDate1, String.Empty).Trim
                    _nameEvDate2 = Nz(dsElement.@_nameEvDate2, String.Empty).Trim
                    _nameEvDate3 = Nz(dsElement.@_nameEvDate3, String.Empty).Trim
                    _nameEvDate4 = Nz(dsElement.@_nameEvDate4, String.Empty).Trim
                    _nameEvDate5 = Nz(dsElement.@_nameEvDate5, String.Empty).Trim
                    _nameEvDesc1 = Nz(dsElement.@_nameEvDesc1, String.Empty).Trim
                    _nameEvDesc2 = Nz(dsElement.@_nameEvDesc2, String.Empty).Trim
                    _nameEvDesc3 = Nz(dsElement.@_nameEvDesc3, String.Empty).Trim
                    _nameEvDesc4 = Nz(dsElement.@_nameEvDesc4, String.Empty).Trim
                    _nameEvDesc5 = Nz(dsElement.@_nameEvDesc5, String.Empty).Trim
                    _assetEntry = Nz(dsElement.@_assetEntry, String.Empty).Trim
                    _accountPerLine = Nz(dsElement.@_accountPerLine, String.Empty).Trim
                    _wrkLocationEntry = Nz(dsElement.@_wrkLocationEntry, String.Empty).Trim
                    _documentEntry = Nz(dsElement.@_documentEntry, String.Empty).Trim
                    _evAnalysis0 = Nz(dsElement.@_evAnalysis0, String.Empty).Trim
                    _evAnalysis1 = Nz(dsElement.@_evAnalysis1, String.Empty).Trim
                    _evAnalysis2 = Nz(dsElement.@_evAnalysis2, String.Empty).Trim
                    _evAnalysis3 = Nz(dsElement.@_evAnalysis3, String.Empty).Trim
                    _evAnalysis4 = Nz(dsElement.@_evAnalysis4, String.Empty).Trim
                    _evAnalysis5 = Nz(dsElement.@_evAnalysis5, String.Empty).Trim
                    _evAnalysis6 = Nz(dsElement.@_evAnalysis6, String.Empty).Trim
                    _evAnalysis7 = Nz(dsElement.@_evAnalysis7, String.Empty).Trim
                    _evAnalysis8 = Nz(dsElement.@_evAnalysis8, String.Empty).Trim
                    _evAnalysis9 = Nz(dsElement.@_evAnalysis9, String.Empty).Trim

                Catch ex As Exception
                    ' Parse or read errors are logged and swallowed: fields assigned before the
                    ' failure keep their new values, the rest keep defaults, and the object still
                    ' returns as an existing record.
                    TextLogger.Log(ex)
                End Try
                ' Only the first matching row is used, even if the query returns several.
                Exit For
            Next
        End Using

    End Sub

    'End Region

    'Region " DataPortal "
    Overloads Protected Overrides Sub DataPortal_Insert()
            'Insert values on a default row
            Using mCtx As ContextManager(Of REF_DATADataContext) = _
                    ContextManager(Of REF_DATADataContext).GetDataContext
                Dim dsData As String
                ' Each field becomes one attribute of a <dt> element, trimmed on the way out; the
                ' XML literal escapes special characters, and the attribute names must match those
                ' read in DataPortal_Fetch.
                Dim dsElement As XElement = <dt
                                                _descriptn=<%= _descriptn.Trim %>
                                                _suspend=<%= _suspend.Trim %>
                                                _nameEvValue0=<%= _nameEvValue0.Trim %>
                                                _nameEvValue1=<%= _nameEvValue1.Trim %>
                                                _nameEvValue2=<%= _nameEvValue2.Trim %>
                                                _nameEvValue3=<%= _nameEvValue3.Trim %>
                                                _nameEvValue4=<%= _nameEvValue4.Trim %>
                                                _nameEvValue5=<%= _nameEvValue5.Trim %>
                                                _nameEvValue6=<%= _nameEvValue6.Trim %>
                                                _nameEvValue7=<%= _nameEvValue7.Trim %>
                                                _nameEvValue8=<%= _nameEvValue8.Trim %>
                                                _nameEvValue9=<%= _nameEvValue9.Trim %>
                                                _nameEvDate1=<%= _nameEvDate1.Trim %>
                                                _nameEvDate2=<%= _nameEvDate2.Trim %>
                                                _nameEvDate3=<%= _nameEvDate3.Trim %>
                                                _nameEvDate4=<%= _nameEvDate4.Trim %>
                                                _nameEvDate5=<%= _nameEvDate5.Trim %>
                                                _nameEvDesc1=<%= _nameEvDesc1.Trim %>
                                                _nameEvDesc2=<%= _nameEvDesc2.Trim %>
                                                _nameEvDesc3=<%= _nameEvDesc3.Trim %>
                                                _nameEvDesc4=<%= _nameEvDesc4.Trim %>
                                                _nameEvDesc5=<%= _nameEvDesc5.Trim %>
                                                _assetEntry=<%= _assetEntry.Trim %>
                                                _accountPerLine=<%= _accountPerLine.Trim %>
                                                _wrkLocationEntry=<%= _wrkLocationEntry.Trim %>
                                                _documentEntry=<%= _documentEntry.Trim %>
                                                _evAnalysis0=<%= _evAnalysis0.Trim %>
                                                _evAnalysis1=<%= _evAnalysis1.Trim %>
                                                _evAnalysis2=<%= _evAnalysis2.Trim %>
                                                _evAnalysis3=<%= _evAnalysis3.Trim %>
                                                _evAnalysis4=<%= _evAnalysis4.Trim %>
                                                _evAnalysis5=<%= _evAnalysis5.Trim %>
                                                _evAnalysis6=<%= _evAnalysis6.Trim %>
                                                _evAnalysis7=<%= _evAnalysis7.Trim %>
                                                _evAnalysis8=<%= _evAnalysis8.Trim %>
                                                _evAnalysis9=<%= _evAnalysis9.Trim %>
                                            />
                ' Serialises the element to the text stored in PSM_DATA.
                dsData = dsElement.ToString
                ' Passes entity code, table name, key, an empty string, today's date through
                ' ToSunDate, and the XML to the InsertUpdate routine on the data context.
                mCtx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _objectName, _eventType, String.Empty, Today.ToSunDate, dsData)
            End Using
        End Sub
    ''' <summary>
    ''' New and existing objects both end up in the same InsertUpdate call, because Update simply
    ''' reruns Insert.
    ''' </summary>
    Overloads Protected Overrides Sub DataPortal_Update()
        'Update values on a default row
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Reuses the criteria-based delete with the object's own key as held in memory.
    ''' </summary>
    Overloads Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_eventType))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        ' Deletes by the same three columns that Fetch filters on, using a parameterised command
        ' on the shared connection.
        Using cnCommand As ConnectionManager = ConnectionManager.GetManager
            Using SQLcmd As SqlCommand = cnCommand.Connection.CreateSQLCommand
                ' The SQL text is held in an XML literal and read back through Value, then
                ' trimmed.
                SQLcmd.CommandText = <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim
                ' If(...) turns a Nothing into an empty string so AddWithValue never receives a
                ' null parameter value.
                SQLcmd.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
                SQLcmd.Parameters.AddWithValue("@VELVATIX_TB", _objectName)
                ' The key is not trimmed here, so only a row whose KEY_FIELDS equals it exactly is
                ' removed.
                SQLcmd.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._eventType, String.Empty))
                SQLcmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' After any portal operation that runs on the server side, the cached list is cleared so
    ''' readers see inserts, updates and deletes, including the static DeleteEVT path that bypasses
    ''' Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            EVTInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Helper Methods "

    Public Shared Function Exists(ByVal pEventType As String) As Boolean
        ' Answers from the EVTInfoList cache, which can lag the database; KeyDuplicated queries
        ' the table directly instead.
        Return EVTInfoList.ContainsCode(pEventType, Nothing)
    End Function

    Public Shared Function KeyDuplicated(ByVal pEventType As String) As Boolean
        ' The key has each single quote doubled so it stays inside the SQL string literal: for
        ' example O'K becomes O''K. The entity code comes from the current context, not from an
        ' instance.
        Dim mSQL = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC  WHERE VELVATIX_DB='<%= velvatixContext.CurrentBECode %>' AND VELVATIX_TB='<%= _objectName %>' AND KEY_FIELDS='<%= If(pEventType, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
        ' Any count above zero, including several rows for one key, counts as a duplicate.
        Return SQLCommander.GetScalarInteger(mSQL, "") > 0
    End Function

#End Region

#Region " IGenPartObject interface "

    ''' <summary>
    ''' Exposes CloneEVT through the interface, so generic callers get a new, unsaved copy under the
    ''' new ID.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneEVT(newId)
    End Function

    ''' <summary>
    ''' Routes to the trimmed GetBO factory.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        ' Uses the shared standard command set for reference objects.
        Return StandardReferenceCommands()
    End Function

    ''' <summary>
    ''' Full type name, including namespace, of EVT.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(EVT).ToString
    End Function

    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(EVT).ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the list that generic query screens use for this object type.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return EVTInfoList.GetEVTInfoList
    End Function

#End Region

End Class
End Namespace
