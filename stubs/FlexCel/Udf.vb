' Stand-in for FlexCel (TMS, not served here): user-defined worksheet functions, called from NPOI's formula evaluator.
Imports NPOI.SS.Formula
Imports NPOI.SS.Formula.Eval
Imports NPOI.SS.Formula.Functions
Imports NPOI.SS.Formula.UDF

Namespace FlexCel.Core

    ''' <summary>
    ''' FlexCel also has a Local scope, for functions added to a single file. Only Global exists
    ''' here, and every function in the shared Functions table is found from every workbook.
    ''' </summary>
    Public Enum TUserDefinedFunctionScope
        [Global] = 0
    End Enum

    ''' <summary>
    ''' FlexCel also defines External, for functions that live in add-ins. Only Internal exists
    ''' here.
    ''' </summary>
    Public Enum TUserDefinedFunctionLocation
        Internal = 0
    End Enum

    Public Class TUdfEventArgs
        Public ReadOnly Property Xls As ExcelFile
        Friend Sub New(aXls As ExcelFile)
            Xls = aXls
        End Sub
    End Class

    ''' <summary>A worksheet function. Parameters arrive as Double, String, Boolean, TFlxFormulaErrorValue,
    ''' Nothing (missing) or TXls3DRange (a reference); the result may be a number, date, string, Boolean or error.</summary>
    Public MustInherit Class TUserDefinedFunction
        Public ReadOnly Property Name As String

        Protected Sub New(aName As String)
            Name = aName
        End Sub

        Public MustOverride Function Evaluate(arguments As TUdfEventArgs, parameters As Object()) As Object

        ''' <summary>The argument as text (a reference gives its first cell's value).</summary>
        Protected Function TryGetString(xls As ExcelFile, arg As Object, ByRef result As String, ByRef err As TFlxFormulaErrorValue) As Boolean
            If TypeOf arg Is TXls3DRange Then
                Dim r = CType(arg, TXls3DRange)
                arg = xls.GetCellValue(r.Sheet1, r.Top, r.Left, 0)
            End If
            If TypeOf arg Is TFormula Then arg = CType(arg, TFormula).Result
            If TypeOf arg Is TFlxFormulaErrorValue Then
                err = CType(arg, TFlxFormulaErrorValue)
                Return False
            End If
            If TypeOf arg Is Boolean Then
                result = If(CBool(arg), "TRUE", "FALSE")
            ElseIf TypeOf arg Is Double Then
                result = CDbl(arg).ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                result = If(arg Is Nothing, "", arg.ToString())
            End If
            Return True
        End Function

        Protected Function TryGetCellRange(arg As Object, ByRef range As TXls3DRange, ByRef err As TFlxFormulaErrorValue) As Boolean
            If TypeOf arg Is TXls3DRange Then
                range = CType(arg, TXls3DRange)
                Return True
            End If
            err = TFlxFormulaErrorValue.ErrValue
            Return False
        End Function
    End Class

    ' Finds registered functions for NPOI's parser and evaluator (one finder per workbook, so calls know their file).
    Friend Class UdfLookup
        Inherits UDFFinder
        Friend Shared ReadOnly Functions As New Dictionary(Of String, TUserDefinedFunction)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _xls As ExcelFile

        Friend Sub New(xls As ExcelFile)
            _xls = xls
        End Sub

        Public Overrides Function FindFunction(name As String) As FreeRefFunction
            Dim fn As TUserDefinedFunction = Nothing
            SyncLock Functions
                If Not Functions.TryGetValue(name, fn) Then Return Nothing
            End SyncLock
            Return New UdfCall(fn, _xls)
        End Function
    End Class

    Friend Class UdfCall
        Implements FreeRefFunction
        Private ReadOnly _fn As TUserDefinedFunction
        Private ReadOnly _xls As ExcelFile

        Friend Sub New(fn As TUserDefinedFunction, xls As ExcelFile)
            _fn = fn : _xls = xls
        End Sub

        Public Function Evaluate(args As ValueEval(), ec As OperationEvaluationContext) As ValueEval Implements FreeRefFunction.Evaluate
            Dim ps = args.Select(Function(a) Arg(a)).ToArray()
            Dim r As Object
            Try
                r = _fn.Evaluate(New TUdfEventArgs(_xls), ps)
            Catch ex As Exception
                Return ErrorEval.VALUE_INVALID
            End Try
            Return Result(r)
        End Function

        Private Shared Function Arg(v As ValueEval) As Object
            If TypeOf v Is RefEval Then
                Dim r = CType(v, RefEval)
                Return New TXls3DRange(r.FirstSheetIndex + 1, r.LastSheetIndex + 1, r.Row + 1, r.Column + 1, r.Row + 1, r.Column + 1)
            ElseIf TypeOf v Is AreaEval Then
                Dim a = CType(v, AreaEval)
                Return New TXls3DRange(a.FirstSheetIndex + 1, a.LastSheetIndex + 1, a.FirstRow + 1, a.FirstColumn + 1, a.LastRow + 1, a.LastColumn + 1)
            ElseIf TypeOf v Is NumberEval Then
                Return CType(v, NumberEval).NumberValue
            ElseIf TypeOf v Is StringEval Then
                Return CType(v, StringEval).StringValue
            ElseIf TypeOf v Is BoolEval Then
                Return CType(v, BoolEval).BooleanValue
            ElseIf TypeOf v Is ErrorEval Then
                Return CType(CType(v, ErrorEval).ErrorCode, TFlxFormulaErrorValue)
            End If
            Return Nothing
        End Function

        Private Shared Function Result(r As Object) As ValueEval
            If r Is Nothing Then Return BlankEval.instance
            If TypeOf r Is TFlxFormulaErrorValue Then Return ErrorEval.ValueOf(CInt(r))
            If TypeOf r Is Boolean Then Return BoolEval.ValueOf(CBool(r))
            If TypeOf r Is Date Then Return New NumberEval(CDate(r).ToOADate())
            If TypeOf r Is String Then Return New StringEval(CStr(r))
            Dim tc = Type.GetTypeCode(r.GetType())
            If tc >= TypeCode.SByte AndAlso tc <= TypeCode.Decimal Then Return New NumberEval(CDbl(r))
            Return New StringEval(r.ToString())
        End Function
    End Class

End Namespace
