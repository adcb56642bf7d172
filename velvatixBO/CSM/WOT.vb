' Holds one WOT reference record as an editable CSLA business object. Each record is stored as a
' row of the shared velvatix_RFMSC table: VELVATIX_DB holds the current BE code, VELVATIX_TB holds
' "WOT", KEY_FIELDS holds the packed WoType key, and PSM_DATA holds every other field packed into
' one payload string through ClassSchema(Of WOT). Callers obtain instances only through the shared
' factories and CloneWOT. These go through the CSLA data portal to the DataPortal_ methods: fetch
' unpacks the payload field by field, and insert or update packs the fields back into a single
' velvatix_RFMSC_InsertUpdate call. Setters, rules built from the schema field list, and Save
' guard edits. Saves and server-side portal calls clear the WOTInfoList cache.
Imports velvatix.Helper
Imports Csla
Imports Csla.Validation
Imports Csla.Test
Imports System.Linq
Imports System.Security.Principal
Imports velvatix.BO.BusinessRules
Imports Csla.Security
Imports System.Collections.Generic


Namespace CSM
''' <summary>
''' Serializable is required for the object and its state to cross the data portal and for
''' MyBase.Clone in CloneWOT to copy it.
''' </summary>
<Serializable()> _
Public Class WOT
    Inherits BusinessBase(Of WOT)
    Implements velvatix.Helper.IGenPartObject
    Implements IComparable
#Region " Business Properties and Methods "

    ''' <summary>
    ''' Set from the context in the constructor. Fetch and delete filter on it, and insert writes
    ''' it, so an instance stays bound to the BE code that was current when it was constructed, even
    ''' if the context changes later.
    ''' </summary>
    Private _DTB As String = String.Empty
    Private _SITE As String = String.Empty

    ''' <summary>
    ''' Table discriminator written to VELVATIX_TB; it separates WOT rows from other record kinds
    ''' kept in velvatix_RFMSC. KeyDuplicated repeats the literal "WOT" in its SQL, so the two must
    ''' agree.
    ''' </summary>
    Friend Const zz As String = "WOT"

    ''' <summary>
    ''' Key value; it is packed into KEY_FIELDS rather than into the payload and is assigned only by
    ''' DataPortal_Create, DataPortal_Fetch and CloneWOT.
    ''' </summary>
    Private _woType As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _docTemplate As String = String.Empty
    Private _seqNumbering As String = String.Empty
    Private _partsItemFilters As String = String.Empty
    Private _partsPriceMapping As String = String.Empty
    ''' <summary>
    ''' Raw stored flag behind the Boolean PartsMultiCurrency property: "Y" when on, empty string
    ''' when the setter turns it off.
    ''' </summary>
    Private _partsMultiCurrency As String = String.Empty
    Private _partsValue1 As String = String.Empty
    Private _partsValue2 As String = String.Empty
    Private _partsValue3 As String = String.Empty
    Private _partsValue4 As String = String.Empty
    Private _partsValue5 As String = String.Empty
    Private _partsAmtDesc As String = String.Empty
    ''' <summary>
    ''' Raw stored flag behind LaborMultiCurrency, kept with the same "Y" or empty convention as
    ''' _partsMultiCurrency.
    ''' </summary>
    Private _laborMultiCurrency As String = String.Empty
    Private _laborValue1 As String = String.Empty
    Private _laborValue2 As String = String.Empty
    Private _laborValue3 As String = String.Empty
    Private _laborValue4 As String = String.Empty
    Private _laborValue5 As String = String.Empty
    Private _dag As String = String.Empty
    Private _backGroundColor As String = String.Empty
    Private _fontColor As String = String.Empty

    ''' <summary>
    ''' Marks WoType as the primary key (not an identity) for data-bound controls; it has no setter
    ''' because the key may change only through the factories.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property WoType() As String
        Get
            Return _woType
        End Get
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            ' CSLA checks write authorization here and throws if the current user may not write
            ' this property. The remaining string setters below follow the same check, normalize,
            ' compare and notify steps.
            CanWriteProperty("Descriptn", True)
            ' Nothing is stored as an empty string, so every field stays non-null for the Equals
            ' call below and for packing in DataPortal_Insert.
            If value Is Nothing Then value = String.Empty
            ' The comparison is case-sensitive, so "abc" replacing "ABC" counts as a change.
            ' Assigning an equal value leaves IsDirty untouched and skips the notification.
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                ' PropertyHasChanged marks the object dirty, reruns the rules attached to this
                ' property name and raises PropertyChanged for bound UI.
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property DocTemplate() As String
        Get
            Return _docTemplate
        End Get
        Set(ByVal value As String)
            CanWriteProperty("DocTemplate", True)
            If value Is Nothing Then value = String.Empty
            If Not _docTemplate.Equals(value) Then
                _docTemplate = value
                PropertyHasChanged("DocTemplate")
            End If
        End Set
    End Property

    Public Property SeqNumbering() As String
        Get
            Return _seqNumbering
        End Get
        Set(ByVal value As String)
            CanWriteProperty("SeqNumbering", True)
            If value Is Nothing Then value = String.Empty
            If Not _seqNumbering.Equals(value) Then
                _seqNumbering = value
                PropertyHasChanged("SeqNumbering")
            End If
        End Set
    End Property

    Public Property PartsItemFilters() As String
        Get
            Return _partsItemFilters
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartsItemFilters", True)
            If value Is Nothing Then value = String.Empty
            If Not _partsItemFilters.Equals(value) Then
                _partsItemFilters = value
                PropertyHasChanged("PartsItemFilters")
            End If
        End Set
    End Property

    Public Property PartsPriceMapping() As String
        Get
            Return _partsPriceMapping
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartsPriceMapping", True)
            If value Is Nothing Then value = String.Empty
            If Not _partsPriceMapping.Equals(value) Then
                _partsPriceMapping = value
                PropertyHasChanged("PartsPriceMapping")
            End If
        End Set
    End Property


    Public Property PartsMultiCurrency() As Boolean
        Get
            ' Read case-insensitively, so a stored "y" or "Y" both read as True and anything else,
            ' including empty, reads as False.
            Return _partsMultiCurrency.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("PartsMultiCurrency", True)
            ' Not binds after the comparisons, so this asks whether the current state differs from
            ' value. For example, with the field empty and value True, the states differ: "Y" is
            ' stored and the change is raised. With the field empty and value False, nothing
            ' happens.
            If Not (_partsMultiCurrency = "Y") = value Then
                If value Then
                    _partsMultiCurrency = "Y"
                Else
                    ' Off is stored as an empty string, not "N", so a fetched record switched off
                    ' packs an empty flag on the next insert.
                    _partsMultiCurrency = String.Empty
                End If
                PropertyHasChanged("PartsMultiCurrency")
            End If
        End Set
    End Property

    Public Property PartsValue1() As String
        Get
            Return _partsValue1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartsValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _partsValue1.Equals(value) Then
                _partsValue1 = value
                PropertyHasChanged("PartsValue1")
            End If
        End Set
    End Property

    Public Property PartsValue2() As String
        Get
            Return _partsValue2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartsValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _partsValue2.Equals(value) Then
                _partsValue2 = value
                PropertyHasChanged("PartsValue2")
            End If
        End Set
    End Property

    Public Property PartsValue3() As String
        Get
            Return _partsValue3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartsValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _partsValue3.Equals(value) Then
                _partsValue3 = value
                PropertyHasChanged("PartsValue3")
            End If
        End Set
    End Property

    Public Property PartsValue4() As String
        Get
            Return _partsValue4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartsValue4", True)
            If value Is Nothing Then value = String.Empty
            If Not _partsValue4.Equals(value) Then
                _partsValue4 = value
                PropertyHasChanged("PartsValue4")
            End If
        End Set
    End Property

    Public Property PartsValue5() As String
        Get
            Return _partsValue5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartsValue5", True)
            If value Is Nothing Then value = String.Empty
            If Not _partsValue5.Equals(value) Then
                _partsValue5 = value
                PropertyHasChanged("PartsValue5")
            End If
        End Set
    End Property

    Public Property PartsAmtDesc() As String
        Get
            Return _partsAmtDesc
        End Get
        Set(ByVal value As String)
            CanWriteProperty("PartsAmtDesc", True)
            If value Is Nothing Then value = String.Empty
            If Not _partsAmtDesc.Equals(value) Then
                _partsAmtDesc = value
                PropertyHasChanged("PartsAmtDesc")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Mirrors PartsMultiCurrency exactly, using _laborMultiCurrency as its "Y" or empty backing
    ''' field.
    ''' </summary>
    Public Property LaborMultiCurrency() As Boolean
        Get
            Return _laborMultiCurrency.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(ByVal value As Boolean)
            CanWriteProperty("LaborMultiCurrency", True)
            If Not (_laborMultiCurrency = "Y") = value Then
                If value Then
                    _laborMultiCurrency = "Y"
                Else
                    _laborMultiCurrency = String.Empty
                End If
                PropertyHasChanged("LaborMultiCurrency")
            End If
        End Set
    End Property

    Public Property LaborValue1() As String
        Get
            Return _laborValue1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LaborValue1", True)
            If value Is Nothing Then value = String.Empty
            If Not _laborValue1.Equals(value) Then
                _laborValue1 = value
                PropertyHasChanged("LaborValue1")
            End If
        End Set
    End Property

    Public Property LaborValue2() As String
        Get
            Return _laborValue2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LaborValue2", True)
            If value Is Nothing Then value = String.Empty
            If Not _laborValue2.Equals(value) Then
                _laborValue2 = value
                PropertyHasChanged("LaborValue2")
            End If
        End Set
    End Property

    Public Property LaborValue3() As String
        Get
            Return _laborValue3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LaborValue3", True)
            If value Is Nothing Then value = String.Empty
            If Not _laborValue3.Equals(value) Then
                _laborValue3 = value
                PropertyHasChanged("LaborValue3")
            End If
        End Set
    End Property

    Public Property LaborValue4() As String
        Get
            Return _laborValue4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LaborValue4", True)
            If value Is Nothing Then value = String.Empty
            If Not _laborValue4.Equals(value) Then
                _laborValue4 = value
                PropertyHasChanged("LaborValue4")
            End If
        End Set
    End Property

    Public Property LaborValue5() As String
        Get
            Return _laborValue5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("LaborValue5", True)
            If value Is Nothing Then value = String.Empty
            If Not _laborValue5.Equals(value) Then
                _laborValue5 = value
                PropertyHasChanged("LaborValue5")
            End If
        End Set
    End Property

    Public Property Dag() As String
        Get
            Return _dag
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Dag", True)
            If value Is Nothing Then value = String.Empty
            If Not _dag.Equals(value) Then
                _dag = value
                PropertyHasChanged("Dag")
            End If
        End Set
    End Property

    Public Property BackGroundColor() As String
        Get
            Return _backGroundColor
        End Get
        Set(ByVal value As String)
            CanWriteProperty("BackGroundColor", True)
            If value Is Nothing Then value = String.Empty
            If Not _backGroundColor.Equals(value) Then
                _backGroundColor = value
                PropertyHasChanged("BackGroundColor")
            End If
        End Set
    End Property

    Public Property FontColor() As String
        Get
            Return _fontColor
        End Get
        Set(ByVal value As String)
            CanWriteProperty("FontColor", True)
            If value Is Nothing Then value = String.Empty
            If Not _fontColor.Equals(value) Then
                _fontColor = value
                PropertyHasChanged("FontColor")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Hands the key to CSLA as this object's identity value.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _woType
    End Function


    ''' <summary>
    ''' Ordering of Business Objects is by their ID property
    ''' </summary>
    ''' <param name="IDObject">object to be comared to.</param>
    ''' <returns></returns>
    Public Overloads Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' The argument may be any object; only its ToString text is used, trimmed, so callers can
        ' pass a plain key string.
        Dim sIDObject As String = IDObject.ToString
        Dim StrId As String = sIDObject.Trim
        ' Both sides are trimmed before the string comparison. For example, key "AB " against "
        ' AB" compares "AB" with "AB" and returns 0, while "AA" against "AB" returns -1.
        If (_woType.Trim < StrId) Then
            Return -1
        ElseIf (_woType.Trim > StrId) Then
            Return 1
        Else
            Return 0
        End If
    End Function
#End Region

#Region " Validation Rules "


    Private Sub AddSharedCommonRules()
        '     Add validation rules. (me.ValidationRules.AddRule)
    End Sub

    ''' <summary>
    ''' Rules come from the ClassSchema field list rather than being coded per property, so changing
    ''' a field's schema entry changes its validation without touching this class.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        AddSharedCommonRules()

        ' fields can be mapped to a validation table of codes
        ' generated by a validation rule scheme to the field list
        ' as found and maitained in ZDEMO.CATMAP
        Dim item As ClassField

        ' For each schema field, up to three rules are added, at priorities 0, 1 and 2: required,
        ' then pattern, then lookup code.
        For Each item In ClassSchema(Of WOT)._fieldList
            If item.Required Then
                ' Priority 0 rule: a Required field fails when its string value is empty.
                Me.ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, item.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(item.RegexPattern) Then
                ' Added only when the field has a non-empty pattern; the pattern is wrapped in
                ' RegExRuleArgs because RegExMatch reads it from its rule arguments.
                Me.ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, CType(New Validation.CommonRules.RegExRuleArgs(item.FieldName, item.RegexPattern), Validation.RuleArgs), 1)
            End If

            ' A field whose name is registered in CATMAPInfoList gets a rule checking that its
            ' value exists as a live code in LKUInfoList.
            If CATMAPInfoList.ContainsCode(item.FieldName) Then
                Me.ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, item.FieldName, 2)
            End If
        Next

        ' Base rules are added after the schema-driven ones.
        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only from the shared factories or the data portal. The
    ''' constructor captures the current BE code and site from the velvatix context.
    ''' </summary>
    Private Sub New()
        ' require use of factory method 
        ' set default values if applicable
        _DTB = Context.velvatixContext.CurrentBECode
        _SITE = Context.velvatixContext.MySite
    End Sub

    ''' <summary>
    ''' Returns an empty instance straight from the constructor, without going through the data
    ''' portal, DataPortal_Create or a rule check; the key stays empty.
    ''' </summary>
    Public Shared Function BlankWOT() As WOT
        Return New WOT()
    End Function

    Public Shared Function NewWOT(ByVal pWoType As System.String) As WOT
        ' The key is checked against the database before creation. If a row already exists for it,
        ' a SecurityException is thrown, formatted from the NOACCESS resource with the WOT
        ' resource name.
        If KeyDuplicated(pWoType) Then
            Throw New System.Security.SecurityException(String.Format(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("WOT")))
        End If
        ' DataPortal.Create runs DataPortal_Create below, which sets the key and checks the rules.
        Return DataPortal.Create(Of WOT)(New Criteria(pWoType))
    End Function

    ''' <summary>
    ''' Trims the id before delegating, whereas NewWOT passes its argument on unchanged;
    ''' IGenPartObject callers and direct callers may therefore see different keys for " A" and "A".
    ''' </summary>
    Public Overloads Shared Function NewBO(ByVal ID As String) As WOT
        Dim StrId As String = ID.Trim
        Return WOT.NewWOT(StrId)
    End Function

    ''' <summary>
    ''' Runs DataPortal_Fetch. When no row matches, the object comes back with the key and all
    ''' fields still empty rather than raising an error.
    ''' </summary>
    Public Shared Function GetWOT(ByVal pWoType As System.String) As WOT
        Return DataPortal.Fetch(Of WOT)(New Criteria(pWoType))
    End Function

    ''' <summary>
    ''' Trims the id and delegates to GetWOT; IGenPartObject.GetBO reaches this method through
    ''' getBO1.
    ''' </summary>
    Public Overloads Shared Function GetBO(ByVal ID As String) As WOT
        Dim StrId As String = ID.Trim
        Return WOT.GetWOT(StrId)
    End Function

    ''' <summary>
    ''' Deletes by key through the data portal without loading the object first; no-match deletes
    ''' nothing.
    ''' </summary>
    Public Shared Sub DeleteWOT(ByVal pWoType As System.String)
        DataPortal.Delete(New Criteria(pWoType))
    End Sub

    Public Overloads Overrides Function Save() As WOT
        ' Saving an unchanged object raises a ValidationException with the NOTDIRTY resource text
        ' rather than returning quietly.
        If Not IsDirty Then
            Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If
        ' IsSavable is false when rules are broken or the object is busy; the message names the
        ' WOT resource.
        If Not IsSavable Then
            Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("WOT")))
        End If
        ' ApplyEdit commits any open BeginEdit level so the saved snapshot includes pending edits.
        ApplyEdit()

        ' The cache is cleared on the caller's side before the save.
        ' DataPortal_OnDataPortalInvokeComplete covers the server side.
        WOTInfoList.InvalidateCache()
        ' The base Save dispatches on state: new objects go to DataPortal_Insert, existing ones to
        ' DataPortal_Update and deleted ones to DataPortal_DeleteSelf. It returns the saved
        ' instance, which callers should keep in place of this one.
        Return MyBase.Save()
    End Function


    ''' <summary>
    ''' Copies this record under a new key so it can be saved as a separate row; unlike NewWOT, it
    ''' does not check KeyDuplicated.
    ''' </summary>
    Public Function CloneWOT(ByVal ID As String) As WOT

        Dim clonedItem As WOT = MyBase.Clone
        Dim StrId As String = ID.Trim
        ' The backing field is set directly because WoType is read-only and this step must not
        ' raise a change.
        clonedItem._woType = StrId
        ' MarkNew makes the next Save route to DataPortal_Insert for the new key, instead of an
        ' update of the source row.
        clonedItem.MarkNew()

        ' Rules are rerun so the clone's validity reflects its new key and copied values before it
        ' is handed back.
        clonedItem.ValidationRules.CheckRules()
        clonedItem.ApplyEdit()

        Return clonedItem

    End Function

    ''' <summary>
    ''' RunLocal keeps creation on the client, so DataPortal_Create needs no database access.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _woType = criteria._woType
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Loads the row matching the current BE code, "WOT" and the key.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)

        Dim TTRecs As IQueryable(Of velvatix_RFMSC)
        Dim DataPayload As String
        Using ctx As ContextManager(Of REF_DATADataContext) = _
            ContextManager(Of REF_DATADataContext).GetDataContext
            ' The key is compared as stored in KEY_FIELDS; a caller passing an untrimmed key that
            ' differs in padding finds no row.
            TTRecs = From _WOT In ctx.DataContext.velvatix_RFMSCs _
                     Where _WOT.VELVATIX_DB = _DTB _
                     AndAlso _WOT.VELVATIX_TB = zz _
                     AndAlso _WOT.KEY_FIELDS = criteria._woType
            For Each _WOT As velvatix_RFMSC In TTRecs
                ' Trailing padding is stripped from the whole payload before unpacking; each field
                ' is also TrimEnd-ed after extraction.
                DataPayload = _WOT.PSM_DATA.TrimEnd
                ' The key is reread from KEY_FIELDS, not copied from the criteria, so the object
                ' carries the stored form.
                _woType = ClassSchema(Of WOT).GetSubData("_woType", _WOT.KEY_FIELDS).TrimEnd
                ' Each field is looked up by its backing-field name within the payload. Adding a
                ' field means adding both a read here and a matching SetSubData in
                ' DataPortal_Insert.
                _descriptn = ClassSchema(Of WOT).GetSubData("_descriptn", DataPayload).TrimEnd
                _docTemplate = ClassSchema(Of WOT).GetSubData("_docTemplate", DataPayload).TrimEnd
                _partsItemFilters = ClassSchema(Of WOT).GetSubData("_partsItemFilters", DataPayload).TrimEnd
                _partsPriceMapping = ClassSchema(Of WOT).GetSubData("_partsPriceMapping", DataPayload).TrimEnd
                _partsMultiCurrency = ClassSchema(Of WOT).GetSubData("_partsMultiCurrency", DataPayload).TrimEnd
                _partsValue1 = ClassSchema(Of WOT).GetSubData("_partsValue1", DataPayload).TrimEnd
                _partsValue2 = ClassSchema(Of WOT).GetSubData("_partsValue2", DataPayload).TrimEnd
                _partsValue3 = ClassSchema(Of WOT).GetSubData("_partsValue3", DataPayload).TrimEnd
                _partsValue4 = ClassSchema(Of WOT).GetSubData("_partsValue4", DataPayload).TrimEnd
                _partsValue5 = ClassSchema(Of WOT).GetSubData("_partsValue5", DataPayload).TrimEnd
                _partsAmtDesc = ClassSchema(Of WOT).GetSubData("_partsAmtDesc", DataPayload).TrimEnd
                _laborMultiCurrency = ClassSchema(Of WOT).GetSubData("_laborMultiCurrency", DataPayload).TrimEnd
                _laborValue1 = ClassSchema(Of WOT).GetSubData("_laborValue1", DataPayload).TrimEnd
                _laborValue2 = ClassSchema(Of WOT).GetSubData("_laborValue2", DataPayload).TrimEnd
                _laborValue3 = ClassSchema(Of WOT).GetSubData("_laborValue3", DataPayload).TrimEnd
                _laborValue4 = ClassSchema(Of WOT).GetSubData("_laborValue4", DataPayload).TrimEnd
                _laborValue5 = ClassSchema(Of WOT).GetSubData("_laborValue5", DataPayload).TrimEnd
                _seqNumbering = ClassSchema(Of WOT).GetSubData("_seqNumbering", DataPayload).TrimEnd
                _dag = ClassSchema(Of WOT).GetSubData("_dag", DataPayload).TrimEnd
                _backGroundColor = ClassSchema(Of WOT).GetSubData("_backGroundColor", DataPayload).TrimEnd
                _fontColor = ClassSchema(Of WOT).GetSubData("_fontColor", DataPayload).TrimEnd

                ' Only the first matching row is read; any further matches are ignored.
                Exit For
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Serves both insert and update, packing the key and the payload and writing them in one call.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx As ContextManager(Of REF_DATADataContext) = _
            ContextManager(Of REF_DATADataContext).GetDataContext
            Dim Key_Fields As String = String.Empty
            Dim DataPayload As String = String.Empty

            ' The key goes into Key_Fields alone. Every other field, including the raw
            ' multi-currency flags, goes into DataPayload.
            ClassSchema(Of WOT).SetSubData("_woType", _woType, Key_Fields)
            ClassSchema(Of WOT).SetSubData("_descriptn", _descriptn, DataPayload)
            ClassSchema(Of WOT).SetSubData("_docTemplate", _docTemplate, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsItemFilters", _partsItemFilters, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsPriceMapping", _partsPriceMapping, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsMultiCurrency", _partsMultiCurrency, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsValue1", _partsValue1, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsValue2", _partsValue2, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsValue3", _partsValue3, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsValue4", _partsValue4, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsValue5", _partsValue5, DataPayload)
            ClassSchema(Of WOT).SetSubData("_partsAmtDesc", _partsAmtDesc, DataPayload)
            ClassSchema(Of WOT).SetSubData("_laborMultiCurrency", _laborMultiCurrency, DataPayload)
            ClassSchema(Of WOT).SetSubData("_laborValue1", _laborValue1, DataPayload)
            ClassSchema(Of WOT).SetSubData("_laborValue2", _laborValue2, DataPayload)
            ClassSchema(Of WOT).SetSubData("_laborValue3", _laborValue3, DataPayload)
            ClassSchema(Of WOT).SetSubData("_laborValue4", _laborValue4, DataPayload)
            ClassSchema(Of WOT).SetSubData("_laborValue5", _laborValue5, DataPayload)
            ClassSchema(Of WOT).SetSubData("_seqNumbering", _seqNumbering, DataPayload)
            ClassSchema(Of WOT).SetSubData("_dag", _dag, DataPayload)
            ClassSchema(Of WOT).SetSubData("_backGroundColor", _backGroundColor, DataPayload)
            ClassSchema(Of WOT).SetSubData("_fontColor", _fontColor, DataPayload)

            ' The row is written with the BE code from construction, the table tag, the packed
            ' key, _docTemplate as a separate argument, today's date converted through ToSunDate,
            ' and the payload.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _
            zz, _
            Key_Fields, _
            _docTemplate, Today.ToSunDate(), DataPayload)
        End Using
    End Sub

    ''' <summary>
    ''' Update reuses Insert, so an edit goes through the same velvatix_RFMSC_InsertUpdate call as a
    ''' first save.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes using the object's current key, through the same query as the shared DeleteWOT path.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_woType))
    End Sub

    ''' <summary>
    ''' Removes every row matching the BE code, table tag and key, then submits once; a key with no
    ''' rows simply deletes nothing.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx As ContextManager(Of REF_DATADataContext) = _
            ContextManager(Of REF_DATADataContext).GetDataContext
            Dim TTRecs As IQueryable(Of velvatix_RFMSC) = From _WOT In ctx.DataContext.velvatix_RFMSCs _
                         Where _WOT.VELVATIX_DB = _DTB _
                         AndAlso _WOT.VELVATIX_TB = zz _
                         AndAlso _WOT.KEY_FIELDS = criteria._woType
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(TTRecs)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        ' After each data portal operation that runs on the server, the WOTInfoList cache there is
        ' cleared so it is rebuilt with the new data.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then WOTInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Answers from WOTInfoList, not the database, whereas KeyDuplicated below queries the table
    ''' directly.
    ''' </summary>
    Public Shared Function Exists(ByVal pWoType As System.String) As Boolean
        Return WOTInfoList.ContainsCode(pWoType)
    End Function

    Public Shared Function KeyDuplicated(ByVal pWoType As System.String) As Boolean
        ' Builds the count query as text, using the context's current BE code rather than an
        ' instance's _DTB. A Nothing key becomes an empty string, and single quotes are doubled
        ' inside the literal.
        Dim sbSQLT As System.Xml.Linq.XElement = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= Context.velvatixContext.CurrentBECode %>' AND VELVATIX_TB='WOT' AND KEY_FIELDS='<%= If(pWoType, String.Empty).Replace("'", "''") %>'</SqlText>
        ' Any count above zero means the key is taken for this BE code.
        Return SQLCommander.GetScalarInteger(sbSQLT.Value.Trim, String.Empty) > 0
    End Function

#End Region

#Region " IGenPartObject implementation "


    ''' <summary>
    ''' Generic access routes through getBO1 to GetBO, so ids arriving this way are trimmed.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    Function CloneBO(ByVal id As String) As Object Implements Helper.IGenPartObject.CloneBO
        Return CloneWOT(id)
    End Function

    ''' <summary>
    ''' Offers the standard reference-data command set from Helper.Action.
    ''' </summary>
    Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function

    Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(WOT).ToString
    End Function

    Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(WOT).ToString.Leaf
    End Function

    ''' <summary>
    ''' Supplies the cached WOTInfoList as the browse list for the generic interface.
    ''' </summary>
    Function myQueryList() As System.Collections.IList Implements Helper.IGenPartObject.myQueryList
        Return WOTInfoList.GetWOTInfoList
    End Function

    Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Carries the key to the DataPortal_ methods; Serializable lets it cross to a remote data
    ''' portal.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _woType As String = String.Empty

        Public Sub New(ByVal pWoType As String)
            _woType = pWoType
        End Sub
    End Class

#End Region


End Class
End Namespace
