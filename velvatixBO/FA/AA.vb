' Holds one reference record identified by an asset code and a sub code. The record is stored as a
' row of the SSRFMSC table under table code FAA, and its non-key values are packed into a single
' SUN_DATA string. Factory methods go through the CSLA DataPortal to the DataPortal_ methods,
' which slice or rebuild that string field by field through ClassSchema(Of AA). Setters mark the
' object dirty, and validation checks the ten analysis codes against CATMInfoList plus the
' schema's required and pattern settings. Save refuses clean or invalid objects and clears the
' AAInfoList cache that Exists and myQueryList read.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Text.RegularExpressions

Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Serialization
Imports Csla.Validation

Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports velvatix.Data.Configuration
Imports velvatix.Helper

Namespace FA
#Region " BO "
<Serializable()> _
Partial Public Class AA
    Inherits BusinessBase(Of AA)
    Implements IGenPartObject

#Region " Business Properties and Methods "

    'database configuration
    Private Const _SUNTB As String = "FAA"

    'fields
    Private _DTB As String
    ''' <summary>
    ''' The two key parts; together they form the KEY_FIELDS value of the stored row and the
    ''' code:subcode identifier returned by GetIdValue.
    ''' </summary>
    Private _assetCode As String
    Private _assetSubCode As String

    Private _lookup As String
    Private _updated As String

    Private _descriptn As String

    ''' <summary>
    ''' Ten analysis codes, each validated by TValidator against the category T0 to T9 with the same
    ''' digit.
    ''' </summary>
    Private _analT0 As String
    Private _analT1 As String
    Private _analT2 As String
    Private _analT3 As String
    Private _analT4 As String
    Private _analT5 As String
    Private _analT6 As String
    Private _analT7 As String
    Private _analT8 As String
    Private _analT9 As String

    ''' <summary>
    ''' Held as a SmartFloat. The database keeps it as a ten-digit scaled integer with five implied
    ''' decimals, and the Factor property shows it with five decimals.
    ''' </summary>
    Private _factor As SmartFloat
    ''' <summary>
    ''' Raw packed record as fetched, trimmed at the end. DataPortal_Insert writes each field back
    ''' into this same string, so any positions the schema does not name keep their fetched content.
    ''' </summary>
    Private _data As String

    'Properties
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    ''' <summary>
    ''' Read-only because the keys are only set by DataPortal_Create, DataPortal_Fetch or CloneAA;
    ''' changing them means cloning under new keys.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property AssetSubCode() As String
        Get
            Return _assetSubCode
        End Get
    End Property

    ''' <summary>
    ''' Each editable string property follows one pattern: Nothing is stored as an empty string, and
    ''' PropertyHasChanged is raised only when the value actually differs. That keeps IsDirty false
    ''' after a no-op assignment and reruns the rules for that property.
    ''' </summary>
    Public Property Lookup() As String
        Get
            Return _lookup
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _lookup.Equals(value) Then
                _lookup = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Updated() As String
        Get
            Return _updated
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _updated.Equals(value) Then
                _updated = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property Descriptn() As String
        Get
            Return _descriptn
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _descriptn.Equals(value) Then
                _descriptn = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT0() As String
        Get
            Return _analT0
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT0.Equals(value) Then
                _analT0 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT1() As String
        Get
            Return _analT1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT1.Equals(value) Then
                _analT1 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT2() As String
        Get
            Return _analT2
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT2.Equals(value) Then
                _analT2 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT3() As String
        Get
            Return _analT3
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT3.Equals(value) Then
                _analT3 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT4() As String
        Get
            Return _analT4
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT4.Equals(value) Then
                _analT4 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT5() As String
        Get
            Return _analT5
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT5.Equals(value) Then
                _analT5 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT6() As String
        Get
            Return _analT6
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT6.Equals(value) Then
                _analT6 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT7() As String
        Get
            Return _analT7
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT7.Equals(value) Then
                _analT7 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT8() As String
        Get
            Return _analT8
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT8.Equals(value) Then
                _analT8 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    Public Property AnalT9() As String
        Get
            Return _analT9
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _analT9.Equals(value) Then
                _analT9 = value
                PropertyHasChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter formats the float with pattern #####.00000, so 1.5 reads as "1.50000". The setter
    ''' hands the text straight to the SmartFloat.
    ''' </summary>
    Public Property Factor() As String
        Get
            Return String.Format("{0:#####.00000}", _factor.Float)
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            If Not _factor.Equals(value) Then
                _factor.Text = value
                PropertyHasChanged()
            End If
        End Set
    End Property

	''' <summary>
	''' Same code:subcode form that Exists, NewBO, GetBO and CloneBO use.
	''' </summary>
	Protected Overloads Overrides Function GetIdValue() As Object
		Return String.Format("{0}:{1}", _assetCode, _assetSubCode)
	End Function


#End Region

    'Analysis codes ValidationRules method

    Private Shared Function TValidator(Of T As AA, R As AnalRuleArg)( _
         ByVal Target As T, ByVal e As R) As Boolean

        Dim category As String
        Dim value As String

        category = e.AnalysisCategory
        ' The property value is read late-bound by name, so one validator serves all ten analysis
        ' properties.
        value = CallByName(Target, e.PropertyName, CallType.Get)

        ' A blank or whitespace-only code is accepted; only a filled code must exist as a live
        ' code in CATMInfoList.
        If String.IsNullOrEmpty(value.Trim) Then Return True

        Return CATMInfoList.ContainsLiveCode(Target, e)

    End Function

    ' Common Rules
    Private Sub AddSharedCommonRules()
        ' Each rule pairs a property with its analysis category, AnalT0 with T0 up to AnalT9 with
        ' T9.
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT0", "T0"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT1", "T1"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT2", "T2"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT3", "T3"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT4", "T4"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT5", "T5"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT6", "T6"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT7", "T7"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT8", "T8"))
        ValidationRules.AddRule(Of AA, AnalRuleArg)( _
            AddressOf TValidator, New AnalRuleArg("AnalT9", "T9"))

        ' Class Fields
		For Each tField As BusinessRules.ClassField In BusinessRules.ClassSchema(Of AA)._fieldList
			' Required and pattern rules come from the field list in ClassSchema(Of AA), so they
			' change with the schema rather than with this class.
			If tField.Required Then
				ValidationRules.AddRule(AddressOf CommonRules.StringRequired, tField.FieldName)
			End If
			
			If Not String.IsNullOrEmpty(tField.RegexPattern) Then
				ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(tField.FieldName, tField.RegexPattern))
			End If
		Next
    End Sub

    ''' <summary>
    ''' This class's rules are registered before those of the base class.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub

    ''' <summary>
    ''' Builds the object directly, without the DataPortal, so no key is set and no rule has been
    ''' checked yet.
    ''' </summary>
    Public Shared Function BlankAA()
        Return New AA
    End Function

    ''' <summary>
    ''' Runs DataPortal_Create, which sets the keys and checks all rules without touching the
    ''' database.
    ''' </summary>
    Public Shared Function NewAA(ByVal assetCode As String, ByVal assetSubCode As String) As AA
        Return DataPortal.Create(Of AA)(New Criteria(assetCode, assetSubCode))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As AA
		' The pattern matches the text before the first colon, then each run after a colon. For
		' "A100:01" the first match is "A100" and NextMatch gives "01"; with no colon, NextMatch
		' finds nothing and the sub code is an empty string.
		Dim iCode As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
		Dim inDB As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        Return NewAA(iCode, inDB)
    End Function

    Public Shared Function GetAA(ByVal assetCode As String, ByVal assetSubCode As String) As AA
        Return DataPortal.Fetch(Of AA)(New Criteria(assetCode, assetSubCode))
    End Function

    ''' <summary>
    ''' Splits ID the same way as NewBO, then loads the stored record through GetAA.
    ''' </summary>
    Public Shared Function GetBO(ByVal ID As String) As AA
		Dim iCode As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
		Dim inDB As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
		Return GetAA(iCode, inDB)
	End Function

    Public Shared Sub DeleteAA(ByVal assetCode As String, ByVal assetSubCode As String)
        DataPortal.Delete(New Criteria(assetCode, assetSubCode))
    End Sub

    ''' <summary>
    ''' Raises a ValidationException with a resource text for a clean object, and another for one
    ''' that is not savable, before anything is written.
    ''' </summary>
    Public Overloads Overrides Function Save() As AA
        If Not IsDirty Then
            Throw New ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        End If

        If Not IsSavable Then
            Throw New ValidationException( _
            String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr(myName)))
        End If

        ' The cache is cleared before MyBase.Save, so it is cleared even when the save then fails.
        ' Later list reads reload from the store.
        AAInfoList.InvalidateCache()
        Return MyBase.Save
    End Function

    ''' <summary>
    ''' The clone copies all field values, including _data, and then gets the new keys.
    ''' </summary>
    Public Function CloneAA(ByVal assetCode As String, ByVal assetSubCode As String) As AA
        Dim newItem As AA = MyBase.Clone()
        newItem._assetCode = assetCode
        newItem._assetSubCode = assetSubCode

        ' MarkNew makes the next Save insert a row instead of updating the source row. Rechecking
        ' rules refreshes the broken-rule state for the new keys.
        newItem.MarkNew()
        newItem.ValidationRules.CheckRules()
        newItem.ApplyEdit()
        Return newItem

    End Function

#Region " Factory Methods "


    ''' <summary>
    ''' RunLocal keeps creation on the calling side, since it only copies the keys and checks rules.
    ''' </summary>
    <RunLocal()> _
    Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
        ' The other fields stay empty until a setter or fetch fills them.
        _assetCode = criteria._AssetCode
        _assetSubCode = criteria._AssetSubCode

        ValidationRules.CheckRules()

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext

            ' Selects by database name, table code FAA and the padded key string that
            ' Criteria.KeyFields builds.
            Dim q = From _AA In ctx.DataContext.SSRFMSCs _
                        Where _AA.SUN_DB = _DTB _
                        AndAlso _AA.SUN_TB = _SUNTB _
                        AndAlso _AA.KEY_FIELDS = criteria.KeyFields



            ' Only the first matching row is used. If none matches, the fields keep their unset
            ' values and no error is raised.
            For Each _AA In q
                _data = _AA.SUN_DATA.TrimEnd

                'populate properties
                _assetCode = ClassSchema(Of AA).GetSubData("_assetCode", _AA.KEY_FIELDS).Trim
                _assetSubCode = ClassSchema(Of AA).GetSubData("_assetSubCode", _AA.KEY_FIELDS).Trim

                _lookup = _AA.LOOKUP.TrimEnd
                _updated = _AA.UPDATED.Trim
                ' Each value is cut from the packed SUN_DATA string by its position in the schema;
                ' the analysis codes are trimmed on both ends.
                _descriptn = ClassSchema(Of AA).GetSubData("_descriptn", _data).TrimEnd
                _analT0 = ClassSchema(Of AA).GetSubData("_analT0", _data).Trim
                _analT1 = ClassSchema(Of AA).GetSubData("_analT1", _data).Trim
                _analT2 = ClassSchema(Of AA).GetSubData("_analT2", _data).Trim
                _analT3 = ClassSchema(Of AA).GetSubData("_analT3", _data).Trim
                _analT4 = ClassSchema(Of AA).GetSubData("_analT4", _data).Trim
                _analT5 = ClassSchema(Of AA).GetSubData("_analT5", _data).Trim
                _analT6 = ClassSchema(Of AA).GetSubData("_analT6", _data).Trim
                _analT7 = ClassSchema(Of AA).GetSubData("_analT7", _data).Trim
                _analT8 = ClassSchema(Of AA).GetSubData("_analT8", _data).Trim
                _analT9 = ClassSchema(Of AA).GetSubData("_analT9", _data).Trim
                _factor.Text = ClassSchema(Of AA).GetSubData("_factor", _data).Trim
                ' Undoes the storage scaling. Stored text "0000150000" reads as 150000 and becomes
                ' 1.5.
                _factor.Float = _factor.Float / 100000

                Exit For

            Next
        End Using
    End Sub


	''' <summary>
	''' Used for both insert and update: the stored procedure is given the key string, lookup,
	''' today's date in its SUN format and the rebuilt data string.
	''' </summary>
	Protected Overrides Sub DataPortal_Insert()
		Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
			Dim KF As String = String.Empty
			' KF starts empty and is built from the two keys at their schema positions.
			ClassSchema(Of AA).SetSubData("_assetCode", _assetCode, KF)
			ClassSchema(Of AA).SetSubData("_assetSubCode", _assetSubCode, KF)
			
			ClassSchema(Of AA).SetSubData("_descriptn", _descriptn, _data)
			ClassSchema(Of AA).SetSubData("_analT0", _analT0, _data)
			ClassSchema(Of AA).SetSubData("_analT1", _analT1, _data)
			ClassSchema(Of AA).SetSubData("_analT2", _analT2, _data)
			ClassSchema(Of AA).SetSubData("_analT3", _analT3, _data)
			ClassSchema(Of AA).SetSubData("_analT4", _analT4, _data)
			ClassSchema(Of AA).SetSubData("_analT5", _analT5, _data)
			ClassSchema(Of AA).SetSubData("_analT6", _analT6, _data)
			ClassSchema(Of AA).SetSubData("_analT7", _analT7, _data)
			ClassSchema(Of AA).SetSubData("_analT8", _analT8, _data)
			ClassSchema(Of AA).SetSubData("_analT9", _analT9, _data)
			' Scales the factor to a ten-digit integer, so 1.5 is stored as "0000150000".
			ClassSchema(Of AA).SetSubData("_factor", String.Format("{0:0000000000}", _factor.Float * 100000), _data)


			ctx.DataContext.velvatix_SSRFMSC_InsertUpdate(_DTB, _SUNTB, KF, _lookup, Today.ToSunDate, _data)

		End Using
	End Sub

	''' <summary>
	''' Update takes the same path as insert, since the stored procedure handles both.
	''' </summary>
	Protected Overrides Sub DataPortal_Update()
		DataPortal_Insert()
	End Sub

    ''' <summary>
    ''' Deletes the row for this object's current keys.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_assetCode, _assetSubCode))
    End Sub

    Private Overloads Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn = ConnectionManager.GetManager()
            Using cm = cn.Connection.CreateSQLCommand
                ' Parameters replace a Nothing database name or key string with an empty string
                ' before the DELETE runs.
                cm.CommandText = <Script>DELETE SSRFMSC WHERE SUN_DB=@SUN_DB AND SUN_TB=@SUN_TB AND KEY_FIELDS=@KEY_FIELDS</Script>.Value.Trim
                cm.Parameters.AddWithValue("@SUN_DB", If(_DTB, String.Empty))
                cm.Parameters.AddWithValue("@SUN_TB", _SUNTB)
                cm.Parameters.AddWithValue("@KEY_FIELDS", If(criteria.KeyFields, String.Empty))
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region " Exists "

    ''' <summary>
    ''' Checks the cached info list rather than the database, so it reflects the list as of its last
    ''' load. The found item is discarded.
    ''' </summary>
    Public Shared Function Exists(ByVal assetCode As String, ByVal assetSubCode As String) As Boolean
        Dim objId = String.Format("{0}:{1}", assetCode, assetSubCode)
        Dim item As AAInfo = Nothing
        Return AAInfoList.ContainsID(objId, item)

    End Function

    ''' <summary>
    ''' ID must already be in code:subcode form.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim objId = ID
        Dim item As AAInfo = Nothing
        Return AAInfoList.ContainsID(objId, item)

    End Function


#End Region

#Region "IGenPart"
    ''' <summary>
    ''' newId needs at least one colon; with none, the second match does not exist and reading
    ''' ids(1) throws. Both parts are trimmed before cloning.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
        Dim ids = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim iCode = ids(0).Value.Trim
        Dim inDB = ids(1).Value.Trim
        Return Me.CloneAA(iCode, inDB)
    End Function

    ''' <summary>
    ''' Exposes the shared GetBO through the interface, so callers holding only an instance can load
    ''' another record by its id.
    ''' </summary>
    Function getBO1(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function

    Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
        Return Me.GetType.ToString
    End Function

    ''' <summary>
    ''' Uses the leaf of the full type name, which Save also passes as a resource key for its error
    ''' text.
    ''' </summary>
    Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
        Return Me.GetType.ToString.Leaf
    End Function

    ''' <summary>
    ''' Returns the same cached list that Exists searches and that Save invalidates.
    ''' </summary>
    Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
        Return AAInfoList.GetAAInfoList
    End Function
#End Region

#Region " Criteria "

    ''' <summary>
    ''' Carries the two keys through the DataPortal, so it must stay serializable.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria

        Friend _AssetCode As String
        Friend _AssetSubCode As String

        Public Sub New(ByVal assetCode As String, ByVal assetSubCode As String)
            _AssetCode = assetCode
            _AssetSubCode = assetSubCode
        End Sub

        ''' <summary>
        ''' Each key part is fitted to a fixed width, 10 for the code and 5 for the sub code, with
        ''' space fill. The resulting string is compared against KEY_FIELDS in fetch and delete.
        ''' </summary>
        Public Function KeyFields() As String
            Return _AssetCode.FitRight(10, " "c) & _
			_AssetSubCode.FitRight(5, " "c)
		End Function

	End Class

#End Region

End Class
#End Region
End Namespace
