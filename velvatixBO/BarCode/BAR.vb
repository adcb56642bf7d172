' Defines one barcode definition as a CSLA editable object, with its layout, symbology and
' sequence settings held in string or integer fields. The shared factory methods send create,
' fetch and delete requests through the CSLA data portal into the DataPortal_ methods. Fetch reads
' the row's XML and copies each attribute into a field. Insert and Update both rebuild the XML
' from those fields and pass it to one insert/update procedure. Every query is scoped by _DTB,
' which the constructor takes from the current business entity. Save and server-side portal calls
' both clear the BARInfoList cache, and a PropertyChanged handler derives BcType from BcFormat.
Imports System.Xml.Linq
Imports System.ComponentModel
Imports Csla
Imports MessagingToolkit.Barcode
Imports velvatix.BO.DataAccess
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper
Namespace BarCode
''' <summary>
''' Business object for one barcode definition. It is stored as one row of velvatix_RFMSC, keyed by
''' the business entity code (_DTB), the table name STR_BAR and KEY_FIELDS = BcId, with every
''' setting held as an attribute of one XML element.
''' </summary>
<Serializable()> _
Public Class BAR
  Inherits Csla.BusinessBase(Of BAR)
  Implements IGenPartObject
  Implements IComparable
#Region " Business Methods "
#Region " Member Variables and Constants"
  ''' <summary>
  ''' Set once by the private constructor, so every fetch, insert and delete by this instance is
  ''' scoped to the business entity that was current when the object was built.
  ''' </summary>
  Dim _DTB As String = String.Empty
  Public Const STR_BAR As String = "BAR"
  ''' <summary>
  ''' No public setter exists; only DataPortal_Create, DataPortal_Fetch and CloneBAR assign it, and
  ''' GetIdValue returns it as the object's identity.
  ''' </summary>
  Private _bcId As String = String.Empty ' string(50)
  Private _name As String = String.Empty  ' string(30)
  ''' <summary>
  ''' Holds "Y" or an empty string, never "N"; the Suspend property turns it into a Boolean.
  ''' </summary>
  Private _suspend As String = String.Empty ' Bool String(1)
  Private _qdCode As String = String.Empty ' Text(50)
  Private _barCodeData As String = String.Empty 'Text(2000) 
  Private _bcType As String = String.Empty 'string(50)
  Private _bcFormat As String = String.Empty 'string(4)
  Private _backColor As String = String.Empty 'color
  Private _foreColor As String = String.Empty 'color
  ''' <summary>
  ''' Width and height are kept as text, with defaults of 300 and 150 for new objects, and are
  ''' written into the XML as they stand.
  ''' </summary>
  Private _width As String = CStr(300)
  Private _height As String = CStr(150)
  ''' <summary>
  ''' Same "Y"/empty convention as _suspend; new objects include the label by default.
  ''' </summary>
  Private _includeLabel As String = "Y" 'Bool String(1)
  Private _alignment As String = CStr(0)
  Private _labelPosition As String = CStr(4)
  Private _characterSet As String = String.Empty
  Private _errorCorrectionLevel As String = String.Empty
  ''' <summary>
  ''' Quiet zone, module size and margin are kept as text but exposed as Int32 through ToInteger,
  ''' with defaults of 4, 5 and 10.
  ''' </summary>
  Private _quietZone As String = "4"
  Private _moduleSize As String = "5"
  Private _marginSize As String = "10"
  Private _pdfCompaction As String = String.Empty
  Private _formula As String = String.Empty 'Text(4000)
  Private _seqStep As Int32
  Private _lastSeq As Int32
  ''' <summary>
  ''' Read from the row's UPDATED column; Insert does not write it back but passes
  ''' Today().ToSunDate() to the procedure instead.
  ''' </summary>
  Private _updated As String = String.Empty 'string(23)
  Private _updatedBy As String = String.Empty 'string(10)
  ''' <summary>
  ''' Starts as Nothing, unlike the other strings, which is why Insert wraps it in If(_test,
  ''' String.Empty) before trimming.
  ''' </summary>
  Private _test As String 'Nz String
  ''' <summary>
  ''' Shared by all instances, so DataPortal_Insert calls within one process run one at a time.
  ''' </summary>
  Private Shared _lockObj As New Object
#End Region
#Region "Business Properties and Methods"

  ''' <summary>
  ''' Marks BcId as the primary key and not an identity column, for data-binding designers.
  ''' </summary>
  <System.ComponentModel.DataObjectFieldAttribute(True, False)> _
  Public ReadOnly Property BcId() As String
    Get
      Return _bcId
    End Get
  End Property

  Public Property Name() As String
    Get
      Return _name
    End Get
    Set(ByVal Value As String)
      ' With True, CanWriteProperty throws if the current user may not write Name, before the
      ' value is touched.
      CanWriteProperty("Name", True)
      ' Nothing is stored as an empty string, so the Equals comparison below and the .Trim calls
      ' in DataPortal_Insert never meet a null field.
      If Value Is Nothing Then Value = String.Empty
      If Not _name.Equals(Value) Then
        _name = Value

        ' PropertyHasChanged marks the object dirty, reruns this property's rules and raises
        ' PropertyChanged; it is skipped when the value is unchanged.
        PropertyHasChanged("Name")
      End If
    End Set

  End Property

  Public Property Suspend() As Boolean
    Get
      Return _suspend.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal Value As Boolean)
      ' A change is raised only when the Boolean actually flips; False is stored as an empty
      ' string.
      If (_suspend = "Y") <> Value Then
        If Value Then
          _suspend = "Y"
        Else
          _suspend = String.Empty
        End If
        PropertyHasChanged("Suspend")
      End If
    End Set
  End Property


  Public Property QdCode() As String
    Get
      Return _qdCode
    End Get
    Set(ByVal Value As String)
      ' Unlike most setters here, QdCode, BarCodeData and Formula do no CanWriteProperty check
      ' before changing the value.
      If Value Is Nothing Then Value = String.Empty
      If Not _qdCode.Equals(Value) Then
        _qdCode = Value
        PropertyHasChanged("QdCode")
      End If

    End Set
  End Property


  '  Barcode data
  Public Property BarCodeData() As String
    Get
      Return _barCodeData
    End Get
    Set(ByVal Value As String)
      If Value Is Nothing Then Value = String.Empty
      If Not _barCodeData.Equals(Value) Then
        _barCodeData = Value
        PropertyHasChanged("BarCodeData")
      End If
    End Set
  End Property


  Public Property BcType() As String
    Get
      Return _bcType
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("BcType", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _bcType.Equals(Value) Then
        _bcType = Value
        PropertyHasChanged("BcType")
      End If
    End Set
  End Property


  Public Property BcFormat() As String
    Get
      Return _bcFormat
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("BcFormat", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _bcFormat.Equals(Value) Then
        _bcFormat = Value
        PropertyHasChanged("BcFormat")
      End If
    End Set
  End Property

  Public Property BackColor() As String
    Get
      Return _backColor
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("BackColor", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _backColor.Equals(Value) Then
        _backColor = Value
        PropertyHasChanged("BackColor")
      End If
    End Set
  End Property


  Public Property ForeColor() As String
    Get
      Return _foreColor
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("ForeColor", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _foreColor.Equals(Value) Then
        _foreColor = Value
        PropertyHasChanged("ForeColor")
      End If
    End Set
  End Property

  Public Property Width() As String
    Get
      Return _width
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("Width", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _width.Equals(Value) Then
        _width = Value
        PropertyHasChanged("Width")
      End If
    End Set
  End Property


  Public Property Height() As String
    Get
      Return _height
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("Height", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _height.Equals(Value) Then
        _height = Value
        PropertyHasChanged("Height")
      End If
    End Set
  End Property


  Public Property IncludeLabel() As Boolean
    Get
      Return _includeLabel.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal Value As Boolean)
      If (_includeLabel = "Y") <> Value Then
        If Value Then
          _includeLabel = "Y"
        Else
          _includeLabel = String.Empty
        End If
        PropertyHasChanged("IncludeLabel")
      End If
    End Set
  End Property


  Public Property Alignment() As String
    Get
      Return _alignment
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("Alignment", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _alignment.Equals(Value) Then
        _alignment = Value
        PropertyHasChanged("Alignment")
      End If
    End Set
  End Property

  Public Property LabelPosition() As String
    Get
      Return _labelPosition
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("LabelPosition", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _labelPosition.Equals(Value) Then
        _labelPosition = Value
        PropertyHasChanged("LabelPosition")
      End If
    End Set
  End Property

  Public Shared Function GetBarCodeFormats() As List(Of SimpleInfo)
    Dim formats As List(Of SimpleInfo) = SimpleInfoLists.Enum2InfoList(Of BarcodeFormat)()
    ' Keeps only the BarcodeFormat entries whose code lies strictly between 4 and 39. For example,
    ' code 4 is dropped, codes 5 and 38 are kept, and code 39 is dropped.
    Return formats.Where(Function(info) info.Code.ToInteger > 4 AndAlso info.Code.ToInteger < 39).ToList()
  End Function
  Public Shared Function GetAlignments() As List(Of SimpleInfo)
    Return SimpleInfoLists.Enum2InfoList(Of AlignmentPositions)()
  End Function

  Public Shared Function GetLabelPositions() As List(Of SimpleInfo)
    Return SimpleInfoLists.Enum2InfoList(Of LabelPositions)()
  End Function
  Public Property CharacterSet() As String
    Get
      Return _characterSet
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("CharacterSet", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _characterSet.Equals(Value) Then
        _characterSet = Value
        PropertyHasChanged("CharacterSet")
      End If
    End Set
  End Property


  Public Property ErrorCorrectionLevel() As String
    Get
      Return _errorCorrectionLevel
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("ErrorCorrectionLevel", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _errorCorrectionLevel.Equals(Value) Then
        _errorCorrectionLevel = Value
        PropertyHasChanged("ErrorCorrectionLevel")
      End If
    End Set
  End Property

  ''' <summary>
  ''' The getter parses the stored text each time, and the setter stores CStr(Value). For example,
  ''' the default "4" reads as 4, and assigning 4 again raises no change.
  ''' </summary>
  Public Property QuietZone() As Int32
    Get
      Return _quietZone.ToInteger()
    End Get
    Set(ByVal Value As Int32)
      If _quietZone.ToInteger() <> Value Then
        _quietZone = CStr(Value)
        PropertyHasChanged("QuietZone")
      End If
    End Set
  End Property


  Public Property ModuleSize() As Int32
    Get
      Return _moduleSize.ToInteger()
    End Get
    Set(ByVal Value As Int32)
      If _moduleSize.ToInteger() <> Value Then
        _moduleSize = CStr(Value)
        PropertyHasChanged("ModuleSize")
      End If
    End Set
  End Property


  Public Property MarginSize() As Int32
    Get
      Return _marginSize.ToInteger()
    End Get
    Set(ByVal Value As Int32)
      If _marginSize.ToInteger() <> Value Then
        _marginSize = CStr(Value)
        PropertyHasChanged("MarginSize")
      End If
    End Set
  End Property


  Public Property PdfCompaction() As String
    Get
      Return _pdfCompaction
    End Get
    Set(ByVal Value As String)
      CanWriteProperty("PdfCompaction", True)
      If Value Is Nothing Then Value = String.Empty
      If Not _pdfCompaction.Equals(Value) Then
        _pdfCompaction = Value
        PropertyHasChanged("PdfCompaction")
      End If
    End Set
  End Property
  Public Property Formula() As String
    Get
      Return _formula
    End Get
    Set(ByVal Value As String)
      If Value Is Nothing Then Value = String.Empty
      If Not _formula.Equals(Value) Then
        _formula = Value
        PropertyHasChanged("Formula")
      End If
    End Set
  End Property


  Public Property SeqStep() As Int32
    Get
      Return _seqStep
    End Get
    Set(ByVal Value As Int32)
      ' Integer fields are compared by value, so repeating the current number does not mark the
      ' object dirty.
      If Not _seqStep.Equals(Value) Then
        _seqStep = Value
        PropertyHasChanged("SeqStep")
      End If
    End Set
  End Property


  Public Property LastSeq() As Int32
    Get
      Return _lastSeq
    End Get
    Set(ByVal Value As Int32)
      If Not _lastSeq.Equals(Value) Then
        _lastSeq = Value
        PropertyHasChanged("LastSeq")
      End If
    End Set
  End Property


  Public Property Test() As String
    Get
      Return _test
    End Get
    Set(ByVal Value As String)
      ' Unlike the other setters, this one raises PropertyHasChanged on every assignment, so even
      ' assigning the same text marks the object dirty.
      _test = Nz(Value, String.Empty)
      PropertyHasChanged("Test")
    End Set
  End Property
  ' This is a method of BusinessBase. By overriding it, you can provide the
  ' "meaning" in your business object of what makes it unique.
  Protected Overrides Function GetIdValue() As Object
    Return _bcId
  End Function

  ''' <summary>
  ''' Compares the trimmed BcId with IDObject.ToString(), also trimmed, using VB string ordering.
  ''' For example, " A1 " against "A2" gives -1. A null IDObject throws.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer _
      Implements IComparable.CompareTo

    Dim Compare As String = IDObject.ToString
    Dim t As String = Compare.Trim
    If _bcId.Trim < t Then
      Return -1
    ElseIf _bcId.Trim > t Then
      Return 1
    End If

    Return 0

  End Function
  ''' <summary>
  ''' Top, Bottom, Left and Right are plain integers that are written to and read from the XML as
  ''' attributes of the same names.
  ''' </summary>
  Private _top As Integer
  Public Property Top() As Integer
    Get
      Return _top
    End Get
    Set(value As Integer)
      If _top <> value Then
        _top = value
        PropertyHasChanged("Top")
      End If
    End Set
  End Property
  Private _bottom As Integer
  Public Property Bottom() As Integer
    Get
      Return _bottom
    End Get
    Set(value As Integer)
      If _bottom <> value Then
        _bottom = value
        PropertyHasChanged("Bottom")
      End If
    End Set
  End Property
  Private _left As Integer
  Public Property Left() As Integer
    Get
      Return _left
    End Get
    Set(value As Integer)
      If _left <> value Then
        _left = value
        PropertyHasChanged("Left")
      End If
    End Set
  End Property
  Private _right As Integer
  Public Property Right() As Integer
    Get
      Return _right
    End Get
    Set(value As Integer)
      If _right <> value Then
        _right = value
        PropertyHasChanged("Right")
      End If
    End Set
  End Property
#Region " Business and Validation Rules "
  Private Sub AddSharedCommonRules()
    ' The QuietZone ceiling of 100 is a Warning, so an over-limit value is reported but does not
    ' make the object invalid or block Save.
    ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.IntegerMaxValue,
    New Csla.Validation.CommonRules.IntegerMaxValueRuleArgs("QuietZone", 100),
    Csla.Validation.RuleSeverity.Warning)
  End Sub
  Protected Overloads Overrides Sub AddBusinessRules()
    AddSharedCommonRules()

    ' Rules come from the field list in ClassSchema(Of BAR): required fields give Error rules,
    ' regex patterns give Warning rules, and fields known to CATMAPInfoList get an
    ' Information-level lookup check.
    For Each field As ClassField In ClassSchema(Of BAR)._fieldList
      If field.Required Then
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.StringRequired, field.FieldName, _
                                Csla.Validation.RuleSeverity.Error)
      End If
      If Not String.IsNullOrEmpty(field.RegexPattern) Then
        ValidationRules.AddRule(AddressOf Csla.Validation.CommonRules.RegExMatch, _
                                New Csla.Validation.CommonRules.RegExRuleArgs(field.FieldName, field.RegexPattern),
                                Csla.Validation.RuleSeverity.Warning)
      End If
      If CATMAPInfoList.ContainsCode(field, Nothing) Then
        ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, _
                                Csla.Validation.RuleSeverity.Information)
      End If
    Next
    ' The base rules are added after the schema-driven ones.
    MyBase.AddBusinessRules()
  End Sub
#End Region

#End Region

#Region "Factory Methods"
  ''' <summary>
  ''' CSLA's data portal needs this non-public parameterless constructor; it runs wherever the
  ''' portal runs, so _DTB comes from that side's context.
  ''' </summary>
  Private Sub New()
    ' Prevent direct creation
    _DTB = Context.velvatixContext.CurrentBECode()

  End Sub
  ''' <summary>
  ''' Calls the constructor directly, so no DataPortal_Create runs, no rules are checked and BcId
  ''' stays empty.
  ''' </summary>
  Public Shared Function BlankBAR() As BAR
    Return New BAR()
  End Function
  Public Shared Function NewBAR(ByVal pBcId As String) As BAR
    ' KeyDuplicated queries the database, not the cached list, so an id that already exists is
    ' refused with a NOACCESS SecurityException before any object is built.
    If KeyDuplicated(pBcId) Then
      Throw New System.Security.SecurityException(String.Format(ResStr("NOACCESS"), ResStr(STR_BAR)))
    End If
    ' Create is marked RunLocal, so this call makes no database round trip.
    Return DataPortal.Create(Of BAR)(New Criteria(pBcId))

  End Function
  Public Shared Function NewBO(ID As String) As BAR
    ' NewBO and GetBO trim the id first, while NewBAR and GetBAR take it as given; a null ID makes
    ' Trim throw.
    Dim bcId As String = ID.Trim()
    Return NewBAR(bcId)
  End Function
  Public Shared Function GetBAR(ByVal pBcId As String) As BAR
    ' If no row matches, DataPortal_Fetch's loop never runs, and the object comes back with an
    ' empty BcId and default settings rather than an error.
    Return DataPortal.Fetch(Of BAR)(New Criteria(pBcId))
  End Function
  Public Shared Function GetBO(ID As String) As BAR
    Dim bcId As String = ID.Trim()
    Return GetBAR(bcId)
  End Function

  Public Shared Sub DeleteBAR(ByVal pBcId As String)
    ' Deletes straight away without loading the object; the criteria's declaring type tells the
    ' portal to build a BAR, whose constructor supplies _DTB.
    DataPortal.Delete(New Criteria(pBcId))
  End Sub

  Public Overrides Function Save() As BAR
    ' Saving an unchanged object is treated as an error rather than a no-op.
    If Not IsDirty Then
      Throw New Csla.Validation.ValidationException(ResStr("NOTDIRTY"))
    End If

    If Not Me.IsSavable Then
      Throw New Csla.Validation.ValidationException(String.Format(ResStr("INVALID"), ResStr(STR_BAR)))
    End If
    ' ApplyEdit commits any open BeginEdit level before saving, and the cache is cleared before
    ' the save itself, even if that save later fails.
    ApplyEdit()
    BARInfoList.InvalidateCache()

    ' CSLA returns a new instance from Save; callers must carry on with the returned object, not
    ' this one.
    Return MyBase.Save()
  End Function

  Public Function CloneBAR(ByVal ID As String) As BAR
    ' Clone goes through serialization, so OnDeserialized runs on the copy and the BcFormat
    ' handler is re-attached.
    Dim clonedBar As BAR = Clone()
    Dim bcId As String = ID.Trim()
    clonedBar._bcId = bcId
    ' MarkNew makes the copy save as new. Unlike NewBAR, this path does not call KeyDuplicated on
    ' the new id.
    clonedBar.MarkNew()
    clonedBar.ValidationRules.CheckRules()
    clonedBar.ApplyEdit()
    Return clonedBar
  End Function
#End Region 'Factory Methods
#Region "Data Access"

  <RunLocal()> _
  Private Sub DataPortal_Create(ByVal criteria As Criteria)
    ' Rules are checked right after the id is set, so required-field errors show on a brand-new
    ' object before any edit.
    _bcId = criteria._bcId
    ValidationRules.CheckRules()
  End Sub

  Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
    Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

      ' Matches on business entity, table name and key; when several rows match, the loop below
      ' lets the last one win.
      Dim data = From _BAR In ctx.DataContext.velvatix_RFMSCs _
                 Where _BAR.VELVATIX_DB = _DTB _
                  AndAlso _BAR.VELVATIX_TB = STR_BAR _
                  AndAlso _BAR.KEY_FIELDS = criteria._bcId _
                 Select _BAR

      For Each dataRow In data
        ' The stored key is trimmed, so a padded KEY_FIELDS value still gives a clean BcId.
        _bcId = dataRow.KEY_FIELDS.Trim
        _updated = dataRow.UPDATED
        ' Any exception while parsing is logged and swallowed. Fields read before the failing line
        ' keep their new values, and those after it keep their previous ones.
        Try
          ' PSM_DATA holds a single XML element, and each @_name style axis returns Nothing when
          ' its attribute is missing.
          Dim xpsmData As XElement = XElement.Parse(dataRow.PSM_DATA.Trim())
          _name = StrUtilities.DNz(xpsmData.@_name, String.Empty).Trim()
          _suspend = StrUtilities.DNz(xpsmData.@_suspend, String.Empty).Trim()
          _bcType = StrUtilities.DNz(xpsmData.@_bcType, String.Empty).Trim()
          _bcFormat = StrUtilities.DNz(xpsmData.@_bcFormat, String.Empty).Trim()
          _backColor = StrUtilities.DNz(xpsmData.@_backColor, String.Empty).Trim()
          _foreColor = StrUtilities.DNz(xpsmData.@_foreColor, String.Empty).Trim()
          _width = StrUtilities.DNz(xpsmData.@_width, String.Empty).Trim()
          _height = StrUtilities.DNz(xpsmData.@_height, String.Empty).Trim()
          _includeLabel = StrUtilities.DNz(xpsmData.@_includeLabel, String.Empty).Trim()
          _alignment = StrUtilities.DNz(xpsmData.@_alignment, String.Empty).Trim()
          _labelPosition = StrUtilities.DNz(xpsmData.@_labelPosition, String.Empty).Trim()
          _updatedBy = StrUtilities.DNz(xpsmData.@_updatedBy, String.Empty).Trim()
          _test = StrUtilities.DNz(xpsmData.@_test, String.Empty).Trim()
          _barCodeData = StrUtilities.DNz(xpsmData.@_barCodeData, String.Empty).Trim()
          _errorCorrectionLevel = StrUtilities.DNz(xpsmData.@_errorCorrectionLevel, String.Empty).Trim()
          _characterSet = StrUtilities.DNz(xpsmData.@_characterSet, String.Empty).Trim()
          _quietZone = StrUtilities.DNz(xpsmData.@_quietZone, String.Empty).Trim()
          _marginSize = StrUtilities.DNz(xpsmData.@_marginSize, String.Empty).Trim()
          _moduleSize = StrUtilities.DNz(xpsmData.@_moduleSize, String.Empty).Trim()
          _pdfCompaction = StrUtilities.DNz(xpsmData.@_pdfCompaction, String.Empty).Trim()
          _qdCode = StrUtilities.DNz(xpsmData.@_qdCode, String.Empty).Trim()
          ' Position and step attributes default to "0" before CInt, so a missing attribute loads
          ' as zero.
          _top = CInt(StrUtilities.DNz(xpsmData.@_top, CStr(0)).Trim())
          _bottom = CInt(StrUtilities.DNz(xpsmData.@_bottom, CStr(0)).Trim())
          _left = CInt(StrUtilities.DNz(xpsmData.@_left, CStr(0)).Trim())
          _right = CInt(StrUtilities.DNz(xpsmData.@_right, CStr(0)).Trim())
          _formula = StrUtilities.DNz(xpsmData.@_formula, String.Empty).Trim()
          _seqStep = CInt(StrUtilities.DNz(xpsmData.@_seqStep, CStr(0)).Trim())
          _lastSeq = CInt(StrUtilities.DNz(xpsmData.@_lastSeq, String.Empty).Trim())
        Catch ex As Exception
          TextLogger.Log(ex)
        End Try

      Next
    End Using


  End Sub

  Protected Overrides Sub DataPortal_Insert()

    ' The lock covers only this process; calls from other processes are not held back by it.
    SyncLock _lockObj
      Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext()

        Dim keyFields As String = _bcId
        ' The XML literal escapes the attribute values; integer fields are written as their text
        ' form, and _updatedBy is always the current user code, not the loaded _updatedBy.
        Dim psmData = <dt _name=<%= _name.Trim %>
                          _suspend=<%= _suspend.Trim %>
                          _bcType=<%= _bcType.Trim %>
                          _bcFormat=<%= _bcFormat.Trim %>
                          _backColor=<%= _backColor.Trim %>
                          _foreColor=<%= _foreColor.Trim %>
                          _width=<%= Width.Trim %>
                          _height=<%= Height.Trim %>
                          _includeLabel=<%= _includeLabel.Trim %>
                          _alignment=<%= _alignment.Trim %>
                          _labelPosition=<%= _labelPosition.Trim %>
                          _test=<%= If(_test, String.Empty).Trim %>
                          _qdCode=<%= _qdCode.Trim %>
                          _barCodeData=<%= _barCodeData.Trim %>
                          _quietZone=<%= _quietZone.Trim %>
                          _errorCorrectionLevel=<%= _errorCorrectionLevel.Trim %>
                          _characterSet=<%= _characterSet.Trim %>
                          _moduleSize=<%= _moduleSize.Trim %>
                          _marginSize=<%= _marginSize.Trim %>
                          _pdfCompaction=<%= _pdfCompaction.Trim %>
                          _top=<%= _top %>
                          _bottom=<%= _bottom %>
                          _left=<%= _left %>
                          _right=<%= _right %>
                          _formula=<%= _formula %>
                          _seqStep=<%= _seqStep %>
                          _lastSeq=<%= _lastSeq %>
                          _updatedBy=<%= Context.velvatixContext.CurrentUserCode() %>/>
        ' The element is serialized to text because the procedure receives PSM_DATA as a string.
        Dim psmData1 = psmData.ToString()
        ' The same procedure call serves both new and existing records; String.Empty and today's
        ' date fill its two middle arguments.
        ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, STR_BAR, keyFields, String.Empty, Today().ToSunDate(), psmData1)

      End Using
    End SyncLock
  End Sub

  Protected Overrides Sub DataPortal_Update()
    ' No separate update path exists, so a fetched object that is saved again goes through the
    ' same InsertUpdate call.
    DataPortal_Insert()
  End Sub

  Protected Overrides Sub DataPortal_DeleteSelf()
    ' CSLA calls this when saving an object marked for deletion; it reuses the criteria-based
    ' delete with this object's own id.
    DataPortal_Delete(New Criteria(_bcId))
  End Sub

  Private Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using cm = ConnectionManager.GetManager
      Using command = cm.Connection.CreateSQLCommand()
        ' The XML literal only carries the SQL text, and .Value takes it out; values travel as
        ' parameters, and a delete that matches no row simply affects zero rows.
        command.CommandText = <SqlText>DELETE velvatix_RFMSC WHERE VELVATIX_DB=@VELVATIX_DB AND VELVATIX_TB=@VELVATIX_TB AND KEY_FIELDS=@KEY_FIELDS</SqlText>.Value.Trim()
        command.Parameters.AddWithValue("@VELVATIX_DB", If(_DTB, String.Empty))
        command.Parameters.AddWithValue("@VELVATIX_TB", STR_BAR)
        command.Parameters.AddWithValue("@KEY_FIELDS", If(criteria._bcId, String.Empty))
        command.ExecuteNonQuery()
      End Using
    End Using
  End Sub
  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
    ' Invalidation happens only where the portal executes as Server, so the server-side cache is
    ' cleared too; Save already clears the caller's cache.
    If Csla.ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      BARInfoList.InvalidateCache()
    End If
  End Sub
#End Region 'Data Access
  Shared Function Exists(ByVal pBcId As String) As Boolean
    Dim pCode As String = pBcId
    Dim pinfo As BARInfo = Nothing
    ' Checks the cached BARInfoList rather than the database, so it can differ from KeyDuplicated
    ' until the cache is refreshed; the found BARInfo is thrown away.
    Return BARInfoList.ContainsCode(pCode, pinfo)

  End Function

  Shared Function KeyDuplicated(ByVal pBcId As String) As Boolean
    ' Values are inlined as SQL literals with single quotes doubled. For example, an id of O'B
    ' becomes 'O''B'. A null id or BE code is treated as empty.
    Dim SQLCommand As String = <SqlText>SELECT COUNT(*) FROM velvatix_RFMSC WHERE VELVATIX_DB='<%= If(Context.velvatixContext.CurrentBECode(), String.Empty).Replace("'", "''") %>' AND VELVATIX_TB='<%= STR_BAR %>' AND KEY_FIELDS='<%= If(pBcId, String.Empty).Replace("'", "''") %>'</SqlText>.Value.Trim
    Dim count As Integer = SQLCommander.GetScalarInteger(SQLCommand, "")
    Return count > 0
  End Function

#Region " IGenPartObject  or Non BusinessObject specific methods"

  ''' <summary>
  ''' These IGenPartObject members let a generic host clone, load and list BAR objects without
  ''' knowing the type.
  ''' </summary>
  Function CloneBO(newId As String) As Object Implements IGenPartObject.CloneBO
    Return CloneBAR(newId)
  End Function

  Function getBO1(id As String) As Object Implements IGenPartObject.GetBO
    Return GetBO(id)
  End Function
  Function myCommands() As String() Implements IGenPartObject.myCommands
    Dim commands = Action.StandardReferenceCommands.ToList
    ' The "Seperator" and "Test" entries are added after the standard reference commands, in that
    ' order.
    commands.Add("Seperator")
    commands.Add("Test")
    Return commands.ToArray
  End Function
  Function myFullName() As String Implements IGenPartObject.myFullName
    ' myFullName gives the namespace-qualified type name, and myName applies Leaf to that same
    ' string.
    Return GetType(BAR).ToString()
  End Function
  Function myName() As String Implements IGenPartObject.myName
    Return GetType(BAR).ToString.Leaf()
  End Function
  Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
    Return BARInfoList.GetBARInfoList
  End Function
#End Region 'IGenPartObject  or Non BusinessObject specific methods

  Protected Overrides Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
    MyBase.OnDeserialized(context)
    ' A Handles MyBase clause is wired up in the constructor, which deserialization does not run,
    ' so without this line clones and portal copies would lose the BcFormat-to-BcType mapping.
    AddHandler Me.PropertyChanged, AddressOf BAR_PropertyChanged
  End Sub

  Private Sub BAR_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
    Dim propName As String = e.PropertyName
    Select Case propName
      Case "BcFormat"
        ' BcFormat 1 sets "QRCode", 2 sets "DataMatrix", 3 sets "PDF417", and 4 or more clears
        ' BcType; other values leave it alone. For example, "7" empties BcType. The field is
        ' written directly, so no BcType change or rule check is raised.
        If _bcFormat.ToInteger() >= 4 Then
          _bcType = String.Empty
        ElseIf _bcFormat.ToInteger() = 2 Then
          _bcType = "DataMatrix"
        ElseIf _bcFormat.ToInteger() = 1 Then
          _bcType = "QRCode"
        ElseIf _bcFormat.ToInteger() = 3 Then
          _bcType = "PDF417"
        End If

    End Select
  End Sub

#Region "Criteria"
  <Serializable()> _
  Private Class Criteria
    Public _bcId As String = String.Empty
    Public Sub New(ByVal pBcId As String)
      Me._bcId = pBcId
    End Sub

  End Class
#End Region ' Criteria
#End Region ' Business Methods
End Class

End Namespace
