' Worksheet formula function that runs a query through SMLK2QD and returns its result to the
' calling cell. The first argument is read as a string and passed to the SMLK2QD constructor, and
' arguments from index 2 on are cell ranges whose top-left values become numbered query
' parameters. After BuildQD, the number of selected columns and the first column's aggregate
' decide what comes back: a decimal, a trimmed string, or a "||"-joined list. With several result
' columns, the extra columns are written back into the trailing argument cells. Failures return e.
Imports velvatix.BO.SQLBuilder
Imports FlexCel.XlsAdapter
Imports velvatix.Helper

Public Class AG_SMLK
    Inherits FlexCel.Core.TUserDefinedFunction

    Public Sub New(ByVal functionName As String)
        MyBase.New(functionName)
    End Sub

    Public Overrides Function Evaluate(ByVal arguments As FlexCel.Core.TUdfEventArgs, ByVal parameters() As Object) As Object
        Dim e As FlexCel.Core.TFlxFormulaErrorValue

        ' Fewer than two arguments returns e before any query work starts.
        If parameters.Count < 2 Then Return e
        Try


            Dim sEmployee As String = String.Empty
            If Not TryGetString(arguments.Xls, parameters(0), sEmployee, e) Then
                Return e
            End If

            Dim Smlk2 As New SMLK2QD(sEmployee)

            ' The loop starts at index 2, so parameters(1) is not read here; the cell at index i
            ' becomes parameter number i - 1, so the argument at index 2 is parameter 1.
            For i As Int32 = 2 To parameters.Count - 1
                Dim sValue As String = String.Empty
                Dim rng As FlexCel.Core.TXls3DRange = Nothing

                TryGetCellRange(parameters(i), rng, e)

                Dim iFmt As Integer = 0

                ' Only the top-left cell of each range is read, and iFmt receives that cell's
                ' format index for the date check below.
                Dim o As Object = arguments.Xls.GetCellValue(rng.Sheet1, rng.Top, rng.Left, iFmt)

                ' A cell holding a formula error stops evaluation with e.
                If TypeOf o Is FlexCel.Core.TFlxFormulaErrorValue Then
                    Return e
                End If

                If o Is Nothing Then
                    sValue = String.Empty
                Else
                    If TypeOf o Is Double Then
                        Dim bIsDate, bIsDateTime As Boolean
                        ' The formatted text is discarded; the call is made only for its ByRef
                        ' flags, which say whether the cell's number format is a date or
                        ' date-time, so date serials pass through FromOADate and ToSunDate instead
                        ' of going on as raw numbers.
                        FlexCel.Core.TFlxNumberFormat.FormatValue(o, arguments.Xls.GetFormat(iFmt).Format, Nothing, arguments.Xls, bIsDate, bIsDateTime).ToString()
                        If bIsDate = True OrElse bIsDateTime = True Then
                            sValue = DateTime.FromOADate(CDbl(o)).ToSunDate()
                        Else
                            sValue = o.ToString
                        End If
                    Else
                        sValue = o.ToString
                    End If
                End If
                Smlk2.AddParameter(i - 1, sValue)
            Next
            Dim oQD As QD = Smlk2.BuildQD()

            Try
                ' With several selected columns, column 0 is the cell's result and the others are
                ' written out from the end. For example, 3 result columns and 6 arguments put
                ' column 2 into the cell named by parameters(5) and column 1 into parameters(4).
                If oQD.Selected.Count > 1 Then
                    Dim dtResult As DataTable = Smlk2.Extract()

                    Dim iLength As Int32 = dtResult.Columns.Count

                    For i As Integer = 1 To iLength - 1
                        Dim rng As FlexCel.Core.TXls3DRange = Nothing
                        TryGetCellRange(parameters(parameters.Count - i), rng, e)

                        ' SetCellValue with only row and column writes to the active sheet, so the
                        ' active sheet is switched to the target range's sheet first.
                        arguments.Xls.ActiveSheet = rng.Sheet1
                        arguments.Xls.SetCellValue(rng.Top, rng.Left, dtResult.Rows(0)(iLength - i))
                    Next

                    ' Only the first selected column's aggregate decides the type: SUM or COUNT
                    ' gives a decimal with null mapped to 0, anything else a string with null
                    ' mapped to empty.
                    If oQD.Selected(0).Agregate.MatchesRegExp("SUM|COUNT", True) = True Then
                        Return CDec(DNz(dtResult.Rows(0)(0), 0))
                    End If

                    Return DNz(dtResult.Rows(0)(0), String.Empty)
                ElseIf oQD.Selected.Count = 1 Then
                    If oQD.Selected(0).Agregate.MatchesRegExp("SUM|COUNT", True) = True Then
                        Dim iResult As Decimal = Smlk2.ExtractScalar
                        Return iResult
                    End If

                    ' With no aggregate the query is a plain list: each row's first value is
                    ' trimmed, blanks are dropped and repeats are kept once, so rows "A ", "B",
                    ' "A" return "A||B".
                    If String.IsNullOrEmpty(oQD.Selected(0).Agregate) Then
                        Dim dtResult As DataTable = Smlk2.Extract()
                        Dim sResult As New List(Of String)
                        For Each oRow As Object In dtResult.Rows
                            Dim sCode As String = DNz(oRow(0), String.Empty).TrimEnd
                            If Not String.IsNullOrEmpty(sCode) Then
                                If Not sResult.Contains(sCode) Then
                                    sResult.Add(sCode)
                                End If
                            End If
                        Next
                        Return String.Join("||", sResult.Distinct.ToArray)

                    End If

                    ' Any other aggregate returns the first row's first value, trimmed; an empty
                    ' table throws here, and the catch below logs it and returns e.
                    Dim dtSingle As DataTable = Smlk2.Extract()
                    Dim sResultSingle As String = DNz(dtSingle.Rows(0)(0), String.Empty).TrimEnd
                    Return sResultSingle
                Else
                    ' No selected columns at all returns e.
                    Return e
                End If
            Catch ex As Exception
                TextLogger.Log(ex)
                Return e
            End Try

        Catch ex As Exception
            ' Failures outside the extraction block, such as reading arguments or building the
            ' query, return e without logging.
            Return e
        End Try

    End Function
End Class
