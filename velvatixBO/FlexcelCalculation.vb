' Renders a FlexCel template in memory, using an object's fields as substitution values. GetResult
' then reads one named cell back as a computed value, while CreateResultFile writes the report out
' and returns the string from that call. Both functions build the same dictionary: the source
' object's fields first, then any extra variables whose keys do not clash with them. Both also
' pass one empty placeholder DataTable as the data list.
Imports System.Collections.Generic
Imports System.Data
Imports PAF.Scripts
Imports QDBO
Imports velvatix.Helper
Imports FlexCel.Core
Imports FlexCel.Render
Imports FlexCel.XlsAdapter


Public Class FlexcelCalculation

    ''' <summary>
    ''' read single cell from template and calculate it using source values
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="template"></param>
    ''' <param name="NameRange"></param>
    ''' <param name="variables"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetResult(source As Object, template As String, NameRange As String, Optional variables As Dictionary(Of String, String) = Nothing) As Object

        ' A missing template or range name returns 0 without rendering anything.
        If String.IsNullOrEmpty(template) OrElse String.IsNullOrEmpty(NameRange) Then Return 0

        Dim xlsin As XlsFile = Nothing


        Dim dic As Dictionary(Of String, String) = BOFactory.Obj2Dictionary(source)

        ' Keys from the source object win, so a variable with the same key is ignored rather than
        ' replacing the object's value.
        If Not variables Is Nothing Then
            For Each kp In variables
                If Not dic.ContainsKey(kp.Key) Then dic.Add(kp.Key, kp.Value)
            Next
        End If

        Dim lst As New List(Of DataTable)
        lst.Add(New DataTable("dummy"))

        ' xlsin starts as Nothing and is read afterwards, so this call is relied on to assign the
        ' rendered workbook to it.
        FlexelReporter.CreateReportInMemory(xlsin, lst, template, dic)

        Dim result As Object = Nothing
        Dim k As Integer = 0
        For Each rng As TXlsNamedRange In XlsExtensions.GetNameRanges(xlsin)

            Try
                If rng.Name = NameRange Then
                    ' Only the first range whose name matches exactly is read, and only its
                    ' bottom-left cell. For a formula, the cached result is taken instead of the
                    ' TFormula object.
                    Dim val = xlsin.GetCellValue(rng.SheetIndex, rng.Bottom, rng.Left, k)
                    If Not val Is Nothing Then
                        If TypeOf val Is TFormula Then result = DirectCast(val, TFormula).Result Else result = val
                    End If
                    Exit For
                End If
            Catch ex As Exception

                TextLogger.Log("failed to read range {0}.{1}", rng.SheetIndex, rng.Name)
                TextLogger.Log(ex)

            End Try

        Next

        ' A missing range, an empty cell and a logged read error all end up as 0 here.
        If result Is Nothing Then result = 0

        Return result

    End Function
    Public Shared Function CreateResultFile(source As Object, template As String, Optional variables As Dictionary(Of String, String) = Nothing) As String
        If String.IsNullOrEmpty(template) Then ExceptionThower.BusinessRuleStop("Template is empty")

        Dim dic As Dictionary(Of String, String) = BOFactory.Obj2Dictionary(source)

        If Not variables Is Nothing Then
            For Each kp In variables
                If Not dic.ContainsKey(kp.Key) Then dic.Add(kp.Key, kp.Value)
            Next
        End If

        Dim lst As New List(Of DataTable)
        lst.Add(New DataTable("dummy"))

        Dim result As String = FlexelReporter.CreateReportFile(lst, template, dic)
        Return result

    End Function


End Class
