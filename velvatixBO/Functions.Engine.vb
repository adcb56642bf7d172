Imports EkRtfBase
Imports FlexCel.Core

Partial Public Class RtfUDF
    ''' <summary>
    ''' Runs this function's Evaluate on worksheet or report arguments, handed over as text as the
    ''' RTF engine hands them (Nothing gives "").
    ''' </summary>
    Friend Function Run(ByVal parameters() As Object) As Object
        Return Evaluate((From p In If(parameters, New Object() {}) Select New EkReportVariable With {.AsString = UdfArgs.AsText(p)}).ToArray)
    End Function
End Class

''' <summary>
''' Worksheet and report engine (SoldeLio.Functions, FlexCel report tags) of a function whose logic
''' is in its RTF class T, so the three front doors behave alike.
''' </summary>
Public MustInherit Class RtfImp(Of T As {RtfUDF, New})
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Return New T().Run(parameters)
    End Function
End Class

''' <summary>
''' FlexCel worksheet function over the engine T: missing arguments are left out and cell
''' references read, as SoldeLio.Functions does; a failure gives #VALUE!.
''' </summary>
Public MustInherit Class XlsUdf(Of T As {FlexCel.Report.TFlexCelUserFunction, New})
    Inherits TUserDefinedFunction
    Protected Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub
    Public Overrides Function Evaluate(ByVal arguments As TUdfEventArgs, ByVal parameters() As Object) As Object
        Try
            Return New T().Evaluate((From p In If(parameters, New Object() {}) Where p IsNot Nothing Select ParseCellValue.GetParameterValue(p, arguments.Xls)).ToArray)
        Catch ex As Exception
            TextLogger.Log(ex)
            Return TFlxFormulaErrorValue.ErrValue
        End Try
    End Function
End Class

''' <summary>
''' Value of a worksheet-function argument: a cell reference gives the cell's value, a number in a
''' date or time format as a Date.
''' </summary>
Public NotInheritable Class ParseCellValue
    Public Shared Function GetParameterValue(ByVal parameter As Object, ByVal xls As ExcelFile) As Object
        If Not TypeOf parameter Is TXls3DRange Then Return parameter
        Dim r As TXls3DRange = CType(parameter, TXls3DRange), xf As Integer
        Dim v As Object = xls.GetCellValue(r.Sheet1, r.Top, r.Left, xf)
        If TypeOf v Is TFormula Then v = CType(v, TFormula).Result
        Dim isDate, isTime As Boolean
        If TypeOf v Is Double Then TFlxNumberFormat.FormatValue(v, xls.GetFormat(xf).Format, Nothing, xls, isDate, isTime)
        If isDate OrElse isTime Then Return DateTime.FromOADate(CDbl(v))
        Return v
    End Function
End Class

Friend NotInheritable Class UdfArgs
    ''' <summary>The argument as text; a date as yyyyMMdd (with its time, if it has one).</summary>
    Friend Shared Function AsText(ByVal value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToString(If(CDate(value).TimeOfDay = TimeSpan.Zero, "yyyyMMdd", "yyyy-MM-dd HH:mm:ss"), Globalization.CultureInfo.InvariantCulture)
        Return DNz(value, String.Empty)
    End Function

    ''' <summary>The argument as a date; empty gives Date.MinValue, or Date.MaxValue with emptyIsMin False.</summary>
    Friend Shared Function AsDate(ByVal value As Object, Optional ByVal emptyIsMin As Boolean = True) As Date
        If TypeOf value Is Date Then Return CDate(value)
        Return New SmartDate(AsText(value), emptyIsMin).Date
    End Function

    ''' <summary>Throws usage as an ArgumentException unless min to max arguments are given.</summary>
    Friend Shared Sub Check(ByVal parameters() As Object, ByVal min As Integer, ByVal max As Integer, ByVal usage As String)
        Dim n As Integer = If(parameters Is Nothing, 0, parameters.Length)
        If n < min OrElse n > max Then Throw New ArgumentException(usage)
    End Sub
End Class
