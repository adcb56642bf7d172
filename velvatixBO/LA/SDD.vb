' Maintains one reference record, keyed by a code, in the shared velvatix_RFMSCs table, where rows
' are picked by VELVATIX_DB equal to _DTB (taken from velvatixContext.CurrentBECode) and
' VELVATIX_TB equal to the fixed tag "SDD". Apart from the code, the lookup text and the update
' date, the record's thirty-five text values are packed into one XML document under an SD root and
' kept in the PSM_DATA column. DataPortal_Fetch parses that document back into fields, and
' DataPortal_Insert rebuilds it in full on every save. Callers get instances only through the
' shared factory methods, which go through the CSLA data portal to the private DataPortal_
' methods. Validation rules come from a field schema, and Save plus each data portal call
' completing on the server clear the cached SDDInfoList.
Imports velvatix.Helper.Context
Imports velvatix.Helper.SatResourceProxy
Imports Csla
Imports Csla.Validation
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper

Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.spcExtensions
Imports System.Linq.Expressions

Imports velvatix.Helper.Action
Namespace LA
''' <summary>
''' Implements IGenPartObject so generic screens can fetch, clone, list and name the object without
''' knowing its type, and IComparable so instances order by their trimmed code.
''' </summary>
<Serializable()> _
Public Class SDD : Inherits BusinessBase(Of SDD)
    Implements IGenPartObject, IComparable
    ''' <summary>
    ''' Matched against VELVATIX_DB in every query and passed first to the insert/update procedure;
    ''' set from velvatixContext.CurrentBECode when the constructor runs, on whichever side creates
    ''' the object.
    ''' </summary>
    Private _DTB As String = String.Empty
    ''' <summary>
    ''' Matched against VELVATIX_TB so this type's rows are kept apart from other rows in the same
    ''' table; also used as the resource key for the type's display name in error messages.
    ''' </summary>
    Private Const _SUNTB As String = "SDD"
#Region " Business Methods "

    ''' <summary>
    ''' Key code; set only by DataPortal_Create, DataPortal_Fetch and CloneSDD, never by a property
    ''' setter, so a loaded record's key cannot be edited in place.
    ''' </summary>
    Private _sdCode As String = String.Empty



''' <summary>
''' Marks the property as the primary key, and not a database-generated value, for data-bound
''' designers.
''' </summary>
<System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property SdCode() As String
        Get
            Return _sdCode
        End Get
    End Property

    Private _lookUp As String = String.Empty
    ''' <summary>
    ''' Stored in its own LOOKUP column rather than in the XML document; trailing spaces are cut off
    ''' on fetch.
    ''' </summary>
    Public Property LookUp() As String
        Get
            Return _lookUp
        End Get
        Set(ByVal value As String)
            ' With True as the second argument, CSLA throws when the current user may not write
            ' this property, so the value is left unchanged.
            CanWriteProperty("LookUp", True)
            ' Nothing becomes an empty string, so the field never holds Nothing and the Equals
            ' call below cannot fail.
            If value Is Nothing Then value = String.Empty
            ' Only a real change marks the object dirty and reruns its rules; assigning the same
            ' text again leaves IsDirty as it was.
            If Not _lookUp.Equals(value) Then
                _lookUp = value
                PropertyHasChanged("LookUp")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set only from the UPDATED column in DataPortal_Fetch; a save sends today's date to the
    ''' database but does not change this field.
    ''' </summary>
    Private _updated As velvatix.Helper.SmartDate
    Public ReadOnly Property Updated() As String
        Get
            Return _updated.Text
        End Get
    End Property
    'Desc1
    Private _desc1 As String = String.Empty
    ''' <summary>
    ''' Desc1 through Sample6 form six groups of description, regex and sample text; each is saved
    ''' as an XML element of the same name inside PSM_DATA.
    ''' </summary>
    Public Property Desc1() As String
        Get
            Return _desc1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Desc1", True)
            If value Is Nothing Then value = String.Empty
            If Not _desc1.Equals(value) Then
                _desc1 = value
                PropertyHasChanged("Desc1")
            End If
        End Set
    End Property

    'Regex1
    Private _regex1 As String = String.Empty
    ''' <summary>
    ''' Holds the regex text only; patterns that the validation rules check come from the class
    ''' schema, not from this value.
    ''' </summary>
    Public Property Regex1() As String
        Get
            Return _regex1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Regex1", True)
            If value Is Nothing Then value = String.Empty
            If Not _regex1.Equals(value) Then
                _regex1 = value
                PropertyHasChanged("Regex1")
            End If
        End Set
    End Property


    'Sample1
    Private _sample1 As String = String.Empty
    Public Property Sample1() As String
        Get
            Return _sample1
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Sample1", True)
            If value Is Nothing Then value = String.Empty
            If Not _sample1.Equals(value) Then
                _sample1 = value
                PropertyHasChanged("Sample1")
            End If
        End Set
    End Property

    'Desc2
    Private _desc2 As String = String.Empty
    Public Property Desc2() As String
        Get
            Return _desc2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Desc2", True)
            If value Is Nothing Then value = String.Empty
            If Not _desc2.Equals(value) Then
                _desc2 = value
                PropertyHasChanged("Desc2")
            End If
        End Set
    End Property

    'Regex2
    Private _regex2 As String = String.Empty
    Public Property Regex2() As String
        Get
            Return _regex2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Regex2", True)
            If value Is Nothing Then value = String.Empty
            If Not _regex2.Equals(value) Then
                _regex2 = value
                PropertyHasChanged("Regex2")
            End If
        End Set
    End Property


    'Sample2
    Private _sample2 As String = String.Empty
    Public Property Sample2() As String
        Get
            Return _sample2
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Sample2", True)
            If value Is Nothing Then value = String.Empty
            If Not _sample2.Equals(value) Then
                _sample2 = value
                PropertyHasChanged("Sample2")
            End If
        End Set
    End Property


    'Desc3
    Private _desc3 As String = String.Empty
    Public Property Desc3() As String
        Get
            Return _desc3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Desc3", True)
            If value Is Nothing Then value = String.Empty
            If Not _desc3.Equals(value) Then
                _desc3 = value
                PropertyHasChanged("Desc3")
            End If
        End Set
    End Property

    'Regex3
    Private _regex3 As String = String.Empty
    Public Property Regex3() As String
        Get
            Return _regex3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Regex3", True)
            If value Is Nothing Then value = String.Empty
            If Not _regex3.Equals(value) Then
                _regex3 = value
                PropertyHasChanged("Regex3")
            End If
        End Set
    End Property


    'Sample3
    Private _sample3 As String = String.Empty
    Public Property Sample3() As String
        Get
            Return _sample3
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Sample3", True)
            If value Is Nothing Then value = String.Empty
            If Not _sample3.Equals(value) Then
                _sample3 = value
                PropertyHasChanged("Sample3")
            End If
        End Set
    End Property

    'Desc4
    Private _desc4 As String = String.Empty
    Public Property Desc4() As String
        Get
            Return _desc4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Desc4", True)
            If value Is Nothing Then value = String.Empty
            If Not _desc4.Equals(value) Then
                _desc4 = value
                PropertyHasChanged("Desc4")
            End If
        End Set
    End Property

    'Regex4
    Private _regex4 As String = String.Empty
    Public Property Regex4() As String
        Get
            Return _regex4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Regex4", True)
            If value Is Nothing Then value = String.Empty
            If Not _regex4.Equals(value) Then
                _regex4 = value
                PropertyHasChanged("Regex4")
            End If
        End Set
    End Property


    'Sample4
    Private _sample4 As String = String.Empty
    Public Property Sample4() As String
        Get
            Return _sample4
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Sample4", True)
            If value Is Nothing Then value = String.Empty
            If Not _sample4.Equals(value) Then
                _sample4 = value
                PropertyHasChanged("Sample4")
            End If
        End Set
    End Property


    'Desc5
    Private _desc5 As String = String.Empty
    ''' <summary>
    ''' Same pattern as the groups above: Nothing is stored as an empty string and only a changed
    ''' value raises PropertyHasChanged.
    ''' </summary>
    Public Property Desc5() As String
        Get
            Return _desc5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Desc5", True)
            If value Is Nothing Then value = String.Empty
            If Not _desc5.Equals(value) Then
                _desc5 = value
                PropertyHasChanged("Desc5")
            End If
        End Set
    End Property

    'Regex5
    Private _regex5 As String = String.Empty
    Public Property Regex5() As String
        Get
            Return _regex5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Regex5", True)
            If value Is Nothing Then value = String.Empty
            If Not _regex5.Equals(value) Then
                _regex5 = value
                PropertyHasChanged("Regex5")
            End If
        End Set
    End Property


    'Sample5
    Private _sample5 As String = String.Empty
    Public Property Sample5() As String
        Get
            Return _sample5
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Sample5", True)
            If value Is Nothing Then value = String.Empty
            If Not _sample5.Equals(value) Then
                _sample5 = value
                PropertyHasChanged("Sample5")
            End If
        End Set
    End Property


    'Desc6
    Private _desc6 As String = String.Empty
    Public Property Desc6() As String
        Get
            Return _desc6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Desc6", True)
            If value Is Nothing Then value = String.Empty
            If Not _desc6.Equals(value) Then
                _desc6 = value
                PropertyHasChanged("Desc6")
            End If
        End Set
    End Property

    'Regex6
    Private _regex6 As String = String.Empty
    Public Property Regex6() As String
        Get
            Return _regex6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Regex6", True)
            If value Is Nothing Then value = String.Empty
            If Not _regex6.Equals(value) Then
                _regex6 = value
                PropertyHasChanged("Regex6")
            End If
        End Set
    End Property


    'Sample6
    Private _sample6 As String = String.Empty
    Public Property Sample6() As String
        Get
            Return _sample6
        End Get
        Set(ByVal value As String)
            CanWriteProperty("Sample6", True)
            If value Is Nothing Then value = String.Empty
            If Not _sample6.Equals(value) Then
                _sample6 = value
                PropertyHasChanged("Sample6")
            End If
        End Set
    End Property


    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two instances with the same code compare
    ''' equal even when their other fields differ.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object

        Return _sdCode

    End Function

    ''' <summary>
    ''' Compares the trimmed key with the trimmed text of the argument: with _sdCode "  B7 " and
    ''' argument "C1" the result is -1, and with argument " B7" it is 0, since both sides are
    ''' trimmed.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
        ' Any argument is turned into its string form, so a plain code string works; IDObject must
        ' not be Nothing, as ToString is called on it.
        Dim strIDObject As String = IDObject.ToString() 'force to be string
        Dim compVal As String = strIDObject.Trim

        If _sdCode.Trim < compVal Then
            Return -1
        ElseIf _sdCode.Trim > compVal Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' ExtDate1-4, DocNumPref1-4, DocNumber1-4, ExtDesc1-4 and VchrNum are further elements of the
    ''' PSM_DATA document; ExtDate values are kept as plain text, with no date parsing.
    ''' </summary>
    Private _extDate1 As String = String.Empty
    Public Property ExtDate1() As String
        Get
            Return _extDate1
        End Get
        Set(ByVal value As String)
            ' Unlike the Desc, Regex and Sample setters, these setters make no CanWriteProperty
            ' call, so no per-property write check runs before the change.
            If value Is Nothing Then value = String.Empty
            If Not _extDate1.Equals(value) Then
                _extDate1 = value
                PropertyHasChanged("ExtDate1")
            End If
        End Set
    End Property

    Private _docNumPref1 As String = String.Empty
    Public Property DocNumPref1() As String
        Get
            Return _docNumPref1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref1.Equals(value) Then
                _docNumPref1 = value
                PropertyHasChanged("DocNumPref1")
            End If
        End Set
    End Property

    Private _extDate2 As String = String.Empty
    Public Property ExtDate2() As String
        Get
            Return _extDate2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDate2.Equals(value) Then
                _extDate2 = value
                PropertyHasChanged("ExtDate2")
            End If
        End Set
    End Property

    Private _docNumPref2 As String = String.Empty
    Public Property DocNumPref2() As String
        Get
            Return _docNumPref2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref2.Equals(value) Then
                _docNumPref2 = value
                PropertyHasChanged("DocNumPref2")
            End If
        End Set
    End Property

    Private _extDate3 As String = String.Empty
    Public Property ExtDate3() As String
        Get
            Return _extDate3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDate3.Equals(value) Then
                _extDate3 = value
                PropertyHasChanged("ExtDate3")
            End If
        End Set
    End Property

    Private _docNumPref3 As String = String.Empty
    Public Property DocNumPref3() As String
        Get
            Return _docNumPref3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref3.Equals(value) Then
                _docNumPref3 = value
                PropertyHasChanged("DocNumPref3")
            End If
        End Set
    End Property

    Private _extDate4 As String = String.Empty
    Public Property ExtDate4() As String
        Get
            Return _extDate4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDate4.Equals(value) Then
                _extDate4 = value
                PropertyHasChanged("ExtDate4")
            End If
        End Set
    End Property

    Private _docNumPref4 As String = String.Empty
    Public Property DocNumPref4() As String
        Get
            Return _docNumPref4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumPref4.Equals(value) Then
                _docNumPref4 = value
                PropertyHasChanged("DocNumPref4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The four DocNumber values are written to the XML right after Sample6, ahead of the ExtDesc
    ''' elements.
    ''' </summary>
    Private _docNumber1 As String = String.Empty
    Public Property DocNumber1() As String
        Get
            Return _docNumber1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumber1.Equals(value) Then
                _docNumber1 = value
                PropertyHasChanged("DocNumber1")
            End If
        End Set
    End Property

    Private _docNumber2 As String = String.Empty
    Public Property DocNumber2() As String
        Get
            Return _docNumber2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumber2.Equals(value) Then
                _docNumber2 = value
                PropertyHasChanged("DocNumber2")
            End If
        End Set
    End Property

    Private _docNumber3 As String = String.Empty
    Public Property DocNumber3() As String
        Get
            Return _docNumber3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumber3.Equals(value) Then
                _docNumber3 = value
                PropertyHasChanged("DocNumber3")
            End If
        End Set
    End Property

    Private _docNumber4 As String = String.Empty
    Public Property DocNumber4() As String
        Get
            Return _docNumber4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _docNumber4.Equals(value) Then
                _docNumber4 = value
                PropertyHasChanged("DocNumber4")
            End If
        End Set
    End Property

    Private _extDesc1 As String = String.Empty
    Public Property ExtDesc1() As String
        Get
            Return _extDesc1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc1.Equals(value) Then
                _extDesc1 = value
                PropertyHasChanged("ExtDesc1")
            End If
        End Set
    End Property

    Private _extDesc2 As String = String.Empty
    Public Property ExtDesc2() As String
        Get
            Return _extDesc2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc2.Equals(value) Then
                _extDesc2 = value
                PropertyHasChanged("ExtDesc2")
            End If
        End Set
    End Property

    Private _extDesc3 As String = String.Empty
    Public Property ExtDesc3() As String
        Get
            Return _extDesc3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc3.Equals(value) Then
                _extDesc3 = value
                PropertyHasChanged("ExtDesc3")
            End If
        End Set
    End Property

    Private _extDesc4 As String = String.Empty
    Public Property ExtDesc4() As String
        Get
            Return _extDesc4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _extDesc4.Equals(value) Then
                _extDesc4 = value
                PropertyHasChanged("ExtDesc4")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Saved between ExtDesc4 and DocNumPref1 in the XML; on read it is found by name, so its
    ''' position does not matter.
    ''' </summary>
    Private _vchrNum As String = String.Empty
    Public Property VchrNum() As String
        Get
            Return _vchrNum
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _vchrNum.Equals(value) Then
                _vchrNum = value
                PropertyHasChanged("VchrNum")
            End If
        End Set
    End Property





#End Region
    ''' <summary>
    ''' Last XML text read from or written to PSM_DATA; DataPortal_Fetch sets an empty SD element
    ''' when the column is blank, and DataPortal_Insert replaces it with the rebuilt document.
    ''' </summary>
    Private _data As String = String.Empty
    Private Sub AddSharedCommonRules()

    End Sub

    ''' <summary>
    ''' Builds the rule set from schema data rather than from fixed calls, so the rules applied
    ''' depend on what ClassSchema(Of SDD) lists.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()

        ' Each entry's FieldName must match a property name here for CSLA to attach the rule to
        ' that property and report it against the right field.
        For Each rule As ClassField In ClassSchema(Of SDD)._fieldList

            If rule.Required Then

                ' Priority 0 puts the required check first for the field.
                ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, rule.FieldName, 0)
            End If
            ' A pattern rule is added only when the schema gives one; at priority 1 it runs after
            ' the required check, and CSLA skips higher-priority rules once a lower one has
            ' failed, so an empty required field shows only the required message.
            If Not String.IsNullOrEmpty(rule.RegexPattern) Then

                ValidationRules.AddRule( _
                     AddressOf CommonRules.RegExMatch, _
                     New CommonRules.RegExRuleArgs(rule.FieldName, rule.RegexPattern), 1)
            End If

        Next
        MyBase.AddBusinessRules()
    End Sub
#Region " Factory Methods "
    ''' <summary>
    ''' Private so instances come only from the factory methods or from the data portal, which
    ''' builds the object through this constructor.
    ''' </summary>
    Private Sub New()
        ' must use factory methods
        _DTB = velvatixContext.CurrentBECode
    End Sub

    ''' <summary>
    ''' Returns an object with no code; DataPortal_Create is not called, so rules are not checked
    ''' until a property changes.
    ''' </summary>
    Public Shared Function BlankSDD() As SDD
        Return New SDD()
    End Function

    ''' <summary>
    ''' Creates a new record for the code after checking the database that the code is free.
    ''' </summary>
    Public Shared Function NewSDD(ByVal pSdCode As String) As SDD
        ' Asks the database through ExistsCommand, not the cached list; a match stops creation
        ' with the NOACCESS message and the type's display name.
        If KeyDuplicated(pSdCode) Then
            Call ExceptionThower.BusinessRuleStop(ResStr("NOACCESS"), _
            ResStr(_SUNTB))
        End If

        ' DataPortal.Create runs DataPortal_Create, which stores the code and checks rules.
        Return DataPortal.Create(Of SDD)(New Criteria(pSdCode))
    End Function

    ''' <summary>
    ''' Trims the ID before the duplicate check, so " X1 " and "X1" name the same record; Nothing as
    ''' ID throws on Trim.
    ''' </summary>
    Public Shared Function NewBO(ByVal ID As String) As SDD
        Dim sdCode As String = ID.Trim()

        Return NewSDD(sdCode)
    End Function

    ''' <summary>
    ''' The code is passed untrimmed, so DataPortal_Fetch matches KEY_FIELDS exactly; when no row
    ''' matches, an object with an empty SdCode and blank fields comes back instead of an error.
    ''' </summary>
    Public Shared Function GetSDD(ByVal pSdCode As String) As SDD

        Return DataPortal.Fetch(Of SDD)(New Criteria(pSdCode))

    End Function
    ''' <summary>
    ''' Trims the ID before fetching, so padded codes from generic screens still match the trimmed
    ''' KEY_FIELDS written on save.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As SDD
        Dim sdCode As String = ID.Trim()
        Return GetSDD(sdCode)
    End Function
    ''' <summary>
    ''' Removes every row with this code under the current _DTB and tag without loading the object
    ''' first.
    ''' </summary>
    Public Shared Sub DeleteSDD(ByVal pSdCode As String)
        DataPortal.Delete(New Criteria(pSdCode))
    End Sub

    ''' <summary>
    ''' Refuses unchanged or invalid objects with ValidationException before anything reaches the
    ''' data portal.
    ''' </summary>
    Public Overrides Function Save() As SDD
        If Not IsDirty Then Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
        ' The INVALID resource text is formatted with the type's display name from the SDD
        ' resource.
        If Not IsSavable Then Throw New Csla.Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr(_SUNTB)))

        ' Commits any open BeginEdit level first, since CSLA will not save an object that still
        ' has edit levels open.
        ApplyEdit()
        ' Clears the cached list on the calling side; DataPortal_OnDataPortalInvokeComplete clears
        ' it again where the server runs.
        SDDInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Copies every field into a new unsaved object under another code; no duplicate check is made
    ''' here, unlike NewSDD.
    ''' </summary>
    Public Function CloneSDD(ByVal ID As String) As SDD
        ' CSLA clones through serialization, so changing the copy leaves this object untouched.
        Dim dup As SDD = MyBase.Clone()

        Dim SDDCode As String = ID.Trim()
        dup._sdCode = SDDCode
        ' MarkNew makes the next Save go to DataPortal_Insert and marks the copy dirty, so Save
        ' does not refuse it as unchanged.
        dup.MarkNew()
        dup.ApplyEdit()
        Return dup
    End Function

#End Region

#Region " Data Access "
    ''' <summary>
    ''' RunLocal keeps creation on the calling side, since it needs no database access.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)

        _sdCode = criteria._sdCode
        ' Rules are checked at once so required fields show as broken before the user enters
        ' anything.
        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Loads the row for the criteria code and unpacks the XML document into the fields.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' Scoped by both _DTB and the table tag, so an equal code under another context value
            ' or tag is not matched.
            Dim rows = From _SDD In ctx.DataContext.velvatix_RFMSCs _
            Where _SDD.VELVATIX_DB = _DTB AndAlso _SDD.VELVATIX_TB = _SUNTB AndAlso _
            (_SDD.KEY_FIELDS = criteria._sdCode)

            For Each RFMSC As velvatix_RFMSC In rows
                ' The key is trimmed on read, so it matches what DataPortal_Insert writes back.
                _sdCode = RFMSC.KEY_FIELDS.Trim
                _lookUp = RFMSC.LOOKUP.TrimEnd
                _updated.Text = RFMSC.UPDATED

                ' A blank column gives a fresh empty SD document and leaves every XML-backed field
                ' at String.Empty.
                _data = RFMSC.PSM_DATA.TrimEnd
                If String.IsNullOrEmpty(_data) Then
                    _data = New XElement("SD", String.Empty).ToString
                Else
                    ' XElement.Parse throws on text that is not well-formed XML, which ends the
                    ' fetch with that exception.
                    Dim root = XElement.Parse(_data)

                    ' Descendants searches the whole tree; Value on the sequence gives the first
                    ' match's text, or Nothing when no such element exists, and DNz gets
                    ' String.Empty as the fallback for that case.
                    _desc1 = DNz(root.Descendants("Desc1").Value, String.Empty)
                    _regex1 = DNz(root.Descendants("Regex1").Value, String.Empty)
                    _sample1 = DNz(root.Descendants("Sample1").Value, String.Empty)
                    _desc2 = DNz(root.Descendants("Desc2").Value, String.Empty)
                    _regex2 = DNz(root.Descendants("Regex2").Value, String.Empty)
                    _sample2 = DNz(root.Descendants("Sample2").Value, String.Empty)
                    _desc3 = DNz(root.Descendants("Desc3").Value, String.Empty)
                    _regex3 = DNz(root.Descendants("Regex3").Value, String.Empty)
                    _sample3 = DNz(root.Descendants("Sample3").Value, String.Empty)
                    _desc4 = DNz(root.Descendants("Desc4").Value, String.Empty)
                    _regex4 = DNz(root.Descendants("Regex4").Value, String.Empty)
                    _sample4 = DNz(root.Descendants("Sample4").Value, String.Empty)
                    _desc5 = DNz(root.Descendants("Desc5").Value, String.Empty)
                    _regex5 = DNz(root.Descendants("Regex5").Value, String.Empty)
                    _sample5 = DNz(root.Descendants("Sample5").Value, String.Empty)
                    _desc6 = DNz(root.Descendants("Desc6").Value, String.Empty)
                    _regex6 = DNz(root.Descendants("Regex6").Value, String.Empty)
                    _sample6 = DNz(root.Descendants("Sample6").Value, String.Empty)

                    ' Each value is found by element name, so the order of elements in the stored
                    ' document does not matter on read.
                    _docNumber1 = DNz(root.Descendants("DocNumber1").Value, String.Empty)
                    _docNumber2 = DNz(root.Descendants("DocNumber2").Value, String.Empty)
                    _docNumber3 = DNz(root.Descendants("DocNumber3").Value, String.Empty)
                    _docNumber4 = DNz(root.Descendants("DocNumber4").Value, String.Empty)
                    _extDesc1 = DNz(root.Descendants("ExtDesc1").Value, String.Empty)
                    _extDesc2 = DNz(root.Descendants("ExtDesc2").Value, String.Empty)
                    _extDesc3 = DNz(root.Descendants("ExtDesc3").Value, String.Empty)
                    _extDesc4 = DNz(root.Descendants("ExtDesc4").Value, String.Empty)

                    _docNumPref1 = DNz(root.Descendants("DocNumPref1").Value, String.Empty)
                    _extDate1 = DNz(root.Descendants("ExtDate1").Value, String.Empty)
                    _docNumPref2 = DNz(root.Descendants("DocNumPref2").Value, String.Empty)
                    _extDate2 = DNz(root.Descendants("ExtDate2").Value, String.Empty)
                    _docNumPref3 = DNz(root.Descendants("DocNumPref3").Value, String.Empty)
                    _extDate3 = DNz(root.Descendants("ExtDate3").Value, String.Empty)
                    _docNumPref4 = DNz(root.Descendants("DocNumPref4").Value, String.Empty)
                    _extDate4 = DNz(root.Descendants("ExtDate4").Value, String.Empty)
                    _vchrNum = DNz(root.Descendants("VchrNum").Value, String.Empty)
                End If
                ' Only the first matching row is read.
                Exit For
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Serves both new and changed objects, since DataPortal_Update calls it.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            ' The whole document is rebuilt from the fields on every save, so any element that no
            ' field maps to is dropped from PSM_DATA.
            Dim root As New XElement("SD")

            ' XElement escapes characters such as < and & in the text, so regex patterns
            ' round-trip through Parse unchanged.
            root.Add(New XElement("Desc1", _desc1))
            root.Add(New XElement("Regex1", _regex1))
            root.Add(New XElement("Sample1", _sample1))
            root.Add(New XElement("Desc2", _desc2))
            root.Add(New XElement("Regex2", _regex2))
            root.Add(New XElement("Sample2", _sample2))
            root.Add(New XElement("Desc3", _desc3))
            root.Add(New XElement("Regex3", _regex3))
            root.Add(New XElement("Sample3", _sample3))
            root.Add(New XElement("Desc4", _desc4))
            root.Add(New XElement("Regex4", _regex4))
            root.Add(New XElement("Sample4", _sample4))
            root.Add(New XElement("Desc5", _desc5))
            root.Add(New XElement("Regex5", _regex5))
            root.Add(New XElement("Sample5", _sample5))
            root.Add(New XElement("Desc6", _desc6))
            root.Add(New XElement("Regex6", _regex6))
            root.Add(New XElement("Sample6", _sample6))

            root.Add(New XElement("DocNumber1", _docNumber1))
            root.Add(New XElement("DocNumber2", _docNumber2))
            root.Add(New XElement("DocNumber3", _docNumber3))
            root.Add(New XElement("DocNumber4", _docNumber4))
            root.Add(New XElement("ExtDesc1", _extDesc1))
            root.Add(New XElement("ExtDesc2", _extDesc2))
            root.Add(New XElement("ExtDesc3", _extDesc3))
            root.Add(New XElement("ExtDesc4", _extDesc4))
            root.Add(New XElement("VchrNum", _vchrNum))

            root.Add(New XElement("DocNumPref1", _docNumPref1))
            root.Add(New XElement("ExtDate1", _extDate1))
            root.Add(New XElement("DocNumPref2", _docNumPref2))
            root.Add(New XElement("ExtDate2", _extDate2))
            root.Add(New XElement("DocNumPref3", _docNumPref3))
            root.Add(New XElement("ExtDate3", _extDate3))
            root.Add(New XElement("DocNumPref4", _docNumPref4))
            root.Add(New XElement("ExtDate4", _extDate4))


            _data = root.ToString


            ' One procedure takes the trimmed key, the lookup text, today's date converted by
            ' ToSunDate and the XML, for both inserts and updates.
            ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _
                                          _SUNTB, _
                                             _sdCode.Trim, _
                                             _lookUp, _
                                          Today.ToSunDate, _
                                             _data)

        End Using

    End Sub

    ''' <summary>
    ''' Update reuses Insert, which rewrites the whole row through the same procedure.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        DataPortal_Insert()
    End Sub

    ''' <summary>
    ''' Deletes by the object's current code through the same path as DeleteSDD.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_sdCode))
    End Sub

    Private Sub DataPortal_Delete(ByVal criteria As Criteria)

        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim rows = From _SDD In ctx.DataContext.velvatix_RFMSCs Where _SDD.VELVATIX_DB = _DTB AndAlso _SDD.VELVATIX_TB = _SUNTB AndAlso _
            (_SDD.KEY_FIELDS = criteria._sdCode)
            ' Every matching row is removed; with no match nothing is deleted and no error is
            ' raised.
            ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(rows)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Runs after each data portal call; the check limits the cache clear to server-side execution,
    ''' while Save clears the calling side itself.
    ''' </summary>
    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
        If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Server Then
            SDDInfoList.InvalidateCache()
        End If
    End Sub

    ''' <summary>
    ''' Answers from SDDInfoList rather than the database, so it reflects the list as last loaded;
    ''' KeyDuplicated asks the database directly.
    ''' </summary>
    Public Shared Function Exists(ByVal pSdCode As String) As Boolean
        Dim objInfo As SDDInfo = Nothing
        Return SDDInfoList.ContainsCode(pSdCode, objInfo)
    End Function


    ''' <summary>
    ''' Runs ExistsCommand through the data portal, so the count is taken where the database is
    ''' reachable.
    ''' </summary>
    Public Shared Function KeyDuplicated(ByVal pSdCode As String) As Boolean
        Dim cmd As ExistsCommand = DataPortal.Execute(Of ExistsCommand) _
        (New ExistsCommand(pSdCode))
        Return cmd.Exists
    End Function

#End Region

#Region " Helper classes "
    ''' <summary>
    ''' Serializable so it can travel to a remote data portal server; it carries only the code.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public _sdCode As String = String.Empty
        Public Sub New(ByVal pSdCode As String)
            _sdCode = pSdCode
        End Sub

    End Class


    ''' <summary>
    ''' Counts matching rows through the data portal and returns the answer in Exists.
    ''' </summary>
    <Serializable()> _
    Private Class ExistsCommand
        Inherits Csla.CommandBase

        Public _DTB As String = String.Empty
        Public Sub New(ByVal pSdCode As String)
            ' The context value is captured when the command is built, on the calling side, and
            ' travels with the serialized command to DataPortal_Execute.
            _DTB = Helper.Context.velvatixContext.CurrentBECode
            _sdCode = pSdCode
        End Sub

        Public _sdCode As String = String.Empty

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Protected Overrides Sub DataPortal_Execute()

            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ' Trims the code, unlike the fetch and delete queries, so a code with stray spaces
                ' still finds its row.
                Dim _Ecount = From _row In ctx.DataContext.velvatix_RFMSCs Where _row.VELVATIX_DB = _DTB And _row.VELVATIX_TB = _SUNTB AndAlso _
                                          (_row.KEY_FIELDS = _sdCode.Trim)

                ' Count is evaluated by the query, so a row count is returned rather than a list
                ' of rows.
                mExists = _Ecount.Count > 0
            End Using

        End Sub
    End Class

#End Region
    ''' <summary>
    ''' Generic clone entry point; delegates to CloneSDD, which trims the new ID and marks the copy
    ''' new.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Return CloneSDD(newId)
    End Function

    ''' <summary>
    ''' Instance wrapper over the shared GetBO, so callers holding only an instance can load another
    ''' record by ID.
    ''' </summary>
    Public Function getBO1(ByVal id As String) As Object
        Return SDD.GetBO(id)
    End Function

    ''' <summary>
    ''' Private interface implementation that reaches GetBO through getBO1, trimming the ID on the
    ''' way.
    ''' </summary>
    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return getBO1(id)
    End Function

    ''' <summary>
    ''' Returns the command set from StandardReferenceCommands shared by reference objects.
    ''' </summary>
    Public Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function

    ''' <summary>
    ''' Gives the namespace-qualified type name as the interface's full name.
    ''' </summary>
    Public Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(SDD).ToString
    End Function

    ''' <summary>
    ''' Applies the Leaf extension to the type name's text for the short name.
    ''' </summary>
    Public Function myName() As String Implements IGenPartObject.myName
        Return GetType(SDD).ToString.Leaf
    End Function

    ''' <summary>
    ''' Supplies SDDInfoList's list as the query list, the same list that saves and Exists work
    ''' with.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return SDDInfoList.GetSDDInfoList
    End Function
End Class
End Namespace
