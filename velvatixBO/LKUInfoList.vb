' Validates the value held in a business object's property against the code list that property is
' mapped to. The methods are CSLA rule methods: they return False and set the rule's Description
' on failure. LiveOrEmptyCode lets blank values pass and otherwise hands off to ContainsLiveCode,
' which finds the property's category through CATMAPInfoList, while ContainsMappedCode takes the
' category from an AnalRuleArg instead. Both then follow the same order: date and period formats
' first, then the category table with its lookup items, and for unknown categories either
' LA.NCInfoList or a list found through LinkSources. A matching code is still refused when its
' status is Closed or Suspended.
Imports velvatix.Helper
Imports velvatix.Helper.SatResourceProxy
Imports velvatix.UsrMan

Public Class LKUInfoList
    Inherits LOOKUPInfoList

#Region " Authorization Rules "

    ''' <summary>
    ''' Passes empty or whitespace-only values, since trailing whitespace is trimmed before the
    ''' test, so it suits optional fields; any other value gets the full ContainsLiveCode check.
    ''' </summary>
    Shared Function LiveOrEmptyCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim Chosen As String = CallByName(Target, e.PropertyName, vbGet).ToString.TrimEnd()
        If (String.IsNullOrEmpty(Chosen)) Then Return True
        If (String.IsNullOrEmpty(Chosen.Trim)) Then Return True
        Return ContainsLiveCode(Target, e)
    End Function

    ''' <summary>
    ''' The category is the CATMAP entry's LookupCategory for this property name, and a mapping
    ''' flagged NonValidated accepts any value before the format or list checks run.
    ''' </summary>
    Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim Chosen As String = CallByName(Target, e.PropertyName, vbGet).ToString.TrimEnd()
        Dim CATMAP As CATMAPInfo = CATMAPInfoList.GetCATMAPInfo(e.PropertyName)
        Dim AnalCatCode As String = CATMAP.LookupCategory

        If CATMAP.NonValidated Then Return True

        ' Calendar, Month and Period are tested before the category table, so these three names
        ' never reach a lookup list; Calendar accepts anything DateTime.TryParse can read under
        ' the current culture.
        If AnalCatCode.MatchesRegExp("^Calendar$", True) Then
            Dim dtChosen As DateTime
            If (Not DateTime.TryParse(Chosen, dtChosen)) Then
                e.Description = ResStr("Please enter a valid date")
                Return False
            Else
                Return True
            End If
        ElseIf AnalCatCode.MatchesRegExp("^Month$", True) Then
            ' Month needs four digits, exactly one separator from - \ / or ., then three digits,
            ' so "1234-012" passes and "1234012" fails.
            If (Chosen.MatchesRegExp("^[0-9]{4}[\-\\\/\.][0-9]{3}$", True)) Then
                Return True
            Else
                e.Description = ResStr("Please enter a valid Period in form yyyy-ppp")
                Return False
            End If
        ElseIf AnalCatCode.MatchesRegExp("^Period$", True) Then
            ' Unlike Month, the separator is optional here, so both "1234-012" and "1234012" pass.
            If (Chosen.MatchesRegExp("^[0-9]{4}[\-\\\/\.]{0,1}[0-9]{3}$", True)) Then
                Return True
            Else
                e.Description = ResStr("Please enter a valid Period in form yyyy-ppp")
                Return False
            End If
        Else
            Dim CAT As CATEGORYInfo = Nothing
            ' ContainsCode fills CAT when the category is known, and this branch handles
            ' categories that are not in the category table.
            If (Not CATEGORYInfoList.ContainsCode(AnalCatCode, CAT)) Then
                If String.IsNullOrEmpty(AnalCatCode) Then
                    ' With no mapped category, the code is pulled from the property name.
                    ' "ANAL_T3", "AnalT3" and "AnalDescT3" give "T3", and a path segment such as
                    ' "x/T3/y" also gives "T3". A name beginning Nc or NC and ending in a digit is
                    ' used whole, and no match leaves an empty string.
                    AnalCatCode = Text.RegularExpressions.Regex.Match(e.PropertyName, _
                        "(?<=ANAL_)[A-Z][0-9]$|(?<=ANAL)[A-Z][0-9]$|(?<=Anal)[A-Z][0-9]$|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]$" _
                        ).Value
                End If
                ' A letter followed by a digit is checked by LA.NCInfoList with a fresh
                ' AnalRuleArg, and its Description is copied back so the caller shows that
                ' message.
                If (AnalCatCode.MatchesRegExp("^[A-Z][0-9]$", True)) Then
                    Dim mArg As New AnalRuleArg(e.PropertyName, AnalCatCode)
                    If Not LA.NCInfoList.ContainsLiveCode(Target, mArg) Then
                        e.Description = mArg.Description
                        Return False
                    Else
                        Return True
                    End If
                End If
                ' When no list is found for the code, the value is accepted rather than refused.
                Dim myList = LinkSources.DetectInfoListBySourceCode(AnalCatCode)
                If (myList Is Nothing) Then Return True
                Dim sampleItem
                Dim OK As Boolean
                ' Only the first item is tested, because Exit For runs on the first pass, so that
                ' one item decides whether the whole list is treated as status-aware. An empty
                ' list leaves OK False and falls through to the "doesn't contains" message.
                For Each sampleItem In myList
                    If TypeOf sampleItem Is IInfoStatus Then OK = True
                    Exit For
                Next
                For Each inf As Helper.IInfo In myList
                    If (OK) Then
                        ' String.Equals compares ordinally, so case and leading spaces must match
                        ' exactly; only trailing whitespace was trimmed from Chosen.
                        If inf.Code.Equals(Chosen) Then
                            Select Case CType(inf, IInfoStatus).Status
                                Case IStatus.Closed
                                    ' ResStr(AnalCatCode) supplies the category name here, since
                                    ' there is no CATEGORYInfo to take Descriptn from.
                                    e.Description = String.Format(ResStr("CLOSED"), ResStr(AnalCatCode), Chosen)
                                    Return False
                                Case IStatus.Suspended
                                    e.Description = String.Format(ResStr("SUSPENDED"), ResStr(AnalCatCode), Chosen)
                                    Return False
                                Case Else
                                    Return True
                            End Select
                        End If
                    Else
                        If inf.Code.Equals(Chosen) Then Return True
                    End If
                Next
                e.Description = String.Format(ResStr("The list '{0}' doesn't contains value '{1}'"), AnalCatCode, Chosen)
                Return False
            ElseIf CAT.NonValidated Then
                Return True
            ElseIf LOOKUPInfoList.GetLUDicByCategory(AnalCatCode).ContainsKey(Chosen) Then
                Dim LU As LOOKUPInfo = LOOKUPInfoList.GetLUDicByCategory(AnalCatCode).Item(Chosen)
                ' An item refused by DAG.CanAccess is reported with NOSUCHITEM, the same message
                ' as a missing code, so the user is not told that it exists.
                If Not DAG.CanAccess(LU.DataAccessGroup) Then
                    e.Description = String.Format(ResStr("NOSUCHITEM"), CAT.Descriptn, Chosen)
                    Return False
                Else
                    ' Any status other than Closed or Suspended is accepted.
                    Select Case LU.Status
                        Case IStatus.Closed
                            e.Description = String.Format(ResStr("CLOSED"), CAT.Descriptn, Chosen)
                            Return False
                        Case IStatus.Suspended
                            e.Description = String.Format(ResStr("SUSPENDED"), CAT.Descriptn, Chosen)
                            Return False
                        Case Else
                            Return True
                    End Select
                End If
            Else
                e.Description = String.Format(ResStr("NOSUCHITEM"), CAT.Descriptn, Chosen)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs the same checks as ContainsLiveCode, but the category comes straight from
    ''' e.AnalysisCategory, with no CATMAP lookup and no NonValidated mapping shortcut; a known
    ''' category can still skip validation through CAT.NonValidated.
    ''' </summary>
    Shared Function ContainsMappedCode(ByVal Target As Object, ByVal e As Helper.AnalRuleArg) As Boolean
        Dim Chosen As String = CallByName(Target, e.PropertyName, vbGet).ToString.TrimEnd()
        Dim AnalCatCode As String = e.AnalysisCategory

        If AnalCatCode.MatchesRegExp("^Calendar$", True) Then
            Dim dtChosen As DateTime
            If (Not DateTime.TryParse(Chosen, dtChosen)) Then
                e.Description = ResStr("Please enter a valid date")
                Return False
            Else
                Return True
            End If
        ElseIf AnalCatCode.MatchesRegExp("^Month$", True) Then
            If (Chosen.MatchesRegExp("^[0-9]{4}[\-\\\/\.][0-9]{3}$", True)) Then
                Return True
            Else
                e.Description = ResStr("Please enter a valid Period in form yyyy-ppp")
                Return False
            End If
        ElseIf AnalCatCode.MatchesRegExp("^Period$", True) Then
            If (Chosen.MatchesRegExp("^[0-9]{4}[\-\\\/\.]{0,1}[0-9]{3}$", True)) Then
                Return True
            Else
                e.Description = ResStr("Please enter a valid Period in form yyyy-ppp")
                Return False
            End If
        Else
            Dim CAT As CATEGORYInfo = Nothing
            If (Not CATEGORYInfoList.ContainsCode(AnalCatCode, CAT)) Then
                If String.IsNullOrEmpty(AnalCatCode) Then
                    AnalCatCode = Text.RegularExpressions.Regex.Match(e.PropertyName, _
                        "(?<=ANAL_)[A-Z][0-9]$|(?<=ANAL)[A-Z][0-9]$|(?<=Anal)[A-Z][0-9]$|(?<=[\\\/])[A-Z][0-9](?=[\\\/]+)|(?<=[\\\/])[A-Z][0-9]$|^Nc.+[0-9]$|^NC.+[0-9]$|(?<=AnalDesc)[A-Z][0-9]$" _
                        ).Value
                End If
                If (AnalCatCode.MatchesRegExp("^[A-Z][0-9]$", True)) Then
                    Dim mArg As New AnalRuleArg(e.PropertyName, AnalCatCode)
                    If Not LA.NCInfoList.ContainsLiveCode(Target, mArg) Then
                        e.Description = mArg.Description
                        Return False
                    Else
                        Return True
                    End If
                End If
                Dim myList = LinkSources.DetectInfoListBySourceCode(AnalCatCode)
                If (myList Is Nothing) Then Return True
                Dim sampleItem
                Dim OK As Boolean
                ' As above, only the first item decides whether status is checked for every item.
                For Each sampleItem In myList
                    If TypeOf sampleItem Is IInfoStatus Then OK = True
                    Exit For
                Next
                For Each inf As Helper.IInfo In myList
                    If (OK) Then
                        If inf.Code.Equals(Chosen) Then
                            Select Case CType(inf, IInfoStatus).Status
                                Case IStatus.Closed
                                    e.Description = String.Format(ResStr("CLOSED"), ResStr(AnalCatCode), Chosen)
                                    Return False
                                Case IStatus.Suspended
                                    e.Description = String.Format(ResStr("SUSPENDED"), ResStr(AnalCatCode), Chosen)
                                    Return False
                                Case Else
                                    Return True
                            End Select
                        End If
                    Else
                        If inf.Code.Equals(Chosen) Then Return True
                    End If
                Next
                e.Description = String.Format(ResStr("The list '{0}' doesn't contains value '{1}'"), AnalCatCode, Chosen)
                Return False
            ElseIf CAT.NonValidated Then
                Return True
            ElseIf LOOKUPInfoList.GetLUDicByCategory(AnalCatCode).ContainsKey(Chosen) Then
                Dim LU As LOOKUPInfo = LOOKUPInfoList.GetLUDicByCategory(AnalCatCode).Item(Chosen)
                If Not DAG.CanAccess(LU.DataAccessGroup) Then
                    e.Description = String.Format(ResStr("NOSUCHITEM"), CAT.Descriptn, Chosen)
                    Return False
                Else
                    Select Case LU.Status
                        Case IStatus.Closed
                            e.Description = String.Format(ResStr("CLOSED"), CAT.Descriptn, Chosen)
                            Return False
                        Case IStatus.Suspended
                            e.Description = String.Format(ResStr("SUSPENDED"), CAT.Descriptn, Chosen)
                            Return False
                        Case Else
                            Return True
                    End Select
                End If
            Else
                ' Reached for a known, validated category whose lookup dictionary lacks the code,
                ' and CAT.Descriptn names the category in the message.
                e.Description = String.Format(ResStr("NOSUCHITEM"), CAT.Descriptn, Chosen)
                Return False
            End If
        End If
    End Function

#End Region

End Class
