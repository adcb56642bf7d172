Imports velvatix.BO
Imports velvatix.Helper
Imports velvatix.UI
Imports Xunit

''' <summary>
''' The selectors and UI parts as the add-in opens them (the AddinModule pieces in SoldeLio), each modal window driven
''' by a timer that finds it among the open forms, as a user would answer it.
''' </summary>
Public Class UITests
    <Fact>
    Public Sub SelectorsGiveWhatIsPickedAndNothingOnCancel()
        ' DefineBand: a user table or "_.ignore._" from a SimpleInfo list.
        Dim lst As New List(Of SimpleInfo) From {New SimpleInfo With {._Code = "SALES", ._Description = "Sales lines"},
                                                 New SimpleInfo With {._Code = "_.ignore._", ._Description = "Ignore range"}}
        Dim title As String = Nothing
        Assert.Equal("_.ignore._", Driving(Sub(f)
                                               title = f.Text
                                               Pick(f, "_.ignore._")
                                           End Sub, Function() ValueSelector.SelectValue(lst, "Select user table", "", Nothing, "")))
        Assert.Equal("Select user table", title)
        ' Cancel gives an empty code: the caller stops.
        Assert.Equal("", Driving(Sub(f) Ctl(Of Button)(f, "btnCancel").PerformClick(),
                                 Function() ValueSelector.SelectValue(lst, "Select user table", "SALES", Nothing, "")))
        ' The current value is the row OK takes; the filter narrows the rows.
        Assert.Equal("SALES", Driving(Sub(f) Ctl(Of Button)(f, "btnOK").PerformClick(),
                                      Function() ValueSelector.SelectValue(lst, "Select user table", "SALES", Nothing, "")))
        Dim visible As Integer
        Driving(Sub(f)
                    visible = Ctl(Of DataGridView)(f, "grid").Rows.Cast(Of DataGridViewRow).Count(Function(r) r.Visible)
                    Ctl(Of Button)(f, "btnCancel").PerformClick()
                End Sub, Function() ValueSelector.SelectValue(lst, "Select user table", "", Nothing, "ignore"))
        Assert.Equal(1, visible)

        ' Change DB: the business entities behind the link source "DB" in the seed database.
        TestSession.LogIn()
        Assert.Equal("DEM", Driving(Sub(f) Pick(f, "DEM"), Function() ValueSelector.SelectValue("DB", "Select Database", "", Nothing, "")))

        ' DISTINCT(...) on <#Config>: ticked columns come back as the items; Cancel gives none.
        Dim ticked = Driving(Sub(f)
                                 Dim grid = Ctl(Of DataGridView)(f, "grid")
                                 For Each r As DataGridViewRow In grid.Rows
                                     r.Cells("Pick").Value = True
                                 Next
                                 Ctl(Of Button)(f, "btnOK").PerformClick()
                             End Sub, Function() DiscretSelector.SelectList(lst, "Select disctint columns", Nothing, ""))
        Assert.Equal({"SALES", "_.ignore._"}, ticked.Cast(Of SimpleInfo).Select(Function(i) i.Code).ToArray)
        Assert.Empty(Driving(Sub(f) Ctl(Of Button)(f, "btnCancel").PerformClick(),
                             Function() DiscretSelector.SelectList(lst, "Select disctint columns", Nothing, "")))
        ' LookupSet: the values already in the cell come ticked, the result joins the codes.
        Assert.Equal("SALES,_.ignore._", Driving(Sub(f)
                                                     Dim grid = Ctl(Of DataGridView)(f, "grid")
                                                     Assert.True(CBool(grid.Rows(0).Cells("Pick").Value))
                                                     grid.Rows(1).Cells("Pick").Value = True
                                                     Ctl(Of Button)(f, "btnOK").PerformClick()
                                                 End Sub, Function() MultiValueSelector.SelectValues(lst, "Please select a value", "SALES", Nothing, "")))
        ' CalendarLink: the day picked (here the one in the box) as a short date; Cancel gives nothing.
        Dim day = New Date(2025, 3, 15).ToShortDateString
        Assert.Equal(day, Driving(Sub(f) Ctl(Of Button)(f, "btnOK").PerformClick(), Function() DateSelector.SelectValue(day)))
        Assert.Equal("", Driving(Sub(f) Ctl(Of Button)(f, "btnCancel").PerformClick(), Function() DateSelector.SelectValue(day)))
    End Sub

    <Fact>
    Public Sub PartFactoriesOpenTheScreenACommandNames()
        TestSession.LogIn()
        ' FindPart asks the module factories in turn; a name none knows gives no part and no window.
        Assert.Null(POUIPartFactory.GetPart("DB", Nothing))
        Assert.Null(SOUIPartFactory.GetPart("NoSuchScreen", Nothing))
        PartHostingForm.ShowPartForm(Nothing, True)

        ' SendCmd with window=dialog: the list of business entities, closed by the user.
        Dim part = SOUIPartFactory.GetPart("DB", New velvatixCmdArgs("DB") With {._window = "2"})
        Dim codes As New List(Of String)
        Dim closed As Boolean
        Driving(Sub(f)
                    Assert.IsType(Of PartHostingForm)(f)
                    codes.AddRange(Ctl(Of DataGridView)(f, "grid").Rows.Cast(Of DataGridViewRow).Select(Function(r) DirectCast(r.DataBoundItem, IInfo).Code))
                    Ctl(Of Button)(f, "btnClose").PerformClick()
                End Sub, Function()
                             PartHostingForm.ShowPartForm(part, True, , Sub(s, e) closed = True)
                             Return 0
                         End Function)
        Assert.Contains("DEM", codes)
        Assert.True(closed)

        ' With an id the part holds the object itself.
        Dim one = UIPartFactory.GetPart("DB", New velvatixCmdArgs("DB", "DEM"))
        Assert.Equal("DEM", Assert.IsType(Of PS.DB)(one.Data).DbId.Trim)

        ' An API's output table goes to the DTViewer, an exception to its viewer.
        Dim dt As New DataTable("Out")
        dt.Columns.Add("A") : dt.Rows.Add("x")
        Assert.Same(dt, SOUIPartFactory.GetPart("DTViewer", New velvatixCmdArgs("DTViewer") With {._bo = dt}).Data)
        Dim ex As New InvalidOperationException("boom")
        Assert.Same(ex, SOUIPartFactory.GetPart("Exception", New velvatixCmdArgs("Exception") With {._bo = ex}).Data)
    End Sub
End Class
