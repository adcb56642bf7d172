' Holds one editable timesheet row for an employee, with ten classification codes Ts0..Ts9 and one
' quantity for each of up to 31 consecutive days starting at the parent list's start date. The
' parent TSMs list creates rows with NewTSM or NewTotalLine and fills them through LoadValuesFrom,
' which adds TSHInfo quantities into the matching day column. Edits to D01..D31 are first offered
' to the parent's abbreviation parser and otherwise stored as text in a SmartFloat. On save,
' InsertUpdateTSH writes each day to the newest matching TSH record and deletes older duplicates.
' A row flagged as the total line always reports clean, passes validation and is never saved.
Imports Csla
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace HR
  <Serializable()> _
  Partial Public Class TSM
    Inherits BusinessBase(Of TSM)
    Implements IComparable

#Region " Business Methods "

#Region " Check dirty "
    ''' <summary>
    ''' A total line always reports clean, so InsertUpdateTSH returns at once for it and it never
    ''' counts as a pending change. Every other row uses the normal CSLA dirty tracking.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty() As Boolean
      Get
        If _isTotal Then
          Return False
        End If
        Return MyBase.IsDirty
      End Get
    End Property
#End Region

#End Region

#Region " Private Fields "

#Region " Ts-group related fields "
    Private _DTB As String 'Not used
    'These are variables for PK
    Friend _emplCode As String
    ''' <summary>
    ''' Row identity: GetIdValue returns it, CompareTo orders rows by it, and ParseAbbreviation
    ''' compares it with the line number the parent reports back.
    ''' </summary>
    Friend _lineNo As Integer
    'Description related fields
    Friend _descriptn As String
    ''' <summary>
    ''' Cache for GetAutoDescription; it is rebuilt only while it is empty.
    ''' </summary>
    Private _autoDesc As String
    ''' <summary>
    ''' The Ts0..Ts9 setters call Equals on the current field value, so each of these fields must
    ''' already hold a non-Nothing string before its first assignment.
    ''' </summary>
    Private _ts0 As String
    Private _ts1 As String
    Private _ts2 As String
    Private _ts3 As String
    Private _ts4 As String
    Private _ts5 As String
    Private _ts6 As String
    Private _ts7 As String
    Private _ts8 As String
    Private _ts9 As String
    ''' <summary>
    ''' Unit stamped onto a day column each time a value is stored through a D01..D31 setter;
    ''' changing it does not restamp columns set earlier.
    ''' </summary>
    Private _defUnit As String
    'Constructed fields
    Friend _tsGroup As String
    ''' <summary>
    ''' Returned unchanged by GetFrequency; nothing shown here computes it.
    ''' </summary>
    Friend _frequency As Decimal
#End Region
#Region " Display D01..D31 Fields "
    ''' <summary>
    ''' Display shows _display in place of a day's number only when that day's quantity is nonzero
    ''' and equal to _abbrQty.
    ''' </summary>
    Friend _display As String
    Friend _abbrQty As Decimal
    ''' <summary>
    ''' One SmartFloat for each day column; index 1 is the parent's start date, so in LoadValuesFrom
    ''' a date 5 days after the start lands in _d06.
    ''' </summary>
    Private _d01 As SmartFloat
    Private _d02 As SmartFloat
    Private _d03 As SmartFloat
    Private _d04 As SmartFloat
    Private _d05 As SmartFloat
    Private _d06 As SmartFloat
    Private _d07 As SmartFloat
    Private _d08 As SmartFloat
    Private _d09 As SmartFloat
    Private _d10 As SmartFloat
    Private _d11 As SmartFloat
    Private _d12 As SmartFloat
    Private _d13 As SmartFloat
    Private _d14 As SmartFloat
    Private _d15 As SmartFloat
    Private _d16 As SmartFloat
    Private _d17 As SmartFloat
    Private _d18 As SmartFloat
    Private _d19 As SmartFloat
    Private _d20 As SmartFloat
    Private _d21 As SmartFloat
    Private _d22 As SmartFloat
    Private _d23 As SmartFloat
    Private _d24 As SmartFloat
    Private _d25 As SmartFloat
    Private _d26 As SmartFloat
    Private _d27 As SmartFloat
    Private _d28 As SmartFloat
    Private _d29 As SmartFloat
    Private _d30 As SmartFloat
    Private _d31 As SmartFloat

    ''' <summary>
    ''' Set only by NewTotalLine in this class; it turns off dirty tracking, the employee rule and
    ''' saving for the row.
    ''' </summary>
    Private _isTotal As Boolean
    ''' <summary>
    ''' Read by IsInformation, which calls Equals on it, so it must not be Nothing.
    ''' </summary>
    Friend _isInformation As String
#End Region
#End Region

#Region " Public Properties "

#Region " PK and Load "

    Public ReadOnly Property Emplcode() As String
      Get
        Return _emplCode
      End Get
    End Property

    ''' <summary>
    ''' Marks LineNo as the primary key for designers and data-source tooling; identity for CSLA
    ''' comes from GetIdValue.
    ''' </summary>
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
      Get
        Return _lineNo
      End Get
    End Property
#End Region

#Region " Ts-group related properties "
    ''' <summary>
    ''' Looks TsGroup up in the reverse abbreviation dictionary and, on a hit, overwrites _descriptn
    ''' with that description, so the value stays in the row. Without a hit the previous _descriptn
    ''' is kept, and Nz falls back to the description built from the category lookups. TsGroup must
    ''' not be Nothing here, because Dictionary.ContainsKey rejects a null key.
    ''' </summary>
    Public Function Description() As String
      Dim al As Dictionary(Of String, ABBR) = TSAbbreviation.GetReverseABBRDic
      If al.ContainsKey(TsGroup) Then
        _descriptn = al(TsGroup).Description
      End If
      Return Nz(_descriptn, GetAutoDescription)
    End Function

    ''' <summary>
    ''' Removes any leading run of digits, dots and whitespace, so "1.2 Overtime" becomes
    ''' "Overtime". CheckEmplCode is registered against this property name, so its broken-rule
    ''' messages are shown here.
    ''' </summary>
    Public ReadOnly Property Descriptn() As String
      Get
        Return Regex.Replace(Description(), "^[0-9\.\s]+", String.Empty)
      End Get
    End Property

    ''' <summary>
    ''' Same text as Description but with any leading number prefix kept.
    ''' </summary>
    Public ReadOnly Property FullDescriptn() As String
      Get
        Return Description()
      End Get
    End Property

    ''' <summary>
    ''' Builds a "/"-joined description from the Ts levels. For each level i from 0 to 9 that has a
    ''' CATMAP entry coded "Ts" &amp; i, it lists the infos of that entry's lookup category and adds
    ''' the description of the first one whose Code equals this row's Ts value with trailing spaces
    ''' trimmed. For example, if only Ts0 and Ts2 have mappings and both match, the result is
    ''' "desc0/desc2". When no level matches, _autoDesc keeps its empty value and the search runs
    ''' again on the next call.
    ''' </summary>
    Private Function GetAutoDescription() As String
      If String.IsNullOrEmpty(_autoDesc) Then
        Dim catmapInfo As CATMAPInfo = Nothing
        Dim catList As New List(Of String)
        For i As Integer = 0 To 9
          ' catmapInfo is read only after ContainsCode has returned True for this level.
          If CATMAPInfoList.ContainsCode("Ts" & i, catmapInfo) Then
            Dim catmap As String = catmapInfo.LookupCategory
            For Each infoInLookupCategory As IInfo In LinkSources.DetectInfoListBySourceCode(catmap)
              ' The Ts property is read late-bound through CallByName by its name, so renaming
              ' Ts0..Ts9 breaks this lookup without a compile error. A blank code is skipped so it
              ' cannot match an info whose code is blank.
              If Not String.IsNullOrEmpty(StrUtilities.Nz(CStr(CallByName(Me, "Ts" & i, CallType.Get)), String.Empty).TrimEnd()) Then
                If infoInLookupCategory.Code.Equals(StrUtilities.Nz(CStr(CallByName(Me, "Ts" & i, CallType.Get)), String.Empty).TrimEnd()) Then
                  catList.Add(infoInLookupCategory.Description)
                  ' Leaves only the inner loop, so each level contributes at most one description
                  ' and the outer loop continues with the next level.
                  Exit For
                End If
              End If
            Next
          End If
        Next
        If catList.Count > 0 Then
          _autoDesc = String.Join("/", catList.ToArray)
        End If
      End If
      Return _autoDesc
    End Function

    ''' <summary>
    ''' Builds a key from all ten levels, one 15-character slot each at the 1-based offsets 1, 16,
    ''' 31 and so on up to 136, 150 characters in total. Unlike TsGroup_DB, it includes every level
    ''' whether or not that level takes part in grouping.
    ''' </summary>
    Public Function GetAbbrKey() As String
      Dim ret As String = String.Empty
      Fill(ret, 1, 15, Ts0)
      Fill(ret, 16, 15, Ts1)
      Fill(ret, 31, 15, Ts2)
      Fill(ret, 46, 15, Ts3)
      Fill(ret, 61, 15, Ts4)
      Fill(ret, 76, 15, Ts5)
      Fill(ret, 91, 15, Ts6)
      Fill(ret, 106, 15, Ts7)
      Fill(ret, 121, 15, Ts8)
      Fill(ret, 136, 15, Ts9)
      Return ret
    End Function
    ''' <summary>
    ''' Returns the Qty of the abbreviation whose key equals GetAbbrKey, converted with CStr; when
    ''' no abbreviation matches, it returns the literal "8".
    ''' </summary>
    Public Function GetDefaultEntry() As String
      Dim abbrKey As String = Me.GetAbbrKey
      Dim dic As Dictionary(Of String, ABBR) = TSAbbreviation.GetReverseABBRDic()
      If dic.ContainsKey(abbrKey) Then
        Return CStr(dic(abbrKey).Qty)
      End If
      Return "8"
    End Function

    ''' <summary>
    ''' CanWriteProperty with True throws when the user may not write the property, before any state
    ''' changes. Nothing is stored as an empty string, and PropertyHasChanged, which marks the row
    ''' dirty and re-runs its rules, fires only on a real change. Ts1..Ts9 and DefUnit follow the
    ''' same pattern.
    ''' </summary>
    Public Property Ts0() As String
      Get
        Return _ts0
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts0", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts0.Equals(value) Then
          _ts0 = value
          PropertyHasChanged("Ts0")
        End If
      End Set
    End Property

    Public Property Ts1() As String
      Get
        Return _ts1
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts1", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts1.Equals(value) Then
          _ts1 = value
          PropertyHasChanged("Ts1")
        End If
      End Set
    End Property

    Public Property Ts2() As String
      Get
        Return _ts2
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts2", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts2.Equals(value) Then
          _ts2 = value
          PropertyHasChanged("Ts2")
        End If
      End Set
    End Property

    Public Property Ts3() As String
      Get
        Return _ts3
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts3", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts3.Equals(value) Then
          _ts3 = value
          PropertyHasChanged("Ts3")
        End If
      End Set
    End Property

    Public Property Ts4() As String
      Get
        Return _ts4
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts4", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts4.Equals(value) Then
          _ts4 = value
          PropertyHasChanged("Ts4")
        End If
      End Set
    End Property

    Public Property Ts5() As String
      Get
        Return _ts5
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts5", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts5.Equals(value) Then
          _ts5 = value
          PropertyHasChanged("Ts5")
        End If
      End Set
    End Property

    Public Property Ts6() As String
      Get
        Return _ts6
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts6", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts6.Equals(value) Then
          _ts6 = value
          PropertyHasChanged("Ts6")
        End If
      End Set
    End Property

    Public Property Ts7() As String
      Get
        Return _ts7
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts7", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts7.Equals(value) Then
          _ts7 = value
          PropertyHasChanged("Ts7")
        End If
      End Set
    End Property

    Public Property Ts8() As String
      Get
        Return _ts8
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts8", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts8.Equals(value) Then
          _ts8 = value
          PropertyHasChanged("Ts8")
        End If
      End Set
    End Property

    Public Property Ts9() As String
      Get
        Return _ts9
      End Get
      Set(ByVal value As String)
        CanWriteProperty("Ts9", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _ts9.Equals(value) Then
          _ts9 = value
          PropertyHasChanged("Ts9")
        End If
      End Set
    End Property

    Public Property DefUnit() As String
      Get
        Return _defUnit
      End Get
      Set(ByVal value As String)
        CanWriteProperty("DefUnit", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not _defUnit.Equals(value) Then
          _defUnit = value
          PropertyHasChanged("DefUnit")
        End If
      End Set
    End Property
    ''' <summary>
    ''' Returns the stored group key unchanged; unlike TsGroup_DB it is not rebuilt from Ts0..Ts9,
    ''' and Description uses it as its dictionary key.
    ''' </summary>
    Public ReadOnly Property TsGroup() As String
      Get
        Return _tsGroup
      End Get
    End Property
    Public ReadOnly Property TsGroup_DB() As String
      Get
        Dim tsGrInfo As HRBDInfo = HRBDInfo.GetHRBDInfo()
        Dim str As String = String.Empty
        If tsGrInfo.IsInGroupLevels(0) Then str &= FitRight(Ts0, 15)
        If tsGrInfo.IsInGroupLevels(1) Then str &= FitRight(Ts1, 15)
        If tsGrInfo.IsInGroupLevels(2) Then str &= FitRight(Ts2, 15)
        If tsGrInfo.IsInGroupLevels(3) Then str &= FitRight(Ts3, 15)
        If tsGrInfo.IsInGroupLevels(4) Then str &= FitRight(Ts4, 15)
        If tsGrInfo.IsInGroupLevels(5) Then str &= FitRight(Ts5, 15)
        If tsGrInfo.IsInGroupLevels(6) Then str &= FitRight(Ts6, 15)
        If tsGrInfo.IsInGroupLevels(7) Then str &= FitRight(Ts7, 15)
        If tsGrInfo.IsInGroupLevels(8) Then str &= FitRight(Ts8, 15)
        If tsGrInfo.IsInGroupLevels(9) Then str &= FitRight(Ts9, 15)
        Return str
      End Get
    End Property
    Public Function GetFrequency() As Decimal
      Return _frequency
    End Function
    ''' <summary>
    ''' True only for the row built by NewTotalLine.
    ''' </summary>
    Public ReadOnly Property IsTotalLine() As Boolean
      Get
        Return _isTotal
      End Get
    End Property
    ''' <summary>
    ''' Case-insensitive, so "y" also counts as information.
    ''' </summary>
    Public ReadOnly Property IsInformation() As Boolean
      Get
        Return _isInformation.Equals("Y", StringComparison.OrdinalIgnoreCase)
      End Get
    End Property
    ''' <summary>
    ''' Offers the typed value to the parent list. Without a parent it returns False, and the D
    ''' setter then stores the raw text. When the parent handles the value and the line number it
    ''' reports back differs from this row's LineNo, this row's column is zeroed through SetQty. For
    ''' example, if D05 is typed on row 3 and the parent reports row 7, then row 3's D05 becomes 0.
    ''' When the parent handles the value, the calling setter stores nothing itself.
    ''' </summary>
    Private Function ParseAbbreviation(ByVal value As String, ByVal ColIdx As Integer) As Boolean
      Dim ou As Integer = LineNo
      If Me.Parent IsNot Nothing Then
        If DirectCast(Me.Parent, TSMs).ParseAbbreviation(value, ColIdx, ou) Then
          If LineNo <> ou Then
            SetQty(ColIdx, 0D)
          End If
          Return True
        End If
        Return False
      End If
      Return False
    End Function
    ''' <summary>
    ''' Returns the abbreviation text _display when the column's quantity is nonzero and equal to
    ''' _abbrQty. For example, with _abbrQty 8 a day holding 8 shows _display, while a day holding
    ''' 4, or 0, shows the number formatted by ToDec3Str.
    ''' </summary>
    Private Function Display(ByVal idx As Integer) As String
      Dim qty As SmartFloat = GetQty(idx)
      If Not String.IsNullOrEmpty(_display) AndAlso 0 <> qty.Float AndAlso qty.Float = _abbrQty Then
        Return _display
      Else
        Return qty.Float.ToDec3Str()
      End If
    End Function
    ''' <summary>
    ''' Setter order for every D column: Nothing becomes empty, then the parent's abbreviation
    ''' parser gets the first chance. Only when the parser declines does a changed value go into the
    ''' SmartFloat's Text, stamped with the current DefUnit, with change notification. The getter
    ''' goes through Display, so what is read back may be abbreviation text rather than the typed
    ''' string. D02..D31 differ only in the column index.
    ''' </summary>
    Public Property D01() As String
      Get
        Return Display(1)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D01", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 1) Then
          If Not _d01.Equals(value) Then
            _d01.Text = value
            _d01.Unit = Me.DefUnit
            PropertyHasChanged("D01")
          End If
        End If
      End Set
    End Property

    Public Property D02() As String
      Get
        Return Display(2)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D02", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 2) Then
          If Not _d02.Equals(value) Then
            _d02.Text = value
            _d02.Unit = Me.DefUnit
            PropertyHasChanged("D02")
          End If
        End If
      End Set
    End Property

    Public Property D03() As String
      Get
        Return Display(3)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D03", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 3) Then
          If Not _d03.Equals(value) Then
            _d03.Text = value
            _d03.Unit = Me.DefUnit
            PropertyHasChanged("D03")
          End If
        End If
      End Set
    End Property

    Public Property D04() As String
      Get
        Return Display(4)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D04", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 4) Then
          If Not _d04.Equals(value) Then
            _d04.Text = value
            _d04.Unit = Me.DefUnit
            PropertyHasChanged("D04")
          End If
        End If
      End Set
    End Property

    Public Property D05() As String
      Get
        Return Display(5)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D05", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 5) Then
          If Not _d05.Equals(value) Then
            _d05.Text = value
            _d05.Unit = Me.DefUnit
            PropertyHasChanged("D05")
          End If
        End If
      End Set
    End Property

    Public Property D06() As String
      Get
        Return Display(6)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D06", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 6) Then
          If Not _d06.Equals(value) Then
            _d06.Text = value
            _d06.Unit = Me.DefUnit
            PropertyHasChanged("D06")
          End If
        End If
      End Set
    End Property

    Public Property D07() As String
      Get
        Return Display(7)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D07", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 7) Then
          If Not _d07.Equals(value) Then
            _d07.Text = value
            _d07.Unit = Me.DefUnit
            PropertyHasChanged("D07")
          End If
        End If
      End Set
    End Property

    Public Property D08() As String
      Get
        Return Display(8)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D08", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 8) Then
          If Not _d08.Equals(value) Then
            _d08.Text = value
            _d08.Unit = Me.DefUnit
            PropertyHasChanged("D08")
          End If
        End If
      End Set
    End Property

    Public Property D09() As String
      Get
        Return Display(9)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D09", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 9) Then
          If Not _d09.Equals(value) Then
            _d09.Text = value
            _d09.Unit = Me.DefUnit
            PropertyHasChanged("D09")
          End If
        End If
      End Set
    End Property

    Public Property D10() As String
      Get
        Return Display(10)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D10", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 10) Then
          If Not _d10.Equals(value) Then
            _d10.Text = value
            _d10.Unit = Me.DefUnit
            PropertyHasChanged("D10")
          End If
        End If
      End Set
    End Property

    Public Property D11() As String
      Get
        Return Display(11)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D11", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 11) Then
          If Not _d11.Equals(value) Then
            _d11.Text = value
            _d11.Unit = Me.DefUnit
            PropertyHasChanged("D11")
          End If
        End If
      End Set
    End Property

    Public Property D12() As String
      Get
        Return Display(12)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D12", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 12) Then
          If Not _d12.Equals(value) Then
            _d12.Text = value
            _d12.Unit = Me.DefUnit
            PropertyHasChanged("D12")
          End If
        End If
      End Set
    End Property

    Public Property D13() As String
      Get
        Return Display(13)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D13", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 13) Then
          If Not _d13.Equals(value) Then
            _d13.Text = value
            _d13.Unit = Me.DefUnit
            PropertyHasChanged("D13")
          End If
        End If
      End Set
    End Property

    Public Property D14() As String
      Get
        Return Display(14)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D14", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 14) Then
          If Not _d14.Equals(value) Then
            _d14.Text = value
            _d14.Unit = Me.DefUnit
            PropertyHasChanged("D14")
          End If
        End If
      End Set
    End Property

    Public Property D15() As String
      Get
        Return Display(15)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D15", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 15) Then
          If Not _d15.Equals(value) Then
            _d15.Text = value
            _d15.Unit = Me.DefUnit
            PropertyHasChanged("D15")
          End If
        End If
      End Set
    End Property

    Public Property D16() As String
      Get
        Return Display(16)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D16", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 16) Then
          If Not _d16.Equals(value) Then
            _d16.Text = value
            _d16.Unit = Me.DefUnit
            PropertyHasChanged("D16")
          End If
        End If
      End Set
    End Property

    Public Property D17() As String
      Get
        Return Display(17)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D17", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 17) Then
          If Not _d17.Equals(value) Then
            _d17.Text = value
            _d17.Unit = Me.DefUnit
            PropertyHasChanged("D17")
          End If
        End If
      End Set
    End Property

    Public Property D18() As String
      Get
        Return Display(18)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D18", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 18) Then
          If Not _d18.Equals(value) Then
            _d18.Text = value
            _d18.Unit = Me.DefUnit
            PropertyHasChanged("D18")
          End If
        End If
      End Set
    End Property

    Public Property D19() As String
      Get
        Return Display(19)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D19", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 19) Then
          If Not _d19.Equals(value) Then
            _d19.Text = value
            _d19.Unit = Me.DefUnit
            PropertyHasChanged("D19")
          End If
        End If
      End Set
    End Property

    Public Property D20() As String
      Get
        Return Display(20)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D20", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 20) Then
          If Not _d20.Equals(value) Then
            _d20.Text = value
            _d20.Unit = Me.DefUnit
            PropertyHasChanged("D20")
          End If
        End If
      End Set
    End Property

    Public Property D21() As String
      Get
        Return Display(21)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D21", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 21) Then
          If Not _d21.Equals(value) Then
            _d21.Text = value
            _d21.Unit = Me.DefUnit
            PropertyHasChanged("D21")
          End If
        End If
      End Set
    End Property

    Public Property D22() As String
      Get
        Return Display(22)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D22", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 22) Then
          If Not _d22.Equals(value) Then
            _d22.Text = value
            _d22.Unit = Me.DefUnit
            PropertyHasChanged("D22")
          End If
        End If
      End Set
    End Property

    Public Property D23() As String
      Get
        Return Display(23)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D23", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 23) Then
          If Not _d23.Equals(value) Then
            _d23.Text = value
            _d23.Unit = Me.DefUnit
            PropertyHasChanged("D23")
          End If
        End If
      End Set
    End Property

    Public Property D24() As String
      Get
        Return Display(24)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D24", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 24) Then
          If Not _d24.Equals(value) Then
            _d24.Text = value
            _d24.Unit = Me.DefUnit
            PropertyHasChanged("D24")
          End If
        End If
      End Set
    End Property

    Public Property D25() As String
      Get
        Return Display(25)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D25", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 25) Then
          If Not _d25.Equals(value) Then
            _d25.Text = value
            _d25.Unit = Me.DefUnit
            PropertyHasChanged("D25")
          End If
        End If
      End Set
    End Property

    Public Property D26() As String
      Get
        Return Display(26)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D26", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 26) Then
          If Not _d26.Equals(value) Then
            _d26.Text = value
            _d26.Unit = Me.DefUnit
            PropertyHasChanged("D26")
          End If
        End If
      End Set
    End Property

    Public Property D27() As String
      Get
        Return Display(27)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D27", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 27) Then
          If Not _d27.Equals(value) Then
            _d27.Text = value
            _d27.Unit = Me.DefUnit
            PropertyHasChanged("D27")
          End If
        End If
      End Set
    End Property

    Public Property D28() As String
      Get
        Return Display(28)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D28", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 28) Then
          If Not _d28.Equals(value) Then
            _d28.Text = value
            _d28.Unit = Me.DefUnit
            PropertyHasChanged("D28")
          End If
        End If
      End Set
    End Property

    Public Property D29() As String
      Get
        Return Display(29)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D29", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 29) Then
          If Not _d29.Equals(value) Then
            _d29.Text = value
            _d29.Unit = Me.DefUnit
            PropertyHasChanged("D29")
          End If
        End If
      End Set
    End Property

    Public Property D30() As String
      Get
        Return Display(30)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D30", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 30) Then
          If Not _d30.Equals(value) Then
            _d30.Text = value
            _d30.Unit = Me.DefUnit
            PropertyHasChanged("D30")
          End If
        End If
      End Set
    End Property

    Public Property D31() As String
      Get
        Return Display(31)
      End Get
      Set(ByVal value As String)
        CanWriteProperty("D31", True)
        If value Is Nothing Then
          value = String.Empty
        End If
        If Not ParseAbbreviation(value, 31) Then
          If Not _d31.Equals(value) Then
            _d31.Text = value
            _d31.Unit = Me.DefUnit
            PropertyHasChanged("D31")
          End If
        End If
      End Set
    End Property

    ''' <summary>
    ''' SD01..SD31 return the raw decimal of each day column and never the abbreviation text that
    ''' Display may substitute.
    ''' </summary>
    Public ReadOnly Property SD01() As Decimal
      Get
        Return _d01.Float
      End Get
    End Property

    Public ReadOnly Property SD02() As Decimal
      Get
        Return _d02.Float
      End Get
    End Property

    Public ReadOnly Property SD03() As Decimal
      Get
        Return _d03.Float
      End Get
    End Property

    Public ReadOnly Property SD04() As Decimal
      Get
        Return _d04.Float
      End Get
    End Property

    Public ReadOnly Property SD05() As Decimal
      Get
        Return _d05.Float
      End Get
    End Property

    Public ReadOnly Property SD06() As Decimal
      Get
        Return _d06.Float
      End Get
    End Property

    Public ReadOnly Property SD07() As Decimal
      Get
        Return _d07.Float
      End Get
    End Property

    Public ReadOnly Property SD08() As Decimal
      Get
        Return _d08.Float
      End Get
    End Property

    Public ReadOnly Property SD09() As Decimal
      Get
        Return _d09.Float
      End Get
    End Property

    Public ReadOnly Property SD10() As Decimal
      Get
        Return _d10.Float
      End Get
    End Property

    Public ReadOnly Property SD11() As Decimal
      Get
        Return _d11.Float
      End Get
    End Property

    Public ReadOnly Property SD12() As Decimal
      Get
        Return _d12.Float
      End Get
    End Property

    Public ReadOnly Property SD13() As Decimal
      Get
        Return _d13.Float
      End Get
    End Property

    Public ReadOnly Property SD14() As Decimal
      Get
        Return _d14.Float
      End Get
    End Property

    Public ReadOnly Property SD15() As Decimal
      Get
        Return _d15.Float
      End Get
    End Property

    Public ReadOnly Property SD16() As Decimal
      Get
        Return _d16.Float
      End Get
    End Property

    Public ReadOnly Property SD17() As Decimal
      Get
        Return _d17.Float
      End Get
    End Property

    Public ReadOnly Property SD18() As Decimal
      Get
        Return _d18.Float
      End Get
    End Property

    Public ReadOnly Property SD19() As Decimal
      Get
        Return _d19.Float
      End Get
    End Property

    Public ReadOnly Property SD20() As Decimal
      Get
        Return _d20.Float
      End Get
    End Property

    Public ReadOnly Property SD21() As Decimal
      Get
        Return _d21.Float
      End Get
    End Property

    Public ReadOnly Property SD22() As Decimal
      Get
        Return _d22.Float
      End Get
    End Property

    Public ReadOnly Property SD23() As Decimal
      Get
        Return _d23.Float
      End Get
    End Property

    Public ReadOnly Property SD24() As Decimal
      Get
        Return _d24.Float
      End Get
    End Property

    Public ReadOnly Property SD25() As Decimal
      Get
        Return _d25.Float
      End Get
    End Property

    Public ReadOnly Property SD26() As Decimal
      Get
        Return _d26.Float
      End Get
    End Property

    Public ReadOnly Property SD27() As Decimal
      Get
        Return _d27.Float
      End Get
    End Property

    Public ReadOnly Property SD28() As Decimal
      Get
        Return _d28.Float
      End Get
    End Property

    Public ReadOnly Property SD29() As Decimal
      Get
        Return _d29.Float
      End Get
    End Property

    Public ReadOnly Property SD30() As Decimal
      Get
        Return _d30.Float
      End Get
    End Property

    Public ReadOnly Property SD31() As Decimal
      Get
        Return _d31.Float
      End Get
    End Property

#End Region

    ''' <summary>
    ''' CSLA uses this value as the object's identity, so two rows with the same line number count
    ''' as the same object.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
      Return _lineNo
    End Function

    ''' <summary>
    ''' Converts the argument to text, trims it and reads it as an integer, so it accepts anything
    ''' whose ToString yields the line number. Row 5 compared with "7" gives -1, with 5 gives 0, and
    ''' with 2 gives 1. A Nothing argument fails at ToString.
    ''' </summary>
    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
      Dim tmpIDStr As String = IDObject.ToString
      Dim tmpId As Integer = tmpIDStr.Trim.ToInteger()
      If _lineNo < tmpId Then
        Return -1
      End If
      If _lineNo > tmpId Then
        Return 1
      End If
      Return 0
    End Function

#End Region

#Region " Validation Rules "
    ''' <summary>
    ''' Lets the parent list re-run all of this row's rules, for example after the list's employee
    ''' code has been set.
    ''' </summary>
    Friend Sub CheckRules()
      ValidationRules.CheckRules()
    End Sub
    ''' <summary>
    ''' Rows are rejected until the parent list has an employee code. The employee's Suspend flag
    ''' "S" yields the CLOSED message and "C" yields the SUSPENDED message, each formatted with the
    ''' employee code. A failing rule makes the row invalid, and InsertUpdateTSH then skips it.
    ''' Total lines always pass.
    ''' </summary>
    Private Shared Function CheckEmplCode(ByVal target As Object, ByVal e As Validation.RuleArgs) As Boolean
      Dim tsmLine As TSM = CType(target, TSM)
      If tsmLine._isTotal Then Return True
      If tsmLine.Parent Is Nothing Then
        e.Description = ResStr("Please select employee first")
        Return False
      End If
      Dim tsms As TSMs = CType(tsmLine.Parent, TSMs)
      If String.IsNullOrEmpty(tsms.EmplCode) Then
        e.Description = ResStr("Please select employee first")
        Return False
      End If
      Dim nvEmpl As EMPInfo = EMPInfoList.GetEMPInfo(tsms.EmplCode)
      If nvEmpl.Suspend.Equals("S", StringComparison.OrdinalIgnoreCase) Then
        e.Description = String.Format(ResStr("CLOSED"), ResStr("EMP"), nvEmpl.EmplCode)
        Return False
      End If
      If nvEmpl.Suspend.Equals("C", StringComparison.OrdinalIgnoreCase) Then
        e.Description = String.Format(ResStr("SUSPENDED"), ResStr("EMP"), nvEmpl.EmplCode)
        Return False
      End If
      Return True
    End Function
    Private Sub AddSharedCommonRules()
      ' Registered with priority 1 on Descriptn, so the message appears on that property rather
      ' than on the day columns.
      ValidationRules.AddRule(New Validation.RuleHandler(AddressOf CheckEmplCode), "Descriptn", 1)

    End Sub

    ''' <summary>
    ''' The shared rule is added before the base rules are added.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      AddSharedCommonRules()
      MyBase.AddBusinessRules()
    End Sub

#End Region

#Region "Authorization Rules"

#End Region

#Region " Factory Methods "

    Friend Shared Function NewTSM(ByVal pLineNo As Integer) As TSM
      Return New TSM(pLineNo)
    End Function
    ''' <summary>
    ''' Line number 0, flagged as total, and marked old so it is neither new nor dirty; the guard at
    ''' the top of InsertUpdateTSH therefore never writes it.
    ''' </summary>
    Friend Shared Function NewTotalLine() As TSM
      Dim totalLine As New TSM(0)
      totalLine._isTotal = True
      totalLine.MarkOld()
      Return totalLine
    End Function

    ''' <summary>
    ''' Exposes CSLA's protected MarkOld to the parent list, clearing this row's new and dirty
    ''' state.
    ''' </summary>
    Friend Sub MarkMeAsOld()
      Me.MarkOld()
    End Sub


#End Region
#Region " Insert - Update From Parent "

    ''' <summary>
    ''' Saves the row day by day into TSH records. It does nothing for a total, clean or invalid
    ''' row, or when no parent list is available. For each of the 31 columns it finds the newest
    ''' existing record for the same employee, period, date and group with SITE 'TSM', then updates
    ''' it or creates a new one, and finally deletes older records with the same key. Each column is
    ''' handled independently, so a skipped day does not stop the loop.
    ''' </summary>
    Friend Sub InsertUpdateTSH(ByVal cn As SqlClient.SqlConnection, ByVal pParent As TSMs)
      If _isTotal OrElse Not IsDirty() Then
        Return
      End If
      If Not IsValid Then
        Return
      End If
      If pParent Is Nothing Then
        pParent = CType(Me.Parent, TSMs)
      End If
      If pParent Is Nothing Then
        Return
      End If

      Dim tsGrInfo As HRBDInfo = HRBDInfo.GetHRBDInfo
      Dim tsGroupFields As String = tsGrInfo.Get_TsGroup_CombinedFields
      Dim pk As Integer
      Dim ts As Date
      Dim tshItem As TSH
      For idx As Integer = 1 To 31
        ' Quantity and unit come from the SmartFloat, not from the displayed text, so a column
        ' shown as an abbreviation still saves its number.
        Dim qty As Decimal = Me.GetQty(idx).Float
        Dim unit As String = Me.GetQty(idx).Unit

        pk = 0
        ' The date for each column comes from the parent list, which keeps the column-to-date
        ' mapping in one place.
        ts = pParent.DateOfColumn(idx)
        Using cmdHd As SqlClient.SqlCommand = cn.CreateSQLCommand
          ' The business-entity code is appended to the table name, and period and date are
          ' spliced in as formatted literals; the employee code and group key are bound as
          ' parameters.
          cmdHd.CommandText = <Script><![CDATA[SELECT MAX(LINE_NO) FROM velvatix_HR_TIMESHEET]]><%= velvatix.Helper.Context.velvatixContext.CurrentBECode %><![CDATA[ 
                                     WHERE EMPL_CODE=@EmplCode AND PERIOD=]]><%= pParent.SPeriod.toSunPeriod %><![CDATA[ AND TIMESHEET_DATE=]]><%= ts.ToSunDate %><![CDATA[
                                     AND ]]><%= tsGroupFields %><![CDATA[=@TsGroup AND SITE='TSM']]></Script>.Value.Trim
          cmdHd.Parameters.AddWithValue("@EmplCode", pParent.EmplCode)
          cmdHd.Parameters.AddWithValue("@TsGroup", TsGroup_DB)
          ' A missing maximum comes back as DBNull or Nothing and is turned into 0 here, which
          ' means no existing record was found.
          pk = DNz(cmdHd.ExecuteScalar, "0").ToInteger
        End Using
        tshItem = Nothing
        If pk > 0 Then
          tshItem = TSH.GetTSH(pk)
          ' bo nhung con approved roi
          If tshItem.TsStatus.MatchesRegExp("Approved", True) Then
            Continue For
          End If
        Else
          ' A day with no existing record and zero quantity is skipped, so empty days create no
          ' rows. A day with an existing record and zero quantity is still updated to "0".
          If qty = 0 Then
            Continue For
          End If
          tshItem = TSH.BlankTSH
        End If
        tshItem.EmplCode = pParent.EmplCode
        tshItem.TimesheetDate = ts.ToSunDate
        tshItem.Period = pParent.Period
        ' Timesheet number is the employee code, an underscore and the formatted period, for
        ' example "E01_" followed by the period text.
        tshItem.TimesheetNo = String.Format("{0}_{1}", tshItem.EmplCode, pParent.SPeriod.toSunPeriod)
        tshItem.Qty = CStr(qty)
        tshItem.Unit = unit
        ' Grouping levels are always written. Levels outside the group are written only on new
        ' records, so an existing record keeps its own values there. The match used only grouping
        ' levels, so those are the only ones known to agree.
        If tsGrInfo.IsInGroupLevels(0) OrElse tshItem.IsNew Then tshItem.Ts0 = _ts0
        If tsGrInfo.IsInGroupLevels(1) OrElse tshItem.IsNew Then tshItem.Ts1 = _ts1
        If tsGrInfo.IsInGroupLevels(2) OrElse tshItem.IsNew Then tshItem.Ts2 = _ts2
        If tsGrInfo.IsInGroupLevels(3) OrElse tshItem.IsNew Then tshItem.Ts3 = _ts3
        If tsGrInfo.IsInGroupLevels(4) OrElse tshItem.IsNew Then tshItem.Ts4 = _ts4
        If tsGrInfo.IsInGroupLevels(5) OrElse tshItem.IsNew Then tshItem.Ts5 = _ts5
        If tsGrInfo.IsInGroupLevels(6) OrElse tshItem.IsNew Then tshItem.Ts6 = _ts6
        If tsGrInfo.IsInGroupLevels(7) OrElse tshItem.IsNew Then tshItem.Ts7 = _ts7
        If tsGrInfo.IsInGroupLevels(8) OrElse tshItem.IsNew Then tshItem.Ts8 = _ts8
        If tsGrInfo.IsInGroupLevels(9) OrElse tshItem.IsNew Then tshItem.Ts9 = _ts9
        ' An existing record that did not change is neither inserted nor updated.
        If tshItem.IsNew Then
          tshItem.Insert_Child_From_TSM()
        ElseIf tshItem.IsDirty Then
          tshItem.Update_Child_From_TSM()
        End If
        If pk > 0 Then
          Using cmd2 As SqlClient.SqlCommand = cn.CreateSQLCommand
            cmd2.CommandType = CommandType.Text
            cmd2.CommandText = <Script><![CDATA[DELETE velvatix_HR_TIMESHEET]]><%= velvatix.Helper.Context.velvatixContext.CurrentBECode %><![CDATA[ 
                                     WHERE EMPL_CODE=@EmplCode AND PERIOD=]]><%= pParent.SPeriod.toSunPeriod %><![CDATA[ AND TIMESHEET_DATE=]]><%= ts.ToSunDate %><![CDATA[ AND LINE_NO < ]]><%= tshItem.LineNo %><![CDATA[ 
                                     AND ]]><%= tsGroupFields %><![CDATA[=@TsGroup AND SITE='TSM']]></Script>.Value.Trim
            cmd2.Parameters.AddWithValue("@EmplCode", pParent.EmplCode)
            cmd2.Parameters.AddWithValue("@TsGroup", TsGroup_DB)
            pk = DNz(cmd2.ExecuteScalar, "0").ToInteger
          End Using
        End If
      Next
    End Sub

    Friend Sub DeleteTSH(ByVal cn As SqlClient.SqlConnection, ByVal parentList As TSMs)
    End Sub


#End Region
#Region " Load from TSHInfo "
    ''' <summary>
    ''' Adds TSHInfo quantities into the day columns. The window runs from the parent's start date
    ''' to one month later minus one day: starting 15 January, it covers 15 January to 14 February,
    ''' and 20 January goes to column 6. The window is never longer than 31 days, so the index stays
    ''' within 1..31. Dates outside it are ignored, and several entries on the same day add up. Each
    ''' SetQty raises a change notification, so the row ends up dirty unless the caller marks it
    ''' old.
    ''' </summary>
    Friend Sub LoadValuesFrom(ByVal tshList As List(Of TSHInfo))
      Dim parentList As TSMs = DirectCast(Me.Parent, TSMs)
      If parentList Is Nothing Then
        Return
      End If
      Dim pStart As Date = parentList._startDate.Date
      Dim pEnd As Date = parentList._startDate.Date.AddMonths(1).AddDays(-1)
      For Each tt As TSHInfo In tshList
        Dim ts As Date = tt._timesheetDate.Date
        If ts < pStart OrElse ts > pEnd Then Continue For
        Dim idx As Integer = (ts - pStart).Days + 1
        Dim qty As Decimal = Me.GetQty(idx).Float
        qty += tt.SQty
        SetQty(idx, qty)
      Next
    End Sub

    ''' <summary>
    ''' Writes the number straight into Float, bypassing Text, and passes pUnit to StrUtilities.Nz
    ''' with the column's current unit as the fallback. It then raises the change for the matching
    ''' property name, so colIdx 7 notifies "D07". An index outside 1..31 changes nothing and raises
    ''' no notification.
    ''' </summary>
    Friend Sub SetQty(ByVal colIdx As Integer, ByVal value As Decimal, Optional ByVal pUnit As String = "")
      Select Case colIdx
        Case 1 : _d01.Float = value : _d01.Unit = StrUtilities.Nz(pUnit, _d01.Unit)
        Case 2 : _d02.Float = value : _d02.Unit = StrUtilities.Nz(pUnit, _d02.Unit)
        Case 3 : _d03.Float = value : _d03.Unit = StrUtilities.Nz(pUnit, _d03.Unit)
        Case 4 : _d04.Float = value : _d04.Unit = StrUtilities.Nz(pUnit, _d04.Unit)
        Case 5 : _d05.Float = value : _d05.Unit = StrUtilities.Nz(pUnit, _d05.Unit)
        Case 6 : _d06.Float = value : _d06.Unit = StrUtilities.Nz(pUnit, _d06.Unit)
        Case 7 : _d07.Float = value : _d07.Unit = StrUtilities.Nz(pUnit, _d07.Unit)
        Case 8 : _d08.Float = value : _d08.Unit = StrUtilities.Nz(pUnit, _d08.Unit)
        Case 9 : _d09.Float = value : _d09.Unit = StrUtilities.Nz(pUnit, _d09.Unit)
        Case 10 : _d10.Float = value : _d10.Unit = StrUtilities.Nz(pUnit, _d10.Unit)
        Case 11 : _d11.Float = value : _d11.Unit = StrUtilities.Nz(pUnit, _d11.Unit)
        Case 12 : _d12.Float = value : _d12.Unit = StrUtilities.Nz(pUnit, _d12.Unit)
        Case 13 : _d13.Float = value : _d13.Unit = StrUtilities.Nz(pUnit, _d13.Unit)
        Case 14 : _d14.Float = value : _d14.Unit = StrUtilities.Nz(pUnit, _d14.Unit)
        Case 15 : _d15.Float = value : _d15.Unit = StrUtilities.Nz(pUnit, _d15.Unit)
        Case 16 : _d16.Float = value : _d16.Unit = StrUtilities.Nz(pUnit, _d16.Unit)
        Case 17 : _d17.Float = value : _d17.Unit = StrUtilities.Nz(pUnit, _d17.Unit)
        Case 18 : _d18.Float = value : _d18.Unit = StrUtilities.Nz(pUnit, _d18.Unit)
        Case 19 : _d19.Float = value : _d19.Unit = StrUtilities.Nz(pUnit, _d19.Unit)
        Case 20 : _d20.Float = value : _d20.Unit = StrUtilities.Nz(pUnit, _d20.Unit)
        Case 21 : _d21.Float = value : _d21.Unit = StrUtilities.Nz(pUnit, _d21.Unit)
        Case 22 : _d22.Float = value : _d22.Unit = StrUtilities.Nz(pUnit, _d22.Unit)
        Case 23 : _d23.Float = value : _d23.Unit = StrUtilities.Nz(pUnit, _d23.Unit)
        Case 24 : _d24.Float = value : _d24.Unit = StrUtilities.Nz(pUnit, _d24.Unit)
        Case 25 : _d25.Float = value : _d25.Unit = StrUtilities.Nz(pUnit, _d25.Unit)
        Case 26 : _d26.Float = value : _d26.Unit = StrUtilities.Nz(pUnit, _d26.Unit)
        Case 27 : _d27.Float = value : _d27.Unit = StrUtilities.Nz(pUnit, _d27.Unit)
        Case 28 : _d28.Float = value : _d28.Unit = StrUtilities.Nz(pUnit, _d28.Unit)
        Case 29 : _d29.Float = value : _d29.Unit = StrUtilities.Nz(pUnit, _d29.Unit)
        Case 30 : _d30.Float = value : _d30.Unit = StrUtilities.Nz(pUnit, _d30.Unit)
        Case 31 : _d31.Float = value : _d31.Unit = StrUtilities.Nz(pUnit, _d31.Unit)
      End Select
      If 1 <= colIdx AndAlso colIdx <= 31 Then PropertyHasChanged(String.Format("D{0:00}", colIdx))
    End Sub

    ''' <summary>
    ''' Index-to-field map shared by Display, ParseAbbreviation's callers, LoadValuesFrom and
    ''' InsertUpdateTSH. An index outside 1..31 yields a new zero SmartFloat instead of an error.
    ''' </summary>
    Friend Function GetQty(ByVal colIdx As Integer) As SmartFloat
      Select Case colIdx
        Case 1 : Return _d01
        Case 2 : Return _d02
        Case 3 : Return _d03
        Case 4 : Return _d04
        Case 5 : Return _d05
        Case 6 : Return _d06
        Case 7 : Return _d07
        Case 8 : Return _d08
        Case 9 : Return _d09
        Case 10 : Return _d10
        Case 11 : Return _d11
        Case 12 : Return _d12
        Case 13 : Return _d13
        Case 14 : Return _d14
        Case 15 : Return _d15
        Case 16 : Return _d16
        Case 17 : Return _d17
        Case 18 : Return _d18
        Case 19 : Return _d19
        Case 20 : Return _d20
        Case 21 : Return _d21
        Case 22 : Return _d22
        Case 23 : Return _d23
        Case 24 : Return _d24
        Case 25 : Return _d25
        Case 26 : Return _d26
        Case 27 : Return _d27
        Case 28 : Return _d28
        Case 29 : Return _d29
        Case 30 : Return _d30
        Case 31 : Return _d31
        Case Else
          Return New SmartFloat(0D)
      End Select
    End Function
#End Region


    <Serializable()> _
    Private Class Criteria
    End Class


  End Class

End Namespace
