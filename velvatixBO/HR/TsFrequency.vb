' Ranks an employee's timesheet groups by their total SQty, largest first, and maps at most the
' top three group keys to ranks 1, 2 and 3.
Namespace HR
    Public Class TsFrequency
        Public Shared Function GetTimesheetFreqDic(ByVal Emplcode As String) As Dictionary(Of String, Decimal)
            Dim FreqDic As New Dictionary(Of String, Decimal)
            Dim TshLst As TSHInfoList = TSHInfoList.GetTSHInfosByEmpl(Emplcode)
            Dim lstTS = (From Info In TshLst Group By TsGroup = Info.TsGroup _
                         Into Sum = Sum(Info.SQty) Order By Sum Descending).ToList
            Dim TS_Group As Integer = 0
            ' The upper bound is the smaller of Count-1 and 2. An empty list gives 0 To -1, so the
            ' loop never runs.
            For TS_Group = 0 To If(lstTS.Count - 1 < 2, lstTS.Count - 1, 2)
                FreqDic.Add(lstTS(TS_Group).TsGroup, TS_Group + 1)
            Next

            Return FreqDic
        End Function
    End Class
End Namespace
