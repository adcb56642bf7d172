' Holds one read-only line of a journal preset, loaded by Fetch from a data row whose key and data
' columns are split into named sub-fields. ApplyPreset copies these preset strings onto a new
' ARJLine in a fixed order: period, transaction date, description, account, conversion code and
' rate, debit/credit, analysis codes, other amount, amount, due date. Each helper reads markers in
' the preset, such as "..", signed day or period offsets, "@n" references to another line of the
' same transaction reference, percentages, ratios and "=" formulas evaluated by _ev. Ratio presets
' are scaled against the sum of ratio values over all preset lines of the same journal type,
' fetched through JPLInfoList. The line's environment functions stay registered with _ev only
' while the per-field steps run.
Imports System.Text.RegularExpressions
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.BusinessRules

Namespace RE
<Serializable()> _
Partial Public Class JPLInfo
    Inherits ReadOnlyBase(Of JPLInfo)
    Implements velvatix.Helper.IInfo, IComparable
    ''' <summary>
    ''' A leading "=" marks a preset as a formula; the account, description and analysis presets
    ''' strip it with Regex.Replace and pass the rest to _ev.Parse.
    ''' </summary>
    Private Const regexFormular As String = "^\="
    Private Const regexLinkLine As String = "@[0-9]+"
    ''' <summary>
    ''' A ratio preset is a number followed by R or r, e.g. "2R"; regexDecimalPart then pulls out
    ''' the "2" used by getTotalR and the ratio branches of the amount presets.
    ''' </summary>
    Private Const regexRatio As String = "[0-9,\.,\.]+[R,r]"
    Private Const regexDecimalPart As String = "[0-9,\.,\.]+"
    ''' <summary>
    ''' A percentage preset such as "25%", applied to the base line's amount divided by 100.
    ''' </summary>
    Private Const regexPercent As String = "[0-9,\.,\,]+\%"
    ''' <summary>
    ''' Anchored at both ends, so only a preset that is nothing but a number counts; such amounts
    ''' are copied as they are, with no base line lookup.
    ''' </summary>
    Private Const regexDecimalNumber As String = "^[0-9,\.,\,]+$"
#Region " Business Methods "

    ''' <summary>
    ''' Together with the line number this forms the identity string in GetIdValue and the sort
    ''' order in CompareTo.
    ''' </summary>
    Private _jrnalType As String
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property JrnalType() As String
        Get
            Return _jrnalType
        End Get
    End Property

    ''' <summary>
    ''' IInfo code is the line number as text, the same value LineNo returns as an integer.
    ''' </summary>
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _lineNo.Text
        End Get
    End Property

    ''' <summary>
    ''' Fetch fills this through its Text property and LineNo reads it through Int; ApplyPreset does
    ''' nothing while LineNo is 0.
    ''' </summary>
    Private _lineNo As New SmartInt32
    <System.ComponentModel.DataObjectField(True, False)> _
    Public ReadOnly Property LineNo() As Integer
        Get
            Return _lineNo.Int
        End Get
    End Property

    Private _lookup As String
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _lookup
        End Get
    End Property

    Private _updated As String

    Private _linePrompt As String
    Public ReadOnly Property LinePrompt() As String
        Get
            Return _linePrompt
        End Get
    End Property

    ''' <summary>
    ''' Stored as text and returned by BaseLineNo as an Integer, with "0" as the Nz fallback; the
    ''' period, D/C and amount presets return early when it is 0.
    ''' </summary>
    Private _baseLineNo As String
    Public ReadOnly Property BaseLineNo() As Integer
        Get
            Return Nz(_baseLineNo, "0")
        End Get
    End Property

    Private _period As String
    Public ReadOnly Property Period() As String
        Get
            Return _period
        End Get
    End Property

    Private _transDate As String
    Public ReadOnly Property TransDate() As String
        Get
            ' The CSLA authorization check runs with throwOnFalse set to True, so a caller without
            ' read access gets an exception instead of the value.
            CanReadProperty("TransDate", True)
            Return _transDate
        End Get
    End Property

    ''' <summary>
    ''' IInfo description is the line prompt; the description preset itself is exposed as
    ''' LineDescription.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _linePrompt
        End Get
    End Property

    Private _descriptn As String
    Public ReadOnly Property LineDescription() As String
        Get
            Return _descriptn
        End Get
    End Property

    Private _accntCode As String
    Public ReadOnly Property AccntCode() As String
        Get
            Return _accntCode
        End Get
    End Property

    Private _assetCode As String
    Public ReadOnly Property AssetCode() As String
        Get
            Return _assetCode
        End Get
    End Property

    Private _subCode As String
    Public ReadOnly Property SubCode() As String
        Get
            Return _subCode
        End Get
    End Property

    Private _convCode As String
    Public ReadOnly Property ConvCode() As String
        Get
            Return _convCode
        End Get
    End Property

    Private _otherAmt As String
    Public ReadOnly Property OtherAmt() As String
        Get
            Return _otherAmt
        End Get
    End Property

    Private _amount As String
    Public ReadOnly Property Amount() As String
        Get
            Return _amount
        End Get
    End Property

    Private _force As String
    Public ReadOnly Property Force() As Boolean
        Get
            ' True only when the stored flag, trimmed and upper-cased, is exactly "Y", so "y "
            ' also counts.
            Return _force.Trim.ToUpper = "Y"
        End Get
    End Property

    Private _onlineAlloc As String
    Public ReadOnly Property OnlineAlloc() As String
        Get
            Return _onlineAlloc
        End Get
    End Property

    Private _dueDate As String
    Public ReadOnly Property DueDate() As String
        Get
            Return _dueDate
        End Get
    End Property

    ''' <summary>
    ''' ApplyPreset compares this with "*" to flag the target line as a base line.
    ''' </summary>
    Private _accntType1 As String
    Public ReadOnly Property AccntType1() As String
        Get
            Return _accntType1
        End Get
    End Property

    Private _accntType2 As String
    Public ReadOnly Property AccntType2() As String
        Get
            Return _accntType2
        End Get
    End Property

    Private _vID As String
    Public ReadOnly Property VID() As String
        Get
            Return _vID
        End Get
    End Property

    Private _convRate As String
    Public ReadOnly Property ConvRate() As String
        Get
            Return _convRate
        End Get
    End Property

    Private _dc As String
    ''' <summary>
    ''' Preset values understood by ApplyDCPreset: "D" and "C" are copied, "S" copies the base
    ''' line's indicator, "R" reverses it, and any other value leaves the line unchanged.
    ''' </summary>
    Public ReadOnly Property D_C() As String
        Get
            Return _dc
        End Get
    End Property

    Private _analR0 As String
    Public ReadOnly Property AnalR0() As String
        Get
            Return _analR0
        End Get
    End Property

    Private _analR1 As String
    Public ReadOnly Property AnalR1() As String
        Get
            Return _analR1
        End Get
    End Property

    Private _analR2 As String
    Public ReadOnly Property AnalR2() As String
        Get
            Return _analR2
        End Get
    End Property

    Private _analR3 As String
    Public ReadOnly Property AnalR3() As String
        Get
            Return _analR3
        End Get
    End Property

    Private _analR4 As String
    Public ReadOnly Property AnalR4() As String
        Get
            Return _analR4
        End Get
    End Property

    Private _analR5 As String
    Public ReadOnly Property AnalR5() As String
        Get
            Return _analR5
        End Get
    End Property

    Private _analR6 As String
    Public ReadOnly Property AnalR6() As String
        Get
            Return _analR6
        End Get
    End Property

    Private _analR7 As String
    Public ReadOnly Property AnalR7() As String
        Get
            Return _analR7
        End Get
    End Property

    Private _analR8 As String
    Public ReadOnly Property AnalR8() As String
        Get
            Return _analR8
        End Get
    End Property

    Private _analR9 As String
    Public ReadOnly Property AnalR9() As String
        Get
            Return _analR9
        End Get
    End Property

    ''' <summary>
    ''' Evaluates the "=" formulas and the "Tn" tokens in amount presets; ApplyPreset registers the
    ''' target line's environment functions here before the field presets run and removes them in
    ''' its Finally block.
    ''' </summary>
    Private _ev As Evaluator

    Protected Overrides Function GetIdValue() As Object
        Return String.Format("{0}:{1}", _jrnalType, String.Format("{0:00000}", LineNo))
    End Function

#End Region

    Public Function CompareTo(ByVal ID As Object) As Integer Implements System.IComparable.CompareTo
        ' The first match is the text before the first colon, and NextMatch gives the text after
        ' it; for "AP:00007" these are "AP" and "00007".
        Dim Jrn As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").ToString
        Dim No As String = Regex.Match(ID, "(?<=[\:])[^\:]*|^[^\:]*").NextMatch.ToString
        ' The second segment is kept only when it is all digits and is then turned into an
        ' integer, so "00007" compares as 7.
        No = CInt(Nz(Regex.Match(No, "^[0-9]*$").Value, 0))
        ' Journal type is compared first as text; the line number decides only when the types are
        ' equal.
        If _jrnalType < Jrn Then Return -1
        If _jrnalType > Jrn Then Return 1
        If _lineNo.Int < No Then Return -1
        If _lineNo > No Then Return 1
        Return 0
    End Function

    Public Sub InvalidateCache()
        ' Delegates to the list's cache, so every cached JPLInfo list is affected, not only this
        ' instance.
        JPLInfoList.InvalidateCache()
    End Sub

    ''' <summary>
    ''' Maps a trimmed ".." to "." and a trimmed "-" to an empty string. Any other value is returned
    ''' untrimmed, so "AB" stays "AB".
    ''' </summary>
    Private Function TwoDot2OneDot(ByVal PresetStr As String) As String
        If PresetStr.Trim = ".." Then Return "."
        If PresetStr.Trim = "-" Then Return String.Empty
        Return PresetStr
    End Function

    ''' <summary>
    ''' Adds up the numeric part of every ratio amount preset among the lines of this journal type.
    ''' Lines with presets "1R", "3R" and "100" give 4. The other-amount preset uses this same
    ''' total, which is built from the Amount presets only.
    ''' </summary>
    Private Function getTotalR() As Decimal
        Dim JPLList As List(Of JPLInfo) = JPLInfoList.GetJPInfoListByJrnalType(_jrnalType)
        Dim total As Decimal = 0
        For Each JPL As JPLInfo In JPLList
            If Regex.IsMatch(JPL.Amount, regexRatio) Then
                total += CDec(Regex.Match(JPL.Amount, regexDecimalPart).ToString)
            End If
        Next
        Return total
    End Function

    Sub ApplyDueDatePreset(ByRef line As ARJLine)
        Dim AddDays As Decimal
        Dim CLI As BO.LA.CLInfo
        Dim PaymentTerms As Decimal

        ' An empty preset or a missing line leaves the due date alone.
        If String.IsNullOrEmpty(DueDate) Then Return
        If line Is Nothing Then Return
        ' A preset fills only an empty due date, except for presets starting with TD, T or CL,
        ' which replace an existing one.
        If Not (String.IsNullOrEmpty(line.DueDate) OrElse spcExtensions.MatchesRegExp(DueDate, "^TD|^T|^CL", True)) Then Return
        ' The branches are tested in order. The final "T" test catches what the anchored patterns
        ' miss, so a bare "TD" yields today's date.
        If DueDate.Contains("..") Then
            line.DueDate = "."
        ElseIf Text.RegularExpressions.Regex.IsMatch(DueDate, "^TD[\+,\-][0-9]+$|^[T][\+,\-][0-9]+$") Then
            If String.IsNullOrEmpty(line.TransDate) Then Return
            ' The signed offset, e.g. "+30" from "T+30", becomes the number of days added to the
            ' line's transaction date.
            AddDays = Regex.Match(DueDate, "[\+,\-][0-9]+").ToString
            line.DueDate = line._transDate.Date.AddDays(AddDays).ToSunDate
        ElseIf Text.RegularExpressions.Regex.IsMatch(DueDate, "^CL") Then
            If String.IsNullOrEmpty(line.TransDate) Then Return
            ' The client's payment terms are added to the transaction date as days; with terms of
            ' 14 and a transaction date of the 1st, the due date is the 15th.
            CLI = LA.CLInfoList.GetCLInfo(line.ClientId)
            PaymentTerms = CLI.PaymentTerms
            line.DueDate = line._transDate.Date.AddDays(PaymentTerms).ToSunDate
        ElseIf Text.RegularExpressions.Regex.IsMatch(DueDate, "^[\+,\-][0-9]+$") Then
            ' A bare signed offset is stored as text on the line and is not resolved against any
            ' date here.
            line.DueDate = DueDate
        ElseIf Text.RegularExpressions.Regex.IsMatch(DueDate, "T") Then
            line.DueDate = Today.ToSunDate
        Else
        End If
        Return
    End Sub

    Private Sub ApplyTransDatePreset(ByRef line As ARJLine)
        ' Only fills an empty transaction date; an existing date on the line always wins.
        If String.IsNullOrEmpty(TransDate) Then Return
        If Not String.IsNullOrEmpty(line.TransDate) Then Return
        If TransDate.Contains("..") Then
            line.TransDate = "."
        ElseIf Text.RegularExpressions.Regex.IsMatch(TransDate, "[T]{0,1}[\+,\-][0-9]+") Then
            line.TransDate = Regex.Match(TransDate, "[\+,\-][0-9]+").ToString
        ElseIf Text.RegularExpressions.Regex.IsMatch(TransDate, "T") Then
            line.TransDate = Today.ToSunDate
        Else
            line.TransDate = TransDate
        End If
        Return
    End Sub

    ''' <summary>
    ''' Unlike the date presets, this overwrites any period already on the line. Failures in the
    ''' base-line and "C" branches are logged and leave the period unchanged.
    ''' </summary>
    Private Sub ApplyPeriodPreset(ByRef line As ARJLine)
        Dim BaseLine As ARJLine

        If String.IsNullOrEmpty(Period) Then Return
        If Period.Contains("..") Then
            line.Period = "."
        ElseIf Period.MatchesRegExp("^[\+,\-][0-9]+$", True) Then
            Try
                ' A Return inside the Try leaves the whole method, so without a base line number
                ' the period stays as it was.
                If BaseLineNo = 0 Then Return
                BaseLine = line.GetBaseLine(line.Treference, BaseLineNo)
                If BaseLine Is Nothing Then Return
                Dim SPBL As New velvatix.Helper.SmartPeriod(BaseLine.SPeriod.toSunPeriod)
                ' Shifts the base line's period by the signed preset, e.g. "-1" yields the period
                ' before the base line's period.
                line.Period = SPBL.PeriodSpan(CInt(Period)).toSunPeriod
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        ElseIf Period.MatchesRegExp("^[C,c][\+,\-][0-9]+$", True) Then
            Try
                ' "C+2" becomes "+2", stored as a relative period value on the line.
                line.Period = Period.Replace("C", String.Empty).Replace("c", String.Empty)
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
        ElseIf Not String.IsNullOrEmpty(Period) Then
            ' Any other preset, such as an explicit period, is copied unchanged.
            line.Period = Period
        Else
        End If
        Return
    End Sub

    Private Sub ApplyDCPreset(ByRef line As ARJLine)
        Dim BaseLine As ARJLine

        If String.IsNullOrEmpty(D_C) Then Return
        Select Case D_C
            Case "D"
                line.D_C = "D"
            Case "C"
                line.D_C = "C"
            Case Else
                ' "S" and "R" need a base line; with no base line number or no such line the
                ' indicator is left untouched.
                If BaseLineNo = 0 Then Return
                BaseLine = line.GetBaseLine(line.Treference, BaseLineNo)
                If BaseLine Is Nothing Then Return
                Select Case D_C
                    Case "S"
                        line.D_C = BaseLine.D_C
                    Case "R"
                        ' The reversal treats every indicator other than "D" as credit, so it
                        ' yields "C" only for a base line in "D".
                        line.D_C = IIf(BaseLine.D_C = "D", "C", "D")
                    Case Else

                End Select
        End Select
        Return
    End Sub

    ''' <summary>
    ''' Tests run in order. ".." gives "." and a single J, T or P is copied. Any preset containing U
    ''' becomes "U", and a plain number is copied. The remaining forms need the base line:
    ''' percentage, "Tn" expressions and ratios, all rounded with RoundBA. With a base amount of
    ''' 200, "25%" gives 50. With ratios "1R" and "3R" totalling 4, they give 50 and 150.
    ''' </summary>
    Private Sub ApplyAmountPreset(ByRef line As ARJLine)
        Dim AmountTotalOtherR As Decimal
        Dim AmountBaseLine As ARJLine
        Dim VRate As Decimal
        Dim VAmount As Decimal
        Dim VText As String
        Dim MT As MatchCollection
        Dim VR As String

        If String.IsNullOrEmpty(Amount) Then Return
        If Amount.Contains("..") Then
            line.Amount = "."
        ElseIf Amount.MatchesRegExp("^[J,j,T,t,P,p]$", True) Then
            line.Amount = Amount
        ElseIf Amount.MatchesRegExp("[U,u]", True) Then
            line.Amount = "U"
        Else
            If Regex.IsMatch(Amount, regexDecimalNumber) Then
                line.Amount = Amount
                Return
            End If
            'get BaseLine
            If BaseLineNo = 0 Then Return
            AmountBaseLine = line.GetBaseLine(line.Treference, BaseLineNo)
            If AmountBaseLine Is Nothing Then Return
            If Regex.IsMatch(Amount, regexPercent) Then
                VRate = CDec(Regex.Match(Amount, regexDecimalPart).ToString)
                ' VRate percent of the base line's SAmount, e.g. 25 × 200 / 100 = 50.
                line.Amount = (VRate * AmountBaseLine.SAmount / 100).RoundBA
                Return
            ElseIf Regex.IsMatch(Amount, "T[0-9]") Then
                Try
                    ' Each "T" followed by a digit is evaluated by _ev on its own and replaced by
                    ' its value in the text. The resulting expression is evaluated again and used
                    ' as a percentage of the base amount.
                    MT = Regex.Matches(Amount, "T[0-9]")
                    VText = Amount
                    For Each M As Match In MT
                        Dim VNbr As String
                        VNbr = _ev.Parse(M.Value).value.ToString
                        VText = VText.Replace(M.Value, VNbr)
                    Next
                    VR = _ev.Parse(VText).value.ToString
                    VAmount = Nz(VR, 0)
                    line.Amount = (VAmount * AmountBaseLine.SAmount / 100).RoundBA
                    Return
                Catch ex As Exception
                    ' On failure the amount is set to 0 and the error logged; execution then falls
                    ' through to the ratio step below.
                    line.Amount = 0
                    TextLogger.Log(ex)
                End Try
            End If
            AmountTotalOtherR = getTotalR()
            ' A total of zero means the journal type has no ratio presets, so no ratio is applied
            ' and the division below is never reached.
            If AmountTotalOtherR = 0 Then Return
            If Regex.IsMatch(Amount, regexRatio) Then
                VAmount = CDec(Regex.Match(Amount, regexDecimalPart).ToString)
                ' The share of the base amount is this line's ratio over the total of all ratios
                ' of the journal type.
                line.Amount = (VAmount * AmountBaseLine.SAmount / AmountTotalOtherR).RoundBA
                Return
            Else
            End If
        End If
        Return
    End Sub

    Private Sub ApplyOtherAmountPreset(ByRef line As ARJLine)
        Dim AmountTotalR As Decimal
        Dim OtherAmountBaseLine As ARJLine
        Dim VRate As Decimal
        Dim VAmount As Decimal
        Dim VText As String
        Dim MT As MatchCollection
        Dim VR As String

        ' Same order of tests as ApplyAmountPreset, but on SOtherAmt and rounded with RoundOA for
        ' the line's ConvCode. The ratio divisor still comes from getTotalR over the Amount
        ' presets.
        If String.IsNullOrEmpty(OtherAmt) Then
            Return
        ElseIf OtherAmt.Contains("..") Then
            line.OtherAmt = "."
        ElseIf OtherAmt.MatchesRegExp("^[J,j,T,t,P,p]$", True) Then
            line.OtherAmt = OtherAmt
        ElseIf OtherAmt.MatchesRegExp("[U,u]", True) Then
            line.OtherAmt = "U"
        Else
            If Regex.IsMatch(OtherAmt, regexDecimalNumber) Then
                line.OtherAmt = OtherAmt
            Else
                'get BaseLine
                If BaseLineNo = 0 Then Return
                OtherAmountBaseLine = line.GetBaseLine(line.Treference, BaseLineNo)
                If OtherAmountBaseLine Is Nothing Then Return
                If Regex.IsMatch(OtherAmt, regexPercent) Then
                    VRate = CDec(Regex.Match(OtherAmt, regexDecimalPart).ToString)
                    ' RoundOA takes the line's conversion code, which ApplyPreset sets before
                    ' calling this method.
                    line.OtherAmt = (VRate * OtherAmountBaseLine.SOtherAmt / 100).RoundOA(line.ConvCode)
                    Return
                ElseIf Regex.IsMatch(OtherAmt, "T[0-9]") Then
                    Try
                        MT = Regex.Matches(OtherAmt, "T[0-9]")
                        VText = OtherAmt
                        For Each M As Object In MT
                            Dim VNbr As String
                            VNbr = _ev.Parse(M.ToString).value.ToString
                            VText = VText.Replace(M.ToString, VNbr)
                        Next
                        VR = _ev.Parse(VText).value.ToString
                        VAmount = Nz(VR, 0)
                        line.OtherAmt = (VAmount * OtherAmountBaseLine.SOtherAmt / 100).RoundOA(line.ConvCode)
                        Return
                    Catch ex As Exception
                        ' Failed evaluation zeroes the other amount and logs; execution continues
                        ' to the ratio step below.
                        line.OtherAmt = 0
                        TextLogger.Log(ex)
                    End Try
                End If
                AmountTotalR = getTotalR()
                If AmountTotalR = 0 Then Return
                If Regex.IsMatch(OtherAmt, regexRatio) Then
                    VAmount = CDec(Regex.Match(OtherAmt, regexDecimalPart).ToString)
                    line.OtherAmt = (VAmount * OtherAmountBaseLine.SOtherAmt / AmountTotalR).RoundOA(line.ConvCode)
                    Return
                Else

                End If
            End If
        End If
        Return
    End Sub

    Private Sub ApplyAccountPreset(ByRef line As ARJLine)
        Dim AccountBaseLine As ARJLine
        Dim accnt As Integer
        Dim VText As String
        '2. Hauptkontengruppen
        If line Is Nothing Then Return
        If String.IsNullOrEmpty(AccntCode) Then Return
        If spcExtensions.MatchesRegExp(AccntCode, regexLinkLine, True) Then
            accnt = Regex.Match(AccntCode, "[0-9]+").ToString
            If accnt = 0 Then Return
            AccountBaseLine = line.GetBaseLine(line.Treference, accnt)
            If AccountBaseLine Is Nothing Then Return
            ' The base line's account code is looked up in CAInfoList, and its LinkAcc becomes
            ' this line's account.
            line.AccntCode = BO.LA.CAInfoList.GetCAInfo(AccountBaseLine.AccntCode).LinkAcc
        ElseIf spcExtensions.MatchesRegExp(AccntCode, regexFormular, True) Then
            VText = Regex.Replace(AccntCode, regexFormular, String.Empty)
            line.AccntCode = _ev.Parse(VText).value.ToString
            Return
        Else
            If String.IsNullOrEmpty(line.AccntCode) Then
                line.AccntCode = TwoDot2OneDot(AccntCode)
            End If
        End If
    End Sub

    Private Sub ApplyExtInfoPreset(ByRef line As ARJLine)
    End Sub

    ''' <summary>
    ''' Fills the description only when the line has none or still shows the journal type's default
    ''' description.
    ''' </summary>
    Private Sub ApplyDescriptnPreset(ByRef line As ARJLine)
        Dim Acc As Integer
        Dim AccBL As ARJLine
        Dim RefLine As Integer
        Dim BaseLine As ARJLine
        Dim VText As String


        If line Is Nothing Then Return
        If String.IsNullOrEmpty(LineDescription) Then Return
        If Not (String.IsNullOrEmpty(line.Descriptn) OrElse line.Descriptn = line.JrnalTypeInfo.Description) Then Return
        If Regex.IsMatch(LineDescription, "@[0-9]+N") Then
            Acc = Regex.Match(LineDescription, "[0-9]+").ToString
            If Acc = 0 Then Return
            AccBL = line.GetBaseLine(line.Treference, Acc)
            If AccBL Is Nothing Then Return
            line.Descriptn = AccBL.AccountInfo.Description
        ElseIf Regex.IsMatch(LineDescription, regexLinkLine) Then
            RefLine = Regex.Match(LineDescription, "[0-9]+").ToString
            If RefLine = 0 Then Return
            BaseLine = line.GetBaseLine(line.Treference, RefLine)
            If BaseLine Is Nothing Then Return
            line.Descriptn = BaseLine.AccntCode
        ElseIf spcExtensions.MatchesRegExp(LineDescription, regexFormular, True) Then
            VText = Regex.Replace(LineDescription, regexFormular, String.Empty)
            line.Descriptn = _ev.Parse(VText).value.ToString
            Return
        Else
            line.Descriptn = TwoDot2OneDot(LineDescription)
        End If
    End Sub

    ''' <summary>
    ''' Runs only for new lines. A formula always overwrites. An existing value is kept when
    ''' ReferenceLine is at most 1. Otherwise the preset, after TwoDot2OneDot, replaces the value.
    ''' ApplyR1Preset to ApplyR9Preset repeat this for their own fields.
    ''' </summary>
    Private Sub ApplyR0Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR0) Then Return
        If Regex.IsMatch(AnalR0, regexFormular) Then
            VText = Regex.Replace(AnalR0, regexFormular, String.Empty)
            line.AnalR0 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR0) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR0 = TwoDot2OneDot(AnalR0)
        End If
    End Sub

    Private Sub ApplyR1Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR1) Then Return
        If Regex.IsMatch(AnalR1, regexFormular) Then
            VText = Regex.Replace(AnalR1, regexFormular, String.Empty)
            line.AnalR1 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR1) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR1 = TwoDot2OneDot(AnalR1)
        End If
    End Sub

    Private Sub ApplyR2Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR2) Then Return
        If Regex.IsMatch(AnalR2, regexFormular) Then
            VText = Regex.Replace(AnalR2, regexFormular, String.Empty)
            line.AnalR2 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR2) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR2 = TwoDot2OneDot(AnalR2)
        End If
    End Sub

    Private Sub ApplyR3Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR3) Then Return
        If Regex.IsMatch(AnalR3, regexFormular) Then
            VText = Regex.Replace(AnalR3, regexFormular, String.Empty)
            line.AnalR3 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR3) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR3 = TwoDot2OneDot(AnalR3)
        End If
    End Sub

    Private Sub ApplyR4Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR4) Then Return
        If Regex.IsMatch(AnalR4, regexFormular) Then
            VText = Regex.Replace(AnalR4, regexFormular, String.Empty)
            line.AnalR4 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR4) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR4 = TwoDot2OneDot(AnalR4)
        End If
    End Sub

    Private Sub ApplyR5Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR5) Then Return
        If Regex.IsMatch(AnalR5, regexFormular) Then
            VText = Regex.Replace(AnalR5, regexFormular, String.Empty)
            line.AnalR5 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR5) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR5 = TwoDot2OneDot(AnalR5)
        End If
    End Sub

    Private Sub ApplyR6Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR6) Then Return
        If Regex.IsMatch(AnalR6, regexFormular) Then
            VText = Regex.Replace(AnalR6, regexFormular, String.Empty)
            line.AnalR6 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR6) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR6 = TwoDot2OneDot(AnalR6)
        End If
    End Sub

    Private Sub ApplyR7Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR7) Then Return
        If Regex.IsMatch(AnalR7, regexFormular) Then
            VText = Regex.Replace(AnalR7, regexFormular, String.Empty)
            line.AnalR7 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR7) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR7 = TwoDot2OneDot(AnalR7)
        End If
    End Sub

    Private Sub ApplyR8Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR8) Then Return
        If Regex.IsMatch(AnalR8, regexFormular) Then
            VText = Regex.Replace(AnalR8, regexFormular, String.Empty)
            line.AnalR8 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR8) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR8 = TwoDot2OneDot(AnalR8)
        End If
    End Sub

    Private Sub ApplyR9Preset(ByRef line As ARJLine)
        Dim VText As String
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
        If String.IsNullOrEmpty(AnalR9) Then Return
        If Regex.IsMatch(AnalR9, regexFormular) Then
            VText = Regex.Replace(AnalR9, regexFormular, String.Empty)
            line.AnalR9 = _ev.Parse(VText).value.ToString
        ElseIf Not String.IsNullOrEmpty(line.AnalR9) AndAlso line.ReferenceLine <= 1 Then
        Else
            line.AnalR9 = TwoDot2OneDot(AnalR9)
        End If
    End Sub

    Public Sub ApplyPreset(ByRef line As ARJLine)
        Try
            ' Presets apply only to new lines that do not suppress them, and only for a preset
            ' with a line number.
            If line Is Nothing OrElse line._SuppressPreset Then Return
            If (line IsNot Nothing AndAlso line.IsNew) = False Then Return
            If LineNo = 0 Then Return
            line.Prompt = LinePrompt
            ' A default reference is set before any helper calls GetBaseLine with line.Treference.
            If String.IsNullOrEmpty(line.Treference) Then line.Treference = "."
            ApplyPeriodPreset(line)  '12. Periodenpreset
            ' Period preset runs before this registration; every later step may evaluate formulas
            ' through _ev with the line's functions available.
            _ev.AddEnvironmentFunctions(line)
            Try
            ApplyTransDatePreset(line) '15. Transaktionsdatumpreset wird normalerweise durch Belegdatum besetzt
            ApplyDescriptnPreset(line) '1. Textpreset vor Kontopreset
            ApplyAccountPreset(line) '2. Konto
            ' The conversion code is set before the other amount preset, so its RoundOA rounding
            ' uses the preset currency.
            If Not String.IsNullOrEmpty(ConvCode) Then line.ConvCode = TwoDot2OneDot(ConvCode)
            If Not String.IsNullOrEmpty(Me.ConvRate) Then line.ConvRateStr = TwoDot2OneDot(Me.ConvRate) '7. Preset Kurs
            ApplyDCPreset(line)  '13 Preset für D/C-Indikator
            ' Analysis code presets R0 to R9, each guarded again inside ApplyPresetForTCode.
            ApplyPresetForTCode(line)
            ApplyExtInfoPreset(line)
            ApplyOtherAmountPreset(line) '8. Preset Fremdwährung
            ApplyAmountPreset(line) '3. Preset Mandantenwährung
            ApplyDueDatePreset(line) '16. Preset Fälligkeitsdatum
            'test ist baselinr
            If AccntType1 = "*" Then
                ' Only an exact "*" sets the flag; nothing here clears it.
                line._IsBaseLine = True
            End If
            ' This also runs when an earlier step throws, so the line's environment functions
            ' do not stay registered with the evaluator.
            Finally
            _ev.RemoveEnvironmentFunctions(line)
            End Try
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public and guarded like ApplyPreset, so it can be called on its own. It applies the ten
    ''' analysis presets in order but does not register the line's environment functions with _ev
    ''' itself.
    ''' </summary>
    Public Sub ApplyPresetForTCode(ByRef line As ARJLine)
        If line Is Nothing OrElse line._SuppressPreset Then Return
        If (line IsNot Nothing AndAlso line.IsNew) = False Then Return

        ApplyR0Preset(line)
        ApplyR1Preset(line)
        ApplyR2Preset(line)
        ApplyR3Preset(line)
        ApplyR4Preset(line)
        ApplyR5Preset(line)
        ApplyR6Preset(line)
        ApplyR7Preset(line)
        ApplyR8Preset(line)
        ApplyR9Preset(line)
    End Sub


#Region " Data Access "

    Friend Shared Function GetJPLInfo(ByVal dr As velvatix_RFMSC) As JPLInfo
        ' Builds one preset line from a data row.
        Return New JPLInfo(dr)
    End Function

    ''' <summary>
    ''' Gives an instance with only the journal type set; all other presets keep their initial
    ''' values.
    ''' </summary>
    Friend Shared Function EmptyJPInfo(ByVal JPCode As Object) As JPLInfo
        Dim JPExisted As New JPLInfo
        JPExisted._jrnalType = JPCode
        Return JPExisted
    End Function

    ''' <summary>
    ''' The journal type and line number come from the row's key fields. All preset strings come
    ''' from PSM_DATA. Each sub-field is cut out by name using the JP class schema and then trimmed.
    ''' </summary>
    Private Sub Fetch(ByVal dr As velvatix_RFMSC)
        Dim tmp As String
        Dim psmdata As String

        tmp = dr.KEY_FIELDS
        _jrnalType = ClassSchema(Of JP).GetSubData("_jrnalType", tmp).Trim
        _lineNo.Text = ClassSchema(Of JP).GetSubData("_lineNo", tmp).Trim
        _lookup = dr.LOOKUP.Trim
        ' Only trailing spaces are removed, so the data keeps its leading characters before the
        ' sub-fields are cut from it.
        psmdata = dr.PSM_DATA.TrimEnd
        _updated = dr.UPDATED.Trim
        _linePrompt = ClassSchema(Of JP).GetSubData("_linePrompt", psmdata).Trim
        _baseLineNo = ClassSchema(Of JP).GetSubData("_baseLineNo", psmdata).Trim
        _period = ClassSchema(Of JP).GetSubData("_period", psmdata).Trim
        _transDate = ClassSchema(Of JP).GetSubData("_transDate", psmdata).Trim
        _descriptn = ClassSchema(Of JP).GetSubData("_descriptn", psmdata).Trim
        _accntCode = ClassSchema(Of JP).GetSubData("_accntCode", psmdata).Trim
        _assetCode = ClassSchema(Of JP).GetSubData("_assetCode", psmdata).Trim
        _subCode = ClassSchema(Of JP).GetSubData("_subCode", psmdata).Trim
        _convCode = ClassSchema(Of JP).GetSubData("_convCode", psmdata).Trim
        _otherAmt = ClassSchema(Of JP).GetSubData("_otherAmt", psmdata).Trim
        _amount = ClassSchema(Of JP).GetSubData("_amount", psmdata).Trim
        _force = ClassSchema(Of JP).GetSubData("_force", psmdata).Trim
        _onlineAlloc = ClassSchema(Of JP).GetSubData("_onlineAlloc", psmdata).Trim
        _dueDate = ClassSchema(Of JP).GetSubData("_dueDate", psmdata).Trim
        _accntType1 = ClassSchema(Of JP).GetSubData("_accntType1", psmdata).Trim
        _accntType2 = ClassSchema(Of JP).GetSubData("_accntType2", psmdata).Trim
        _vID = ClassSchema(Of JP).GetSubData("_vID", psmdata).Trim
        _convRate = ClassSchema(Of JP).GetSubData("_convRate", psmdata).Trim
        _dc = ClassSchema(Of JP).GetSubData("_dc", psmdata).Trim
        _analR0 = ClassSchema(Of JP).GetSubData("_analR0", psmdata).Trim
        _analR1 = ClassSchema(Of JP).GetSubData("_analR1", psmdata).Trim
        _analR2 = ClassSchema(Of JP).GetSubData("_analR2", psmdata).Trim
        _analR3 = ClassSchema(Of JP).GetSubData("_analR3", psmdata).Trim
        _analR4 = ClassSchema(Of JP).GetSubData("_analR4", psmdata).Trim
        _analR5 = ClassSchema(Of JP).GetSubData("_analR5", psmdata).Trim
        _analR6 = ClassSchema(Of JP).GetSubData("_analR6", psmdata).Trim
        _analR7 = ClassSchema(Of JP).GetSubData("_analR7", psmdata).Trim
        _analR8 = ClassSchema(Of JP).GetSubData("_analR8", psmdata).Trim
        _analR9 = ClassSchema(Of JP).GetSubData("_analR9", psmdata).Trim
    End Sub

#End Region

End Class
End Namespace
