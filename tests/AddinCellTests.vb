Imports System.Windows.Forms
Imports ExcelHost
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>The add-in's cell and template jobs, clicked on its ribbon in the host, read back from the workbook.</summary>
Public Class AddinCellTests

    ''' <summary>
    ''' Clicks the ribbon button while the user answers the dialogs it opens: a ValueSelector by taking the
    ''' row with the code, a ConfirmDialog with OK (its text is returned, so an error shown fails the test).
    ''' </summary>
    Private Shared Function ClickAnswering(host As Host, caption As String, Optional code As String = Nothing) As List(Of String)
        Return Answering(Sub(f) Pick(f, code), Sub() Assert.True(host.Click(caption)))
    End Function

    <Fact>
    Public Sub RecalcSheetComputesFormulasInManualMode()
        Dim host = AddinTests.StartLoggedIn()
        Assert.True(host.Click("Manual Calc"))
        host.Edit("A1", "42")
        host.Edit("B1", "=PadLeft(A1, 5, ""0"")")
        Assert.Equal("00042", host.Application.Range("B1").Value)
        host.Edit("A1", "7")
        Assert.Equal("00042", host.Application.Range("B1").Value)
        Assert.Empty(ClickAnswering(host, "Recalc Sheet"))
        Assert.Equal("00007", host.Application.Range("B1").Value)
    End Sub

    <Fact>
    Public Sub CommentsAndValuesTradePlaces()
        Dim host = AddinTests.StartLoggedIn()
        Dim app = host.Application
        app.Range("A1").AddComment("Revenue")
        host.Edit("A2", "125")
        host.Edit("B1", "Cost")
        host.SelectRange("A1:A2")
        Assert.Empty(ClickAnswering(host, "Comment->Value"))
        Assert.Equal("Revenue", app.Range("A1").Value)
        Assert.Equal(125.0, app.Range("A2").Value)
        host.SelectRange("B1:B2")
        Assert.Empty(ClickAnswering(host, "Value->Comment"))
        Assert.Equal("Cost", app.Range("B1").Comment.Text)
        Assert.False(app.Range("B1").Comment.Visible)
        Assert.Null(app.Range("B2").Comment)
    End Sub

    <Fact>
    Public Sub XlsToTemplateAddsOrShowsTheConfigSheet()
        Dim host = AddinTests.StartLoggedIn()
        Dim book = host.Application.ActiveWorkbook
        Assert.Empty(ClickAnswering(host, "Xls -> Template"))
        Assert.Equal(2, book.Worksheets.Count)
        Dim config = book.Worksheets(1)
        Assert.Equal("<#Config>", config.Name)
        config.Visible = False
        Assert.Empty(ClickAnswering(host, "Xls -> Template"))
        Assert.Equal(2, book.Worksheets.Count)
        Assert.True(config.Visible)
    End Sub

    <Fact>
    Public Sub DefineBandNamesTheSelection()
        Dim host = AddinTests.StartLoggedIn()
        Dim book = host.Application.ActiveWorkbook, data = book.Worksheets(1)
        Dim config = book.Worksheets.Add(After:=data)
        config.Name = "<#Config>"
        config.Range("A1:B1").Value = {"Variable", "Definition"}
        config.Range("A10").Value = "Orders"
        config.Range("B10").Value = "User Table(<QD/>)"
        data.Activate()
        host.SelectRange("A3:D8")
        Assert.Empty(ClickAnswering(host, "Define Band", "Orders"))
        Assert.Equal("$A$3:$D$8", host.Application.Range("__Orders__").Address)
        host.SelectRange("A3:D9")
        Dim asked = ClickAnswering(host, "Define Band", "Orders")
        Assert.Contains("__Orders__ already exists", Assert.Single(asked))
        Assert.Equal("$A$3:$D$9", host.Application.Range("__Orders__").Address)
        host.SelectRange("F1:F2")
        Assert.Empty(ClickAnswering(host, "Define Band", "_.ignore._"))
        Assert.Equal("$F$1:$F$2", host.Application.Range("_.ignore._").Address)
    End Sub

    <Fact>
    Public Sub DoubleClickOnAVariableGoesToItsFirstConfigRow()
        Dim host = AddinTests.StartLoggedIn()
        Dim book = host.Application.ActiveWorkbook, data = book.Worksheets(1)
        Dim config = book.Worksheets.Add(After:=data)
        config.Name = "<#Config>"
        ' The variable Title is listed twice in column M, the second time with spaces around it.
        config.Range("M10").Value = "Title"
        config.Range("M11").Value = " Title "
        data.Range("A1").Value = "<#Title>"
        data.Activate()
        Assert.True(host.DoubleClick("A1"))
        Dim cell = host.Application.ActiveCell
        Assert.Equal({"<#Config>", "$M$10"}, {cell.Worksheet.Name, cell.Address})
    End Sub

    <Fact>
    Public Sub GetSheetGivesTheSheetNameOfAnAddress()
        ' The address a tag gives for its cell: the quoted sheet name, "!" and the cell.
        Assert.Equal("Budget 2025", CStr(VELSARIA.Extensions.GetSheet("'Budget 2025'!$B$5")))
        Assert.Equal("Sheet1", CStr(VELSARIA.Extensions.GetSheet("Sheet1!A1:C3")))
    End Sub
End Class
