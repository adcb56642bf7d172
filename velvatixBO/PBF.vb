' Holds one form design record, keyed by a code within the current business-entity code, as a CSLA
' editable business object. A few settings map to their own table columns. The parameter, lookup,
' flag, reference, range and save-action settings are packed as attributes of one XML element,
' which is stored compressed in the PBF_DATA column. Loading runs GetPBF, then DataPortal_Fetch,
' then FetchObject, which decompresses that XML and spreads it back into fields. Saving runs Save,
' then DataPortal_Insert or DataPortal_Update, then AddInsertParameters, which rebuilds the XML
' from the fields. Save, and every data portal call that completes on the server, clear the shared
' PBFInfoList cache that the hierarchy rule and Exists read.
Imports System.Security.Principal
Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports Csla.Data
Imports System.Xml.Linq
Imports Csla
Imports Csla.Security
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess
Imports System.Runtime.Serialization
Imports System.ComponentModel

''' <summary>
''' Implements IComparable by trimmed code and IDocLink through a "PBF#" reference. It also
''' implements IGenPartObject, whose members return the info list, clones, fetched objects and a
''' command list.
''' </summary>
<Serializable()> _
Public Class PBF
  Inherits BusinessBase(Of PBF)
  Implements IGenPartObject, IComparable, IDocLink

#Region " Business Properties and Methods "

#Region " Property Change Monitoring -- Rendering Method "
  ''' <summary>
  ''' Reacts only to RenderMethod changes. If the new render method matches "F|3|4" and FormFormat
  ''' is not "O", FormFormat is forced to "X". For example, switching to "F" while FormFormat is "A"
  ''' leaves FormFormat as "X", while "O" is kept. Assigning FormFormat raises its own
  ''' PropertyChanged, which falls into Case Else, so the handler does not recurse.
  ''' </summary>
  Private Sub PBF_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles MyBase.PropertyChanged
    Select Case e.PropertyName
      Case "RenderMethod"
        'Reset FormFormat
        If RenderMethod.MatchesRegExp("F|3|4", True) AndAlso FormFormat <> "O" Then FormFormat = "X"
      Case Else
    End Select
  End Sub
  ''' <summary>
  ''' Deserialization does not run the constructor, so the wiring behind the Handles clause is
  ''' absent on a deserialized copy. This re-attaches the handler so the RenderMethod reaction keeps
  ''' working after the object travels through the data portal or is cloned.
  ''' </summary>
  Protected Overrides Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.OnDeserialized(context)
    AddHandler Me.PropertyChanged, AddressOf Me.PBF_PropertyChanged
  End Sub
#End Region

#Region " Properties of Generated Partial Class "

  ''' <summary>
  ''' Business-entity code captured when the instance is constructed. It scopes the SELECT, the
  ''' DELETEs and the stored procedure call, so a record is only read or written under the entity
  ''' that was current at construction time.
  ''' </summary>
  Private _DTB As String = String.Empty

  ''' <summary>
  ''' Key of the record, exposed read-only. Only DataPortal_Create, FetchObject and ClonePBF assign
  ''' it. Trailing blanks are removed on fetch and the value is trimmed again on insert.
  ''' </summary>
  Private _pbfCode As String = String.Empty
  <System.ComponentModel.DataObjectField(True, False)> _
  Public ReadOnly Property PbfCode() As String
    Get
      Return Me._pbfCode
    End Get
  End Property

  Private _descriptn As String = String.Empty
  Public Property Descriptn() As String
    Get
      Return Me._descriptn
    End Get
    Set(ByVal value As String)
      ' Setter pattern shared by most string properties. CanWriteProperty with True throws when
      ' the user may not write the property, and Nothing becomes an empty string.
      ' PropertyHasChanged marks the object dirty and reruns its rules only when the text really
      ' differs, so assigning the same value leaves IsDirty unchanged.
      CanWriteProperty("Descriptn", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._descriptn.Equals(value) Then
        Me._descriptn = value
        PropertyHasChanged("Descriptn")
      End If
    End Set
  End Property

  Private _pbfType As String = String.Empty
  Public Property PbfType() As String
    Get
      Return Me._pbfType
    End Get
    Set(ByVal value As String)
      CanWriteProperty("PbfType", True)
      If value Is Nothing Then value = String.Empty
      If Not _pbfType.Equals(value) Then
        _pbfType = value
        PropertyHasChanged("PbfType")
      End If
    End Set
  End Property
  Public Property ParentPbfCode() As String
    Get
      Return Me._pbfType
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._pbfType.Equals(value) Then
        Me._pbfType = value
        PropertyHasChanged("ParentPbfCode")
      End If
    End Set
  End Property
  Private _dag As String = String.Empty
  Public Property Dag() As String
    Get
      Return Me._dag
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._dag.Equals(value) Then
        Me._dag = value
        PropertyHasChanged("Dag")
      End If
    End Set
  End Property

  Private _permissionId As String = String.Empty
  Public Property PermissionId() As String
    Get
      Return Me._permissionId
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._permissionId.Equals(value) Then
        Me._permissionId = value
        PropertyHasChanged("PermissionId")
      End If
    End Set
  End Property

  ''' <summary>
  ''' This field backs ReportTemplate and is read from and written to the CONTEXT column.
  ''' </summary>
  Private _context As String = String.Empty
  Public Property ReportTemplate() As String
    Get
      Return Me._context
    End Get
    Set(ByVal value As String)
      CanWriteProperty("ReportTemplate", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._context.Equals(value) Then
        Me._context = value
        PropertyHasChanged("ReportTemplate")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Design text, kept compressed in PBF_DESIGN. FetchObject decompresses it, and
  ''' AddInsertParameters trims and compresses it again.
  ''' </summary>
  Private _pbfDesign As String = String.Empty
  Public Property PbfDesign() As String
    Get
      Return Me._pbfDesign
    End Get
    Set(ByVal value As String)
      CanWriteProperty("PbfDesign", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._pbfDesign.Equals(value) Then
        Me._pbfDesign = value
        PropertyHasChanged("PbfDesign")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Decompressed XML text of PBF_DATA. FetchObject parses it into the fields further down, and
  ''' AddInsertParameters overwrites it with XML rebuilt from those fields. A value assigned through
  ''' this property is therefore replaced on the next save.
  ''' </summary>
  Private _pbfData As String = String.Empty
  Public Property PbfData() As String
    Get
      Return Me._pbfData
    End Get
    Set(ByVal value As String)
      CanWriteProperty("PbfData", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._pbfData.Equals(value) Then
        Me._pbfData = value
        PropertyHasChanged("PbfData")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Image payload kept as text, compressed in PBF_IMG the same way as the design.
  ''' </summary>
  Private _pbfImg As String = String.Empty
  Public Property PbfImg() As String
    Get
      Return Me._pbfImg
    End Get
    Set(ByVal value As String)
      CanWriteProperty("PbfImg", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._pbfImg.Equals(value) Then
        Me._pbfImg = value
        PropertyHasChanged("PbfImg")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Like most settings from here on, this has no column of its own and lives only as an attribute
  ''' of the PBF_DATA XML.
  ''' </summary>
  Private _visibleSheets As String = String.Empty
  Public Property VisibleSheets As String
    Get
      Return _visibleSheets
    End Get
    Set(value As String)
      If value Is Nothing Then value = String.Empty
      If Not _visibleSheets.Equals(value) Then
        _visibleSheets = value
        PropertyHasChanged("VisibleSheets")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Flag stored as text. "Y" in any case reads as True, and anything else, including empty, reads
  ''' as False.
  ''' </summary>
  Private _functionTree As String = String.Empty
  Public Property FunctionTree() As Boolean
    Get
      Return Me._functionTree.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      ' Compares against the Boolean view, so setting True over a stored "y" changes nothing.
      ' False is written as an empty string, never as "N".
      If Not Me.FunctionTree.Equals(value) Then
        Me._functionTree = If(value, "Y", String.Empty)
        PropertyHasChanged("FunctionTree")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Besides direct assignment, PBF_PropertyChanged rewrites this to "X" when RenderMethod changes
  ''' to a matching value.
  ''' </summary>
  Private _formFormat As String = String.Empty
  Public Property FormFormat As String
    Get
      Return _formFormat
    End Get
    Set(value As String)
      If value Is Nothing Then value = String.Empty
      If Not _formFormat.Equals(value) Then
        _formFormat = value
        PropertyHasChanged("FormFormat")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Audit values come only from FetchObject. AddInsertParameters sends fresh date, time and user
  ''' to the database but does not copy them back, so after a save these still show the last fetched
  ''' values.
  ''' </summary>
  Private _updated As SmartDate = Nothing
  Public ReadOnly Property Updated() As String
    Get
      Return Me._updated.Text
    End Get
  End Property

  Private _updateTime As SmartTime = Nothing
  Public ReadOnly Property UpdateTime() As String
    Get
      Return Me._updateTime.Text
    End Get
  End Property

  ''' <summary>
  ''' User code of the last writer as read from UPDATED_BY; empty on a new object.
  ''' </summary>
  Private _updatedBy As String = String.Empty
  Public ReadOnly Property UpdatedBy() As String
    Get
      Return Me._updatedBy
    End Get
  End Property

  ''' <summary>
  ''' Serialized as the _formGroup attribute, written as stored without trimming.
  ''' </summary>
  Private _formGroup As String = String.Empty
  Public Property FormGroup() As String
    Get
      Return Me._formGroup
    End Get
    Set(ByVal value As String)
      value = Nz(value, String.Empty)
      If Not Me._formGroup.Equals(value) Then
        Me._formGroup = value
        PropertyHasChanged("FormGroup")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Supplies the code as the identity value CSLA asks for.
  ''' </summary>
  Protected Overrides Function GetIdValue() As Object
    Return _pbfCode
  End Function

  ''' <summary>
  ''' Compares this record's trimmed code with the trimmed text of any object, using VB's string
  ''' comparison operators. For example, code "B1 " against " B2" compares "B1" with "B2" and
  ''' returns -1, and "B1" against "B1 " returns 0. Passing Nothing throws when ToString is called.
  ''' </summary>
  Public Function CompareTo(ByVal IDObject As Object) As Integer _
         Implements System.IComparable.CompareTo
    Dim idText As String
    Dim trimmedId As String

    idText = IDObject.ToString
    trimmedId = idText.Trim()
    If (_pbfCode.Trim() < trimmedId) Then Return -1
    If (_pbfCode.Trim() > trimmedId) Then Return 1
    Return 0
  End Function

  ''' <summary>
  ''' Raw text written unchanged to the _hideSaveButton attribute, so a loaded "y" is saved back as
  ''' "y".
  ''' </summary>
  Private _hideSaveButton As String = String.Empty
  ''' <summary>
  ''' True for "Y" in either case, like the other Y/empty flags.
  ''' </summary>
  Public Property HideSaveButton() As Boolean
    Get
      Return Me._hideSaveButton.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.HideSaveButton.Equals(value) Then
        Me._hideSaveButton = If(value, "Y", String.Empty)
        PropertyHasChanged("HideSaveButton")
      End If
    End Set
  End Property

  ''' <summary>
  ''' The five save-action texts exist only in the PBF_DATA XML and are trimmed both on load and on
  ''' save.
  ''' </summary>
  Private _saveAction1 As String = String.Empty
  Public Property SaveAction1() As String
    Get
      Return Me._saveAction1
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._saveAction1.Equals(value) Then
        Me._saveAction1 = value
        PropertyHasChanged("SaveAction1")
      End If
    End Set
  End Property

  Private _saveAction2 As String = String.Empty
  Public Property SaveAction2 As String
    Get
      Return Me._saveAction2
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._saveAction2.Equals(value) Then
        Me._saveAction2 = value
        PropertyHasChanged("SaveAction2")
      End If
    End Set
  End Property

  Private _saveAction3 As String = String.Empty
  Public Property SaveAction3 As String
    Get
      Return Me._saveAction3
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._saveAction3.Equals(value) Then
        Me._saveAction3 = value
        PropertyHasChanged("SaveAction3")
      End If
    End Set
  End Property

  Private _saveAction4 As String = String.Empty
  Public Property SaveAction4 As String
    Get
      Return Me._saveAction4
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._saveAction4.Equals(value) Then
        Me._saveAction4 = value
        PropertyHasChanged("SaveAction4")
      End If
    End Set
  End Property


  Private _saveAction5 As String = String.Empty
  Public Property SaveAction5 As String
    Get
      Return Me._saveAction5
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._saveAction5.Equals(value) Then
        Me._saveAction5 = value
        PropertyHasChanged("SaveAction5")
      End If
    End Set
  End Property

  ''' <summary>
  ''' FetchObject upper-cases this flag, ShowTableHeader and RenderMethod on load, so a stored "y"
  ''' comes back as "Y".
  ''' </summary>
  Private _hideComments As String = String.Empty
  Public Property HideComments() As Boolean
    Get
      Return Me._hideComments.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.HideComments.Equals(value) Then
        Me._hideComments = If(value, "Y", String.Empty)
        PropertyHasChanged("HideComments")
      End If
    End Set
  End Property
  Private _showTableHeader As String = String.Empty
  Public Property ShowTableHeader() As Boolean
    Get
      Return Me._showTableHeader.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.ShowTableHeader.Equals(value) Then
        Me._showTableHeader = If(value, "Y", String.Empty)
        PropertyHasChanged("ShowTableHeader")
      End If
    End Set
  End Property
  ''' <summary>
  ''' Upper-cased on load. An empty value selects spread rendering as reported by UseSpreadRender,
  ''' and a change can rewrite FormFormat through PBF_PropertyChanged.
  ''' </summary>
  Private _renderMethod As String = String.Empty
  Public Property RenderMethod() As String
    Get
      Return Me._renderMethod
    End Get
    Set(ByVal value As String)
      value = Nz(value, String.Empty)
      If Not Me._renderMethod.Equals(value) Then
        Me._renderMethod = value
        PropertyHasChanged("RenderMethod")
      End If
    End Set
  End Property
  ''' <summary>
  ''' True only while no render method is set. For example, "F" gives False, and an empty or Nothing
  ''' assignment gives True.
  ''' </summary>
  Public ReadOnly Property UseSpreadRender() As Boolean
    Get
      Return String.IsNullOrEmpty(_renderMethod)
    End Get
  End Property
  ''' <summary>
  ''' ValidationRange and FormRange are kept only in the PBF_DATA XML and, unlike most attributes,
  ''' are written without trimming.
  ''' </summary>
  Private _validationRange As String = String.Empty
  Public Property ValidationRange() As String
    Get
      Return Me._validationRange
    End Get
    Set(ByVal value As String)
      value = Nz(value, String.Empty)
      If Not Me._validationRange.Equals(value) Then
        Me._validationRange = value
        PropertyHasChanged("ValidationRange")
      End If
    End Set
  End Property

  Private _formRange As String = String.Empty
  Public Property FormRange() As String
    Get
      Return Me._formRange
    End Get
    Set(ByVal value As String)
      value = Nz(value, String.Empty)
      If Not Me._formRange.Equals(value) Then
        Me._formRange = value
        PropertyHasChanged("FormRange")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stored trimmed, both here and in FetchObject, so reading back never shows leading or trailing
  ''' blanks.
  ''' </summary>
  Private _notes As String = String.Empty
  Public Property Notes() As String
    Get
      Return Me._notes
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._notes.Equals(value) Then
        Me._notes = value.Trim
        PropertyHasChanged("Notes")
      End If
    End Set
  End Property

  ''' <summary>
  ''' P1 to P10 each come with a lookup text and a regex text, and all thirty are stored only as
  ''' PBF_DATA attributes, trimmed on load and on save. Each of their setters requires write
  ''' permission through CanWriteProperty.
  ''' </summary>
  Private _p1 As String = String.Empty
  Public Property P1() As String
    Get
      Return Me._p1
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P1", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p1.Equals(value) Then
        Me._p1 = value
        PropertyHasChanged("P1")
      End If
    End Set
  End Property

  Private _lookupP1 As String = String.Empty
  Public Property LookupP1() As String
    Get
      Return Me._lookupP1
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP1", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP1.Equals(value) Then
        Me._lookupP1 = value
        PropertyHasChanged("LookupP1")
      End If
    End Set
  End Property

  Private _regexP1 As String = String.Empty
  Public Property RegexP1() As String
    Get
      Return Me._regexP1
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP1", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP1.Equals(value) Then
        Me._regexP1 = value
        PropertyHasChanged("RegexP1")
      End If
    End Set
  End Property

  Private _p2 As String = String.Empty
  Public Property P2() As String
    Get
      Return Me._p2
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P2", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p2.Equals(value) Then
        Me._p2 = value
        PropertyHasChanged("P2")
      End If
    End Set
  End Property

  Private _lookupP2 As String = String.Empty
  Public Property LookupP2() As String
    Get
      Return Me._lookupP2
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP2", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP2.Equals(value) Then
        Me._lookupP2 = value
        PropertyHasChanged("LookupP2")
      End If
    End Set
  End Property

  Private _regexP2 As String = String.Empty
  Public Property RegexP2() As String
    Get
      Return Me._regexP2
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP2", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP2.Equals(value) Then
        Me._regexP2 = value
        PropertyHasChanged("RegexP2")
      End If
    End Set
  End Property

  Private _p3 As String = String.Empty
  Public Property P3() As String
    Get
      Return Me._p3
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P3", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p3.Equals(value) Then
        Me._p3 = value
        PropertyHasChanged("P3")
      End If
    End Set
  End Property

  Private _lookupP3 As String = String.Empty
  Public Property LookupP3() As String
    Get
      Return Me._lookupP3
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP3", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP3.Equals(value) Then
        Me._lookupP3 = value
        PropertyHasChanged("LookupP3")
      End If
    End Set
  End Property

  Private _regexP3 As String = String.Empty
  Public Property RegexP3() As String
    Get
      Return Me._regexP3
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP3", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP3.Equals(value) Then
        Me._regexP3 = value
        PropertyHasChanged("RegexP3")
      End If
    End Set
  End Property

  Private _p4 As String = String.Empty
  Public Property P4() As String
    Get
      Return Me._p4
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P4", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p4.Equals(value) Then
        Me._p4 = value
        PropertyHasChanged("P4")
      End If
    End Set
  End Property

  Private _lookupP4 As String = String.Empty
  Public Property LookupP4() As String
    Get
      Return Me._lookupP4
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP4", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP4.Equals(value) Then
        Me._lookupP4 = value
        PropertyHasChanged("LookupP4")
      End If
    End Set
  End Property

  Private _regexP4 As String = String.Empty
  Public Property RegexP4() As String
    Get
      Return Me._regexP4
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP4", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP4.Equals(value) Then
        Me._regexP4 = value
        PropertyHasChanged("RegexP4")
      End If
    End Set
  End Property

  Private _p5 As String = String.Empty
  Public Property P5() As String
    Get
      Return Me._p5
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P5", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p5.Equals(value) Then
        Me._p5 = value
        PropertyHasChanged("P5")
      End If
    End Set
  End Property

  Private _lookupP5 As String = String.Empty
  Public Property LookupP5() As String
    Get
      Return Me._lookupP5
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP5", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP5.Equals(value) Then
        Me._lookupP5 = value
        PropertyHasChanged("LookupP5")
      End If
    End Set
  End Property

  Private _regexP5 As String = String.Empty
  Public Property RegexP5() As String
    Get
      Return Me._regexP5
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP5", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP5.Equals(value) Then
        Me._regexP5 = value
        PropertyHasChanged("RegexP5")
      End If
    End Set
  End Property

  Private _p6 As String = String.Empty
  Public Property P6() As String
    Get
      Return Me._p6
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P6", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p6.Equals(value) Then
        Me._p6 = value
        PropertyHasChanged("P6")
      End If
    End Set
  End Property

  Private _lookupP6 As String = String.Empty
  Public Property LookupP6() As String
    Get
      Return Me._lookupP6
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP6", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP6.Equals(value) Then
        Me._lookupP6 = value
        PropertyHasChanged("LookupP6")
      End If
    End Set
  End Property

  Private _regexP6 As String = String.Empty
  Public Property RegexP6() As String
    Get
      Return Me._regexP6
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP6", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP6.Equals(value) Then
        Me._regexP6 = value
        PropertyHasChanged("RegexP6")
      End If
    End Set
  End Property

  Private _p7 As String = String.Empty
  Public Property P7() As String
    Get
      Return Me._p7
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P7", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p7.Equals(value) Then
        Me._p7 = value
        PropertyHasChanged("P7")
      End If
    End Set
  End Property

  Private _lookupP7 As String = String.Empty
  Public Property LookupP7() As String
    Get
      Return Me._lookupP7
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP7", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP7.Equals(value) Then
        Me._lookupP7 = value
        PropertyHasChanged("LookupP7")
      End If
    End Set
  End Property

  Private _regexP7 As String = String.Empty
  Public Property RegexP7() As String
    Get
      Return Me._regexP7
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP7", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP7.Equals(value) Then
        Me._regexP7 = value
        PropertyHasChanged("RegexP7")
      End If
    End Set
  End Property

  Private _p8 As String = String.Empty
  Public Property P8() As String
    Get
      Return Me._p8
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P8", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p8.Equals(value) Then
        Me._p8 = value
        PropertyHasChanged("P8")
      End If
    End Set
  End Property

  Private _lookupP8 As String = String.Empty
  Public Property LookupP8() As String
    Get
      Return Me._lookupP8
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP8", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP8.Equals(value) Then
        Me._lookupP8 = value
        PropertyHasChanged("LookupP8")
      End If
    End Set
  End Property

  Private _regexP8 As String = String.Empty
  Public Property RegexP8() As String
    Get
      Return Me._regexP8
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP8", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP8.Equals(value) Then
        Me._regexP8 = value
        PropertyHasChanged("RegexP8")
      End If
    End Set
  End Property

  Private _p9 As String = String.Empty
  Public Property P9() As String
    Get
      Return Me._p9
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P9", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p9.Equals(value) Then
        Me._p9 = value
        PropertyHasChanged("P9")
      End If
    End Set
  End Property

  Private _lookupP9 As String = String.Empty
  Public Property LookupP9() As String
    Get
      Return Me._lookupP9
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP9", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP9.Equals(value) Then
        Me._lookupP9 = value
        PropertyHasChanged("LookupP9")
      End If
    End Set
  End Property

  Private _regexP9 As String = String.Empty
  Public Property RegexP9() As String
    Get
      Return Me._regexP9
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP9", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP9.Equals(value) Then
        Me._regexP9 = value
        PropertyHasChanged("RegexP9")
      End If
    End Set
  End Property

  Private _p10 As String = String.Empty
  Public Property P10() As String
    Get
      Return Me._p10
    End Get
    Set(ByVal value As String)
      CanWriteProperty("P10", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._p10.Equals(value) Then
        Me._p10 = value
        PropertyHasChanged("P10")
      End If
    End Set
  End Property

  Private _lookupP10 As String = String.Empty
  Public Property LookupP10() As String
    Get
      Return Me._lookupP10
    End Get
    Set(ByVal value As String)
      CanWriteProperty("LookupP10", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._lookupP10.Equals(value) Then
        Me._lookupP10 = value
        PropertyHasChanged("LookupP10")
      End If
    End Set
  End Property

  Private _regexP10 As String = String.Empty
  Public Property RegexP10() As String
    Get
      Return Me._regexP10
    End Get
    Set(ByVal value As String)
      CanWriteProperty("RegexP10", True)
      If value Is Nothing Then value = String.Empty
      If Not Me._regexP10.Equals(value) Then
        Me._regexP10 = value
        PropertyHasChanged("RegexP10")
      End If
    End Set
  End Property

  ''' <summary>
  ''' The ten multi-value flags use the same "Y"/empty encoding as FunctionTree. Each is serialized
  ''' right after its parameter's regex attribute, for example _p1MultiValue after _regexP1.
  ''' </summary>
  Private _p1MultiValue As String = String.Empty
  Public Property P1MultiValue() As Boolean
    Get
      Return Me._p1MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P1MultiValue.Equals(value) Then
        Me._p1MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P1MultiValue")
      End If
    End Set
  End Property

  Private _p2MultiValue As String = String.Empty
  Public Property P2MultiValue() As Boolean
    Get
      Return Me._p2MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P2MultiValue.Equals(value) Then
        Me._p2MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P2MultiValue")
      End If
    End Set
  End Property

  Private _p3MultiValue As String = String.Empty
  Public Property P3MultiValue() As Boolean
    Get
      Return Me._p3MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P3MultiValue.Equals(value) Then
        Me._p3MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P3MultiValue")
      End If
    End Set
  End Property

  Private _p4MultiValue As String = String.Empty
  Public Property P4MultiValue() As Boolean
    Get
      Return Me._p4MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P4MultiValue.Equals(value) Then
        Me._p4MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P4MultiValue")
      End If
    End Set
  End Property

  Private _p5MultiValue As String = String.Empty
  Public Property P5MultiValue() As Boolean
    Get
      Return Me._p5MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P5MultiValue.Equals(value) Then
        Me._p5MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P5MultiValue")
      End If
    End Set
  End Property

  Private _p6MultiValue As String = String.Empty
  Public Property P6MultiValue() As Boolean
    Get
      Return Me._p6MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P6MultiValue.Equals(value) Then
        Me._p6MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P6MultiValue")
      End If
    End Set
  End Property

  Private _p7MultiValue As String = String.Empty
  Public Property P7MultiValue() As Boolean
    Get
      Return Me._p7MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P7MultiValue.Equals(value) Then
        Me._p7MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P7MultiValue")
      End If
    End Set
  End Property

  Private _p8MultiValue As String = String.Empty
  Public Property P8MultiValue() As Boolean
    Get
      Return Me._p8MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P8MultiValue.Equals(value) Then
        Me._p8MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P8MultiValue")
      End If
    End Set
  End Property

  Private _p9MultiValue As String = String.Empty
  Public Property P9MultiValue() As Boolean
    Get
      Return Me._p9MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P9MultiValue.Equals(value) Then
        Me._p9MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P9MultiValue")
      End If
    End Set
  End Property

  Private _p10MultiValue As String = String.Empty
  Public Property P10MultiValue() As Boolean
    Get
      Return Me._p10MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
    End Get
    Set(ByVal value As Boolean)
      If Not Me.P10MultiValue.Equals(value) Then
        Me._p10MultiValue = If(value, "Y", String.Empty)
        PropertyHasChanged("P10MultiValue")
      End If
    End Set
  End Property

  ''' <summary>
  ''' The five document value names, five flag names and five references below are plain texts, kept
  ''' only in the PBF_DATA XML and trimmed on load and save.
  ''' </summary>
  Private _docValue1Name As String = String.Empty
  Public Property DocValue1Name() As String
    Get
      Return Me._docValue1Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._docValue1Name.Equals(value) Then
        Me._docValue1Name = value
        PropertyHasChanged("DocValue1Name")
      End If
    End Set
  End Property

  Private _docValue2Name As String = String.Empty
  Public Property DocValue2Name() As String
    Get
      Return Me._docValue2Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._docValue2Name.Equals(value) Then
        Me._docValue2Name = value
        PropertyHasChanged("DocValue2Name")
      End If
    End Set
  End Property

  Private _docValue3Name As String = String.Empty
  Public Property DocValue3Name() As String
    Get
      Return Me._docValue3Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._docValue3Name.Equals(value) Then
        Me._docValue3Name = value
        PropertyHasChanged("DocValue3Name")
      End If
    End Set
  End Property

  Private _docValue4Name As String = String.Empty
  Public Property DocValue4Name() As String
    Get
      Return Me._docValue4Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._docValue4Name.Equals(value) Then
        Me._docValue4Name = value
        PropertyHasChanged("DocValue4Name")
      End If
    End Set
  End Property

  Private _docValue5Name As String = String.Empty
  Public Property DocValue5Name() As String
    Get
      Return Me._docValue5Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._docValue5Name.Equals(value) Then
        Me._docValue5Name = value
        PropertyHasChanged("DocValue5Name")
      End If
    End Set
  End Property

  Private _flag1Name As String = String.Empty
  Public Property Flag1Name() As String
    Get
      Return Me._flag1Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._flag1Name.Equals(value) Then
        Me._flag1Name = value
        PropertyHasChanged("Flag1Name")
      End If
    End Set
  End Property

  Private _flag2Name As String = String.Empty
  Public Property Flag2Name() As String
    Get
      Return Me._flag2Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._flag2Name.Equals(value) Then
        Me._flag2Name = value
        PropertyHasChanged("Flag2Name")
      End If
    End Set
  End Property

  Private _flag3Name As String = String.Empty
  Public Property Flag3Name() As String
    Get
      Return Me._flag3Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._flag3Name.Equals(value) Then
        Me._flag3Name = value
        PropertyHasChanged("Flag3Name")
      End If
    End Set
  End Property

  Private _flag4Name As String = String.Empty
  Public Property Flag4Name() As String
    Get
      Return Me._flag4Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._flag4Name.Equals(value) Then
        Me._flag4Name = value
        PropertyHasChanged("Flag4Name")
      End If
    End Set
  End Property

  Private _flag5Name As String = String.Empty
  Public Property Flag5Name() As String
    Get
      Return Me._flag5Name
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._flag5Name.Equals(value) Then
        Me._flag5Name = value
        PropertyHasChanged("Flag5Name")
      End If
    End Set
  End Property

  Private _ref1 As String = String.Empty
  Public Property Ref1() As String
    Get
      Return Me._ref1
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._ref1.Equals(value) Then
        Me._ref1 = value
        PropertyHasChanged("Ref1")
      End If
    End Set
  End Property

  Private _ref2 As String = String.Empty
  Public Property Ref2() As String
    Get
      Return Me._ref2
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._ref2.Equals(value) Then
        Me._ref2 = value
        PropertyHasChanged("Ref2")
      End If
    End Set
  End Property

  Private _ref3 As String = String.Empty
  Public Property Ref3() As String
    Get
      Return Me._ref3
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._ref3.Equals(value) Then
        Me._ref3 = value
        PropertyHasChanged("Ref3")
      End If
    End Set
  End Property

  Private _ref4 As String = String.Empty
  Public Property Ref4() As String
    Get
      Return Me._ref4
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._ref4.Equals(value) Then
        Me._ref4 = value
        PropertyHasChanged("Ref4")
      End If
    End Set
  End Property

  Private _ref5 As String = String.Empty
  Public Property Ref5() As String
    Get
      Return Me._ref5
    End Get
    Set(ByVal value As String)
      If value Is Nothing Then value = String.Empty
      If Not Me._ref5.Equals(value) Then
        Me._ref5 = value
        PropertyHasChanged("Ref5")
      End If
    End Set
  End Property
#End Region
#Region " Hierarchy Checks "
  ''' <summary>
  ''' Validation rule bound to ParentPbfCode. It fails with a localized message when the parent
  ''' equals the record's own code, or when the parent is among the codes GetMyDecendants returns.
  ''' For example, code "A" with parent "A" fails the first test.
  ''' </summary>
  Private Shared Function HierarchyCheck(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
    Dim T As PBF = CType(target, PBF)
    If T.ParentPbfCode = T.PbfCode Then
      e.Description = SatResourceProxy.ResStr("Parent dashboard should not be the same as the dashboard code")
      Return False
    ElseIf T.GetMyDecendants.Contains(T.ParentPbfCode) Then
      e.Description = SatResourceProxy.ResStr("Parent dashboard should not be one of children")
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Builds a list holding this record's own code, followed by the codes of its descendants. It
  ''' adds its own code first, then scans the cached list for direct children whose ParentPbfCode
  ''' equals this code.
  ''' </summary>
  Private Function GetMyDecendants() As List(Of String)
    Dim retval As New List(Of String)
    retval.Add(PbfCode)
    For Each t As PBFInfo In PBFInfoList.GetPBFInfoList
      If t.ParentPbfCode = PbfCode Then
        ' Deeper levels come from each child's GetMyDecendants, and only their codes are copied
        ' into the result.
        For Each tt As PBFInfo In t.GetMyDecendants
          retval.Add(tt.PbfCode)
        Next
      End If
    Next
    Return retval
  End Function

#End Region
#Region " Validation Rules "
  ''' <summary>
  ''' Adds the hierarchy rule on ParentPbfCode, which does not depend on the field schema.
  ''' </summary>
  Private Sub AddSharedCommonRules()
    ValidationRules.AddRule(AddressOf HierarchyCheck, "ParentPbfCode")
  End Sub
  ''' <summary>
  ''' Adds rules per field of the PBF schema. A required-string rule goes in at priority 0, a regex
  ''' rule at priority 1 when a pattern is defined, and a live-code lookup rule at priority 2 when
  ''' CATMAPInfoList reports a code mapping for the field. CSLA runs lower priorities first, so
  ''' presence is checked before format, and format before lookup.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    AddSharedCommonRules()

    For Each field As ClassField In ClassSchema(Of PBF)._fieldList
      If field.Required Then
        ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, field.FieldName, 0)
      End If
      If Not String.IsNullOrEmpty(field.RegexPattern) Then
        ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, _
           New Validation.CommonRules.RegExRuleArgs(field.FieldName, _
                       field.RegexPattern), 1)
      End If
      If CATMAPInfoList.ContainsCode(field, Nothing) Then ValidationRules.AddRule(AddressOf LKUInfoList.ContainsLiveCode, field.FieldName, 2)
    Next
    ' The base implementation is called last, after the schema-driven rules are in place.
    MyBase.AddBusinessRules()

  End Sub

#End Region
#Region " Constructors "
  ''' <summary>
  ''' Private, so instances come only from the factories and the data portal. The business-entity
  ''' code captured here is later used by Fetch, Insert and Delete.
  ''' </summary>
  Private Sub New()
    '' prevent direct creation
    _DTB = velvatixContext.CurrentBECode()
  End Sub

#End Region
#Region "Factory Methods"

  ''' <summary>
  ''' Unsaved instance with an empty code and no rules checked yet. SaveFormDesign uses it as a
  ''' placeholder before replacing it.
  ''' </summary>
  Public Shared Function BlankPBF() As PBF
    Return New PBF()
  End Function

  ''' <summary>
  ''' Checks the database first and refuses an existing code by throwing a SecurityException with
  ''' the localized NOACCESS text. Otherwise the data portal creates the object, which runs
  ''' DataPortal_Create on the calling side.
  ''' </summary>
  Public Shared Function NewPBF(ByVal pPbfCode As String) As PBF
    If PBF.KeyDuplicated(pPbfCode) Then
      Throw New System.Security.SecurityException( _
        String.Format(SatResourceProxy.ResStr("NOACCESS"), _
          SatResourceProxy.ResStr("PBF")))
    End If
    Return DataPortal.Create(Of PBF)(New Criteria(pPbfCode))
  End Function
  ''' <summary>
  ''' Trims the identifier before delegating; a Nothing ID throws on Trim. GetBO below behaves the
  ''' same way.
  ''' </summary>
  Public Shared Function NewBO(ByVal ID As String) As PBF
    Return NewPBF(ID.Trim())
  End Function

  ''' <summary>
  ''' Loads through DataPortal_Fetch with the code exactly as given. Callers whose codes may carry
  ''' blanks go through GetBO, which trims first.
  ''' </summary>
  Public Shared Function GetPBF(ByVal pPbfCode As String) As PBF
    Return DataPortal.Fetch(Of PBF)(New Criteria(pPbfCode))
  End Function

  Public Shared Function GetBO(ByVal ID As String) As PBF
    Return GetPBF(ID.Trim())
  End Function

  ''' <summary>
  ''' Deletes by code without loading the object, through DataPortal_Delete, which removes the
  ''' design row and its action rows.
  ''' </summary>
  Public Shared Sub DeletePBF(ByVal pPbfCode As String)
    DataPortal.Delete(New Criteria(pPbfCode))
  End Sub

  ''' <summary>
  ''' Throws NOTDIRTY when nothing changed, and INVALID when rules are broken or the object is
  ''' otherwise not savable. It then commits pending edits and clears the PBFInfoList cache before
  ''' the base Save runs. Callers should keep the returned object, because it is the copy that went
  ''' through the data portal.
  ''' </summary>
  Public Overrides Function Save() As PBF
    If Not IsDirty Then
      Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
    End If
    If Not IsSavable Then
      Throw New Validation.ValidationException( _
        String.Format(SatResourceProxy.ResStr("INVALID"), _
          SatResourceProxy.ResStr("PBF")))
    End If
    ApplyEdit()
    PBFInfoList.InvalidateCache()
    Return MyBase.Save
  End Function


  ''' <summary>
  ''' Copies this object, gives the copy the trimmed new code and marks it new. Saving the copy then
  ''' writes a second record rather than changing this one.
  ''' </summary>
  Public Function ClonePBF(ByVal ID As String) As PBF
    Dim retVal As PBF = Clone()
    retVal._pbfCode = ID.Trim
    ' MarkNew is needed so the copy is dirty and savable; without it, Save on an unchanged clone
    ' would stop at the NOTDIRTY check.
    retVal.MarkNew()
    retVal.ApplyEdit()
    Return retVal
  End Function
  Public Function CloneBO(ByVal newId As String) As Object Implements IGenPartObject.CloneBO
    Return ClonePBF(newId)
  End Function

  ''' <summary>
  ''' Interface entry for fetching by identifier; it trims through GetBO.
  ''' </summary>
  Public Function getBO1(ByVal id As String) As Object Implements IGenPartObject.GetBO
    Return GetBO(id)
  End Function

#End Region
#Region "Data Access"

#Region "Data Access Support Methods and Functions"

  ''' <summary>
  ''' Carries the code through the data portal. It is serializable because the data portal may move
  ''' it to another process.
  ''' </summary>
  <Serializable()> _
  Private Class Criteria
    Public _pbfCode As String = String.Empty

    Public Sub New(ByVal pPbfCode As String)
      _pbfCode = pPbfCode
    End Sub

  End Class

#End Region

#Region "Create"

  ''' <summary>
  ''' RunLocal keeps creation on the calling side with no database work. It only sets the code and
  ''' runs every rule, so a new object reports its broken rules at once.
  ''' </summary>
  <RunLocal()> _
  Private Overloads Sub DataPortal_Create(ByVal criteria As Criteria)
    _pbfCode = criteria._pbfCode
    ValidationRules.CheckRules()
  End Sub

#End Region
#Region "Fetch"

  ''' <summary>
  ''' Reads the row matching the entity code captured by the constructor and the requested code.
  ''' When no row exists, the fields keep their defaults and MarkOld is not called.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Criteria)

    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
        cm.CommandText = "SELECT * FROM velvatix_FORM_DESIGN WHERE DTB=@DTB AND PBF_CODE=@PBF_CODE"
        ' The If operator replaces Nothing with an empty string, so AddWithValue always gets a
        ' string value.
        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
        cm.Parameters.AddWithValue("@PBF_CODE", If(criteria._pbfCode, String.Empty))

        Using dr As New SafeDataReader(cm.ExecuteReader)
          ' Only the first row is read; the key pair is expected to identify at most one row.
          If dr.Read Then
            FetchObject(dr)
            MarkOld()
          End If
        End Using
      End Using
    End Using
  End Sub
  ''' <summary>
  ''' Copies one reader row into the fields. Column values have trailing blanks removed, and the
  ''' design, data and image columns are decompressed before use. After that, the XML attributes in
  ''' the data column are read and trimmed, and the three display flags are also upper-cased.
  ''' </summary>
  Private Sub FetchObject(ByVal dr As SafeDataReader)
    _pbfCode = dr.GetString("PBF_CODE").TrimEnd
    _descriptn = dr.GetString("DESCRIPTN").TrimEnd
    _pbfType = dr.GetString("PBF_TYPE").TrimEnd
    _dag = dr.GetString("DAG").TrimEnd
    _permissionId = dr.GetString("PERMISSION_ID").TrimEnd
    _context = dr.GetString("CONTEXT").TrimEnd
    _pbfDesign = dr.GetString("PBF_DESIGN").TrimEnd
    _pbfDesign = Compressor.Decompress(_pbfDesign)

    _pbfData = dr.GetString("PBF_DATA").TrimEnd
    _pbfData = Compressor.Decompress(_pbfData)

    ' For a missing attribute the VB attribute axis yields Nothing, and DNz is given String.Empty
    ' as the fallback for that case. If parsing throws, the exception is discarded, fields not yet
    ' assigned keep their defaults, and loading continues with the image and audit columns.
    Try
      Dim dataElement As XElement = XElement.Parse(_pbfData)
      ' The first four attributes are taken as they are; from _notes on, values are trimmed as
      ' well.
      _formGroup = DNz(dataElement.@_formGroup, String.Empty)
      _visibleSheets = DNz(dataElement.@_visibleSheets, String.Empty)
      _formFormat = DNz(dataElement.@_formFormat, String.Empty)
      _functionTree = DNz(dataElement.@_functionTree, String.Empty)
      _notes = DNz(dataElement.@_notes, String.Empty).Trim
      _p1 = DNz(dataElement.@_p1, String.Empty).Trim
      _lookupP1 = DNz(dataElement.@_lookupP1, String.Empty).Trim
      _regexP1 = DNz(dataElement.@_regexP1, String.Empty).Trim
      _p2 = DNz(dataElement.@_p2, String.Empty).Trim
      _lookupP2 = DNz(dataElement.@_lookupP2, String.Empty).Trim
      _regexP2 = DNz(dataElement.@_regexP2, String.Empty).Trim
      _p3 = DNz(dataElement.@_p3, String.Empty).Trim
      _lookupP3 = DNz(dataElement.@_lookupP3, String.Empty).Trim
      _regexP3 = DNz(dataElement.@_regexP3, String.Empty).Trim
      _p4 = DNz(dataElement.@_p4, String.Empty).Trim
      _lookupP4 = DNz(dataElement.@_lookupP4, String.Empty).Trim
      _regexP4 = DNz(dataElement.@_regexP4, String.Empty).Trim
      _p5 = DNz(dataElement.@_p5, String.Empty).Trim
      _lookupP5 = DNz(dataElement.@_lookupP5, String.Empty).Trim
      _regexP5 = DNz(dataElement.@_regexP5, String.Empty).Trim
      _p6 = DNz(dataElement.@_p6, String.Empty).Trim
      _lookupP6 = DNz(dataElement.@_lookupP6, String.Empty).Trim
      _regexP6 = DNz(dataElement.@_regexP6, String.Empty).Trim
      _p7 = DNz(dataElement.@_p7, String.Empty).Trim
      _lookupP7 = DNz(dataElement.@_lookupP7, String.Empty).Trim
      _regexP7 = DNz(dataElement.@_regexP7, String.Empty).Trim
      _p8 = DNz(dataElement.@_p8, String.Empty).Trim
      _lookupP8 = DNz(dataElement.@_lookupP8, String.Empty).Trim
      _regexP8 = DNz(dataElement.@_regexP8, String.Empty).Trim
      _p9 = DNz(dataElement.@_p9, String.Empty).Trim
      _lookupP9 = DNz(dataElement.@_lookupP9, String.Empty).Trim
      _regexP9 = DNz(dataElement.@_regexP9, String.Empty).Trim
      _p10 = DNz(dataElement.@_p10, String.Empty).Trim
      _lookupP10 = DNz(dataElement.@_lookupP10, String.Empty).Trim
      _regexP10 = DNz(dataElement.@_regexP10, String.Empty).Trim
      _p1MultiValue = DNz(dataElement.@_p1MultiValue, String.Empty).Trim
      _p2MultiValue = DNz(dataElement.@_p2MultiValue, String.Empty).Trim
      _p3MultiValue = DNz(dataElement.@_p3MultiValue, String.Empty).Trim
      _p4MultiValue = DNz(dataElement.@_p4MultiValue, String.Empty).Trim
      _p5MultiValue = DNz(dataElement.@_p5MultiValue, String.Empty).Trim
      _p6MultiValue = DNz(dataElement.@_p6MultiValue, String.Empty).Trim
      _p7MultiValue = DNz(dataElement.@_p7MultiValue, String.Empty).Trim
      _p8MultiValue = DNz(dataElement.@_p8MultiValue, String.Empty).Trim
      _p9MultiValue = DNz(dataElement.@_p9MultiValue, String.Empty).Trim
      _p10MultiValue = DNz(dataElement.@_p10MultiValue, String.Empty).Trim
      _docValue1Name = DNz(dataElement.@_docValue1Name, String.Empty).Trim
      _flag1Name = DNz(dataElement.@_flag1Name, String.Empty).Trim
      _docValue2Name = DNz(dataElement.@_docValue2Name, String.Empty).Trim
      _flag2Name = DNz(dataElement.@_flag2Name, String.Empty).Trim
      _docValue3Name = DNz(dataElement.@_docValue3Name, String.Empty).Trim
      _flag3Name = DNz(dataElement.@_flag3Name, String.Empty).Trim
      _docValue4Name = DNz(dataElement.@_docValue4Name, String.Empty).Trim
      _flag4Name = DNz(dataElement.@_flag4Name, String.Empty).Trim
      _docValue5Name = DNz(dataElement.@_docValue5Name, String.Empty).Trim
      _flag5Name = DNz(dataElement.@_flag5Name, String.Empty).Trim
      _ref1 = DNz(dataElement.@_ref1, String.Empty).Trim
      _ref2 = DNz(dataElement.@_ref2, String.Empty).Trim
      _ref3 = DNz(dataElement.@_ref3, String.Empty).Trim
      _ref4 = DNz(dataElement.@_ref4, String.Empty).Trim
      _ref5 = DNz(dataElement.@_ref5, String.Empty).Trim
      ' Upper-casing here means HideComments, ShowTableHeader and the RenderMethod pattern test
      ' always see "Y", "F" and similar in capitals after a load.
      _hideComments = DNz(dataElement.@_hideComments, String.Empty).Trim.ToUpper
      _showTableHeader = DNz(dataElement.@_showTableHeader, String.Empty).Trim.ToUpper
      _renderMethod = DNz(dataElement.@_renderMethod, String.Empty).Trim.ToUpper
      _validationRange = DNz(dataElement.@_validationRange, String.Empty).Trim
      _formRange = DNz(dataElement.@_formRange, String.Empty).Trim
      _saveAction1 = DNz(dataElement.@_saveAction1, String.Empty).Trim
      _saveAction2 = DNz(dataElement.@_saveAction2, String.Empty).Trim
      _saveAction3 = DNz(dataElement.@_saveAction3, String.Empty).Trim
      _saveAction4 = DNz(dataElement.@_saveAction4, String.Empty).Trim
      _saveAction5 = DNz(dataElement.@_saveAction5, String.Empty).Trim
      ' Only trimmed, not upper-cased; HideSaveButton compares it ignoring case.
      _hideSaveButton = DNz(dataElement.@_hideSaveButton, String.Empty).Trim
    Catch ex As Exception
    End Try

    ' The image is read after the XML block, so it is loaded even when the XML parse fails.
    _pbfImg = dr.GetString("PBF_IMG").TrimEnd
    _pbfImg = Compressor.Decompress(_pbfImg)
    ' UPDATED and UPDATE_TIME are integer columns; they are converted to text and handed to the
    ' Text properties of the date and time holders.
    _updated.Text = CStr(dr.GetInt32("UPDATED"))
    _updateTime.Text = CStr(dr.GetInt32("UPDATE_TIME"))

    _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
  End Sub


#End Region
#Region "Insert / Update / Save"

  ''' <summary>
  ''' Shared lock object, so every insert or update made through this class in the same process runs
  ''' one at a time.
  ''' </summary>
  Private Shared _lockObj As New Object

  ''' <summary>
  ''' Writes the record with the stored procedure named here. DataPortal_Update delegates to this
  ''' method, so new and existing records reach the same procedure with the same parameters.
  ''' </summary>
  Protected Overrides Sub DataPortal_Insert()

    SyncLock _lockObj
      Using cn As ConnectionManager = ConnectionManager.GetManager
        Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "velvatix_PBF_InsertUpdate"
          AddInsertParameters(cm)
          cm.ExecuteNonQuery()
        End Using
      End Using
    End SyncLock
  End Sub

  ''' <summary>
  ''' Fills every procedure parameter from the fields. Text values are trimmed, design, data and
  ''' image are compressed, and the audit values come from the current date, time and user rather
  ''' than from the object.
  ''' </summary>
  Private Sub AddInsertParameters(ByVal cm As SqlClient.SqlCommand)
    cm.Parameters.AddWithValue("@DTB", Me._DTB)
    cm.Parameters.AddWithValue("@PBF_CODE", Me._pbfCode.Trim)
    cm.Parameters.AddWithValue("@DESCRIPTN", Me._descriptn.Trim)
    cm.Parameters.AddWithValue("@DAG", Me._dag.Trim)
    cm.Parameters.AddWithValue("@PERMISSION_ID", _permissionId.Trim)
    cm.Parameters.AddWithValue("@PBF_TYPE", Me._pbfType.Trim)
    cm.Parameters.AddWithValue("@CONTEXT", Me._context.Trim)
    cm.Parameters.AddWithValue("@PBF_DESIGN", Compressor.Compress(Me._pbfDesign.Trim))
    ' Rebuilds the XML payload from the individual fields and stores it back in _pbfData.
    ' Attribute names must match those read in FetchObject, or the value is lost on the next load.
    ' Most texts are trimmed here, while the Y-flags, render method, ranges, form group, visible
    ' sheets and form format are written as stored.
    Me._pbfData = <data
                    _visibleSheets=<%= _visibleSheets %>
                    _formFormat=<%= _formFormat %>
                    _functionTree=<%= _functionTree %>
                    _notes=<%= _notes.Trim %>
                    _p1=<%= _p1.Trim %>
                    _lookupP1=<%= _lookupP1.Trim %>
                    _regexP1=<%= _regexP1.Trim %>
                    _p1MultiValue=<%= _p1MultiValue.Trim %>
                    _p2=<%= _p2.Trim %>
                    _lookupP2=<%= _lookupP2.Trim %>
                    _regexP2=<%= _regexP2.Trim %>
                    _p2MultiValue=<%= _p2MultiValue.Trim %>
                    _p3=<%= _p3.Trim %>
                    _lookupP3=<%= _lookupP3.Trim %>
                    _regexP3=<%= _regexP3.Trim %>
                    _p3MultiValue=<%= _p3MultiValue.Trim %>
                    _p4=<%= _p4.Trim %>
                    _lookupP4=<%= _lookupP4.Trim %>
                    _regexP4=<%= _regexP4.Trim %>
                    _p4MultiValue=<%= _p4MultiValue.Trim %>
                    _p5=<%= _p5.Trim %>
                    _lookupP5=<%= _lookupP5.Trim %>
                    _regexP5=<%= _regexP5.Trim %>
                    _p5MultiValue=<%= _p5MultiValue.Trim %>
                    _p6=<%= _p6.Trim %>
                    _lookupP6=<%= _lookupP6.Trim %>
                    _regexP6=<%= _regexP6.Trim %>
                    _p6MultiValue=<%= _p6MultiValue.Trim %>
                    _p7=<%= _p7.Trim %>
                    _lookupP7=<%= _lookupP7.Trim %>
                    _regexP7=<%= _regexP7.Trim %>
                    _p7MultiValue=<%= _p7MultiValue.Trim %>
                    _p8=<%= _p8.Trim %>
                    _lookupP8=<%= _lookupP8.Trim %>
                    _regexP8=<%= _regexP8.Trim %>
                    _p8MultiValue=<%= _p8MultiValue.Trim %>
                    _p9=<%= _p9.Trim %>
                    _lookupP9=<%= _lookupP9.Trim %>
                    _regexP9=<%= _regexP9.Trim %>
                    _p9MultiValue=<%= _p9MultiValue.Trim %>
                    _p10=<%= _p10.Trim %>
                    _lookupP10=<%= _lookupP10.Trim %>
                    _regexP10=<%= _regexP10.Trim %>
                    _p10MultiValue=<%= _p10MultiValue.Trim %>
                    _docValue1Name=<%= _docValue1Name.Trim %>
                    _flag1Name=<%= _flag1Name.Trim %>
                    _docValue2Name=<%= _docValue2Name.Trim %>
                    _flag2Name=<%= _flag2Name.Trim %>
                    _docValue3Name=<%= _docValue3Name.Trim %>
                    _flag3Name=<%= _flag3Name.Trim %>
                    _docValue4Name=<%= _docValue4Name.Trim %>
                    _flag4Name=<%= _flag4Name.Trim %>
                    _docValue5Name=<%= _docValue5Name.Trim %>
                    _flag5Name=<%= _flag5Name.Trim %>
                    _ref1=<%= _ref1.Trim %>
                    _ref2=<%= _ref2.Trim %>
                    _ref3=<%= _ref3.Trim %>
                    _ref4=<%= _ref4.Trim %>
                    _ref5=<%= _ref5.Trim %>
                    _hideComments=<%= _hideComments %>
                    _showTableHeader=<%= _showTableHeader %>
                    _renderMethod=<%= _renderMethod %>
                    _validationRange=<%= _validationRange %>
                    _formRange=<%= _formRange %>
                    _formGroup=<%= _formGroup %>
                    _saveAction1=<%= _saveAction1.Trim %>
                    _saveAction2=<%= _saveAction2.Trim %>
                    _saveAction3=<%= _saveAction3.Trim %>
                    _saveAction4=<%= _saveAction4.Trim %>
                    _saveAction5=<%= _saveAction5.Trim %>
                    _hideSaveButton=<%= _hideSaveButton %>/>.ToString()
    ' The rebuilt XML is trimmed and compressed, mirroring the decompress step in FetchObject.
    cm.Parameters.AddWithValue("@PBF_DATA", Compressor.Compress(Me._pbfData.Trim))
    cm.Parameters.AddWithValue("@PBF_IMG", Compressor.Compress(Me._pbfImg.Trim))
    cm.Parameters.AddWithValue("@UPDATED", Today.ToSunDate())
    ' HHmmss gives a six-digit 24-hour time. For example, 09:05:09 becomes "090509", which
    ' FetchObject later reads back as the integer 90509.
    cm.Parameters.AddWithValue("@UPDATE_TIME", String.Format("{0:HHmmss}", Now))
    ' Records the current user's code, which FetchObject later exposes as UpdatedBy.
    cm.Parameters.AddWithValue("@UPDATED_BY", velvatixContext.CurrentUserCode())
  End Sub

  ''' <summary>
  ''' Updates reuse the insert path in full, including the shared lock.
  ''' </summary>
  Protected Overrides Sub DataPortal_Update()
    DataPortal_Insert()
  End Sub

#End Region
#Region "Delete"

  ''' <summary>
  ''' Deletes by this object's current code through the same routine DeletePBF uses.
  ''' </summary>
  Protected Overrides Sub DataPortal_DeleteSelf()
    DataPortal_Delete(New Criteria(_pbfCode))
  End Sub
  ''' <summary>
  ''' Removes the design row first and then its rows in the action table. The parameters are added
  ''' once and reused, with only the command text changing between the two executions.
  ''' </summary>
  Private Sub DataPortal_Delete(ByVal criteria As Criteria)
    Using cn As ConnectionManager = ConnectionManager.GetManager
      Using cm As SqlClient.SqlCommand = cn.Connection.CreateSQLCommand
        cm.Parameters.AddWithValue("@DTB", If(_DTB, String.Empty))
        cm.Parameters.AddWithValue("@PBF_CODE", If(criteria._pbfCode, String.Empty))
        cm.CommandText = "DELETE velvatix_FORM_DESIGN WHERE DTB=@DTB AND PBF_CODE=@PBF_CODE"
        cm.ExecuteNonQuery()
        cm.CommandText = "DELETE velvatix_FORM_DESIGN_ACTION WHERE DTB=@DTB AND PBF_CODE=@PBF_CODE"
        cm.ExecuteNonQuery()
      End Using
    End Using
  End Sub
#End Region

#End Region
#End Region

#Region "DataPortal hooks"
  ''' <summary>
  ''' After any data portal operation that ran at the server location, the PBFInfoList cache is
  ''' cleared so lists, Exists and hierarchy checks see the change.
  ''' </summary>
  Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As Csla.DataPortalEventArgs)
    If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then
      PBFInfoList.InvalidateCache()
    End If
  End Sub

#End Region

#Region "CheckExists"
  ''' <summary>
  ''' Answers from the PBFInfoList cache, whereas KeyDuplicated counts rows directly in the table.
  ''' </summary>
  Public Shared Function Exists(ByVal pPbfCode As String) As Boolean
    Return PBFInfoList.ContainsCode(pPbfCode, Nothing)
  End Function
#End Region
#Region "KeyDuplicated"
  ''' <summary>
  ''' Counts rows for the current entity code and the given code, treating Nothing as empty. Both
  ''' literals have their single quotes doubled, so O'K becomes 'O''K'. The XElement only joins the
  ''' pieces, and its Value is the joined SQL text.
  ''' </summary>
  Public Shared Function KeyDuplicated(ByVal pPbfCode As String) As Boolean
    Dim Sql As String = New XElement("SqlText", _
      "SELECT COUNT(*) FROM velvatix_FORM_DESIGN WHERE " + _
        "DTB='", If(velvatixContext.CurrentBECode(), String.Empty).Replace("'", "''"), _
        "' AND PBF_CODE = '", If(pPbfCode, String.Empty).Replace("'", "''"), "'").Value.Trim
    ' Any count above zero, including more than one row, counts as a duplicate.
    Return SQLCommander.GetScalarInteger(Sql, "") > 0
  End Function
#End Region

#Region "Static Helper Classes & Functions"
  ''' <summary>
  ''' Returns the cached info list, not a fresh database query.
  ''' </summary>
  Public Function myQueryList() As System.Collections.IList Implements IGenPartObject.myQueryList
    Return PBFInfoList.GetPBFInfoList()
  End Function

  Public Function myFullName() As String Implements IGenPartObject.myFullName
    Return GetType(PBF).ToString
  End Function

  Public Function myName() As String Implements IGenPartObject.myName
    Return GetType(PBF).ToString.Leaf()
  End Function

  ''' <summary>
  ''' Starts from the standard reference commands and appends "Seperator", "FormActions" and
  ''' "Design", in that order.
  ''' </summary>
  Public Function myCommands() As String() Implements IGenPartObject.myCommands
    Dim l As List(Of String) = StandardReferenceCommands.ToList
    l.Add("Seperator")
    l.Add("FormActions")
    l.Add("Design")
    Return l.ToArray
  End Function
#End Region

#Region "Summary Report"
  ''' <summary>
  ''' Loads the full record through GetPBF just to return its design text.
  ''' </summary>
  Public Shared Function GetFormDesign(ByVal pPbfCode As String) As String
    Dim tmpPBF As PBF = PBF.GetPBF(pPbfCode)
    Return tmpPBF.PbfDesign
  End Function
  ''' <summary>
  ''' Upsert helper. It loads the record when the code exists, and otherwise creates it, which then
  ''' passes NewPBF's duplicate check. It replaces the design and fills an empty description with
  ''' the user code, machine name and current time.
  ''' </summary>
  Public Shared Sub SaveFormDesign(ByVal Code As String, ByVal DesignContent As String)
    Dim tmpPBF As PBF = PBF.BlankPBF

    If PBF.KeyDuplicated(Code) Then
      tmpPBF = PBF.GetPBF(Code)
    Else
      tmpPBF = PBF.NewPBF(Code)
    End If
    tmpPBF.PbfDesign = DesignContent
    If String.IsNullOrEmpty(tmpPBF.Descriptn) Then tmpPBF.Descriptn = String.Format("Form created by {0} ({1}) at {2:yyyy-MM-dd hh:mm:ss}", velvatixContext.CurrentUserCode, My.Computer.Name, Now)
    ' If the object is not savable, for example because the design and description are unchanged
    ' and nothing is dirty, the broken-rules text is logged instead of raising an exception.
    If tmpPBF.IsSavable Then
      tmpPBF.Save()
    Else
      TextLogger.Log(tmpPBF.BrokenRulesCollection.ToString)
    End If

  End Sub
#End Region
#Region " DOL Interface "
  ''' <summary>
  ''' Reference string is "PBF#" followed by the untrimmed code; for example, code "F100" gives
  ''' "PBF#F100".
  ''' </summary>
  Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
    Return "PBF#" & _pbfCode
  End Function
  ''' <summary>
  ''' Fixed transaction type shared by every record of this class.
  ''' </summary>
  Function Get_TransType() As String Implements IDocLink.Get_TransType
    Return "PBF"
  End Function
#End Region
End Class
