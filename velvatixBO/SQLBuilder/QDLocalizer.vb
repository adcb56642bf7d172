' Builds the displayable field list for one table by giving each field a localized description and
' dropping fields that should not be shown. Each field is first checked for an analysis-style
' code. If it has one, the caption comes from the CATMAP lookup or else the ND lookup. If it has
' none, the caption comes from the user vocabulary, the resource strings or, for POD and SOD value
' fields, custom labels.
Imports System.ComponentModel
Imports Csla
Imports velvatix.Helper

Namespace SQLBuilder

Public Module QDLocalizer

    Public Function GetDecorateTableByCode(ByVal table As String) As List(Of Field)

        Dim fields As New List(Of Field)
        ' Fields to drop are only collected during the loop and removed afterwards, because
        ' removing items from a List while enumerating it with For Each throws an exception.
        Dim fieldsToBeDeleted As New List(Of Field)
        fields.AddRange(SelectionList.GetSelectionList(table))
        Dim unicode As String = String.Empty
        Dim kind As Integer
        For Each fld As Field In fields
            ' Extracts a letter-digit analysis code from the field code. It matches the pair after
            ' ANAL_, ANAL, Anal or AnalDesc at the end, or between or after path separators, or a
            ' whole code starting with Nc or NC and ending in a digit. For example, "ANAL_A1"
            ' yields "A1", and a code without any such pattern yields an empty string.
            unicode = Text.RegularExpressions.Regex.Match(fld.Code, "(?<=ANAL_)[A-Z][0-9]$|(?<=ANAL)[A-Z][0-9]$|(?<=Anal)[A-Z][0-9]$|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]$").ToString

            ' Kind decides the caption source. Kind 1 covers codes containing Anal plus a
            ' letter-digit pair, kind 2 covers codes that are exactly a letter-digit pair, and
            ' kind 0 covers all others.
            If fld.MyCode.PascalConv.MatchesRegExp("(?<=Anal)[A-Z][0-9]", True) Then
                kind = 1  ''leave header untouched, decorate description
            ElseIf (fld.MyCode.PascalConv.MatchesRegExp("^[A-Z][0-9]$", True)) Then
                kind = 2  ''decorate header nice, and transform description in Caption+ID
            Else
                kind = 0  ''leave header untouched
            End If

            If Not String.IsNullOrEmpty(unicode) Then
                Dim catm As CATMAPInfo = Nothing
                Dim nd As BO.LA.NDInfo = Nothing
                ' The CATMAP lookup is tried first with the code prefixed by Anal. The ND lookup
                ' is tried only when that finds nothing, using the bare code.
                If CATMAPInfoList.ContainsCode("Anal" & unicode.PascalConv, catm) Then
                    Select Case kind
                        Case 0
                            fld.DecorateDescriptn(SatResourceProxy.ResStr(fld.MyCode))
                        Case 1
                            fld.DecorateDescriptn(catm.FieldDescriptn)
                        Case 2
                            fld.DecorateDescriptn(SatResourceProxy.ResStr("AnalysisCode") & " " & fld.MyCode)
                    End Select
                ElseIf BO.LA.NDInfoList.ContainsCode(unicode, nd) Then
                    Select Case kind
                        Case 0
                            fld.DecorateDescriptn(SatResourceProxy.ResStr(fld.MyCode))
                        Case 1
                            fld.DecorateDescriptn(nd.Description)
                        Case 2
                            fld.DecorateDescriptn(SatResourceProxy.ResStr("AnalysisCode") & " " & fld.MyCode)
                    End Select
                Else
                    ' Analysis codes found in neither lookup get a generic caption but are still
                    ' queued for removal, so they never appear in the result.
                    fld.DecorateDescriptn(SatResourceProxy.ResStr("AnalysisCode") & " " & fld.MyCode)
                    fieldsToBeDeleted.Add(fld)
                End If
            Else
                ''check for user vocabulary
                Dim key As String = System.Text.RegularExpressions.Regex.Match(fld.Code, "[A-Za-z0-9_]+[\\][A-Za-z0-9_]+$").Value
                ' The vocabulary key is the last two backslash-separated segments of the code, so
                ' "X\Tbl\Col" gives "Tbl\Col".
                Dim myval As String = String.Empty
                If SatResourceProxy.UserVocabulary.ContainsKey(key) Then
                    myval = SatResourceProxy.UserVocabulary().Item(key)
                    ' A vocabulary entry that is empty or "-" hides the field. The same rule
                    ' applies below to resource strings.
                    If String.IsNullOrEmpty(myval) OrElse myval = "-" Then
                        fieldsToBeDeleted.Add(fld)
                    Else
                        fld.DecorateDescriptn(myval)
                    End If
                Else
                    myval = SatResourceProxy.ResStr(fld.MyCode)
                    If String.IsNullOrEmpty(myval) OrElse myval = "-" Then
                        fieldsToBeDeleted.Add(fld)
                    Else
                        Dim fCode As String = fld.MyCode.PascalConv
                        ' For the POD and SOD tables, fields named like Value1 or Value12 take
                        ' their custom label when one is defined. Otherwise they fall back to the
                        ' resource string.
                        If table = "POD" Then
                            If fCode.MatchesRegExp("Value[0-9]{1,2}", True) AndAlso BO.PO.LBLInfo.HasLabel(fCode) Then
                                fld.DecorateDescriptn(BO.PO.LBLInfo.GetLabel(fCode))
                            Else
                                fld.DecorateDescriptn(myval)
                            End If
                        ElseIf table = "SOD" Then
                            If fCode.MatchesRegExp("Value[0-9]{1,2}", True) AndAlso BO.SO.SOLabelInfo.HasLabel(fCode) Then
                                fld.DecorateDescriptn(BO.SO.SOLabelInfo.GetLabel(fCode))
                            Else
                                fld.DecorateDescriptn(myval)
                            End If
                        Else
                            fld.DecorateDescriptn(myval)
                        End If
                    End If
                End If
            End If
        Next

        ' The queued fields are removed here, after enumeration has finished.
        For Each fld As Field In fieldsToBeDeleted
            fields.Remove(fld)
        Next

        Return fields

    End Function

End Module
End Namespace
