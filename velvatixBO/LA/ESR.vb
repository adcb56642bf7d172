' Keeps six extended description values for one journal line in the shared SSRFMSC table, under
' rows with SUN_TB 'ESR' and SUN_DB set to the current BE code. A row is found by KEY_FIELDS,
' built from account code, reference, the seven-digit journal number and line, and then the ledger
' code with each "A" removed. The descriptions are held in SUN_DATA. The factory methods go
' through the CSLA DataPortal to the DataPortal_ methods below, and the string ID from GetIdValue
' is split again by GetBO, NewBO, CloneBO, Exists and CompareTo. The shared helpers build objects
' in batches from journals or XML, and delete blank or orphaned rows with direct SQL.
Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.BusinessRules
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Linq.Expressions
Namespace LA
''' <summary>
''' One row's worth of data is held here, with a composite key that cannot be changed once the
''' object exists. _DTB and _LDG are read from velvatixContext when the object is constructed, and
''' they choose the row scope for every fetch, write and delete the instance makes.
''' </summary>
<Serializable()> _
Public Class ESR
    Inherits BusinessBase(Of ESR)
    Implements IGenPartObject
    Implements IComparable

#Region " Business Properties And Methods "

    ''' <summary>
    ''' BE code for the SUN_DB column. The constructor sets it, and NewESRs(JI) can replace it.
    ''' DataPortal_Fetch, DataPortal_Insert and DataPortal_Delete all filter or write with it.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Ledger code. It is appended to KEY_FIELDS and passed to the insert/update procedure. Save
    ''' removes each "A" from it again, so a value copied in from a journal still gives the same key
    ''' as the fetch and delete paths.
    ''' </summary>
    Private _LDG As String = String.Empty
    ''' <summary>
    ''' Value of the SUN_TB column, which tags the rows this class owns. It is also the resource key
    ''' used in error messages.
    ''' </summary>
    Private Const _SUNTB As String = "ESR"

    ' Columns, Keys and ID Members
    ' Key Members
    Private _accntCode As String = String.Empty
    ''' <summary>
    ''' DataObjectField(True, False) marks the member as part of the primary key and not an identity
    ''' column. The four key properties together form that key.
    ''' </summary>
    <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property
    Private _treference As String = String.Empty
    <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property Treference() As String
        Get
            Return _treference
        End Get
    End Property
    ''' <summary>
    ''' JrnalNo returns a string even though the stored value is an Int32. Callers and the ID format
    ''' therefore always see a zero-padded value.
    ''' </summary>
    Private _jrnalNo As Int32
    <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property JrnalNo() As String
        Get
            ' Pads to at least seven digits, so 42 gives "0000042". A value of more than seven
            ' digits is not cut, so 12345678 stays "12345678".
            Return String.Format("{0:0000000}", _jrnalNo)
        End Get
    End Property
    Private _jrnalLine As Int32
    <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
    Public ReadOnly Property JrnalLine() As String
        Get
            Return String.Format("{0:0000000}", _jrnalLine)
        End Get
    End Property
    Private _extDescriptn1 As String = String.Empty
    Public Property ExtDescriptn1() As String
        Get
            Return _extDescriptn1
        End Get
        Set(ByVal value As String)
            ' CanWriteProperty is called with throwOnFalse True, so a denied write throws before
            ' the field is touched. The other five description setters follow this same pattern.
            CanWriteProperty("ExtDescriptn1", True)
            ' Nothing is stored as an empty string. The fields are therefore never null, and the
            ' Equals call below and the rule checks can rely on that.
            If value Is Nothing Then value = String.Empty
            ' Dirty tracking and rule checks run only when the value really changes. Setting the
            ' same text again leaves IsDirty alone.
            If Not _extDescriptn1.Equals(value) Then
                _extDescriptn1 = value
                PropertyHasChanged("ExtDescriptn1")
            End If
        End Set
    End Property
    Private _extDescriptn2 As String = String.Empty
    Public Property ExtDescriptn2() As String
        Get
            Return _extDescriptn2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDescriptn2", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn2.Equals(value) Then
                _extDescriptn2 = value
                PropertyHasChanged("ExtDescriptn2")
            End If
        End Set
    End Property
    Private _extDescriptn3 As String = String.Empty
    Public Property ExtDescriptn3() As String
        Get
            Return _extDescriptn3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDescriptn3", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn3.Equals(value) Then
                _extDescriptn3 = value
                PropertyHasChanged("ExtDescriptn3")
            End If
        End Set
    End Property
    Private _extDescriptn4 As String = String.Empty
    Public Property ExtDescriptn4() As String
        Get
            Return _extDescriptn4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDescriptn4", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn4.Equals(value) Then
                _extDescriptn4 = value
                PropertyHasChanged("ExtDescriptn4")
            End If
        End Set
    End Property
    Private _extDescriptn5 As String = String.Empty
    Public Property ExtDescriptn5() As String
        Get
            Return _extDescriptn5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDescriptn5", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn5.Equals(value) Then
                _extDescriptn5 = value
                PropertyHasChanged("ExtDescriptn5")
            End If
        End Set
    End Property
    Private _extDescriptn6 As String = String.Empty
    Public Property ExtDescriptn6() As String
        Get
            Return _extDescriptn6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("ExtDescriptn6", True)
            If value Is Nothing Then value = String.Empty
            If Not _extDescriptn6.Equals(value) Then
                _extDescriptn6 = value
                PropertyHasChanged("ExtDescriptn6")
            End If
        End Set
    End Property

#End Region

#Region "IDENTIFICATION MANAGMENT"

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}:{2}:{3}", _accntCode.Trim, _treference.TrimEnd, JrnalNo, JrnalLine)
    End Function

    ''' <summary>
    ''' The other object is turned into an ID string with ToString and split with the same pattern
    ''' used elsewhere. The order is account, then reference, then journal number, then line. The
    ''' last two are compared as numbers because one side of each test is an Int32.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        Dim otherID As String = IDObject.ToString
        ' The pattern matches the text before the first colon and each run after a colon.
        ' "A100:REF1:0000042:0000003" gives the four items "A100", "REF1", "0000042" and
        ' "0000003". An ID with fewer than four parts makes Item throw
        ' ArgumentOutOfRangeException.
        Dim collection As MatchCollection = Regex.Matches(otherID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _pAccntCode As String = collection.Item(0).Value.Trim()
        Dim _pTreference As String = collection.Item(1).Value.TrimEnd
        Dim _pJrnalNo As Int32 = collection.Item(2).Value.Trim
        Dim _pJrnalLine As Int32 = collection.Item(3).Value.Trim
        ' The account code is trimmed on both sides and the reference only on the right. Leading
        ' spaces in a reference therefore still count when comparing.
        If _accntCode.Trim < _pAccntCode Then
            Return -1
        ElseIf _accntCode.Trim > _pAccntCode Then
            Return 1
        ElseIf _treference.TrimEnd < _pTreference Then
            Return -1
        ElseIf _treference.TrimEnd > _pTreference Then
            Return 1
        ElseIf JrnalNo.Trim < _pJrnalNo Then
            Return -1
        ElseIf JrnalNo.Trim > _pJrnalNo Then
            Return 1
        ElseIf JrnalLine.Trim < _pJrnalLine Then
            Return -1
        ElseIf JrnalLine.Trim > _pJrnalLine Then
            Return 1
        Else
            Return 0
        End If
    End Function

#End Region

#Region " SDD Shared Business Rules "

    Private Sub AddSharedCommonRules()
        ' Define Shared Common Business Rules 

    End Sub

    ''' <summary>
    ''' Optional per-instance settings that supply a pattern for each description. While it is
    ''' Nothing, all six RegexValidationExtDesc rules pass.
    ''' </summary>
    Private _SDDInfo As SDDInfo = Nothing
    Private _data As String = String.Empty
    ''' <summary>
    ''' Only the reference is stored here and no rules run. A rule already broken or passed keeps
    ''' its state until the property changes or CheckRules is called again.
    ''' </summary>
    Public Sub AssignSDDInfo(ByVal pInfo As SDDInfo)
        _SDDInfo = pInfo
    End Sub
    ''' <summary>
    ''' The rule passes when the description is empty, when no SDDInfo is assigned, or when Regex1
    ''' is empty. Only after those checks does it test the value with MatchesRegExp and set a
    ''' message that names the pattern.
    ''' </summary>
    Private Shared Function RegexValidationExtDesc1(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        Dim inst As ESR = DirectCast(target, ESR)
        If String.IsNullOrEmpty(inst._extDescriptn1) Then Return True
        If inst._SDDInfo Is Nothing Then Return True
        If String.IsNullOrEmpty(inst._SDDInfo.Regex1) Then Return True
        If Not inst.ExtDescriptn1.MatchesRegExp(inst._SDDInfo.Regex1, True) Then
            ' This resource key has angle brackets around the placeholder. It is therefore a
            ' different lookup string from the one the other five rules use.
            e.Description = String.Format(SatResourceProxy.ResStr("Entered value is not valid. Entry rule : <{0}>"), inst._SDDInfo.Regex1)
            Return False
        End If
        Return True
    End Function
    Private Shared Function RegexValidationExtDesc2(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        Dim inst As ESR = DirectCast(target, ESR)
        If String.IsNullOrEmpty(inst._extDescriptn2) Then Return True
        If inst._SDDInfo Is Nothing Then Return True
        If String.IsNullOrEmpty(inst._SDDInfo.Regex2) Then Return True
        If Not inst.ExtDescriptn2.MatchesRegExp(inst._SDDInfo.Regex2, True) Then
            e.Description = String.Format(SatResourceProxy.ResStr("Entered value is not valid. Entry rule : {0}"), inst._SDDInfo.Regex2)
            Return False
        End If
        Return True
    End Function
    Private Shared Function RegexValidationExtDesc3(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        Dim inst As ESR = DirectCast(target, ESR)
        If String.IsNullOrEmpty(inst._extDescriptn3) Then Return True
        If inst._SDDInfo Is Nothing Then Return True
        If String.IsNullOrEmpty(inst._SDDInfo.Regex3) Then Return True
        If Not inst.ExtDescriptn3.MatchesRegExp(inst._SDDInfo.Regex3, True) Then
            e.Description = String.Format(SatResourceProxy.ResStr("Entered value is not valid. Entry rule : {0}"), inst._SDDInfo.Regex3)
            Return False
        End If
        Return True
    End Function
    Private Shared Function RegexValidationExtDesc4(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        Dim inst As ESR = DirectCast(target, ESR)
        If String.IsNullOrEmpty(inst._extDescriptn4) Then Return True
        If inst._SDDInfo Is Nothing Then Return True
        If String.IsNullOrEmpty(inst._SDDInfo.Regex4) Then Return True
        If Not inst.ExtDescriptn4.MatchesRegExp(inst._SDDInfo.Regex4, True) Then
            e.Description = String.Format(SatResourceProxy.ResStr("Entered value is not valid. Entry rule : {0}"), inst._SDDInfo.Regex4)
            Return False
        End If
        Return True
    End Function
    Private Shared Function RegexValidationExtDesc5(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        Dim inst As ESR = DirectCast(target, ESR)
        If String.IsNullOrEmpty(inst._extDescriptn5) Then Return True
        If inst._SDDInfo Is Nothing Then Return True
        If String.IsNullOrEmpty(inst._SDDInfo.Regex5) Then Return True
        If Not inst.ExtDescriptn5.MatchesRegExp(inst._SDDInfo.Regex5, True) Then
            e.Description = String.Format(SatResourceProxy.ResStr("Entered value is not valid. Entry rule : {0}"), inst._SDDInfo.Regex5)
            Return False
        End If
        Return True
    End Function
    Private Shared Function RegexValidationExtDesc6(ByVal target As Object, ByVal e As RuleArgs) As Boolean
        Dim inst As ESR = DirectCast(target, ESR)
        If String.IsNullOrEmpty(inst._extDescriptn6) Then Return True
        If inst._SDDInfo Is Nothing Then Return True
        If String.IsNullOrEmpty(inst._SDDInfo.Regex6) Then Return True
        If Not inst.ExtDescriptn6.MatchesRegExp(inst._SDDInfo.Regex6, True) Then
            e.Description = String.Format(SatResourceProxy.ResStr("Entered value is not valid. Entry rule : {0}"), inst._SDDInfo.Regex6)
            Return False
        End If
        Return True
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Rules come from three places: the class schema's field list, the six SDDInfo pattern rules,
    ''' and the base class. In CSLA, a lower priority number runs first, so the required checks at 0
    ''' come before the schema pattern checks at 1.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        Me.AddSharedCommonRules()

        ' Each schema field can add a required rule, a pattern rule, or both. A field with neither
        ' adds nothing.
        For Each _field As ClassField In ClassSchema(Of ESR)._fieldList
            If _field.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, _field.FieldName, 0)
            End If
            If Not String.IsNullOrEmpty(_field.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(_field.FieldName, _field.RegexPattern), 1)
            End If
        Next
        ' These rules are added at the default priority. They read _SDDInfo at check time, not
        ' when the rule is added.
        ValidationRules.AddRule(AddressOf RegexValidationExtDesc1, "ExtDescriptn1")
        ValidationRules.AddRule(AddressOf RegexValidationExtDesc2, "ExtDescriptn2")
        ValidationRules.AddRule(AddressOf RegexValidationExtDesc3, "ExtDescriptn3")
        ValidationRules.AddRule(AddressOf RegexValidationExtDesc4, "ExtDescriptn4")
        ValidationRules.AddRule(AddressOf RegexValidationExtDesc5, "ExtDescriptn5")
        ValidationRules.AddRule(AddressOf RegexValidationExtDesc6, "ExtDescriptn6")
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Constructors / Co Creation / CoFactory "

    ''' <summary>
    ''' The private constructor takes the BE and ledger from the current context and calls MarkOld.
    ''' An object made this way counts as existing and clean, so saving it after edits goes through
    ''' DataPortal_Update.
    ''' </summary>
    Private Sub New()
        _DTB = velvatixContext.CurrentBECode
        _LDG = velvatixContext.CurrentLDG.Replace("A", String.Empty)
        MarkOld()
    End Sub

    ''' <summary>
    ''' The object is neither new nor dirty and has empty key fields. It cannot be saved until a
    ''' property changes.
    ''' </summary>
    Public Shared Function BlankESR() As ESR
        Dim _ESR As New ESR
        Return _ESR
    End Function

    ''' <summary>
    ''' The BE and ledger are taken from the current context and existence is checked first. Only
    ''' then is the DataPortal asked to create the object, which copies the key in DataPortal_Create
    ''' and runs the rules.
    ''' </summary>
    Public Shared Function NewESR(ByVal pAccntCode As String, ByVal pTreference As String, ByVal pJrnalNo As Int32, ByVal pJrnalLine As Int32) As ESR
        Dim vBE As String = velvatixContext.CurrentBECode
        Dim vLDG As String = velvatixContext.CurrentLDG.Replace("A", String.Empty)
        ' An existing key is reported through ExceptionThower.BusinessRuleStop, using the NOACCESS
        ' message and this class's resource name.
        If Exists(pAccntCode, pTreference, pJrnalNo, pJrnalLine, vBE, vLDG) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr(_SUNTB))
        Return DataPortal.Create(Of ESR)(New Criteria(pAccntCode, pTreference, pJrnalNo, pJrnalLine, vLDG))
    End Function

    ''' <summary>
    ''' The string ID is split into its four parts. The padded journal and line text is converted to
    ''' Int32, so "0000042" becomes 42.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As ESR
        Dim collection As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _pAccntCode As String = collection.Item(0).Value.Trim()
        Dim _pTreference As String = collection.Item(1).Value.TrimEnd
        Dim _pJrnalNo As Int32 = collection.Item(2).Value.Trim
        Dim _pJrnalLine As Int32 = collection.Item(3).Value.Trim
        Return NewESR(_pAccntCode, _pTreference, _pJrnalNo, _pJrnalLine)
    End Function

    ''' <summary>
    ''' An empty ledger argument means the current context ledger. The Criteria constructor removes
    ''' each "A" before the fetch builds its key.
    ''' </summary>
    Public Shared Function GetESR(ByVal pAccntCode As String, ByVal pTreference As String, ByVal pJrnalNo As Int32, ByVal pJrnalLine As Int32, Optional ByVal pLDG As String = "") As ESR
        If String.IsNullOrEmpty(pLDG) Then pLDG = velvatixContext.CurrentLDG
        Return DataPortal.Fetch(Of ESR)(New Criteria(pAccntCode, pTreference, pJrnalNo, pJrnalLine, pLDG))
    End Function

    ''' <summary>
    ''' This parses the GetIdValue form and always fetches in the current context ledger.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As ESR
        Dim collection As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _pAccntCode As String = collection.Item(0).Value.Trim()
        Dim _pTreference As String = collection.Item(1).Value.TrimEnd
        Dim _pJrnalNo As Int32 = collection.Item(2).Value.Trim
        Dim _pJrnalLine As Int32 = collection.Item(3).Value.Trim
        Return GetESR(_pAccntCode, _pTreference, _pJrnalNo, _pJrnalLine, velvatixContext.CurrentLDG)
    End Function

    ''' <summary>
    ''' The row is deleted without loading the object first. An empty ledger falls back to the
    ''' context ledger, and a key with no row deletes nothing.
    ''' </summary>
    Public Shared Sub DeleteESR(ByVal pAccntCode As String, ByVal pTreference As String, ByVal pJrnalNo As Int32, ByVal pJrnalLine As Int32, Optional ByVal pLDG As String = "")
        If String.IsNullOrEmpty(pLDG) Then pLDG = velvatixContext.CurrentLDG
        DataPortal.Delete(New Criteria(pAccntCode, pTreference, pJrnalNo, pJrnalLine, pLDG))
    End Sub

    ''' <summary>
    ''' Deletes, for one journal number, every row in the current BE that matches a key pattern
    ''' whose last part is "H".
    ''' </summary>
    Public Shared Sub DeleteHoldESR(ByVal pJrnalNo As Int32)
        Dim _fields As String = "Dummy"
        ' The account, reference and line parts are filled only with underscore characters. SQL
        ' LIKE treats each one as a single-character wildcard, so only the journal number part is
        ' fixed.
        ClassSchema(Of ESR).SetSubData("_accntCode", FitLeft("_", 15, "_"c), _fields)
        ClassSchema(Of ESR).SetSubData("_treference", FitLeft("_", 15, "_"c), _fields)
        ClassSchema(Of ESR).SetSubData("_jrnalNo", String.Format("{0:0000000}", pJrnalNo), _fields)
        ClassSchema(Of ESR).SetSubData("_jrnalLine", FitLeft("_", 7, "_"c), _fields)
        ' "H" goes where the ledger suffix goes in the keys built by the other methods.
        _fields &= "H"
        Dim vSQL As String
        vSQL = <Script>
DELETE SSRFMSC WHERE (SUN_TB = 'ESR') AND (SUN_DB = '<%= velvatixContext.CurrentBECode %>') AND (KEY_FIELDS LIKE '<%= _fields %>')                          
                          </Script>.Value
        SQLCommander.RunInsertUpdate(vSQL, "", 0)
    End Sub

    ''' <summary>
    ''' Save refuses an object that is not dirty or is invalid. It normalises the ledger and then
    ''' closes any open edit level. CSLA's base Save rejects an object that is still being edited.
    ''' </summary>
    Public Overloads Overrides Function Save() As ESR
        If Not IsDirty Then Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(_SUNTB)))
        ' This keeps the key suffix the same as the one DataPortal_Fetch and DataPortal_Delete
        ' build, whatever way _LDG was set.
        _LDG = _LDG.Replace("A", String.Empty)
        ApplyEdit()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' The new ID is split and the copy is made in this object's own ledger, not in the context
    ''' ledger.
    ''' </summary>
    Public Function CloneESR(ByVal ID As String) As ESR
        Dim collection As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _pAccntCode As String = collection.Item(0).Value.Trim()
        Dim _pTreference As String = collection.Item(1).Value.TrimEnd
        Dim _pJrnalNo As Int32 = collection.Item(2).Value.Trim
        Dim _pJrnalLine As Int32 = collection.Item(3).Value.Trim
        Return CloneESR(_pAccntCode, _pTreference, _pJrnalNo, _pJrnalLine, _LDG)
    End Function

    ''' <summary>
    ''' A copy of this object is given a new key and ledger. It is then marked new, its rules are
    ''' re-run against the copied descriptions, and its edit level is closed so it can be saved
    ''' right away.
    ''' </summary>
    Public Function CloneESR(ByVal pAccntCode As String, ByVal pTreference As String, ByVal pJrnalNo As Int32, ByVal pJrnalLine As Int32, Optional ByVal pLedger As String = "") As ESR
        If String.IsNullOrEmpty(pLedger) Then pLedger = velvatixContext.CurrentLDG
        ' CSLA's Clone makes a deep copy through serialization. The original is not changed by the
        ' assignments that follow.
        Dim o As ESR = MyBase.Clone
        o._LDG = pLedger
        o._accntCode = pAccntCode
        o._treference = pTreference
        o._jrnalNo = pJrnalNo
        o._jrnalLine = pJrnalLine
        ' MarkNew makes the copy count as new and dirty, so saving it runs DataPortal_Insert. With
        ' all descriptions empty, that insert writes nothing.
        o.MarkNew()
        o.ValidationRules.CheckRules()
        o.ApplyEdit()
        Return o
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal makes creation run on the client. No database call is made here.
    ''' </summary>
    <RunLocal()> _
    Private Shadows Sub DataPortal_Create(ByVal criteria As Criteria)
        _accntCode = criteria._accntCode
        _treference = criteria._treference
        _jrnalNo = criteria._jrnalNo
        _jrnalLine = criteria._jrnalLine
        ' Rules are checked at once so that required fields are reported as broken on a new object
        ' before anything is edited.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' The exact key string is built and the one matching row is read, if there is one. If no row
    ''' matches, the key fields keep their constructor defaults and no error is raised. If several
    ''' rows match, the last one read wins.
    ''' </summary>
    Private Shadows Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim _criteriaFields As String = String.Empty
            ClassSchema(Of ESR).SetSubData("_accntCode", criteria._accntCode, _criteriaFields)
            ClassSchema(Of ESR).SetSubData("_treference", criteria._treference, _criteriaFields)
            ClassSchema(Of ESR).SetSubData("_jrnalNo", String.Format("{0:0000000}", criteria._jrnalNo), _criteriaFields)
            ClassSchema(Of ESR).SetSubData("_jrnalLine", String.Format("{0:0000000}", criteria._jrnalLine), _criteriaFields)
            ' The ledger suffix must be built exactly as in DataPortal_Insert, or the exact
            ' KEY_FIELDS match finds nothing.
            _criteriaFields &= criteria._LDG.Replace("A", String.Empty)
            ' The filter uses this object's _DTB, which the constructor took from the context, not
            ' a value from the criteria.
            Dim q = From _ESR In ctx.DataContext.SSRFMSCs _
                    Where _ESR.SUN_DB = Me._DTB AndAlso _ESR.SUN_TB = _SUNTB AndAlso _ESR.KEY_FIELDS = _criteriaFields
            ' _data keeps the raw SUN_DATA. DataPortal_Insert later writes the descriptions into
            ' this same string, so any parts of SUN_DATA outside the six description fields are
            ' carried through an update.
            For Each row As SSRFMSC In q
                _data = row.SUN_DATA.TrimEnd
                _accntCode = ClassSchema(Of ESR).GetSubData("_accntCode", row.KEY_FIELDS).TrimEnd
                _treference = ClassSchema(Of ESR).GetSubData("_treference", row.KEY_FIELDS).TrimEnd
                _jrnalNo = ClassSchema(Of ESR).GetSubData("_jrnalNo", row.KEY_FIELDS).TrimEnd
                _jrnalLine = ClassSchema(Of ESR).GetSubData("_jrnalLine", row.KEY_FIELDS).TrimEnd
                _extDescriptn1 = ClassSchema(Of ESR).GetSubData("_extDescriptn1", row.SUN_DATA).TrimEnd()
                _extDescriptn2 = ClassSchema(Of ESR).GetSubData("_extDescriptn2", row.SUN_DATA).TrimEnd()
                _extDescriptn3 = ClassSchema(Of ESR).GetSubData("_extDescriptn3", row.SUN_DATA).TrimEnd()
                _extDescriptn4 = ClassSchema(Of ESR).GetSubData("_extDescriptn4", row.SUN_DATA).TrimEnd()
                _extDescriptn5 = ClassSchema(Of ESR).GetSubData("_extDescriptn5", row.SUN_DATA).TrimEnd()
                _extDescriptn6 = ClassSchema(Of ESR).GetSubData("_extDescriptn6", row.SUN_DATA).TrimEnd()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Insert and update share this one stored-procedure call. It builds the key the same way as
    ''' the fetch and delete paths, writes the six descriptions into _data, and stamps the row with
    ''' today's date through ToSunDate.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim _actionName As String = String.Empty
            ClassSchema(Of ESR).SetSubData("_accntCode", _accntCode, _actionName)
            ClassSchema(Of ESR).SetSubData("_treference", _treference, _actionName)
            ClassSchema(Of ESR).SetSubData("_jrnalNo", JrnalNo, _actionName)
            ClassSchema(Of ESR).SetSubData("_jrnalLine", JrnalLine, _actionName)
            ' _data is not cleared first. For a fetched object it still holds the row's SUN_DATA,
            ' and only the description parts are replaced.
            ClassSchema(Of ESR).SetSubData("_extDescriptn1", _extDescriptn1, _data)
            ClassSchema(Of ESR).SetSubData("_extDescriptn2", _extDescriptn2, _data)
            ClassSchema(Of ESR).SetSubData("_extDescriptn3", _extDescriptn3, _data)
            ClassSchema(Of ESR).SetSubData("_extDescriptn4", _extDescriptn4, _data)
            ClassSchema(Of ESR).SetSubData("_extDescriptn5", _extDescriptn5, _data)
            ClassSchema(Of ESR).SetSubData("_extDescriptn6", _extDescriptn6, _data)
            _actionName &= _LDG.Replace("A", String.Empty)
            ' The only write skipped is a new object whose data trims to nothing. An existing
            ' object with blank data is still written, which leaves rows with empty SUN_DATA that
            ' ClearDown removes.
            If Not (String.IsNullOrEmpty(_data.TrimEnd) AndAlso Me.IsNew) Then ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, _SUNTB, _actionName, _LDG, Today.ToSunDate, _data)
        End Using
    End Sub

    ''' <summary>
    ''' The insert/update procedure handles both cases, so updating is the same call as inserting.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' The object's own key and ledger are passed on. The Criteria constructor removes each "A"
    ''' from the ledger.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_accntCode, _treference, _jrnalNo, _jrnalLine, _LDG))
    End Sub

    ''' <summary>
    ''' The key is built as in DataPortal_Fetch. Every matching row for this BE and SUN_TB is
    ''' deleted through LINQ to SQL, and no match means no change.
    ''' </summary>
    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()
            Dim _criteriaFieldValues As String = String.Empty
            ClassSchema(Of ESR).SetSubData("_accntCode", criteria._accntCode, _criteriaFieldValues)
            ClassSchema(Of ESR).SetSubData("_treference", criteria._treference, _criteriaFieldValues)
            ClassSchema(Of ESR).SetSubData("_jrnalNo", String.Format("{0:0000000}", criteria._jrnalNo), _criteriaFieldValues)
            ClassSchema(Of ESR).SetSubData("_jrnalLine", String.Format("{0:0000000}", criteria._jrnalLine), _criteriaFieldValues)
            _criteriaFieldValues &= criteria._LDG.Replace("A", String.Empty)
            Dim q = From _ESR In ctx.DataContext.SSRFMSCs _
                            Where _ESR.SUN_DB = _DTB AndAlso _
                            _ESR.SUN_TB = _SUNTB AndAlso _
                            _ESR.KEY_FIELDS = _criteriaFieldValues
            ' DeleteAllOnSubmit only queues the rows to delete. Nothing reaches the database until
            ' SubmitChanges on the next line.
            ctx.DataContext.SSRFMSCs.DeleteAllOnSubmit(q)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' The four parts are passed on as strings. VB converts the journal and line text to the Int32
    ''' parameters of the overload below.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim collection As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _pAccntCode As String = collection.Item(0).Value.Trim()
        Dim _pTreference As String = collection.Item(1).Value.TrimEnd
        Dim _pJrnalNo As String = collection.Item(2).Value.Trim
        Dim _pJrnalLine As String = collection.Item(3).Value.Trim
        Return Exists(_pAccntCode, _pTreference, _pJrnalNo, _pJrnalLine)
    End Function

    ''' <summary>
    ''' An empty BE or ledger argument falls back to the current context. The check runs through the
    ''' DataPortal as a command, so it works whether the data portal is local or remote.
    ''' </summary>
    Public Shared Function Exists(ByVal pAccntCode As String, ByVal pTreference As String, ByVal pJrnalNo As Int32, ByVal pJrnalLine As Int32, Optional ByVal pDTB As String = "", Optional ByVal pLDG As String = "") As Boolean
        If String.IsNullOrEmpty(pDTB) Then pDTB = velvatixContext.CurrentBECode
        If String.IsNullOrEmpty(pLDG) Then pLDG = velvatixContext.CurrentLDG
        Dim cmd As New ExistsCommand(pAccntCode, pTreference, pJrnalNo, pJrnalLine)
        cmd._DTB = pDTB
        cmd._LDG = pLDG
        ' DataPortal.Execute returns the command object after it has run. It must be assigned back
        ' here, or Exists would read the copy that never executed.
        cmd = DataPortal.Execute(cmd)
        Return cmd.Exists
    End Function

    ''' <summary>
    ''' This carries the key and ledger to the DataPortal_ methods. The ledger is stored with each
    ''' "A" removed, so every caller gives the same key suffix.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _LDG As String = String.Empty
        Public _accntCode As String = String.Empty
        Public _treference As String = String.Empty
        Public _jrnalNo As Int32
        Public _jrnalLine As Int32
        Public Sub New(ByVal pAccntCode As String, ByVal pTreference As String, ByVal pJrnalNo As Int32, ByVal pJrnalLine As Int32, ByVal pLDG As String)
            _accntCode = pAccntCode
            _treference = pTreference
            _jrnalNo = pJrnalNo
            _jrnalLine = pJrnalLine
            _LDG = pLDG.Replace("A", String.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' A CSLA command that counts the rows with a given key in a given BE and ledger. The count is
    ''' computed on the server, and only the boolean result comes back.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase
        Public _DTB As String = String.Empty
        Public _LDG As String = String.Empty
        Public _accntCode As String = String.Empty
        Public _treference As String = String.Empty
        Public _jrnalNo As Int32
        Public _jrnalLine As Int32

        ' used to return the value across the network
        ' after the server-side DataPortal_XYZ method
        ' has been called
        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        ' used to pass parameters to the server-side
        ' DataPortal_XYZ method
        Public Sub New(ByVal pAccntCode As String, ByVal pTreference As String, ByVal pJrnalNo As Int32, ByVal pJrnalLine As Int32)
            ' The constructor's BE value is a default. Shared Exists overwrites _DTB and _LDG
            ' before running the command.
            _DTB = velvatixContext.CurrentBECode
            _accntCode = pAccntCode
            _treference = pTreference
            _jrnalNo = pJrnalNo
            _jrnalLine = pJrnalLine
        End Sub

        ' the server-side implementation of the task
        Protected Overrides Sub DataPortal_Execute()
            ' perform the query in the database
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim _criteriaFieldValues As String = String.Empty
                ClassSchema(Of ESR).SetSubData("_accntCode", _accntCode, _criteriaFieldValues)
                ClassSchema(Of ESR).SetSubData("_treference", _treference, _criteriaFieldValues)
                ClassSchema(Of ESR).SetSubData("_jrnalNo", String.Format("{0:0000000}", _jrnalNo), _criteriaFieldValues)
                ClassSchema(Of ESR).SetSubData("_jrnalLine", String.Format("{0:0000000}", _jrnalLine), _criteriaFieldValues)
                ' The ledger is stripped of "A" here because, unlike Criteria, the command keeps
                ' the ledger it was given.
                _criteriaFieldValues &= _LDG.Replace("A", String.Empty)
                _LDG = _LDG.Replace("A", String.Empty)
                Dim q = From _row In ctx.DataContext.SSRFMSCs _
                                Where _row.SUN_DB = _DTB AndAlso _
                                _row.SUN_TB = _SUNTB AndAlso _
                                _row.KEY_FIELDS = _criteriaFieldValues
                ' Count runs as a SQL COUNT, so rows are counted but not loaded.
                mExists = q.Count > 0
            End Using
        End Sub
    End Class

#End Region

#Region " Custom Implementation IGenPartObject "

    ''' <summary>
    ''' This is the interface form of CloneESR(ID). It splits the new ID and keeps this object's
    ''' ledger.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Dim collection As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _pAccntCode As String = collection.Item(0).Value.Trim()
        Dim _pTreference As String = collection.Item(1).Value.TrimEnd
        Dim _pJrnalNo As Int32 = collection.Item(2).Value.Trim
        Dim _pJrnalLine As Int32 = collection.Item(3).Value.Trim
        Return CloneESR(_pAccntCode, _pTreference, _pJrnalNo, _pJrnalLine, _LDG)
    End Function

    ''' <summary>
    ''' Fetches by ID string in the current context ledger. The interface method below calls through
    ''' to it.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Returns the command names as an array.
    ''' </summary>
    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        ' In VB, Dim (6) gives seven elements, indexes 0 to 6, and each one is filled below.
        Dim _listOfMyCommands(6) As String
        _listOfMyCommands(0) = "Amend"
        _listOfMyCommands(1) = "Delete"
        _listOfMyCommands(2) = "|"
        _listOfMyCommands(3) = "TransferIn"
        _listOfMyCommands(4) = "TransferOut"
        _listOfMyCommands(5) = "|"
        _listOfMyCommands(6) = "ClearDown"
        Return _listOfMyCommands
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return GetType(ESR).ToString()
    End Function

    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return GetType(ESR).ToString.Leaf
    End Function

    ''' <summary>
    ''' The list comes from ESRInfoList, not from this object's data.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return ESRInfoList.GetESRInfoList
    End Function

#End Region

#Region "Batch Creation / Reversing "

    ''' <summary>
    ''' One ESR is built for each journal line that has at least one description. BE, ledger and
    ''' journal number come from the journal, and the other values come from the line.
    ''' </summary>
    Public Shared Function NewESRs(ByVal _ji As JI) As List(Of ESR)
        Dim _ESRs As New List(Of ESR)
        For Each _jl As JILine In _ji
            Dim _ESR As New ESR
            _ESR._DTB = _ji.DTB
            _ESR._LDG = _ji.LDG
            _ESR._jrnalNo = _ji.JrnalNo
            _ESR._jrnalLine = _jl._jrnalLine
            _ESR._accntCode = _jl.AccntCode
            _ESR._treference = _jl.Treference
            _ESR._extDescriptn1 = _jl.ExtDescriptn1
            _ESR._extDescriptn2 = _jl.ExtDescriptn2
            _ESR._extDescriptn3 = _jl.ExtDescriptn3
            _ESR._extDescriptn4 = _jl.ExtDescriptn4
            _ESR._extDescriptn5 = _jl.ExtDescriptn5
            _ESR._extDescriptn6 = _jl.ExtDescriptn6
            ' A line whose six descriptions are all empty or Nothing makes no object, so nothing
            ' is saved for it.
            If String.IsNullOrEmpty(_ESR._extDescriptn1) AndAlso String.IsNullOrEmpty(_ESR._extDescriptn2) AndAlso _
                String.IsNullOrEmpty(_ESR._extDescriptn3) AndAlso String.IsNullOrEmpty(_ESR._extDescriptn4) AndAlso _
                String.IsNullOrEmpty(_ESR._extDescriptn5) AndAlso String.IsNullOrEmpty(_ESR._extDescriptn6) Then
            Else
                ' Objects from the constructor are old and clean, so MarkDirty is needed for them
                ' to save. Being old, saving goes through DataPortal_Update, and the insert/update
                ' call runs even if the data is blank.
                _ESR.MarkDirty()
                _ESRs.Add(_ESR)
            End If
        Next
        Return _ESRs
    End Function

    ''' <summary>
    ''' Checks the file name and existence through ExceptionThower.BusinessRuleStop, then loads the
    ''' XML and passes it to NewPROs.
    ''' </summary>
    Public Shared Function NewESRs(ByVal iFileName As String) As List(Of ESR)
        If String.IsNullOrEmpty(iFileName) Then ExceptionThower.BusinessRuleStop("File name is empty")
        If Not My.Computer.FileSystem.FileExists(iFileName) Then ExceptionThower.BusinessRuleStop("File Not Found")
        Dim xmlDoc As XDocument = XDocument.Load(iFileName)
        Return NewPROs(xmlDoc)
    End Function

    ''' <summary>
    ''' Collects every element named "velvatix.BO.LA.ESR" with no namespace, at any depth. A null
    ''' document gives an empty list.
    ''' </summary>
    Private Shared Function NewPROs(ByVal pXDoc As XDocument) As List(Of ESR)
        Dim _ESRs As New List(Of ESR)
        If pXDoc Is Nothing Then Return _ESRs
        ' Elements in a namespace, or with a differently cased name, are not matched by XName.Get
        ' with an empty namespace.
        Dim _SDDs As IEnumerable(Of XElement) = From element In pXDoc.Descendants(XName.Get("velvatix.BO.LA.ESR", "")) _
                                                Select element
        For Each prop As XElement In _SDDs
            Try
                Dim _SDD As ESR = NewESR(prop)
                If _SDD IsNot Nothing Then _ESRs.Add(_SDD)
            Catch ex As Exception
                ' A failed element is reported with its JrnalNo and JrnalLine attributes and the
                ' inner message, so the bad record can be found in the file.
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Import Ext Description of {0}-{1} failed.{2}"), prop.@JrnalNo, prop.@JrnalLine, ex.Message)
            End Try
        Next
        Return _ESRs
    End Function

    ''' <summary>
    ''' Reads the key and description values from attributes. BE and ledger come from the
    ''' constructor's context values, and the object is marked new, so saving it inserts.
    ''' </summary>
    Private Shared Function NewESR(ByVal pXElement As XElement) As ESR
        Dim _ESR As New ESR
        Dim vDTB As String = velvatixContext.CurrentBECode
        Dim vLDG As String = velvatixContext.CurrentLDG.Replace("A", String.Empty)
        _ESR._accntCode = pXElement.@AccntCode
        _ESR._treference = pXElement.@Treference
        ' A missing attribute is Nothing, which CType turns into 0. Non-numeric text throws, and
        ' NewPROs reports that.
        _ESR._jrnalNo = CType(pXElement.@JrnalNo, Int32)
        _ESR._jrnalLine = CType(pXElement.@JrnalLine, Int32)
        _ESR._extDescriptn1 = DNz(pXElement.@ExtDescriptn1, String.Empty)
        _ESR._extDescriptn2 = DNz(pXElement.@ExtDescriptn2, String.Empty)
        _ESR._extDescriptn3 = DNz(pXElement.@ExtDescriptn3, String.Empty)
        _ESR._extDescriptn4 = DNz(pXElement.@ExtDescriptn4, String.Empty)
        _ESR._extDescriptn5 = DNz(pXElement.@ExtDescriptn5, String.Empty)
        _ESR._extDescriptn6 = DNz(pXElement.@ExtDescriptn6, String.Empty)
        ' Being new, an object with all descriptions empty is skipped by DataPortal_Insert when
        ' saved.
        _ESR.MarkNew()
        Return _ESR
    End Function

    ''' <summary>
    ''' Each value is read only when the dictionary contains the column's name. The dictionary's
    ''' integer values are never read.
    ''' </summary>
    Private Shared Function NewESR(ByVal row As DataRow, ByVal dic As Dictionary(Of String, Int32)) As ESR
        Dim _ESR As New ESR
        Dim vDTB As String = velvatixContext.CurrentBECode
        Dim vLDG As String = velvatixContext.CurrentLDG.Replace("A", String.Empty)
        ' A column not listed keeps its default: an empty string or 0. The account and reference
        ' are trimmed on both sides here.
        If dic.ContainsKey("AccntCode") Then _ESR._accntCode = row("AccntCode").ToString.Trim
        If dic.ContainsKey("Treference") Then _ESR._treference = row("Treference").ToString.Trim
        If dic.ContainsKey("JrnalNo") Then _ESR._jrnalNo = CType(row("JrnalNo"), Int32)
        If dic.ContainsKey("JrnalLine") Then _ESR._jrnalLine = CType(row("JrnalLine"), Int32)
        If dic.ContainsKey("ExtDescriptn1") Then _ESR._extDescriptn1 = DNz(row("ExtDescriptn1").ToString, String.Empty)
        If dic.ContainsKey("ExtDescriptn2") Then _ESR._extDescriptn2 = DNz(row("ExtDescriptn2").ToString, String.Empty)
        If dic.ContainsKey("ExtDescriptn3") Then _ESR._extDescriptn3 = DNz(row("ExtDescriptn3").ToString, String.Empty)
        If dic.ContainsKey("ExtDescriptn4") Then _ESR._extDescriptn4 = DNz(row("ExtDescriptn4").ToString, String.Empty)
        If dic.ContainsKey("ExtDescriptn5") Then _ESR._extDescriptn5 = DNz(row("ExtDescriptn5").ToString, String.Empty)
        If dic.ContainsKey("ExtDescriptn6") Then _ESR._extDescriptn6 = DNz(row("ExtDescriptn6").ToString, String.Empty)
        _ESR.MarkNew()
        Return _ESR
    End Function

#End Region

#Region " Cleardown "
    ''' <summary>
    ''' Deletes every ESR row in the current BE whose SUN_DATA equals an empty string. The result of
    ''' RunInsertUpdate is returned as is.
    ''' </summary>
    Public Shared Function ClearDown() As Int32
        Dim vSQL As String
        ' SQL Server ignores trailing spaces when comparing with '', so SUN_DATA made only of
        ' spaces also matches.
        vSQL = <Script> DELETE FROM SSRFMSC WHERE [SUN_TB] = 'ESR' AND [SUN_DB] = '<%= velvatixContext.CurrentBECode %>' AND [SUN_DATA] = '' </Script>.Value
        Return SQLCommander.RunInsertUpdate(vSQL, "", 0)
    End Function

    ''' <summary>
    ''' Finds 14-digit key endings in the current BE that appear on more than one row. It turns each
    ''' one into a journal number, rebuilds that journal's ESR rows against the ledger table, and
    ''' returns the total removed.
    ''' </summary>
    Public Shared Function ClearDownOrphanESR() As Int32
        Dim vSQL As String
        ' The last 14 characters of the trimmed key are grouped. Only keys ending in 14 digits are
        ' included, and only groups with more than one row are returned.
        vSQL = <Script>SELECT right(rtrim(KEY_FIELDS),14), count(*) as rec
  FROM [dbo].[SSRFMSC]
  where SUN_DB='<%= velvatixContext.CurrentBECode %>' AND SUN_TB='ESR' AND KEY_FIELDS LIKE '%[0-9][0-9][0-9][0-9][0-9][0-9][0-9][0-9][0-9][0-9][0-9][0-9][0-9][0-9]'
  group by right(rtrim(KEY_FIELDS),14)
  having count(*) > 1</Script>.Value.Trim
        Dim dt As DataTable = SQLCommander.Extract(vSQL, "", 0)
        TextLogger.Debug(dt)
        Dim al As New List(Of Int32)
        For Each row As DataRow In dt.Rows
            ' Each 14-digit ending is passed through StrUtilities.FitLeft to seven characters with
            ' "0" padding and then converted to an integer, which is used as the journal number.
            Dim _jno As Int32 = StrUtilities.FitLeft(row(0).ToString, 7, "0"c).ToInteger
            al.Add(_jno)
        Next
        TextLogger.Debug("Orphan ESR :{0}", al.Count)
        Dim Cnt As Int32
        ' The log is flushed after each journal, so progress is recorded even if a later journal
        ' fails.
        For Each _jno As Int32 In al
            TextLogger.Debug("Clear orphan ESR for journal # {0}", _jno)
            Cnt += ClearESRForJournal(_jno)
            TextLogger.Flush()
        Next
        TextLogger.Debug("Remove {0} orphan records", Cnt)
        Return Cnt
    End Function

    ''' <summary>
    ''' Builds the expected key of every line in the journal. It then deletes rows in the journal's
    ''' BE for that journal number whose key is not in that list.
    ''' </summary>
    Public Shared Function ClearESRForJournal(ByVal _j As J) As Int32
        Dim _keys As New List(Of String)
        For Each _jl As JLine In _j.Lines
            Dim _keyfields As String = String.Empty
            ClassSchema(Of ESR).SetSubData("_accntCode", _jl.AccntCode, _keyfields)
            ClassSchema(Of ESR).SetSubData("_treference", _jl.Treference, _keyfields)
            ClassSchema(Of ESR).SetSubData("_jrnalNo", String.Format("{0:0000000}", _j.JrnalNo), _keyfields)
            ClassSchema(Of ESR).SetSubData("_jrnalLine", String.Format("{0:0000000}", _jl.JrnalLine), _keyfields)
            _keyfields &= Context.velvatixContext.CurrentLDG.Replace("A", String.Empty)
            ' Single quotes inside a key are doubled so that each key is a valid SQL string
            ' literal in the NOT IN list.
            _keys.Add(String.Format("'{0}'", _keyfields.Replace("'", "''")))
        Next
        ' A journal with no lines deletes nothing, and the function returns the Int32 default of
        ' 0.
        If _keys.Count > 0 Then
            Dim _notIN As String = String.Join(",", _keys.ToArray)
            Dim _jno As String = String.Format("{0:0000000}", _j.JrnalNo)
            Dim vSQL As String
            ' For journal 42 the pattern is '%0000042' followed by seven digit classes. It matches
            ' keys that end with the journal number and then a seven-digit line.
            vSQL = <Script>DELETE [dbo].[SSRFMSC] WHERE SUN_DB='<%= _j._DTB %>' AND SUN_TB='ESR' AND KEY_FIELDS LIKE '%<%= _jno %>[0-9][0-9][0-9][0-9][0-9][0-9][0-9]' 
                                  AND NOT KEY_FIELDS IN (<%= _notIN %>)
                          </Script>.Value.Trim
            Return SQLCommander.RunInsertUpdate(vSQL, "", 0)
        Else
            ' No record to delete
        End If
    End Function

    ''' <summary>
    ''' Like the journal overload, but the kept keys come from rows read out of the ledger table.
    ''' The delete is scoped to the current BE and ledger.
    ''' </summary>
    Public Shared Function ClearESRForJournal(ByVal jno As Int32) As Int32
        Dim vSQL As String
        ' The table name is built from the current ledger, with each "A" replaced by "L", followed
        ' by the BE code.
        vSQL = <Script>SELECT JRNAL_NO,JRNAL_LINE,ACCNT_CODE,TREFERENCE FROM SA<%= velvatixContext.CurrentLDG.Replace("A", "L") %>FLDG<%= velvatixContext.CurrentBECode %> WHERE JRNAL_NO=<%= jno %></Script>.Value.Trim
        Dim dt As DataTable = SQLCommander.Extract(vSQL, "", 0)
        Dim _keys As New List(Of String)
        For Each row As DataRow In dt.Rows
            Dim _keyfields As String = String.Empty
            ClassSchema(Of ESR).SetSubData("_accntCode", DNz(row("ACCNT_CODE"), String.Empty), _keyfields)
            ClassSchema(Of ESR).SetSubData("_treference", DNz(row("TREFERENCE"), String.Empty), _keyfields)
            ClassSchema(Of ESR).SetSubData("_jrnalNo", String.Format("{0:0000000}", DNz(row("JRNAL_NO"), 0).ToInteger), _keyfields)
            ClassSchema(Of ESR).SetSubData("_jrnalLine", String.Format("{0:0000000}", DNz(row("JRNAL_LINE"), 0).ToInteger), _keyfields)
            _keyfields &= Context.velvatixContext.CurrentLDG.Replace("A", String.Empty)
            _keys.Add(String.Format("'{0}'", _keyfields.Replace("'", "''")))
        Next
        ' If the journal has no ledger rows, nothing is deleted and 0 is returned. Without a NOT
        ' IN list, every ESR row for the journal would otherwise be removed.
        If _keys.Count > 0 Then
            Dim _notIN As String = String.Join(",", _keys.ToArray)
            Dim _jno As String = String.Format("{0:0000000}", jno)
            vSQL = <Script>DELETE [dbo].[SSRFMSC] WHERE SUN_DB='<%= velvatixContext.CurrentBECode %>' AND SUN_TB='ESR' AND KEY_FIELDS LIKE '%<%= _jno %>[0-9][0-9][0-9][0-9][0-9][0-9][0-9]' 
                                  AND NOT KEY_FIELDS IN (<%= _notIN %>)
                          </Script>.Value.Trim
            Return SQLCommander.RunInsertUpdate(vSQL, "", 0)
        Else
            ' No record to delete
        End If
    End Function

#End Region

End Class
End Namespace
