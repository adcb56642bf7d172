Imports FlexCel.Report

Partial Public Class FlexelReporter

    ''' <summary>
    ''' Before a run: the template (unless one was given), every table under its report name, the
    ''' built-in variables (after the additional ones) and the report functions.
    ''' </summary>
    Private Sub ArrangeDataBeforeRun()
        If _templateFile Is Nothing Then _templateFile = GetTemplateCloneFromCache()
        For Each dt As DataTable In _dataTables
            _report.AddTable(NormalizeTableName(dt.TableName), dt, TDisposeMode.DoNotDispose)
        Next
        SetReportValues()
        SetReportFunctions()
    End Sub

    ''' <summary>A table loaded during the run (a user table) also becomes visible to the table
    ''' functions FindUp, FindDown, CSum and MatchSeqPattern.</summary>
    Private Sub AddTableTo_Tag_Imp(ByVal dt As DataTable)
        If dt Is Nothing Then Exit Sub
        If _FindUp IsNot Nothing Then _FindUp.AddTable(dt)
        If _FindDown IsNot Nothing Then _FindDown.AddTable(dt)
        If _CSum IsNot Nothing Then _CSum.AddTable(dt)
        If _MatchSeqPattern IsNot Nothing Then _MatchSeqPattern.AddTable(dt)
    End Sub
End Class
