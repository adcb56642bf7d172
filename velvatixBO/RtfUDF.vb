Imports EkRtfFunc
Imports EkRtfBase
Imports velvatix.Helper
Imports System.Collections.Generic

Public Class RtfUDF
    Inherits EkUDF

    Public Sub New()
        'Assign your function properties
        Me.ArgMaxCount = 100 'The maximum number of arguments for the UDF
        Me.ArgMinCount = 0 'The minimum number of arguments for the UDF
        ' The template name is the class name without the lower case _rtf suffix, e.g. Week_rtf is
        ' called as Week.
        Me.FunctionName = Me.GetType.Name.Replace("_rtf", String.Empty) 'The name that will appear in the Function Wizard and in the formula
        Me.ResultType = EkRtfCons.EkUDFResultType.eurString 'the result type of the function
    End Sub

    'The Event to handle the calculation of the UDF
    Protected Overridable Sub ToUpper_Imp_OnCalculate(ByVal Sender As Object, ByVal e As EkRtfFunc.EkUDFEventArgs) Handles MyBase.OnCalculate
        'Declare an object to handle the arguments
        Dim oEkargs As New List(Of EkRtfBase.EkReportVariable)
        ' Each argument reaches Evaluate as a string, with Nothing turned into an empty string.
        Dim a As Object
        'loop the arguments of the function
        For Each a In e.Args
            'Use argument Value
            oEkargs.Add(New EkRtfBase.EkReportVariable With {.AsString = StrUtilities.DNz(a.Value, String.Empty)})
        Next
        'Set the value of the function (the returning value)
        e.UDFResult.AsString = Evaluate(oEkargs.ToArray).ToString
    End Sub

    ''' <summary>
    ''' Subclasses override this; the result goes through ToString, so it must not be Nothing.
    ''' </summary>
    Protected Overridable Function Evaluate(ByVal parameters() As EkReportVariable) As Object
        Return String.Empty
    End Function
End Class
