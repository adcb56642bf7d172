' Gives localized descriptions to the fields of a table's selection list. An analysis code is
' pulled from each field's code, and it decides whether the text comes from category map info, ND
' info or a resource string.
Imports velvatix.BO
Imports velvatix.BO.LA
Imports velvatix.BO.SQLBuilder
Imports velvatix.Helper
Imports System.Text.RegularExpressions
Namespace SQLBuilder
Public Module QDLocalizer

    Function GetDecorateTableByCode(ByVal table As String) As List(Of Field)
        Dim subselist As New List(Of Field)
        Dim unknown As New List(Of Field)
        subselist.AddRange(SelectionList.GetSelectionList(table))

        Dim analCode As String = String.Empty
        For Each eachField In subselist
            ' Regex.Match returns the leftmost match, or an empty string when nothing matches; for
            ' example, "ANAL_A1" yields "A1", "X/B2/Y" yields "B2", and "NC12" yields the whole
            ' code.
            analCode = Regex.Match(eachField.Code,
                                   "(?<=ANAL_)[A-Z][0-9]$|" &
                                   "(?<=ANAL)[A-Z][0-9]$|" &
                                   "(?<=Anal)[A-Z][0-9]$|" &
                                   "(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|" &
                                   "(?<=[\\\/])[A-Z][0-9]$|" &
                                   "^Nc.+[0-9]$|" &
                                   "^NC.+[0-9]$|" &
                                   "(?<=AnalDesc)[A-Z][0-9]$").ToString
            ' Dimension picks the text source: 1 when the PascalConv form of MyCode contains Anal
            ' plus a letter and a digit, 2 when it is only a letter and a digit such as "B2", and
            ' 0 otherwise.
            Dim dimension As Integer
            If PascalConv(eachField.MyCode).MatchesRegExp("(?<=Anal)[A-Z][0-9]", True) Then
                dimension = 1
            ElseIf PascalConv(eachField.MyCode).MatchesRegExp("^[A-Z][0-9]$", True) Then
                dimension = 2
            Else
                dimension = 0
            End If

            ' 找着属于 NAL 的字段 
            If Not String.IsNullOrEmpty(analCode) Then
                Dim zMapCode As CATMAPInfo = Nothing
                Dim zNDInfo As NDInfo = Nothing
                ' The CATMAPInfo lookup uses "Anal" plus the converted code and is tried before
                ' the NDInfo lookup, which uses the raw code. The entry filled into the second
                ' argument supplies the text for dimension 1.
                If CATMAPInfoList.ContainsCode("Anal" & PascalConv(analCode), zMapCode) Then
                    Select Case dimension
                        Case 0
                            eachField.DecorateDescriptn(SatResourceProxy.ResStr(eachField.MyCode))
                        Case 1
                            eachField.DecorateDescriptn(zMapCode.FieldDescriptn)
                        Case 2
                            eachField.DecorateDescriptn(SatResourceProxy.ResStr("AnalysisCode") & " " & eachField.MyCode)
                    End Select
                ElseIf NDInfoList.ContainsCode(analCode, zNDInfo) Then
                    Select Case dimension
                        Case 0
                            eachField.DecorateDescriptn(SatResourceProxy.ResStr(eachField.MyCode))
                        Case 1
                            eachField.DecorateDescriptn(zNDInfo.Description)
                        Case 2
                            eachField.DecorateDescriptn(SatResourceProxy.ResStr("AnalysisCode") & " " & eachField.MyCode)
                    End Select
                Else
                    ' A code found in neither list gets the generic analysis-code label followed
                    ' by MyCode.
                    eachField.DecorateDescriptn(SatResourceProxy.ResStr("AnalysisCode") & " " & eachField.MyCode)
                    unknown.Add(eachField)
                End If
            Else
                ' A field with no analysis code uses the resource string keyed by its own MyCode.
                eachField.DecorateDescriptn(SatResourceProxy.ResStr(eachField.MyCode))
            End If
        Next

        ' Returns the list from SelectionList after DecorateDescriptn has been called on each of
        ' its fields.
        Return subselist
    End Function

End Module
End Namespace
