' Holds one line of a journal preset code set as a read-only object and uses it to fill in a new
' journal line. Fetch splits the stored key and the packed data into string fields. ApplyPreset
' then runs a fixed sequence of per-field Apply methods: they copy literals, resolve "@n"
' references to a base line through JLine.GetBaseLine, evaluate "=" formulas with the shared
' evaluator, or compute percentages and ratios of a base line's amount. Most steps act only on new
' lines, and several keep values already on the line. Identity and ordering use a
' "journalType:lineNo" key, and ratio presets total the "R" amounts of every line of the same
' journal type taken from JPLInfoList.
Imports System.Text.RegularExpressions
Imports velvatix.Helper
Imports velvatix.Helper.StrUtilities
Namespace LA
''' <summary>
''' Codeset for JPLine
''' </summary>
<Serializable()> _
Partial Public Class JPLInfo
    Inherits Csla.ReadOnlyBase(Of JPLInfo)
    Implements velvatix.Helper.IInfo, System.IComparable

    ''' <summary>
    ''' Preset patterns: a leading "=" marks a formula for the evaluator, and "@" plus digits refers
    ''' to another line by number. A number followed by an R marker is a ratio share, and a number
    ''' followed by "%" is a percentage. regexDecimalPart takes the first run of digits, dots or
    ''' commas out of such a value, and regexDecimalNumber accepts a value made only of those
    ''' characters.
    ''' </summary>
    Const regexFormular = "^\="
    Const regexLinkLine = "@[0-9]+"
    Const regexRatio = "[0-9,\.,\.]+[R,r]"
    Const regexDecimalPart = "[0-9,\.,\.]+"
    Const regexPercent = "[0-9,\.,\,]+\%"
    Const regexDecimalNumber = "^[0-9,\.,\,]+$"
#Region "overrides"
    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _jrnalType, String.Format("{0:00000}", Me.LineNo))
    End Function
    ''' <summary>
    ''' Orders first by the journal type string and then by line number, reading the argument as a
    ''' "type:line" key like the one GetIdValue builds.
    ''' </summary>
    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo

        ' At position 0 the lookbehind fails and the second alternative takes the text before the
        ' first colon, so the first match is the journal type. NextMatch then matches the text
        ' just after the colon, so "GL:00012" yields "GL" and then "00012".
        Dim idJrnlType = Regex.Match(CStr(ID), "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim idLineNo = Regex.Match(CStr(ID), "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        ' A line part that is not all digits gives an empty match, which goes through Nz with 0 as
        ' fallback before the integer conversion.
        idLineNo = CInt(Nz(Regex.Match(idLineNo, "^[0-9]*$").Value, 0))

        If Me._jrnalType < idJrnlType Then
            Return -1
        ElseIf Me._jrnalType > idJrnlType Then
            Return 1
        ElseIf Me._lineNo.Int < idLineNo Then
            Return -1
        ElseIf Me._lineNo > idLineNo Then
            Return 1
        Else
            Return 0
        End If
    End Function
#End Region
    ''' <summary>
    ''' Clears the cache kept by JPLInfoList, so it affects every cached code set line, not only
    ''' this instance.
    ''' </summary>
    Public Sub InvalidateCache()
        JPLInfoList.InvalidateCache()
    End Sub
#Region "Attributes"
    <System.ComponentModel.DataObjectField(True, False)> _
     Public ReadOnly Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
    End Property

    ''' <summary>
    ''' Gives the line number as its raw text, while LineNo below gives the integer form of the same
    ''' SmartInt32.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _lineNo.Text
        End Get
    End Property
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo.Int()
        End Get
    End Property
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property
    Public ReadOnly Property LinePrompt() As String
        Get
            Return _linePrompt
        End Get
    End Property
    ''' <summary>
    ''' Nz falls back to "0" when the stored text is missing, and the result is converted to Integer
    ''' on return. The Apply methods treat 0 as "no base line" and skip base-line presets.
    ''' </summary>
    Public ReadOnly Property BaseLineNo() As Integer
        Get
            Return Nz(_baseLineNo, "0")
        End Get
    End Property
    Public ReadOnly Property Period() As String
        Get
            Return _period
        End Get
    End Property
    Public ReadOnly Property TransDate() As String
        Get
            ' With True as the second argument, CSLA's read check throws instead of returning
            ' False when the current user may not read this property.
            CanReadProperty("TransDate", True)
            Return _transDate
        End Get
    End Property
    ''' <summary>
    ''' For IInfo this returns the line prompt, not the line description. The preset text for the
    ''' journal line's description is exposed by LineDescription.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _linePrompt
        End Get
    End Property
    Public ReadOnly Property LineDescription() As String
        Get
            Return _descriptn
        End Get
    End Property
    Public ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property
    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property
    Public ReadOnly Property SubCode() As String
        Get
            Return _subCode
        End Get
    End Property
    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property
    Public ReadOnly Property OtherAmt() As String
        Get
            Return _otherAmt
        End Get
    End Property
    Public ReadOnly Property Amount() As String
        Get
            Return _amount
        End Get
    End Property
    Public ReadOnly Property Force() As Boolean
        Get
            ' True only when the stored flag reads "Y" after trimming and upper-casing, so "y "
            ' counts and any other value, including an empty one, is False.
            Return _force.Trim.ToUpper = "Y"
        End Get
    End Property
    Public ReadOnly Property OnlineAlloc() As String
        Get
            Return _onlineAlloc
        End Get
    End Property
    Public ReadOnly Property DueDate() As String
        Get
            Return _dueDate
        End Get
    End Property
    Public ReadOnly Property AccntType1() As String
        Get
            Return _accntType1
        End Get
    End Property
    Public ReadOnly Property AccntType2() As String
        Get
            Return _accntType2
        End Get
    End Property
    Public ReadOnly Property VID() As String
        Get
            Return _vID
        End Get
    End Property
    Public ReadOnly Property ConvRate() As String
        Get
            Return _convRate
        End Get
    End Property
    Public ReadOnly Property D_C() As String
        Get
            Return _dc
        End Get
    End Property
    Public ReadOnly Property AnalT0() As String
        Get
            Return _analT0
        End Get
    End Property
    Public ReadOnly Property AnalT1() As String
        Get
            Return _analT1
        End Get
    End Property
    Public ReadOnly Property AnalT2() As String
        Get
            Return _analT2
        End Get
    End Property
    Public ReadOnly Property AnalT3() As String
        Get
            Return _analT3
        End Get
    End Property
    Public ReadOnly Property AnalT4() As String
        Get
            Return _analT4
        End Get
    End Property
    Public ReadOnly Property AnalT5() As String
        Get
            Return _analT5
        End Get
    End Property
    Public ReadOnly Property AnalT6() As String
        Get
            Return _analT6
        End Get
    End Property
    Public ReadOnly Property AnalT7() As String
        Get
            Return _analT7
        End Get
    End Property
    Public ReadOnly Property AnalT8() As String
        Get
            Return _analT8
        End Get
    End Property
    Public ReadOnly Property AnalT9() As String
        Get
            Return _analT9
        End Get
    End Property
#End Region

    Private _jrnalType As String
    ''' <summary>
    ''' Holds both the text and the integer form of the line number. Fetch sets it through Text.
    ''' </summary>
    Private _lineNo As Helper.SmartInt32
    Private _lookup, _updated As String
    Private _linePrompt, _baseLineNo, _period, _transDate As String
    Private _descriptn, _accntCode, _assetCode, _subCode, _convCode, _otherAmt, _amount, _force, _onlineAlloc, _dueDate As String
    Private _accntType1, _accntType2, _vID, _convRate, _dc As String
    Private _analT0, _analT1, _analT2, _analT3, _analT4, _analT5, _analT6, _analT7, _analT8, _analT9 As String

#Region "Presets"

    ''' <summary>
    ''' Shared by every formula preset. ApplyPreset registers the current line's environment
    ''' functions on it before the formula steps and removes them afterwards.
    ''' </summary>
    Private _ev As Helper.Evaluator

    ''' <summary>
    ''' Maps a ".." preset to a single "." and "-" to an empty string, so "-" blanks the target
    ''' field. The tests trim first, so " .. " maps as well, but any other value is returned as it
    ''' stands, spaces included.
    ''' </summary>
    Private Function TwoDot2OneDot(ByVal PresetStr As String) As String
        If PresetStr.Trim = ".." Then Return "."
        If PresetStr.Trim = "-" Then Return String.Empty
        Return PresetStr
    End Function
    ''' <summary> Return the total of the amounts marked with an "R" suffix
    ''' </summary>
    Private Function getTotalR() As Decimal
        ' Loads every code set line of this journal type, this one included, and adds the numeric
        ' part of each Amount that matches regexRatio. For amounts "2R", "3R" and "100" the total
        ' is 5. Plain numbers and percentages don't count, and the total is 0 when no line
        ' matches.
        Dim rtnValue As Decimal
        Dim ar As Generic.List(Of JPLInfo)

        ar = JPLInfoList.GetJPInfoListByJrnalType(_jrnalType)

        rtnValue = 0

        For Each line As JPLInfo In ar
            If Regex.IsMatch(line.Amount, regexRatio) Then
                rtnValue += CDec(Regex.Match(line.Amount, regexDecimalPart).ToString)
            End If
        Next

        Return rtnValue
    End Function
    ''' <summary>
    ''' Fills the line's due date from the DueDate preset. A due date already on the line is kept
    ''' unless the preset starts with TD, T or CL, which recompute it.
    ''' </summary>
    Public Sub ApplyDueDatePreset(ByRef line As JLine)
        If String.IsNullOrEmpty(Me.DueDate) Then Exit Sub
        If line Is Nothing Then Exit Sub
        If Not (String.IsNullOrEmpty(line.DueDate) OrElse Me.DueDate.MatchesRegExp("^TD|^T|^CL", True)) Then Exit Sub
        Dim TermPayment As Decimal
        Dim ClientInfo As CLInfo
        Dim ClientPaymentTerm As Decimal
        Dim ClientDate As Helper.SmartDate

        ' The order of the branches matters: ".." comes first, then offsets from the transaction
        ' date, then client terms, then a bare signed offset, then any other text containing T,
        ' and finally a literal.
        If DueDate.Contains("..") Then
            line.DueDate = "."
        ElseIf Regex.IsMatch(DueDate, "^TD[\+,\-][0-9]+$|^[T][\+,\-][0-9]+$") Then
            If String.IsNullOrEmpty(line.TransDate) Then Exit Sub
            TermPayment = CDec(Regex.Match(Me.DueDate, "[\+,\-][0-9]+").ToString)
            line.DueDate = line.SDate.Date.AddDays(TermPayment).ToSunDate
        ElseIf Regex.IsMatch(DueDate, "^CL") Then
            If String.IsNullOrEmpty(line.TransDate) Then Exit Sub
            ClientInfo = line.GetClientInfo
            ClientPaymentTerm = ClientInfo.PaymentTerms
            ClientDate = New Helper.SmartDate(line.SDate.Date.AddDays(ClientPaymentTerm))
            line.DueDate = ClientDate.DBValue
        ElseIf Regex.IsMatch(DueDate, "^[\+,\-][0-9]+$") Then
            line.DueDate = DueDate
        ElseIf Regex.IsMatch(DueDate, "T") Then
            line.DueDate = Today.ToSunDate
        Else
            line.DueDate = Me.DueDate
        End If

    End Sub

    ''' <summary>
    ''' Runs only when the preset has a transaction date and the line has none yet.
    ''' </summary>
    Private Sub ApplyTransDatePreset(ByRef line As JLine)
        If String.IsNullOrEmpty(Me.TransDate) Then Exit Sub
        If Not String.IsNullOrEmpty(line.TransDate) Then Exit Sub

        If TransDate.Contains("..") Then
            line.TransDate = "."
        ElseIf Regex.IsMatch(TransDate, "[T]{0,1}[\+,\-][0-9]+") Then
            line.TransDate = Regex.Match(TransDate, "[\+,\-][0-9]+").ToString
        ElseIf Regex.IsMatch(TransDate, "T") Then
            line.TransDate = Today.ToSunDate
        Else
            line.TransDate = Me.TransDate
        End If
    End Sub
    ''' <summary>
    ''' Unlike the date presets, this overwrites a period already on the line. ApplyPreset runs it
    ''' before the evaluator functions are registered.
    ''' </summary>
    Private Sub ApplyPeriodPreset(ByRef line As JLine)
        If String.IsNullOrEmpty(Me.Period) Then Exit Sub
        Dim Bline As JLine


        Dim newDate As SmartPeriod
        If Me.Period.Contains("..") Then
            line.Period = "."
        ElseIf Me.Period.MatchesRegExp("^[\+,\-][0-9]+$", True) Then
            Try
                If Me.BaseLineNo = 0 Then Exit Sub
                Bline = line.GetBaseLine(line.Treference, Me.BaseLineNo)
                If Bline Is Nothing Then Exit Sub
                newDate = New Helper.SmartPeriod(Bline.SPeriod.toSunPeriod)
                line.Period = newDate.PeriodSpan(Me.Period).toSunPeriod
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try

        ElseIf Me.Period.MatchesRegExp("^[C,c][\+,\-][0-9]+$", True) Then
            Try
                line.Period = Me.Period.Replace("C", String.Empty).Replace("c", String.Empty)
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        ElseIf Not String.IsNullOrEmpty(Me.Period) Then
            line.Period = Me.Period
        End If
    End Sub
    ''' <summary>
    ''' "D" and "C" set the side directly. "S" copies the base line's side and "R" reverses it, so a
    ''' base line on "D" gives "C". Other codes, a zero BaseLineNo or a missing base line leave the
    ''' side unchanged.
    ''' </summary>
    Private Sub ApplyDCPreset(ByRef line As JLine)
        If String.IsNullOrEmpty(Me.D_C) Then Exit Sub
        Dim Bline As JLine

        Select Case Me.D_C
            Case "D" : line.D_C = "D"
            Case "C" : line.D_C = "C"
            Case Else
                If Me.BaseLineNo = 0 Then Exit Sub
                Bline = line.GetBaseLine(line.Treference, Me.BaseLineNo)
                If Bline Is Nothing Then Exit Sub

                Select Case Me.D_C
                    Case "S" : line.D_C = Bline.D_C
                    Case "R" : line.D_C = CStr(IIf(Bline.D_C = "D", "C", "D"))
                End Select
        End Select


    End Sub

    ''' <summary>
    ''' The checks run in this order: ".." gives "."; a single J, T or P letter is copied; any value
    ''' containing U becomes "U"; a plain number is copied. Everything else is computed from the
    ''' base line's SAmount and needs that base line to exist.
    ''' </summary>
    Private Sub ApplyAmountPreset(ByRef line As JLine)
        If String.IsNullOrEmpty(Me.Amount) Then Exit Sub

        If Me.Amount.Contains("..") Then
            line.Amount = "."
        ElseIf Me.Amount.MatchesRegExp("^[J,j,T,t,P,p]$", True) Then
            line.Amount = Me.Amount
        ElseIf Me.Amount.MatchesRegExp("[U,u]", True) Then
            line.Amount = "U"
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(Me.Amount, regexDecimalNumber) Then
            line.Amount = Me.Amount
        Else
            Dim Bline As JLine

            Dim FullBaseAmt As Decimal
            Dim PercentAmt As Decimal

            If Me.BaseLineNo = 0 Then Exit Sub
            Bline = line.GetBaseLine(line.Treference, Me.BaseLineNo)
            If Bline Is Nothing Then Exit Sub

            ' A percentage such as "12.5%" on a base amount of 800 gives 12.5 * 800 / 100 = 100,
            ' rounded with RoundBA.
            If Regex.IsMatch(Me.Amount, regexPercent) Then
                PercentAmt = CDec(Regex.Match(Me.Amount, regexDecimalPart).ToString)
                FullBaseAmt = Bline.SAmount
                line.Amount = CStr(((PercentAmt * FullBaseAmt) / 100).RoundBA)
            Else
                ' Each Tn token is evaluated and substituted, then the whole text is evaluated and
                ' used as a percentage of the base amount. If T1 evaluates to 5, "T1*2" becomes
                ' "5*2", which gives 10, and 10% of 800 is 80.
                If Regex.IsMatch(Me.Amount, "T[0-9]") Then
                    Try
                        Dim MC As MatchCollection = Regex.Matches(Me.Amount, "T[0-9]")
                        Dim CalStr As String = Me.Amount
                        For Each m As Match In MC
                            Dim matchValue As String = _ev.Parse(m.Value).value.ToString
                            CalStr = CalStr.Replace(m.Value, matchValue)
                        Next
                        Dim SRCValue As String = _ev.Parse(CalStr).value.ToString
                        PercentAmt = CDec(Nz(SRCValue, 0))
                        FullBaseAmt = Bline.SAmount
                        line.Amount = CStr(((PercentAmt * FullBaseAmt) / 100).RoundBA)
                        ' Leaves on success, so the ratio step below is skipped.
                        Exit Sub
                    Catch ex As Exception
                        ' On failure the amount is set to 0 and the error is logged. Control then
                        ' falls through to the ratio step.
                        line.Amount = CStr(0)
                        TextLogger.Log(ex)
                    End Try
                End If

                ' A ratio takes the line's share of the total of all R shares in the journal type.
                ' "2R" with a total of 5 and a base of 800 gives 2 * 800 / 5 = 320. A zero total
                ' leaves the amount unchanged.
                Dim TotalR As Decimal = getTotalR()
                If TotalR = 0 Then Exit Sub

                If Regex.IsMatch(Me.Amount, regexRatio) Then
                    PercentAmt = CDec(Regex.Match(Me.Amount, regexDecimalPart).ToString)
                    FullBaseAmt = Bline.SAmount
                    line.Amount = CStr(((PercentAmt * FullBaseAmt) / TotalR).RoundBA)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Follows the same rules as ApplyAmountPreset but works from the base line's SOtherAmt.
    ''' Results are rounded by RoundOA for the line's ConvCode, which ApplyPreset sets earlier so
    ''' that the preset currency applies.
    ''' </summary>
    Private Sub ApplyOtherAmountPreset(ByRef line As JLine)
        If String.IsNullOrEmpty(Me.OtherAmt) Then Exit Sub

        If Me.OtherAmt.Contains("..") Then
            line.OtherAmt = "."
        ElseIf Me.OtherAmt.MatchesRegExp("^[J,j,T,t,P,p]$", True) Then
            line.OtherAmt = Me.OtherAmt
        ElseIf Me.OtherAmt.MatchesRegExp("[U,u]", True) Then
            line.OtherAmt = "U"
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(Me.OtherAmt, regexDecimalNumber) Then
            line.OtherAmt = Me.OtherAmt
        Else
            Dim Bline As JLine

            Dim FullBaseAmt As Decimal
            Dim PercentAmt As Decimal

            If Me.BaseLineNo = 0 Then Exit Sub
            Bline = line.GetBaseLine(line.Treference, Me.BaseLineNo)
            If Bline Is Nothing Then Exit Sub

            If Regex.IsMatch(Me.OtherAmt, regexPercent) Then
                PercentAmt = CDec(Regex.Match(Me.OtherAmt, regexDecimalPart).ToString)
                FullBaseAmt = Bline.SOtherAmt
                line.OtherAmt = CStr(((PercentAmt * FullBaseAmt) / 100).RoundOA(line.ConvCode))
            Else
                ' When the evaluator fails, the other amount becomes 0 and the ratio step below
                ' still runs.
                If Regex.IsMatch(Me.OtherAmt, "T[0-9]") Then
                    Try
                        Dim MC As MatchCollection = Regex.Matches(Me.OtherAmt, "T[0-9]")
                        Dim CalStr As String = Me.OtherAmt
                        For Each m As Match In MC
                            Dim matchValue As String = _ev.Parse(m.Value).value.ToString
                            CalStr = CalStr.Replace(m.Value, matchValue)
                        Next
                        Dim SRCValue As String = _ev.Parse(CalStr).value.ToString
                        PercentAmt = CDec(Nz(SRCValue, 0))
                        FullBaseAmt = Bline.SOtherAmt
                        line.OtherAmt = CStr(((PercentAmt * FullBaseAmt) / 100).RoundOA(line.ConvCode))
                        Exit Sub
                    Catch ex As Exception
                        line.OtherAmt = CStr(0)
                        TextLogger.Log(ex)
                    End Try
                End If

                Dim TotalR As Decimal = getTotalR()
                If TotalR = 0 Then Exit Sub
                If Regex.IsMatch(Me.OtherAmt, regexRatio) Then
                    PercentAmt = CDec(Regex.Match(Me.OtherAmt, regexDecimalPart).ToString)
                    FullBaseAmt = Bline.SOtherAmt
                    line.OtherAmt = CStr(((PercentAmt * FullBaseAmt) / TotalR).RoundOA(line.ConvCode))
                End If
            End If
        End If
    End Sub

    Private Sub ApplyAccountPreset(ByRef line As JLine)
        If line Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Me.AccntCode) Then Exit Sub


        If Me.AccntCode.MatchesRegExp(regexLinkLine, True) Then
            Dim linkLineNo As Integer = Regex.Match(Me.AccntCode, "[0-9]+").ToString
            If linkLineNo = 0 Then Exit Sub
            Dim Bline As JLine = line.GetBaseLine(line.Treference, linkLineNo)
            If Bline Is Nothing Then Exit Sub
            line.AccntCode = Bline.AccntInfo.LinkAcc
        ElseIf Me.AccntCode.MatchesRegExp(regexFormular, True) Then
            Dim FormulaValue As String = Regex.Replace(Me.AccntCode, regexFormular, String.Empty)
            line.AccntCode = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AccntCode) Then
            line.AccntCode = Me.TwoDot2OneDot(Me.AccntCode)
        End If

    End Sub
    ''' <summary>
    ''' Each extended date, description, document prefix, document number and document date-time
    ''' field is set to "." when it is empty. It is also set to "." whenever ReferenceLine is above
    ''' 1, so values on later reference lines are always replaced.
    ''' </summary>
    Private Sub ApplyExtInfoPreset(ByRef line As JLine)
        If String.IsNullOrEmpty(line.ExtDate1) OrElse line.ReferenceLine > 1 Then line.ExtDate1 = "."
        If String.IsNullOrEmpty(line.ExtDate2) OrElse line.ReferenceLine > 1 Then line.ExtDate2 = "."
        If String.IsNullOrEmpty(line.ExtDate3) OrElse line.ReferenceLine > 1 Then line.ExtDate3 = "."
        If String.IsNullOrEmpty(line.ExtDate4) OrElse line.ReferenceLine > 1 Then line.ExtDate4 = "."

        If String.IsNullOrEmpty(line.ExtDesc1) OrElse line.ReferenceLine > 1 Then line.ExtDesc1 = "."
        If String.IsNullOrEmpty(line.ExtDesc2) OrElse line.ReferenceLine > 1 Then line.ExtDesc2 = "."
        If String.IsNullOrEmpty(line.ExtDesc3) OrElse line.ReferenceLine > 1 Then line.ExtDesc3 = "."
        If String.IsNullOrEmpty(line.ExtDesc4) OrElse line.ReferenceLine > 1 Then line.ExtDesc4 = "."

        If String.IsNullOrEmpty(line.DocNumPref1) OrElse line.ReferenceLine > 1 Then line.DocNumPref1 = "."
        If String.IsNullOrEmpty(line.DocNumPref2) OrElse line.ReferenceLine > 1 Then line.DocNumPref2 = "."
        If String.IsNullOrEmpty(line.DocNumPref3) OrElse line.ReferenceLine > 1 Then line.DocNumPref3 = "."
        If String.IsNullOrEmpty(line.DocNumPref4) OrElse line.ReferenceLine > 1 Then line.DocNumPref4 = "."


        If String.IsNullOrEmpty(line.DocNumber1) OrElse line.ReferenceLine > 1 Then line.DocNumber1 = "."
        If String.IsNullOrEmpty(line.DocNumber2) OrElse line.ReferenceLine > 1 Then line.DocNumber2 = "."
        If String.IsNullOrEmpty(line.DocNumber3) OrElse line.ReferenceLine > 1 Then line.DocNumber3 = "."
        If String.IsNullOrEmpty(line.DocNumber4) OrElse line.ReferenceLine > 1 Then line.DocNumber4 = "."

        If String.IsNullOrEmpty(line.Doc1Datetime) OrElse line.ReferenceLine > 1 Then line.Doc1Datetime = "."
        If String.IsNullOrEmpty(line.Doc2Datetime) OrElse line.ReferenceLine > 1 Then line.Doc2Datetime = "."
        If String.IsNullOrEmpty(line.Doc3Datetime) OrElse line.ReferenceLine > 1 Then line.Doc3Datetime = "."
        If String.IsNullOrEmpty(line.Doc4Datetime) OrElse line.ReferenceLine > 1 Then line.Doc4Datetime = "."
    End Sub
    ''' <summary>
    ''' Proceeds only when the preset has a description and the line's description is empty or still
    ''' equals the journal type's description.
    ''' </summary>
    Private Sub ApplyDescriptnPreset(ByRef line As JLine)
        If line Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Me.LineDescription) Then Exit Sub
        If Not String.IsNullOrEmpty(line.Descriptn) AndAlso line.Descriptn <> line.JrnalTypeInfo.Description Then Exit Sub


        If Regex.IsMatch(Me.LineDescription, "@[0-9]+N") Then
            Dim linkLineNo As Integer = Regex.Match(Me.LineDescription, "[0-9]+").ToString
            If linkLineNo = 0 Then Exit Sub
            Dim Bline As JLine = line.GetBaseLine(line.Treference, linkLineNo)
            If Bline Is Nothing Then Exit Sub
            line.Descriptn = Bline.AccntInfo.Description
        ElseIf Regex.IsMatch(Me.LineDescription, regexLinkLine) Then
            Dim linkLineNo As Integer = Regex.Match(Me.LineDescription, "[0-9]+").ToString
            If linkLineNo = 0 Then Exit Sub
            Dim Bline As JLine = line.GetBaseLine(line.Treference, linkLineNo)
            If Bline Is Nothing Then Exit Sub
            line.Descriptn = Bline.AccntCode
        ElseIf Me.LineDescription.MatchesRegExp(regexFormular, True) Then
            Dim FormulaValue As String = Regex.Replace(Me.LineDescription, regexFormular, String.Empty)
            line.Descriptn = _ev.Parse(FormulaValue).value.ToString
        Else
            ' A literal description is written to both Descriptn and ExtDesc0.
            line.Descriptn = Me.TwoDot2OneDot(Me.LineDescription)
            line.ExtDesc0 = Me.TwoDot2OneDot(Me.LineDescription)
        End If
    End Sub
    ''' <summary>
    ''' Runs for new lines only. A "=" formula always overwrites the analysis code, while a literal
    ''' fills it only when the code is empty or ReferenceLine is above 1.
    ''' </summary>
    Private Sub ApplyT0Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT0) Then Exit Sub

        If Regex.IsMatch(Me.AnalT0, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT0, regexFormular, String.Empty)
            line.AnalT0 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT0) OrElse line.ReferenceLine > 1 Then
            line.AnalT0 = Me.TwoDot2OneDot(Me.AnalT0)
        End If
    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT1.
    ''' </summary>
    Private Sub ApplyT1Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT1) Then Exit Sub

        If Regex.IsMatch(Me.AnalT1, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT1, regexFormular, String.Empty)
            line.AnalT1 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT1) OrElse line.ReferenceLine > 1 Then
            line.AnalT1 = Me.TwoDot2OneDot(Me.AnalT1)
        End If
    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT2.
    ''' </summary>
    Private Sub ApplyT2Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT2) Then Exit Sub

        If Regex.IsMatch(Me.AnalT2, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT2, regexFormular, String.Empty)
            line.AnalT2 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT2) OrElse line.ReferenceLine > 1 Then
            line.AnalT2 = Me.TwoDot2OneDot(Me.AnalT2)
        End If

    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT3.
    ''' </summary>
    Private Sub ApplyT3Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT3) Then Exit Sub

        If Regex.IsMatch(Me.AnalT3, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT3, regexFormular, String.Empty)
            line.AnalT3 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT3) OrElse line.ReferenceLine > 1 Then
            line.AnalT3 = Me.TwoDot2OneDot(Me.AnalT3)
        End If

    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT4.
    ''' </summary>
    Private Sub ApplyT4Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT4) Then Exit Sub

        If Regex.IsMatch(Me.AnalT4, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT4, regexFormular, String.Empty)
            line.AnalT4 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT4) OrElse line.ReferenceLine > 1 Then
            line.AnalT4 = Me.TwoDot2OneDot(Me.AnalT4)
        End If

    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT5.
    ''' </summary>
    Private Sub ApplyT5Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT5) Then Exit Sub

        If Regex.IsMatch(Me.AnalT5, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT5, regexFormular, String.Empty)
            line.AnalT5 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT5) OrElse line.ReferenceLine > 1 Then
            line.AnalT5 = Me.TwoDot2OneDot(Me.AnalT5)
        End If

    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT6.
    ''' </summary>
    Private Sub ApplyT6Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT6) Then Exit Sub

        If Regex.IsMatch(Me.AnalT6, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT6, regexFormular, String.Empty)
            line.AnalT6 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT6) OrElse line.ReferenceLine > 1 Then
            line.AnalT6 = Me.TwoDot2OneDot(Me.AnalT6)
        End If

    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT7.
    ''' </summary>
    Private Sub ApplyT7Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT7) Then Exit Sub

        If Regex.IsMatch(Me.AnalT7, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT7, regexFormular, String.Empty)
            line.AnalT7 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT7) OrElse line.ReferenceLine > 1 Then
            line.AnalT7 = Me.TwoDot2OneDot(Me.AnalT7)
        End If

    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT8.
    ''' </summary>
    Private Sub ApplyT8Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT8) Then Exit Sub

        If Regex.IsMatch(Me.AnalT8, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT8, regexFormular, String.Empty)
            line.AnalT8 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT8) OrElse line.ReferenceLine > 1 Then
            line.AnalT8 = Me.TwoDot2OneDot(Me.AnalT8)
        End If

    End Sub
    ''' <summary>
    ''' Same rules as ApplyT0Preset, applied to AnalT9.
    ''' </summary>
    Private Sub ApplyT9Preset(ByRef line As JLine)
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub
        If String.IsNullOrEmpty(Me.AnalT9) Then Exit Sub

        If Regex.IsMatch(Me.AnalT9, regexFormular) Then
            Dim FormulaValue As String = Regex.Replace(Me.AnalT9, regexFormular, String.Empty)
            line.AnalT9 = _ev.Parse(FormulaValue).value.ToString
        ElseIf String.IsNullOrEmpty(line.AnalT9) OrElse line.ReferenceLine > 1 Then
            line.AnalT9 = Me.TwoDot2OneDot(Me.AnalT9)
        End If

    End Sub
    Public Sub ApplyPreset(ByRef line As JLine)
        Try
            ' Not binds after "=", so this leaves when _SuppressPreset is True. Only new lines get
            ' presets, and a code set line numbered 0 applies nothing.
            If line Is Nothing OrElse Not line._SuppressPreset = False Then Exit Sub
            If line Is Nothing OrElse Not line.IsNew Then Exit Sub
            If Me.LineNo = 0 Then Exit Sub
            line.Prompt = Me.LinePrompt

            ' GetBaseLine looks lines up by Treference, so a missing reference becomes "." before
            ' any base-line preset runs.
            If String.IsNullOrEmpty(line.Treference) Then line.Treference = "."
            Me.ApplyPeriodPreset(line)
            ' Environment functions are registered only around the steps that may evaluate
            ' formulas. The Finally removes them even when a step throws, and the outer Catch logs
            ' the error rather than rethrowing, so a failing step stops the remaining presets.
            _ev.AddEnvironmentFunctions(line)
            Try

            Me.ApplyTransDatePreset(line)
            Me.ApplyDescriptnPreset(line)
            Me.ApplyAccountPreset(line)

            ' These codes overwrite whatever is on the line, with ".." and "-" mapped by
            ' TwoDot2OneDot.
            If Not String.IsNullOrEmpty(Me.AssetCode) Then line.AssetCode = Me.TwoDot2OneDot(Me.AssetCode)
            If Not String.IsNullOrEmpty(Me.SubCode) Then line.AssetSub = Me.TwoDot2OneDot(Me.SubCode)
            If Not String.IsNullOrEmpty(Me.VID) Then line.AssetInd = Me.TwoDot2OneDot(Me.VID)
            ' ConvCode has to be set before ApplyOtherAmountPreset, which rounds with it.
            If Not String.IsNullOrEmpty(Me.ConvCode) Then line.ConvCode = Me.TwoDot2OneDot(Me.ConvCode)
            If Not String.IsNullOrEmpty(Me.ConvRate) Then line.ConvRateStr = Me.TwoDot2OneDot(Me.ConvRate)

            ' The debit/credit side and the analysis codes are set before the amount presets, and
            ' the other amount before the amount.
            Me.ApplyDCPreset(line)
            Me.ApplyPresetForTCode(line)

            Me.ApplyExtInfoPreset(line)

            Me.ApplyOtherAmountPreset(line)
            Me.ApplyAmountPreset(line)

            Me.ApplyDueDatePreset(line)

            ' A "*" in AccntType1 flags the line as a base line.
            If Me.AccntType1 = "*" Then line._isBaseLine = True

            Finally
                _ev.RemoveEnvironmentFunctions(line)
            End Try
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Can be called on its own, with the same guards as ApplyPreset apart from the line-number
    ''' check. Outside ApplyPreset, no environment functions for the line are registered on the
    ''' evaluator while its formulas run.
    ''' </summary>
    Public Sub ApplyPresetForTCode(ByRef line As JLine)
        If line Is Nothing OrElse Not line._SuppressPreset = False Then Exit Sub
        If line Is Nothing OrElse Not line.IsNew Then Exit Sub

        Me.ApplyT0Preset(line)
        Me.ApplyT1Preset(line)
        Me.ApplyT2Preset(line)
        Me.ApplyT3Preset(line)
        Me.ApplyT4Preset(line)
        Me.ApplyT5Preset(line)
        Me.ApplyT6Preset(line)
        Me.ApplyT7Preset(line)
        Me.ApplyT8Preset(line)
        Me.ApplyT9Preset(line)
    End Sub
#End Region

    ''' <summary>
    ''' Builds a code set line from a stored data row.
    ''' </summary>
    Friend Shared Function GetJPLInfo(ByVal dr As velvatix.BO.SSRFMSC) As JPLInfo
        Return New JPLInfo(dr)
    End Function

    ''' <summary>
    ''' Returns a placeholder that carries only the journal type. Its line number text is never set,
    ''' and every other string field stays Nothing.
    ''' </summary>
    Friend Shared Function EmptyJPInfo(ByVal JPCode As Object) As JPLInfo
        Dim rtn As New JPLInfo
        rtn._jrnalType = CStr(JPCode)
        Return rtn
    End Function

    ''' <summary>
    ''' The key fields give the journal type and line number, and the packed SUN_DATA text gives the
    ''' rest. Each field is extracted by name through JP's class schema and then trimmed.
    ''' </summary>
    Private Sub Fetch(ByVal dr As velvatix.BO.SSRFMSC)
        Dim keyfld As String = dr.KEY_FIELDS
        _jrnalType = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_jrnalType", keyfld).Trim
        _lineNo.Text = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_lineNo", keyfld).Trim

        _lookup = dr.LOOKUP.Trim

        ' Only the end is trimmed here, so the leading characters of the packed text keep their
        ' place for GetSubData.
        Dim fldHide As String = dr.SUN_DATA.TrimEnd
        _updated = dr.UPDATED.Trim
        _linePrompt = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_linePrompt", fldHide).Trim
        _baseLineNo = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_baseLineNo", fldHide).Trim
        _period = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_period", fldHide).Trim
        _transDate = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_transDate", fldHide).Trim
        _descriptn = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_descriptn", fldHide).Trim
        _accntCode = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_accntCode", fldHide).Trim
        _assetCode = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_assetCode", fldHide).Trim
        _subCode = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_subCode", fldHide).Trim
        _convCode = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_convCode", fldHide).Trim
        _otherAmt = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_otherAmt", fldHide).Trim
        _amount = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_amount", fldHide).Trim
        _force = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_force", fldHide).Trim
        _onlineAlloc = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_onlineAlloc", fldHide).Trim
        _dueDate = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_dueDate", fldHide).Trim
        _accntType1 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_accntType1", fldHide).Trim
        _accntType2 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_accntType2", fldHide).Trim
        _vID = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_vID", fldHide).Trim
        _convRate = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_convRate", fldHide).Trim
        _dc = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_dc", fldHide).Trim
        _analT0 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT0", fldHide).Trim
        _analT1 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT1", fldHide).Trim
        _analT2 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT2", fldHide).Trim
        _analT3 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT3", fldHide).Trim
        _analT4 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT4", fldHide).Trim
        _analT5 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT5", fldHide).Trim
        _analT6 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT6", fldHide).Trim
        _analT7 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT7", fldHide).Trim
        _analT8 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT8", fldHide).Trim
        _analT9 = velvatix.BO.BusinessRules.ClassSchema(Of velvatix.BO.LA.JP).GetSubData("_analT9", fldHide).Trim
    End Sub
End Class
End Namespace
