' Exposes a base-36 conversion to FlexCel in two forms: ToBase36_Imp for report templates, and
' ToBase36 for worksheet formulas, which resolves its argument and then delegates to ToBase36_Imp.
Imports FlexCel.XlsAdapter
Imports velvatix.Helper

Public Class ToBase36_Imp
    Inherits FlexCel.Report.TFlexCelUserFunction
    Public Overrides Function Evaluate(ByVal parameters() As Object) As Object
        Try
            ' Problems come back as text in the result, not as exceptions; a missing argument or
            ' an extra argument returns the syntax line.
            If parameters IsNot Nothing AndAlso parameters.Count = 1 Then

            Else
                Return "Syntax: ToBase36(Number as integer)"
            End If
            ' A null argument becomes 0 before the conversion.
            Dim iNumber As Int32 = DNz(parameters(0), 0).ToInteger
            Dim converted = Base36.NumberToBase36(iNumber)
            Return converted

        Catch ex As Exception
            Return ex.Message & ". Syntax: ToBase36(number as integer)"
        End Try
    End Function
End Class

Public Class ToBase36
    Inherits FlexCel.Core.TUserDefinedFunction

    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub

    Public Overrides Function Evaluate(ByVal arguments As FlexCel.Core.TUdfEventArgs, ByVal parameters() As Object) As Object
        Dim e As FlexCel.Core.TFlxFormulaErrorValue = FlexCel.Core.TFlxFormulaErrorValue.ErrValue
        Try
            If parameters IsNot Nothing AndAlso parameters.Length = 1 Then

            Else
                TextLogger.Log("Syntax: =Syntax: ToBase36(Number as integer)")
                Return e
            End If
            Dim sObj As New List(Of Object)

            ' The argument is resolved to a plain value from the workbook before it goes to
            ' ToBase36_Imp, whose text messages are returned unchanged rather than as e.
            sObj.Add(ParseCellValue.GetParameterValue(parameters(0), arguments.Xls))

            Dim ToBaseImp As New ToBase36_Imp()

            Dim converted = ToBaseImp.Evaluate(sObj.ToArray)

            Return converted

        Catch ex As Exception
            TextLogger.Log(ex)
            Return e
        End Try
    End Function
End Class
