Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.BO.LA

Namespace TM

    Partial Public Class TMRInfo

        ''' <summary>
        ''' The ratio lines: one per row of the linked query (run on the source entity and ledger),
        ''' its value the factor mapping, its filter the ratio-filter mapping, and the other
        ''' fields mapped as in the transfer templates ("R+n" periods and dates stay relative).
        ''' </summary>
        Public Function GetRatioAsSJI() As SJI
            Dim result As New SJI
            Dim qd As SQLBuilder.QD = MyQD()
            If qd Is Nothing Then Return result
            For Each dataRow As DataRow In qd.Extract(_sourceDTB, _sourceLDG).Rows
                Dim row As New TMRow(dataRow)
                Dim s As New SJILine
                With s
                    ._RatioValue = row.MapAmount(_factor)
                    ._ratioFilter = row.Map(_ratioFilter)
                    If TMRow.IsRelative(_period) Then ._relativePeriod = _period Else ._period = row.Map(_period)
                    If TMRow.IsRelative(_transDate) Then ._relativeTransDate = _transDate Else ._transDate = row.Map(_transDate)
                    ._treference = row.Map(_treference)
                    ._dueDate = row.Map(_dueDate)
                    ._descriptn = row.Map(_descriptn)
                    ._accntCode = row.Map(_accntCode)
                    ._analT0 = row.Map(_analT0) : ._analT1 = row.Map(_analT1) : ._analT2 = row.Map(_analT2)
                    ._analT3 = row.Map(_analT3) : ._analT4 = row.Map(_analT4) : ._analT5 = row.Map(_analT5)
                    ._analT6 = row.Map(_analT6) : ._analT7 = row.Map(_analT7) : ._analT8 = row.Map(_analT8)
                    ._analT9 = row.Map(_analT9)
                End With
                result.Add(s)
            Next
            Return result
        End Function

        ''' <summary>The ratio lines as journal lines of the source ledger.</summary>
        Public Function GetRatio() As JI
            Dim result As JI = JI.NewSystemGeneratedJIForLedger(velvatixContext.CurrentUserCode, Nz(_sourceLDG, velvatixContext.CurrentLDG))
            For Each s As SJILine In GetRatioAsSJI()
                Dim line As JILine = JILine.NewJILine(s)
                line._ratioFilter = s._ratioFilter
                line._relativePeriod = s._relativePeriod
                line._relativeTransDate = s._relativeTransDate
                line.RatioValue = s._RatioValue
                result.Add(line)
            Next
            Return result
        End Function

    End Class

End Namespace
