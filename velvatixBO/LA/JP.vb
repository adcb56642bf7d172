' Models one record kept as a row of the shared SSRFMSCs table, where three things pick the row: a
' database value, a fixed table tag and a key made from the journal type and a five-digit line
' number. Every other value is packed into the single SUN_DATA text column. Factory methods build
' a Criteria and go through the CSLA DataPortal, which calls the matching DataPortal_ routine.
' Fetch unpacks SUN_DATA into the private fields with ClassSchema.GetSubData. Insert and update
' repack them with SetSubData and send them through one stored procedure. Save and DeleteJP clear
' the JPLInfoList cache that the Exists methods read, and the IGenPartObject members accept and
' parse "code:line" identifiers.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules

Namespace LA

 ''' <summary>
 ''' A serializable CSLA editable object. Its key is _jrnalType plus _lineNo, and its remaining
 ''' fields are the unpacked parts of one SUN_DATA value.
 ''' </summary>
 <Serializable()> Public Class JP
  Inherits Csla.BusinessBase(Of JP)
  Implements IGenPartObject

  ''' <summary>
  ''' Sent as SUN_DB by fetch, insert and delete, so all three must see the same value for a record
  ''' to round-trip.
  ''' </summary>
  Private _DTB As String
  Private _jrnalType As String
  ''' <summary>
  ''' Held as SmartInt32 but exposed as text. LineNo renders it as five digits, and that form goes
  ''' into KEY_FIELDS and the identifier.
  ''' </summary>
  Private _lineNo As SmartInt32
  Private _lookup As String
  Private _updated As String
  Private _linePrompt As String
  ''' <summary>
  ''' Packed into SUN_DATA through the formatted BaseLineNo property, not as raw text.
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
  ''' Stored as "Y" or empty. The Boolean Force property maps it both ways.
  ''' </summary>
  Private _force As String
  Private _onlineAlloc As String
  Private _dueDate As String
  Private _accntType1 As String
  Private _accntType2 As String
  Private _vID As String
  Private _convRate As String
  Private _dc As String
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
  Private _data As String

  ''' <summary>
  ''' Marks JrnalType for data binding as a primary-key column that is not an identity column.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property JrnalType() As String
   Get
    CanReadProperty("JrnalType", True)
    Return _jrnalType
   End Get
  End Property

  ''' <summary>
  ''' Read-only key part with no CanReadProperty check. It returns the number padded to five digits
  ''' (12 becomes "00012"), or an empty string when the value is empty.
  ''' </summary>
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property LineNo() As String
   Get
    If _lineNo.IsEmpty Then
     Return String.Empty
    Else
     Return String.Format("{0:00000}", _lineNo.Int)
    End If
   End Get
  End Property

  ''' <summary>
  ''' The string setters below all follow this pattern: an authorization check, null converted to
  ''' empty, then an assignment only when the value differs.
  ''' </summary>
  Public Property Lookup() As String
   Get
    CanReadProperty("Lookup", True)
    Return _lookup
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("Lookup", True)
    ' Turning Nothing into an empty string keeps the stored field non-null for the Equals
    ' comparison and for packing into SUN_DATA.
    If Value Is Nothing Then Value = String.Empty
    ' PropertyHasChanged runs only on a real change, so setting the same value leaves IsDirty and
    ' the validation rules untouched.
    If Not _lookup.Equals(Value) Then
     _lookup = Value
     PropertyHasChanged("Lookup")
    End If
   End Set
  End Property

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
  ''' Exposes the number as text in the same five-digit form as LineNo, or as empty when unset.
  ''' </summary>
  Public Property BaseLineNo() As String
   Get
    If _baseLineNo.IsEmpty Then
     Return String.Empty
    Else
     Return String.Format("{0:00000}", _baseLineNo.Int)
    End If
   End Get
   Set(ByVal Value As String)
    ' The incoming text goes to the SmartInt32 Text. The getter reads it back through Int, so a
    ' stored 7 comes out as "00007".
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
  ''' Presents the "Y"/empty flag as a Boolean for binding.
  ''' </summary>
  Public Property Force() As Boolean
   Get
    CanReadProperty("Force", True)
    ' True when the stored text starts with Y, which also covers values loaded from SUN_DATA, not
    ' only those written by the setter.
    Return _force.MatchesRegExp("^Y", True)
   End Get
   Set(ByVal Value As Boolean)
    CanWriteProperty("Force", True)
    ' A change is detected by an exact comparison with "Y". Only then is the field rewritten as
    ' "Y" or empty and the object marked changed.
    If (_force = "Y") <> Value Then
     If Value Then
      _force = "Y"
     Else
      _force = String.Empty
     End If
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
  ''' The validation rule for this property is registered under the name "DC" in
  ''' AddSharedCommonRules.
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

  Public Property AnalT0() As String
   Get
    CanReadProperty("AnalT0", True)
    Return _analT0
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT0", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT0.Equals(Value) Then
     _analT0 = Value
     PropertyHasChanged("AnalT0")
    End If
   End Set
  End Property

  Public Property AnalT1() As String
   Get
    CanReadProperty("AnalT1", True)
    Return _analT1
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT1", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT1.Equals(Value) Then
     _analT1 = Value
     PropertyHasChanged("AnalT1")
    End If
   End Set
  End Property

  Public Property AnalT2() As String
   Get
    CanReadProperty("AnalT2", True)
    Return _analT2
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT2", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT2.Equals(Value) Then
     _analT2 = Value
     PropertyHasChanged("AnalT2")
    End If
   End Set
  End Property

  Public Property AnalT3() As String
   Get
    CanReadProperty("AnalT3", True)
    Return _analT3
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT3", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT3.Equals(Value) Then
     _analT3 = Value
     PropertyHasChanged("AnalT3")
    End If
   End Set
  End Property

  Public Property AnalT4() As String
   Get
    CanReadProperty("AnalT4", True)
    Return _analT4
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT4", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT4.Equals(Value) Then
     _analT4 = Value
     PropertyHasChanged("AnalT4")
    End If
   End Set
  End Property

  Public Property AnalT5() As String
   Get
    CanReadProperty("AnalT5", True)
    Return _analT5
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT5", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT5.Equals(Value) Then
     _analT5 = Value
     PropertyHasChanged("AnalT5")
    End If
   End Set
  End Property

  Public Property AnalT6() As String
   Get
    CanReadProperty("AnalT6", True)
    Return _analT6
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT6", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT6.Equals(Value) Then
     _analT6 = Value
     PropertyHasChanged("AnalT6")
    End If
   End Set
  End Property

  Public Property AnalT7() As String
   Get
    CanReadProperty("AnalT7", True)
    Return _analT7
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT7", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT7.Equals(Value) Then
     _analT7 = Value
     PropertyHasChanged("AnalT7")
    End If
   End Set
  End Property

  Public Property AnalT8() As String
   Get
    CanReadProperty("AnalT8", True)
    Return _analT8
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT8", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT8.Equals(Value) Then
     _analT8 = Value
     PropertyHasChanged("AnalT8")
    End If
   End Set
  End Property

  Public Property AnalT9() As String
   Get
    CanReadProperty("AnalT9", True)
    Return _analT9
   End Get
   Set(ByVal Value As String)
    CanWriteProperty("AnalT9", True)
    If Value Is Nothing Then Value = String.Empty
    If Not _analT9.Equals(Value) Then
     _analT9 = Value
     PropertyHasChanged("AnalT9")
    End If
   End Set
  End Property

  Protected Overrides Function GetIdValue() As Object
   Return String.Format("{0}:{1}", _jrnalType, LineNo)
  End Function

  ''' <summary>
  ''' Builds the validation rules from the ClassSchema field list, so the field metadata decides
  ''' which properties are required or must match a pattern.
  ''' </summary>
  Private Sub AddSharedCommonRules()
   For Each field As ClassField In ClassSchema(Of JP)._fieldList
    ' A required field gets a StringRequired rule named after the field, and an empty value then
    ' breaks the rule.
    If field.Required Then
     ValidationRules.AddRule(AddressOf CommonRules.StringRequired, field.FieldName)
    End If
    ' A field whose pattern is null or empty gets no regex rule.
    If Not String.IsNullOrEmpty(field.RegexPattern) Then
     ' The DC pattern rule is registered under the property name "DC", so its broken rule is
     ' reported under that name.
     If field.FieldName = "DC" Then
      ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs("DC", field.RegexPattern))
     Else
      ValidationRules.AddRule(AddressOf CommonRules.RegExMatch, New CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern))
     End If
    End If
   Next
  End Sub

  ''' <summary>
  ''' The shared schema rules are registered first, then the base class adds its own.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
   AddSharedCommonRules()
   MyBase.AddBusinessRules()
  End Sub

  Protected Overrides Sub AddAuthorizationRules()
  End Sub

  ''' <summary>
  ''' Builds an instance directly, with no DataPortal call, so no key is set and nothing is read.
  ''' CheckRules runs at once so that rules on empty required fields are already broken when the
  ''' object is shown.
  ''' </summary>
  Public Shared Function BlankJP()
   Dim result As New JP()
   result.ValidationRules.CheckRules()
   Return result
  End Function

  ''' <summary>
  ''' Goes through DataPortal.Create, which ends in DataPortal_Create with the same code and line
  ''' number wrapped in a Criteria.
  ''' </summary>
  Public Shared Function NewJP(ByVal pPresetCode As String, ByVal lineNo As String) As JP
   Return DataPortal.Create(Of JP)(New Criteria(pPresetCode, lineNo))
  End Function

  Public Shared Function NewBO(ByVal ID As String) As JP
   ' The pattern matches either the text before the first colon or the text after a colon. For
   ' "ABC:00012" the first match is "ABC" and NextMatch gives "00012". Without a colon, NextMatch
   ' fails and the second field is an empty string.
   Dim fields As String() = {System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString(), _
    System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch().ToString()}
   ' The parts are passed on untrimmed, unlike in CloneBO.
   Return NewJP(fields(0), fields(1))
  End Function

  ''' <summary>
  ''' Loads an existing record through DataPortal.Fetch, which calls DataPortal_Fetch.
  ''' </summary>
  Public Shared Function GetJP(ByVal pPresetCode As String, ByVal lineNo As String) As JP
   Return DataPortal.Fetch(Of JP)(New Criteria(pPresetCode, lineNo))
  End Function

  ''' <summary>
  ''' Splits "code:line" the same way as NewBO, then fetches.
  ''' </summary>
  Public Shared Function GetBO(ByVal ID As String) As JP
   Dim fields As String() = {System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString(), _
    System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch().ToString()}
   Return GetJP(fields(0), fields(1))
  End Function

  Public Shared Sub DeleteJP(ByVal pPresetCode As String, ByVal lineNo As String)
   ' The cache is cleared before the delete runs, so it is cleared even if the delete then fails.
   JPLInfoList.InvalidateCache()
   DataPortal.Delete(New Criteria(pPresetCode, lineNo))
  End Sub

  ''' <summary>
  ''' Rejects the save before touching the cache. A clean or invalid object throws a
  ''' ValidationException with a resource-string message, and the cache stays as it was.
  ''' </summary>
  Public Overrides Function Save() As JP
   If Not IsDirty Then
    Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
   End If
   If Not IsSavable Then
    Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("JP")))
   End If
   ' Clearing the cache before the base save means Exists and the list reload the record after the
   ' write, and the cache is also cleared if the write throws.
   JPLInfoList.InvalidateCache()
   Return MyBase.Save()
  End Function

  ''' <summary>
  ''' Copies every field of this object to a new key. The copy is treated as a new record, so saving
  ''' it inserts a row and leaves the source record alone.
  ''' </summary>
  Public Function CloneJP(ByVal pPresetCode As String, ByVal lineNo As String) As JP
   ' CSLA's Clone returns a deep copy, so the packed sub-fields carry over without sharing state
   ' with the source.
   Dim result As JP = Clone()
   With result
    ._jrnalType = pPresetCode
    ._lineNo.Text = lineNo
    ' MarkNew flags the copy as new and dirty, so the next Save goes to DataPortal_Insert instead
    ' of DataPortal_Update.
    .MarkNew()
    ' The rules are checked again because the key values were set directly, bypassing the property
    ' setters.
    .ValidationRules.CheckRules()
   End With
   Return result
  End Function

  ''' <summary>
  ''' Carries the key through the DataPortal. It is serializable so it can cross to the server side.
  ''' </summary>
  <Serializable()> Private Class Criteria
   Public PresetCode As String
   Public LineNo As String
   Public Sub New(ByVal pPresetCode As String, ByVal pLineNo As String)
    PresetCode = pPresetCode
    ' The line number is fitted to five characters with '0' as the fill before it is used in the
    ' fetch key or the delete parameters.
    LineNo = pLineNo.FitLeft(5, "0"c)
   End Sub
   ''' <summary>
   ''' Lays PresetCode into the slot starting at position 1 and LineNo into the slot starting at
   ''' position 6, each five wide with space fill. AddInsertParameters builds KEY_FIELDS the same
   ''' way, which is what lets a fetch find the row an insert wrote.
   ''' </summary>
   Public Function GetKey() As String
    Dim result As String = String.Empty
    result.Fill(1, 5, PresetCode, " "c)
    result.Fill(6, 5, LineNo, " "c)
    Return result
   End Function
  End Class

#Region " Data Access  "

  ''' <summary>
  ''' RunLocal makes CSLA run this creation on the calling side. It only sets the key and checks the
  ''' rules, and reads nothing from the database.
  ''' </summary>
  <RunLocal()> Private Sub DataPortal_Create(ByVal criteria As Criteria)
   _jrnalType = criteria.PresetCode
   _lineNo.Text = criteria.LineNo
   ValidationRules.CheckRules()
  End Sub

  Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
   Dim cn As SqlConnection
   ' The manager supplies the connection, and the inner Using disposes it when the fetch finishes.
   Using mgr As ConnectionManager = ConnectionManager.GetManager
    cn = mgr.Connection
    Using cn
     ExecuteFetch(cn, criteria)
    End Using
   End Using
  End Sub

  ''' <summary>
  ''' Table tag sent as SUN_TB by both fetch and insert, which keeps these records apart from other
  ''' record types in the same table.
  ''' </summary>
  Private Const STR_AJP As String = "AJP"
  Private Sub ExecuteFetch(ByVal cn As SqlConnection, ByVal criteria As Criteria)
   With criteria
    Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
     ' Selects rows by database, table tag and the packed key from Criteria.GetKey.
     Dim q = From _JD In ctx.DataContext.SSRFMSCs Where _
     _JD.SUN_DB = _DTB _
     AndAlso _JD.SUN_TB = STR_AJP _
     AndAlso _JD.KEY_FIELDS = .GetKey
     Dim _outerJD As String
     ' The key fields are assigned inside the loop, so they are set only when a row is found.
     For Each _JD In q
      _jrnalType = .PresetCode
      _lineNo.Text = .LineNo
      _lookup = _JD.LOOKUP.Trim
      ' Only trailing spaces are removed from the packed data. Each value extracted from it is
      ' trimmed afterwards.
      _outerJD = _JD.SUN_DATA.TrimEnd
      _updated = _JD.UPDATED.Trim
      ' Each sub-field is cut out of the packed text by its field name through the ClassSchema
      ' metadata. These names must match the ones SetSubData uses on insert.
      _linePrompt = ClassSchema(Of JP).GetSubData("_linePrompt", _outerJD).Trim
      ' Goes through SmartInt32 Text, so the number is parsed from the stored text.
      _baseLineNo.Text = ClassSchema(Of JP).GetSubData("_baseLineNo", _outerJD).Trim
      _period = ClassSchema(Of JP).GetSubData("_period", _outerJD).Trim
      _transDate = ClassSchema(Of JP).GetSubData("_transDate", _outerJD).Trim
      _descriptn = ClassSchema(Of JP).GetSubData("_descriptn", _outerJD).Trim
      _accntCode = ClassSchema(Of JP).GetSubData("_accntCode", _outerJD).Trim
      _assetCode = ClassSchema(Of JP).GetSubData("_assetCode", _outerJD).Trim
      _subCode = ClassSchema(Of JP).GetSubData("_subCode", _outerJD).Trim
      _convCode = ClassSchema(Of JP).GetSubData("_convCode", _outerJD).Trim
      _otherAmt = ClassSchema(Of JP).GetSubData("_otherAmt", _outerJD).Trim
      _amount = ClassSchema(Of JP).GetSubData("_amount", _outerJD).Trim
      _force = ClassSchema(Of JP).GetSubData("_force", _outerJD).Trim
      _onlineAlloc = ClassSchema(Of JP).GetSubData("_onlineAlloc", _outerJD).Trim
      _dueDate = ClassSchema(Of JP).GetSubData("_dueDate", _outerJD).Trim
      _accntType1 = ClassSchema(Of JP).GetSubData("_accntType1", _outerJD).Trim
      _accntType2 = ClassSchema(Of JP).GetSubData("_accntType2", _outerJD).Trim
      _vID = ClassSchema(Of JP).GetSubData("_vID", _outerJD).Trim
      _convRate = ClassSchema(Of JP).GetSubData("_convRate", _outerJD).Trim
      _dc = ClassSchema(Of JP).GetSubData("_dc", _outerJD).Trim
      _analT0 = ClassSchema(Of JP).GetSubData("_analT0", _outerJD).Trim
      _analT1 = ClassSchema(Of JP).GetSubData("_analT1", _outerJD).Trim
      _analT2 = ClassSchema(Of JP).GetSubData("_analT2", _outerJD).Trim
      _analT3 = ClassSchema(Of JP).GetSubData("_analT3", _outerJD).Trim
      _analT4 = ClassSchema(Of JP).GetSubData("_analT4", _outerJD).Trim
      _analT5 = ClassSchema(Of JP).GetSubData("_analT5", _outerJD).Trim
      _analT6 = ClassSchema(Of JP).GetSubData("_analT6", _outerJD).Trim
      _analT7 = ClassSchema(Of JP).GetSubData("_analT7", _outerJD).Trim
      _analT8 = ClassSchema(Of JP).GetSubData("_analT8", _outerJD).Trim
      _analT9 = ClassSchema(Of JP).GetSubData("_analT9", _outerJD).Trim
      ' Only the first matching row is used. When no row matches, no field is assigned and no
      ' exception is raised here.
      Exit For
     Next
    End Using
   End With
  End Sub

  ''' <summary>
  ''' Runs for new objects, including CloneJP copies, when Save is called.
  ''' </summary>
  Protected Overrides Sub DataPortal_Insert()
   Dim cn As SqlConnection
   Using mgr As ConnectionManager = ConnectionManager.GetManager
    cn = mgr.Connection
    Using cn
     ExecuteInsert(cn)
    End Using
   End Using
  End Sub

  ''' <summary>
  ''' Insert and update call the same stored procedure with the same parameter set, so a change to
  ''' the stored layout only has to be made in AddInsertParameters.
  ''' </summary>
  Private Sub ExecuteInsert(ByVal cn As SqlConnection)
   Using cm As SqlCommand = cn.CreateSQLCommand
    With cm
     .CommandType = CommandType.StoredProcedure
     .CommandText = "velvatix_SSRFMSC_InsertUpdate"
     AddInsertParameters(cm)
     .ExecuteNonQuery()
    End With
   End Using
  End Sub

  Private Sub AddInsertParameters(ByVal cm As SqlCommand)
   With cm.Parameters
    .AddWithValue("@SUN_DB", _DTB)
    .AddWithValue("@SUN_TB", STR_AJP)
    .AddWithValue("@LOOKUP", _lookup)
    ' UPDATED is written as today's date on each insert and update. The _updated value loaded by
    ' fetch is not sent back.
    .AddWithValue("@UPDATED", New velvatix.Helper.SmartDate(Today).DBValue)
    ' Builds the key exactly as Criteria.GetKey does, but from the LineNo property, so the line
    ' number is in its five-digit form.
    Dim stmpKEY_FIELDS As String = String.Empty
    stmpKEY_FIELDS.Fill(1, 5, _jrnalType, " "c)
    stmpKEY_FIELDS.Fill(6, 5, LineNo, " "c)
    .AddWithValue("@KEY_FIELDS", stmpKEY_FIELDS)
   End With
   ClassSchema(Of JP).SetSubData("_linePrompt", _linePrompt, _data)
   ' The formatted property is used, so the packed value is five digits or empty.
   ClassSchema(Of JP).SetSubData("_baseLineNo", BaseLineNo, _data)
   ClassSchema(Of JP).SetSubData("_period", _period, _data)
   ClassSchema(Of JP).SetSubData("_transDate", _transDate, _data)
   ClassSchema(Of JP).SetSubData("_descriptn", _descriptn, _data)
   ClassSchema(Of JP).SetSubData("_accntCode", _accntCode, _data)
   ClassSchema(Of JP).SetSubData("_assetCode", _assetCode, _data)
   ClassSchema(Of JP).SetSubData("_subCode", _subCode, _data)
   ClassSchema(Of JP).SetSubData("_convCode", _convCode, _data)
   ClassSchema(Of JP).SetSubData("_otherAmt", _otherAmt, _data)
   ClassSchema(Of JP).SetSubData("_amount", _amount, _data)
   ClassSchema(Of JP).SetSubData("_force", _force, _data)
   ClassSchema(Of JP).SetSubData("_onlineAlloc", _onlineAlloc, _data)
   ClassSchema(Of JP).SetSubData("_dueDate", _dueDate, _data)
   ClassSchema(Of JP).SetSubData("_accntType1", _accntType1, _data)
   ClassSchema(Of JP).SetSubData("_accntType2", _accntType2, _data)
   ClassSchema(Of JP).SetSubData("_vID", _vID, _data)
   ClassSchema(Of JP).SetSubData("_convRate", _convRate, _data)
   ClassSchema(Of JP).SetSubData("_dc", _dc, _data)
   ClassSchema(Of JP).SetSubData("_analT0", _analT0, _data)
   ClassSchema(Of JP).SetSubData("_analT1", _analT1, _data)
   ClassSchema(Of JP).SetSubData("_analT2", _analT2, _data)
   ClassSchema(Of JP).SetSubData("_analT3", _analT3, _data)
   ClassSchema(Of JP).SetSubData("_analT4", _analT4, _data)
   ClassSchema(Of JP).SetSubData("_analT5", _analT5, _data)
   ClassSchema(Of JP).SetSubData("_analT6", _analT6, _data)
   ClassSchema(Of JP).SetSubData("_analT7", _analT7, _data)
   ClassSchema(Of JP).SetSubData("_analT8", _analT8, _data)
   ClassSchema(Of JP).SetSubData("_analT9", _analT9, _data)
   ' SUN_DATA is added last, after every SetSubData call has filled _data.
   cm.Parameters.AddWithValue("@SUN_DATA", _data)
  End Sub

  ''' <summary>
  ''' Opens its own connection from Database.LanletecConnection. The Finally block disposes it even
  ''' if ExecuteUpdate throws.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()
   Dim cn As New SqlConnection(Database.LanletecConnection)
   Try
    cn.Open()
    ' A clean object causes no database call.
    If IsDirty Then
     ExecuteUpdate(cn)
    End If
   Finally
    cn.Dispose()
   End Try
  End Sub

  Private Sub ExecuteUpdate(ByVal cn As SqlConnection)
   Using cm As SqlCommand = cn.CreateSQLCommand
    With cm
     .CommandType = CommandType.StoredProcedure
     .CommandText = "velvatix_SSRFMSC_InsertUpdate"
     AddInsertParameters(cm)
     .ExecuteNonQuery()
    End With
   End Using
  End Sub

  ''' <summary>
  ''' Rebuilds a Criteria from the current key, so the line number passes through the same
  ''' five-character fitting as in DeleteJP.
  ''' </summary>
  Protected Overrides Sub DataPortal_DeleteSelf()
   DataPortal_Delete(New Criteria(_jrnalType, _lineNo.Text))
  End Sub

  Private Sub DataPortal_Delete(ByVal criteria As Criteria)
   Using cn As New SqlConnection(Database.LanletecConnection)
    cn.Open()
    ExecuteDelete(cn, criteria)
   End Using
  End Sub

  Private Sub ExecuteDelete(ByVal cn As SqlConnection, ByVal criteria As Criteria)
   Using cm As SqlCommand = cn.CreateSQLCommand
    With cm
     .CommandType = CommandType.StoredProcedure
     ' Deletion uses a different procedure that takes the journal type and line number as separate
     ' parameters, not the packed KEY_FIELDS.
     .CommandText = "velvatix_JP_Delete"
     .Parameters.AddWithValue("@SUN_DB", _DTB)
     .Parameters.AddWithValue("@JrnalType", criteria.PresetCode)
     .Parameters.AddWithValue("@Line_No", criteria.LineNo)
     .ExecuteNonQuery()
    End With
   End Using
  End Sub

#End Region

#Region "IGenPartObject"

  ''' <summary>
  ''' This checks the cached list, not the table. The cache is cleared on every Save and DeleteJP.
  ''' </summary>
  Public Shared Function Exists(ByVal ID As String) As Boolean
   ' Splits "code:line" as in GetBO. An identifier with no colon gives an empty line number.
   Dim fields As String() = {System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString(), _
    System.Text.RegularExpressions.Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch().ToString()}
   ' The third argument is passed as Nothing in both overloads.
   Return JPLInfoList.ContainsCode(fields(0), fields(1), Nothing)
  End Function

  ''' <summary>
  ''' Checks the cached list using the two key parts directly, without splitting an identifier.
  ''' </summary>
  Public Shared Function Exists(ByVal jrnalType As String, ByVal lineNo As String) As Boolean
   Return JPLInfoList.ContainsCode(jrnalType, lineNo, Nothing)
  End Function

  Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
   ' Matches collects every colon-separated part. For "ABC:00012" matches(0) is "ABC" and
   ' matches(1) is "00012".
   Dim matches As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(newId, "(?<=[\:])[^\:]*|^[^\:]*")
   ' newId must contain a colon. Without one there is a single match, and reading the second
   ' throws. Both parts are trimmed before cloning.
   Return CloneJP(matches(0).Value.Trim, matches(1).Value.Trim)
  End Function

  ''' <summary>
  ''' Lets generic callers fetch by a "code:line" identifier through GetBO.
  ''' </summary>
  Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
   Return JP.GetBO(id)
  End Function

  ''' <summary>
  ''' Uses the shared set of standard reference commands.
  ''' </summary>
  Public Function myCommands() As String() Implements IGenPartObject.myCommands
   Return velvatix.Helper.Action.StandardReferenceCommands()
  End Function

  Public Function myFullName() As String Implements IGenPartObject.myFullName
   Return GetType(JP).ToString
  End Function

  Public Function myName() As String Implements IGenPartObject.myName
   Return "JP"
  End Function

  ''' <summary>
  ''' Gives generic callers the cached JPLInfoList, the same cache that Save and DeleteJP clear.
  ''' </summary>
  Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
   Return JPLInfoList.GetJPLInfoList()
  End Function

#End Region

 End Class

End Namespace
