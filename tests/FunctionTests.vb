Imports System.Globalization
Imports ExcelHost
Imports velvatix.BO
Imports Xunit

''' <summary>The worksheet functions of SoldeLio.Functions, evaluated in cells of the host as Excel does, behind the login.</summary>
Public Class FunctionTests
    ''' <summary>Types the formula into the cell and reads back what the cell shows (numbers invariant).</summary>
    Private Shared Function Calc(host As Host, formula As String, Optional cell As String = "A1") As String
        ' Reading with the invariant culture gives a dot for decimals and "True" or "False" for
        ' booleans, whatever the machine's settings.
        host.Edit(cell, formula)
        Return Convert.ToString(host.Application.Range(cell).Value, CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub PeriodFunctionsWorkFromTheCurrentPeriod()
        Dim host = AddinTests.StartLoggedIn()
        ' The current period is 2025001; PN gives the next period and rolls 2025012 over to
        ' 2026001.
        Assert.Equal("2025001", Calc(host, "=PA()"))
        Assert.Equal("2025002", Calc(host, "=PN()"))
        Assert.Equal("2026001", Calc(host, "=PN(""2025012"")"))
        ' QHF gives the first period of the previous quarter: 2025001 gives 2024010, and 2025005,
        ' in the second quarter, gives 2025001.
        Assert.Equal("2024010", Calc(host, "=QHF()"))
        Assert.Equal("2025001", Calc(host, "=QHF(""2025005"")"))
        ' YH gives the last period of the year before.
        Assert.Equal("2024012", Calc(host, "=YH()"))
        ' From 2024011 to 2025002 is three periods: 2024012, 2025001 and 2025002.
        Assert.Equal("3", Calc(host, "=PeriodDiff(""2024011"", ""2025002"")"))
        Assert.Equal("31", Calc(host, "=DayCount(""2025001"")"))
        ' February 2024 is in a leap year, so it has 29 days.
        Assert.Equal("29", Calc(host, "=DayCount(""2024002"")"))
        ' An empty cell or an invalid text as the period: the message, not a period.
        Assert.Equal("The period is empty", Calc(host, "=QHF(B9)"))
        Assert.Equal("The period is empty", Calc(host, "=PeriodDiff(B9, ""2025002"")"))
        Assert.Equal("abc is not a valid period", Calc(host, "=PA(""abc"")"))
    End Sub

    <Fact>
    Public Sub DateFunctions()
        Dim fn As New SoldeLio.Functions()
        Assert.Equal("2025-01-31", fn.SDate("20250131"))
        Assert.Equal("31.01.2025", fn.SDate("20250131", "dd.MM.yyyy"))
        Assert.Equal("2025-02-01", fn.DateOffset("20250131", "1"))
        Assert.Equal("2024-12-31", fn.DateOffset("20250131", "-31"))
        ' The 31 days of January plus the 28 of February make 59.
        Assert.Equal(59, fn.DayDiff("20250101", "20250301"))
        Assert.Equal(1, fn.Week("20250101"))
        Assert.Equal(2, fn.Week("20250106", "2", "1"))
        ' Wednesday 2025-01-08 falls in the week that starts on Sunday 2025-01-05.
        Assert.Equal("2025-01-05", fn.WeekStart("20250108"))
    End Sub

    <Fact>
    Public Sub WorkingDaysFollowTheSavedHolidaysAndWeekend()
        Dim host = AddinTests.StartLoggedIn()
        Try
            ' Only Sunday is a weekend day here, so Saturdays count as working days.
            WorkingDay.SaveWeekend(New List(Of DayOfWeek) From {DayOfWeek.Sunday})
            WorkingDay.SaveHolidays(New List(Of Holiday) From {
                New Holiday With {.Month = "01", .Day = "01", .Descriptn = "New year"},
                New Holiday With {.Month = "01", .Day = "20", .Descriptn = "Monday off"},
                New Holiday With {.Month = "01", .Day = "26", .Descriptn = "On a Sunday"}})
            ' January 2025: 31 days, 4 Sundays, holidays on Wed 1, Mon 20 and Sun 26.
            Assert.Equal("25", Calc(host, "=WDayCount(""2025001"")"))
            ' HDayCount counts all three saved holidays, the Sunday included.
            Assert.Equal("3", Calc(host, "=HDayCount(""2025001"")"))
            Assert.Equal("True", Calc(host, "=IsHoliday(""20250120"")"))
            Assert.Equal("False", Calc(host, "=IsHoliday(""20250121"")"))
            ' Sat 18 + 1 = Sun 19, then Mon 20 (holiday), so Tue 21; Tue 21 - 2 = Sun 19, back to Sat 18 (a working day now).
            Assert.Equal("2025-01-21", Calc(host, "=WDateOffset(""20250118"", ""1"")"))
            Assert.Equal("2025-01-18", Calc(host, "=WDateOffset(""20250121"", ""-2"")"))
        Finally
            Dim rep As New RFMSCRepository
            ' The saved holidays and weekend are deleted and the cache dropped, so later tests do
            ' not see this setup.
            rep.DeleteItem("Holidays")
            rep.DeleteItem("Weekend")
            WorkingDay.InvalidateCache()
        End Try
    End Sub

    <Fact>
    Public Sub TextFunctions()
        Dim host = AddinTests.StartLoggedIn()
        host.Edit("B1", "7")
        ' B1 holds 7, which is padded on the left with "0" to a width of 5.
        Assert.Equal("00007", Calc(host, "=PadLeft(B1, 5, ""0"")"))
        Dim fn As New SoldeLio.Functions()
        ' "N2" gives two decimals, and the two arguments after it are the group and decimal
        ' separators.
        Assert.Equal("1 234,50", fn.SValue("1234.5", "N2", " ", ","))
        Assert.Equal("One thousand two hundred thirty-four dollars and fifty cents", fn.Read_EN("1234.5", "dollars", "cents"))
        ' 1295 is 35 × 36 + 35, so two Z digits; "100" in base 36 is 36 × 36 = 1296.
        Assert.Equal("ZZ", fn.ToBase36("1295"))
        Assert.Equal(1296L, fn.FromBase36("100"))
        ' NextCode keeps the width when it can (INV009 to INV010) and grows the number when it
        ' overflows (A99 to A100).
        Assert.Equal("INV010", fn.NextCode("INV009"))
        Assert.Equal("A100", fn.NextCode("A99"))
    End Sub

    <Fact>
    Public Sub DataFunctionsReadTheEntity()
        Dim host = AddinTests.StartLoggedIn()
        Dim cat = CATEGORY.NewCATEGORY("TFNC")
        cat.Descriptn = "Function test"
        cat.Header = "Code"
        cat.Len = "15"
        cat.Save()
        Dim lu = LOOKUP.NewLOOKUP("TFNC", "K1")
        lu.Descriptn = "Kilo one"
        lu.LookupAlt = "ALT1"
        lu.Save()
        TestDb.Run("INSERT INTO SALFLDGDEM (ACCNT_CODE, PERIOD, JRNAL_NO, JRNAL_LINE, AMOUNT) VALUES " &
                   "('TFN100', 2025001, 990001, 1, 100), ('TFN100', 2025001, 990001, 2, -30.25), ('TFN100', 2025002, 990002, 1, 500), ('TFN200', 2025001, 990001, 3, 7)")
        ' Without a field name Slookup returns the description; a third argument names another
        ' field, and an unknown key gives empty text.
        Assert.Equal("Kilo one", Calc(host, "=Slookup(""TFNC"", ""K1"")"))
        Assert.Equal("ALT1", Calc(host, "=Slookup(""TFNC"", ""K1"", ""LookupAlt"")"))
        Assert.Equal("", Calc(host, "=Slookup(""TFNC"", ""K9"")"))
        ' Sum of account TFN100 in the current period; entity, account and period come from cells.
        host.Edit("B1", "DEM")
        host.Edit("B2", "TFN100")
        host.Edit("B3", "=PA()")
        ' TFN100 in 2025001 sums to 100 − 30.25 = 69.75; the 500 in 2025002 and the TFN200 row
        ' fall outside the filters.
        Assert.Equal("69.75", Calc(host, "=TT_VELSARIA_EB(""0,2,{P}1,LA,V=4,F=A,K=\LA\Ledger,F={P}2,T={P}2,K=ACCNT_CODE,F={P}3,T={P}3,K=PERIOD,E=1,O=AMOUNT,"",A5,B1,B2,B3)", "A5"))
        Assert.Equal("False", Calc(host, "=IsPeriodClosed(""2025001"")"))
        ' In this entity 2025001 is open and 2024012 is closed.
        Assert.Equal("True", Calc(host, "=IsPeriodClosed(""2024012"")"))
        ' SwitchDTB finds the add-in among the host's COM add-ins and keeps its entity and period.
        Assert.Equal("0", Calc(host, "=SwitchDTB()"))
        Assert.Equal("DEM", velvatix.Helper.Context.velvatixContext.CurrentBECode)
        Assert.Equal("2025001", CStr(Csla.ApplicationContext.ClientContext("CP")))
    End Sub
End Class
