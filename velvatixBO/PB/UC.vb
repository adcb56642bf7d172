' Defines an editable CSLA business object for one conversion record, keyed by a pair of unit
' codes (ConvertFrom, ConvertTo) and carrying an operator and a numeric factor. Records are rows
' in the SSRFMSCs table, selected by SUN_DB, the fixed SUN_TB value "PUC" and a KEY_FIELDS string
' built from both codes. Shared factory methods build a Criteria and go through the DataPortal to
' the private DataPortal_Create, Fetch and Delete methods. Insert and Update both pack the fields
' with ClassSchema.SetSubData and write through one insert-update call. Validation combines a
' positive-factor rule, a lookup check on both codes and schema-driven required and regex rules;
' saving invalidates the UCInfoList cache.
Option Strict Off
Option Explicit On

Imports velvatix.Helper
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper.StrUtilities
Imports velvatix.Helper.ExceptionThower
Imports velvatix.Helper.spcExtensions
Imports velvatix.Helper.SatResourceProxy
Imports Csla
Imports Csla.Validation
Imports System.Text.RegularExpressions

Namespace PB

<Serializable()> _
Partial Public Class UC
    Inherits BusinessBase(Of UC)
    Implements IGenPartObject
    Implements IComparable


#Region "variable and types"
    ''' <summary>
    ''' Matched against SUN_DB by fetch and delete, and passed as the first argument of the
    ''' insert-update call; ExistsCommand keeps its own separate value.
    ''' </summary>
    Private _DTB As String
    ''' <summary>
    ''' SUN_TB value that separates these rows from others in the same table.
    ''' </summary>
    Private Const _VELVATIX_TB As String = "PUC"

    Private _convertFrom As String
    Private _convertTo As String
    Private _convertOperator As String
    Private _factor As SmartFloat
    ''' <summary>
    ''' Raw SUN_DATA string from the last fetch; DataPortal_Insert writes the operator and factor
    ''' segments into it.
    ''' </summary>
    Private _data As String

    ''' <summary>
    ''' Marks the field as part of the primary key for data binding; it has no setter and changes
    ''' only through create, fetch or CloneUC.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ConvertFrom As String
        Get
            Return _convertFrom
        End Get
    End Property

    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property ConvertTo As String
        Get
            Return _convertTo
        End Get
    End Property

    Public Property ConvertOperator As String
        Get
            Return _convertOperator
        End Get
        Set(ByVal value As String)
            ' CSLA check that the current user may write this property.
            CanWriteProperty(True)
            ' Only a real change marks the object dirty.
            If Not _convertOperator.Equals(value) Then
                _convertOperator = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Factor As String
        Get
            ' Returns the parsed numeric value formatted by ToBusinessAmountStr, not the text last
            ' assigned.
            Return _factor.Float.ToBusinessAmountStr
        End Get
        Set(ByVal value As String)
            CanWriteProperty(True)
            ' Nothing becomes an empty string before parsing; unlike ConvertOperator, every
            ' assignment marks the object changed, even with the same value.
            If value Is Nothing Then value = String.Empty
            _factor.Text = value
            PropertyHasChanged()
        End Set
    End Property

#End Region

#Region " Standard Identity "
    ''' <summary>
    ''' Identity has the form "from:to", for example "KG:LB"; CompareTo, NewBO, GetBO and CloneBO
    ''' split this same format.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _convertFrom, _convertTo)
    End Function

    Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim IDStr As String = IDObject.ToString
        ' The pattern matches the text before the first colon, then each run after a colon, so
        ' "KG:LB" gives "KG" and "LB"; an ID without a colon gives one match, and reading the
        ' second match throws.
        Dim ArrayStrings As MatchCollection = Regex.Matches(IDStr, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim ConvertFromStr As String = ArrayStrings(0).Value.Trim
        Dim ConvertToStr As String = ArrayStrings(1).Value.Trim
        ' Orders by trimmed ConvertFrom first and uses ConvertTo only when those are equal,
        ' returning 0 when both match.
        In11111:     If _convertFrom.Trim < ConvertFromStr Then Return -1
        In11112:     If _convertFrom.Trim > ConvertFromStr Then Return 1
        In11112_1:   If _convertTo.Trim < ConvertToStr Then Return -1
        In11112_2:   If _convertTo.Trim > ConvertToStr Then Return 1
        In11112_3:   Return 0
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Fails for a factor of zero or below, so 0.5 passes and -1 is rejected with the "Factor must
    ''' &gt; 0" text.
    ''' </summary>
    Private Shared Function FactorValidator(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        Dim target1 As UC = DirectCast(Target, UC)
        If target1._factor.Float <= 0 Then
            e.Description = ResStr("Factor must > 0")
            Return False
        End If
        Return True
    End Function

    Private Shared Function UnitValidation(ByVal Target As Object, ByVal e As RuleArgs) As Boolean
        ' Reads whichever property the rule is attached to, so one method serves both ConvertFrom
        ' and ConvertTo.
        Dim strCode As String = CallByName(Target, e.PropertyName, CallType.Get)
        ' Blank codes pass here; any requirement for a value comes from the schema-driven
        ' StringRequired rule.
        If String.IsNullOrEmpty(strCode) OrElse strCode.Trim = String.Empty Then
            Return True
        End If

        Dim info As LOOKUPInfo = Nothing
        If Not LOOKUPInfoList.ContainsCode("UNIT_CODE", strCode, info) Then
            e.Description = String.Format(ResStr("NOSUCHITEM"), ResStr("UNIT_CODE"), strCode)
            Return False
        End If

        Return True
    End Function

    Private Sub AddSharedCommonRules()
        ' Priority 0 sets this rule's place in CSLA rule order; the regex rules use priority 1.
        ValidationRules.AddRule(AddressOf FactorValidator, "Factor", 0)
        ValidationRules.AddRule(AddressOf UnitValidation, "ConvertFrom")
        ValidationRules.AddRule(AddressOf UnitValidation, "ConvertTo")
    End Sub

    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        ' Adds per-field rules from the class schema: required fields get StringRequired, and
        ' fields with a pattern get RegExMatch.
        For Each fld As ClassField In ClassSchema(Of UC)._fieldList
            If fld.Required Then
                ValidationRules.AddRule(AddressOf CommonRules.StringRequired, fld.FieldName, 0)
            End If

            If Not String.IsNullOrEmpty(fld.RegexPattern) Then
                ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(fld.FieldName, fld.RegexPattern), 1)
            End If
        Next

        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function BlankUC() As UC
        Return New UC
    End Function

    Public Shared Function NewUC(ByVal pConvertFrom As String, ByVal pConvertTo As String) As UC
        ' Checks the database through ExistsCommand rather than the cached list, so a pair stored
        ' but not yet cached is still caught.
        If KeyDuplicated(pConvertFrom, pConvertTo) Then
            BusinessRuleStop(ResStr("NOACCESS"), ResStr("UC"))
        End If
        Return Csla.DataPortal.Create(Of UC)(New Criteria(pConvertFrom, pConvertTo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As UC
        ' Splits "from:to" with the same pattern as CompareTo; both parts are trimmed.
        Dim ArrayStrings As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim ConvertFromStr As String = ArrayStrings(0).Value.Trim
        Dim ConvertToStr As String = ArrayStrings(1).Value.Trim
        Return NewUC(ConvertFromStr, ConvertToStr)
    End Function

    Public Shared Function GetUC(ByVal pConvertFrom As String, ByVal pConvertTo As String) As UC
        Return DataPortal.Fetch(Of UC)(New Criteria(pConvertFrom, pConvertTo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As UC
        Dim ArrayStrings As MatchCollection = Regex.Matches(ID, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim ConvertFromStr As String = ArrayStrings(0).Value.Trim
        Dim ConvertToStr As String = ArrayStrings(1).Value.Trim
        Return GetUC(ConvertFromStr, ConvertToStr)
    End Function

    Public Shared Sub DeleteUC(ByVal pConvertFrom As String, ByVal pConvertTo As String)
        DataPortal.Delete(New Criteria(pConvertFrom, pConvertTo))
    End Sub

    Public Overrides Function Save() As UC

        ' Refuses an unchanged object and one that is not savable (for example invalid), before
        ' anything reaches the data portal.
        If Not IsDirty Then
            Throw New Validation.ValidationException(ResStr("NOTDIRTY"))
        End If

        If Not IsSavable Then
            Throw New Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr("UC")))
        End If

        ' Commits pending edit levels before saving; callers must use the returned object, because
        ' the CSLA save returns a new instance.
        MyBase.ApplyEdit()
        UCInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    Public Function CloneUC(ByVal pConvertFrom As String, ByVal pConvertTo As String) As UC
        ' Copies this object, assigns the new key pair, then marks it new so the next save runs
        ' DataPortal_Insert.
        Dim cloned As UC = MyBase.Clone()
        cloned._convertFrom = pConvertFrom
        cloned._convertTo = pConvertTo
        cloned.MarkNew()
        cloned.ApplyEdit()
        ' Re-runs the rules because the new codes may fail UnitValidation.
        cloned.ValidationRules.CheckRules()
        Return cloned
    End Function

#End Region

#Region "Data Access portal"

    <Serializable()> Private Class Criteria
        Public _convertFrom As String
        Public _convertTo As String
        Public Function GetKeys() As String
            ' Concatenates both codes, each passed through FitRight with width 5; this must equal
            ' the KEY_FIELDS value written by DataPortal_Insert and the one ExistsCommand builds.
            Return FitRight(_convertFrom, 5) + FitRight(_convertTo, 5)
        End Function
        Public Sub New(ByVal pConvertFrom As String, _
                        ByVal pConvertTo As String)
            _convertFrom = pConvertFrom
            _convertTo = pConvertTo
        End Sub
    End Class

    ''' <summary>
    ''' RunLocal keeps creation on the client; it only sets the keys and runs validation, with no
    ''' database call.
    ''' </summary>
    <RunLocal()> Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        _convertFrom = criteria._convertFrom
        _convertTo = criteria._convertTo
        ValidationRules.CheckRules()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx As ContextManager(Of REF_DATADataContext) = _
                ContextManager(Of REF_DATADataContext).GetDataContext
            Dim q = From _UC In ctx.DataContext.SSRFMSCs _
                Where _UC.SUN_DB = _DTB _
                    AndAlso _UC.SUN_TB = _VELVATIX_TB _
                    AndAlso _UC.KEY_FIELDS = criteria.GetKeys()

            ' With no matching row the fields keep their defaults and no error is raised; if
            ' several rows match, the last one wins.
            For Each _uc1 In q
                _data = _uc1.SUN_DATA.TrimEnd
                _convertFrom = ClassSchema(Of UC).GetSubData("_convertFrom", _uc1.KEY_FIELDS).TrimEnd
                _convertTo = ClassSchema(Of UC).GetSubData("_convertTo", _uc1.KEY_FIELDS).TrimEnd
                _convertOperator = ClassSchema(Of UC).GetSubData("_convertOperator", _uc1.SUN_DATA).TrimEnd
                _factor.Text = ClassSchema(Of UC).GetSubData("_factor", _uc1.SUN_DATA).TrimEnd
            Next
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Insert()
        Using ctx As ContextManager(Of REF_DATADataContext) = _
                ContextManager(Of REF_DATADataContext).GetDataContext
            Dim keyFields As String = String.Empty

            ' Builds the key string from empty, then fills the data segments into the fetched
            ' _data.
            ClassSchema(Of UC).SetSubData("_convertFrom", _convertFrom, keyFields)
            ClassSchema(Of UC).SetSubData("_convertTo", _convertTo, keyFields)

            ClassSchema(Of UC).SetSubData("_convertOperator", _convertOperator, _data)
            ClassSchema(Of UC).SetSubData("_factor", _factor.DBValue, _data)

            ' The same key string is passed for both key arguments, along with today's date
            ' converted by ToSunDate.
            ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, _VELVATIX_TB, _
                keyFields, keyFields, Today.ToSunDate, _data)
        End Using
    End Sub

    Protected Overrides Sub DataPortal_Update()
        ' Update reuses Insert, so both paths issue the same insert-update call.
        DataPortal_Insert()
    End Sub

    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_convertFrom, _convertTo))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using ctx As ContextManager(Of REF_DATADataContext) = _
                ContextManager(Of REF_DATADataContext).GetDataContext

            Dim q = From _UC In ctx.DataContext.SSRFMSCs _
                Where _UC.SUN_DB = _DTB _
                    AndAlso _UC.SUN_TB = _VELVATIX_TB _
                    AndAlso _UC.KEY_FIELDS = criteria.GetKeys()

            ' Deletes every row with the matching key; with no match, SubmitChanges has nothing to
            ' remove.
            ctx.DataContext.SSRFMSCs.DeleteAllOnSubmit(q)
            ctx.DataContext.SubmitChanges()
        End Using
    End Sub

    Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
        ' Invalidates the cache only on the server side; Save does its own invalidation on the
        ' caller's side.
        If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
            UCInfoList.InvalidateCache()
        End If
    End Sub

#End Region

#Region " Exists "
    <Serializable()> _
    Private Class ExistsCommand
        Inherits CommandBase

        Public _DTB As String = String.Empty
        Public _convertFrom As String
        Public _convertTo As String

        Private mExists As Boolean
        Public ReadOnly Property Exists() As Boolean
            Get
                Return mExists
            End Get
        End Property

        Public Sub New(ByVal pConvertFrom As String, _
                        ByVal pConvertTo As String)
            ' Reads the SUN_DB value from the current context at construction, before the command
            ' is sent through the portal.
            _DTB = Helper.Context.velvatixContext.CurrentBECode()
            _convertFrom = pConvertFrom
            _convertTo = pConvertTo
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            Using ctx As ContextManager(Of REF_DATADataContext) = _
                    ContextManager(Of REF_DATADataContext).GetDataContext

                Dim q = From _UC In ctx.DataContext.SSRFMSCs _
                    Where _UC.SUN_DB = _DTB _
                        AndAlso _UC.SUN_TB = _VELVATIX_TB _
                        AndAlso _UC.KEY_FIELDS = FitRight(_convertFrom, 5) + FitRight(_convertTo, 5)

                ' True when at least one row has this key pair.
                mExists = q.Count > 0
            End Using
        End Sub
    End Class
#End Region

#Region " Shared utility "
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim key1 As String = ID
        Dim methodResult As UCInfo = Nothing
        ' Both Exists overloads consult the cached UCInfoList, while KeyDuplicated queries the
        ' database.
        Return UCInfoList.ContainsID(key1, methodResult)
    End Function

    Public Shared Function Exists(ByVal pConvertFrom As String, _
                                ByVal pConvertTo As String) As Boolean
        Dim key1 As String = pConvertFrom
        Dim key2 As String = pConvertTo
        Dim methodResult As UCInfo = Nothing
        Return UCInfoList.ContainsCode(key1, key2, methodResult)
    End Function

    Public Shared Function KeyDuplicated(ByVal pConvertFrom As String, _
                        ByVal pConvertTo As String) As Boolean
        Dim cmd As ExistsCommand = DataPortal.Execute(New ExistsCommand(pConvertFrom, pConvertTo))

        Return cmd.Exists
    End Function
#End Region

#Region " IGenPartObject "
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Dim ArrayStrings As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim ConvertFromStr As String = ArrayStrings(0).Value.Trim
        Dim ConvertToStr As String = ArrayStrings(1).Value.Trim
        ' Parses the "from:to" ID and delegates to CloneUC, giving a new, validated copy under the
        ' new keys.
        Return MyClass.CloneUC(ConvertFromStr, ConvertToStr)
    End Function

    Function getBO1(ByVal id As String) As Object
        Return GetBO(id)
    End Function

    Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements Helper.IGenPartObject.GetBO
        ' Routes the interface call to the shared GetBO, which parses the "from:to" ID and fetches
        ' the record.
        Return getBO1(id)
    End Function

    Function myCommands() As String() Implements Helper.IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function

    Function myFullName() As String Implements Helper.IGenPartObject.myFullName
        Return GetType(UC).ToString
    End Function

    Function myName() As String Implements Helper.IGenPartObject.myName
        Return GetType(UC).ToString.Leaf
    End Function

    Function myQueryList() As IList Implements Helper.IGenPartObject.myQueryList
        Return UCInfoList.GetUCInfoList
    End Function

#End Region
End Class

End Namespace
