' Defines an editable CSLA business object for one row of velvatix_REM_EVENT, keyed by an integer
' line number within the _DTB partition. Public string properties wrap private fields. Each setter
' checks write permission, turns Nothing into an empty string and calls PropertyHasChanged, which
' runs the rules registered by AddSharedCommonRules and AddBusinessRules. Shared factory methods
' go through DataPortal to DataPortal_Create, Fetch, Insert, Update or Delete; insert and update
' share AddInsertParameters and the velvatix_PEV_InsertUpdate procedure under one shared lock. The
' NcRe0–NcRe9 codes are checked against analysis categories read from the current event type, and
' Approve, LockMe and GetMyReportDataset add locking and reporting on top of the stored row.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace RE
<Serializable()> _
Partial Public Class PEV
    Inherits BusinessBase(Of PEV)
    Implements IGenPartObject
    Implements IComparable
    Implements velvatix.BO.ILockable


    '''' Business Rules and Business properties and methods
#Region " Business Rules and properties & methods "


#Region " Properties "

    Private _DTB As String
    Private _SITE As String

    ''' <summary>
    ''' Key of the record within the partition; assigned by DataPortal_Create, ClonePEV and
    ''' FetchObject, and replaced by DataPortal_Insert with the next free number.
    ''' </summary>
    Private _lineNo As Integer
    ''' <summary>
    ''' DataObjectField(True, False) tells data-binding tools that this is the primary key and not
    ''' an identity column; there is no setter, so callers can only set it through the factory and
    ''' clone methods.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo
        End Get
    End Property

    Private _eventType As String
    Public Property EventType() As String
        Get
            Return _eventType
        End Get
        Set(ByVal value As String)
            ' Passing True makes CanWriteProperty throw rather than return False when the current
            ' user may not write this property; every setter below repeats this guard, normalize,
            ' compare, notify sequence.
            CanWriteProperty("EventType", True)
            ' Nothing is stored as an empty string, so after any set the field holds a string that
            ' Equals and Trim can be called on.
            If value Is Nothing Then value = String.Empty
            ' Only a real change calls PropertyHasChanged, which marks the object dirty, reruns
            ' this property's validation rules and raises PropertyChanged; for EventType it also
            ' reruns the NcRe rules declared dependent in AddSharedCommonRules.
            If Not _eventType.Equals(value) Then
                _eventType = value
                PropertyHasChanged("EventType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Looks up the current event type code in EVTInfoList on each call, with no caching here;
    ''' NcEventValidator reads the EvAnalysis0–9 field of the result that matches the NcRe property
    ''' being validated.
    ''' </summary>
    Public Function GetEventTypeInfo() As EVTInfo
        'to be used in analytical code validation
        Return EVTInfoList.GetEVTInfo(_eventType)
    End Function


    ''' <summary>
    ''' Held as a SmartDate but exposed as text; FetchObject loads it from an integer column and
    ''' AddInsertParameters writes its DBValue.
    ''' </summary>
    Private _eventDate As SmartDate
    Public Property EventDate() As String
        Get
            Return _eventDate.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EventDate", True)
            If value Is Nothing Then value = String.Empty
            ' The comparison goes through SmartDate's own Equals with the incoming text, and the
            ' new value is applied through Text, which parses the string into the date.
            If Not _eventDate.Equals(value) Then
                _eventDate.Text = value
                PropertyHasChanged("EventDate")
            End If
        End Set
    End Property

    Private _clientId As String
    Public Property ClientId() As String
        Get
            Return _clientId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ClientId", True)
            If value Is Nothing Then value = String.Empty
            If Not _clientId.Equals(value) Then
                _clientId = value
                PropertyHasChanged("ClientId")
            End If
        End Set
    End Property

    Private _propertyId As String
    Public Property PropertyId() As String
        Get
            Return _propertyId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PropertyId", True)
            If value Is Nothing Then value = String.Empty
            If Not _propertyId.Equals(value) Then
                _propertyId = value
                PropertyHasChanged("PropertyId")
            End If
        End Set
    End Property

    Private _contractId As String
    Public Property ContractId() As String
        Get
            Return _contractId
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ContractId", True)
            If value Is Nothing Then value = String.Empty
            If Not _contractId.Equals(value) Then
                _contractId = value
                PropertyHasChanged("ContractId")
            End If
        End Set
    End Property

    Private _location As String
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

    Private _assetCode As String
    Public Property AssetCode() As String
        Get
            Return _assetCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AssetCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _assetCode.Equals(value) Then
                _assetCode = value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    Private _accntCode As String
    Public Property AccntCode() As String
        Get
            Return _accntCode
        End Get
        Set(ByVal value As String)
            CanWriteProperty("AccntCode", True)
            If value Is Nothing Then value = String.Empty
            If Not _accntCode.Equals(value) Then
                _accntCode = value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property

    Private _descriptn As String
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

    Private _notes As String
    Public Property Notes() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Notes", True)
            If value Is Nothing Then value = String.Empty
            If Not _notes.Equals(value) Then
                _notes = value
                PropertyHasChanged("Notes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EvValue0–EvValue9 share one pattern: the getter returns SignedText, the setter assigns Text,
    ''' FetchObject fills Text from a decimal column and the save parameters use DBValue.
    ''' </summary>
    Private _evValue0 As SmartFloat
    Public Property EvValue0() As String
        Get
            Return _evValue0.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue0", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue0.Equals(value) Then
                _evValue0.Text = value
                PropertyHasChanged("EvValue0")
            End If
        End Set
    End Property

    Private _evValue1 As SmartFloat
    Public Property EvValue1() As String
        Get
            Return _evValue1.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue1.Equals(value) Then
                _evValue1.Text = value
                PropertyHasChanged("EvValue1")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EvValue3 is declared before EvValue2; each value is read and written by name, so this order
    ''' affects nothing.
    ''' </summary>
    Private _evValue3 As SmartFloat
    Public Property EvValue3() As String
        Get
            Return _evValue3.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue3.Equals(value) Then
                _evValue3.Text = value
                PropertyHasChanged("EvValue3")
            End If
        End Set
    End Property

    Private _evValue2 As SmartFloat
    Public Property EvValue2() As String
        Get
            Return _evValue2.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue2.Equals(value) Then
                _evValue2.Text = value
                PropertyHasChanged("EvValue2")
            End If
        End Set
    End Property

    Private _evValue4 As SmartFloat
    Public Property EvValue4() As String
        Get
            Return _evValue4.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue4", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue4.Equals(value) Then
                _evValue4.Text = value
                PropertyHasChanged("EvValue4")
            End If
        End Set
    End Property

    Private _evValue5 As SmartFloat
    Public Property EvValue5() As String
        Get
            Return _evValue5.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue5", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue5.Equals(value) Then
                _evValue5.Text = value
                PropertyHasChanged("EvValue5")
            End If
        End Set
    End Property

    Private _evValue6 As SmartFloat
    Public Property EvValue6() As String
        Get
            Return _evValue6.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue6", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue6.Equals(value) Then
                _evValue6.Text = value
                PropertyHasChanged("EvValue6")
            End If
        End Set
    End Property

    Private _evValue7 As SmartFloat
    Public Property EvValue7() As String
        Get
            Return _evValue7.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue7", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue7.Equals(value) Then
                _evValue7.Text = value
                PropertyHasChanged("EvValue7")
            End If
        End Set
    End Property

    Private _evValue8 As SmartFloat
    Public Property EvValue8() As String
        Get
            Return _evValue8.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue8", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue8.Equals(value) Then
                _evValue8.Text = value
                PropertyHasChanged("EvValue8")
            End If
        End Set
    End Property

    Private _evValue9 As SmartFloat
    Public Property EvValue9() As String
        Get
            Return _evValue9.SignedText
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvValue9", True)
            If value Is Nothing Then value = String.Empty
            If Not _evValue9.Equals(value) Then
                _evValue9.Text = value
                PropertyHasChanged("EvValue9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EvDate1–EvDate5 follow the same SmartDate pattern as EventDate: text in and out, integer
    ''' column on fetch, DBValue on save.
    ''' </summary>
    Private _evDate1 As SmartDate
    Public Property EvDate1() As String
        Get
            Return _evDate1.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDate1", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDate1.Equals(value) Then
                _evDate1.Text = value
                PropertyHasChanged("EvDate1")
            End If
        End Set
    End Property

    Private _evDate2 As SmartDate
    Public Property EvDate2() As String
        Get
            Return _evDate2.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDate2", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDate2.Equals(value) Then
                _evDate2.Text = value
                PropertyHasChanged("EvDate2")
            End If
        End Set
    End Property

    Private _evDate3 As SmartDate
    Public Property EvDate3() As String
        Get
            Return _evDate3.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDate3", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDate3.Equals(value) Then
                _evDate3.Text = value
                PropertyHasChanged("EvDate3")
            End If
        End Set
    End Property

    Private _evDate4 As SmartDate
    Public Property EvDate4() As String
        Get
            Return _evDate4.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDate4", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDate4.Equals(value) Then
                _evDate4.Text = value
                PropertyHasChanged("EvDate4")
            End If
        End Set
    End Property

    Private _evDate5 As SmartDate
    Public Property EvDate5() As String
        Get
            Return _evDate5.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDate5", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDate5.Equals(value) Then
                _evDate5.Text = value
                PropertyHasChanged("EvDate5")
            End If
        End Set
    End Property


    ''' <summary>
    ''' NcRe0–NcRe9 each have a NcEventValidator rule and no CATMAP lookup rule, because
    ''' AddBusinessRules skips names matching NcRe plus one digit; their valid codes therefore
    ''' depend on EventType.
    ''' </summary>
    Private _ncRe0 As String
    Public Property NcRe0() As String
        Get
            Return _ncRe0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe0", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe0.Equals(value) Then
                _ncRe0 = value
                PropertyHasChanged("NcRe0")
            End If
        End Set
    End Property

    Private _ncRe1 As String
    Public Property NcRe1() As String
        Get
            Return _ncRe1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe1", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe1.Equals(value) Then
                _ncRe1 = value
                PropertyHasChanged("NcRe1")
            End If
        End Set
    End Property

    Private _ncRe2 As String
    Public Property NcRe2() As String
        Get
            Return _ncRe2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe2", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe2.Equals(value) Then
                _ncRe2 = value
                PropertyHasChanged("NcRe2")
            End If
        End Set
    End Property

    Private _ncRe3 As String
    Public Property NcRe3() As String
        Get
            Return _ncRe3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe3", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe3.Equals(value) Then
                _ncRe3 = value
                PropertyHasChanged("NcRe3")
            End If
        End Set
    End Property

    Private _ncRe4 As String
    Public Property NcRe4() As String
        Get
            Return _ncRe4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe4", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe4.Equals(value) Then
                _ncRe4 = value
                PropertyHasChanged("NcRe4")
            End If
        End Set
    End Property

    Private _ncRe5 As String
    Public Property NcRe5() As String
        Get
            Return _ncRe5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe5", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe5.Equals(value) Then
                _ncRe5 = value
                PropertyHasChanged("NcRe5")
            End If
        End Set
    End Property

    Private _ncRe6 As String
    Public Property NcRe6() As String
        Get
            Return _ncRe6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe6", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe6.Equals(value) Then
                _ncRe6 = value
                PropertyHasChanged("NcRe6")
            End If
        End Set
    End Property

    Private _ncRe7 As String
    Public Property NcRe7() As String
        Get
            Return _ncRe7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe7", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe7.Equals(value) Then
                _ncRe7 = value
                PropertyHasChanged("NcRe7")
            End If
        End Set
    End Property

    Private _ncRe8 As String
    Public Property NcRe8() As String
        Get
            Return _ncRe8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe8", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe8.Equals(value) Then
                _ncRe8 = value
                PropertyHasChanged("NcRe8")
            End If
        End Set
    End Property

    Private _ncRe9 As String
    Public Property NcRe9() As String
        Get
            Return _ncRe9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("NcRe9", True)
            If value Is Nothing Then value = String.Empty
            If Not _ncRe9.Equals(value) Then
                _ncRe9 = value
                PropertyHasChanged("NcRe9")
            End If
        End Set
    End Property

    ''' <summary>
    ''' EvDesc1–EvDesc5 are free-text fields with no rules beyond any Required or RegexPattern flags
    ''' in the class schema.
    ''' </summary>
    Private _evDesc1 As String
    Public Property EvDesc1() As String
        Get
            Return _evDesc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDesc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDesc1.Equals(value) Then
                _evDesc1 = value
                PropertyHasChanged("EvDesc1")
            End If
        End Set
    End Property

    Private _evDesc2 As String
    Public Property EvDesc2() As String
        Get
            Return _evDesc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDesc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDesc2.Equals(value) Then
                _evDesc2 = value
                PropertyHasChanged("EvDesc2")
            End If
        End Set
    End Property

    Private _evDesc3 As String
    Public Property EvDesc3() As String
        Get
            Return _evDesc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDesc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDesc3.Equals(value) Then
                _evDesc3 = value
                PropertyHasChanged("EvDesc3")
            End If
        End Set
    End Property

    Private _evDesc4 As String
    Public Property EvDesc4() As String
        Get
            Return _evDesc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDesc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDesc4.Equals(value) Then
                _evDesc4 = value
                PropertyHasChanged("EvDesc4")
            End If
        End Set
    End Property

    Private _evDesc5 As String
    Public Property EvDesc5() As String
        Get
            Return _evDesc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("EvDesc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _evDesc5.Equals(value) Then
                _evDesc5 = value
                PropertyHasChanged("EvDesc5")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only lock flag; filled by FetchObject and set to "Y" by LockMe. Approve writes the flag
    ''' in the database but leaves this field as it is.
    ''' </summary>
    Private _locked As String
    Public ReadOnly Property Locked() As String
        Get
            Return _locked
        End Get
    End Property

    ''' <summary>
    ''' User code of whoever locked the record; LockMe sets it to the current user before saving.
    ''' </summary>
    Private _lockedBy As String
    Public ReadOnly Property LockedBy() As String
        Get
            Return _lockedBy
        End Get
    End Property


    Private _updated As SmartDate
    Public Property Updated() As String
        Get
            Return _updated.Text
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Updated", True)
            If value Is Nothing Then value = String.Empty
            If Not _updated.Equals(value) Then
                _updated.Text = value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    Private _updatedBy As String
    Public Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
        Set(ByVal value As String)
            CanWriteProperty("UpdatedBy", True)
            If value Is Nothing Then value = String.Empty
            If Not _updatedBy.Equals(value) Then
                _updatedBy = value
                PropertyHasChanged("UpdatedBy")
            End If
        End Set
    End Property


#End Region

#Region "Rules"

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two PEV objects with the same line number
    ''' count as equal.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _lineNo

    End Function


    Public Function CompareTo(ByVal IDObject As Object) As Integer _
     Implements System.IComparable.CompareTo

        Dim _ID As String = IDObject.ToString
        Dim ID As Integer
        ID = _ID.Trim.ToInteger

        If Me._lineNo < ID Then

            Return -1
        ElseIf Me._lineNo > ID Then

            Return 1
        Else
            Return 0
        End If

    End Function
#Region "NC Analytical Do"

    ''' <summary>
    ''' Validates one NcRe field by finding the analysis category that the current event type
    ''' assigns to it, then passing the check to the matching list. On failure, the lookup's own
    ''' message replaces the rule's placeholder description.
    ''' </summary>
    Private Shared Function NcEventValidator(ByVal Target As Object, ByVal e As AnalRuleArg) As Boolean

        Dim mySelf As PEV = CType(Target, PEV)
        Dim mytypeCat As String = String.Empty

        Dim _list As CATEGORYInfo
        ' Maps the property under validation to the matching EvAnalysis field; any other property
        ' name leaves mytypeCat empty, and the rule then passes.
        Select Case e.PropertyName

            Case "NcRe0"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis0
            Case "NcRe1"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis1
            Case "NcRe2"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis2
            Case "NcRe3"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis3
            Case "NcRe4"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis4
            Case "NcRe5"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis5
            Case "NcRe6"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis6
            Case "NcRe7"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis7
            Case "NcRe8"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis8
            Case "NcRe9"
                mytypeCat = mySelf.GetEventTypeInfo.EvAnalysis9
        End Select
        _list = Nothing

        ' An empty category means the event type puts no constraint on this field. If EvAnalysis3
        ' is blank, any NcRe3 value passes, including an empty one.
        If String.IsNullOrEmpty(mytypeCat) Then Return True
        ' One uppercase letter followed by one digit, such as "B7", is treated as an NC code
        ' reference; a fresh AnalRuleArg carries the property name and that category into the
        ' lookup.
        If mytypeCat.MatchesRegExp("^[A-Z][0-9]$") Then
            'morph into a  particular NC
            Dim _rulearg As New AnalRuleArg(e.PropertyName, mytypeCat)
            ' Target is the whole PEV, so the lookup can read the field named in _rulearg; its
            ' Description is copied back only when it reports failure.
            If velvatix.BO.LA.NCInfoList.ContainsLiveCode(Target, _rulearg) Then
                Return True
            Else
                e.Description = _rulearg.Description
                Return False
            End If
        ElseIf CATEGORYInfoList.ContainsCode(mytypeCat, _list) Then
            'Morph into a Lister
            Dim _rulearg As New AnalRuleArg(e.PropertyName, mytypeCat)

            ' The category exists in CATEGORYInfoList, so the value is checked as a mapped lookup
            ' code for that category.
            If LKUInfoList.ContainsMappedCode(Target, _rulearg) Then
                Return True
            Else
                e.Description = _rulearg.Description
                Return False
            End If
        Else
            'Morph into general Lookup
            Dim _rulearg As New AnalRuleArg(e.PropertyName, mytypeCat)
            ' Neither an NC pattern nor a known category: the same ContainsMappedCode call is
            ' used, so this branch and the previous one run identical checks.
            If LKUInfoList.ContainsMappedCode(Target, _rulearg) Then
                Return True
            Else
                e.Description = _rulearg.Description
                Return False
            End If

        End If

    End Function
#End Region

#End Region

#Region "Shared Rules"
    ''' <summary>
    ''' Registers the event-type rule and the ten NcRe rules, then links the NcRe fields to
    ''' EventType so that they are revalidated when it changes.
    ''' </summary>
    Private Sub AddSharedCommonRules()

        ' EventType must be a code found in EVTInfoList; priority 1 places it after the priority 0
        ' required checks added in AddBusinessRules.
        Me.ValidationRules.AddRule(AddressOf EVTInfoList.ContainsCode, "EventType", 1)

        ' "No description" is only the starting text; NcEventValidator overwrites e.Description
        ' with the lookup's message when the rule breaks.
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                   New AnalRuleArg("NcRe0", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe1", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe2", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe3", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe4", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe5", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe6", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe7", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe8", "No description"))
        Me.ValidationRules.AddRule(AddressOf PEV.NcEventValidator, _
                          New AnalRuleArg("NcRe9", "No description"))


        ' Whenever the EventType rules are checked, the rules of NcRe0–NcRe9 run as well, because
        ' a new event type can change every analysis category. Switching to a type whose
        ' EvAnalysis0 is blank clears a broken NcRe0 rule with no edit to NcRe0.
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe0")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe1")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe2")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe3")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe4")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe5")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe6")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe7")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe8")
        Me.ValidationRules.AddDependantProperty("EventType", "NcRe9")
    End Sub

#End Region

#Region " Custom Rules "

    ''' <summary>
    ''' Shared rules are registered first, then rules built from the field metadata in
    ''' ClassSchema(Of PEV), and finally the base class rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        For Each _brItem As ClassField In ClassSchema(Of PEV)._fieldList
            ' A field flagged Required gets StringRequired at priority 0, so CSLA evaluates it
            ' before the pattern and lookup rules.
            If _brItem.Required Then
                Me.ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _brItem.FieldName, 0)
            End If
            ' A field with a non-empty RegexPattern gets a RegExMatch rule at priority 1.
            If Not String.IsNullOrEmpty(_brItem.RegexPattern) Then
                Me.ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                         New CommonRules.RegExRuleArgs(_brItem.FieldName, _brItem.RegexPattern), 1)
            End If
            'Find CATMAP first
            Dim _catmap As CATMAPInfo = Nothing
            ' Fields named in CATMAPInfoList must hold a live lookup code, checked at priority 2.
            ' NcRe0–NcRe9 are excluded because NcEventValidator already checks them against the
            ' event type's categories.
            If Not _brItem.FieldName.MatchesRegExp("^NcRe[0-9]$") AndAlso CATMAPInfoList.ContainsCode(_brItem.FieldName, _catmap) Then
                Me.ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, _brItem.FieldName, 2)
            End If
        Next

        MyBase.AddBusinessRules()

    End Sub

#End Region
#End Region


#Region "Factory Methods"
    ''' <summary>
    ''' Creates an instance with New only: no DataPortal call, no rule check, and a line number of
    ''' 0.
    ''' </summary>
    Public Shared Function BlankPEV() As PEV

        Return New PEV

    End Function

    ''' <summary>
    ''' Refuses a line number that KeyDuplicated finds in the database, then creates the object
    ''' through DataPortal_Create. DataPortal_Insert still replaces the line number with MAX + 1
    ''' when the object is first saved.
    ''' </summary>
    Public Shared Function NewPEV(ByVal pLineNo As Integer) As PEV

        ' A duplicate key is reported as a SecurityException carrying the localized NOACCESS
        ' message.
        If KeyDuplicated(pLineNo) Then _
        Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("PEV")))
        Return DataPortal.Create(Of PEV)(New Criteria(pLineNo))

    End Function

    Public Shared Function NewBO(ByVal ID As String) As PEV

        Dim pLineNo As Integer = CInt(ID.Trim)
        Return NewPEV(pLineNo)

    End Function
    ''' <summary>
    ''' Loads through DataPortal_Fetch; if no row matches, the returned object stays new with
    ''' default field values.
    ''' </summary>
    Public Shared Function GetPEV(ByVal pLineNo As Integer) As PEV

        Return DataPortal.Fetch(Of PEV)(New Criteria(pLineNo))

    End Function

    ''' <summary>
    ''' String entry point used by the IGenPartObject wrapper; the same CInt conversion rules as
    ''' NewBO apply.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As PEV

        Dim pLineNo As Integer = CInt(ID.Trim)
        Return GetPEV(pLineNo)
    End Function

    ''' <summary>
    ''' Deletes by key through DataPortal_Delete without loading the object first.
    ''' </summary>
    Public Shared Sub DeletePEV(ByVal pLineNo As Integer)

        DataPortal.Delete(New Criteria(pLineNo))

    End Sub

    ''' <summary>
    ''' Checks dirty and savable state itself so callers get localized messages. ApplyEdit then
    ''' commits any open edit level, because CSLA refuses to save a root object that is still being
    ''' edited. CSLA returns a new instance from Save, so callers must keep the returned object.
    ''' </summary>
    Public Overrides Function Save() As PEV

        If Not IsDirty Then Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("PEV")))
        Me.ApplyEdit()
        ' Clears the cached list here on the calling side; DataPortal_OnDataPortalInvokeComplete
        ' clears it again when the save runs on a server.
        PEVInfoList.InvalidateCache()
        Return MyBase.Save
    End Function

    ''' <summary>
    ''' Copies this object through CSLA's Clone, gives the copy the line number in ID and marks it
    ''' new, so saving it inserts a row rather than updating the source. Rules are rechecked and
    ''' edits committed, which leaves the copy ready to save.
    ''' </summary>
    Public Function ClonePEV(ByVal ID As String) As PEV
        Dim _PEV As PEV = MyBase.Clone()

        Dim _lineNo As Integer = CInt(ID.Trim)
        _PEV._lineNo = _lineNo
        _PEV.MarkNew()
        _PEV.ValidationRules.CheckRules()
        _PEV.ApplyEdit()

        Return _PEV

    End Function
#End Region

#Region "ID Operations"


    ''' <summary>
    ''' RunLocal makes CSLA run creation in the calling process with no server round trip, because
    ''' no database access is needed.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)

        _lineNo = criteria._lineNo

        ' Checking rules at once lets a new object show its broken required and lookup rules
        ' before any field is edited.
        Me.ValidationRules.CheckRules()

    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Marked Serializable so that it can be passed through the data portal to the DataPortal_
    ''' methods.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _lineNo As Integer
        Public Sub New(ByVal pLineNo As Integer)

            _lineNo = pLineNo

        End Sub
    End Class

#Region "Exists & KeyDuplicated"

    ''' <summary>
    ''' Answers from the cached PEVInfoList, not the database; CInt throws on non-numeric input.
    ''' </summary>
    Public Shared Function Exists(ByVal pLineNo As String) As Boolean
        Dim _lineNo As Integer = CInt(pLineNo)
        Dim _info As PEVInfo = Nothing

        Return PEVInfoList.ContainsCode(_lineNo, _info)
    End Function

    Public Shared Function KeyDuplicated(ByVal pLineNo As Integer) As Boolean
        Dim mySQL As String

        ' This query filters on velvatixContext.CurrentBECode(), while fetch, insert and delete
        ' use _DTB.
        mySQL = <SqlText>SELECT COUNT(*) FROM velvatix_REM_EVENT WHERE DTB='<%= velvatixContext.CurrentBECode() %>' AND LINE_NO = <%= pLineNo %></SqlText>.Value.Trim

        ' A count above zero means the line number is already in use.
        Return SQLCommander.GetScalarInteger(mySQL, "") > 0
    End Function
#End Region

    ''' <summary>
    ''' Reads the row with the matching partition and line number; only the first row returned is
    ''' used.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Using ctx As ConnectionManager = ConnectionManager.GetManager()
            Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = <SqlText>SELECT * FROM velvatix_REM_EVENT WHERE DTB='<%= _DTB %>' AND LINE_NO=<%= criteria._lineNo %></SqlText>.Value.Trim

                Using dr As New SafeDataReader(cm.ExecuteReader)
                    ' MarkOld runs only when a row was read, so a missing row leaves the object
                    ' flagged new and saving it would insert.
                    If dr.Read Then
                        Me.FetchObject(dr)
                        MarkOld()
                    End If
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Copies one reader row into the fields. Strings lose trailing spaces with TrimEnd. Integer
    ''' date columns and decimal value columns are assigned to the Text of the SmartDate and
    ''' SmartFloat fields, which converts them implicitly to strings.
    ''' </summary>
    Private Sub FetchObject(ByVal dr As SafeDataReader)

        _lineNo = dr.GetInt32("LINE_NO")
        _eventType = dr.GetString("EVENT_TYPE").TrimEnd
        _eventDate.Text = dr.GetInt32("EVENT_DATE")
        _clientId = dr.GetString("CLIENT_ID").TrimEnd
        _propertyId = dr.GetString("PROPERTY_ID").TrimEnd
        _contractId = dr.GetString("CONTRACT_ID").TrimEnd
        _location = dr.GetString("LOCATION").TrimEnd
        _assetCode = dr.GetString("ASSET_CODE").TrimEnd
        _accntCode = dr.GetString("ACCNT_CODE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _notes = dr.GetString("NOTES").TrimEnd
        _evValue0.Text = dr.GetDecimal("EV_VALUE0")
        _evValue1.Text = dr.GetDecimal("EV_VALUE1")
        _evValue3.Text = dr.GetDecimal("EV_VALUE3")
        _evValue2.Text = dr.GetDecimal("EV_VALUE2")
        _evValue4.Text = dr.GetDecimal("EV_VALUE4")
        _evValue5.Text = dr.GetDecimal("EV_VALUE5")
        _evValue6.Text = dr.GetDecimal("EV_VALUE6")
        _evValue7.Text = dr.GetDecimal("EV_VALUE7")
        _evValue8.Text = dr.GetDecimal("EV_VALUE8")
        _evValue9.Text = dr.GetDecimal("EV_VALUE9")
        _evDate1.Text = dr.GetInt32("EV_DATE1")
        _evDate2.Text = dr.GetInt32("EV_DATE2")
        _evDate3.Text = dr.GetInt32("EV_DATE3")
        _evDate4.Text = dr.GetInt32("EV_DATE4")
        _evDate5.Text = dr.GetInt32("EV_DATE5")
        _ncRe0 = dr.GetString("NC_RE0").TrimEnd
        _ncRe1 = dr.GetString("NC_RE1").TrimEnd
        _ncRe2 = dr.GetString("NC_RE2").TrimEnd
        _ncRe3 = dr.GetString("NC_RE3").TrimEnd
        _ncRe4 = dr.GetString("NC_RE4").TrimEnd
        _ncRe5 = dr.GetString("NC_RE5").TrimEnd
        _ncRe6 = dr.GetString("NC_RE6").TrimEnd
        _ncRe7 = dr.GetString("NC_RE7").TrimEnd
        _ncRe8 = dr.GetString("NC_RE8").TrimEnd
        _ncRe9 = dr.GetString("NC_RE9").TrimEnd
        _evDesc1 = dr.GetString("EV_DESC1").TrimEnd
        _evDesc2 = dr.GetString("EV_DESC2").TrimEnd
        _evDesc3 = dr.GetString("EV_DESC3").TrimEnd
        _evDesc4 = dr.GetString("EV_DESC4").TrimEnd
        _evDesc5 = dr.GetString("EV_DESC5").TrimEnd
        _locked = dr.GetString("LOCKED").TrimEnd
        _lockedBy = dr.GetString("LOCKED_BY").TrimEnd
        _updated.Text = dr.GetInt32("UPDATED")
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd

    End Sub

    ''' <summary>
    ''' Shared across all PEV instances in the process, so inserts and updates do not interleave.
    ''' This keeps the MAX + 1 read and the insert that uses it together.
    ''' </summary>
    Private Shared _lockObj As New Object()

    ''' <summary>
    ''' Computes the next line number and inserts the row while holding _lockObj, so two saves in
    ''' this process cannot receive the same number.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        SyncLock _lockObj
            Using ctx As ConnectionManager = ConnectionManager.GetManager

                Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
                    Dim maxID As String
                    cm.CommandType = CommandType.Text
                    cm.CommandText = <SqlText>SELECT MAX(LINE_NO) FROM velvatix_REM_EVENT WHERE DTB='<%= _DTB %>' </SqlText>.Value.Trim

                    ' MAX over a partition with no rows returns DBNull, and DNz is given "0" for
                    ' that case, so the first line becomes 1. If the highest existing line is 41,
                    ' maxID is "41".
                    maxID = DNz(cm.ExecuteScalar(), CStr(0))
                    _lineNo = CInt(CDbl(maxID) + 1)
                End Using

                Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_PEV_InsertUpdate"
                    AddInsertParameters(cm)
                    ' Inserts are stamped with today's date, converted by ToSunDate;
                    ' DataPortal_Update sends the stored _updated date instead.
                    cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate())
                    cm.ExecuteNonQuery()
                End Using
            End Using

        End SyncLock

    End Sub

    Private Sub AddInsertParameters(ByVal cm As SqlCommand)

        cm.Parameters.AddWithValue("@DTB", _DTB)
        cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
        cm.Parameters.AddWithValue("@EVENT_TYPE", _eventType.Trim)
        cm.Parameters.AddWithValue("@EVENT_DATE", _eventDate.DBValue)
        cm.Parameters.AddWithValue("@CLIENT_ID", _clientId.Trim)
        cm.Parameters.AddWithValue("@PROPERTY_ID", _propertyId.Trim)
        cm.Parameters.AddWithValue("@CONTRACT_ID", _contractId.Trim)
        cm.Parameters.AddWithValue("@LOCATION", _location.Trim)
        cm.Parameters.AddWithValue("@ASSET_CODE", _assetCode.Trim)
        cm.Parameters.AddWithValue("@ACCNT_CODE", _accntCode.Trim)
        cm.Parameters.AddWithValue("@DESCRIPTN", _descriptn.Trim)
        cm.Parameters.AddWithValue("@NOTES", _notes.Trim)
        cm.Parameters.AddWithValue("@EV_VALUE0", _evValue0.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE1", _evValue1.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE3", _evValue3.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE2", _evValue2.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE4", _evValue4.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE5", _evValue5.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE6", _evValue6.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE7", _evValue7.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE8", _evValue8.DBValue)
        cm.Parameters.AddWithValue("@EV_VALUE9", _evValue9.DBValue)
        cm.Parameters.AddWithValue("@EV_DATE1", _evDate1.DBValue)
        cm.Parameters.AddWithValue("@EV_DATE2", _evDate2.DBValue)
        cm.Parameters.AddWithValue("@EV_DATE3", _evDate3.DBValue)
        cm.Parameters.AddWithValue("@EV_DATE4", _evDate4.DBValue)
        cm.Parameters.AddWithValue("@EV_DATE5", _evDate5.DBValue)
        cm.Parameters.AddWithValue("@NC_RE0", _ncRe0.Trim)
        cm.Parameters.AddWithValue("@NC_RE1", _ncRe1.Trim)
        cm.Parameters.AddWithValue("@NC_RE2", _ncRe2.Trim)
        cm.Parameters.AddWithValue("@NC_RE3", _ncRe3.Trim)
        cm.Parameters.AddWithValue("@NC_RE4", _ncRe4.Trim)
        cm.Parameters.AddWithValue("@NC_RE5", _ncRe5.Trim)
        cm.Parameters.AddWithValue("@NC_RE6", _ncRe6.Trim)
        cm.Parameters.AddWithValue("@NC_RE7", _ncRe7.Trim)
        cm.Parameters.AddWithValue("@NC_RE8", _ncRe8.Trim)
        cm.Parameters.AddWithValue("@NC_RE9", _ncRe9.Trim)
        cm.Parameters.AddWithValue("@EV_DESC1", _evDesc1.Trim)
        cm.Parameters.AddWithValue("@EV_DESC2", _evDesc2.Trim)
        cm.Parameters.AddWithValue("@EV_DESC3", _evDesc3.Trim)
        cm.Parameters.AddWithValue("@EV_DESC4", _evDesc4.Trim)
        cm.Parameters.AddWithValue("@EV_DESC5", _evDesc5.Trim)
        cm.Parameters.AddWithValue("@LOCKED", _locked)
        cm.Parameters.AddWithValue("@LOCKED_BY", _lockedBy.Trim)
        cm.Parameters.AddWithValue("@UPDATED_BY", _updatedBy.Trim)

    End Sub


    ''' <summary>
    ''' Reuses the insert procedure and parameters under the same lock, but keeps the existing line
    ''' number instead of computing a new one.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()

        SyncLock _lockObj
            Using ctx As ConnectionManager = ConnectionManager.GetManager

                Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "velvatix_PEV_InsertUpdate"
                    AddInsertParameters(cm)
                    cm.Parameters.AddWithValue("@UPDATED", _updated.Date.ToSunDate)
                    cm.ExecuteNonQuery()
                End Using

            End Using

        End SyncLock
    End Sub


    ''' <summary>
    ''' CSLA calls this when an object marked for deletion is saved; it deletes by the object's own
    ''' line number.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_lineNo))
    End Sub


    ''' <summary>
    ''' Removes the row for the criteria's line number within the partition; no check is made for
    ''' whether a row existed.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using ctx As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = ctx.Connection.CreateSQLCommand

                cm.CommandType = CommandType.Text
                cm.CommandText = <SqlText>DELETE velvatix_REM_EVENT WHERE DTB='<%= _DTB %>' AND LINE_NO = <%= criteria._lineNo %></SqlText>.Value.Trim
                cm.ExecuteNonQuery()
            End Using
        End Using

    End Sub


#End Region

#Region "Cach Invalidatin"

    ''' <summary>
    ''' Clears the cached list only when the data portal runs on a server, where Save's own
    ''' invalidation on the client would not reach the server cache.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)

        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            PEVInfoList.InvalidateCache()
        End If

    End Sub
#End Region

#Region "IGenPart implementation"

    ''' <summary>
    ''' Generic clone entry point for IGenPartObject; newId goes through the same CInt conversion as
    ''' in ClonePEV.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Return Me.ClonePEV(newId)
    End Function

    ''' <summary>
    ''' Named getBO1 because the shared GetBO with the same signature already exists; it forwards to
    ''' that method.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(PEV).ToString
    End Function

    ''' <summary>
    ''' Leaf is applied to the full type name that myFullName returns.
    ''' </summary>
    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(PEV).ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the cached list, the same one that Save and the data portal callback invalidate.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return PEVInfoList.GetPEVInfoList
    End Function

#End Region

#Region "ILockable contract"


    ''' <summary>
    ''' Tests the _locked field with the MatchesRegExp helper and the pattern "Y".
    ''' </summary>
    Function isLocked() As Boolean Implements ILockable.isLocked

        Return _locked.MatchesRegExp("Y")

    End Function

    Function isLockedBy() As String Implements ILockable.isLockedBy

        Return _lockedBy

    End Function


    ''' <summary>
    ''' This object has no children, so the family lock check is always False.
    ''' </summary>
    Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
        Return False
    End Function

    Function LockingMessage() As String Implements ILockable.LockingMessage
        Return SatResourceProxy.ResStr("This event has been released, no further editing")
    End Function

    ''' <summary>
    ''' Sets the lock fields in memory and saves at once. It returns True only when this call locked
    ''' and saved the record, and False when it was already locked.
    ''' </summary>
    Function LockMe() As Boolean Implements ILockable.LockMe
        Dim myCodeIsNew As Boolean = False
        If Not isLocked() Then
            _locked = "Y"
            _lockedBy = velvatix.Helper.Context.velvatixContext.CurrentUserCode
            MarkDirty()
            ' IsSavable requires a valid, dirty object. The result of Save is not assigned back to
            ' this instance.
            If IsSavable Then
                Save()
                myCodeIsNew = True
            Else
                ' Exit Function returns the default False; _locked and _lockedBy keep their new
                ' values and the object stays dirty.
                Exit Function
            End If
        End If
        Return myCodeIsNew
    End Function

    ''' <summary>
    ''' No children to lock, so the family lock always reports success.
    ''' </summary>
    Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
        Return True
    End Function
    ''' <summary>
    ''' Raises the localized locking message through BusinessRuleStop when the record is locked, so
    ''' edits can be blocked before they start.
    ''' </summary>
    Sub CheckStatusBeforeEditing()
        If isLocked() Then
            ExceptionThower.BusinessRuleStop(LockingMessage())
        End If
    End Sub
    ''' <summary>
    ''' Locks a record that is not yet locked by writing straight to the database, after taking a
    ''' record lock through LOCK.LockObject. pNotes is placed in front of the existing notes.
    ''' </summary>
    Sub Approve(ByVal pNotes As String)

        If isLocked() Then
            ExceptionThower.BusinessRuleStop(LockingMessage())
        Else

            Dim _lockedBy As String = String.Empty

            ' The local _lockedBy is passed to LockObject as its second argument and appears in
            ' the refusal message when the lock is not granted.
            If LOCK.LockObject(Me, _lockedBy) Then
                Try
                ' This UPDATE skips Save, the validation rules and the in-memory fields, so this
                ' instance still shows the old lock state and notes until it is fetched again.
                Dim mySql As String = <Script>UPDATE velvatix_REM_EVENT SET LOCKED='Y', LOCKED_BY=@LOCKED_BY,NOTES=@NOTES WHERE DTB=@DTB AND LINE_NO=@LINE_NO</Script>.Value.Trim
                Using ctx As ConnectionManager = ConnectionManager.GetManager
                    Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
                        cm.CommandType = CommandType.Text
                        cm.CommandText = mySql
                        cm.Parameters.AddWithValue("@LOCKED_BY", If(velvatixContext.CurrentUserCode, String.Empty))
                        ' The new note comes first, followed by a comma and the old notes, cut to
                        ' 200 characters: "OK" with old notes "prior" becomes "OK,prior", and with
                        ' empty notes "OK,".
                        cm.Parameters.AddWithValue("@NOTES", Left(pNotes & "," & _notes, 200))
                        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                        cm.Parameters.AddWithValue("@LINE_NO", _lineNo)
                        cm.ExecuteNonQuery()
                    End Using
                End Using
                Finally
                    ' Finally releases the record lock even if the UPDATE throws.
                    LOCK.UnLock(Me)
                End Try
            Else
                ExceptionThower.BusinessRuleStop("Entry is locked for editing by {0}. Please wait until he/she finish", _lockedBy)
            End If
        End If
    End Sub


#End Region


#Region "Report implementation"

    ''' <summary>
    ''' Builds the report data as a list of two tables: the event row named EVENT, followed by its
    ''' property row named PRO.
    ''' </summary>
    Public Function GetMyReportDataset() As List(Of System.Data.DataTable)
        Dim _DataCollection As New List(Of System.Data.DataTable)
        Dim Province As DataTable
        Dim EventRun As DataTable
        'Fetch table

        Dim _SQL As String = String.Empty
        ' get EV run
        _SQL = <script>SELECT * FROM velvatix_REM_EVENT WHERE DTB = '<%= _DTB %>' AND LINE_NO=<%= _lineNo %></script>.Value.Trim
        ' The event row is read through SQLCommander.Extract, using the same partition and line
        ' number as the fetch.
        EventRun = SQLCommander.Extract(_SQL, "", 0)
        EventRun.TableName = "EVENT"

        _DataCollection.Add(EventRun)

        ' Get proprerty
        _SQL = <script>SELECT * FROM velvatix_REM_PROPERTY WHERE DTB = @DTB AND PROPERTY_ID=@PROPERTY_ID
                      </script>.Value.Trim
        ' The property query is parameterized, with Nothing values replaced by empty strings; if
        ' no property matches, PRO is an empty table with no rows.
        Province = New DataTable
        Using ctx As ConnectionManager = ConnectionManager.GetManager
            Using cm As SqlCommand = ctx.Connection.CreateSQLCommand
                cm.CommandType = CommandType.Text
                cm.CommandText = _SQL
                cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@PROPERTY_ID", If(_propertyId, String.Empty))
                Using da As New SqlDataAdapter(cm)
                    da.Fill(Province)
                End Using
            End Using
        End Using
        Province.TableName = "PRO"

        _DataCollection.Add(Province)


        ' Report consumers depend on the table names EVENT and PRO.
        Return _DataCollection
    End Function

#End Region

End Class
End Namespace
