' Decides whether a rule argument's code is live: the argument's property name is checked against
' known CATMAPInfoList codes, and the check is then handed to LKUInfoList or to LA.NCInfoList.
Imports velvatix.Helper
Imports GenericParsing
Imports FlexCel
Imports FlexCel.Core
Imports FlexCel.Report
Imports System.Linq.Expressions
Imports FlexCel.Render


Public Class CATMInfoList
    Inherits CATMAPInfoList

    Public Shared Shadows Function ContainsLiveCode(Of T, R As AnalRuleArg)(ByVal Target As T, ByVal e As R) As Boolean
        Dim code As String = e.PropertyName
        Dim RefInfo As CATMAPInfo = Nothing
        ' The property name itself serves as the code; a match sends the check to LKUInfoList, and
        ' any other name goes to LA.NCInfoList.
        If CATMAPInfoList.ContainsCode(code, RefInfo) Then
            Return velvatix.BO.LKUInfoList.ContainsLiveCode(Target, e)
        Else
            Return velvatix.BO.LA.NCInfoList.ContainsLiveCode(Target, e)
        End If
    End Function
End Class
