' Date, time and working-day functions. Holidays and weekend days come from WorkingDay (RFMSC keys
' "Holidays" and "Weekend").
Public Class SDate_Imp : Inherits RtfImp(Of SDATE_rtf) : End Class
Public Class DATEOFFSET_Imp : Inherits RtfImp(Of DATEOFFSET_rtf) : End Class
Public Class WDateOffset_Imp : Inherits RtfImp(Of WDateOffset_rtf) : End Class
Public Class Week_Imp : Inherits RtfImp(Of Week_rtf) : End Class
Public Class WeekStart_Imp : Inherits RtfImp(Of WSTART_rtf) : End Class
Public Class WeekEnd_Imp : Inherits RtfImp(Of WEND_rtf) : End Class
Public Class SUNDATE2DATE_Imp : Inherits RtfImp(Of SUNDATE2DATE_rtf) : End Class

''' <summary>STime(time[, format]): the time as HH:mm:ss, or in the .NET format given.</summary>
Public Class STime_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 2, "STime accept one or two parameters: the time and optionally its format")
            Dim t As New SmartTime(If(TypeOf parameters(0) Is Date, parameters(0), UdfArgs.AsText(parameters(0))))
            If parameters.Length = 2 Then Return t.ToString(UdfArgs.AsText(parameters(1)))
            Return t.Text
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>DayDiff(from, to): days from the first date to the second.</summary>
Public Class DayDiff_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 2, 2, "DayDiff accept two parameters: from date and to date")
            Return (UdfArgs.AsDate(parameters(1)).Date - UdfArgs.AsDate(parameters(0)).Date).Days
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>
''' DayIntersect(from1, to1, from2, to2): days (both ends counted) that the two date ranges share; an
''' empty end date leaves its range open.
''' </summary>
Public Class DayIntersect_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 4, 4, Me.GetType.Name.Replace("_Imp", "") & " accept four parameters: from and to date of the first range, from and to date of the second")
            Dim first As Date = {UdfArgs.AsDate(parameters(0)), UdfArgs.AsDate(parameters(2))}.Max.Date
            Dim last As Date = {UdfArgs.AsDate(parameters(1), False), UdfArgs.AsDate(parameters(3), False)}.Min.Date
            If last < first Then Return 0
            Return CountDays(first, last)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    Protected Overridable Function CountDays(ByVal first As Date, ByVal last As Date) As Integer
        Return (last - first).Days + 1
    End Function
End Class

''' <summary>WDayIntersect(from1, to1, from2, to2): working days that the two date ranges share.</summary>
Public Class WDayIntersect_Imp
    Inherits DayIntersect_Imp
    Protected Overrides Function CountDays(ByVal first As Date, ByVal last As Date) As Integer
        Return Enumerable.Range(0, (last - first).Days + 1).Count(Function(i) WorkingDay.IsWorkingDay(first.AddDays(i)))
    End Function
End Class

''' <summary>Days of the period's month (the period taken as the month, as DayCount does) that pass the test.</summary>
Public MustInherit Class PeriodDayCount_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Private ReadOnly _test As Func(Of Date, Boolean)
    Protected Sub New(ByVal test As Func(Of Date, Boolean))
        _test = test
    End Sub
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            Dim sp As SmartPeriod = SmartPeriod.CurrentPeriod
            If parameters IsNot Nothing AndAlso parameters.Length >= 1 Then sp = New SmartPeriod(UdfArgs.AsText(parameters(0)))
            Return Enumerable.Range(1, Date.DaysInMonth(sp.Year, sp.Period)).Count(Function(d) _test(New Date(sp.Year, sp.Period, d)))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>WDayCount(period): working days in the period's month.</summary>
Public Class WDayCount_Imp
    Inherits PeriodDayCount_Imp
    Public Sub New()
        MyBase.New(AddressOf WorkingDay.IsWorkingDay)
    End Sub
End Class

''' <summary>HDayCount(period): holidays in the period's month.</summary>
Public Class HDayCount_Imp
    Inherits PeriodDayCount_Imp
    Public Sub New()
        MyBase.New(AddressOf WorkingDay.IsHoliday)
    End Sub
End Class

''' <summary>ADayCount: the worksheet function runs HDayCount's engine, so this one is that engine too.</summary>
Public Class ADayCount_Imp : Inherits HDayCount_Imp : End Class

''' <summary>A test of one date (IsWorkingDay, IsWeekEnd, IsHoliday): True or False.</summary>
Public MustInherit Class DayTest_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Private ReadOnly _test As Func(Of Date, Boolean)
    Protected Sub New(ByVal test As Func(Of Date, Boolean))
        _test = test
    End Sub
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            UdfArgs.Check(parameters, 1, 1, Me.GetType.Name.Replace("_Imp", "") & " accept one parameter: the date")
            Return _test(UdfArgs.AsDate(parameters(0)))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

Public Class IsWorkingDay_Imp
    Inherits DayTest_Imp
    Public Sub New()
        MyBase.New(AddressOf WorkingDay.IsWorkingDay)
    End Sub
End Class

Public Class IsWeekEnd_Imp
    Inherits DayTest_Imp
    Public Sub New()
        MyBase.New(AddressOf WorkingDay.IsWeekEnd)
    End Sub
End Class

Public Class IsHoliday_Imp
    Inherits DayTest_Imp
    Public Sub New()
        MyBase.New(AddressOf WorkingDay.IsHoliday)
    End Sub
End Class

Public Class SDate : Inherits XlsUdf(Of SDate_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class STime : Inherits XlsUdf(Of STime_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class DateOffset : Inherits XlsUdf(Of DATEOFFSET_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class WDateOffset : Inherits XlsUdf(Of WDateOffset_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class WDayCount : Inherits XlsUdf(Of WDayCount_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class HDayCount : Inherits XlsUdf(Of HDayCount_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
Public Class ADayCount : Inherits XlsUdf(Of ADayCount_Imp)
    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
End Class
