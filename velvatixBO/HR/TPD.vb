' Represents one reference record keyed by a preset code and a line number, stored as a row in the
' shared velvatix_RFMSC table rather than in a table of its own. Each row is picked out by three
' values: the business-entity code captured at construction, the table name "TPD", and a key
' string packed by ClassSchema.SetSubData; all other fields are packed into the row's PSM_DATA
' string. The ID-based factories, CompareTo and CloneBO all split a "preset:line" ID with the same
' regex, and GetIdValue builds IDs in that same form. Creation touches no database, fetch unpacks
' the stored strings, and insert and update share one stored-procedure call. Save and the
' server-side data portal hook both clear the TPDInfoList cache.
Imports Csla
Imports Csla.Validation
Imports System.Data.Linq
Imports velvatix.Helper

Namespace HR
<Serializable()> _
 Public Class TPD
    Inherits BusinessBase(Of TPD)
    Implements Helper.IGenPartObject, IComparable


#Region " Business Methods "

#Region " Shared Declaration "

    ''' <summary>
    ''' Filled from the context's CurrentBECode in the constructor; fetch, insert and delete all
    ''' filter on or write this value, so an instance keeps the code that was current when it was
    ''' built.
    ''' </summary>
    Private _DTB As String = String.Empty

    ''' <summary>
    ''' Filled from the context's MySite in the constructor.
    ''' </summary>
    Private _SITE As String = String.Empty

#End Region

#Region " Fields, Properties and Methods "

    ''' <summary>
    ''' Written as VELVATIX_TB on insert and used in KeyDuplicated's SQL, while fetch and delete
    ''' compare against the literal "TPD", so both must stay equal.
    ''' </summary>
    Private Const thisObjectName As String = "TPD"

    ''' <summary>
    ''' First key part; only DataPortal_Create, DataPortal_Fetch and CloneTPD assign it, because the
    ''' property is read-only.
    ''' </summary>
    Private _presetCode As String = String.Empty

    ''' <summary>
    ''' Marks the property as a primary-key, non-identity column for data-bound controls.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property PresetCode() As String
        Get
            Return _presetCode
        End Get
    End Property


    ''' <summary>
    ''' Second key part, assigned only by the same three methods as the preset code.
    ''' </summary>
    Private _lineNo As String = String.Empty

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As String
        Get
            Return _lineNo
        End Get
    End Property


    Private _descriptn As String = String.Empty

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' Passing True makes CSLA throw when the current user may not write this property,
            ' rather than silently ignoring the set.
            CanWriteProperty("Descriptn", True)
            ' Nothing is stored as an empty string, so the field never holds Nothing and the
            ' Equals call below always has an instance to run on.
            If value Is Nothing Then value = String.Empty
            ' Only a real change reaches PropertyHasChanged, which in CSLA marks the object dirty,
            ' rechecks this property's rules and raises PropertyChanged; setting the same text
            ' again leaves IsDirty untouched.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property


    Private _unit As String = String.Empty

    ''' <summary>
    ''' Follows the same normalise-then-compare pattern as Descriptn; each value is packed into
    ''' PSM_DATA under its field name "_unit".
    ''' </summary>
    Public Property Unit() As String
        Get
            Return _unit
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Unit", True)
            If value Is Nothing Then value = String.Empty
            If Not _unit.Equals(value) Then
                _unit = value
                PropertyHasChanged("Unit")
            End If
        End Set
    End Property


    Private _ts0 As String = String.Empty

    ''' <summary>
    ''' Ts0 through Ts9 are ten parallel string slots, each with the same setter pattern and each
    ''' packed into PSM_DATA under its own field name.
    ''' </summary>
    Public Property Ts0() As String
        Get
            Return _ts0
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts0", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts0.Equals(value) Then
                _ts0 = value
                PropertyHasChanged("Ts0")
            End If
        End Set
    End Property


    Private _ts1 As String = String.Empty

    Public Property Ts1() As String
        Get
            Return _ts1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts1", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts1.Equals(value) Then
                _ts1 = value
                PropertyHasChanged("Ts1")
            End If
        End Set
    End Property


    Private _ts2 As String = String.Empty

    Public Property Ts2() As String
        Get
            Return _ts2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts2", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts2.Equals(value) Then
                _ts2 = value
                PropertyHasChanged("Ts2")
            End If
        End Set
    End Property


    Private _ts3 As String = String.Empty

    Public Property Ts3() As String
        Get
            Return _ts3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts3", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts3.Equals(value) Then
                _ts3 = value
                PropertyHasChanged("Ts3")
            End If
        End Set
    End Property


    Private _ts4 As String = String.Empty

    Public Property Ts4() As String
        Get
            Return _ts4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts4", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts4.Equals(value) Then
                _ts4 = value
                PropertyHasChanged("Ts4")
            End If
        End Set
    End Property


    Private _ts5 As String = String.Empty

    Public Property Ts5() As String
        Get
            Return _ts5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts5", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts5.Equals(value) Then
                _ts5 = value
                PropertyHasChanged("Ts5")
            End If
        End Set
    End Property


    Private _ts6 As String = String.Empty

    Public Property Ts6() As String
        Get
            Return _ts6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts6", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts6.Equals(value) Then
                _ts6 = value
                PropertyHasChanged("Ts6")
            End If
        End Set
    End Property


    Private _ts7 As String = String.Empty

    Public Property Ts7() As String
        Get
            Return _ts7
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts7", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts7.Equals(value) Then
                _ts7 = value
                PropertyHasChanged("Ts7")
            End If
        End Set
    End Property


    Private _ts8 As String = String.Empty

    Public Property Ts8() As String
        Get
            Return _ts8
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts8", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts8.Equals(value) Then
                _ts8 = value
                PropertyHasChanged("Ts8")
            End If
        End Set
    End Property


    Private _ts9 As String = String.Empty

    Public Property Ts9() As String
        Get
            Return _ts9
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Ts9", True)
            If value Is Nothing Then value = String.Empty
            If Not _ts9.Equals(value) Then
                _ts9 = value
                PropertyHasChanged("Ts9")
            End If
        End Set
    End Property

#End Region

#Region " IComparable & IGenPartObject & secondary keys "

    ''' <summary>
    ''' Builds the "preset:line" ID from the trimmed keys, e.g. preset " A1 " and line "3" give
    ''' "A1:3"; the ID parsers split on colons, so a key part that contains a colon would not come
    ''' back intact.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return String.Format("{0}:{1}", _presetCode.Trim, _lineNo.Trim)

    End Function

    ''' <summary>
    ''' Uses IDObject.ToString, so it accepts either an ID string or another TPD (CSLA's ToString
    ''' returns the ID value). Preset code is compared first and line number only on a tie, both as
    ''' strings, so line "10" sorts before line "9".
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo

        ' Compare the current object with an IDObject of the same type
        ' Build the same ID value of current object and the IDObject
        ' and compare two string

        Dim sID As String = IDObject.ToString

        ' The first alternative takes the text before the first colon and the second takes each
        ' run after a colon: "A1:3" gives "A1" and "3", and "A1:" gives "A1" and an empty string.
        ' An ID with no colon yields one match, so Item(1) throws; any parts after a second colon
        ' are ignored.
        Dim mks As System.Text.RegularExpressions.MatchCollection = _
            System.Text.RegularExpressions.Regex.Matches(sID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim fld1 As String = mks.Item(0).Value.Trim
        Dim fld2 As String = mks.Item(1).Value.Trim

        If _presetCode.Trim < fld1 Then Return -1
        If _presetCode.Trim > fld1 Then Return 1
        If _lineNo.Trim < fld2 Then Return -1
        If _lineNo.Trim > fld2 Then Return 1

        Return 0

    End Function

#End Region

#Region " Validation Rules "

    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' Simple Rules Definition
    ''' These rules are checked when the property is being set
    ''' on the object's variables
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        ' add dynamic (aka metastructure-based) rules
        For Each rule As BusinessRules.ClassField In BusinessRules.ClassSchema(Of TPD)._fieldList
            ' Rules come from the schema's field list: required fields get priority 0, fields with
            ' a regex pattern get priority 1, and fields whose name is a CATMAP code are checked
            ' against live lookup codes at priority 2, so presence is tested before format and
            ' lookup.
            If rule.Required Then _
                ValidationRules.AddRule( _
                    AddressOf Validation.CommonRules.StringRequired, _
                    rule.FieldName, 0)
            If Not String.IsNullOrEmpty(rule.RegexPattern) Then _
                ValidationRules.AddRule( _
                    AddressOf Validation.CommonRules.RegExMatch, _
                    New Validation.CommonRules.RegExRuleArgs(rule.FieldName, rule.RegexPattern), 1)
            If CATMAPInfoList.ContainsCode(rule.FieldName) Then _
                ValidationRules.AddRule( _
                  AddressOf LKUInfoList.ContainsLiveCode, _
                  rule.FieldName, 2)
        Next

        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Bound Factory & Default Constructor "
    ''' <summary>
    ''' Both the data portal and BlankTPD construct through here, so every instance takes its entity
    ''' code from the context at the moment it is built.
    ''' </summary>
    Private Sub New()
        ' Prevents direct creation of a new instance, use Factory
        _DTB = Helper.Context.velvatixContext.CurrentBECode
        _SITE = Helper.Context.velvatixContext.MySite
    End Sub

    ''' <summary>
    ''' Skips DataPortal_Create, so the key fields stay empty and no validation rules have been
    ''' checked yet.
    ''' </summary>
    Public Shared Function BlankTPD() As TPD
        Return New TPD
    End Function

    Public Shared Function NewTPD( _
    ByVal pPresetCode As String, _
    ByVal pLineNo As String) As TPD

        ' An existing key combination is rejected with a SecurityException carrying the NOACCESS
        ' message; otherwise the create runs through the data portal, which sets the keys and
        ' checks rules.
        If KeyDuplicated(pPresetCode, pLineNo) Then _
            Throw New System.Security.SecurityException( _
            String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("TPD"))) _
            Else Return DataPortal.Create(Of TPD) _
        (New Criteria(pPresetCode, pLineNo))

    End Function

    ''' <summary>
    ''' Splits the "preset:line" ID with the regex described at CompareTo, then goes through NewTPD,
    ''' so the duplicate check still applies.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As TPD

        Dim mks As System.Text.RegularExpressions.MatchCollection = _
            System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim fld1 As String = mks.Item(0).Value.Trim
        Dim fld2 As String = mks.Item(1).Value.Trim

        Return NewTPD(fld1, fld2)

    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' If no stored row matches, the fetch loop never runs and the returned object keeps empty key
    ''' and data fields instead of failing.
    ''' </summary>
    Public Shared Function GetTPD( _
        ByVal pPresetCode As String, _
        ByVal pLineNo As String) As TPD

        Return DataPortal.Fetch(Of TPD) _
            (New Criteria(pPresetCode, pLineNo))

    End Function

    ''' <summary>
    ''' Uses the same ID split as NewBO, so an ID without a colon throws before any fetch is
    ''' attempted.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As TPD

        Dim mks As System.Text.RegularExpressions.MatchCollection = _
            System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim fld1 As String = mks.Item(0).Value.Trim
        Dim fld2 As String = mks.Item(1).Value.Trim

        Return GetTPD(fld1, fld2)

    End Function

    ''' <summary>
    ''' Deletes straight from the data store by key without loading an object, so Save's cache
    ''' invalidation does not happen on this path.
    ''' </summary>
    Public Shared Sub DeleteTPD( _
        ByVal pPresetCode As String, _
        ByVal pLineNo As String)

        DataPortal.Delete(New Criteria(pPresetCode, pLineNo))

    End Sub

    ''' <summary>
    ''' Rejects unchanged objects with NOTDIRTY and invalid ones with INVALID. ApplyEdit then
    ''' commits any open edit levels before the list cache is cleared and the base save dispatches
    ''' to insert, update or delete.
    ''' </summary>
    Public Overrides Function Save() As TPD

        If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException( _
            String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("TPD")))

        ApplyEdit()

        TPDInfoList.InvalidateCache()
        Return MyBase.Save()

    End Function

    ''' <summary>
    ''' Same ID split as NewBO; the parsed parts become the clone's key.
    ''' </summary>
    Public Function CloneTPD(ByVal ID As String) As TPD

        Dim mks As System.Text.RegularExpressions.MatchCollection = _
            System.Text.RegularExpressions.Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim fld1 As String = mks.Item(0).Value.Trim
        Dim fld2 As String = mks.Item(1).Value.Trim

        Return CloneTPD(fld1, fld2)

    End Function

    ''' <summary>
    ''' Me.Clone copies every data field, then the key is replaced and MarkNew makes a later Save go
    ''' through DataPortal_Insert. Rules are rechecked for the new key, and nothing is written until
    ''' the caller saves; unlike NewTPD, this path does not call KeyDuplicated.
    ''' </summary>
    Public Function CloneTPD( _
    ByVal pPresetCode As String, _
    ByVal pLineNo As String) As TPD

        Dim tmp As TPD = Me.Clone

        tmp._presetCode = pPresetCode
        tmp._lineNo = pLineNo
        tmp.MarkNew()

        tmp.ValidationRules.CheckRules()
        tmp.ApplyEdit()

        Return tmp

    End Function

    ''' <summary>
    ''' RunLocal keeps the create on the calling side even when a remote data portal is configured,
    ''' which fits a create that touches no database.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        ' NB there is no base table thus no database access 

        _presetCode = criteria._presetCode
        _lineNo = criteria._lineNo

        ' Checking rules now means a new object reports missing required fields at once, so
        ' IsSavable is false until they are filled.
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Selects rows by entity code, table name and packed key. Each loop pass overwrites every
    ''' field, so if several rows match, the last one read wins.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Dim [sCase] As String
        Dim obj As velvatix_RFMSC

        Using ctx As ContextManager(Of REF_DATADataContext) = _
            ContextManager(Of REF_DATADataContext).GetDataContext

            With ctx

                Dim qry = From _TPD In .DataContext.velvatix_RFMSCs _
                    Where _TPD.VELVATIX_DB = _DTB AndAlso _
                          _TPD.VELVATIX_TB = "TPD" AndAlso _
                          _TPD.KEY_FIELDS = criteria.GetKey

                For Each obj In qry

                    ' PSM_DATA holds all the non-key fields packed together; trailing padding is
                    ' trimmed before fields are extracted from it.
                    [sCase] = obj.PSM_DATA.TrimEnd

                    ' The keys are read back from the stored KEY_FIELDS rather than copied from
                    ' the criteria, then trimmed at the end like every other field.
                    _presetCode = BusinessRules.ClassSchema(Of TPD).GetSubData("_presetCode", obj.KEY_FIELDS).TrimEnd
                    _lineNo = BusinessRules.ClassSchema(Of TPD).GetSubData("_lineNo", obj.KEY_FIELDS).TrimEnd
                    _descriptn = BusinessRules.ClassSchema(Of TPD).GetSubData("_descriptn", [sCase]).TrimEnd
                    _unit = BusinessRules.ClassSchema(Of TPD).GetSubData("_unit", [sCase]).TrimEnd
                    _ts0 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts0", [sCase]).TrimEnd
                    _ts1 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts1", [sCase]).TrimEnd
                    _ts2 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts2", [sCase]).TrimEnd
                    _ts3 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts3", [sCase]).TrimEnd
                    _ts4 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts4", [sCase]).TrimEnd
                    _ts5 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts5", [sCase]).TrimEnd
                    _ts6 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts6", [sCase]).TrimEnd
                    _ts7 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts7", [sCase]).TrimEnd
                    _ts8 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts8", [sCase]).TrimEnd
                    _ts9 = BusinessRules.ClassSchema(Of TPD).GetSubData("_ts9", [sCase]).TrimEnd

                Next

            End With

        End Using

    End Sub

    ''' <summary>
    ''' SetSubData writes each value into KeyFields or sCase, using the same field names that
    ''' DataPortal_Fetch reads back with GetSubData. The stored-procedure call then passes the
    ''' entity code, table name, packed key, the preset code on its own, today's date via ToSunDate,
    ''' and the packed data.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        ' note that even though it is calling the Update
        ' stored procedure the effect is to insert 
        ' a new row as key fields are new values

        Using ctx As ContextManager(Of REF_DATADataContext) = _
            ContextManager(Of REF_DATADataContext).GetDataContext

            With ctx
                Dim KeyFields As String = String.Empty
                Dim [sCase] As String = String.Empty

                BusinessRules.ClassSchema(Of TPD).SetSubData("_presetCode", _presetCode, KeyFields)
                BusinessRules.ClassSchema(Of TPD).SetSubData("_lineNo", _lineNo, KeyFields)
                BusinessRules.ClassSchema(Of TPD).SetSubData("_descriptn", _descriptn, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_unit", _unit, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts0", _ts0, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts1", _ts1, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts2", _ts2, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts3", _ts3, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts4", _ts4, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts5", _ts5, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts6", _ts6, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts7", _ts7, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts8", _ts8, [sCase])
                BusinessRules.ClassSchema(Of TPD).SetSubData("_ts9", _ts9, [sCase])


                .DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _
                                                    thisObjectName, _
                                                    KeyFields, _
                                                    _presetCode, _
                                                    Today.ToSunDate, _
                                                    [sCase])

            End With

        End Using

    End Sub

    ''' <summary>
    ''' Update reuses the insert path, so any change to how fields are packed only has to be made
    ''' once.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()

        DataPortal_Insert()

    End Sub

    ''' <summary>
    ''' Rebuilds criteria from this object's own keys, which cannot change after create or fetch.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()

        DataPortal_Delete(New Criteria(_presetCode, _lineNo))

    End Sub

    ''' <summary>
    ''' DeleteAllOnSubmit removes every row matching entity code, table and packed key, duplicates
    ''' included; if no row matches, SubmitChanges has nothing to send.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using ctx As ContextManager(Of REF_DATADataContext) = _
            ContextManager(Of REF_DATADataContext).GetDataContext

            With ctx

                Dim qry = From _TPD In .DataContext.velvatix_RFMSCs _
                   Where _TPD.VELVATIX_DB = _DTB AndAlso _
                         _TPD.VELVATIX_TB = "TPD" AndAlso _
                         _TPD.KEY_FIELDS = criteria.GetKey

                .DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(qry)
                .DataContext.SubmitChanges()

            End With

        End Using

    End Sub

    ''' <summary>
    ''' Clears the list cache after any data portal operation run on the server, which also covers
    ''' the static DeleteTPD path that bypasses Save.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)

        If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then _
             TPDInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Looks the ID up in the cached TPDInfoList rather than querying the table; KeyDuplicated is
    ''' the method that asks the database.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean

        Return TPDInfoList.ContainsID(ID)

    End Function

    ' this function will return TRUE if combination of the key fields is duplicated

    Public Shared Function KeyDuplicated( _
        ByVal pPresetCode As String, _
        ByVal pLineNo As String) As Boolean

        ' Uses the context's current entity code because this is a shared method with no instance
        ' _DTB; the key is packed exactly as Criteria.GetKey packs it, so the count matches the
        ' stored KEY_FIELDS.
        Dim _txt As String
        Dim KeyFields As String = String.Empty

        BusinessRules.ClassSchema(Of TPD).SetSubData("_presetCode", pPresetCode, KeyFields)
        BusinessRules.ClassSchema(Of TPD).SetSubData("_lineNo", pLineNo, KeyFields)

        ' The XElement serves only as a text accumulator: each Add appends a text node and Value
        ' returns them joined, e.g. entity code "X" and table "TPD" give "...VELVATIX_DB='X' AND
        ' VELVATIX_TB='TPD'...".
        With New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("SqlText"))
            .Add("SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='")
            ' Single quotes are doubled so a quote inside the code stays inside the SQL literal.
            .Add(Replace(Helper.Context.velvatixContext.CurrentBECode, "'", "''"))
            .Add("' AND VELVATIX_TB='")
            .Add(thisObjectName)
            .Add("' AND KEY_FIELDS ='")
            .Add(Replace(KeyFields, "'", "''"))
            .Add("'")

            _txt = .Value.Trim
        End With

        ' Any count above zero counts as a duplicate, so a key that already appears in several
        ' rows is reported the same way as one that appears in a single row.
        Return SQLCommander.GetScalarInteger(_txt) > 0

    End Function

#End Region


#End Region

#Region " specializations "

#Region " Criteria "

    ''' <summary>
    ''' Carries the two key parts to the data portal methods; it is Serializable so it can be sent
    ''' to a remote portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        Public _presetCode As String = String.Empty
        Public _lineNo As String = String.Empty

#Region " Driving Fields "

        Public Sub New(ByVal pPresetCode As String, _
                    ByVal pLineNo As String)

            _presetCode = pPresetCode
            _lineNo = pLineNo

        End Sub

#End Region

#Region " Returns the full set of key field keyfields "

        ''' <summary>
        ''' Packs preset then line the same way insert and KeyDuplicated do, so the KEY_FIELDS
        ''' equality tests in fetch and delete match stored rows exactly.
        ''' </summary>
        Public Function GetKey() As String

            Dim KeyFields As String = String.Empty

            BusinessRules.ClassSchema(Of TPD).SetSubData("_presetCode", _presetCode, KeyFields)
            BusinessRules.ClassSchema(Of TPD).SetSubData("_lineNo", _lineNo, KeyFields)

            Return KeyFields

        End Function

#End Region

    End Class

#End Region

#End Region

#Region " optional implementation "

#Region " Cloning "

    ''' <summary>
    ''' Interface entry point for cloning by ID; it uses the same split as the other ID parsers and
    ''' returns an unsaved clone from CloneTPD.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements Helper.IGenPartObject.CloneBO

        Dim mks As System.Text.RegularExpressions.MatchCollection = _
               System.Text.RegularExpressions.Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")

        Dim fld1 As String = mks.Item(0).Value.Trim
        Dim fld2 As String = mks.Item(1).Value.Trim

        Return CloneTPD(fld1, fld2)

    End Function

#End Region

#Region " Quick access Methods "

    ''' <summary>
    ''' Interface wrapper that fetches through the shared GetBO, so the returned object does not
    ''' depend on this instance's state.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object _
            Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

#End Region

#End Region

#Region " IGenPartObject Interface "

    ' this method must be identical in all classes that implement IGenPart

    Public Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function

    ' this method must be identical in all classes that implement IGenPart
    Public Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(TPD).ToString
    End Function

    ' this method must be identical in all classes that implement IGenPart
    Public Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(TPD).ToString.Leaf
    End Function

    ' this method must be identical in all classes that implement IGenPart
    Public Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return [TPDInfoList].GetTPDInfoList
    End Function

#End Region

End Class
End Namespace
