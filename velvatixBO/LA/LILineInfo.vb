' Describes one read-only journal-line mapping and builds from it a query description (QD) that
' extracts journal lines from a source table. The private constructor reads the code and line
' number from the record's key fields. It reads one text per output column from the record's XML
' payload. BuildQD picks the source, key filter and IMPORT_KEY column from the lookup code. It
' then maps each column text to an empty literal, an expression (leading '='), or a source column
' name. FillLedgerJournal orders the key range, runs that QD and turns each returned row into a
' JILine. GetIdValue and CompareTo share the identity format 'code:lineNo'.
Imports Csla
Imports velvatix.Helper
Imports velvatix.Helper.spcExtensions
Imports velvatix.Helper.StrUtilities
Imports System.Text.RegularExpressions
Imports velvatix.BO.BusinessRules

Namespace LA
  ''' <summary>
  ''' A CSLA read-only business object, so no member here changes its state after construction;
  ''' every value comes from the private constructor or from EmptyLILineInfo. It is sortable through
  ''' IComparable against 'code:lineNo' ids and exposes its code through IInfo.
  ''' </summary>
  <Serializable()> _
  Public Class LILineInfo
    Inherits ReadOnlyBase(Of LILineInfo)
    Implements IComparable
    Implements IInfo

    ''' <summary>
    ''' Column mapping texts read from the XML payload, one per output column. A blank text gives an
    ''' empty literal, a text starting with '=' gives an expression, and any other text names a
    ''' source column.
    ''' </summary>
    Private _extDescriptn1 As String = String.Empty
    Private _extDescriptn2 As String = String.Empty
    Private _extDescriptn3 As String = String.Empty
    Private _extDescriptn4 As String = String.Empty
    Private _extDescriptn5 As String = String.Empty
    Private _extDescriptn6 As String = String.Empty
    Private _docNumPref1 As String = String.Empty
    Private _docNumPref2 As String = String.Empty
    Private _docNumPref3 As String = String.Empty
    Private _docNumPref4 As String = String.Empty
    Private _docNumber1 As String = String.Empty
    Private _docNumber2 As String = String.Empty
    Private _docNumber3 As String = String.Empty
    Private _docNumber4 As String = String.Empty
    Private _doc1Datetime As String = String.Empty
    Private _doc2Datetime As String = String.Empty
    Private _doc3Datetime As String = String.Empty
    Private _doc4Datetime As String = String.Empty
    Private _extDate0 As String = String.Empty
    Private _extDate1 As String = String.Empty
    Private _extDate2 As String = String.Empty
    Private _extDate3 As String = String.Empty
    Private _extDate4 As String = String.Empty
    Private _extDesc0 As String = String.Empty
    Private _extDesc1 As String = String.Empty
    Private _extDesc2 As String = String.Empty
    Private _extDesc3 As String = String.Empty
    Private _extDesc4 As String = String.Empty
    Private _memoAmt As String = String.Empty

    ''' <summary>
    ''' The code and line number together form the identity (see GetIdValue) and, through FitRight,
    ''' the QD's id.
    ''' </summary>
    Private _liCode As String = String.Empty
    Private _lineNo As String = String.Empty
    ''' <summary>
    ''' Chooses the source and key filter in BuildQD; recognised values are _ME, GRN, AINV, RESID,
    ''' ARJ and SOD.
    ''' </summary>
    Private _lookUp As String = String.Empty
    ''' <summary>
    ''' Set from the record's UPDATED text in the constructor and exposed only as text through
    ''' Updated.
    ''' </summary>
    Private _updated As velvatix.Helper.SmartDate = Nothing

    ''' <summary>
    ''' Mapping texts for the main journal columns. The constructor trims each of them fully, except
    ''' _treference and _descriptn, which keep leading spaces because only TrimEnd is applied.
    ''' </summary>
    Private _jrnalType As String = String.Empty
    Private _jrnalSrce As String = String.Empty
    Private _treference As String = String.Empty
    Private _period As String = String.Empty
    Private _transDate As String = String.Empty
    Private _entryDate As String = String.Empty
    Private _dueDate As String = String.Empty
    Private _descriptn As String = String.Empty
    Private _accntCode As String = String.Empty
    Private _assetCode As String = String.Empty
    Private _assetSub As String = String.Empty
    Private _assetInd As String = String.Empty
    Private _convCode As String = String.Empty
    Private _convRate As String = String.Empty
    Private _otherAmt As String = String.Empty
    Private _amount As String = String.Empty
    Private _dc As String = String.Empty
    Private _analT0 As String = String.Empty
    Private _analT1 As String = String.Empty
    Private _analT2 As String = String.Empty
    Private _analT3 As String = String.Empty
    Private _analT4 As String = String.Empty
    Private _analT5 As String = String.Empty
    Private _analT6 As String = String.Empty
    Private _analT7 As String = String.Empty
    Private _analT8 As String = String.Empty
    Private _analT9 As String = String.Empty
    ''' <summary>
    ''' WorkSpace mappings differ from the others in BuildQD: when blank, no column is added at all
    ''' rather than an empty literal.
    ''' </summary>
    Private _workSpace0 As String = String.Empty
    Private _workSpace1 As String = String.Empty
    Private _workSpace2 As String = String.Empty
    Private _workSpace3 As String = String.Empty
    Private _workSpace4 As String = String.Empty
    Private _workSpace5 As String = String.Empty
    Private _workSpace6 As String = String.Empty
    Private _workSpace7 As String = String.Empty
    Private _workSpace8 As String = String.Empty
    Private _workSpace9 As String = String.Empty
    ''' <summary>
    ''' Restricts _ME lookups to one indicator: exactly 'R' (any case) filters RI_IND to R, exactly
    ''' 'I' filters it to I.
    ''' </summary>
    Private _applyFor As String = String.Empty

    ''' <summary>
    ''' Builds a column whose expression is the literal '' and whose alias is LedgerField. The empty
    ''' output column still exists, so every non-WorkSpace column appears in the QD even when
    ''' nothing is mapped.
    ''' </summary>
    Private Function GetDefaultFieldOf(LedgerField As String) As SQLBuilder.Field
      Dim expField As New SQLBuilder.Field("", LedgerField, LedgerField, "", False)
      expField.Expression = "''"
      Return expField
    End Function

    ''' <summary>
    ''' Turns an '='-prefixed mapping into an expression column, reading the mapping through the
    ''' public property whose name equals LedgerField.
    ''' </summary>
    Private Function GetExpressionFieldOf(LedgerField As String) As SQLBuilder.Field
      Dim expField As New SQLBuilder.Field("", LedgerField, LedgerField, "", False)
      ' CallByName needs a readable member named exactly LedgerField on this object; the alias
      ' passed by BuildQD is therefore always also a property name, e.g. 'AnalT3' reads AnalT3 and
      ' 'D_C' reads D_C.
      expField.Expression = CallByName(Me, LedgerField, CallType.Get).ToString
      ' Only the single leading '=' is removed: '=A.X+1' becomes 'A.X+1', and '==X' becomes '=X'.
      expField.Expression = Regex.Replace(expField.Expression, "^=", String.Empty)
      Return expField
    End Function

    ' return the QD for the given id
    Public Function BuildQD(KeyFrom As String, Optional KeyTo As String = "") As SQLBuilder.QD

      ' With no KeyTo, the range collapses to the single key KeyFrom..KeyFrom, so every filter
      ' below always receives a bounded range.
      Dim OneKey As Boolean = String.IsNullOrEmpty(KeyTo)
      If OneKey Then KeyTo = KeyFrom

      ' The QD id joins _liCode and _lineNo, each passed through FitRight with width 5 and a space
      ' fill character.
      Dim qd As SQLBuilder.QD = SQLBuilder.QD.NewQD(Helper.StrUtilities.FitRight(_liCode, 5, " "c) & Helper.StrUtilities.FitRight(_lineNo, 5, " "c))

      qd.Descriptn = _lineNo
      ' GRN and AINV both resolve to POD here, matching their POD\ filter columns below; every
      ' other lookup uses its own name as the source.
      qd.AnalQ0 = GetMyDataSourceID()

      qd._Description_As_Output_Alias = True

      ' filters
      Select Case _lookUp
        ' For each known lookup, the key range filters one column of the source. That same column
        ' is added under the alias IMPORT_KEY, so each row carries the key it was selected by. An
        ' unrecognised or empty lookup adds neither a filter nor IMPORT_KEY.
        Case "_ME"
          ' Keys are converted to integers and zero-padded to five digits so text ranges sort like
          ' numbers. For example, '7'..'120' becomes '00007'..'00120'; as unpadded text '7' sorts
          ' after '120'.
          KeyFrom = String.Format("{0:00000}", spcExtensions.ToInteger(KeyFrom))
          KeyTo = String.Format("{0:00000}", spcExtensions.ToInteger(KeyTo))
          qd.AddFilter("_ME\BATCH_NO", "", KeyFrom, KeyTo)
          qd.AddSelectedField(New SQLBuilder.Field("", "_ME\BATCH_NO", "IMPORT_KEY", "", False))
          ' ReceiveOnly and IssueOnly cannot both be true. When _applyFor is neither exactly R nor
          ' exactly I, no RI_IND filter is added.
          If ReceiveOnly Then
            qd.AddFilter("_ME\RI_IND", "", "R", "")

          ElseIf IssueOnly Then
            qd.AddFilter("_ME\RI_IND", "", "I", "")

          End If

        Case "GRN"
          ' GRN and AINV pad to ten digits instead of five, e.g. '42' becomes '0000000042'.
          KeyFrom = String.Format("{0:0000000000}", spcExtensions.ToInteger(KeyFrom))
          KeyTo = String.Format("{0:0000000000}", spcExtensions.ToInteger(KeyTo))
          qd.AddFilter("POD\GRN_REF", "", KeyFrom, KeyTo)
          qd.AddSelectedField(New SQLBuilder.Field("", "POD\GRN_REF", "IMPORT_KEY", "", False))

        Case "AINV"
          KeyFrom = String.Format("{0:0000000000}", spcExtensions.ToInteger(KeyFrom))
          KeyTo = String.Format("{0:0000000000}", spcExtensions.ToInteger(KeyTo))
          qd.AddFilter("POD\HIGH_REF", "", KeyFrom, KeyTo)
          qd.AddSelectedField(New SQLBuilder.Field("", "POD\HIGH_REF", "IMPORT_KEY", "", False))

        ' RESID and SOD use the keys exactly as given, with no integer conversion or padding.
        Case "RESID"
          qd.AddFilter("RESID\PROFORMA_NO", "", KeyFrom, KeyTo)
          qd.AddSelectedField(New SQLBuilder.Field("", "RESID\PROFORMA_NO", "IMPORT_KEY", "", False))

        ' Besides the journal-number range, ARJ adds a fixed OTHER_DP filter with the value '!'
        ' and two JRNAL_TYPE filters, one for CRJ and one for DPS.
        Case "ARJ"
          qd.AddFilter("ARJ\JRNAL_NO", "", KeyFrom, KeyTo)
          qd.AddFilter("ARJ\OTHER_DP", "", "!", "")
          qd.AddFilter("ARJ\JRNAL_TYPE", "", "CRJ", "")
          qd.AddFilter("ARJ\JRNAL_TYPE", "", "DPS", "")
          qd.AddSelectedField(New SQLBuilder.Field("", "ARJ\JRNAL_NO", "IMPORT_KEY", "", False))

        Case "SOD"
          qd.AddFilter("SOD\INV_NO", "", KeyFrom, KeyTo)
          qd.AddSelectedField(New SQLBuilder.Field("", "SOD\INV_NO", "IMPORT_KEY", "", False))

      End Select

      ' Each column below follows the same three-way rule on its mapping text. A null, empty or
      ' whitespace-only text adds GetDefaultFieldOf (literal ''). A text starting with '=' adds
      ' GetExpressionFieldOf. Any other text is used as the source column name, with the output
      ' alias fixed to the column's own name. The order of these calls sets the order in which
      ' columns are added to the QD.
      With qd
        ' The IsNullOrEmpty test comes first so that Trim is never called on a null reference.
        If String.IsNullOrEmpty(_analT0) OrElse String.IsNullOrEmpty(_analT0.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT0"))
        ElseIf _analT0.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT0"))
        Else
          ' Example: a mapping 'SOD.ACCNT' adds source column SOD.ACCNT under the alias AnalT0.
          qd.AddSelectedField(New SQLBuilder.Field("", _analT0, "AnalT0", "", False))
        End If
        If String.IsNullOrEmpty(_analT1) OrElse String.IsNullOrEmpty(_analT1.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT1"))
        ElseIf _analT1.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT1"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT1, "AnalT1", "", False))
        End If
        If String.IsNullOrEmpty(_analT2) OrElse String.IsNullOrEmpty(_analT2.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT2"))
        ElseIf _analT2.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT2"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT2, "AnalT2", "", False))
        End If
        If String.IsNullOrEmpty(_analT3) OrElse String.IsNullOrEmpty(_analT3.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT3"))
        ElseIf _analT3.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT3"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT3, "AnalT3", "", False))
        End If
        If String.IsNullOrEmpty(_analT4) OrElse String.IsNullOrEmpty(_analT4.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT4"))
        ElseIf _analT4.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT4"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT4, "AnalT4", "", False))
        End If
        If String.IsNullOrEmpty(_analT5) OrElse String.IsNullOrEmpty(_analT5.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT5"))
        ElseIf _analT5.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT5"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT5, "AnalT5", "", False))
        End If
        If String.IsNullOrEmpty(_analT6) OrElse String.IsNullOrEmpty(_analT6.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT6"))
        ElseIf _analT6.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT6"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT6, "AnalT6", "", False))
        End If
        If String.IsNullOrEmpty(_analT7) OrElse String.IsNullOrEmpty(_analT7.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT7"))
        ElseIf _analT7.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT7"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT7, "AnalT7", "", False))
        End If
        If String.IsNullOrEmpty(_analT8) OrElse String.IsNullOrEmpty(_analT8.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT8"))
        ElseIf _analT8.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT8"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT8, "AnalT8", "", False))
        End If
        If String.IsNullOrEmpty(_analT9) OrElse String.IsNullOrEmpty(_analT9.Trim) Then
          qd.AddSelectedField(GetDefaultFieldOf("AnalT9"))
        ElseIf _analT9.MatchesRegExp("^=", True) Then
          qd.AddSelectedField(GetExpressionFieldOf("AnalT9"))
        Else
          qd.AddSelectedField(New SQLBuilder.Field("", _analT9, "AnalT9", "", False))
        End If
        ' An empty Then branch is intentional here: unmapped WorkSpace columns are omitted from
        ' the QD entirely, unlike every other column.
        If String.IsNullOrEmpty(_workSpace0) OrElse String.IsNullOrEmpty(_workSpace0.Trim) Then
        ElseIf _workSpace0.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace0"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace0, "WorkSpace0", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace1) OrElse String.IsNullOrEmpty(_workSpace1.Trim) Then
        ElseIf _workSpace1.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace1"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace1, "WorkSpace1", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace2) OrElse String.IsNullOrEmpty(_workSpace2.Trim) Then
        ElseIf _workSpace2.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace2"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace2, "WorkSpace2", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace3) OrElse String.IsNullOrEmpty(_workSpace3.Trim) Then
        ElseIf _workSpace3.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace3"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace3, "WorkSpace3", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace4) OrElse String.IsNullOrEmpty(_workSpace4.Trim) Then
        ElseIf _workSpace4.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace4"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace4, "WorkSpace4", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace5) OrElse String.IsNullOrEmpty(_workSpace5.Trim) Then
        ElseIf _workSpace5.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace5"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace5, "WorkSpace5", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace6) OrElse String.IsNullOrEmpty(_workSpace6.Trim) Then
        ElseIf _workSpace6.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace6"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace6, "WorkSpace6", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace7) OrElse String.IsNullOrEmpty(_workSpace7.Trim) Then
        ElseIf _workSpace7.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace7"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace7, "WorkSpace7", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace8) OrElse String.IsNullOrEmpty(_workSpace8.Trim) Then
        ElseIf _workSpace8.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace8"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace8, "WorkSpace8", "", False))
        End If
        If String.IsNullOrEmpty(_workSpace9) OrElse String.IsNullOrEmpty(_workSpace9.Trim) Then
        ElseIf _workSpace9.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("WorkSpace9"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _workSpace9, "WorkSpace9", "", False))
        End If
        ' ------------------------------------------------------------------------------------
        If String.IsNullOrEmpty(_jrnalType) OrElse String.IsNullOrEmpty(_jrnalType.Trim) Then
          ' JrnalType is the one column not routed through GetExpressionFieldOf, because no
          ' property here is named JrnalType; its text is exposed as Description. CallByName would
          ' find no member of that name.
          .AddSelectedField(GetDefaultFieldOf("JrnalType"))
        ElseIf _jrnalType.MatchesRegExp("^=", True) Then
          ' The expression is built directly from _jrnalType with the leading '=' removed, on a
          ' field that starts as the default '' literal.
          Dim jrnalTypeField As SQLBuilder.Field = GetDefaultFieldOf("JrnalType")
          jrnalTypeField.Expression = Regex.Replace(_jrnalType, "^=", String.Empty)
          .AddSelectedField(jrnalTypeField)
        Else
          .AddSelectedField(New SQLBuilder.Field("", _jrnalType, "JrnalType", "", False))
        End If
        If String.IsNullOrEmpty(_jrnalSrce) OrElse String.IsNullOrEmpty(_jrnalSrce.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("JrnalSrce"))
        ElseIf _jrnalSrce.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("JrnalSrce"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _jrnalSrce, "JrnalSrce", "", False))
        End If
        ' Treference is tested with TrimEnd, matching the constructor, which keeps its leading
        ' spaces. A whitespace-only text still counts as blank.
        If String.IsNullOrEmpty(_treference) OrElse String.IsNullOrEmpty(_treference.TrimEnd) Then
          .AddSelectedField(GetDefaultFieldOf("Treference"))
        ElseIf _treference.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("Treference"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _treference, "Treference", "", False))
        End If
        If String.IsNullOrEmpty(_period) OrElse String.IsNullOrEmpty(_period.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("Period"))
        ElseIf _period.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("Period"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _period, "Period", "", False))
        End If
        If String.IsNullOrEmpty(_transDate) OrElse String.IsNullOrEmpty(_transDate.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("TransDate"))
        ElseIf _transDate.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("TransDate"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _transDate, "TransDate", "", False))
        End If
        If String.IsNullOrEmpty(_dueDate) OrElse String.IsNullOrEmpty(_dueDate.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DueDate"))
        ElseIf _dueDate.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DueDate"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _dueDate, "DueDate", "", False))
        End If
        If String.IsNullOrEmpty(_entryDate) OrElse String.IsNullOrEmpty(_entryDate.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("EntryDate"))
        ElseIf _entryDate.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("EntryDate"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _entryDate, "EntryDate", "", False))
        End If
        If String.IsNullOrEmpty(_descriptn) OrElse String.IsNullOrEmpty(_descriptn.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("Descriptn"))
        ElseIf _descriptn.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("Descriptn"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _descriptn, "Descriptn", "", False))
        End If
        If String.IsNullOrEmpty(_accntCode) OrElse String.IsNullOrEmpty(_accntCode.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("AccntCode"))
        ElseIf _accntCode.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("AccntCode"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _accntCode, "AccntCode", "", False))
        End If
        If String.IsNullOrEmpty(_assetCode) OrElse String.IsNullOrEmpty(_assetCode.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("AssetCode"))
        ElseIf _assetCode.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("AssetCode"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _assetCode, "AssetCode", "", False))
        End If
        If String.IsNullOrEmpty(_assetSub) OrElse String.IsNullOrEmpty(_assetSub.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("AssetSub"))
        ElseIf _assetSub.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("AssetSub"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _assetSub, "AssetSub", "", False))
        End If
        If String.IsNullOrEmpty(_assetInd) OrElse String.IsNullOrEmpty(_assetInd.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("AssetInd"))
        ElseIf _assetInd.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("AssetInd"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _assetInd, "AssetInd", "", False))
        End If
        If String.IsNullOrEmpty(_convCode) OrElse String.IsNullOrEmpty(_convCode.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ConvCode"))
        ElseIf _convCode.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ConvCode"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _convCode, "ConvCode", "", False))
        End If
        If String.IsNullOrEmpty(_otherAmt) OrElse String.IsNullOrEmpty(_otherAmt.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("OtherAmt"))
        ElseIf _otherAmt.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("OtherAmt"))
        Else
          ' OtherAmt and Amount are the only columns that pass SUM as the first Field argument,
          ' and only when they name a source column; their blank and '=' branches use the same
          ' builders as every other column.
          .AddSelectedField(New SQLBuilder.Field("SUM", _otherAmt, "OtherAmt", "", False))
        End If
        If String.IsNullOrEmpty(_amount) OrElse String.IsNullOrEmpty(_amount.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("Amount"))
        ElseIf _amount.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("Amount"))
        Else
          .AddSelectedField(New SQLBuilder.Field("SUM", _amount, "Amount", "", False))
        End If
        If String.IsNullOrEmpty(_dc) OrElse String.IsNullOrEmpty(_dc.Trim) Then
          ' The alias here is D_C, the property name, not the field name _dc, so
          ' GetExpressionFieldOf can read it through CallByName.
          .AddSelectedField(GetDefaultFieldOf("D_C"))
        ElseIf _dc.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("D_C"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _dc, "D_C", "", False))
        End If
        If String.IsNullOrEmpty(_extDate0) OrElse String.IsNullOrEmpty(_extDate0.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDate0"))
        ElseIf _extDate0.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDate0"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDate0, "ExtDate0", "", False))
        End If
        If String.IsNullOrEmpty(_extDate1) OrElse String.IsNullOrEmpty(_extDate1.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDate1"))
        ElseIf _extDate1.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDate1"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDate1, "ExtDate1", "", False))
        End If
        If String.IsNullOrEmpty(_extDate2) OrElse String.IsNullOrEmpty(_extDate2.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDate2"))
        ElseIf _extDate2.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDate2"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDate2, "ExtDate2", "", False))
        End If
        If String.IsNullOrEmpty(_extDate3) OrElse String.IsNullOrEmpty(_extDate3.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDate3"))
        ElseIf _extDate3.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDate3"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDate3, "ExtDate3", "", False))
        End If
        If String.IsNullOrEmpty(_extDate4) OrElse String.IsNullOrEmpty(_extDate4.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDate4"))
        ElseIf _extDate4.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDate4"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDate4, "ExtDate4", "", False))
        End If
        If String.IsNullOrEmpty(_extDesc0) OrElse String.IsNullOrEmpty(_extDesc0.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDesc0"))
        ElseIf _extDesc0.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDesc0"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDesc0, "ExtDesc0", "", False))
        End If
        If String.IsNullOrEmpty(_extDesc1) OrElse String.IsNullOrEmpty(_extDesc1.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDesc1"))
        ElseIf _extDesc1.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDesc1"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDesc1, "ExtDesc1", "", False))
        End If
        If String.IsNullOrEmpty(_extDesc2) OrElse String.IsNullOrEmpty(_extDesc2.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDesc2"))
        ElseIf _extDesc2.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDesc2"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDesc2, "ExtDesc2", "", False))
        End If
        If String.IsNullOrEmpty(_extDesc3) OrElse String.IsNullOrEmpty(_extDesc3.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDesc3"))
        ElseIf _extDesc3.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDesc3"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDesc3, "ExtDesc3", "", False))
        End If
        If String.IsNullOrEmpty(_extDesc4) OrElse String.IsNullOrEmpty(_extDesc4.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDesc4"))
        ElseIf _extDesc4.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDesc4"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDesc4, "ExtDesc4", "", False))
        End If
        If String.IsNullOrEmpty(_docNumPref1) OrElse String.IsNullOrEmpty(_docNumPref1.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DocNumPref1"))
        ElseIf _docNumPref1.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DocNumPref1"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _docNumPref1, "DocNumPref1", "", False))
        End If
        If String.IsNullOrEmpty(_docNumPref2) OrElse String.IsNullOrEmpty(_docNumPref2.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DocNumPref2"))
        ElseIf _docNumPref2.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DocNumPref2"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _docNumPref2, "DocNumPref2", "", False))
        End If
        If String.IsNullOrEmpty(_docNumPref3) OrElse String.IsNullOrEmpty(_docNumPref3.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DocNumPref3"))
        ElseIf _docNumPref3.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DocNumPref3"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _docNumPref3, "DocNumPref3", "", False))
        End If
        If String.IsNullOrEmpty(_docNumPref4) OrElse String.IsNullOrEmpty(_docNumPref4.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DocNumPref4"))
        ElseIf _docNumPref4.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DocNumPref4"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _docNumPref4, "DocNumPref4", "", False))
        End If
        If String.IsNullOrEmpty(_docNumber1) OrElse String.IsNullOrEmpty(_docNumber1.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DocNumber1"))
        ElseIf _docNumber1.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DocNumber1"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _docNumber1, "DocNumber1", "", False))
        End If
        If String.IsNullOrEmpty(_docNumber2) OrElse String.IsNullOrEmpty(_docNumber2.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DocNumber2"))
        ElseIf _docNumber2.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DocNumber2"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _docNumber2, "DocNumber2", "", False))
        End If
        If String.IsNullOrEmpty(_docNumber3) OrElse String.IsNullOrEmpty(_docNumber3.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DocNumber3"))
        ElseIf _docNumber3.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DocNumber3"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _docNumber3, "DocNumber3", "", False))
        End If
        If String.IsNullOrEmpty(_docNumber4) OrElse String.IsNullOrEmpty(_docNumber4.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("DocNumber4"))
        ElseIf _docNumber4.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("DocNumber4"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _docNumber4, "DocNumber4", "", False))
        End If
        If String.IsNullOrEmpty(_extDescriptn1) OrElse String.IsNullOrEmpty(_extDescriptn1.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDescriptn1"))
        ElseIf _extDescriptn1.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDescriptn1"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDescriptn1, "ExtDescriptn1", "", False))
        End If
        If String.IsNullOrEmpty(_extDescriptn2) OrElse String.IsNullOrEmpty(_extDescriptn2.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDescriptn2"))
        ElseIf _extDescriptn2.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDescriptn2"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDescriptn2, "ExtDescriptn2", "", False))
        End If
        If String.IsNullOrEmpty(_extDescriptn3) OrElse String.IsNullOrEmpty(_extDescriptn3.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDescriptn3"))
        ElseIf _extDescriptn3.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDescriptn3"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDescriptn3, "ExtDescriptn3", "", False))
        End If
        If String.IsNullOrEmpty(_extDescriptn4) OrElse String.IsNullOrEmpty(_extDescriptn4.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDescriptn4"))
        ElseIf _extDescriptn4.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDescriptn4"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDescriptn4, "ExtDescriptn4", "", False))
        End If
        If String.IsNullOrEmpty(_extDescriptn5) OrElse String.IsNullOrEmpty(_extDescriptn5.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDescriptn5"))
        ElseIf _extDescriptn5.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDescriptn5"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDescriptn5, "ExtDescriptn5", "", False))
        End If
        If String.IsNullOrEmpty(_extDescriptn6) OrElse String.IsNullOrEmpty(_extDescriptn6.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("ExtDescriptn6"))
        ElseIf _extDescriptn6.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("ExtDescriptn6"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _extDescriptn6, "ExtDescriptn6", "", False))
        End If
        If String.IsNullOrEmpty(_memoAmt) OrElse String.IsNullOrEmpty(_memoAmt.Trim) Then
          .AddSelectedField(GetDefaultFieldOf("MemoAmt"))
        ElseIf _memoAmt.MatchesRegExp("^=", True) Then
          .AddSelectedField(GetExpressionFieldOf("MemoAmt"))
        Else
          .AddSelectedField(New SQLBuilder.Field("", _memoAmt, "MemoAmt", "", False))
        End If
      End With

      ' The returned QD is built but not run; FillLedgerJournal or another caller extracts it.
      Return qd
    End Function

    ''' <summary>
    ''' Runs this line's QD for a key range and appends the resulting JILine objects to the caller's
    ''' list. It returns the number of rows extracted, which can exceed the number of lines added
    ''' because zero lines are skipped. Existing items in the list are kept.
    ''' </summary>
    Friend Function FillLedgerJournal(ByRef pJILines As List(Of JILine), KeyFrom As String, Optional KeyTo As String = "") As Integer

      Dim qd As SQLBuilder.QD

      ' A missing list stops the method before any query is built, and 0 is returned.
      If pJILines Is Nothing Then Return 0

      If Not String.IsNullOrEmpty(KeyTo) Then
        ' A KeyTo that sorts before KeyFrom is raised to KeyFrom, so the range is never
        ' reversed. Keys that are both whole numbers compare as numbers, others as text.
        Dim numFrom, numTo As Integer
        ' Example: '100' and '20' are both integers and 20 < 100, so KeyTo becomes '100'. Compared
        ' as text, '20' sorts after '100', and the range would have been left unchanged.
        If Integer.TryParse(KeyFrom, numFrom) AndAlso Integer.TryParse(KeyTo, numTo) Then
          If numTo < numFrom Then KeyTo = KeyFrom
        ElseIf KeyTo < KeyFrom Then
          KeyTo = KeyFrom
        End If
      Else
        ' An empty KeyTo becomes KeyFrom here. BuildQD would do the same, but setting it first
        ' keeps the range check above from comparing against an empty string.
        KeyTo = KeyFrom
      End If

      qd = BuildQD(KeyFrom, KeyTo)


      ' Both arguments to Extract are empty strings; each row of the resulting table represents
      ' one candidate journal line.
      Dim dt As DataTable = qd.Extract("", "")
      Dim pJILine As JILine
      For Each dr As DataRow In dt.Rows
        pJILine = JILine.GetJILine(dr, True)
        ' Lines that JILine reports as zero are dropped, but they still count toward the return
        ' value.
        If Not pJILine.IsZero Then pJILines.Add(pJILine)
      Next

      ' The count is taken from the table, not from pJILines, so it includes rows skipped as zero.
      Return dt.Rows.Count
    End Function

    Public ReadOnly Property ExtDescriptn1 As String
      Get
        Return _extDescriptn1
      End Get
    End Property

    Public ReadOnly Property ExtDescriptn2 As String
      Get
        Return _extDescriptn2
      End Get
    End Property

    Public ReadOnly Property ExtDescriptn3 As String
      Get
        Return _extDescriptn3
      End Get
    End Property

    Public ReadOnly Property ExtDescriptn4 As String
      Get
        Return _extDescriptn4
      End Get
    End Property

    Public ReadOnly Property ExtDescriptn5 As String
      Get
        Return _extDescriptn5
      End Get
    End Property

    Public ReadOnly Property ExtDescriptn6 As String
      Get
        Return _extDescriptn6
      End Get
    End Property

    Public ReadOnly Property DocNumPref1 As String
      Get
        Return _docNumPref1
      End Get
    End Property

    Public ReadOnly Property DocNumPref2 As String
      Get
        Return _docNumPref2
      End Get
    End Property

    Public ReadOnly Property DocNumPref3 As String
      Get
        Return _docNumPref3
      End Get
    End Property

    Public ReadOnly Property DocNumPref4 As String
      Get
        Return _docNumPref4
      End Get
    End Property

    Public ReadOnly Property DocNumber1 As String
      Get
        Return _docNumber1
      End Get
    End Property

    Public ReadOnly Property DocNumber2 As String
      Get
        Return _docNumber2
      End Get
    End Property

    Public ReadOnly Property DocNumber3 As String
      Get
        Return _docNumber3
      End Get
    End Property

    Public ReadOnly Property DocNumber4 As String
      Get
        Return _docNumber4
      End Get
    End Property

    Public ReadOnly Property Doc1Datetime As String
      Get
        Return _doc1Datetime
      End Get
    End Property

    Public ReadOnly Property Doc2Datetime As String
      Get
        Return _doc2Datetime
      End Get
    End Property

    Public ReadOnly Property Doc3Datetime As String
      Get
        Return _doc3Datetime
      End Get
    End Property

    Public ReadOnly Property Doc4Datetime As String
      Get
        Return _doc4Datetime
      End Get
    End Property

    Public ReadOnly Property ExtDate0 As String
      Get
        Return _extDate0
      End Get
    End Property

    Public ReadOnly Property ExtDate1 As String
      Get
        Return _extDate1
      End Get
    End Property

    Public ReadOnly Property ExtDate2 As String
      Get
        Return _extDate2
      End Get
    End Property

    Public ReadOnly Property ExtDate3 As String
      Get
        Return _extDate3
      End Get
    End Property

    Public ReadOnly Property ExtDate4 As String
      Get
        Return _extDate4
      End Get
    End Property

    Public ReadOnly Property ExtDesc0 As String
      Get
        Return _extDesc0
      End Get
    End Property

    Public ReadOnly Property ExtDesc1 As String
      Get
        Return _extDesc1
      End Get
    End Property

    Public ReadOnly Property ExtDesc2 As String
      Get
        Return _extDesc2
      End Get
    End Property

    Public ReadOnly Property ExtDesc3 As String
      Get
        Return _extDesc3
      End Get
    End Property

    Public ReadOnly Property ExtDesc4 As String
      Get
        Return _extDesc4
      End Get
    End Property

    Public ReadOnly Property MemoAmt As String
      Get
        Return _memoAmt
      End Get
    End Property

    Public ReadOnly Property LiCode As String
      Get
        Return _liCode
      End Get
    End Property

    Public ReadOnly Property LineNo As String
      Get
        Return _lineNo
      End Get
    End Property

    Public ReadOnly Property [LookUp] As String
      Get
        Return _lookUp
      End Get
    End Property

    ''' <summary>
    ''' The lookup is trimmed only for the comparison; for other values the stored _lookUp is
    ''' returned, which the constructor has already trimmed. An empty lookup yields an empty source.
    ''' </summary>
    Public Function GetMyDataSourceID() As String
      Return If(_lookUp.Trim = "GRN" OrElse _lookUp.Trim = "AINV", "POD", _lookUp)
    End Function

    ''' <summary>
    ''' Returns the text held by the SmartDate that the constructor set from the record's UPDATED
    ''' column.
    ''' </summary>
    Public ReadOnly Property Updated As String
      Get
        Return _updated.Text()
      End Get
    End Property

    ''' <summary>
    ''' Description returns the journal-type mapping, the same text BuildQD uses for the JrnalType
    ''' column.
    ''' </summary>
    Public ReadOnly Property Description As String
      Get
        Return _jrnalType
      End Get
    End Property

    Public ReadOnly Property JrnalSrce As String
      Get
        Return _jrnalSrce
      End Get
    End Property

    Public ReadOnly Property Treference As String
      Get
        Return _treference
      End Get
    End Property

    Public ReadOnly Property Period As String
      Get
        Return _period
      End Get
    End Property

    Public ReadOnly Property TransDate As String
      Get
        Return _transDate
      End Get
    End Property

    Public ReadOnly Property EntryDate As String
      Get
        Return _entryDate
      End Get
    End Property

    Public ReadOnly Property DueDate As String
      Get
        Return _dueDate
      End Get
    End Property

    Public ReadOnly Property Descriptn As String
      Get
        Return _descriptn
      End Get
    End Property

    Public ReadOnly Property AccntCode As String
      Get
        Return _accntCode
      End Get
    End Property

    Public ReadOnly Property AssetCode As String
      Get
        Return _assetCode
      End Get
    End Property

    Public ReadOnly Property AssetSub As String
      Get
        Return _assetSub
      End Get
    End Property

    Public ReadOnly Property AssetInd As String
      Get
        Return _assetInd
      End Get
    End Property

    Public ReadOnly Property ConvCode As String
      Get
        Return _convCode
      End Get
    End Property

    Public ReadOnly Property ConvRate As String
      Get
        Return _convRate
      End Get
    End Property

    Public ReadOnly Property OtherAmt As String
      Get
        Return _otherAmt
      End Get
    End Property

    Public ReadOnly Property Amount As String
      Get
        Return _amount
      End Get
    End Property

    Public ReadOnly Property D_C As String
      Get
        Return _dc
      End Get
    End Property

    Public ReadOnly Property AnalT0 As String
      Get
        Return _analT0
      End Get
    End Property

    Public ReadOnly Property AnalT1 As String
      Get
        Return _analT1
      End Get
    End Property

    Public ReadOnly Property AnalT2 As String
      Get
        Return _analT2
      End Get
    End Property

    Public ReadOnly Property AnalT3 As String
      Get
        Return _analT3
      End Get
    End Property

    Public ReadOnly Property AnalT4 As String
      Get
        Return _analT4
      End Get
    End Property

    Public ReadOnly Property AnalT5 As String
      Get
        Return _analT5
      End Get
    End Property

    Public ReadOnly Property AnalT6 As String
      Get
        Return _analT6
      End Get
    End Property

    Public ReadOnly Property AnalT7 As String
      Get
        Return _analT7
      End Get
    End Property

    Public ReadOnly Property AnalT8 As String
      Get
        Return _analT8
      End Get
    End Property

    Public ReadOnly Property AnalT9 As String
      Get
        Return _analT9
      End Get
    End Property

    Public ReadOnly Property WorkSpace0 As String
      Get
        Return _workSpace0
      End Get
    End Property

    Public ReadOnly Property WorkSpace1 As String
      Get
        Return _workSpace1
      End Get
    End Property

    Public ReadOnly Property WorkSpace2 As String
      Get
        Return _workSpace2
      End Get
    End Property

    Public ReadOnly Property WorkSpace3 As String
      Get
        Return _workSpace3
      End Get
    End Property

    Public ReadOnly Property WorkSpace4 As String
      Get
        Return _workSpace4
      End Get
    End Property

    Public ReadOnly Property WorkSpace5 As String
      Get
        Return _workSpace5
      End Get
    End Property

    Public ReadOnly Property WorkSpace6 As String
      Get
        Return _workSpace6
      End Get
    End Property

    Public ReadOnly Property WorkSpace7 As String
      Get
        Return _workSpace7
      End Get
    End Property

    Public ReadOnly Property WorkSpace8 As String
      Get
        Return _workSpace8
      End Get
    End Property

    Public ReadOnly Property WorkSpace9 As String
      Get
        Return _workSpace9
      End Get
    End Property

    Public ReadOnly Property ApplyFor As String
      Get
        Return _applyFor
      End Get
    End Property

    ''' <summary>
    ''' An exact single-letter match with case ignored: 'r' counts, but 'R ' or 'RI' would not.
    ''' </summary>
    Public ReadOnly Property ReceiveOnly As Boolean
      Get
        Return _applyFor.Equals("R", StringComparison.OrdinalIgnoreCase)
      End Get
    End Property

    Public ReadOnly Property IssueOnly As Boolean
      Get
        Return _applyFor.Equals("I", StringComparison.OrdinalIgnoreCase)
      End Get
    End Property

    Public ReadOnly Property ReceiveIssue As Boolean
      Get
        Return Not _applyFor.MatchesRegExp("R|I", True)
      End Get
    End Property

    ''' <summary>
    ''' Identity has the form 'code:lineNo' with both parts trimmed, e.g. 'AB:10'; CompareTo parses
    ''' the same layout.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
      Return String.Format("{0}:{1}", _liCode.Trim(), _lineNo.Trim())
    End Function

    ''' <summary>
    ''' Orders this line against an id in 'code:lineNo' form, by code first and line number second,
    ''' both as text.
    ''' </summary>
    Public Function CompareTo(IDObject As Object) As Integer Implements System.IComparable.CompareTo
      Dim tmp As String = IDObject.ToString
      ' The second alternative matches the text before the first colon, and the lookbehind matches
      ' each run after a colon. 'AB:10' gives 'AB' and '10', and 'AB:' gives 'AB' and an empty
      ' string. The id must contain a colon so that a second match exists for Item(1).
      Dim idx As MatchCollection = Regex.Matches(tmp, "(?<=[\:])[^\:]*|^[^\:]*")
      Dim idFld1 As String = idx.Item(0).Value.Trim
      Dim idFld2 As String = idx.Item(1).Value.Trim

      ' Line numbers compare as text, not numbers: against 'AB:10', a line AB/9 returns 1 because
      ' '9' sorts after '10'.
      If _liCode.Trim < idFld1 Then Return -1
      If _liCode.Trim > idFld1 Then Return 1
      If _lineNo.Trim < idFld2 Then Return -1
      If _lineNo.Trim > idFld2 Then Return 1

      Return 0

    End Function

    ''' <summary>
    ''' IInfo's code is only the LiCode part of the identity, so lines sharing a code share the same
    ''' Code.
    ''' </summary>
    ReadOnly Property Code As String Implements velvatix.Helper.IInfo.Code
      Get
        Return LiCode
      End Get
    End Property

    ''' <summary>
    ''' Clears the shared cache held by LILineInfoList rather than any state of this instance.
    ''' </summary>
    Public Sub InvalidateCache()
      LILineInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Factory for a line built from a stored record; as Friend, it is reachable only within this
    ''' assembly.
    ''' </summary>
    Friend Shared Function GetLILineInfo(dr As BO.velvatix_RFMSC) As LILineInfo
      Return New LILineInfo(dr)
    End Function

    ''' <summary>
    ''' Builds a placeholder with only the code and line number set and every mapping text empty.
    ''' Its empty lookup means BuildQD adds no key filter or IMPORT_KEY column, and every
    ''' non-WorkSpace column becomes ''.
    ''' </summary>
    Friend Shared Function EmptyLILineInfo(Optional ByVal pLiCode As String = "", Optional ByVal pLineNo As String = "") As LILineInfo
      Dim idInfo As New LILineInfo
      With idInfo
        ._liCode = pLiCode
        ._lineNo = pLineNo
      End With
      Return idInfo
    End Function

    ''' <summary>
    ''' Fills every field from one stored record: identity comes from KEY_FIELDS, the lookup and
    ''' update time from their own columns, and the column mappings from the PSM_DATA XML.
    ''' </summary>
    Private Sub New(_LILine As BO.velvatix_RFMSC)

      ' The key fields are split using the schema of LILine, taking the parts named _liCode and
      ' _lineNo.
      _liCode = ClassSchema(Of LILine).GetSubData("_liCode", _LILine.KEY_FIELDS)
      _liCode = _liCode.Trim
      _liCode = _liCode.Trim
      _lineNo = ClassSchema(Of LILine).GetSubData("_lineNo", _LILine.KEY_FIELDS).Trim
      ' After trimming, the line number is Unicode-normalised (form C), so equal-looking numbers
      ' match in GetIdValue and CompareTo.
      _lineNo = _lineNo.TrimEnd.Normalize
      _lookUp = _LILine.LOOKUP.Trim
      _updated.Text = _LILine.UPDATED.Trim

      ' Malformed or empty PSM_DATA makes XElement.Parse throw an XmlException, so no instance is
      ' created for such a record.
      Dim xml As System.Xml.Linq.XElement = XElement.Parse(_LILine.PSM_DATA.Trim)

      ' The descendant axis takes the first element of that name anywhere in the payload. When it
      ' is absent, Value is Nothing and Nz turns it into String.Empty, so BuildQD treats a missing
      ' element as blank and emits ''.
      _jrnalType = Nz(xml...<_jrnalType>.Value, String.Empty).Trim
      _jrnalSrce = Nz(xml...<_jrnalSrce>.Value, String.Empty).Trim
      ' Only trailing spaces are cut from the reference and description mappings; leading spaces
      ' remain part of the text.
      _treference = Nz(xml...<_treference>.Value, String.Empty).TrimEnd
      _period = Nz(xml...<_period>.Value, String.Empty).Trim
      _transDate = Nz(xml...<_transDate>.Value, String.Empty).Trim
      _entryDate = Nz(xml...<_entryDate>.Value, String.Empty).Trim
      _dueDate = Nz(xml...<_dueDate>.Value, String.Empty).Trim
      _descriptn = Nz(xml...<_descriptn>.Value, String.Empty).TrimEnd
      _accntCode = Nz(xml...<_accntCode>.Value, String.Empty).Trim
      _assetCode = Nz(xml...<_assetCode>.Value, String.Empty).Trim
      _assetSub = Nz(xml...<_assetSub>.Value, String.Empty).Trim
      _assetInd = Nz(xml...<_assetInd>.Value, String.Empty).Trim
      _convCode = Nz(xml...<_convCode>.Value, String.Empty).Trim
      _otherAmt = Nz(xml...<_otherAmt>.Value, String.Empty).Trim
      _amount = Nz(xml...<_amount>.Value, String.Empty).Trim
      _dc = Nz(xml...<_dc>.Value, String.Empty).Trim
      _analT0 = Nz(xml...<_analT0>.Value, String.Empty).Trim
      _analT1 = Nz(xml...<_analT1>.Value, String.Empty).Trim
      _analT2 = Nz(xml...<_analT2>.Value, String.Empty).Trim
      _analT3 = Nz(xml...<_analT3>.Value, String.Empty).Trim
      _analT4 = Nz(xml...<_analT4>.Value, String.Empty).Trim
      _analT5 = Nz(xml...<_analT5>.Value, String.Empty).Trim
      _analT6 = Nz(xml...<_analT6>.Value, String.Empty).Trim
      _analT7 = Nz(xml...<_analT7>.Value, String.Empty).Trim
      _analT8 = Nz(xml...<_analT8>.Value, String.Empty).Trim
      _analT9 = Nz(xml...<_analT9>.Value, String.Empty).Trim
      _workSpace0 = Nz(xml...<_workSpace0>.Value, String.Empty).Trim
      _workSpace1 = Nz(xml...<_workSpace1>.Value, String.Empty).Trim
      _workSpace2 = Nz(xml...<_workSpace2>.Value, String.Empty).Trim
      _workSpace3 = Nz(xml...<_workSpace3>.Value, String.Empty).Trim
      _workSpace4 = Nz(xml...<_workSpace4>.Value, String.Empty).Trim
      _workSpace5 = Nz(xml...<_workSpace5>.Value, String.Empty).Trim
      _workSpace6 = Nz(xml...<_workSpace6>.Value, String.Empty).Trim
      _workSpace7 = Nz(xml...<_workSpace7>.Value, String.Empty).Trim
      _workSpace8 = Nz(xml...<_workSpace8>.Value, String.Empty).Trim
      _workSpace9 = Nz(xml...<_workSpace9>.Value, String.Empty).Trim

      _extDescriptn1 = Nz(xml...<_extDescriptn1>.Value, String.Empty).Trim
      _extDescriptn2 = Nz(xml...<_extDescriptn2>.Value, String.Empty).Trim
      _extDescriptn3 = Nz(xml...<_extDescriptn3>.Value, String.Empty).Trim
      _extDescriptn4 = Nz(xml...<_extDescriptn4>.Value, String.Empty).Trim
      _extDescriptn5 = Nz(xml...<_extDescriptn5>.Value, String.Empty).Trim
      _extDescriptn6 = Nz(xml...<_extDescriptn6>.Value, String.Empty).Trim
      _extDesc0 = Nz(xml...<_extDesc0>.Value, String.Empty).Trim
      _extDesc1 = Nz(xml...<_extDesc1>.Value, String.Empty).Trim
      _extDesc2 = Nz(xml...<_extDesc2>.Value, String.Empty).Trim
      _extDesc3 = Nz(xml...<_extDesc3>.Value, String.Empty).Trim
      _extDesc4 = Nz(xml...<_extDesc4>.Value, String.Empty).Trim
      _docNumPref1 = Nz(xml...<_docNumPref1>.Value, String.Empty).Trim
      _docNumPref2 = Nz(xml...<_docNumPref2>.Value, String.Empty).Trim
      _docNumPref3 = Nz(xml...<_docNumPref3>.Value, String.Empty).Trim
      _docNumPref4 = Nz(xml...<_docNumPref4>.Value, String.Empty).Trim
      _docNumber1 = Nz(xml...<_docNumber1>.Value, String.Empty).Trim
      _docNumber2 = Nz(xml...<_docNumber2>.Value, String.Empty).Trim
      _docNumber3 = Nz(xml...<_docNumber3>.Value, String.Empty).Trim
      _docNumber4 = Nz(xml...<_docNumber4>.Value, String.Empty).Trim
      _extDate0 = Nz(xml...<_extDate0>.Value, String.Empty).Trim
      _extDate1 = Nz(xml...<_extDate1>.Value, String.Empty).Trim
      _extDate2 = Nz(xml...<_extDate2>.Value, String.Empty).Trim
      _extDate3 = Nz(xml...<_extDate3>.Value, String.Empty).Trim
      _extDate4 = Nz(xml...<_extDate4>.Value, String.Empty).Trim
      _memoAmt = Nz(xml...<_memoAmt>.Value, String.Empty).Trim

      ' An absent _applyFor element gives an empty string, so ReceiveOnly and IssueOnly are both
      ' false and ReceiveIssue is true.
      _applyFor = Nz(xml...<_applyFor>.Value, String.Empty).Trim
    End Sub

    ''' <summary>
    ''' Parameterless constructor used only by EmptyLILineInfo; every field keeps its declared
    ''' initial value.
    ''' </summary>
    Private Sub New()

    End Sub
  End Class

End Namespace
