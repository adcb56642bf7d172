Imports velvatix.Helper

Namespace RE

Partial Public Class JPLInfo

    ''' <summary>Text fields start empty, so a placeholder can be trimmed and compared.</summary>
    Private Sub New()
        ' Every text field gets a value here, so EmptyJPInfo, which sets only the journal type,
        ' leaves the other fields empty, and Force can call Trim on _force without a null test.
        ' _lineNo needs no entry because its declaration creates it.
        _jrnalType = String.Empty
        _lookup = String.Empty
        _updated = String.Empty
        _linePrompt = String.Empty
        _baseLineNo = String.Empty
        _period = String.Empty
        _transDate = String.Empty
        _descriptn = String.Empty
        _accntCode = String.Empty
        _assetCode = String.Empty
        _subCode = String.Empty
        _convCode = String.Empty
        _otherAmt = String.Empty
        _amount = String.Empty
        _force = String.Empty
        _onlineAlloc = String.Empty
        _dueDate = String.Empty
        _accntType1 = String.Empty
        _accntType2 = String.Empty
        _vID = String.Empty
        _convRate = String.Empty
        _dc = String.Empty
        _analR0 = String.Empty
        _analR1 = String.Empty
        _analR2 = String.Empty
        _analR3 = String.Empty
        _analR4 = String.Empty
        _analR5 = String.Empty
        _analR6 = String.Empty
        _analR7 = String.Empty
        _analR8 = String.Empty
        _analR9 = String.Empty
    End Sub

    ''' <summary>
    ''' Same unpacking and trimming as JP.DataPortal_Fetch; the key holds the preset code in
    ''' characters 1-5 and the line number in 6-10.
    ''' </summary>
    Private Sub New(ByVal row As velvatix_RFMSC)
        ' Me.New() runs first, and then each field is overwritten from the row.
        Me.New()
        ' Padding keeps the two Substring calls from throwing on a short key. For example, "SAL
        ' 12" becomes "SAL  12   ", which gives "SAL" and "12". Characters after the tenth are
        ' ignored.
        Dim key As String = row.KEY_FIELDS.PadRight(10)
        ' Trimming lets CompareTo and GetIdValue use the bare code, so the ID reads "SAL:00012".
        _jrnalType = key.Substring(0, 5).Trim
        _lineNo.Text = key.Substring(5, 5).Trim
        _lookup = row.LOOKUP.Trim
        _updated = row.UPDATED.Trim
        ' Only trailing blanks are removed, so the start of the data stays where it is for
        ' GetSubData.
        Dim data As String = row.PSM_DATA.TrimEnd
        ' Each field is looked up by name in the JP schema and trimmed, so an all-blank field
        ' becomes empty, and the IsNullOrEmpty tests in the Apply methods read it as no preset.
        _linePrompt = BusinessRules.ClassSchema(Of JP).GetSubData("_linePrompt", data).Trim
        ' This stays text here and is converted only when BaseLineNo is read.
        _baseLineNo = BusinessRules.ClassSchema(Of JP).GetSubData("_baseLineNo", data).Trim
        _period = BusinessRules.ClassSchema(Of JP).GetSubData("_period", data).Trim
        _transDate = BusinessRules.ClassSchema(Of JP).GetSubData("_transDate", data).Trim
        _descriptn = BusinessRules.ClassSchema(Of JP).GetSubData("_descriptn", data).Trim
        _accntCode = BusinessRules.ClassSchema(Of JP).GetSubData("_accntCode", data).Trim
        _assetCode = BusinessRules.ClassSchema(Of JP).GetSubData("_assetCode", data).Trim
        _subCode = BusinessRules.ClassSchema(Of JP).GetSubData("_subCode", data).Trim
        _convCode = BusinessRules.ClassSchema(Of JP).GetSubData("_convCode", data).Trim
        _otherAmt = BusinessRules.ClassSchema(Of JP).GetSubData("_otherAmt", data).Trim
        _amount = BusinessRules.ClassSchema(Of JP).GetSubData("_amount", data).Trim
        _force = BusinessRules.ClassSchema(Of JP).GetSubData("_force", data).Trim
        _onlineAlloc = BusinessRules.ClassSchema(Of JP).GetSubData("_onlineAlloc", data).Trim
        _dueDate = BusinessRules.ClassSchema(Of JP).GetSubData("_dueDate", data).Trim
        _accntType1 = BusinessRules.ClassSchema(Of JP).GetSubData("_accntType1", data).Trim
        _accntType2 = BusinessRules.ClassSchema(Of JP).GetSubData("_accntType2", data).Trim
        _vID = BusinessRules.ClassSchema(Of JP).GetSubData("_vID", data).Trim
        _convRate = BusinessRules.ClassSchema(Of JP).GetSubData("_convRate", data).Trim
        ' ApplyDCPreset compares the code exactly with "D", "C", "S" and "R", so an untrimmed "D "
        ' would match none of them.
        _dc = BusinessRules.ClassSchema(Of JP).GetSubData("_dc", data).Trim
        ' These ten codes feed ApplyR0Preset to ApplyR9Preset. Trimming matters for the formula
        ' test there, which needs "=" as the very first character.
        _analR0 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR0", data).Trim
        _analR1 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR1", data).Trim
        _analR2 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR2", data).Trim
        _analR3 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR3", data).Trim
        _analR4 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR4", data).Trim
        _analR5 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR5", data).Trim
        _analR6 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR6", data).Trim
        _analR7 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR7", data).Trim
        _analR8 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR8", data).Trim
        _analR9 = BusinessRules.ClassSchema(Of JP).GetSubData("_analR9", data).Trim
    End Sub

End Class

End Namespace
