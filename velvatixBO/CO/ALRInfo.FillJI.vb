Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.LA
Imports velvatix.Helper

Namespace CO

Partial Public Class ALRInfo

    ''' <summary>
    ''' Splits the source lines in pJI by the ratio lines that the rule's query gives for the period
    ''' (fixed values, fixed percentages or proportional ratios). The analysis codes whose T flag is
    ''' set, and a description column when the query has one, come from the ratio lines.
    ''' </summary>
    Friend Sub FillJI(ByVal pPeriod As SmartPeriod, ByRef pJI As JI)
        Dim outQD As QD = MyQD.Clone
        RAL.DecoratePeriodFilter(pPeriod, outQD)
        Dim dt As DataTable = SQLCommander.Extract(outQD.BuildSQL(), "", 0)
        _ratioJILines = DataTableExtensions.Build_JILines(dt, True)
        _analysisCodesInRatio.Clear()
        Dim flags() As Boolean = {_t0, _t1, _t2, _t3, _t4, _t5, _t6, _t7, _t8, _t9}
        For i As Integer = 0 To 9
            If flags(i) Then _analysisCodesInRatio("AnalT" & i) = i
        Next
        If dt.Columns.Contains("Descriptn") Then _analysisCodesInRatio("Descriptn") = 10
        _totalAmount = _ratioJILines.Sum(Function(l) Math.Abs(l.SAmount))
        TextLogger.Log(SatResourceProxy.ResStr("..:|Allocation Ratio {0} |:.."), _alrCode)
        Select Case RatioOption
            Case ALRatio.Fixed : FillJI_FixedValue(pJI)
            Case ALRatio.Percent : FillJI_Percent(pJI)
            Case Else : FillJI_Ratio(pJI)
        End Select
    End Sub

End Class

End Namespace
