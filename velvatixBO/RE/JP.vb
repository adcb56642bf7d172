' Represents one journal preset line as an editable CSLA business object and persists it to
' velvatix_RFMSC. Fetch reads the row matching the database code, the table code and a key built
' by Criteria.GetKey, then unpacks each named field from PSM_DATA through ClassSchema.GetSubData.
' Insert and update both repack the fields with SetSubData and call the same stored procedure.
' Delete removes the row by the same three-part key. Callers that hold only a string id use the
' form "presetCode:lineNo", which GetIdValue produces and NewBO, GetBO, Exists and CloneBO split
' with one shared regular expression.
Option Explicit On

Imports Csla
Imports Csla.Validation
Imports QDBO
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports System.Text.RegularExpressions
Imports System.Linq

Namespace RE
''' <summary>
''' One line of a journal preset, stored as a row of the shared reference table velvatix_RFMSC. A
''' row is identified by the database code, the table code in STR_AJP and a ten-character KEY_FIELDS
''' value. Apart from the lookup and the updated date, every field is packed into the single
''' PSM_DATA column.
''' </summary>
<Serializable()> _
Partial Public Class JP
    Inherits BusinessBase(Of JP)
    Implements IGenPartObject

#Region "Business Methods"

    ''' <summary>
    ''' Table code sent as VELVATIX_TB by fetch, insert/update and delete alike, so every row this
    ''' class touches shares this value; changing it moves the class to other rows.
    ''' </summary>
    Const STR_AJP As String = "RJP"

    ''' <summary>
    ''' The database code, used as the VELVATIX_DB part of the row key by fetch, save and delete.
    ''' </summary>
    Private _DTB As String

    ''' <summary>
    ''' Preset code forming the first five characters of KEY_FIELDS; it has no setter and is
    ''' assigned only in DataPortal_Create, DataPortal_Fetch and CloneJP, so the key of an object
    ''' can't change through its properties.
    ''' </summary>
    Private _jrnalType As String

    ''' <summary>
    ''' Line number, the second half of the key; code assigns its Text from strings, and LineNo
    ''' reads it back as a five-digit number.
    ''' </summary>
    Private _lineNo As SmartInt32

    ''' <summary>
    ''' Stored in the LOOKUP column of its own rather than inside PSM_DATA.
    ''' </summary>
    Private _lookup As String

    ''' <summary>
    ''' Read from the UPDATED column on fetch, but AddInsertParameters always sends today's date, so
    ''' a value set through Updated is not written back.
    ''' </summary>
    Private _updated As String
    ''' <summary>
    ''' From here to _analR9 each field lives inside PSM_DATA under a sub-field name equal to the
    ''' field's own name; DataPortal_Fetch and AddInsertParameters must use the same name strings or
    ''' a value will be lost on the round trip.
    ''' </summary>
    Private _linePrompt As String
    ''' <summary>
    ''' Held as a number like _lineNo; it is packed through the BaseLineNo property, so the stored
    ''' text is the five-digit form.
    ''' </summary>
    Private _baseLineNo As SmartInt32
    Private _period As String
    Private _transDate As String
    Private _descriptn As String
    Private _accntCode As String
    Private _assetCode As String
    Private _subCode As String
    Private _convCode As String
    Private _otherAmt As String
    Private _amount As String
    ''' <summary>
    ''' Holds "Y" when set through Force, or an empty string; a fetched value may be anything
    ''' PSM_DATA held for this sub-field.
    ''' </summary>
    Private _force As String
    Private _onlineAlloc As String
    Private _dueDate As String
    Private _accntType1 As String
    Private _accntType2 As String
    Private _vID As String
    Private _convRate As String
    ''' <summary>
    ''' Exposed through DC without the read/write checks that the other properties make.
    ''' </summary>
    Private _dc As String
    Private _analR0 As String
    Private _analR1 As String
    Private _analR2 As String
    Private _analR3 As String
    Private _analR4 As String
    Private _analR5 As String
    Private _analR6 As String
    Private _analR7 As String
    Private _analR8 As String
    Private _analR9 As String

    Private _data As String

    ''' <summary>
    ''' DataObjectField(True, False) marks the property as part of the primary key and not an
    ''' identity column for data-bound designers; LineNo carries the same mark.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JrnalType() As String
        Get
            ' With throwOnFalse set to True, CanReadProperty raises an exception instead of
            ' returning False when access is denied; AddAuthorizationRules adds no rules, so the
            ' outcome rests on CSLA's defaults.
            CanReadProperty("JrnalType", True)
            Return _jrnalType
        End Get
    End Property

    ''' <summary>
    ''' Read without a CanReadProperty check; returns an empty string while the number is empty,
    ''' otherwise e.g. 42 becomes "00042", the form used in GetIdValue and in the saved key.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As String
        Get
            If _lineNo.IsEmpty Then Return String.Empty Else Return String.Format("{0:00000}", _lineNo.Int)
        End Get
    End Property

    ''' <summary>
    ''' Each string property below follows one pattern: check access, turn Nothing into an empty
    ''' string, and call PropertyHasChanged only when the value differs.
    ''' </summary>
    Public Property Lookup() As String
        Get
            CanReadProperty("Lookup", True)
            Return _lookup
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Lookup", True)
            ' After this normalisation the setter never stores Nothing, and the Equals comparison
            ' below gets a real string as its argument.
            If Value Is Nothing Then Value = String.Empty
            ' PropertyHasChanged marks the object dirty and re-runs the validation rules for this
            ' property, so an unchanged value leaves IsDirty untouched and Save will refuse.
            If Not _lookup.Equals(Value) Then
                _lookup = Value
                PropertyHasChanged("Lookup")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes made here mark the object dirty but do not reach the database, since the UPDATED
    ''' parameter is always today's date.
    ''' </summary>
    Public Property Updated() As String
        Get
            CanReadProperty("Updated", True)
            Return _updated
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Updated", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _updated.Equals(Value) Then
                _updated = Value
                PropertyHasChanged("Updated")
            End If
        End Set
    End Property

    Public Property LinePrompt() As String
        Get
            CanReadProperty("LinePrompt", True)
            Return _linePrompt
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("LinePrompt", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _linePrompt.Equals(Value) Then
                _linePrompt = Value
                PropertyHasChanged("LinePrompt")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter pads to five digits like LineNo; the setter assigns the raw text to the number
    ''' and does not replace Nothing with an empty string, unlike the other setters.
    ''' </summary>
    Public Property BaseLineNo() As String
        Get
            If _baseLineNo.IsEmpty Then Return String.Empty Else Return String.Format("{0:00000}", _baseLineNo.Int)
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("BaseLineNo", True)
            If Not _baseLineNo.Equals(Value) Then
                _baseLineNo.Text = Value
                PropertyHasChanged("BaseLineNo")
            End If
        End Set
    End Property

    Public Property Period() As String
        Get
            CanReadProperty("Period", True)
            Return _period
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Period", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _period.Equals(Value) Then
                _period = Value
                PropertyHasChanged("Period")
            End If
        End Set
    End Property

    Public Property TransDate() As String
        Get
            CanReadProperty("TransDate", True)
            Return _transDate
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("TransDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _transDate.Equals(Value) Then
                _transDate = Value
                PropertyHasChanged("TransDate")
            End If
        End Set
    End Property

    Public Property Descriptn() As String
        Get
            CanReadProperty("Descriptn", True)
            Return _descriptn
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Descriptn", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _descriptn.Equals(Value) Then
                _descriptn = Value
                PropertyHasChanged("Descriptn")
            End If
        End Set
    End Property

    Public Property AccntCode() As String
        Get
            CanReadProperty("AccntCode", True)
            Return _accntCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntCode.Equals(Value) Then
                _accntCode = Value
                PropertyHasChanged("AccntCode")
            End If
        End Set
    End Property

    Public Property AssetCode() As String
        Get
            CanReadProperty("AssetCode", True)
            Return _assetCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AssetCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _assetCode.Equals(Value) Then
                _assetCode = Value
                PropertyHasChanged("AssetCode")
            End If
        End Set
    End Property

    Public Property SubCode() As String
        Get
            CanReadProperty("SubCode", True)
            Return _subCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("SubCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _subCode.Equals(Value) Then
                _subCode = Value
                PropertyHasChanged("SubCode")
            End If
        End Set
    End Property

    Public Property ConvCode() As String
        Get
            CanReadProperty("ConvCode", True)
            Return _convCode
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ConvCode", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _convCode.Equals(Value) Then
                _convCode = Value
                PropertyHasChanged("ConvCode")
            End If
        End Set
    End Property

    Public Property OtherAmt() As String
        Get
            CanReadProperty("OtherAmt", True)
            Return _otherAmt
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("OtherAmt", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _otherAmt.Equals(Value) Then
                _otherAmt = Value
                PropertyHasChanged("OtherAmt")
            End If
        End Set
    End Property

    Public Property Amount() As String
        Get
            CanReadProperty("Amount", True)
            Return _amount
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("Amount", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _amount.Equals(Value) Then
                _amount = Value
                PropertyHasChanged("Amount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads True when _force matches the pattern ^Y; writing True stores exactly "Y" and writing
    ''' False stores an empty string.
    ''' </summary>
    Public Property Force() As Boolean
        Get
            CanReadProperty("Force", True)
            Return _force.MatchesRegExp("^Y", True)
        End Get
        Set(ByVal Value As Boolean)
            CanWriteProperty("Force", True)
            ' The comparison uses exact equality, so if a fetched value is "YES", Force reads True
            ' but this test still sees a difference; setting True then rewrites the value to "Y"
            ' and marks the object changed.
            If (_force = "Y") <> Value Then
                If Value Then _force = "Y" Else _force = String.Empty
                PropertyHasChanged("Force")
            End If
        End Set
    End Property

    Public Property OnlineAlloc() As String
        Get
            CanReadProperty("OnlineAlloc", True)
            Return _onlineAlloc
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("OnlineAlloc", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _onlineAlloc.Equals(Value) Then
                _onlineAlloc = Value
                PropertyHasChanged("OnlineAlloc")
            End If
        End Set
    End Property

    Public Property DueDate() As String
        Get
            CanReadProperty("DueDate", True)
            Return _dueDate
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("DueDate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _dueDate.Equals(Value) Then
                _dueDate = Value
                PropertyHasChanged("DueDate")
            End If
        End Set
    End Property

    Public Property AccntType1() As String
        Get
            CanReadProperty("AccntType1", True)
            Return _accntType1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntType1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntType1.Equals(Value) Then
                _accntType1 = Value
                PropertyHasChanged("AccntType1")
            End If
        End Set
    End Property

    Public Property AccntType2() As String
        Get
            CanReadProperty("AccntType2", True)
            Return _accntType2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AccntType2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _accntType2.Equals(Value) Then
                _accntType2 = Value
                PropertyHasChanged("AccntType2")
            End If
        End Set
    End Property

    Public Property VID() As String
        Get
            CanReadProperty("VID", True)
            Return _vID
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("VID", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _vID.Equals(Value) Then
                _vID = Value
                PropertyHasChanged("VID")
            End If
        End Set
    End Property

    Public Property ConvRate() As String
        Get
            CanReadProperty("ConvRate", True)
            Return _convRate
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("ConvRate", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _convRate.Equals(Value) Then
                _convRate = Value
                PropertyHasChanged("ConvRate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties, DC makes no CanReadProperty or CanWriteProperty call.
    ''' </summary>
    Public Property DC() As String
        Get
            Return _dc
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = String.Empty
            If Not _dc.Equals(Value) Then
                _dc = Value
                PropertyHasChanged("DC")
            End If
        End Set
    End Property

    ''' <summary>
    ''' AnalR0 through AnalR9 are ten analysis values with identical handling, each packed into
    ''' PSM_DATA under its own field name.
    ''' </summary>
    Public Property AnalR0() As String
        Get
            CanReadProperty("AnalR0", True)
            Return _analR0
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR0", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR0.Equals(Value) Then
                _analR0 = Value
                PropertyHasChanged("AnalR0")
            End If
        End Set
    End Property

    Public Property AnalR1() As String
        Get
            CanReadProperty("AnalR1", True)
            Return _analR1
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR1", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR1.Equals(Value) Then
                _analR1 = Value
                PropertyHasChanged("AnalR1")
            End If
        End Set
    End Property

    Public Property AnalR2() As String
        Get
            CanReadProperty("AnalR2", True)
            Return _analR2
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR2", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR2.Equals(Value) Then
                _analR2 = Value
                PropertyHasChanged("AnalR2")
            End If
        End Set
    End Property

    Public Property AnalR3() As String
        Get
            CanReadProperty("AnalR3", True)
            Return _analR3
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR3", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR3.Equals(Value) Then
                _analR3 = Value
                PropertyHasChanged("AnalR3")
            End If
        End Set
    End Property

    Public Property AnalR4() As String
        Get
            CanReadProperty("AnalR4", True)
            Return _analR4
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR4", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR4.Equals(Value) Then
                _analR4 = Value
                PropertyHasChanged("AnalR4")
            End If
        End Set
    End Property

    Public Property AnalR5() As String
        Get
            CanReadProperty("AnalR5", True)
            Return _analR5
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR5", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR5.Equals(Value) Then
                _analR5 = Value
                PropertyHasChanged("AnalR5")
            End If
        End Set
    End Property

    Public Property AnalR6() As String
        Get
            CanReadProperty("AnalR6", True)
            Return _analR6
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR6", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR6.Equals(Value) Then
                _analR6 = Value
                PropertyHasChanged("AnalR6")
            End If
        End Set
    End Property

    Public Property AnalR7() As String
        Get
            CanReadProperty("AnalR7", True)
            Return _analR7
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR7", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR7.Equals(Value) Then
                _analR7 = Value
                PropertyHasChanged("AnalR7")
            End If
        End Set
    End Property

    Public Property AnalR8() As String
        Get
            CanReadProperty("AnalR8", True)
            Return _analR8
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR8", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR8.Equals(Value) Then
                _analR8 = Value
                PropertyHasChanged("AnalR8")
            End If
        End Set
    End Property

    Public Property AnalR9() As String
        Get
            CanReadProperty("AnalR9", True)
            Return _analR9
        End Get
        Set(ByVal Value As String)
            CanWriteProperty("AnalR9", True)
            If Value Is Nothing Then Value = String.Empty
            If Not _analR9.Equals(Value) Then
                _analR9 = Value
                PropertyHasChanged("AnalR9")
            End If
        End Set
    End Property

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _jrnalType, LineNo)
    End Function

#End Region

#Region "Validation Rules"
    ''' <summary>
    ''' Builds rules from the ClassSchema field list rather than hard-coded ones: a field marked
    ''' Required gets StringRequired and a field with a pattern gets RegExMatch, each keyed by the
    ''' schema's field name, which must equal a property name for PropertyHasChanged to trigger it.
    ''' </summary>
    Private Sub AddSharedCommonRules()
        For Each item As BusinessRules.ClassField In BusinessRules.ClassSchema(Of JP)._fieldList
            If item.Required = True Then
                ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, item.FieldName)
            End If
            If Not String.IsNullOrEmpty(item.RegexPattern) Then
                ' The DC field is registered under the rule name "D_C" instead of its schema name,
                ' and it uses the CommonRules type reached through the imports rather than the one
                ' qualified by Validation.
                If item.FieldName = "DC" Then
                    ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, _
                                            New CommonRules.RegExRuleArgs("D_C", item.RegexPattern))
                Else
                ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, _
                                        New Validation.CommonRules.RegExRuleArgs(item.FieldName, item.RegexPattern))
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Schema-driven rules are added before the base class adds its own.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        AddSharedCommonRules()
        MyBase.AddBusinessRules()
    End Sub
#End Region

#Region "Authorization Rules"

    ''' <summary>
    ''' No per-property roles are declared, so the CanReadProperty and CanWriteProperty calls
    ''' throughout fall back to CSLA's defaults.
    ''' </summary>
    Protected Overrides Sub AddAuthorizationRules()
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Creates an object without the data portal and with no key set, then runs every rule, so
    ''' broken rules are already listed on the returned object.
    ''' </summary>
    Public Shared Function BlankJP() As Object
        Dim item As New JP
        item.ValidationRules.CheckRules()
        Return item
    End Function

    ''' <summary>
    ''' Goes through DataPortal.Create; because DataPortal_Create is marked RunLocal, this creation
    ''' runs in the calling process.
    ''' </summary>
    Public Shared Function NewJP(ByVal pPresetCode As String, ByVal lineNo As String) As JP
        Return DataPortal.Create(Of JP)(New Criteria(pPresetCode, lineNo))
    End Function

    Public Shared Function NewBO(ByVal ID As String) As JP
        ' The pattern matches the text before the first colon (anchored by ^) or the text after a
        ' colon (by the lookbehind); "JV:42" gives "JV" then "42". With no colon, NextMatch finds
        ' nothing and the line number becomes an empty string.
        Dim _jrnalType As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim _lineNo As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        Return NewJP(_jrnalType, _lineNo)
    End Function

    ''' <summary>
    ''' If no row matches, DataPortal_Fetch's loop never runs and the returned object keeps default
    ''' field values, including an unset preset code.
    ''' </summary>
    Public Shared Function GetJP(ByVal pPresetCode As String, ByVal lineNo As String) As JP
        Return DataPortal.Fetch(Of JP)(New Criteria(pPresetCode, lineNo))
    End Function

    Public Shared Function GetBO(ByVal ID As String) As JP
        Dim _jrnalType As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim _lineNo As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        Return GetJP(_jrnalType, _lineNo)
    End Function

    ''' <summary>
    ''' Deletes directly by key through DataPortal_Delete, without loading the object first.
    ''' </summary>
    Public Shared Sub DeleteJP(ByVal pPresetCode As String, ByVal lineNo As String)
        DataPortal.Delete(New Criteria(pPresetCode, lineNo))
    End Sub

    ''' <summary>
    ''' Both guards throw before any database work; the JPLInfoList cache is invalidated before the
    ''' base save runs, so it is cleared even if the save then fails.
    ''' </summary>
    Public Overloads Overrides Function Save() As JP
        If Not IsDirty Then Throw New ValidationException(ResStr("NOTDIRTY"))
        If Not IsSavable Then Throw New ValidationException(String.Format(ResStr("INVALID"), ResStr("JP")))
        JPLInfoList.InvalidateCache()
        Return MyBase.Save()
    End Function

    ''' <summary>
    ''' Clone gives an independent deep copy; the new key is written straight into the fields,
    ''' bypassing the setters, and MarkNew makes the next Save go to DataPortal_Insert rather than
    ''' DataPortal_Update.
    ''' </summary>
    Public Function CloneJP(ByVal pPresetCode As String, ByVal lineNo As String) As JP
        Dim clonedJP As JP = Clone()
        clonedJP._jrnalType = pPresetCode
        clonedJP._lineNo.Text = lineNo
        clonedJP.MarkNew()
        ' Rules are re-checked because the copy carries the source object's broken-rule state.
        clonedJP.ValidationRules.CheckRules()
        Return clonedJP
    End Function

#End Region

#Region "Private/Protected Factory Methods"

    ''' <summary>
    ''' RunLocal keeps creation in the caller's process; only the key is set, and all other fields
    ''' keep their defaults.
    ''' </summary>
    <RunLocal()> _
    Private Sub DataPortal_Create(ByVal criteria As Criteria)
        _jrnalType = criteria.PresetCode
        _lineNo.Text = criteria.LineNo
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Loads at most one row: the query selects on database code, table code and the ten-character
    ''' key from Criteria, and the loop exits after the first match.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
        Dim pSPCod As String
        Using ctx As ContextManager(Of REF_DATADataContext) = ContextManager(Of REF_DATADataContext).GetDataContext
            Dim q = From _JD In ctx.DataContext.velvatix_RFMSCs _
                    Where _JD.VELVATIX_DB = _DTB _
                    AndAlso _JD.VELVATIX_TB = STR_AJP _
                    AndAlso _JD.KEY_FIELDS = criteria.GetKey

            For Each _JD In q
                ' The key is taken from the criteria, not the row, so the object carries the
                ' normalised line number that Criteria produced.
                _jrnalType = criteria.PresetCode
                _lineNo.Text = criteria.LineNo

                _lookup = _JD.LOOKUP.Trim
                ' Only trailing spaces are cut from the packed string, so its start stays as
                ' stored when GetSubData reads it.
                pSPCod = _JD.PSM_DATA.TrimEnd
                _updated = _JD.UPDATED.Trim

                ' Every unpacked value is trimmed, so padding inside PSM_DATA does not reach the
                ' properties; the sub-field names must match those passed to SetSubData in
                ' AddInsertParameters.
                _linePrompt = BusinessRules.ClassSchema(Of JP).GetSubData("_linePrompt", pSPCod).Trim
                _baseLineNo.Text = BusinessRules.ClassSchema(Of JP).GetSubData("_baseLineNo", pSPCod).Trim
                _period = BusinessRules.ClassSchema(Of JP).GetSubData("_period", pSPCod).Trim
                _transDate = BusinessRules.ClassSchema(Of JP).GetSubData("_transDate", pSPCod).Trim
                _descriptn = BusinessRules.ClassSchema(Of JP).GetSubData("_descriptn", pSPCod).Trim
                _accntCode = BusinessRules.ClassSchema(Of JP).GetSubData("_accntCode", pSPCod).Trim
                _assetCode = BusinessRules.ClassSchema(Of JP).GetSubData("_assetCode", pSPCod).Trim
                _subCode = BusinessRules.ClassSchema(Of JP).GetSubData("_subCode", pSPCod).Trim
                _convCode = BusinessRules.ClassSchema(Of JP).GetSubData("_convCode", pSPCod).Trim
                _otherAmt = BusinessRules.ClassSchema(Of JP).GetSubData("_otherAmt", pSPCod).Trim
                _amount = BusinessRules.ClassSchema(Of JP).GetSubData("_amount", pSPCod).Trim
                _force = BusinessRules.ClassSchema(Of JP).GetSubData("_force", pSPCod).Trim
                _onlineAlloc = BusinessRules.ClassSchema(Of JP).GetSubData("_onlineAlloc", pSPCod).Trim
                _dueDate = BusinessRules.ClassSchema(Of JP).GetSubData("_dueDate", pSPCod).Trim
                _accntType1 = BusinessRules.ClassSchema(Of JP).GetSubData("_accntType1", pSPCod).Trim
                _accntType2 = BusinessRules.ClassSchema(Of JP).GetSubData("_accntType2", pSPCod).Trim
                _vID = BusinessRules.ClassSchema(Of JP).GetSubData("_vID", pSPCod).Trim
                _convRate = BusinessRules.ClassSchema(Of JP).GetSubData("_convRate", pSPCod).Trim
                _dc = BusinessRules.ClassSchema(Of JP).GetSubData("_dc", pSPCod).Trim
                _analR0 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR0", pSPCod).Trim
                _analR1 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR1", pSPCod).Trim
                _analR2 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR2", pSPCod).Trim
                _analR3 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR3", pSPCod).Trim
                _analR4 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR4", pSPCod).Trim
                _analR5 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR5", pSPCod).Trim
                _analR6 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR6", pSPCod).Trim
                _analR7 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR7", pSPCod).Trim
                _analR8 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR8", pSPCod).Trim
                _analR9 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR9", pSPCod).Trim
                ' Ends after the first row; any further rows with the same key are ignored.
                Exit For
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Runs for new objects only; Save has already required IsDirty, so no dirty check is repeated
    ''' here, unlike DataPortal_Update.
    ''' </summary>
    Protected Overrides Sub DataPortal_Insert()
        Using mgr As ConnectionManager = ConnectionManager.GetManager(), cn As SqlClient.SqlConnection = mgr.Connection
            ExecuteInsert(cn)
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same stored procedure as ExecuteUpdate, so the procedure itself must decide between
    ''' insert and update for the key.
    ''' </summary>
    Private Sub ExecuteInsert(ByVal cn As SqlClient.SqlConnection)
        Using cmdProc As SqlClient.SqlCommand = CreateSQLCommand(cn)
            cmdProc.CommandType = CommandType.StoredProcedure
            cmdProc.CommandText = "velvatix_RFMSC_InsertUpdate"
            AddInsertParameters(cmdProc)
            cmdProc.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Fills the parameters shared by insert and update: the row key, LOOKUP, today's date and the
    ''' packed PSM_DATA string.
    ''' </summary>
    Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
        cm.Parameters.AddWithValue("@VELVATIX_DB", _DTB)
        cm.Parameters.AddWithValue("@VELVATIX_TB", STR_AJP)
        cm.Parameters.AddWithValue("@LOOKUP", _lookup)
        ' UPDATED is always today's date as a SmartDate database value, whatever _updated holds.
        With cm.Parameters.AddWithValue("@UPDATED", New SmartDate(Today).DBValue)
        End With
        ' The key puts the preset code in positions 1 to 5 and the five-digit LineNo in positions
        ' 6 to 10, both filled with spaces; Criteria.GetKey builds the same layout, and fetch and
        ' delete find the saved row only while both stay in step.
        Dim _key_FIELDS As String = String.Empty
        StrUtilities.Fill(_key_FIELDS, 1, 5, _jrnalType, " "c)
        StrUtilities.Fill(_key_FIELDS, 6, 5, LineNo, " "c)
        cm.Parameters.AddWithValue("@KEY_FIELDS", _key_FIELDS)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_linePrompt", _linePrompt, _data)
        ' The BaseLineNo property is packed rather than the raw number, so the stored text is five
        ' digits, e.g. 7 becomes "00007", or empty when no number is set.
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_baseLineNo", BaseLineNo, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_period", _period, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_transDate", _transDate, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_descriptn", _descriptn, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_accntCode", _accntCode, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_assetCode", _assetCode, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_subCode", _subCode, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_convCode", _convCode, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_otherAmt", _otherAmt, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_amount", _amount, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_force", _force, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_onlineAlloc", _onlineAlloc, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_dueDate", _dueDate, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_accntType1", _accntType1, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_accntType2", _accntType2, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_vID", _vID, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_convRate", _convRate, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_dc", _dc, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR0", _analR0, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR1", _analR1, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR2", _analR2, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR3", _analR3, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR4", _analR4, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR5", _analR5, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR6", _analR6, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR7", _analR7, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR8", _analR8, _data)
        velvatix.BO.BusinessRules.ClassSchema(Of JP).SetSubData("_analR9", _analR9, _data)
        cm.Parameters.AddWithValue("@PSM_DATA", _data)
    End Sub

    ''' <summary>
    ''' Opens its own connection from Database.LanletecConnection instead of the ConnectionManager
    ''' used by DataPortal_Insert, and executes only when the object is dirty.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Using cn As New SqlClient.SqlConnection(velvatix.Helper.Database.LanletecConnection)
            cn.Open()
            If MyBase.IsDirty Then
                ' insert or update the object
                ' (assumes use of stored procedures)
                ExecuteUpdate(cn)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Identical to ExecuteInsert: same procedure, same parameters.
    ''' </summary>
    Private Sub ExecuteUpdate(ByVal cn As SqlClient.SqlConnection)
        Using cmdProc As SqlClient.SqlCommand = CreateSQLCommand(cn)
            cmdProc.CommandType = CommandType.StoredProcedure
            cmdProc.CommandText = "velvatix_RFMSC_InsertUpdate"
            AddInsertParameters(cmdProc)
            cmdProc.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Passes the raw line number text to Criteria, whose constructor brings it to five characters
    ''' before GetKey builds the key.
    ''' </summary>
    Protected Overrides Sub DataPortal_DeleteSelf()
        DataPortal_Delete(New Criteria(_jrnalType, _lineNo.Text))
    End Sub

    ''' <summary>
    ''' Reached both from DeleteJP, with caller-supplied values, and from DataPortal_DeleteSelf.
    ''' </summary>
    Private Sub DataPortal_Delete(ByVal criteria As Criteria)
        Using cn As New SqlClient.SqlConnection _
                (velvatix.Helper.Database.LanletecConnection)
            cn.Open()
            ExecuteDelete(cn, criteria)
        End Using
    End Sub

    Private Sub ExecuteDelete(ByVal cn As SqlClient.SqlConnection, ByVal criteria As Criteria)
        Using cmdProc As SqlClient.SqlCommand = CreateSQLCommand(cn)
            cmdProc.CommandType = CommandType.Text
            ' The XML literal only holds the SQL text; the values travel as parameters, and the
            ' WHERE clause uses the same three columns as the fetch query.
            cmdProc.CommandText = <Script>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS</Script>.Value.Trim
            ' A Nothing database code is sent as an empty string, so the parameter always carries
            ' a value.
            cmdProc.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
            cmdProc.Parameters.AddWithValue("@VELVATIX_TB", STR_AJP)
            cmdProc.Parameters.AddWithValue("@KEY_FIELDS", criteria.GetKey)
            cmdProc.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "Exists, Clone Overloads"

    ''' <summary>
    ''' Splits the id like GetBO and asks JPLInfoList rather than the database; the line number is
    ''' passed as written, without the five-digit padding Criteria applies.
    ''' </summary>
    Public Shared Function Exists(ByVal ID As String) As Boolean
        Dim _jrnalType As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim _lineNo As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        Return JPLInfoList.ContainsCode(_jrnalType, _lineNo, Nothing)
    End Function

    Public Shared Function Exists(ByVal jrnalType As String, ByVal lineNo As String) As Boolean
        Return JPLInfoList.ContainsCode(jrnalType, lineNo, Nothing)
    End Function

    ''' <summary>
    ''' Splits the id with Regex.Matches and trims both parts; an id without a colon yields one
    ''' match, so reading the second one throws.
    ''' </summary>
    Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
        Dim _matches As MatchCollection = Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
        Dim _jrnalType As String = _matches(0).Value.Trim
        Dim _lineNo As String = _matches(1).Value.Trim
        Return CloneJP(_jrnalType, _lineNo)
    End Function

    ''' <summary>
    ''' Gives the generic interface access to GetBO.
    ''' </summary>
    Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
        Return GetBO(id)
    End Function

    ''' <summary>
    ''' Returns the standard command set shared by reference objects, with nothing specific to this
    ''' class.
    ''' </summary>
    Function myCommands() As String() Implements IGenPartObject.myCommands
        Return Helper.Action.StandardReferenceCommands()
    End Function

    ''' <summary>
    ''' GetType(JP).ToString returns the namespace-qualified type name.
    ''' </summary>
    Function myFullName() As String Implements IGenPartObject.myFullName
        Return GetType(JP).ToString
    End Function

    ''' <summary>
    ''' Short name, matching the ResStr key that Save uses when naming this object in its error
    ''' message.
    ''' </summary>
    Function myName() As String Implements IGenPartObject.myName
        Return "JP"
    End Function

    ''' <summary>
    ''' Supplies the list of lines from JPLInfoList, the same list whose cache Save invalidates.
    ''' </summary>
    Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
        Return JPLInfoList.GetJPLInfoList()
    End Function

#End Region

#Region "Criteria"

    ''' <summary>
    ''' Must be serializable because the data portal may send it across process boundaries.
    ''' </summary>
    <Serializable()> _
    Private Class Criteria
        Public PresetCode As String
        Public LineNo As String
        Public Sub New(ByVal pPresetCode As String, ByVal pLineNo As String)
            PresetCode = pPresetCode
            ' The line number is fitted to five characters using '0' as the fill character, so the
            ' key GetKey builds is meant to match the five-digit LineNo used when the row was
            ' saved.
            LineNo = StrUtilities.FitLeft(pLineNo, 5, "0"c)
        End Sub
        ''' <summary>
        ''' Same ten-character layout as the key in AddInsertParameters: preset code in positions 1
        ''' to 5, line number in 6 to 10, space filled.
        ''' </summary>
        Public Function GetKey() As String
            Dim r As String = String.Empty
            StrUtilities.Fill(r, 1, 5, PresetCode, " "c)
            StrUtilities.Fill(r, 6, 5, LineNo, " "c)
            Return r
        End Function
    End Class

#End Region

End Class
End Namespace
