' Implements a CSLA editable business object for one event-type reference record, keyed by
' EventType. All other fields are stored as attributes of a single XML element inside one row of
' the velvatix_RFMSC table. Factory methods go through the CSLA DataPortal: creation first checks
' the database for an existing key, and fetch reads the row matching the business-entity code
' captured at construction, the fixed table id and the key. Insert and update both serialize every
' field to XML and pass it to one insert-or-update call. Saving and each server-side portal call
' invalidate the EVTInfoList cache, and the IGenPartObject members let generic callers clone,
' fetch and list these records.
Imports System.Xml.Linq
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Csla.Serialization
Imports System.Data.SqlClient
Imports System.Security
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace RE
''' <summary>
''' Serializable lets the CSLA DataPortal move the object between client and server, and lets Clone
''' copy it by serialization.
''' </summary>
<Serializable()> _
Public Class EVT
    Inherits Csla.BusinessBase(Of EVT) : Implements velvatix.Helper.IGenPartObject, IComparable
	
#Region " Content "


''' <summary>
''' Business-entity code read from velvatixContext.CurrentBECode when the object is constructed. It
''' is the VELVATIX_DB filter for fetch, the first argument of the insert-or-update call and the
''' delete parameter, so the context must be set before an instance is built.
''' </summary>
Private _DTB As String = String.Empty
''' <summary>
''' Site read from velvatixContext.MySite at construction; like every non-transient field it is
''' carried along by serialization and by CloneEVT.
''' </summary>
Private _SITE As String = String.Empty
''' <summary>
''' Being a constant, it can be used both by the shared KeyDuplicated and by the instance methods,
''' and every query, write and delete in this class passes it as the VELVATIX_TB value.
''' </summary>
Private Const _SUNTB As String = "PEV" 'Tableid du velvatix_RFMSC
	''' <summary>
	''' Get the EVT's EventType.
	''' </summary>
	''' <value>The EVT's EventType.</value>
	<System.ComponentModel.DataObjectField(True, False)> _
		Public ReadOnly Property EventType() As String
		Get
			' The key is read-only to callers. Only DataPortal_Create, DataPortal_Fetch and
			' CloneEVT assign the field, and GetIdValue and CompareTo both read it.
			return _eventType
		End Get
	End Property
	Private _eventType As String = String.Empty
	''' <summary>
	''' Get or set the EVT's Descriptn.
	''' </summary>
	''' <value>The EVT's Descriptn.</value>
	Public Property Descriptn() As String
	Get
		return _descriptn
	End Get
	Set(ByVal value as String)
		' Each string setter follows this pattern. CanWriteProperty with True throws if the
		' current user may not write the property. PropertyHasChanged, which marks the object
		' dirty and reruns that property's rules, fires only on a real ordinal difference:
		' changing "abc" to "ABC" counts, but reassigning "abc" does not.
		CanWriteProperty("Descriptn", True)
		' Normalizing Nothing keeps the backing field non-null, which the Equals call below and
		' the Trim calls in DataPortal_Insert depend on.
		If value Is Nothing Then value = String.Empty
		If Not _descriptn.Equals(value) Then
			_descriptn = value
			PropertyHasChanged("Descriptn")
			End If
	End Set
	End Property
	Private _descriptn As String = String.Empty
	''' <summary>
	''' Get or set the EVT's Suspend.
	''' </summary>
	''' <value>The EVT's Suspend.</value>
	Public Property Suspend() As String
	Get
		return _suspend
	End Get
	Set(ByVal value as String)
		' Suspend is kept as free text, unlike the Y-or-empty Entry flags below, so whatever
		' string is set is saved and reloaded with only its surrounding spaces trimmed.
		CanWriteProperty("Suspend", True)
		If value Is Nothing Then value = String.Empty
		If Not _suspend.Equals(value) Then
			_suspend = value
			PropertyHasChanged("Suspend")
			End If
	End Set
	End Property
	Private _suspend As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue0.
	''' </summary>
	''' <value>The EVT's NameEvValue0.</value>
	Public Property NameEvValue0() As String
	Get
		return _nameEvValue0
	End Get
	Set(ByVal value as String)
		' NameEvValue0 to NameEvValue9 share the setter pattern. Each backing field maps to an XML
		' attribute of the same name in DataPortal_Fetch and DataPortal_Insert, so renaming a
		' field means changing both attribute strings.
		CanWriteProperty("NameEvValue0", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue0.Equals(value) Then
			_nameEvValue0 = value
			PropertyHasChanged("NameEvValue0")
			End If
	End Set
	End Property
	Private _nameEvValue0 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue1.
	''' </summary>
	''' <value>The EVT's NameEvValue1.</value>
	Public Property NameEvValue1() As String
	Get
		return _nameEvValue1
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue1", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue1.Equals(value) Then
			_nameEvValue1 = value
			PropertyHasChanged("NameEvValue1")
			End If
	End Set
	End Property
	Private _nameEvValue1 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue2.
	''' </summary>
	''' <value>The EVT's NameEvValue2.</value>
	Public Property NameEvValue2() As String
	Get
		return _nameEvValue2
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue2", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue2.Equals(value) Then
			_nameEvValue2 = value
			PropertyHasChanged("NameEvValue2")
			End If
	End Set
	End Property
	Private _nameEvValue2 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue3.
	''' </summary>
	''' <value>The EVT's NameEvValue3.</value>
	Public Property NameEvValue3() As String
	Get
		return _nameEvValue3
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue3", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue3.Equals(value) Then
			_nameEvValue3 = value
			PropertyHasChanged("NameEvValue3")
			End If
	End Set
	End Property
	Private _nameEvValue3 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue4.
	''' </summary>
	''' <value>The EVT's NameEvValue4.</value>
	Public Property NameEvValue4() As String
	Get
		return _nameEvValue4
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue4", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue4.Equals(value) Then
			_nameEvValue4 = value
			PropertyHasChanged("NameEvValue4")
			End If
	End Set
	End Property
	Private _nameEvValue4 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue5.
	''' </summary>
	''' <value>The EVT's NameEvValue5.</value>
	Public Property NameEvValue5() As String
	Get
		return _nameEvValue5
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue5", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue5.Equals(value) Then
			_nameEvValue5 = value
			PropertyHasChanged("NameEvValue5")
			End If
	End Set
	End Property
	Private _nameEvValue5 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue6.
	''' </summary>
	''' <value>The EVT's NameEvValue6.</value>
	Public Property NameEvValue6() As String
	Get
		return _nameEvValue6
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue6", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue6.Equals(value) Then
			_nameEvValue6 = value
			PropertyHasChanged("NameEvValue6")
			End If
	End Set
	End Property
	Private _nameEvValue6 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue7.
	''' </summary>
	''' <value>The EVT's NameEvValue7.</value>
	Public Property NameEvValue7() As String
	Get
		return _nameEvValue7
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue7", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue7.Equals(value) Then
			_nameEvValue7 = value
			PropertyHasChanged("NameEvValue7")
			End If
	End Set
	End Property
	Private _nameEvValue7 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue8.
	''' </summary>
	''' <value>The EVT's NameEvValue8.</value>
	Public Property NameEvValue8() As String
	Get
		return _nameEvValue8
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue8", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue8.Equals(value) Then
			_nameEvValue8 = value
			PropertyHasChanged("NameEvValue8")
			End If
	End Set
	End Property
	Private _nameEvValue8 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvValue9.
	''' </summary>
	''' <value>The EVT's NameEvValue9.</value>
	Public Property NameEvValue9() As String
	Get
		return _nameEvValue9
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvValue9", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvValue9.Equals(value) Then
			_nameEvValue9 = value
			PropertyHasChanged("NameEvValue9")
			End If
	End Set
	End Property
	Private _nameEvValue9 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDate1.
	''' </summary>
	''' <value>The EVT's NameEvDate1.</value>
	Public Property NameEvDate1() As String
	Get
		return _nameEvDate1
	End Get
	Set(ByVal value as String)
		' NameEvDate1 to NameEvDate5 are held and returned as plain text; this class does no date
		' conversion on them.
		CanWriteProperty("NameEvDate1", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDate1.Equals(value) Then
			_nameEvDate1 = value
			PropertyHasChanged("NameEvDate1")
			End If
	End Set
	End Property
	Private _nameEvDate1 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDate2.
	''' </summary>
	''' <value>The EVT's NameEvDate2.</value>
	Public Property NameEvDate2() As String
	Get
		return _nameEvDate2
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvDate2", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDate2.Equals(value) Then
			_nameEvDate2 = value
			PropertyHasChanged("NameEvDate2")
			End If
	End Set
	End Property
	Private _nameEvDate2 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDate3.
	''' </summary>
	''' <value>The EVT's NameEvDate3.</value>
	Public Property NameEvDate3() As String
	Get
		return _nameEvDate3
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvDate3", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDate3.Equals(value) Then
			_nameEvDate3 = value
			PropertyHasChanged("NameEvDate3")
			End If
	End Set
	End Property
	Private _nameEvDate3 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDate4.
	''' </summary>
	''' <value>The EVT's NameEvDate4.</value>
	Public Property NameEvDate4() As String
	Get
		return _nameEvDate4
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvDate4", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDate4.Equals(value) Then
			_nameEvDate4 = value
			PropertyHasChanged("NameEvDate4")
			End If
	End Set
	End Property
	Private _nameEvDate4 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDate5.
	''' </summary>
	''' <value>The EVT's NameEvDate5.</value>
	Public Property NameEvDate5() As String
	Get
		return _nameEvDate5
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvDate5", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDate5.Equals(value) Then
			_nameEvDate5 = value
			PropertyHasChanged("NameEvDate5")
			End If
	End Set
	End Property
	Private _nameEvDate5 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDesc1.
	''' </summary>
	''' <value>The EVT's NameEvDesc1.</value>
	Public Property NameEvDesc1() As String
	Get
		return _nameEvDesc1
	End Get
	Set(ByVal value as String)
		' NameEvDesc1 to NameEvDesc5 follow the same pattern and are numbered from 1, while the
		' value and analysis series start at 0.
		CanWriteProperty("NameEvDesc1", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDesc1.Equals(value) Then
			_nameEvDesc1 = value
			PropertyHasChanged("NameEvDesc1")
			End If
	End Set
	End Property
	Private _nameEvDesc1 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDesc2.
	''' </summary>
	''' <value>The EVT's NameEvDesc2.</value>
	Public Property NameEvDesc2() As String
	Get
		return _nameEvDesc2
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvDesc2", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDesc2.Equals(value) Then
			_nameEvDesc2 = value
			PropertyHasChanged("NameEvDesc2")
			End If
	End Set
	End Property
	Private _nameEvDesc2 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDesc3.
	''' </summary>
	''' <value>The EVT's NameEvDesc3.</value>
	Public Property NameEvDesc3() As String
	Get
		return _nameEvDesc3
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvDesc3", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDesc3.Equals(value) Then
			_nameEvDesc3 = value
			PropertyHasChanged("NameEvDesc3")
			End If
	End Set
	End Property
	Private _nameEvDesc3 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDesc4.
	''' </summary>
	''' <value>The EVT's NameEvDesc4.</value>
	Public Property NameEvDesc4() As String
	Get
		return _nameEvDesc4
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvDesc4", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDesc4.Equals(value) Then
			_nameEvDesc4 = value
			PropertyHasChanged("NameEvDesc4")
			End If
	End Set
	End Property
	Private _nameEvDesc4 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's NameEvDesc5.
	''' </summary>
	''' <value>The EVT's NameEvDesc5.</value>
	Public Property NameEvDesc5() As String
	Get
		return _nameEvDesc5
	End Get
	Set(ByVal value as String)
		CanWriteProperty("NameEvDesc5", True)
		If value Is Nothing Then value = String.Empty
		If Not _nameEvDesc5.Equals(value) Then
			_nameEvDesc5 = value
			PropertyHasChanged("NameEvDesc5")
			End If
	End Set
	End Property
	Private _nameEvDesc5 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's AssetEntry.
	''' </summary>
	''' <value>The EVT's AssetEntry.</value>
	Public Property AssetEntry() As Boolean
	Get
		' The flag is stored as text. The getter treats "Y" or "y" as True and anything else,
		' including an empty string, as False.
		return _assetEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
	End Get
	Set(ByVal value as Boolean)
		CanWriteProperty("AssetEntry", True)
		' Xor detects a real change. With the field empty and value True, False Xor True is True,
		' so the field becomes "Y" and PropertyHasChanged fires. With "Y" and value True, True Xor
		' True is False and nothing happens.
		If  _assetEntry = "Y" Xor value Then
			' This setter writes only "Y" or an empty string, so a False flag is saved as an empty
			' attribute.
			if value then _assetEntry = "Y" Else _assetEntry = String.Empty
			PropertyHasChanged("AssetEntry")
			End If
	End Set
	End Property
	Private _assetEntry As String = String.Empty
	''' <summary>
	''' Get or set the EVT's ContractEntry.
	''' </summary>
	''' <value>The EVT's ContractEntry.</value>
	Public Property ContractEntry() As Boolean
	Get
		return _contractEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
	End Get
	Set(ByVal value as Boolean)
		' ContractEntry, PropertyEntry and ClientEntry repeat the AssetEntry storage as "Y" or
		' empty and use the same Xor change test.
		CanWriteProperty("ContractEntry", True)
		If  _contractEntry = "Y" Xor value Then
			if value then _contractEntry = "Y" Else _contractEntry = String.Empty
			PropertyHasChanged("ContractEntry")
			End If
	End Set
	End Property
	Private _contractEntry As String = String.Empty
	''' <summary>
	''' Get or set the EVT's PropertyEntry.
	''' </summary>
	''' <value>The EVT's PropertyEntry.</value>
	Public Property PropertyEntry() As Boolean
	Get
		return _propertyEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
	End Get
	Set(ByVal value as Boolean)
		CanWriteProperty("PropertyEntry", True)
		If  _propertyEntry = "Y" Xor value Then
			if value then _propertyEntry = "Y" Else _propertyEntry = String.Empty
			PropertyHasChanged("PropertyEntry")
			End If
	End Set
	End Property
	Private _propertyEntry As String = String.Empty
	''' <summary>
	''' Get or set the EVT's ClientEntry.
	''' </summary>
	''' <value>The EVT's ClientEntry.</value>
	Public Property ClientEntry() As Boolean
	Get
		return _clientEntry.Equals("Y", StringComparison.OrdinalIgnoreCase)
	End Get
	Set(ByVal value as Boolean)
		CanWriteProperty("ClientEntry", True)
		If  _clientEntry = "Y" Xor value Then
			if value then _clientEntry = "Y" Else _clientEntry = String.Empty
			PropertyHasChanged("ClientEntry")
			End If
	End Set
	End Property
	Private _clientEntry As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis0.
	''' </summary>
	''' <value>The EVT's EvAnalysis0.</value>
	Public Property EvAnalysis0() As String
	Get
		return _evAnalysis0
	End Get
	Set(ByVal value as String)
		' EvAnalysis0 to EvAnalysis9 use the common string setter. Values are trimmed only when
		' written to or read from XML, so a padded value set here stays padded in memory until the
		' record is fetched again.
		CanWriteProperty("EvAnalysis0", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis0.Equals(value) Then
			_evAnalysis0 = value
			PropertyHasChanged("EvAnalysis0")
			End If
	End Set
	End Property
	Private _evAnalysis0 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis1.
	''' </summary>
	''' <value>The EVT's EvAnalysis1.</value>
	Public Property EvAnalysis1() As String
	Get
		return _evAnalysis1
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis1", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis1.Equals(value) Then
			_evAnalysis1 = value
			PropertyHasChanged("EvAnalysis1")
			End If
	End Set
	End Property
	Private _evAnalysis1 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis2.
	''' </summary>
	''' <value>The EVT's EvAnalysis2.</value>
	Public Property EvAnalysis2() As String
	Get
		return _evAnalysis2
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis2", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis2.Equals(value) Then
			_evAnalysis2 = value
			PropertyHasChanged("EvAnalysis2")
			End If
	End Set
	End Property
	Private _evAnalysis2 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis3.
	''' </summary>
	''' <value>The EVT's EvAnalysis3.</value>
	Public Property EvAnalysis3() As String
	Get
		return _evAnalysis3
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis3", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis3.Equals(value) Then
			_evAnalysis3 = value
			PropertyHasChanged("EvAnalysis3")
			End If
	End Set
	End Property
	Private _evAnalysis3 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis4.
	''' </summary>
	''' <value>The EVT's EvAnalysis4.</value>
	Public Property EvAnalysis4() As String
	Get
		return _evAnalysis4
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis4", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis4.Equals(value) Then
			_evAnalysis4 = value
			PropertyHasChanged("EvAnalysis4")
			End If
	End Set
	End Property
	Private _evAnalysis4 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis5.
	''' </summary>
	''' <value>The EVT's EvAnalysis5.</value>
	Public Property EvAnalysis5() As String
	Get
		return _evAnalysis5
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis5", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis5.Equals(value) Then
			_evAnalysis5 = value
			PropertyHasChanged("EvAnalysis5")
			End If
	End Set
	End Property
	Private _evAnalysis5 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis6.
	''' </summary>
	''' <value>The EVT's EvAnalysis6.</value>
	Public Property EvAnalysis6() As String
	Get
		return _evAnalysis6
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis6", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis6.Equals(value) Then
			_evAnalysis6 = value
			PropertyHasChanged("EvAnalysis6")
			End If
	End Set
	End Property
	Private _evAnalysis6 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis7.
	''' </summary>
	''' <value>The EVT's EvAnalysis7.</value>
	Public Property EvAnalysis7() As String
	Get
		return _evAnalysis7
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis7", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis7.Equals(value) Then
			_evAnalysis7 = value
			PropertyHasChanged("EvAnalysis7")
			End If
	End Set
	End Property
	Private _evAnalysis7 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis8.
	''' </summary>
	''' <value>The EVT's EvAnalysis8.</value>
	Public Property EvAnalysis8() As String
	Get
		return _evAnalysis8
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis8", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis8.Equals(value) Then
			_evAnalysis8 = value
			PropertyHasChanged("EvAnalysis8")
			End If
	End Set
	End Property
	Private _evAnalysis8 As String = String.Empty
	''' <summary>
	''' Get or set the EVT's EvAnalysis9.
	''' </summary>
	''' <value>The EVT's EvAnalysis9.</value>
	Public Property EvAnalysis9() As String
	Get
		return _evAnalysis9
	End Get
	Set(ByVal value as String)
		CanWriteProperty("EvAnalysis9", True)
		If value Is Nothing Then value = String.Empty
		If Not _evAnalysis9.Equals(value) Then
			_evAnalysis9 = value
			PropertyHasChanged("EvAnalysis9")
			End If
	End Set
	End Property
	Private _evAnalysis9 As String = String.Empty
#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' The CSLA base class uses this value as the object's identity, so two EVT instances with the
    ''' same EventType are treated as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _eventType

    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer _
        Implements IComparable.CompareTo

        Dim strIDObject As String
        ' Any object is accepted and compared through its ToString; passing Nothing throws a
        ' NullReferenceException here.
        strIDObject = IDObject.ToString
        Dim objectID As String
        objectID = strIDObject.Trim

        ' Both sides are trimmed, so "AB " and "AB" compare as 0. The order comes from the VB
        ' string comparison operators, which follow the project's Option Compare setting.
        If _eventType.Trim < objectID Then
            Return -1
        ElseIf _eventType.Trim > objectID Then
            Return 1
        Else
            Return 0
        End If

    End Function

    Private Sub AddSharedCommonRules()
    End Sub

    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        ' Rules are built per field from the class schema. StringRequired is added at priority 0
        ' when the field is required, RegExMatch at priority 1 when a pattern is given, and
        ' LKUInfoList.ContainsLiveCode at priority 2 when CATMAPInfoList lists the field name.
        ' CSLA runs lower priorities first, so a missing required value is reported before format
        ' or lookup checks.
        For Each item In ClassSchema(Of EVT)._fieldList
            If item.Required Then _
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, item.FieldName, 0)
            If Not String.IsNullOrEmpty(item.RegexPattern) Then _
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(item.FieldName, item.RegexPattern), 1)
            If CATMAPInfoList.ContainsCode(item.FieldName, Nothing) Then _
                ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, item.FieldName, 2)
        Next

        ' other rules would go here, as type-safe rules

        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Being private, the constructor leaves instances to come only from the factories, the data
    ''' portal or cloning. The two context values read here fix which data partition this instance
    ''' reads from and writes to.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _SITE = velvatixContext.MySite
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Builds an instance without going through DataPortal_Create, so EventType stays empty and no
    ''' validation rules have been checked yet.
    ''' </summary>
    Public Shared Function BlankEVT() As EVT

        Return New EVT

    End Function

    Public Shared Function NewEVT(ByVal pEventType As String) As EVT

        'user server Type-Name object
        If KeyDuplicated(pEventType) Then
            ' An existing row with this key in the current business-entity partition is reported
            ' as a SecurityException carrying the NOACCESS text formatted with the EVT resource
            ' name. This check runs before any object is built.
            Throw New SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("EVT")))
        End If
        ' DataPortal.Create runs DataPortal_Create locally because of RunLocal. That method stores
        ' the key and checks all rules, so the returned object already reports any broken rules.
        Return DataPortal.Create(Of EVT)(New Criteria(pEventType))

    End Function

    Public Shared Function NewBO(ByVal ID As String) As EVT
        Dim objectID As String
        ' NewBO trims the id before delegating, while NewEVT passes the key as given. An id of
        ' Nothing throws a NullReferenceException at the Trim call.
        objectID = ID.Trim
        Return NewEVT(objectID)
    End Function

    Public Shared Function GetEVT(ByVal pEventType As String) As EVT

        ' The key is passed to the fetch as given, and an unknown key surfaces as the
        ' KeyNotFoundException thrown in DataPortal_Fetch.
        Return DataPortal.Fetch(Of EVT)(New Criteria(pEventType))

    End Function

    Public Shared Function GetBO(ByVal ID As String) As EVT
        Dim objectID As String
        ' GetBO trims the id before delegating, which is the path generic IGenPartObject callers
        ' reach through getBO1.
        objectID = ID.Trim
		Return GetEVT(objectID)
    End Function

    Public Shared Sub DeleteEVT(ByVal pEventType As String)

        ' The delete runs on an instance built by the data portal, so the partition deleted from
        ' is that instance's _DTB, taken from the context where it is constructed.
        DataPortal.Delete(New Criteria(pEventType))

    End Sub

    Public Overrides Function Save() As EVT
        ' Saving an unchanged object is treated as an error rather than a no-op; the NOTDIRTY
        ' resource text is thrown as a ValidationException.
        If Not Me.IsDirty Then
            Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        ' IsSavable is false while any rule is broken, so invalid data is stopped here with the
        ' INVALID text before reaching the data portal.
        If Not Me.IsSavable Then
            Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("EVT")))
        End If
        ' ApplyEdit commits any open BeginEdit levels so the edited state is what gets sent. The
        ' list cache is cleared before the call so that a later lookup reloads it.
        ApplyEdit()
        EVTInfoList.InvalidateCache()
        ' CSLA returns a new instance from Save, so callers must keep the returned object in place
        ' of the one they called Save on.
        Return MyBase.Save
    End Function

    Public Function CloneEVT(ByVal ID As String) As EVT
        Dim objectID As String
        ' MyBase.Clone makes a deep copy, so the clone keeps every field value of this object,
        ' including _DTB and _SITE.
        Dim item As EVT = MyBase.Clone()
        objectID = ID.Trim
        ' The new key is written straight to the field, which skips the read-only property and
        ' raises no property change.
        item._eventType = objectID
        ' MarkNew flags the clone as new and dirty, so it can be saved at once even though no
        ' property was set.
        item.MarkNew()
        ' Rules are rechecked because the clone has a new key and state that the source's rule
        ' results do not cover.
        item.ValidationRules.CheckRules()
        item.ApplyEdit()
        Return item
    End Function

    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        ' Only the key comes from the criteria; every other field keeps its empty default.
        _eventType = criteria._eventType
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Fetch filters on this instance's _DTB, the table id and the exact key, and keeps only the
    ''' first matching row. If no row matches, a KeyNotFoundException is thrown and no object is
    ''' returned.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        ' The data context comes from ContextManager inside Using, so it is released when the
        ' fetch ends, including when an exception is thrown.
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim found As Boolean = False
            For Each _EVT As velvatix_RFMSC In (From contact In ctx.DataContext.velvatix_RFMSCs _
                Where contact.VELVATIX_DB = _DTB _
                AndAlso contact.VELVATIX_TB = _SUNTB _
                AndAlso contact.KEY_FIELDS = criteria._eventType)
                ' The key is reloaded from the row and trimmed, so EventType holds the stored key
                ' without surrounding spaces, not the criteria text.
                _eventType = _EVT.KEY_FIELDS.Trim
                found = True

                ' A parse failure is logged and rethrown, so the caller gets no object.
                Try
                    ' PSM_DATA is trimmed at its end before XElement.Parse, which throws on text
                    ' that is not one well-formed element.
                    Dim xmlStr As String = _EVT.PSM_DATA.TrimEnd
                    Dim element As XElement = XElement.Parse(xmlStr)
                    ' Each attribute name read here must match the name written in
                    ' DataPortal_Insert; the values are trimmed as they are loaded.
                    _descriptn = Nz(element.@_descriptn, String.Empty).Trim
                    _suspend = Nz(element.@_suspend, String.Empty).Trim
                    _nameEvValue0 = Nz(element.@_nameEvValue0, String.Empty).Trim
                    _nameEvValue1 = Nz(element.@_nameEvValue1, String.Empty).Trim
                    _nameEvValue2 = Nz(element.@_nameEvValue2, String.Empty).Trim
                    _nameEvValue3 = Nz(element.@_nameEvValue3, String.Empty).Trim
                    _nameEvValue4 = Nz(element.@_nameEvValue4, String.Empty).Trim
                    _nameEvValue5 = Nz(element.@_nameEvValue5, String.Empty).Trim
                    _nameEvValue6 = Nz(element.@_nameEvValue6, String.Empty).Trim
                    _nameEvValue7 = Nz(element.@_nameEvValue7, String.Empty).Trim
                    _nameEvValue8 = Nz(element.@_nameEvValue8, String.Empty).Trim
                    _nameEvValue9 = Nz(element.@_nameEvValue9, String.Empty).Trim
                    _nameEvDate1 = Nz(element.@_nameEvDate1, String.Empty).Trim
                    _nameEvDate2 = Nz(element.@_nameEvDate2, String.Empty).Trim
                    _nameEvDate3 = Nz(element.@_nameEvDate3, String.Empty).Trim
                    _nameEvDate4 = Nz(element.@_nameEvDate4, String.Empty).Trim
                    _nameEvDate5 = Nz(element.@_nameEvDate5, String.Empty).Trim
                    _nameEvDesc1 = Nz(element.@_nameEvDesc1, String.Empty).Trim
                    _nameEvDesc2 = Nz(element.@_nameEvDesc2, String.Empty).Trim
                    _nameEvDesc3 = Nz(element.@_nameEvDesc3, String.Empty).Trim
                    _nameEvDesc4 = Nz(element.@_nameEvDesc4, String.Empty).Trim
                    _nameEvDesc5 = Nz(element.@_nameEvDesc5, String.Empty).Trim
                    ' The four Entry flags are loaded as raw text, and their getters read "Y" or
                    ' "y" as True.
                    _assetEntry = Nz(element.@_assetEntry, String.Empty).Trim
                    _contractEntry = Nz(element.@_contractEntry, String.Empty).Trim
                    _propertyEntry = Nz(element.@_propertyEntry, String.Empty).Trim
                    _clientEntry = Nz(element.@_clientEntry, String.Empty).Trim
                    _evAnalysis0 = Nz(element.@_evAnalysis0, String.Empty).Trim
                    _evAnalysis1 = Nz(element.@_evAnalysis1, String.Empty).Trim
                    _evAnalysis2 = Nz(element.@_evAnalysis2, String.Empty).Trim
                    _evAnalysis3 = Nz(element.@_evAnalysis3, String.Empty).Trim
                    _evAnalysis4 = Nz(element.@_evAnalysis4, String.Empty).Trim
                    _evAnalysis5 = Nz(element.@_evAnalysis5, String.Empty).Trim
                    _evAnalysis6 = Nz(element.@_evAnalysis6, String.Empty).Trim
                    _evAnalysis7 = Nz(element.@_evAnalysis7, String.Empty).Trim
                    _evAnalysis8 = Nz(element.@_evAnalysis8, String.Empty).Trim
                    _evAnalysis9 = Nz(element.@_evAnalysis9, String.Empty).Trim
                Catch ex As Exception
                    TextLogger.Log(ex)
                    Throw
                End Try
                ' Exit For stops after the first matching row, so only that row's data is used if
                ' more than one matches.
                Exit For
            Next
            If Not found Then
                Throw New System.Collections.Generic.KeyNotFoundException("EVT " & criteria._eventType)
            End If
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim xmlStr As String
            ' Every field becomes one attribute of a dt element, 36 in all, and each is written
            ' even when empty. XElement escapes quotes, ampersands and angle brackets in the
            ' values.
            Dim element As New XElement("dt")
            element.Add(New XAttribute("_descriptn", _descriptn.Trim))
            element.Add(New XAttribute("_suspend", _suspend.Trim))
            element.Add(New XAttribute("_nameEvValue0", _nameEvValue0.Trim))
            element.Add(New XAttribute("_nameEvValue1", _nameEvValue1.Trim))
            element.Add(New XAttribute("_nameEvValue2", _nameEvValue2.Trim))
            element.Add(New XAttribute("_nameEvValue3", _nameEvValue3.Trim))
            element.Add(New XAttribute("_nameEvValue4", _nameEvValue4.Trim))
            element.Add(New XAttribute("_nameEvValue5", _nameEvValue5.Trim))
            element.Add(New XAttribute("_nameEvValue6", _nameEvValue6.Trim))
            element.Add(New XAttribute("_nameEvValue7", _nameEvValue7.Trim))
            element.Add(New XAttribute("_nameEvValue8", _nameEvValue8.Trim))
            element.Add(New XAttribute("_nameEvValue9", _nameEvValue9.Trim))
            element.Add(New XAttribute("_nameEvDate1", _nameEvDate1.Trim))
            element.Add(New XAttribute("_nameEvDate2", _nameEvDate2.Trim))
            element.Add(New XAttribute("_nameEvDate3", _nameEvDate3.Trim))
            element.Add(New XAttribute("_nameEvDate4", _nameEvDate4.Trim))
            element.Add(New XAttribute("_nameEvDate5", _nameEvDate5.Trim))
            element.Add(New XAttribute("_nameEvDesc1", _nameEvDesc1.Trim))
            element.Add(New XAttribute("_nameEvDesc2", _nameEvDesc2.Trim))
            element.Add(New XAttribute("_nameEvDesc3", _nameEvDesc3.Trim))
            element.Add(New XAttribute("_nameEvDesc4", _nameEvDesc4.Trim))
            element.Add(New XAttribute("_nameEvDesc5", _nameEvDesc5.Trim))
            element.Add(New XAttribute("_assetEntry", _assetEntry.Trim))
            element.Add(New XAttribute("_contractEntry", _contractEntry.Trim))
            element.Add(New XAttribute("_propertyEntry", _propertyEntry.Trim))
            element.Add(New XAttribute("_clientEntry", _clientEntry.Trim))
            element.Add(New XAttribute("_evAnalysis0", _evAnalysis0.Trim))
            element.Add(New XAttribute("_evAnalysis1", _evAnalysis1.Trim))
            element.Add(New XAttribute("_evAnalysis2", _evAnalysis2.Trim))
            element.Add(New XAttribute("_evAnalysis3", _evAnalysis3.Trim))
            element.Add(New XAttribute("_evAnalysis4", _evAnalysis4.Trim))
            element.Add(New XAttribute("_evAnalysis5", _evAnalysis5.Trim))
            element.Add(New XAttribute("_evAnalysis6", _evAnalysis6.Trim))
            element.Add(New XAttribute("_evAnalysis7", _evAnalysis7.Trim))
            element.Add(New XAttribute("_evAnalysis8", _evAnalysis8.Trim))
            element.Add(New XAttribute("_evAnalysis9", _evAnalysis9.Trim))
            xmlStr = element.ToString
            ' One DataContext call writes the row for this partition, table id and key. It passes
            ' an empty fourth argument, today's date converted through ToSunDate, and the XML
            ' text.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _SUNTB, _eventType, String.Empty, Today.ToSunDate, xmlStr)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Update reuses Insert, so a changed object is written through the same insert-or-update
        ' call with the full XML payload.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()

        ' CSLA calls this when an object marked for deletion is saved; it deletes by the object's
        ' current EventType.
        DataPortal_Delete(New Criteria(_eventType))

    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using cm As ConnectionManager = ConnectionManager.GetManager()

			Using cmd As SqlCommand = cm.Connection.CreateSQLCommand

				cmd.CommandType = CommandType.Text
				' Parameters carry the partition, table id and key, so those values never become
				' part of the SQL text.
				cmd.CommandText = "DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS"
				' If(..., String.Empty) sends an empty string instead of Nothing when the field or
				' key is unset.
				cmd.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
				cmd.Parameters.AddWithValue("@VELVATIX_TB", _SUNTB)
				cmd.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._eventType, String.Empty))
				cmd.ExecuteNonQuery()

			End Using

		End Using

	End Sub

	Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
		' This clear runs only on the server side, after every data portal operation including
		' fetches. The client-side clear happens in Save.
		If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
			EVTInfoList.InvalidateCache()
		End If
	End Sub

#Region " Exists "
	Public Shared Function Exists(ByVal pEventType As String) As Boolean

		' Exists answers from EVTInfoList, whereas KeyDuplicated, which NewEVT uses, asks the
		' database with a COUNT query.
		Return EVTInfoList.ContainsCode(pEventType, Nothing)

	End Function
#End Region

#Region " KeyDuplicated "
    Public Shared Function KeyDuplicated(ByVal pEventType As String) As Boolean

        ' The XElement only joins the string pieces, because its Value is the concatenation of its
        ' text children. The partition comes from the current context, since this shared method
        ' has no instance. For a key of O'B, doubling the single quote gives KEY_FIELDS='O''B'.
        Dim cmd As String = New XElement("SqlText", _
        "SELECT COUNT(*) FROM velvatix_RFMSC ", _
        " WHERE VELVATIX_DB='", velvatixContext.CurrentBECode(), _
        "' AND VELVATIX_TB='", _SUNTB, _
        "' AND KEY_FIELDS='", If(pEventType, String.Empty).Replace("'", "''"), "'").Value.Trim

        ' Any count above zero means a row with this key already exists for the current
        ' business-entity code and table id.
        Return SQLCommander.GetScalarInteger(cmd, "") > 0

    End Function
#End Region

#End Region

#Region " IGenPartObject Implementation "

    ''' <summary>
    ''' Generic callers clone through this and get a new, rule-checked EVT whose key is the trimmed
    ''' newId.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return Me.CloneEVT(newId)
    End Function

    ''' <summary>
    ''' Public wrapper reached from IGenPartObject.GetBO. It fetches by the trimmed id, so an
    ''' unknown id raises KeyNotFoundException.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Action.StandardReferenceCommands
    End Function

    Function myFullName() As String Implements IGenPartObject.myFullName
        ' Returns the namespace-qualified type name produced by the type's ToString.
        Return GetType(EVT).ToString
    End Function

    Function myName() As String Implements IGenPartObject.myName
        ' Uses the same type name passed through the Leaf extension.
        Return GetType(EVT).ToString.Leaf
    End Function

    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        ' Hands generic callers the EVTInfoList, the list whose cache Save and the server-side
        ' portal completion invalidate.
        Return EVTInfoList.GetEVTInfoList
    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Serializable so the key can travel through the data portal. It holds only the key; the
    ''' partition always comes from the receiving instance's _DTB.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        Public _eventType As String = String.Empty
        Public Sub New(ByVal pEventType As String)
            ' The key is stored exactly as passed; trimming happens only in callers such as NewBO
            ' and GetBO.
            _eventType = pEventType
        End Sub

    End Class

#End Region


End Class
End Namespace
