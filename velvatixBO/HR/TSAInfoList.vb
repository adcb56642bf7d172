' Builds a read-only list of per-employee timesheet approval rows for one period and exposes it to
' a worksheet host through IQueryWorkSheet. GetTSAInfoList loads timesheet lines for the employees
' and period, groups them by employee code and adds one TSAInfo per group, passing each the list's
' start date. NewTSAInfoList derives that start date from the configured timesheet start day. The
' day-column helpers and GetReportDataSet all cover one month counted from _startDate, while
' TransferOut and the report methods flatten the items into DataTables.
Imports velvatix.BO.SQLBuilder
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports velvatix.Helper
Namespace HR
    <Serializable()> _
    Public Class TSAInfoList
        Inherits ReadOnlyListBase(Of TSAInfoList, TSAInfo)
        Implements IQueryWorkSheet

        Dim _list As TSAInfoList
        Private _period As New SmartPeriod("T")
        Friend _startDate As SmartDate = Nothing
        Private _employees As String = String.Empty
        ''' <summary>
        ''' Shared across every instance and overwritten by each construction, so it holds the
        ''' business-entity code that was current when the most recent list was created.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Codes are compared as strings and both bounds are inclusive, so "10" sorts before "9".
        ''' The result is the number of rows written to the file.
        ''' </summary>
        Public Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dataTable As New DataTable(GetType(TSAInfo).ToString())
            Dim da As New ObjectAdapter()

            For Each Item As TSAInfo In Me
                If Item.Code >= Code_From AndAlso Item.Code <= Code_To Then
                    da.Fill(dataTable, Item)
                End If
            Next
            ' Mapping every column as an attribute makes WriteXml write each row as a single
            ' element with its values as attributes rather than as child elements.
            For Each dc As DataColumn In dataTable.Columns
                dc.ColumnMapping = MappingType.Attribute
            Next
            dataTable.WriteXml(FileName)
            Return dataTable.Rows.Count
        End Function
        Public Function GetMyReportDataset() As System.Collections.Generic.List(Of System.Data.DataTable)
            Dim li As System.Collections.Generic.List(Of velvatix.BO.HR.TSAInfo) = Me.ToList()
            Dim SSC As New ObjectShredder(Of velvatix.BO.HR.TSAInfo)
            Dim dts As New System.Collections.Generic.List(Of System.Data.DataTable)()
            dts.Add(SSC.Shred(li))
            Return dts

        End Function

        Public ReadOnly Property Period() As String
            Get
                Return _period.Text
            End Get
        End Property
        Public Function SPeriod() As SmartPeriod
            ' Returns a new SmartPeriod built from the Sun-format text, so callers never get the
            ' list's own _period instance.
            Return New SmartPeriod(CStr(_period.toSunPeriod))
        End Function
        Public Property StartDate() As String
            Get
                Return _startDate.Date.ToSunDate
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = String.Empty
                ' The assignment is skipped when the text already matches, which leaves the date
                ' unchanged.
                If Not _startDate.Equals(value) Then
                    _startDate.Text = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Being private, the constructor forces creation through the shared factories.
        ''' </summary>
        Private Sub New()
            _DTB = Context.velvatixContext.CurrentBECode
        End Sub
        ''' <summary>
        ''' Get an  TSAInfoList object filtered by the Period and EmplCode.
        ''' </summary>
        Public Shared Function NewTSAInfoList(Optional ByVal pEmplCode As String = "", Optional ByVal pPeriod As String = "") As TSAInfoList
            Dim newList As New TSAInfoList()
            newList._period = New SmartPeriod(pPeriod)
            newList._employees = pEmplCode
            ' A start day above 15 places the sheet's start in the month of PeriodSpan(-1),
            ' clamped to that month's length. For example, start day 31 with a March 2024 period
            ' gives 2024-02-29. A start day of 15 or less stays in the same month, and no clamp is
            ' needed because every month has at least 15 days.
            If HRBDInfo.GetHRBDInfo.TsStartDate > 15 Then
                Dim tmpPeriod As SmartPeriod = New SmartPeriod(pPeriod).PeriodSpan(-1)
                newList._startDate.Text = String.Format("{0:0000}-{1:00}-{2:00}", tmpPeriod.Year, tmpPeriod.Period, Math.Min(HRBDInfo.GetHRBDInfo.TsStartDate, Date.DaysInMonth(tmpPeriod.Year, tmpPeriod.Period)))
            Else
                newList._startDate.Text = String.Format("{0:0000}-{1:00}-{2:00}", newList._period.Year, newList._period.Period, HRBDInfo.GetHRBDInfo.TsStartDate)
            End If
            Return newList

        End Function
        Public Shared Function GetTSAInfoList(ByVal pEmplCode As String, ByVal pPeriod As String) As TSAInfoList
            Dim AbbrDic As Dictionary(Of String, ABBR) = TSAbbreviation.GetReverseABBRDic
            ' The value returned by Nz is used for both the query and the new list, so they always
            ' agree on the period.
            pPeriod = StrUtilities.Nz(pPeriod, "C")
            Dim qd As QD
            qd = QDFactory.Build_TSAByEmplCodesPerPeriod(pEmplCode, pPeriod)
            Dim TSH As TSHInfoList = TSHInfoList.GetTSHInfoListByQD(qd)
            Dim newListObj As TSAInfoList = TSAInfoList.NewTSAInfoList(pEmplCode:=pEmplCode, pPeriod:=pPeriod)

            ' Grouping gives one TSAInfo per employee code. An employee with no timesheet lines
            ' gets no row.
            Dim TSHs = (From itm In TSH
                        Group By itm.EmplCode Into Group).ToList

            With newListObj
                ' The read-only list is opened only while items are added, and change
                ' notifications are muted for the bulk load. Both flags are restored afterwards,
                ' so callers always receive a locked list.
                .RaiseListChangedEvents = False
                .IsReadOnly = False
                Dim wnewItm As TSAInfo
                For Each newItm In TSHs
                    wnewItm = TSAInfo.NewTSAInfo(newItm.EmplCode, CStr(._period.toSunPeriod))
                    ' Each item receives only its own employee's lines plus the shared start date,
                    ' which it uses to place lines into day columns.
                    wnewItm.LoadValuesFrom(newItm.Group.ToList, ._startDate.Date.ToSunDate)

                    .Add(wnewItm)
                Next
                .IsReadOnly = True
                .RaiseListChangedEvents = True
            End With
            Return newListObj
        End Function
        Public Function GetReportDataSet() As System.Collections.Generic.List(Of System.Data.DataTable)
            Dim li As System.Collections.Generic.List(Of velvatix.BO.HR.TSAInfo) = Me.ToList()
            Dim SSC As New ObjectShredder(Of velvatix.BO.HR.TSAInfo)
            Dim dts As New System.Collections.Generic.List(Of System.Data.DataTable)()

            Dim dtMaster As DataTable = SSC.Shred(li)
            dts.Add(dtMaster)

            ' The second table comes from the employee filter stored by NewTSAInfoList and the
            ' same Sun-format period as the items.
            Dim dts2 As DataTable = TSMs.GetTSMsTableOfEmployees(_employees, CStr(Me._period.toSunPeriod))
            dts.Add(dts2)

            ' The last day is one day before the same date next month. A start of 2024-03-01 gives
            ' 2024-03-31 and 31 calendar rows, and a start of 2024-02-29 gives 2024-03-28 and 29
            ' rows.
            Dim DateTo As Date = Me._startDate.Date.AddMonths(1).AddDays(-1)
            Dim dtCallendar As DataTable = DataSetFactory.GetCalendarList(Me.StartDate, (DateTo - Me._startDate.Date).Days + 1, "DAYS")
            dts.Add(dtCallendar)
            Return dts
        End Function

        ''' <summary>
        ''' Differs from GetLastPeriodOfList only in the Boolean passed to GetMaxMinPeriodOfListQD.
        ''' </summary>
        Public Shared Function GetFirstPeriodOfList(ByVal pEmployees As String) As String
            Dim qd As QD
            qd = QDFactory.GetMaxMinPeriodOfListQD(pEmployees, True)
            Dim strSQL As String = qd.BuildSQL("", "")
            Return SQLCommander.GetScalarString(strSQL, "")
        End Function
        Public Shared Function GetLastPeriodOfList(ByVal pEmployees As String) As String
            Dim qd As QD
            qd = QDFactory.GetMaxMinPeriodOfListQD(pEmployees, False)
            Dim strSQL As String = qd.BuildSQL("", "")
            Return SQLCommander.GetScalarString(strSQL, "")
        End Function

        ''' <summary>
        ''' A column is shown only when its date lies within the month window used by
        ''' GetReportDataSet. With a start of 2024-02-29, column 29 (2024-03-28) is shown and column
        ''' 31 (2024-03-30) is hidden.
        ''' </summary>
        Public Function IsShowColumn(ByVal DIndex As Integer) As Boolean
            Dim LastDate As Date = Me._startDate.Date.AddMonths(1).AddDays(-1)
            Dim TheDate As Date = DateOfColumn(DIndex)
            Return (TheDate <= LastDate AndAlso TheDate >= Me._startDate.Date)
        End Function

        Public Function DateOfColumn(ByVal DIndex As Integer) As Date
            ' Columns are 1-based. An index outside 1..31 yields Nothing, which for Date is
            ' Date.MinValue, so IsShowColumn returns False for such an index.
            Return If(DIndex <= 31 AndAlso DIndex >= 1, Me._startDate.Date.AddDays(DIndex - 1), Nothing)
        End Function

        Public Function IsWorkingDay(ByVal DIndex As Integer) As Boolean
            Return WorkingDay.IsWorkingDay(DateOfColumn(DIndex))
        End Function

        Public Function DayOfWeek(ByVal DIndex As Integer) As System.DayOfWeek
            Dim tmpDate As Date = DateOfColumn(DIndex)
            Return tmpDate.DayOfWeek
        End Function

        ''' <summary>
        ''' "L" and "APPR" are resolved here, and any other shortcut falls through to the shared
        ''' Action mapping.
        ''' </summary>
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            If shortcut = "L" Then
                Return "Lock"
            ElseIf shortcut = "APPR" Then
                Return "Approve"
            Else
                Return velvatix.Helper.Action.CommandOf(shortcut)
            End If
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function


        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "TSA"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "TimeSheetApproval"
        End Function

        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return New String() {"Approve", "Reject", "Lock", "Seperator", "TransferIn", "Seperator", "Excel", "Document"}
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return Me.GetType.ToClassSchemaName
        End Function

        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Return 0
        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

        End Sub
    End Class
End Namespace
