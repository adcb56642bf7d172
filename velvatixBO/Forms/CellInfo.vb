' Models one spreadsheet cell as it is shown and edited on a form: where it sits, its raw value
' and display text, its formulas, its FlexCel format, the control it becomes, its note-driven
' commands and lookups, and its data-validation rules. Instances come only from the two
' GetCellInfo factories, one built from sheet coordinates and one from a reflected property. The
' Value setter runs input through Parse according to _cellDataType and marks the cell dirty when
' the stored value changes. ControlType derives the control kind on demand from the notes, the
' edit flags and the lock state, caches it in _controlType, and the Locked setter clears that
' cache. CheckCellValidation picks a per-type checker that evaluates the validation formulas
' through an XlsFile and records the failure text that IsValid reads.
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports velvatix.Helper

Namespace Forms
Public Class CellInfo
    Inherits ExcelUIInfo
    ''' <summary>
    ''' Only the MappedToField setter sets this, and it never resets it, so a later assignment of a
    ''' plain name leaves a cell already marked as a driver still marked.
    ''' </summary>
    Private _isDriverField As Boolean
    Public ReadOnly Property IsDriverField() As Boolean
        Get
            Return _isDriverField
        End Get
    End Property

    Private _mapedToField As String = String.Empty
    ''' <summary>
    ''' The setter strips at most one prefix per stage, in the order d, then f/fn/fd, then i, with
    ''' optional digits before the double underscore. For example "d2__f__Amount" loses "d2__" and
    ''' then "f__", giving "Amount", and is flagged as a driver. "f__d__X" only loses "f__" and
    ''' stays "d__X", because the d stage has already run.
    ''' </summary>
    Public Property MappedToField() As String
        Get
            Return _mapedToField
        End Get
        Set(ByVal value As String)
            ' A null becomes an empty string here, so the regex calls below never receive Nothing.
            value = Nz(value, String.Empty)
            _mapedToField = System.Text.RegularExpressions.Regex.Replace(value, "^d__|^d[0-9]*__", String.Empty)
            _mapedToField = System.Text.RegularExpressions.Regex.Replace(_mapedToField, "^f__|^fn__|^fd__|^f[0-9]*__|^fn[0-9]*__|^fd[0-9]*__", String.Empty)
            _mapedToField = System.Text.RegularExpressions.Regex.Replace(_mapedToField, "^i__|^i[0-9]*__", String.Empty)
            ' The driver test looks at the original value, not the stripped one, so only a leading
            ' d prefix counts.
            If value.MatchesRegExp("^d__|^d[0-9]*__", True) Then
                _isDriverField = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The constructor is private, so cells can only be created through the GetCellInfo factories,
    ''' which fill the position and read-only fields that have no setters.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Leaves _cellDataType at Text and the control kind at NA, so ControlType later resolves the
    ''' control from the notes, the lock state and the read-only flag.
    ''' </summary>
    Public Shared Function GetCellInfo(pSheet As Integer, pRow As Integer, pCol As Integer, ReadonlyMode As Boolean) As CellInfo
        Dim o As New CellInfo
        o._sheet = pSheet
        o._col = pCol
        o._row = pRow
        o._isReadonly = ReadonlyMode
        ' NA is the "not yet resolved" marker that ControlType tests before deriving a kind.
        o._controlType = CtrlType.NA
        Return o
    End Function
    ''' <summary>
    ''' Places a reflected property in row 1 of sheet 1 at column idx. The name goes straight into
    ''' _mapedToField and bypasses the MappedToField setter, so no prefix is stripped and the driver
    ''' flag stays False.
    ''' </summary>
    Public Shared Function GetCellInfo(idx As Integer, prop As System.Reflection.PropertyInfo, pValue As Object) As CellInfo
        Dim o As New CellInfo
        o._sheet = 1
        o._col = idx
        o._row = 1
        o.Name = prop.Name
        o._mapedToField = prop.Name
        ' A property with a getter and no setter becomes read-only.
        o._isReadonly = prop.CanRead AndAlso Not prop.CanWrite
        o._controlType = CtrlType.TextBox
        o._value = pValue
        ' At this point _cellDataType still holds its Text default, so Value returns CStr of the
        ' raw value; the display text is captured before the Select below picks the real data
        ' type.
        o._text = o.Value

        ' The match is on full type names, so types not listed (for example Int16, Single or a
        ' Nullable wrapper such as Nullable(Of Decimal)) fall to Text. A Boolean keeps Text data
        ' but becomes a check box.
        Select Case prop.PropertyType.ToString
            Case GetType(Boolean).ToString
                o._cellDataType = CellDataType.Text
                o._controlType = CtrlType.CheckBox
            Case GetType(SmartPeriod).ToString
                o._cellDataType = CellDataType.SPeriod
            Case GetType(SmartDate).ToString
                o._cellDataType = CellDataType.SDate
            Case GetType(DateTime).ToString
                o._cellDataType = CellDataType.Date
            Case GetType(SmartFloat).ToString, GetType(Decimal).ToString, GetType(Double).ToString, GetType(Int32).ToString, GetType(Int64).ToString
                o._cellDataType = CellDataType.Number
            Case Else
                o._cellDataType = CellDataType.Text

        End Select
        Return o
    End Function
    Private _isReadonly As Boolean
    Public ReadOnly Property IsReadonly As Boolean
        Get
            Return _isReadonly
        End Get
    End Property
    ''' <summary>
    ''' Defaults to True. ControlType reads it to choose between the editable variants (Combo, Memo,
    ''' TextBox) and the read-only fallbacks.
    ''' </summary>
    Private _editableV45 As Boolean = True
    Public Property EditableV45 As Boolean
        Get
            Return _editableV45
        End Get
        Set(value As Boolean)
            _editableV45 = value
        End Set
    End Property
    ''' <summary>
    ''' Set only by the Value setter when a parsed value differs from the stored one; nothing in
    ''' this class clears it.
    ''' </summary>
    Private _isDirty As Boolean
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
    End Property

    ''' <summary>
    ''' Raw cell content. For date-like cells it may be a Double date serial, which the Value getter
    ''' renders. Because it is Friend, code in the same assembly can assign it without setting
    ''' _isDirty.
    ''' </summary>
    Friend _value As Object

    Public Property Value() As String
        Get
            ' For SDate, SPeriod and STime, a Double is read as an OLE Automation date serial
            ' before formatting. For example, an STime holding 0.5 (noon) yields "120000". Any
            ' other stored type is returned as its string form.
            Select Case _cellDataType
                Case CellDataType.SDate
                    If TypeOf _value Is Double Then
                        Return Date.FromOADate(_value).ToSunDate
                    Else
                        Return CStr(_value)
                    End If
                Case CellDataType.SPeriod
                    If TypeOf _value Is Double Then
                        Return Date.FromOADate(_value).ToSunPeriod
                    Else
                        Return CStr(_value)
                    End If
                Case CellDataType.STime
                    If TypeOf _value Is Double Then
                        Return String.Format("{0:HHmmss}", Date.FromOADate(_value))
                    Else
                        Return CStr(_value)
                    End If
                Case Else
                    Return CStr(_value)
            End Select
        End Get

        Set(ByVal value As String)

            ' Only the Date branch of Parse returns a Date. When the cell already holds a Double
            ' serial, the new date is compared and stored as a serial, so the cell keeps a numeric
            ' value; an equal serial leaves the cell unchanged and not dirty.
            Dim result = Parse(value)
            If TypeOf result Is Date AndAlso TypeOf _value Is Double Then
                Dim rdate = CDate(result)
                Dim dbvalue = rdate.ToOADate
                If dbvalue.Equals(_value) = False Then
                    _value = result.ToOADate
                    ' Text is refreshed only on this serial path; the other branch updates the
                    ' value but leaves _text as it was.
                    _text = result.ToString
                    _isDirty = True
                End If
            Else
                ' Equals compares boxed values and their types, so a stored Integer 5 against a
                ' parsed Double 5.0 counts as a change and marks the cell dirty.
                If result.Equals(_value) = False Then
                    _value = result
                    _isDirty = True
                End If
            End If

        End Set
    End Property
    ''' <summary>
    ''' Returns the raw stored object, unlike Value, which returns a formatted string.
    ''' </summary>
    Public Function CellValue() As Object
        Return _value
    End Function
    ''' <summary>
    ''' Converts typed text into the object the cell stores, according to _cellDataType. Text
    ''' starting with an apostrophe or an equals sign skips type parsing: "'0123" becomes the string
    ''' "0123", and "=A1" stays "=A1". Any exception is logged and the raw text is returned, so bad
    ''' input is stored as text rather than rejected; rejection is left to CheckCellValidation.
    ''' </summary>
    Public Function Parse(text As String) As Object
        Try
            If text.MatchesRegExp("^\'|^\=", True) Then
                Return System.Text.RegularExpressions.Regex.Replace(text, "^'", String.Empty)
            End If

            Select Case _cellDataType
                Case CellDataType.Text
                    Return text
                Case CellDataType.Number
                    Dim f As SmartFloat = SmartFloat.Parse(text)
                    ' A SmartFloat is reduced to a plain Double, so Number cells store Doubles.
                    Return Convert.ToDouble(f.Float)
                Case CellDataType.SPeriod
                    ' SPeriod, SDate and STime all return strings, not numbers. An input that
                    ' parses to empty returns an empty string. Otherwise the value is formatted
                    ' with the cell's format string if one is set, or with the type's own Text.
                    Dim SPeriodValue As SmartPeriod = SmartPeriod.StringToPeriod(text)
                    If SPeriodValue.IsEmpty() Then
                        Return String.Empty
                    End If
                    If Not _format Is Nothing AndAlso Not String.IsNullOrEmpty(_format.Format) Then
                        Return SPeriodValue.ToString(_format.Format)
                    Else
                        Return SPeriodValue.Text
                    End If

                Case CellDataType.SDate
                    Dim SDateValue As SmartDate = SmartDate.Parse(text)
                    If SDateValue.IsEmpty Then
                        Return String.Empty
                    End If
                    If Not _format Is Nothing AndAlso Not String.IsNullOrEmpty(_format.Format) Then
                        Return SDateValue.ToString(_format.Format)
                    Else
                        Return SDateValue.Text
                    End If
                Case CellDataType.STime
                    Dim value As SmartTime = SmartTime.Parse(text)
                    If value.IsEmpty Then
                        Return String.Empty
                    End If
                    If Not _format Is Nothing AndAlso Not String.IsNullOrEmpty(_format.Format) Then
                        Return value.ToString(_format.Format)
                    Else
                        Return value.Text
                    End If
                Case CellDataType.Date
                    ' DateTime.Parse uses the current culture, and a failure here falls into the
                    ' Catch, which returns the raw text.
                    Return DateTime.Parse(text)
                Case Else
                    ' Covers data types without their own case: a number-like input is stored as a
                    ' Double, anything else as text.
                    Dim f As Double
                    If Double.TryParse(text, f) Then
                        Return f
                    Else
                        Return text
                    End If
            End Select
        Catch ex As Exception
            TextLogger.Log(ex)
            Return text
        End Try


    End Function


    Private _text As String = String.Empty
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' Null and empty both become String.Empty, so Text never returns Nothing.
            _text = If(String.IsNullOrEmpty(value), String.Empty, value)
        End Set
    End Property
    Private _formula As String
    Public Property Formula As String
        Get
            If String.IsNullOrEmpty(_formula) Then
                Return String.Empty
            End If
            ' Removes a fixed function-namespace prefix, ignoring case, so callers see short
            ' function names. The dots in the pattern are unescaped and match any character.
            Return System.Text.RegularExpressions.Regex.Replace(_formula, "SoldeLio.Functions.", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        End Get
        Set(value As String)
            _formula = value
        End Set
    End Property
    Private _templateFormula As String
    ''' <summary>
    ''' Falls back to the cleaned Formula when no template formula is set. The setter keeps the
    ''' first non-empty value: once _templateFormula holds text, later assignments are ignored, but
    ''' assigning an empty value leaves the slot open.
    ''' </summary>
    Public Property TemplateFormula As String
        Get
            If Not String.IsNullOrEmpty(_templateFormula) Then
                Return System.Text.RegularExpressions.Regex.Replace(_templateFormula, "SoldeLio.Functions.", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ElseIf Not String.IsNullOrEmpty(_formula) Then
                Return System.Text.RegularExpressions.Regex.Replace(_formula, "SoldeLio.Functions.", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            End If


            Return String.Empty
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(_templateFormula) Then
                _templateFormula = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Public and defaults to Text. Parse, the Value getter, the alignment helpers and the
    ''' validation dispatch all branch on it.
    ''' </summary>
    Public _cellDataType As CellDataType = CellDataType.Text
    ''' <summary>
    ''' The kind is derived only while _controlType is NA, and the result is cached there. Later
    ''' changes to the notes or to EditableV45 have no effect until the Locked setter resets the
    ''' cache. The note keywords are tested in a fixed order and the first match wins, so a note
    ''' containing both "combo=" and "button=" yields Combo. Each keyword is accepted either as
    ''' "name=" anywhere in the note or as the scheme prefix followed by that name.
    ''' </summary>
    Public Overloads Overrides Function ControlType() As CtrlType
        If _controlType = CtrlType.NA AndAlso Not String.IsNullOrEmpty(_notes) Then
            If _notes.MatchesRegExp("combo\=|^lanletec\:\/\/combo", True) Then
                ' A combo stays a Combo unless EditableV45 is off and the cell is read-only, in
                ' which case it shows as a Label.
                If EditableV45 Then
                    _controlType = CtrlType.Combo
                ElseIf IsReadonly Then
                    _controlType = CtrlType.Label
                Else
                    _controlType = CtrlType.Combo
                End If
            ElseIf _notes.MatchesRegExp("button\=|^lanletec\:\/\/button", True) Then
                _controlType = CtrlType.Button
            ElseIf _notes.MatchesRegExp("checkbox\=|^lanletec\:\/\/checkbox", True) Then
                _controlType = CtrlType.CheckBox
            ElseIf _notes.MatchesRegExp("progress\=|^lanletec\:\/\/progress", True) Then
                _controlType = CtrlType.Progress
            ElseIf _notes.MatchesRegExp("picture\=|^lanletec\:\/\/picture", True) Then
                _controlType = CtrlType.Picture
            ElseIf _notes.MatchesRegExp("multioption\=|^lanletec\:\/\/multioption", True) Then
                _controlType = CtrlType.Radio
            ElseIf _notes.MatchesRegExp("link\=|^lanletec\:\/\/link", True) Then
                _controlType = CtrlType.LinkLabel
            ElseIf _notes.MatchesRegExp("label\=|^lanletec\:\/\/label", True) Then
                _controlType = CtrlType.SystemLabel
            ElseIf _notes.MatchesRegExp("memo\=|^lanletec\:\/\/memo", True) Then
                If EditableV45 Then
                    _controlType = CtrlType.Memo
                Else
                    _controlType = CtrlType.TextBox
                End If

            ElseIf _notes.MatchesRegExp("textbox\=|^lanletec\:\/\/textbox", True) Then
                ' With EditableV45 on, the cell is always a TextBox. With it off, a read-only cell
                ' becomes a Label, an unlocked cell a TextBox, and a locked cell a
                ' TextBoxReadonly.
                If EditableV45 Then
                    _controlType = CtrlType.TextBox
                Else
                    If IsReadonly Then
                        _controlType = CtrlType.Label
                    ElseIf Not Me.Locked Then
                        _controlType = CtrlType.TextBox
                    Else
                        _controlType = CtrlType.TextBoxReadonly
                    End If
                End If
            ElseIf _notes.MatchesRegExp("^lanletec\:\/\/lookup|lanletec\:\/\/lookupset|lanletec\:\/\/search", True) Then
                If _isReadonly Then
                    _controlType = CtrlType.Label
                Else
                    _controlType = CtrlType.QueryLink
                End If
            End If
        End If

        ' Fallback when no keyword matched or the note is empty. Format returns an unlocked
        ' standard format when none is assigned, so an unformatted cell that is not read-only
        ' becomes a TextBox.
        If _controlType = CtrlType.NA Then
            If Not Me.Locked AndAlso Not IsReadonly Then
                _controlType = CtrlType.TextBox
            ElseIf Me.Format.Hidden Then
                _controlType = CtrlType.SystemLabel
            Else
                _controlType = CtrlType.Label
            End If
        End If
        ' Runs on every call, even when the kind was already cached. A hidden format switches the
        ' cell to the system theme, which makes BorderColor return an empty color.
        If Format.Hidden Then
            _useSystemTheme = True
        End If
        Return _controlType
    End Function

    Public ReadOnly Property CellAddress() As String
        Get
            ' A1-style address from FlexCel's column encoder. For example, column 3 and row 5 give
            ' "C5".
            Return TCellAddress.EncodeColumn(_col) & _row
        End Get
    End Property
    Public ReadOnly Property CellCoordinate() As String
        Get
            ' Gives, for example, "S1_R5_C3" for sheet 1, row 5, column 3. ToString uses the same
            ' pattern with Name appended.
            Return String.Format("S{0}_R{1}_C{2}", _sheet, _row, _col)
        End Get
    End Property
    ''' <summary>
    ''' Assigned only by the factories and exposed read-only, so a cell's position is fixed once it
    ''' is created.
    ''' </summary>
    Private _row, _col, _sheet As Integer

    Public ReadOnly Property Row As Integer
        Get
            Return _row
        End Get
    End Property
    Public ReadOnly Property Col As Integer
        Get
            Return _col
        End Get
    End Property
    Public ReadOnly Property Sheet As Integer
        Get
            Return _sheet
        End Get
    End Property

    Public _tabGroup As Integer
    ''' <summary>
    ''' A URL-like note string that drives ControlType, Command, Parameters, Lookup, IconName,
    ''' GetParamValue, CanAccessCellInfo and GetFilterDictionary. It starts empty, but because the
    ''' field is public it can be replaced with any value.
    ''' </summary>
    Public _notes As String = String.Empty

    Public Function Command() As String
        If String.IsNullOrEmpty(_notes) Then
            Return String.Empty
        End If
        Return System.Text.RegularExpressions.Regex.Match(_notes, "(?<=lanletec\:\/\/)[^\?]+|(?<=spread\:\/\/)[^\?]+").Value
    End Function
    Public Function Parameters() As String
        If String.IsNullOrEmpty(_notes) Then
            Return String.Empty
        End If
        ' Everything after the first "?" of the note. In the example above that is "icon=save"; a
        ' note without "?" gives an empty string.
        Return System.Text.RegularExpressions.Regex.Match(_notes, "(?<=\?).+").Value
    End Function
    Public Function Lookup() As String
        If String.IsNullOrEmpty(_notes) Then
            Return String.Empty
        End If
        ' Reads the code right after the scheme's "lookup?" or "lookupset?", up to the first "&".
        ' When that code contains "=", only the part after its last "=" is kept. For example,
        ' "…lookup?code=CUST&f_area=N" gives "CUST".
        Dim lkupcode As String = System.Text.RegularExpressions.Regex.Match(_notes, "(?<=lanletec\:\/\/lookup\?)[^\&]+|(?<=lanletec\:\/\/lookupset\?)[^\&]+").Value
        If Not String.IsNullOrEmpty(lkupcode) Then
            If Not lkupcode.Contains("=") Then
                Return lkupcode
            Else
                Return System.Text.RegularExpressions.Regex.Match(lkupcode, "[^\=]+$").Value
            End If

        End If


        ' Fallback for notes without the scheme form: the value of a "lookup=" or "lookupset="
        ' pair anywhere in the note.
        Return System.Text.RegularExpressions.Regex.Match(_notes, "(?<=lookup\=)[^\&]+|(?<=lookupset\=)[^\&]+").Value

    End Function

    ''' <summary>
    ''' When the note defines a lookup, returns the whole note decorated with the dictionary's
    ''' values; otherwise returns the separately assigned LookupCode.
    ''' </summary>
    Public Function GetLookupURL(dic As Dictionary(Of String, Object)) As String
        Dim lup As String = Lookup()
        If Not String.IsNullOrEmpty(lup) Then
            Return _notes.DecorateWithDictionary(dic, False, "")
        End If

        Return LookupCode
    End Function

    Public Function IconName() As String
        If String.IsNullOrEmpty(_notes) Then
            Return String.Empty
        End If
        ' The value of "icon=" up to the next "&", trimmed. For example, "…?icon= save &x=1" gives
        ' "save".
        Return System.Text.RegularExpressions.Regex.Match(_notes, "(?<=icon\=)[^\&]+").Value.Trim()
    End Function

    Public ReadOnly Property Notes() As String
        Get
            Return _notes
        End Get
    End Property


    Public Function GetShortCommandForNew() As String
        ' The trimmed value of "new=" up to the next "&", or an empty string when the note has
        ' none.
        Return System.Text.RegularExpressions.Regex.Match(Notes, "(?<=new\=)[^&]+").Value.Trim()
    End Function

    ''' <summary>
    ''' Lazy cache of the parameter pairs, built on the first GetParamValue call and never rebuilt
    ''' afterwards, so later edits to _notes are not seen. When the note has no parameters the cache
    ''' stays Nothing and the note is re-read on every call.
    ''' </summary>
    Private _notesDic As Dictionary(Of String, String)
    Public Function GetParamValue(ParameterName As String) As String
        If _notesDic Is Nothing Then
            Dim params As String = Parameters()
            If Not String.IsNullOrEmpty(params) Then
                _notesDic = params.SplitToParaDic(True)
            End If
        End If

        ' The requested name is lowercased before the lookup, so mixed-case names still match; a
        ' missing name returns an empty string.
        If Not _notesDic Is Nothing AndAlso _notesDic.ContainsKey(ParameterName.ToLower) Then

            Return _notesDic(ParameterName.ToLower)
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Only notes that start with the scheme prefix are permission-checked. A note without a
    ''' "permission" parameter, and any note outside that scheme, grants access.
    ''' </summary>
    Public Function CanAccessCellInfo() As Boolean
        If _notes.MatchesRegExp("^lanletec\:\/\/", True) Then
            Dim permission As String = GetParamValue("permission")
            If String.IsNullOrEmpty(permission) Then
                Return True
            Else
                Return UsrMan.Permission.isPermited(permission)
            End If
        End If

        Return True
    End Function
    Private _lookUpCode As String = String.Empty
    Public Property LookupCode() As String
        Get
            ' Trimmed on every read; the setter turns a null into an empty string.
            Return _lookUpCode.Trim
        End Get
        Set(ByVal value As String)

            _lookUpCode = Nz(value, String.Empty)
        End Set
    End Property

    ''' <summary>
    ''' The lookup entries for this cell, set by SetLookup or SetLookupIInfo. ItemDic indexes them
    ''' by ToString.
    ''' </summary>
    Public _items() As Object
    Public ReadOnly Property Items() As Object()
        Get
            Return _items
        End Get

    End Property
    Private _dic As Dictionary(Of String, Object)
    ''' <summary>
    ''' Built lazily on the first call and reused afterwards. Entries are keyed by ToString, and
    ''' when two items share a key the first one wins. Returns Nothing while _items is Nothing.
    ''' </summary>
    Public Function ItemDic() As Dictionary(Of String, Object)
        If _dic Is Nothing Then
            If Not _items Is Nothing Then
                _dic = New Dictionary(Of String, Object)
                For Each info In _items
                    If Not _dic.ContainsKey(info.ToString) Then
                        _dic.Add(info.ToString, info)
                    End If

                Next
            End If
        End If
        Return _dic
    End Function
    ''' <summary>
    ''' A null list is ignored and the previous items are kept. Otherwise the items are replaced and
    ''' _dic is cleared so ItemDic rebuilds its index from the new array.
    ''' </summary>
    Public Sub SetLookupIInfo(infolist As List(Of IInfo))
        If Not infolist Is Nothing Then
            _items = infolist.ToArray()
            _dic = Nothing
        End If
    End Sub
    Public Sub SetLookup(infolist As List(Of SimpleInfo))
        If Not infolist Is Nothing Then
            _items = infolist.ToArray()
            _dic = Nothing
        End If
    End Sub

    Private _currentLookupTag As String = String.Empty
    Public Property CurrentLookupTag() As String
        Get
            Return _currentLookupTag
        End Get
        Set(ByVal value As String)
            ' A null becomes an empty string, so the Equals call never runs on Nothing.
            value = Nz(value, String.Empty)
            If Not _currentLookupTag.Equals(value) Then
                _currentLookupTag = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the pairs after the last "?" (Parameters uses the first one) and keeps only the keys
    ''' starting with "f_", with that prefix removed. For example,
    ''' "…?code=C&amp;f_area=N&amp;f_kind=A" gives {area: N, kind: A}. Returns Nothing when the note
    ''' has no "?" or no filter keys, never an empty dictionary.
    ''' </summary>
    Public Function GetFilterDictionary() As Dictionary(Of String, String)
        If Not Me.Notes.Contains("?") Then Return Nothing
        Dim paramPart As String = System.Text.RegularExpressions.Regex.Match(Me.Notes, "[^\?]+$").Value
        Dim dic As Dictionary(Of String, String) = paramPart.SplitToParaDic(True)
        Dim filters As New Dictionary(Of String, String)

        For Each kv As KeyValuePair(Of String, String) In dic
            If kv.Key.MatchesRegExp("^f_", True) Then
                filters.Add(System.Text.RegularExpressions.Regex.Replace(kv.Key, "^f_", String.Empty), kv.Value)
            End If
        Next
        If filters.Count = 0 Then Return Nothing
        Return filters
    End Function


    ''' <summary>
    ''' True whenever "lookupset" appears anywhere in the notes, whether as a scheme path or as a
    ''' key.
    ''' </summary>
    Public Function IsMultiValues() As Boolean
        Return Notes.MatchesRegExp("lookupset", True)
    End Function
    ''' <summary>
    ''' The four message accessors return an empty string when no validation rule is attached, so
    ''' callers can use them without null checks.
    ''' </summary>
    Public Function GetCellInputMessageHeader() As String
        If _validationInfo Is Nothing Then
            Return String.Empty
        End If
        Return _validationInfo.InputBoxCaption
    End Function

    Public Function GetCellInputMessageBody() As String
        If _validationInfo Is Nothing Then
            Return String.Empty
        End If
        Return _validationInfo.InputBoxText
    End Function
    Public Function GetCellErrorMessageHeader() As String
        If _validationInfo Is Nothing Then
            Return String.Empty
        End If
        Return _validationInfo.ErrorBoxCaption
    End Function
    Public Function GetCellErrorMessage() As String
        If _validationInfo Is Nothing Then
            Return String.Empty
        End If
        ' Joins the error caption and the error text as "caption:text". Every type checker uses
        ' this as its failure message, except the lookup-code list case.
        Return String.Format("{0}:{1}", _validationInfo.ErrorBoxCaption, _validationInfo.ErrorBoxText)
    End Function
    ''' <summary>
    ''' True only when a rule exists and it asks for an error box to be shown.
    ''' </summary>
    Public Function ShowErrorMessage() As Boolean
        Return Not _validationInfo Is Nothing AndAlso _validationInfo.ShowErrorBox
    End Function
    Public _validationInfo As TDataValidationInfo
    ''' <summary>
    ''' Written only by CheckCellValidation and read by IsValid. It is reset only after the early
    ''' exits, so when validation is skipped (no rule, AnyValue, or an allowed empty input) the
    ''' outcome of the previous check remains.
    ''' </summary>
    Private _errorStatus As String = String.Empty
    Public Function IsValid() As Boolean
        Return String.IsNullOrEmpty(_errorStatus)
    End Function
    ''' <summary>
    ''' Validates the given text, or the current Value when none is passed, against the attached
    ''' FlexCel rule. Bounds and custom checks are evaluated live through the XlsFile, so they
    ''' follow the workbook's current data. Rule types without a checker pass, and any exception
    ''' becomes a localized "evaluation error" message with the cell address and a False result.
    ''' </summary>
    Public Function CheckCellValidation(_Xls As XlsFile, Optional InputText As String = Nothing) As Boolean
        If InputText Is Nothing Then
            InputText = Me.Value
        End If
        If _validationInfo Is Nothing Then
            Return True
        End If
        If _validationInfo.ValidationType = TDataValidationDataType.AnyValue Then
            Return True
        End If

        If String.IsNullOrEmpty(InputText) AndAlso _validationInfo.IgnoreEmptyCells = True Then
            Return True
        End If
        _errorStatus = String.Empty
        Try
            If _validationInfo.ValidationType = TDataValidationDataType.Decimal Then
                Return CheckCellValidationDecimal(_Xls, InputText, _errorStatus)
            End If
            If _validationInfo.ValidationType = TDataValidationDataType.WholeNumber Then
                Return CheckCellValidationInteger(_Xls, InputText, _errorStatus)
            End If
            If _validationInfo.ValidationType = TDataValidationDataType.Date Then
                ' A date rule on a period cell is compared as periods; every other date rule is
                ' compared as dates.
                If _cellDataType = CellDataType.SPeriod Then
                    Return CheckCellValidationSPeriod(_Xls, InputText, _errorStatus)
                End If
                Return CheckCellValidationSDate(_Xls, InputText, _errorStatus)
            End If
            If _validationInfo.ValidationType = TDataValidationDataType.Time Then

                Return CheckCellValidationSTime(_Xls, InputText, _errorStatus)
            End If
            If _validationInfo.ValidationType = TDataValidationDataType.TextLenght Then
                Return CheckCellValidationTextLen(_Xls, InputText, _errorStatus)
            End If
            If _validationInfo.ValidationType = TDataValidationDataType.Custom Then
                Return CheckCellValidationRegex(_Xls, InputText, _errorStatus)
            End If
            If _validationInfo.ValidationType = TDataValidationDataType.List Then
                Return CheckCellValidationInList(_Xls, InputText, _errorStatus)
            End If
            _errorStatus = String.Empty
            Return True
        Catch ex As Exception
            _errorStatus = String.Format(SatResourceProxy.ResStr("Evaluation error at cell {0}: {1}"), CellAddress, ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Parses the trimmed input as a Decimal; text that does not parse fails at once with the
    ''' rule's message. The first bound comes from FirstFormula. The second is evaluated only when
    ''' SecondFormula is set and otherwise stays 0, which is what Between and NotBetween then
    ''' compare against. For example, Between 1 and 10 accepts "5.5" and rejects "abc".
    ''' </summary>
    Private Function CheckCellValidationDecimal(_Xls As XlsFile, inputText As String, ByRef message As String) As Boolean
        inputText = Nz(inputText, 0)
        Dim v1 As Decimal
        If Decimal.TryParse(inputText.Trim, v1) Then
            Dim firstVal As Decimal = CDec(DNz(_Xls.RecalcExpression(_validationInfo.FirstFormula), 0))
            Dim secondVal As Decimal
            If Not String.IsNullOrEmpty(_validationInfo.SecondFormula) Then
                secondVal = _Xls.RecalcExpression(_validationInfo.SecondFormula)
            End If
            Select Case _validationInfo.Condition
                Case TDataValidationConditionType.EqualTo
                    If v1 = firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.Between
                    If v1 >= firstVal AndAlso v1 <= secondVal Then
                        Return True
                    End If

                Case TDataValidationConditionType.GreaterThan
                    If v1 > firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.GreaterThanOrEqualTo
                    If v1 >= firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.LessThan
                    If v1 < firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.LessThanOrEqualTo
                    If v1 <= firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.NotBetween
                    If v1 < firstVal OrElse v1 > secondVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.NotEqualTo
                    If v1 <> firstVal Then
                        Return True
                    End If
            End Select
            message = GetCellErrorMessage()
        Else
            message = GetCellErrorMessage()
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same flow as the Decimal check, but the input must parse as an Integer, so "5.5" is rejected
    ''' even inside the range. An absent second bound is again 0.
    ''' </summary>
    Private Function CheckCellValidationInteger(_Xls As XlsFile, inputText As String, ByRef message As String) As Boolean

        inputText = Nz(inputText, 0)
        Dim v1 As Integer
        If Integer.TryParse(inputText.Trim, v1) Then
            Dim firstVal As Integer = CInt(DNz(_Xls.RecalcExpression(_validationInfo.FirstFormula), 0))
            Dim secondVal As Integer
            If Not String.IsNullOrEmpty(_validationInfo.SecondFormula) Then
                secondVal = CInt(DNz(_Xls.RecalcExpression(_validationInfo.SecondFormula), 0))
            End If
            Select Case _validationInfo.Condition
                Case TDataValidationConditionType.EqualTo
                    If v1 = firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.Between
                    If v1 >= firstVal AndAlso v1 <= secondVal Then
                        Return True
                    End If

                Case TDataValidationConditionType.GreaterThan
                    If v1 > firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.GreaterThanOrEqualTo
                    If v1 >= firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.LessThan
                    If v1 < firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.LessThanOrEqualTo
                    If v1 <= firstVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.NotBetween
                    If v1 < firstVal OrElse v1 > secondVal Then
                        Return True
                    End If
                Case TDataValidationConditionType.NotEqualTo
                    If v1 <> firstVal Then
                        Return True
                    End If
            End Select

            message = GetCellErrorMessage()
        Else
            message = GetCellErrorMessage()
        End If
        Return False
    End Function


    ''' <summary>
    ''' Compares periods as the integers given by DBValue. A bound that evaluates to a Double is
    ''' treated as a date serial and turned into a period; any other result is parsed as period
    ''' text. When no second formula exists the upper bound is Int32.MaxValue, so Between has no
    ''' upper limit.
    ''' </summary>
    Private Function CheckCellValidationSPeriod(_Xls As XlsFile, inputText As String, ByRef message As String) As Boolean

        inputText = Nz(inputText, 0)
        Dim v1 As Integer
        v1 = SmartPeriod.StringToPeriod(inputText).DBValue

        Dim firstObj = _Xls.RecalcExpression(_validationInfo.FirstFormula)
        Dim firstVal As Integer = Integer.MinValue
        If TypeOf firstObj Is Double Then
            firstVal = Date.FromOADate(firstObj).ToSunPeriod.ToInteger
        Else
            firstVal = New SmartPeriod(firstObj.ToString).DBValue
        End If
        Dim secondVal As Integer = Int32.MaxValue
        If Not String.IsNullOrEmpty(_validationInfo.SecondFormula) Then
            Dim secondObj = _Xls.RecalcExpression(_validationInfo.SecondFormula)

            If TypeOf firstObj Is Double Then
                secondVal = Date.FromOADate(secondObj).ToSunPeriod.ToInteger
            Else
                secondVal = New SmartPeriod(secondObj.ToString).DBValue
            End If

        End If
        Select Case _validationInfo.Condition
            Case TDataValidationConditionType.EqualTo
                If v1 = firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.Between
                If v1 >= firstVal AndAlso v1 <= secondVal Then
                    Return True
                End If

            Case TDataValidationConditionType.GreaterThan
                If v1 > firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.GreaterThanOrEqualTo
                If v1 >= firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.LessThan
                If v1 < firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.LessThanOrEqualTo
                If v1 <= firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.NotBetween
                If v1 < firstVal OrElse v1 > secondVal Then
                    Return True
                End If
            Case TDataValidationConditionType.NotEqualTo
                If v1 <> firstVal Then
                    Return True
                End If
        End Select

        message = GetCellErrorMessage()
        Return False
    End Function
    ''' <summary>
    ''' Same scheme as the period check, using SmartDate's integer form. A missing second bound
    ''' again becomes Int32.MaxValue.
    ''' </summary>
    Private Function CheckCellValidationSDate(_Xls As XlsFile, inputText As String, ByRef message As String) As Boolean
        inputText = Nz(inputText, 0)
        Dim v1 As Integer
        v1 = New SmartDate(inputText).DBValueInt

        Dim firstObj = _Xls.RecalcExpression(_validationInfo.FirstFormula)
        Dim firstVal As Integer = Integer.MinValue
        If TypeOf firstObj Is Double Then
            firstVal = New SmartDate(Date.FromOADate(firstObj), True).DBValueInt
        Else
            firstVal = New SmartDate(firstObj.ToString, True).DBValueInt
        End If
        Dim secondVal As Integer = Int32.MaxValue
        If Not String.IsNullOrEmpty(_validationInfo.SecondFormula) Then
            Dim secondObj = _Xls.RecalcExpression(_validationInfo.SecondFormula)

            If TypeOf firstObj Is Double Then
                secondVal = New SmartDate(Date.FromOADate(secondObj), True).DBValueInt
            Else
                secondVal = New SmartDate(secondObj.ToString, True).DBValueInt
            End If

        End If
        Select Case _validationInfo.Condition
            Case TDataValidationConditionType.EqualTo
                If v1 = firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.Between
                If v1 >= firstVal AndAlso v1 <= secondVal Then
                    Return True
                End If

            Case TDataValidationConditionType.GreaterThan
                If v1 > firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.GreaterThanOrEqualTo
                If v1 >= firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.LessThan
                If v1 < firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.LessThanOrEqualTo
                If v1 <= firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.NotBetween
                If v1 < firstVal OrElse v1 > secondVal Then
                    Return True
                End If
            Case TDataValidationConditionType.NotEqualTo
                If v1 <> firstVal Then
                    Return True
                End If
        End Select

        message = GetCellErrorMessage()
        Return False
    End Function

    ''' <summary>
    ''' Times are compared as HHmmss integers. A Double bound such as 0.75 formats to "180000" and
    ''' compares as 180000, so the order matches the time of day within one day.
    ''' </summary>
    Private Function CheckCellValidationSTime(_Xls As XlsFile, inputText As String, ByRef message As String) As Boolean
        inputText = Nz(inputText, 0)
        Dim v1 As Integer
        v1 = New SmartTime(inputText).DBValue

        Dim firstObj = _Xls.RecalcExpression(_validationInfo.FirstFormula)
        Dim firstVal As Integer = Integer.MinValue
        If TypeOf firstObj Is Double Then
            firstVal = String.Format("{0:HHmmss}", Date.FromOADate(firstObj)).ToInteger
        Else
            firstVal = New SmartTime(firstObj.ToString).DBValue
        End If
        Dim secondVal As Integer = Int32.MaxValue
        If Not String.IsNullOrEmpty(_validationInfo.SecondFormula) Then
            Dim secondObj = _Xls.RecalcExpression(_validationInfo.SecondFormula)

            If TypeOf firstObj Is Double Then
                secondVal = String.Format("{0:HHmmss}", Date.FromOADate(secondObj)).ToInteger
            Else
                secondVal = New SmartTime(secondObj.ToString).DBValue
            End If

        End If
        Select Case _validationInfo.Condition
            Case TDataValidationConditionType.EqualTo
                If v1 = firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.Between
                If v1 >= firstVal AndAlso v1 <= secondVal Then
                    Return True
                End If

            Case TDataValidationConditionType.GreaterThan
                If v1 > firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.GreaterThanOrEqualTo
                If v1 >= firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.LessThan
                If v1 < firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.LessThanOrEqualTo
                If v1 <= firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.NotBetween
                If v1 < firstVal OrElse v1 > secondVal Then
                    Return True
                End If
            Case TDataValidationConditionType.NotEqualTo
                If v1 <> firstVal Then
                    Return True
                End If
        End Select

        message = GetCellErrorMessage()
        Return False
    End Function
    ''' <summary>
    ''' Checks the character count of the input, with null counted as 0. For example, Between 3 and
    ''' 8 accepts "abcd", whose length is 4. An absent second bound is 0.
    ''' </summary>
    Private Function CheckCellValidationTextLen(_Xls As XlsFile, inputText As String, ByRef message As String) As Boolean
        Dim v1 As Integer = Nz(inputText, String.Empty).Length
        Dim firstVal As Integer = CInt(DNz(_Xls.RecalcExpression(_validationInfo.FirstFormula), 0))
        Dim secondVal As Integer

        If Not String.IsNullOrEmpty(_validationInfo.SecondFormula) Then
            secondVal = CInt(DNz(_Xls.RecalcExpression(_validationInfo.SecondFormula), 0))
        End If
        Select Case _validationInfo.Condition
            Case TDataValidationConditionType.EqualTo
                If v1 = firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.Between
                If v1 >= firstVal AndAlso v1 <= secondVal Then
                    Return True
                End If

            Case TDataValidationConditionType.GreaterThan
                If v1 > firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.GreaterThanOrEqualTo
                If v1 >= firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.LessThan
                If v1 < firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.LessThanOrEqualTo
                If v1 <= firstVal Then
                    Return True
                End If
            Case TDataValidationConditionType.NotBetween
                If v1 < firstVal OrElse v1 > secondVal Then
                    Return True
                End If
            Case TDataValidationConditionType.NotEqualTo
                If v1 <> firstVal Then
                    Return True
                End If
        End Select

        message = GetCellErrorMessage()
        Return False
    End Function
    ''' <summary>
    ''' The custom formula is evaluated. A String result is used as a regular expression against the
    ''' input, and a Boolean result decides on its own. A result of any other type, including a
    ''' number or Nothing, passes.
    ''' </summary>
    Private Function CheckCellValidationRegex(_Xls As XlsFile, inputText As String, ByRef message As String) As Boolean
        inputText = Nz(inputText, String.Empty)
        Dim firstVal As Object = _Xls.RecalcExpression(_validationInfo.FirstFormula)
        If TypeOf firstVal Is String Then
            If inputText.MatchesRegExp(CStr(firstVal), True) Then
                Return True
            Else
                message = GetCellErrorMessage()
            End If
        ElseIf TypeOf firstVal Is Boolean Then
            If firstVal = True Then
                Return True
            Else
                message = GetCellErrorMessage()
            End If
        Else
            Return True
        End If
        Return False
    End Function
    Private Function CheckCellValidationInList(_Xls As XlsFile, inputText As String, ByRef message As String) As Boolean
        inputText = Nz(inputText, String.Empty)
        ' For an explicit list, "=" and quote characters are removed from the formula. A
        ' comma-separated list needs an exact, case-sensitive match after trimming: "\"Yes,No\""
        ' accepts "Yes" but not "yes". A single entry is treated as a lookup code instead, and its
        ' failure text comes from the lookup argument rather than from the rule's error box.
        If _validationInfo.ExplicitList Then
            Dim str As String = System.Text.RegularExpressions.Regex.Replace(_validationInfo.FirstFormula, "[\=\""]", String.Empty)
            If str.Contains(",") Then
                Dim lst = str.Split(","c).Select(Function(sz) sz.Trim)
                If lst.Contains(inputText) Then
                    Return True
                End If
            Else
                Dim arg As New AnalRuleArg("Cell", str)
                If LKUInfoList.ContainsMappedCode(inputText, arg) Then
                    Return True
                End If
                message = arg.Description
                Return False
            End If
        Else
            ' For a range-based list, the leading "=" is removed and the input must equal one of
            ' the values ExcelReader reads for that range.
            Dim formular = System.Text.RegularExpressions.Regex.Replace(_validationInfo.FirstFormula, "^=", String.Empty)
            Dim rd = New ExcelReader(_Xls)

            Dim lst = rd.ReadCellsInTheFirstColumn(formular)
            If lst.Contains(inputText) Then
                Return True
            End If
        End If
        message = GetCellErrorMessage()
        Return False
    End Function



    ''' <summary>
    ''' Nothing until a format is assigned. Until then the Format getter builds a new unlocked
    ''' standard format on every read, so Locked, Hidden and the alignments act as for an
    ''' unformatted, unlocked cell.
    ''' </summary>
    Private _format As FlexCel.Core.TFlxFormat
    ''' <summary>
    ''' Friend, so code in the assembly can raise it; outside the assembly it is only readable
    ''' through HavingNewConditionalFormat.
    ''' </summary>
    Friend _havingNewConditionalFormat As Boolean = False
    Public Property Format As FlexCel.Core.TFlxFormat
        Get
            If _format Is Nothing Then
                Dim f = FlexCel.Core.TFlxFormat.CreateStandard2007()
                f.Locked = False
                Return f
            End If
            Return _format
        End Get
        Set(value As FlexCel.Core.TFlxFormat)
            _format = value
        End Set
    End Property
    Public ReadOnly Property HavingNewConditionalFormat As Boolean
        Get
            Return _havingNewConditionalFormat
        End Get
    End Property
    ''' <summary>
    ''' Maps FlexCel horizontal alignment onto the form's alignment. Any value not listed, including
    ''' general and fill, becomes Inherit.
    ''' </summary>
    Public Function HAligment() As HorizontalAlignment
        Select Case Format.HAlignment
            Case THFlxAlignment.left
                Return HorizontalAlignment.Near
            Case THFlxAlignment.right
                Return HorizontalAlignment.Far
            Case THFlxAlignment.center, THFlxAlignment.centerAcrossSelection, THFlxAlignment.justify, THFlxAlignment.distributed
                Return HorizontalAlignment.Center
        End Select

        Return HorizontalAlignment.Inherit
    End Function

    ''' <summary>
    ''' Resolves general alignment the way a spreadsheet does: numbers and dates align right, smart
    ''' dates and times center, and everything else, SPeriod included, aligns left.
    ''' </summary>
    Public Function TextH() As TextHorizontalAlignment
        Select Case Format.HAlignment
            Case THFlxAlignment.right
                Return TextHorizontalAlignment.Right
            Case THFlxAlignment.center, THFlxAlignment.centerAcrossSelection, THFlxAlignment.justify, THFlxAlignment.distributed
                Return TextHorizontalAlignment.Center
            Case THFlxAlignment.general
                If _cellDataType = CellDataType.Number OrElse _cellDataType = CellDataType.Date Then
                    Return TextHorizontalAlignment.Right
                ElseIf _cellDataType = CellDataType.SDate OrElse _cellDataType = CellDataType.STime Then
                    Return TextHorizontalAlignment.Center
                Else
                    Return TextHorizontalAlignment.Left
                End If
            Case Else
                Return TextHorizontalAlignment.Left
        End Select

    End Function
    ''' <summary>
    ''' Combines vertical and horizontal alignment into one of nine positions; any vertical value
    ''' other than top and bottom maps to the middle row. Only the top and bottom rows center a
    ''' check box under general alignment. The test reads _controlType directly, so a kind not yet
    ''' resolved by ControlType does not count as a check box.
    ''' </summary>
    Public Function ContentAlignment() As ContentAligment

        Select Case Format.VAlignment
            Case TVFlxAlignment.bottom
                Select Case Format.HAlignment
                    Case THFlxAlignment.right
                        Return ContentAligment.BottomRight
                    Case THFlxAlignment.center, THFlxAlignment.centerAcrossSelection, THFlxAlignment.justify, THFlxAlignment.distributed
                        Return ContentAligment.BottomCenter
                    Case THFlxAlignment.general
                        If _cellDataType = CellDataType.Number OrElse _cellDataType = CellDataType.Date Then
                            Return ContentAligment.BottomRight
                        ElseIf _cellDataType = CellDataType.SDate OrElse _cellDataType = CellDataType.STime Then
                            Return ContentAligment.BottomCenter
                        ElseIf _controlType = CtrlType.CheckBox Then
                            Return ContentAligment.BottomCenter
                        Else
                            Return ContentAligment.BottomLeft
                        End If
                    Case Else
                        Return ContentAligment.BottomLeft
                End Select
            Case TVFlxAlignment.top
                Select Case Format.HAlignment
                    Case THFlxAlignment.right
                        Return ContentAligment.TopRight
                    Case THFlxAlignment.center, THFlxAlignment.centerAcrossSelection, THFlxAlignment.justify, THFlxAlignment.distributed
                        Return ContentAligment.TopCenter
                    Case THFlxAlignment.general
                        If _cellDataType = CellDataType.Number OrElse _cellDataType = CellDataType.Date Then
                            Return ContentAligment.TopRight
                        ElseIf _cellDataType = CellDataType.SDate OrElse _cellDataType = CellDataType.STime Then
                            Return ContentAligment.TopCenter
                        ElseIf _controlType = CtrlType.CheckBox Then
                            Return ContentAligment.TopCenter
                        Else
                            Return ContentAligment.TopLeft
                        End If
                    Case Else
                        Return ContentAligment.TopLeft
                End Select
            Case Else
                Select Case Format.HAlignment
                    Case THFlxAlignment.right
                        Return ContentAligment.MiddleRight
                    Case THFlxAlignment.center, THFlxAlignment.centerAcrossSelection, THFlxAlignment.justify, THFlxAlignment.distributed
                        Return ContentAligment.MiddleCenter
                    Case THFlxAlignment.general
                        If _cellDataType = CellDataType.Number OrElse _cellDataType = CellDataType.Date Then
                            Return ContentAligment.MiddleRight
                        ElseIf _cellDataType = CellDataType.SDate OrElse _cellDataType = CellDataType.STime Then
                            Return ContentAligment.MiddleCenter
                        Else
                            Return ContentAligment.MiddleLeft
                        End If

                    Case Else
                        Return ContentAligment.MiddleLeft
                End Select

        End Select

    End Function

    ''' <summary>
    ''' Reads and writes through Format. Setting it resets _controlType to NA, so the next
    ''' ControlType call derives the kind again, replacing any kind a factory assigned, such as
    ''' CheckBox.
    ''' </summary>
    Public Property Locked As Boolean
        Get
            Return Format.Locked
        End Get
        Set(ByVal value As Boolean)
            If Not Format Is Nothing Then
                Format.Locked = value
                _controlType = CtrlType.NA
            End If
        End Set
    End Property

    Public ReadOnly Property Hidden As Boolean
        Get

            Return Format.Hidden
        End Get
    End Property

    ''' <summary>
    ''' Turned on by ControlType when the format is hidden, or through the setter. While it is on,
    ''' BorderColor ignores the inherited color.
    ''' </summary>
    Private _useSystemTheme As Boolean
    Public Property UseSystemTheme As Boolean
        Get
            Return _useSystemTheme
        End Get
        Set(value As Boolean)
            _useSystemTheme = value
        End Set
    End Property

    Public Overrides ReadOnly Property BorderColor As System.Drawing.Color
        Get
            ' Nothing for a Color structure is Color.Empty, so themed cells report no border
            ' color.
            If _useSystemTheme Then
                Return Nothing
            End If
            Return _borderColor
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Same pattern as CellCoordinate, with Name appended and no separator, for example
        ' "S1_R1_C3Amount".
        Return String.Format("S{0}_R{1}_C{2}{3}", Sheet, Row, Col, Name)
    End Function
    ''' <summary>
    ''' Adds labelled text pieces to a "cell" element and returns its concatenated text. Enum values
    ''' appear by name, and a null value adds nothing.
    ''' </summary>
    Public Function Dump() As String
        Dim x = New XElement("cell")
        x.Add("Address:")
        x.Add(ToString())
        x.Add(". Text:")
        x.Add(Text)
        x.Add(". CellValue:")
        x.Add(CellValue)

        x.Add(". CellType:")
        x.Add(_controlType)
        x.Add(". Data Type:")
        x.Add(_cellDataType)
        x.Add(". Notes:")
        x.Add(_notes)
        x.Add(". Readonly:")
        x.Add(_isReadonly)
        Return x
    End Function
End Class


End Namespace
