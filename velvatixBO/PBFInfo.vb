' Describes one stored form definition as a read-only CSLA object. A database row supplies a few
' plain columns plus a compressed XML blob whose root attributes hold the form settings. Two
' shared factories build objects without a database row: a bare code-only entry, or an entry
' derived from a business-object class id. Most settings are stored as short codes and read back
' as flags: "Y" switches, "X"/"O" formats and "W"/"4" render methods. Other members resolve
' against shared lists: PBFInfoList for the parent/child tree, PFAInfoList for form actions, and
' the workflow list for toolbars.
Imports Csla
Imports Csla.Data
Imports velvatix.Helper
Imports System.Xml.Linq
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.Forms
Imports System.Text.RegularExpressions


''' <summary>
''' Objects never change after construction and are identified by _pbfCode through GetIdValue. The
''' private reader constructor fills them from a row, and the parameterless one is used only by the
''' shared Empty factories below.
''' </summary>
<Serializable()> _
Public Class PBFInfo
    Inherits ReadOnlyBase(Of PBFInfo)
    Implements IComparable
    Implements velvatix.Helper.IInfo
    Implements INavigatorItem
    Implements velvatix.Helper.ITreeNode(Of PBFInfo)

    ''' <summary>
    ''' Only EmptyPBFInfo_ForBO assigns this field in the shown code, so forms loaded from the
    ''' database keep it empty.
    ''' </summary>
    Private _objectClassID As String = String.Empty
    Public ReadOnly Property ObjectClassID() As String
        Get
            Return _objectClassID
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no class id is set, so a database-loaded form never reaches BOFactory
    ''' here.
    ''' </summary>
    Public Function GetSampleObject() As Object
        If String.IsNullOrEmpty(_objectClassID) Then Return Nothing
        Return BOFactory.CreateSampleObj(_objectClassID)
    End Function



    Private _pbfCode As String = String.Empty
    Public ReadOnly Property PbfCode() As String
        Get
            Return _pbfCode
        End Get
    End Property

    Private _descriptn As String = String.Empty
    Public ReadOnly Property Descriptn() As String Implements IInfo.Description, INavigatorItem.Description
        Get
            Return _descriptn
        End Get
    End Property

    ''' <summary>
    ''' Holds the PBF_TYPE column, exposed both as ParentPbfCode and as IInfo.LookUp. The tree
    ''' members treat it as the code of the parent form, and an empty value marks a root.
    ''' </summary>
    Private _pbfType As String = String.Empty
    Public ReadOnly Property ParentPbfCode() As String
        Get
            Return _pbfType
        End Get
    End Property

    ''' <summary>
    ''' Read from the XML blob, or taken from the first dotted segment of the class id in
    ''' EmptyPBFInfo_ForBO. This value is the key GroupName looks up.
    ''' </summary>
    Private _formGroup As String = String.Empty
    Public ReadOnly Property Group() As String Implements INavigatorItem.Group
        Get
            Return _formGroup
        End Get
    End Property

    Public ReadOnly Property GroupName() As String Implements INavigatorItem.GroupName
        Get
            ' Resolves the group code to its text in the FORM_GROUP lookup category on every read,
            ' because the description is not cached on this object.
            Return LOOKUPInfoList.GetLOOKUPInfoList_ByCategory("FORM_GROUP", False).GetDescription(_formGroup)
        End Get
    End Property


    Private _dag As String = String.Empty
    Public ReadOnly Property DAG() As String Implements INavigatorItem.DAG
        Get
            Return _dag
        End Get
    End Property

    Private _permissionId As String = String.Empty
    Public ReadOnly Property PermissionId() As String
        Get
            ' "VELVATIX.BO.PBF.Run" is handed to StrUtilities.Nz together with the stored
            ' permission id. The ForBO factory stores the full class id here instead.
            Return StrUtilities.Nz(_permissionId, "VELVATIX.BO.PBF.Run")
        End Get
    End Property

    ''' <summary>
    ''' Holds the CONTEXT column, which serves as the template code. ReportTemplate,
    ''' IsTemplateBased, GetQD and GetLayoutCode all read it.
    ''' </summary>
    Private _context As String = String.Empty
    Public ReadOnly Property ReportTemplate() As String
        Get
            Return _context
        End Get
    End Property

    Private _visibleSheets As String = String.Empty
    Public ReadOnly Property VisibleSheets() As String
        Get
            ' The getter trims, but ShowNoSheets tests the raw field. For a stored value of "  ",
            ' this property returns "" while ShowNoSheets is still False.
            Return _visibleSheets.Trim
        End Get
    End Property

    Private _functionTree As String = String.Empty
    Public ReadOnly Property FunctionTree() As Boolean
        Get
            ' Only "Y" in any letter case turns the function tree on, so an empty or missing
            ' attribute means off.
            Return Me._functionTree.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' The format code: "X" means Excel, "O" means an object form, and anything else, including
    ''' empty, counts as spread format.
    ''' </summary>
    Public _formFormat As String = String.Empty
    <Obsolete()> Public ReadOnly Property ExcelFormat() As Boolean
        Get
            Return _formFormat.Equals("X", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsExcelFormat() As Boolean
        Get
            Return _formFormat.Equals("X", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    <Obsolete()> Public ReadOnly Property SpreadFormat() As Boolean
        Get
            ' Spread format is the fallback when the code matches neither X nor O. An empty format
            ' from a form without the attribute therefore counts as spread.
            Return Not _formFormat.MatchesRegExp("X|O", True)
        End Get
    End Property

    Public ReadOnly Property IsSpreadFormat() As Boolean
        Get
            Return Not _formFormat.MatchesRegExp("X|O", True)
        End Get
    End Property

    Public ReadOnly Property IsObjectForm() As Boolean
        Get
            Return _formFormat.Equals("O", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsWorkSheetForm() As Boolean
        Get
            ' The constructor upper-cases the render method, so a stored "w" also qualifies as a
            ' worksheet form.
            Return _renderMethod.Equals("W", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property FormLayoutVersion() As FormVersion
        Get
            ' Only "4" selects v45; empty, "W" and the "O" set by EmptyPBFInfo_ForBO all give v35.
            If _renderMethod.Equals("4") Then Return FormVersion.v45
            Return FormVersion.v35
        End Get
    End Property

    Public ReadOnly Property ShowAllSheets() As Boolean
        Get
            ' Matches only when the whole trimmed value is All or <All>. For example, " <All> "
            ' trims to "<All>" and matches, while "All,Sheet2" does not.
            Return _visibleSheets.Trim.MatchesRegExp("^All$|^\<All\>$", True)
        End Get
    End Property

    Public ReadOnly Property ShowNoSheets() As Boolean
        Get
            Return String.IsNullOrEmpty(_visibleSheets)
        End Get
    End Property


    Private _renderMethod As String = String.Empty
    Public ReadOnly Property RenderMethod() As String
        Get
            Return Me._renderMethod
        End Get
    End Property

    Public ReadOnly Property UseSpreadRender() As Boolean
        Get
            ' True only when no render method was stored. ForBO entries set "O" and therefore
            ' never use the spread renderer.
            Return String.IsNullOrEmpty(Me._renderMethod)
        End Get
    End Property

    Public Function GetQD() As QD
        Dim _templatecode As String = ReportTemplate
        Dim _qdInfo As QDinfo = Nothing
        ' The code is checked against QDInfoList first, so an unknown or empty template returns
        ' Nothing instead of attempting to load a QD.
        If QDInfoList.ContainsCode(_templatecode, _qdInfo) Then
            Return QD.GetQD(ReportTemplate)
        Else
            Return Nothing
        End If
    End Function

    Public Function IsTemplateBased() As Boolean
        ' A non-empty CONTEXT switches GetTemplateVariables and GetTemplateRange from their empty
        ' built-in lists to reading the Excel template.
        Return Not String.IsNullOrEmpty(_context)
    End Function

    Private _updated As SmartDate
    Public ReadOnly Property Updated() As String
        Get
            ' The text comes from the integer UPDATED column set in the reader constructor. The
            ' form of that text is whatever SmartDate produces.
            Return _updated.Text
        End Get
    End Property

    Private _updateTime As SmartTime
    Public ReadOnly Property UpdateTime() As String
        Get
            Return _updateTime.Text
        End Get
    End Property

    Private _updatedBy As String = String.Empty
    Public ReadOnly Property UpdatedBy() As String
        Get
            Return _updatedBy
        End Get
    End Property

    ''' <summary>
    ''' CSLA uses this value as the object identity, so two infos with the same code are treated as
    ''' the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _pbfCode
    End Function

    ''' <summary>
    ''' Compares the trimmed form code with the trimmed ToString of any argument. VB string
    ''' operators follow the project's Option Compare setting. For example, code " AB " against "AC"
    ''' gives "AB" &lt; "AC" and returns -1. A Nothing argument raises NullReferenceException on
    ''' ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim withObject As String = IDObject.ToString
        Dim s1 As String = withObject.Trim
        If _pbfCode.Trim < s1 Then
            Return -1
        ElseIf _pbfCode.Trim > s1 Then
            Return +1
        Else
            Return 0
        End If
    End Function

    Public ReadOnly Property Code As String Implements IInfo.Code, INavigatorItem.Code
        Get
            Return _pbfCode
        End Get
    End Property

    Public ReadOnly Property LookUp() As String Implements IInfo.LookUp
        Get
            ' Returns the parent code (PBF_TYPE), the same value as ParentPbfCode.
            Return _pbfType
        End Get
    End Property

    Public Sub InvalidateCache()
        ' Clears the shared list cache rather than anything held by this instance. Values already
        ' computed on existing objects, such as HasChildren, are kept.
        PBFInfoList.InvalidateCache()
    End Sub


    Private _hideSaveButton As String = String.Empty
    Public ReadOnly Property HideSaveButton() As Boolean
        Get
            ' Stored only trimmed; the case-insensitive comparison here is what makes "y" count.
            Return _hideSaveButton.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _saveAction1 As String = String.Empty
    ''' <summary>
    ''' SaveAction1 to SaveAction5 hold action codes that AfterSaveActions resolves against this
    ''' form's PFA entries in slot order.
    ''' </summary>
    Public ReadOnly Property SaveAction1() As String
        Get
            Return Me._saveAction1
        End Get
    End Property

    Private _saveAction2 As String = String.Empty
    Public ReadOnly Property SaveAction2() As String
        Get
            Return Me._saveAction2
        End Get
    End Property

    Private _saveAction3 As String = String.Empty
    Public ReadOnly Property SaveAction3() As String
        Get
            Return Me._saveAction3
        End Get
    End Property

    Private _saveAction4 As String = String.Empty
    Public ReadOnly Property SaveAction4() As String
        Get
            Return Me._saveAction4
        End Get
    End Property

    Private _saveAction5 As String = String.Empty
    Public ReadOnly Property SaveAction5() As String
        Get
            Return Me._saveAction5
        End Get
    End Property

    ''' <summary>
    ''' Builds a map from action code to action for this form. When two actions share a code, the
    ''' first one listed is kept. An empty form code returns an empty map without querying
    ''' PFAInfoList.
    ''' </summary>
    Private Function GetMyFormActions() As Dictionary(Of String, PFAInfo)
        Dim _dictionary As New Dictionary(Of String, PFAInfo)

        If Not String.IsNullOrEmpty(_pbfCode) Then
            For Each _actionInfo As PFAInfo In PFAInfoList.GetPFAInfoListByFormId(_pbfCode)
                If Not _dictionary.ContainsKey(_actionInfo.ActionCode) Then
                    _dictionary.Add(_actionInfo.ActionCode, _actionInfo)
                End If
            Next
        End If
        Return _dictionary
    End Function

    ''' <summary>
    ''' Produces the after-save actions in slot order 1 to 5, skipping empty slots, codes with no
    ''' matching action and repeats. Example: slots "Mail", "Print", "Mail", "", "X", where only
    ''' Mail and Print exist, give [Mail, Print]. A repeat is caught because the same dictionary
    ''' returns the same PFAInfo instance for the same code.
    ''' </summary>
    Public Function AfterSaveActions() As List(Of PFAInfo)
        Dim _dictionary As Dictionary(Of String, PFAInfo) = GetMyFormActions()
        Dim _actions As New List(Of PFAInfo)

        ' Slot 1 needs no Contains check because the list is still empty at this point.
        If Not String.IsNullOrEmpty(SaveAction1) AndAlso _dictionary.ContainsKey(SaveAction1) Then
            _actions.Add(_dictionary(SaveAction1))
        End If


        If Not String.IsNullOrEmpty(SaveAction2) AndAlso _dictionary.ContainsKey(SaveAction2) Then
            If Not _actions.Contains(_dictionary(SaveAction2)) Then _actions.Add(_dictionary(SaveAction2))
        End If


        If Not String.IsNullOrEmpty(SaveAction3) AndAlso _dictionary.ContainsKey(SaveAction3) Then
            If Not _actions.Contains(_dictionary(SaveAction3)) Then _actions.Add(_dictionary(SaveAction3))
        End If

        If Not String.IsNullOrEmpty(SaveAction4) AndAlso _dictionary.ContainsKey(SaveAction4) Then
            If Not _actions.Contains(_dictionary(SaveAction4)) Then _actions.Add(_dictionary(SaveAction4))
        End If

        If Not String.IsNullOrEmpty(SaveAction5) AndAlso _dictionary.ContainsKey(SaveAction5) Then
            If Not _actions.Contains(_dictionary(SaveAction5)) Then _actions.Add(_dictionary(SaveAction5))
        End If

        Return _actions
    End Function


    ''' <summary>
    ''' True when at least one of the ten prompt labels is non-empty. Lookup codes, regex patterns
    ''' or multi-value flags without a label do not count.
    ''' </summary>
    Public Function NeedToAskUser() As Boolean
        If Not String.IsNullOrEmpty(_p1) OrElse Not String.IsNullOrEmpty(_p2) OrElse Not String.IsNullOrEmpty(_p3) OrElse _
           Not String.IsNullOrEmpty(_p4) OrElse Not String.IsNullOrEmpty(_p5) OrElse Not String.IsNullOrEmpty(_p6) OrElse _
           Not String.IsNullOrEmpty(_p7) OrElse Not String.IsNullOrEmpty(_p8) OrElse Not String.IsNullOrEmpty(_p9) OrElse Not String.IsNullOrEmpty(_p10) Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Returns one editor per non-empty prompt label in order P1 to P10, and each editor keeps its
    ''' slot name as its Id. For example, if only P1 and P3 are set, the Ids are "P1" and "P3".
    ''' Preset values come from dic, which must not be Nothing because ContainsKey is called on it.
    ''' </summary>
    Public Function AskParameterList(ByVal dic As Dictionary(Of String, String)) As List(Of LookupEditInfo)
        Dim _result As New List(Of LookupEditInfo)
        If Not String.IsNullOrEmpty(P1) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P1", .Description = P1, .LookupCode = LookupP1, .IsMultivalue = P1MultiValue, .RegexPattern = RegexP1}
            ' The upper-case key takes precedence; the lower-case key is tried only when the
            ' upper-case key is absent. With dic {"p2"->"A100"}, editor P2 gets "A100". Under a
            ' case-insensitive dictionary comparer, the first test already finds either spelling.
            If dic.ContainsKey("P1") Then
                _editor.PresetValue = dic("P1")
            ElseIf dic.ContainsKey("p1") Then
                _editor.PresetValue = dic("p1")
            End If

            _result.Add(_editor)

        End If

        If Not String.IsNullOrEmpty(P2) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P2", .Description = P2, .LookupCode = LookupP2, .IsMultivalue = P2MultiValue, .RegexPattern = RegexP2}
            If dic.ContainsKey("P2") Then
                _editor.PresetValue = dic("P2")
            ElseIf dic.ContainsKey("p2") Then
                _editor.PresetValue = dic("p2")
            End If

            _result.Add(_editor)
        End If

        If Not String.IsNullOrEmpty(P3) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P3", .Description = P3, .LookupCode = LookupP3, .IsMultivalue = P3MultiValue, .RegexPattern = RegexP3}
            If dic.ContainsKey("P3") Then
                _editor.PresetValue = dic("P3")
            ElseIf dic.ContainsKey("p3") Then
                _editor.PresetValue = dic("p3")

            End If

            _result.Add(_editor)
        End If

        If Not String.IsNullOrEmpty(P4) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P4", .Description = P4, .LookupCode = LookupP4, .IsMultivalue = P4MultiValue, .RegexPattern = RegexP4}
            If dic.ContainsKey("P4") Then
                _editor.PresetValue = dic("P4")
            ElseIf dic.ContainsKey("p4") Then
                _editor.PresetValue = dic("p4")

            End If
            _result.Add(_editor)
        End If

        If Not String.IsNullOrEmpty(P5) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P5", .Description = P5, .LookupCode = LookupP5, .IsMultivalue = P5MultiValue, .RegexPattern = RegexP5}
            If dic.ContainsKey("P5") Then
                _editor.PresetValue = dic("P5")
            ElseIf dic.ContainsKey("p5") Then
                _editor.PresetValue = dic("p5")

            End If
            _result.Add(_editor)
        End If

        If Not String.IsNullOrEmpty(P6) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P6", .Description = P6, .LookupCode = LookupP6, .IsMultivalue = P6MultiValue, .RegexPattern = RegexP6}
            If dic.ContainsKey("P6") Then
                _editor.PresetValue = dic("P6")
            ElseIf dic.ContainsKey("p6") Then
                _editor.PresetValue = dic("p6")

            End If
            _result.Add(_editor)
        End If
        If Not String.IsNullOrEmpty(P7) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P7", .Description = P7, .LookupCode = LookupP7, .IsMultivalue = P7MultiValue, .RegexPattern = RegexP7}
            If dic.ContainsKey("P7") Then
                _editor.PresetValue = dic("P7")
            ElseIf dic.ContainsKey("p7") Then
                _editor.PresetValue = dic("p7")

            End If
            _result.Add(_editor)

        End If
        If Not String.IsNullOrEmpty(P8) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P8", .Description = P8, .LookupCode = LookupP8, .IsMultivalue = P8MultiValue, .RegexPattern = RegexP8}
            If dic.ContainsKey("P8") Then
                _editor.PresetValue = dic("P8")
            ElseIf dic.ContainsKey("p8") Then
                _editor.PresetValue = dic("p8")

            End If
            _result.Add(_editor)
        End If
        If Not String.IsNullOrEmpty(P9) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P9", .Description = P9, .LookupCode = LookupP9, .IsMultivalue = P9MultiValue, .RegexPattern = RegexP9}
            If dic.ContainsKey("P9") Then
                _editor.PresetValue = dic("P9")

            ElseIf dic.ContainsKey("p9") Then
                _editor.PresetValue = dic("p9")

            End If
            _result.Add(_editor)
        End If

        If Not String.IsNullOrEmpty(P10) Then
            Dim _editor As LookupEditInfo = New LookupEditInfo With {.Id = "P10", .Description = P10, .LookupCode = LookupP10, .IsMultivalue = P10MultiValue, .RegexPattern = RegexP10}
            If dic.ContainsKey("P10") Then
                _editor.PresetValue = dic("P10")

            ElseIf dic.ContainsKey("p10") Then
                _editor.PresetValue = dic("p10")

            End If
            _result.Add(_editor)
        End If

        Return _result

    End Function

    Private _hideComments As String = String.Empty
    Public ReadOnly Property HideComments() As Boolean
        Get
            ' The constructor stores this flag upper-cased, so only "Y" counts as set.
            Return _hideComments.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _showTableHeader As String = String.Empty
    Public ReadOnly Property ShowTableHeader() As Boolean
        Get
            ' Stored upper-cased as well; an absent attribute means no table header.
            Return _showTableHeader.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property


    Private _notes As String = String.Empty
    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property

    Private _validationRange As String = String.Empty
    ''' <summary>
    ''' Trimmed text from the XML blob, returned as stored without parsing.
    ''' </summary>
    Public ReadOnly Property ValidationRange() As String
        Get
            Return _validationRange
        End Get
    End Property

    Private _formRange As String = String.Empty
    Public ReadOnly Property FormRange() As String
        Get
            Return _formRange
        End Get
    End Property

    ''' <summary>
    ''' Each Pn label is paired with LookupPn, RegexPn and PnMultiValue. A non-empty label is what
    ''' turns the whole slot into a prompt in AskParameterList and NeedToAskUser.
    ''' </summary>
    Private _p1 As String = String.Empty
    Public ReadOnly Property P1() As String
        Get
            Return _p1
        End Get
    End Property

    ''' <summary>
    ''' Passed to the prompt editor as its LookupCode; it has no effect when the label is empty.
    ''' </summary>
    Private _lookupP1 As String = String.Empty
    Public ReadOnly Property LookupP1() As String
        Get
            Return _lookupP1
        End Get
    End Property

    ''' <summary>
    ''' Passed unchanged as the editor's RegexPattern, and this class does not compile or test it.
    ''' </summary>
    Private _regexP1 As String = String.Empty
    Public ReadOnly Property RegexP1() As String
        Get
            Return _regexP1
        End Get
    End Property

    Private _p2 As String = String.Empty
    Public ReadOnly Property P2() As String
        Get
            Return _p2
        End Get
    End Property

    Private _lookupP2 As String = String.Empty
    Public ReadOnly Property LookupP2() As String
        Get
            Return _lookupP2
        End Get
    End Property

    Private _regexP2 As String = String.Empty
    Public ReadOnly Property RegexP2() As String
        Get
            Return Me._regexP2
        End Get
    End Property


    Private _p3 As String = String.Empty
    Public ReadOnly Property P3() As String
        Get
            Return _p3
        End Get
    End Property

    Private _lookupP3 As String = String.Empty
    Public ReadOnly Property LookupP3() As String
        Get
            Return Me._lookupP3
        End Get
    End Property

    Private _regexP3 As String = String.Empty
    Public ReadOnly Property RegexP3() As String
        Get
            Return Me._regexP3
        End Get
    End Property

    Private _p4 As String = String.Empty
    Public ReadOnly Property P4() As String
        Get
            Return Me._p4
        End Get
    End Property

    Private _lookupP4 As String = String.Empty
    Public ReadOnly Property LookupP4() As String
        Get
            Return Me._lookupP4
        End Get
    End Property

    Private _regexP4 As String = String.Empty
    Public ReadOnly Property RegexP4() As String
        Get
            Return Me._regexP4
        End Get
    End Property

    Private _p5 As String = String.Empty
    Public ReadOnly Property P5() As String
        Get
            Return Me._p5
        End Get
    End Property

    Private _lookupP5 As String = String.Empty
    Public ReadOnly Property LookupP5() As String
        Get
            Return Me._lookupP5
        End Get
    End Property

    Private _regexP5 As String = String.Empty
    Public ReadOnly Property RegexP5() As String
        Get
            Return Me._regexP5
        End Get
    End Property

    Private _p6 As String = String.Empty
    Public ReadOnly Property P6() As String
        Get
            Return Me._p6
        End Get
    End Property

    Private _lookupP6 As String = String.Empty
    Public ReadOnly Property LookupP6() As String
        Get
            Return Me._lookupP6
        End Get
    End Property

    Private _regexP6 As String = String.Empty
    Public ReadOnly Property RegexP6() As String
        Get
            Return Me._regexP6
        End Get
    End Property

    Private _p7 As String = String.Empty
    Public ReadOnly Property P7() As String
        Get
            Return Me._p7
        End Get
    End Property

    Private _lookupP7 As String = String.Empty
    Public ReadOnly Property LookupP7() As String
        Get
            Return Me._lookupP7
        End Get
    End Property

    Private _regexP7 As String = String.Empty
    Public ReadOnly Property RegexP7() As String
        Get
            Return Me._regexP7
        End Get
    End Property

    Private _p8 As String = String.Empty
    Public ReadOnly Property P8() As String
        Get
            Return Me._p8
        End Get
    End Property

    Private _lookupP8 As String = String.Empty
    Public ReadOnly Property LookupP8() As String
        Get
            Return Me._lookupP8
        End Get
    End Property

    Private _regexP8 As String = String.Empty
    Public ReadOnly Property RegexP8() As String
        Get
            Return Me._regexP8
        End Get
    End Property

    Private _p9 As String = String.Empty
    Public ReadOnly Property P9() As String
        Get
            Return Me._p9
        End Get
    End Property

    Private _lookupP9 As String = String.Empty
    Public ReadOnly Property LookupP9() As String
        Get
            Return Me._lookupP9
        End Get
    End Property

    Private _regexP9 As String = String.Empty
    Public ReadOnly Property RegexP9() As String
        Get
            Return Me._regexP9
        End Get
    End Property

    Private _p10 As String = String.Empty
    Public ReadOnly Property P10() As String
        Get
            Return Me._p10
        End Get
    End Property

    Private _lookupP10 As String = String.Empty
    Public ReadOnly Property LookupP10() As String
        Get
            Return Me._lookupP10
        End Get
    End Property

    Private _regexP10 As String = String.Empty
    Public ReadOnly Property RegexP10() As String
        Get
            Return Me._regexP10
        End Get
    End Property

    ''' <summary>
    ''' Each PnMultiValue is true only for "Y" in any case; all other values, including empty, give
    ''' a single-value prompt.
    ''' </summary>
    Private _p1MultiValue As String = String.Empty
    Public ReadOnly Property P1MultiValue() As Boolean
        Get
            Return Me._p1MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p2MultiValue As String = String.Empty
    Public ReadOnly Property P2MultiValue() As Boolean
        Get
            Return Me._p2MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p3MultiValue As String = String.Empty
    Public ReadOnly Property P3MultiValue() As Boolean
        Get
            Return Me._p3MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p4MultiValue As String = String.Empty
    Public ReadOnly Property P4MultiValue() As Boolean
        Get
            Return Me._p4MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p5MultiValue As String = String.Empty
    Public ReadOnly Property P5MultiValue() As Boolean
        Get
            Return Me._p5MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p6MultiValue As String = String.Empty
    Public ReadOnly Property P6MultiValue() As Boolean
        Get
            Return Me._p6MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p7MultiValue As String = String.Empty
    Public ReadOnly Property P7MultiValue() As Boolean
        Get
            Return Me._p7MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p8MultiValue As String = String.Empty
    Public ReadOnly Property P8MultiValue() As Boolean
        Get
            Return Me._p8MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p9MultiValue As String = String.Empty
    Public ReadOnly Property P9MultiValue() As Boolean
        Get
            Return Me._p9MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private _p10MultiValue As String = String.Empty
    Public ReadOnly Property P10MultiValue() As Boolean
        Get
            Return Me._p10MultiValue.Equals("Y", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' The DocValue and Flag names are trimmed attribute text exposed unchanged. This class applies
    ''' no further rule to them.
    ''' </summary>
    Private _docValue1Name As String = String.Empty
    Public ReadOnly Property DocValue1Name() As String
        Get
            Return Me._docValue1Name
        End Get
    End Property

    Private _flag1Name As String = String.Empty
    Public ReadOnly Property Flag1Name() As String
        Get
            Return Me._flag1Name
        End Get
    End Property

    Private _docValue2Name As String = String.Empty
    Public ReadOnly Property DocValue2Name() As String
        Get
            Return Me._docValue2Name
        End Get
    End Property

    Private _flag2Name As String = String.Empty
    Public ReadOnly Property Flag2Name() As String
        Get
            Return Me._flag2Name
        End Get
    End Property

    Private _docValue3Name As String = String.Empty
    Public ReadOnly Property DocValue3Name() As String
        Get
            Return Me._docValue3Name
        End Get
    End Property

    Private _flag3Name As String = String.Empty
    Public ReadOnly Property Flag3Name() As String
        Get
            Return Me._flag3Name
        End Get
    End Property

    Private _docValue4Name As String = String.Empty
    Public ReadOnly Property DocValue4Name() As String
        Get
            Return Me._docValue4Name
        End Get
    End Property

    Private _flag4Name As String = String.Empty
    Public ReadOnly Property Flag4Name() As String
        Get
            Return Me._flag4Name
        End Get
    End Property

    Private _docValue5Name As String = String.Empty
    Public ReadOnly Property DocValue5Name() As String
        Get
            Return Me._docValue5Name
        End Get
    End Property

    Private _flag5Name As String = String.Empty
    Public ReadOnly Property Flag5Name() As String
        Get
            Return Me._flag5Name
        End Get
    End Property

    ''' <summary>
    ''' The Ref1 to Ref5 values are trimmed XML attributes exposed as they are; nothing in this
    ''' class reads them further.
    ''' </summary>
    Private _ref1 As String = String.Empty
    Public ReadOnly Property Ref1() As String
        Get
            Return Me._ref1
        End Get
    End Property

    Private _ref2 As String = String.Empty
    Public ReadOnly Property Ref2() As String
        Get
            Return Me._ref2
        End Get
    End Property

    Private _ref3 As String = String.Empty
    Public ReadOnly Property Ref3() As String
        Get
            Return Me._ref3
        End Get
    End Property

    Private _ref4 As String = String.Empty
    Public ReadOnly Property Ref4() As String
        Get
            Return Me._ref4
        End Get
    End Property

    Private _ref5 As String = String.Empty
    Public ReadOnly Property Ref5() As String
        Get
            Return Me._ref5
        End Get
    End Property


    ''' <summary>
    ''' Wraps the private reader constructor. The reader must already be positioned on a row
    ''' containing the columns that constructor reads.
    ''' </summary>
    Friend Shared Function GetPBFInfo(ByVal dr As SafeDataReader) As PBFInfo
        Return New PBFInfo(dr)
    End Function

    ''' <summary>
    ''' Sets only the code, so every other setting keeps its empty default. The result has no
    ''' prompts, an empty parent (a root), and spread format with spread rendering.
    ''' </summary>
    Friend Shared Function EmptyPBFInfo(Optional ByVal pPbfCode As String = "") As PBFInfo
        Dim _result As New PBFInfo
        With _result
            ._pbfCode = pPbfCode
        End With
        Return _result
    End Function

    ''' <summary>
    ''' Derives a form entry from a class id. For example, "velvatix.BO.Sales.Order" gives code
    ''' "Sales_Order", group "Sales", and the full id as the permission. Render method and format
    ''' are both "O", making it an object form on layout v35. An id without the prefix is used
    ''' whole: "Other.Thing" gives "Other_Thing".
    ''' </summary>
    Friend Shared Function EmptyPBFInfo_ForBO(ByVal boID As String) As PBFInfo

        Dim _result As New PBFInfo
        With _result
            ._objectClassID = boID
            ' The leading namespace prefix and its trailing dot are removed, ignoring case.
            ._pbfCode = Regex.Replace(boID, "^velvatix\.bo\.", String.Empty, RegexOptions.IgnoreCase)
            ' The group must be taken before the dots are replaced on the next line. Afterwards
            ' the pattern would match the whole code, and an id with no dot would yield the whole
            ' code as its group.
            ._formGroup = Regex.Match(._pbfCode, "^[^\.]+").Value
            ._pbfCode = ._pbfCode.Replace(".", "_")
            ._permissionId = boID

            ' The description comes from the resource proxy for boID.Leaf rather than from a
            ' database column.
            ._descriptn = SatResourceProxy.ResStr(boID.Leaf)
            ._renderMethod = "O"
            ._formFormat = "O"
        End With
        Return _result

    End Function


    ''' <summary>
    ''' Plain columns are trimmed at the end only. The settings are taken from attributes of the
    ''' root element of the decompressed PBF_DATA XML, each attribute named like its field.
    ''' </summary>
    Private Sub New(ByVal dr As SafeDataReader)
        _pbfCode = dr.GetString("PBF_CODE").TrimEnd
        _descriptn = dr.GetString("DESCRIPTN").TrimEnd
        _pbfType = dr.GetString("PBF_TYPE").TrimEnd
        _dag = dr.GetString("DAG").TrimEnd
        _permissionId = dr.GetString("PERMISSION_ID").TrimEnd
        _context = dr.GetString("CONTEXT").TrimEnd
        'Parse _pbfData for the form settings
        Try
            ' If decompression or parsing throws, the Catch below swallows it and every
            ' XML-derived setting keeps String.Empty. A failure part way through keeps the fields
            ' already assigned.
            Dim _rawPbfData As String = Compressor.Decompress(dr.GetString("PBF_DATA").TrimEnd)
            Dim _pbfinfo As XElement = XElement.Parse(_rawPbfData)
            ' The VB attribute axis returns Nothing for a missing attribute, and DNz is given
            ' String.Empty as the value to use in that case.
            _formGroup = StrUtilities.DNz(_pbfinfo.@_formGroup, String.Empty)
            _visibleSheets = StrUtilities.DNz(_pbfinfo.@_visibleSheets, String.Empty)
            _formFormat = StrUtilities.DNz(_pbfinfo.@_formFormat, String.Empty)
            _functionTree = StrUtilities.DNz(_pbfinfo.@_functionTree, String.Empty)
            _notes = StrUtilities.DNz(_pbfinfo.@_notes, String.Empty).Trim
            _p1 = StrUtilities.DNz(_pbfinfo.@_p1, String.Empty).Trim
            _lookupP1 = StrUtilities.DNz(_pbfinfo.@_lookupP1, String.Empty).Trim
            _regexP1 = StrUtilities.DNz(_pbfinfo.@_regexP1, String.Empty).Trim

            _p2 = StrUtilities.DNz(_pbfinfo.@_p2, String.Empty).Trim
            _lookupP2 = StrUtilities.DNz(_pbfinfo.@_lookupP2, String.Empty).Trim
            _regexP2 = StrUtilities.DNz(_pbfinfo.@_regexP2, String.Empty).Trim

            _p3 = StrUtilities.DNz(_pbfinfo.@_p3, String.Empty).Trim
            _lookupP3 = StrUtilities.DNz(_pbfinfo.@_lookupP3, String.Empty).Trim
            _regexP3 = StrUtilities.DNz(_pbfinfo.@_regexP3, String.Empty).Trim


            _p4 = StrUtilities.DNz(_pbfinfo.@_p4, String.Empty).Trim
            _lookupP4 = StrUtilities.DNz(_pbfinfo.@_lookupP4, String.Empty).Trim
            _regexP4 = StrUtilities.DNz(_pbfinfo.@_regexP4, String.Empty).Trim

            _p5 = StrUtilities.DNz(_pbfinfo.@_p5, String.Empty).Trim
            _lookupP5 = StrUtilities.DNz(_pbfinfo.@_lookupP5, String.Empty).Trim
            _regexP5 = StrUtilities.DNz(_pbfinfo.@_regexP5, String.Empty).Trim

            _p6 = StrUtilities.DNz(_pbfinfo.@_p6, String.Empty).Trim
            _lookupP6 = StrUtilities.DNz(_pbfinfo.@_lookupP6, String.Empty).Trim
            _regexP6 = StrUtilities.DNz(_pbfinfo.@_regexP6, String.Empty).Trim

            _p7 = StrUtilities.DNz(_pbfinfo.@_p7, String.Empty).Trim
            _lookupP7 = StrUtilities.DNz(_pbfinfo.@_lookupP7, String.Empty).Trim
            _regexP7 = StrUtilities.DNz(_pbfinfo.@_regexP7, String.Empty).Trim


            _p8 = StrUtilities.DNz(_pbfinfo.@_p8, String.Empty).Trim
            _lookupP8 = StrUtilities.DNz(_pbfinfo.@_lookupP8, String.Empty).Trim
            _regexP8 = StrUtilities.DNz(_pbfinfo.@_regexP8, String.Empty).Trim

            _p9 = StrUtilities.DNz(_pbfinfo.@_p9, String.Empty).Trim
            _lookupP9 = StrUtilities.DNz(_pbfinfo.@_lookupP9, String.Empty).Trim
            _regexP9 = StrUtilities.DNz(_pbfinfo.@_regexP9, String.Empty).Trim

            _p10 = StrUtilities.DNz(_pbfinfo.@_p10, String.Empty).Trim
            _lookupP10 = StrUtilities.DNz(_pbfinfo.@_lookupP10, String.Empty).Trim
            _regexP10 = StrUtilities.DNz(_pbfinfo.@_regexP10, String.Empty).Trim


            _p1MultiValue = StrUtilities.DNz(_pbfinfo.@_p1MultiValue, String.Empty).Trim

            _p2MultiValue = StrUtilities.DNz(_pbfinfo.@_p2MultiValue, String.Empty).Trim
            _p3MultiValue = StrUtilities.DNz(_pbfinfo.@_p3MultiValue, String.Empty).Trim
            _p4MultiValue = StrUtilities.DNz(_pbfinfo.@_p4MultiValue, String.Empty).Trim
            _p5MultiValue = StrUtilities.DNz(_pbfinfo.@_p5MultiValue, String.Empty).Trim
            _p6MultiValue = StrUtilities.DNz(_pbfinfo.@_p6MultiValue, String.Empty).Trim
            _p7MultiValue = StrUtilities.DNz(_pbfinfo.@_p7MultiValue, String.Empty).Trim
            _p8MultiValue = StrUtilities.DNz(_pbfinfo.@_p8MultiValue, String.Empty).Trim
            _p9MultiValue = StrUtilities.DNz(_pbfinfo.@_p9MultiValue, String.Empty).Trim
            _p10MultiValue = StrUtilities.DNz(_pbfinfo.@_p10MultiValue, String.Empty).Trim


            _docValue1Name = StrUtilities.DNz(_pbfinfo.@_docValue1Name, String.Empty).Trim
            _flag1Name = StrUtilities.DNz(_pbfinfo.@_flag1Name, String.Empty).Trim

            _docValue2Name = StrUtilities.DNz(_pbfinfo.@_docValue2Name, String.Empty).Trim
            _flag2Name = StrUtilities.DNz(_pbfinfo.@_flag2Name, String.Empty).Trim

            _docValue3Name = StrUtilities.DNz(_pbfinfo.@_docValue3Name, String.Empty).Trim
            _flag3Name = StrUtilities.DNz(_pbfinfo.@_flag3Name, String.Empty).Trim

            _docValue4Name = StrUtilities.DNz(_pbfinfo.@_docValue4Name, String.Empty).Trim
            _flag4Name = StrUtilities.DNz(_pbfinfo.@_flag4Name, String.Empty).Trim

            _docValue5Name = StrUtilities.DNz(_pbfinfo.@_docValue5Name, String.Empty).Trim
            _flag5Name = StrUtilities.DNz(_pbfinfo.@_flag5Name, String.Empty).Trim

            _ref1 = StrUtilities.DNz(_pbfinfo.@_ref1, String.Empty).Trim
            _ref2 = StrUtilities.DNz(_pbfinfo.@_ref2, String.Empty).Trim
            _ref3 = StrUtilities.DNz(_pbfinfo.@_ref3, String.Empty).Trim
            _ref4 = StrUtilities.DNz(_pbfinfo.@_ref4, String.Empty).Trim
            _ref5 = StrUtilities.DNz(_pbfinfo.@_ref5, String.Empty).Trim


            ' These two flags are upper-cased, unlike _hideSaveButton, although their property
            ' checks ignore case anyway.
            _hideComments = StrUtilities.DNz(_pbfinfo.@_hideComments, String.Empty).Trim.ToUpper
            _showTableHeader = StrUtilities.DNz(_pbfinfo.@_showTableHeader, String.Empty).Trim.ToUpper


            ' Upper-casing lets a stored "w" match IsWorkSheetForm, while the "4" tested by
            ' FormLayoutVersion is unchanged.
            _renderMethod = StrUtilities.DNz(_pbfinfo.@_renderMethod, String.Empty).Trim.ToUpper
            _validationRange = StrUtilities.DNz(_pbfinfo.@_validationRange, String.Empty).Trim
            _formRange = StrUtilities.DNz(_pbfinfo.@_formRange, String.Empty).Trim


            _saveAction1 = StrUtilities.DNz(_pbfinfo.@_saveAction1, String.Empty).Trim
            _saveAction2 = StrUtilities.DNz(_pbfinfo.@_saveAction2, String.Empty).Trim
            _saveAction3 = StrUtilities.DNz(_pbfinfo.@_saveAction3, String.Empty).Trim
            _saveAction4 = StrUtilities.DNz(_pbfinfo.@_saveAction4, String.Empty).Trim
            _saveAction5 = StrUtilities.DNz(_pbfinfo.@_saveAction5, String.Empty).Trim
            ' This flag is only trimmed, not upper-cased; HideSaveButton compares it ignoring
            ' case, so a stored "y" also hides the button.
            _hideSaveButton = StrUtilities.DNz(_pbfinfo.@_hideSaveButton, String.Empty).Trim


        Catch ex As Exception

        End Try

        ' These audit columns are read after the Try block, so they load even when the XML
        ' settings fail. The integer values are handed to SmartDate and SmartTime as text.
        _updated.Text = CStr(dr.GetInt32("UPDATED"))
        _updateTime.Text = CStr(dr.GetInt32("UPDATE_TIME"))
        _updatedBy = dr.GetString("UPDATED_BY").TrimEnd
    End Sub

    ''' <summary>
    ''' Used only by the Empty factories, which then set the few fields they need.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Nothing until HasChildren is first read. After that the answer is kept for this instance's
    ''' lifetime and is not recomputed when the list changes.
    ''' </summary>
    Private _hasChildren As System.Nullable(Of Boolean)
    Public ReadOnly Property HasChildren() As Boolean Implements velvatix.Helper.ITreeNode(Of PBFInfo).HasChildren
        Get
            If Not _hasChildren.HasValue Then
                ' A child is any form whose ParentPbfCode equals this code exactly, with ordinal,
                ' case-sensitive matching and no trimming. The query runs against the full shared
                ' list.
                Dim _myChildren As IEnumerable(Of PBFInfo) = From _eq As PBFInfo In PBFInfoList.GetPBFInfoList Where _eq.ParentPbfCode.Equals(Me._pbfCode)
                _hasChildren = (_myChildren.Count > 0)
            End If
            Return _hasChildren
        End Get
    End Property

    Public ReadOnly Property IsRoot() As Boolean Implements velvatix.Helper.ITreeNode(Of PBFInfo).IsRoot
        Get
            ' An empty parent code makes this form a top-level node.
            Return String.IsNullOrEmpty(ParentPbfCode)
        End Get
    End Property

    Public Function MyChildren() As List(Of PBFInfo) Implements velvatix.Helper.ITreeNode(Of PBFInfo).MyChildren
        ' Unlike HasChildren, this query runs anew on every call, so it reflects the current
        ' shared list.
        Dim _mychildren As IEnumerable(Of PBFInfo) = From _eq As PBFInfo In PBFInfoList.GetPBFInfoList Where _eq.ParentPbfCode.Equals(Me._pbfCode)
        Return _mychildren.ToList
    End Function


    Public ReadOnly Property Text As String Implements velvatix.Helper.ITreeNode(Of PBFInfo).Text
        Get
            ' The tree label is the description, the same value exposed as Descriptn.
            Return Me._descriptn
        End Get
    End Property

    Public ReadOnly Property ToolTips As String Implements velvatix.Helper.ITreeNode(Of PBFInfo).ToolTips
        Get
            ' Gives, for example, "FORM:INV" for code "INV".
            Return String.Format("FORM:{0}", PbfCode)
        End Get
    End Property

    ''' <summary>
    ''' Returns this form followed by its subtree in depth-first, list order. For example, A with
    ''' children B and C, where B has child D, gives [A, B, D, C]. Parent codes must not form a
    ''' cycle, including a form naming itself as parent, because the recursion keeps no visited set.
    ''' </summary>
    Friend Function GetMyDecendants() As List(Of PBFInfo)
        Dim _result As New List(Of PBFInfo)
        _result.Add(Me)
        For Each _child As PBFInfo In PBFInfoList.GetPBFInfoList
            ' The VB = operator follows Option Compare. HasChildren and MyChildren use
            ' String.Equals instead, which is always ordinal.
            If _child.ParentPbfCode = PbfCode Then
                For Each _subChild As PBFInfo In _child.GetMyDecendants
                    _result.Add(_subChild)
                Next
            End If
        Next
        Return _result
    End Function

    ''' <summary>
    ''' Template-based forms read single-cell names from the Excel template; other forms get an
    ''' empty list. The list created first is always replaced.
    ''' </summary>
    Public Function GetTemplateVariables() As List(Of SimpleInfo)
        Dim _result As New List(Of SimpleInfo)
        If Me.IsTemplateBased Then
            _result = Me.ReadExternalTemplateVariables(Me.ReportTemplate)
        Else
            _result = Me.ReadBuilInTemplateVariables()
        End If
        Return _result


    End Function

    Private Function ReadExternalTemplateVariables(ByVal _template As String) As List(Of SimpleInfo)
        ' Called before the template name is resolved, so the reader below is given a template
        ' built from the stored code.
        FlexelReporter.BuildDummyTemplateIfNotExists(_template)
        Dim _templateName As String = FlexcelRepository.GetTemplateName(_template)
        Dim _excelReader As New ExcelReader(_templateName)
        ' Set before reading, so GetNameInfos_SingleCell runs with this reader's formula burn-down
        ' switched off.
        _excelReader._burnDownFormula = False
        Return _excelReader.GetNameInfos_SingleCell()
    End Function

    Private Function ReadBuilInTemplateVariables() As List(Of SimpleInfo)
        Return New List(Of SimpleInfo)
    End Function

    ''' <summary>
    ''' Mirrors GetTemplateVariables but returns all name infos rather than only single-cell names.
    ''' </summary>
    Public Function GetTemplateRange() As List(Of SimpleInfo)
        Dim _result As New List(Of SimpleInfo)
        If Me.IsTemplateBased Then
            _result = Me.ReadExternalTemplateRange(Me.ReportTemplate)
        Else
            _result = Me.ReadBuilInTemplateRange()
        End If
        Return _result

    End Function

    Private Function ReadExternalTemplateRange(ByVal _template As String) As List(Of SimpleInfo)
        FlexelReporter.BuildDummyTemplateIfNotExists(_template)
        Dim _templateName As String = FlexcelRepository.GetTemplateName(_template)
        Dim _excelReader As New ExcelReader(_templateName)
        ' The formula switch is left at the reader's default here, unlike the single-cell variant.
        Return _excelReader.GetNameInfos()
    End Function

    Private Function ReadBuilInTemplateRange() As List(Of SimpleInfo)
        Return New List(Of SimpleInfo)
    End Function

    ''' <summary>
    ''' Any active workflow definition for this form replaces the toolbar with four fixed entries,
    ''' ignoring both the form actions and VisibleIn. Otherwise each form action except Refresh
    ''' becomes "act_" plus its code.
    ''' </summary>
    Public Function GetMyActions(ByVal VisibleIn As String) As String()
        Dim _toolbars As New List(Of String)

        'put some custom workflow actions   
        Dim _workHistoryList = From _wf As velvatix.BO.WF.WHDInfo In velvatix.BO.WF.WHDInfoList.GetWHDInfoList Order By _wf.Description Where _wf.PbfCode = Me._pbfCode AndAlso Not _wf.IsSuspended
        If _workHistoryList.Count > 0 Then
            _toolbars.Add("Seperator")
            _toolbars.Add("Attach")
            _toolbars.Add("Submit")
            _toolbars.Add("Workflow")
        Else

            For Each _action As PFAInfo In PFAInfoList.GetPFAInfoListByFormId(_pbfCode)

                If _action.ActionCode = "Refresh" Then Continue For

                ' An empty filter admits every action, and an action with an empty VisibleIn shows
                ' everywhere. With VisibleIn "Grid", actions marked "Grid" or "" are kept and an
                ' action marked "Card" is skipped.
                If Not VisibleIn = String.Empty Then
                    If (Not _action.VisibleIn = VisibleIn) AndAlso (Not _action.VisibleIn = String.Empty) Then Continue For
                End If

                _toolbars.Add("act_" & _action.ActionCode)

            Next
        End If
        Return _toolbars.ToArray
    End Function

    Public Property URLCommand As String Implements INavigatorItem.URLCommand

        Get
            ' Builds the navigator link from the form code, for example "form?id=INV&v45=1". The
            ' code is inserted as is.
            Return String.Format("form?id={0}&v45=1", _pbfCode)
        End Get
        Set(value As String)

        End Set
    End Property

    Public Function GetLayoutCode() As String
        ' The prefix depends on the worksheet flag, followed by the form code and template code
        ' with no separator. Code "INV" with template "T1" gives "form_INVT1", or "wsh_INVT1" when
        ' the render method is "W".
        If Me.IsWorkSheetForm Then
            Return String.Format("wsh_{0}{1}", Me._pbfCode, Me.ReportTemplate)
        Else
            Return String.Format("form_{0}{1}", Me._pbfCode, Me.ReportTemplate)
        End If
    End Function



End Class
