' Keeps one employee's timesheet for one period as an editable list of lines. The data lives in
' rows of velvatix_HR_TIMESHEET plus the current BE code, with SITE='TSM'. GetTSMs builds the list
' in a fixed order. NewTSMs sets the employee, period and grid start date, FillInPresetLines adds
' template lines, FillApprStatus works out the status, and the stored rows are then grouped into
' lines by TsGroup. Editors add lines through ParseAbbreviation or AddNewCore, and both go through
' AddNewLine, which numbers each line. Save checks the status loaded earlier and then runs
' DataPortal_Update, while Approve, Reject, UnApprove and UnLock write their status changes
' straight to the table.
Imports Csla
Imports Csla.Data
Imports Csla.Validation

Imports velvatix.Helper
Imports velvatix.Helper.Context
Imports velvatix.Helper.SIGN
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataPortalHooks
Imports velvatix.BO.SQLBuilder
Imports velvatix.BO.DataBaseDictionary

Imports System.Data.SqlClient

Imports velvatix.BO.DataAccess


Namespace HR

    ''' <summary>
    ''' Marked Serializable because CSLA moves business lists through the data portal by
    ''' serialization.
    ''' </summary>
    <Serializable()> _
    Public Class TSMs
        Inherits BusinessListBase(Of TSMs, TSM)
        Implements IDocLink

#Region " Business Methods "
        ''' <summary>
        ''' Set only by FillApprStatus and copied by DoSort. It is empty, "Approved", "Reject",
        ''' "LeavesReject" or "LeavesPending", and it reflects the rows as they were loaded, not
        ''' later database changes.
        ''' </summary>
        Private _tsStatus As String = String.Empty
        ''' <summary>
        ''' Holds "Y" when FillApprStatus saw at least one locked row, otherwise empty. IsLocked
        ''' reads it.
        ''' </summary>
        Private _isLocked As String = String.Empty
        Public ReadOnly Property TsStatus() As String
            Get
                Return _tsStatus
            End Get
        End Property

        ''' <summary>
        ''' Criteria holder that carries one SQL text. It is Serializable so that it can pass
        ''' through the data portal.
        ''' </summary>
        <Serializable()> _
        Private Class FilterCriteria
            Public _sqlText As String = String.Empty
            Public Sub New(ByVal sqlText As String)
                _sqlText = sqlText
            End Sub
        End Class

        ''' <summary>
        ''' True when _isLocked matches the pattern "Y". After FillApprStatus this means at least
        ''' one loaded row was locked.
        ''' </summary>
        Public Function IsLocked() As Boolean
            Return _isLocked.MatchesRegExp("Y", True)
        End Function

        Private _emplCode As String = String.Empty
        ''' <summary>
        ''' The period counts as closed whenever HRBDInfo no longer lists it as a valid period.
        ''' </summary>
        Public Function PeriodClosed() As Boolean
            Return Not HRBDInfo.ContainsValidPeriod(_period)
        End Function
        Public ReadOnly Property EmplCode() As String
            Get
                Return _emplCode
            End Get
        End Property

        ''' <summary>
        ''' The period of the timesheet. Every SQL statement here filters on its toSunPeriod
        ''' integer, and NewTSMs derives _startDate from it.
        ''' </summary>
        Friend _period As New SmartPeriod
        Public ReadOnly Property Period() As String
            Get
                Return _period.Text
            End Get
        End Property

        Public Function SPeriod() As SmartPeriod
            Return _period
        End Function

        ''' <summary>
        ''' Doubles single quotes so that a value placed between quotes in the XML-literal scripts
        ''' stays one SQL string literal, for example O'Neil becomes O''Neil. Nothing becomes an
        ''' empty string.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Replace("'", "''")
        End Function

        Public Shared Function GetFirstPeriodOf(ByVal pEmplCode As String) As String
            Dim sqlScript As XElement

            ' The current BE code is added to the table name, so every query here reads the table
            ' of the active business entity. CStr on the XElement gives its inner text.
            sqlScript = <Script>SELECT MIN(PERIOD) FROM velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> WHERE SITE='TSM' AND EMPL_CODE='<%= SqlText(pEmplCode) %>'</Script>

            Return SQLCommander.GetScalarString(CStr(sqlScript), "")
        End Function

        ''' <summary>
        ''' Same query as GetFirstPeriodOf, but MAX gives the latest period that has TSM rows for
        ''' the employee.
        ''' </summary>
        Public Shared Function GetLastPeriodOf(ByVal pEmplCode As String) As String
            Dim sqlScript As XElement

            sqlScript = <Script>SELECT MAX(PERIOD) FROM velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> WHERE SITE='TSM' AND EMPL_CODE='<%= SqlText(pEmplCode) %>'</Script>

            Return SQLCommander.GetScalarString(CStr(sqlScript), "")
        End Function

        ''' <summary>
        ''' First calendar day of the grid. Day column 1 is this date and column n is this date plus
        ''' n-1 days.
        ''' </summary>
        Friend _startDate As SmartDate

        Private _locObj As Object = New Object

        ''' <summary>
        ''' The getter formats the date with ToSunDate. The setter turns Nothing into an empty
        ''' string and assigns Text only when Equals reports a difference.
        ''' </summary>
        Public Property StartDate() As String
            Get
                Return _startDate.Date.ToSunDate
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = String.Empty
                If Not _startDate.Equals(Value) Then
                    _startDate.Text = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Maps a grid column (1 to 31) to a calendar date. If the start is the 16th, column 1 is
        ''' the 16th and column 5 is the 20th. Any other index returns Nothing, which for a Date is
        ''' Date.MinValue.
        ''' </summary>
        Public Function DateOfColumn(ByVal DIndex As Integer) As Date
            If DIndex <= 31 AndAlso DIndex >= 1 Then
                Return _startDate.Date.AddDays(DIndex - 1)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The weekday of the column's date, so it follows the same 1 to 31 rule as DateOfColumn.
        ''' </summary>
        Public Function DayOfWeek(ByVal DIndex As Integer) As DayOfWeek
            Return DateOfColumn(DIndex).DayOfWeek
        End Function

        ''' <summary>
        ''' Asks WorkingDay whether the column's date is a working day.
        ''' </summary>
        Public Function IsWorkingDay(ByVal DIndex As Integer) As Boolean
            Return WorkingDay.IsWorkingDay(DateOfColumn(DIndex))
        End Function

        ''' <summary>
        ''' A column is shown when its date falls between the start date and one month later minus a
        ''' day. Starting on the 16th of a 30-day month, the window ends on the 15th of the next
        ''' month. That gives 30 days, so column 31 is hidden. Out-of-range indexes give
        ''' Date.MinValue, which is before the start, so they are hidden too.
        ''' </summary>
        Public Function IsShowColumn(ByVal DIndex As Integer) As Boolean
            Dim endDate As Date = _startDate.Date.AddMonths(1).AddDays(-1)
            Dim dateOfIndex As Date = DateOfColumn(DIndex)

            Return dateOfIndex <= endDate AndAlso dateOfIndex >= _startDate.Date
        End Function

        ''' <summary>
        ''' Converts an abbreviation typed into day column ColIdx into a quantity on a line. It
        ''' returns False, leaving editingRowIdx unchanged, when the column is outside 1 to 31 or
        ''' the abbreviation is unknown. Otherwise it updates or creates a line and returns True.
        ''' </summary>
        Public Function ParseAbbreviation(ByVal value As String, ByVal ColIdx As Integer, ByRef editingRowIdx As Integer) As Boolean
            If ColIdx >= 1 AndAlso ColIdx <= 31 Then
                If TSAbbreviation.Contains(value) Then

                    ' Try to find exact match row
                    Dim ts0 As String = TSAbbreviation.GetTs(value, 0)
                    Dim ts1 As String = TSAbbreviation.GetTs(value, 1)
                    Dim ts2 As String = TSAbbreviation.GetTs(value, 2)
                    Dim ts3 As String = TSAbbreviation.GetTs(value, 3)
                    Dim ts4 As String = TSAbbreviation.GetTs(value, 4)
                    Dim ts5 As String = TSAbbreviation.GetTs(value, 5)
                    Dim ts6 As String = TSAbbreviation.GetTs(value, 6)
                    Dim ts7 As String = TSAbbreviation.GetTs(value, 7)
                    Dim ts8 As String = TSAbbreviation.GetTs(value, 8)
                    Dim ts9 As String = TSAbbreviation.GetTs(value, 9)
                    Dim Qty As Decimal = TSAbbreviation.GetQty(value)
                    Dim Unit As String = TSAbbreviation.GetUnit(value)

                    ' A line matches only if all ten Ts values equal the abbreviation's values. If
                    ' several lines match, the first one in list order takes the quantity.
                    Dim referLines As List(Of TSM) = Me.Where( _
                        Function(line As TSM) _
                        line.Ts0 = ts0 AndAlso line.Ts1 = ts1 AndAlso line.Ts2 = ts2 AndAlso line.Ts3 = ts3 AndAlso _
                        line.Ts4 = ts4 AndAlso line.Ts5 = ts5 AndAlso line.Ts6 = ts6 AndAlso line.Ts7 = ts7 AndAlso _
                        line.Ts8 = ts8 AndAlso line.Ts9 = ts9).ToList

                    If referLines.Count > 0 Then
                        referLines(0).SetQty(ColIdx, Qty, Unit)
                        ' editingRowIdx receives the line's LineNo, not its position in the list.
                        ' After deletions or out-of-order adds the two can differ.
                        editingRowIdx = referLines(0).LineNo
                    Else
                        ' add new line
                        Dim lit As TSM = TSM.NewTSM(0)
                        ' AddNewLine numbers the line and runs its rules before the description,
                        ' quantity and Ts values below are assigned.
                        Me.AddNewLine(lit)
                        editingRowIdx = lit.LineNo
                        lit._descriptn = TSAbbreviation.GetDescriptn(value)
                        lit.SetQty(ColIdx, Qty, Unit)

                        lit.Ts0 = ts0
                        lit.Ts1 = ts1
                        lit.Ts2 = ts2
                        lit.Ts3 = ts3
                        lit.Ts4 = ts4
                        lit.Ts5 = ts5
                        lit.Ts6 = ts6
                        lit.Ts7 = ts7
                        lit.Ts8 = ts8
                        lit.Ts9 = ts9
                    End If

                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns the value shared by every selected entry for the named field. It returns an
        ''' empty string when the values differ, when the selection is empty, or when the field name
        ''' is not handled. For example, Ts1 values A, A, B give two distinct values and so an empty
        ''' result. "Desc" and "Reference" are aliases for Descriptn and TimesheetNo.
        ''' </summary>
        Public Shared Function GetCommonValue(ByVal FieldName As String, ByVal selectedTSH As IEnumerable(Of TSHInfo)) As String
            GetCommonValue = String.Empty
            Select Case FieldName
                Case "Ts0"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts0).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts1"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts1).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts2"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts2).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts3"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts3).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts4"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts4).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts5"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts5).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts6"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts6).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts7"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts7).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts8"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts8).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Ts9"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Ts9).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "Descriptn", "Desc"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.Descriptn).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
                Case "TimesheetNo", "Reference"
                    Dim lst As List(Of String) = selectedTSH.Select(Function(line As TSHInfo) line.TimesheetNo).Distinct.ToList
                    If lst.Count = 1 Then GetCommonValue = lst(0)
            End Select
        End Function

        ''' <summary>
        ''' CSLA calls this when a bound grid asks for a new row. The line is numbered by
        ''' AddNewLine, and its rules run before it goes back to the grid.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim _line As TSM = TSM.NewTSM(0)
            _line._emplCode = _emplCode
            Me.AddNewLine(_line)
            _line.CheckRules()
            Return _line
        End Function

        Friend Sub AddNewLine(ByVal _line As TSM)
            If _line Is Nothing Then Return

            Dim lineNo As Integer = 1
            If Me.Count > 0 Then

                Dim values As List(Of Integer) = Me.Select(Function(line As TSM) line.LineNo).ToList
                lineNo = values.Max() + 1
            End If
            _line._lineNo = lineNo
            _line._emplCode = _emplCode
            Me.Add(_line)
            _line.CheckRules()
        End Sub

        ''' <summary>
        ''' Adds a summary line with a localized "Total:" description. It goes in with Me.Add rather
        ''' than AddNewLine, and DataPortal_Update skips it because IsTotalLine is set.
        ''' </summary>
        Public Sub AddTotalLine()
            Dim _line As TSM = TSM.NewTotalLine
            _line._emplCode = _emplCode
            _line._descriptn = SatResourceProxy.ResStr("Total:")
            Me.Add(_line)
            _line.CheckRules()
        End Sub

        Public Function DoSort() As TSMs
            ' OrderBy is a stable sort, so lines with equal descriptions keep their current
            ' relative order.
            Dim copyList As List(Of TSM) = Me.OrderBy(Function(line As TSM) line.Description()).ToList
            ' The new list comes from NewTSMs, so its start date is recalculated from the period,
            ' while status and lock are copied across by hand.
            Dim sortedList As TSMs = TSMs.NewTSMs(_emplCode, _period.DBValue)
            sortedList._tsStatus = Me.TsStatus
            sortedList._isLocked = _isLocked

            For i As Integer = 0 To copyList.Count - 1
                ' The same TSM objects are moved into the new list through AddNewLine, which
                ' renumbers them 1 to n in sorted order.
                sortedList.AddNewLine(copyList(i))
            Next
            Return sortedList
        End Function

        ''' <summary>
        ''' Picks a preset code for the employee in three steps, each tried only if the one before
        ''' found nothing: explicit employee lists, then working location, then the first preset. It
        ''' then adds the preset's template lines for any TsGroup the list does not already hold.
        ''' </summary>
        Private Sub FillInPresetLines()
            ' Get PresetCode by Empl_Code--> This Code is unavail in List View
            Dim presetCode As String = String.Empty
            For Each itm As TPHInfo In TPHInfoList.GetTPHInfoList
                If Not String.IsNullOrEmpty(itm.EmplCode) Then
                    Dim lst As String = itm.EmplCode
                    ' An EmplCode entry such as "E01;DEPT=X|E02" splits into E01, DEPT=X and E02.
                    ' Plain codes are compared with the employee, and key=value pieces go into a
                    ' filter. A key repeated within one entry makes Dictionary.Add throw.
                    Dim pCodelst As String() = lst.Split({",", ";", "|"}, StringSplitOptions.RemoveEmptyEntries)
                    Dim filter As New Dictionary(Of String, String)
                    For Each strEmplCode As String In pCodelst
                        ' The outer loop keeps going after a match, so a later entry that names
                        ' the employee exactly replaces an earlier choice. The filter lookup runs
                        ' only while no code has been found.
                        If strEmplCode = _emplCode Then
                            presetCode = itm.PresetCode
                            Exit For
                        Else
                            If strEmplCode.Contains("=") Then
                                Dim aa() As String = strEmplCode.Split({"="}, StringSplitOptions.RemoveEmptyEntries)
                                filter.Add(aa(0), aa(1))
                            End If
                        End If
                    Next
                    If String.IsNullOrEmpty(presetCode) AndAlso filter.Count > 0 Then
                        Dim emplList As List(Of String) = QDFactory.GetFilteredEmplList(filter)
                        If emplList.Contains(_emplCode) Then presetCode = itm.PresetCode
                    End If
                End If
            Next
            ' Lay Preset code by WorkingLocation
            If String.IsNullOrEmpty(presetCode) Then
                ' Each TPH Wlo is used as a regular expression against the employee's working
                ' locations. The first TPH entry in list order that matches any location wins.
                Dim ls As List(Of String) = MyCompany.WorkingLocOfEmpl(_emplCode, True)
                For Each itm As TPHInfo In TPHInfoList.GetTPHInfoList
                    If Not String.IsNullOrEmpty(itm.Wlo) Then
                        For Each Wlo As String In ls
                            If Wlo.MatchesRegExp(itm.Wlo, True) Then
                                presetCode = itm.PresetCode
                                Exit For
                            End If
                        Next
                    End If
                    If Not String.IsNullOrEmpty(presetCode) Then Exit For
                Next
            End If

            If String.IsNullOrEmpty(presetCode) Then
                ' Fallback: the first preset in the list, if there is one.
                If TPHInfoList.GetTPHInfoList.Count > 0 Then presetCode = TPHInfoList.GetTPHInfoList()(0).PresetCode
            End If

            ' Preset code dang con rong. 
            ' Dang ra phai ghi mo Dic(GroupName; TSM)
            ' For to trong List, Check xem group line phai co trong Dic ko?
            Dim groupDic As Dictionary(Of String, TSM) = GetGroupDic()

            If Not String.IsNullOrEmpty(presetCode) Then
                Dim lst As List(Of TPDInfo) = TPDInfoList.GetTPDInfoListByPresetCode(presetCode)
                For Each itm As TPDInfo In lst
                    ' Groups already in the list are skipped, so a preset never duplicates a line
                    ' that exists.
                    If Not groupDic.ContainsKey(itm.GetTsGroup) Then
                        Dim _line As TSM = TSM.NewTSM(0)

                        _line._tsGroup = itm.GetTsGroup()
                        _line._descriptn = itm.Description
                        _line.Ts0 = itm.Ts0
                        _line.Ts1 = itm.Ts1
                        _line.Ts2 = itm.Ts2
                        _line.Ts3 = itm.Ts3
                        _line.Ts4 = itm.Ts4
                        _line.Ts5 = itm.Ts5
                        _line.Ts6 = itm.Ts6
                        _line.Ts7 = itm.Ts7
                        _line.Ts8 = itm.Ts8
                        _line.Ts9 = itm.Ts9
                        _line.DefUnit = itm.Unit
                        Me.AddNewLine(_line)
                        ' Flagged through MarkMeAsOld after being added, so preset lines are not
                        ' treated as newly entered lines.
                        _line.MarkMeAsOld()
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Maps each TsGroup to the first line that has it. GetTSMs uses this to fold stored rows
        ''' into preset lines of the same group.
        ''' </summary>
        Private Function GetGroupDic() As Dictionary(Of String, TSM)
            ' Dic (TSGroup => TSM)
            Dim Result As New Dictionary(Of String, TSM)
            For Each itm As TSM In CType(Me, ICollection)
                If Not Result.ContainsKey(itm.TsGroup) Then Result.Add(itm.TsGroup, itm)
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Linear scan that compares TsGroup with String.Equals, so the match is case-sensitive.
        ''' </summary>
        Private Function ContainsGroup(ByVal pTsGroup As String) As Boolean
            For Each itm As TSM In CType(Me, ICollection)
                If itm.TsGroup.Equals(pTsGroup) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Creates an empty list for one employee and period and works out the grid start day from
        ''' HRBDInfo.TsStartDate.
        ''' </summary>
        Public Shared Function NewTSMs(ByVal pEmplCode As String, ByVal pPeriod As String) As TSMs
            Dim Result As New TSMs

            Result._emplCode = pEmplCode
            Result._period.Text = pPeriod
            ' A start day above 15 places the grid start in the period returned by PeriodSpan(-1).
            ' With day 26 and period 3, the text is year-02-26 of that earlier period. With day 1
            ' it is year-03-01 of the same period. The text is zero-padded as yyyy-MM-dd.
            If HRBDInfo.GetHRBDInfo.TsStartDate > 15 Then
                Dim frPeriod As New SmartPeriod(pPeriod)
                frPeriod = frPeriod.PeriodSpan(-1)
                Result._startDate.Text = String.Format("{0:0000}-{1:00}-{2:00}", frPeriod.Year, frPeriod.Period, HRBDInfo.GetHRBDInfo.TsStartDate)
            Else
                Result._startDate.Text = String.Format("{0:0000}-{1:00}-{2:00}", Result._period.Year, Result._period.Period, HRBDInfo.GetHRBDInfo.TsStartDate)
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Private so that lists are created only through the factory methods.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Child-list constructor. It marks the list as a child, then passes the reader to
        ''' DataPortal.Fetch.
        ''' </summary>
        Private Sub New(ByVal dr As SafeDataReader)

            ' require use of factory methods
            MarkAsChild()
            DataPortal.Fetch(dr)
        End Sub

#End Region

#Region " Shared Methods "
        ''' <summary>
        ''' Reads the database rather than _tsStatus. It returns False when the employee has no TSM
        ''' rows in the period, and True only when every row has TS_STATUS 'Approved'. Five rows
        ''' with five approved give True; five rows with four approved give False.
        ''' </summary>
        Public Function IsApproved() As Boolean
            Dim periodSun As Integer = _period.toSunPeriod
            Dim curEmplCode As String = _emplCode
            Dim sqlScript As String

            sqlScript = (<Script>
                              SELECT COUNT(LINE_NO) FROM velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> 
                                     WHERE EMPL_CODE='<%= SqlText(curEmplCode) %>' AND PERIOD=<%= periodSun %> AND SITE='TSM'
                          </Script>).Value.Trim

            Dim numLines As Integer = SQLCommander.GetScalarInteger(sqlScript, "")

            If numLines = 0 Then
                Return False
            End If

            sqlScript = (<Script>
                          SELECT COUNT(LINE_NO) FROM velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> 
                                     WHERE EMPL_CODE='<%= SqlText(curEmplCode) %>' AND PERIOD=<%= periodSun %> AND SITE='TSM' AND TS_STATUS='Approved'
                      </Script>).Value.Trim

            Dim numApprLines As Integer = SQLCommander.GetScalarInteger(sqlScript, "")
            If numApprLines = numLines Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Same two-count test as the instance method, for any employee and period string. The
        ''' period is converted to its integer form first.
        ''' </summary>
        Public Shared Function IsApproved(ByVal pEmplCode As String, ByVal pPeriod As String) As Boolean
            pPeriod = SmartPeriod.StringToPeriod(pPeriod).toSunPeriod
            Dim sqlScript As String

            sqlScript = (<Script>
                              SELECT COUNT(LINE_NO) FROM velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> 
                                     WHERE EMPL_CODE='<%= SqlText(pEmplCode) %>' AND PERIOD=<%= pPeriod %> AND SITE='TSM'
                          </Script>).Value.Trim

            Dim numLines As Integer = SQLCommander.GetScalarInteger(sqlScript, "")

            If numLines = 0 Then
                Return False
            End If

            sqlScript = (<Script>
                          SELECT COUNT(LINE_NO) FROM velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> 
                                     WHERE EMPL_CODE='<%= SqlText(pEmplCode) %>' AND PERIOD=<%= pPeriod %> AND SITE='TSM' AND TS_STATUS='Approved'
                      </Script>).Value.Trim

            Dim numApprLines As Integer = SQLCommander.GetScalarInteger(sqlScript, "")
            If numApprLines = numLines Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Reads the mapped ranges of the Excel file into a table and lets Build_TSMs turn it into
        ''' lists for the converted period. The dictionary it returns comes straight from
        ''' Build_TSMs.
        ''' </summary>
        Public Shared Function Import(ByVal FileName As String, ByVal pPeriod As String) As Dictionary(Of String, TSMs)
            pPeriod = SmartPeriod.StringToPeriod(pPeriod).toSunPeriod
            Dim excelReader As New ExcelReader(FileName)
            Dim mappedTable As DataTable = excelReader.ReadMappingRanges("")
            Return DataTableExtensions.Build_TSMs(mappedTable, pPeriod)
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Checks the status held since loading, not the current database status, before CSLA's
        ''' save runs DataPortal_Update.
        ''' </summary>
        Public Overrides Function Save() As TSMs
            CheckStatusBeforeEditing()
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' List events are switched off while the rows are written so bound grids do not react to
        ''' each change. Deletions run first, then inserts and updates, then the zero-quantity
        ''' cleanup, all on the connection disposed in Finally.
        ''' </summary>
        Protected Overrides Sub DataPortal_Update()
            RaiseListChangedEvents = False
            With ConnectionManager.GetManager
                Dim cn As SqlConnection = .Connection
                Try
                    ' Nhung dong nao trong DeletedList
                    ' Delete tu table tuong ung
                    For Each line As TSM In DeletedList
                        line.DeleteTSH(cn, Me)
                    Next
                    ' Cleared after the deletes so that a later save does not try to delete the
                    ' same lines again.
                    DeletedList.Clear()

                    ' Nhung dong nao khong nam trong DeletedList
                    ' Insert/Update vao table tuong ung
                    For Each itm As TSM In CType(Me, ICollection)
                        ' Total lines are display-only and are never written.
                        If Not itm.IsTotalLine Then itm.InsertUpdateTSH(cn, Me)
                    Next

                    ClearZeroLines(cn)
                Finally
                    If Not (cn Is Nothing) Then cn.Dispose()
                End Try
            End With
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Deletes this employee's TSM rows in the period with QTY=0 after the writes. Cells left
        ''' at zero therefore leave no rows behind.
        ''' </summary>
        Private Sub ClearZeroLines(ByVal cn As SqlConnection)
            Using cmd As SqlCommand = cn.CreateSQLCommand()
                cmd.CommandText = (<Script>
                                         DELETE FROM velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %>  
                                          WHERE EMPL_CODE='<%= SqlText(EmplCode) %>' 
                                                AND PERIOD=<%= Me.SPeriod.toSunPeriod %> 
                                                AND QTY=0 AND SITE='TSM'
                                   </Script>).Value.Trim
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Builds the document-link key as the type code, '#', the employee code, '_' and the
        ''' integer period, giving for example "TSM#E01_" followed by the toSunPeriod value.
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            Return String.Format("{0}#{1}_{2}", Get_TransType(), _emplCode, _period.toSunPeriod)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return "TSM"
        End Function

        ''' <summary>
        ''' Raises a business-rule stop when the loaded status matches "Approved". Save relies on
        ''' this to refuse changes.
        ''' </summary>
        Public Sub CheckStatusBeforeEditing()
            If _tsStatus.MatchesRegExp("Approved", True) Then
                ExceptionThower.BusinessRuleStop("Timesheet is approved. You can not edit/delete it anymore")
            End If
        End Sub

        ''' <summary>
        ''' apprNotes is produced from pNotes by ClassSchema(Of TSH).SetSubData and stored, with
        ''' quotes doubled, in APPR_NOTES. The in-memory status must not already be Approved. The
        ''' UPDATE changes only rows that are not yet Approved, and _tsStatus is not refreshed
        ''' afterwards.
        ''' </summary>
        Public Sub Approve(ByVal pNotes As String)
            Dim apprNotes As String = String.Empty
            ClassSchema(Of TSH).SetSubData("_apprNotes", pNotes, apprNotes)

            If _tsStatus.MatchesRegExp("Approved", True) Then
                ExceptionThower.BusinessRuleStop("Timesheet Entry has been approved already")
            Else
                Dim updateScript As String = _
                     <Script>
                         UPDATE velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> 
                            SET TS_STATUS='Approved', APPR_DATE=<%= Today.ToSunDate %>, APPR_BY='<%= velvatix.Helper.Context.velvatixContext.CurrentUserCode %>',APPR_NOTES='<%= SqlText(apprNotes) %>'
                          WHERE SITE='TSM' AND PERIOD=<%= _period.toSunPeriod %> AND EMPL_CODE='<%= SqlText(_emplCode) %>' AND TS_STATUS &lt;&gt;'Approved'
                     </Script>.Value.Trim

                SQLCommander.RunInsertUpdate(updateScript, "", 0)
            End If
        End Sub

        ''' <summary>
        ''' The pattern "Approved|Reject" also matches "LeavesReject", so such a timesheet cannot be
        ''' rejected again. The UPDATE sets every row not already 'Reject' to 'Reject', Approved
        ''' rows included.
        ''' </summary>
        Public Sub Reject(ByVal pNotes As String)
            Dim apprNotes As String = String.Empty
            ClassSchema(Of TSH).SetSubData("_apprNotes", pNotes, apprNotes)

            If _tsStatus.MatchesRegExp("Approved|Reject", True) Then
                ExceptionThower.BusinessRuleStop("Timesheet Entry has been finished already")
            Else
                Dim updateScript As String = _
                     <Script>
                         UPDATE velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> 
                            SET TS_STATUS='Reject', APPR_DATE=<%= Today.ToSunDate %>, APPR_BY='<%= velvatix.Helper.Context.velvatixContext.CurrentUserCode %>',APPR_NOTES='<%= SqlText(apprNotes) %>'
                          WHERE SITE='TSM' AND PERIOD=<%= _period.toSunPeriod %> AND EMPL_CODE='<%= SqlText(_emplCode) %>' AND TS_STATUS &lt;&gt;'Reject' 
                     </Script>.Value.Trim

                SQLCommander.RunInsertUpdate(updateScript, "", 0)
            End If
        End Sub

        ''' <summary>
        ''' Unlike Approve and Reject, it checks no in-memory status. It resets only rows that are
        ''' exactly 'Approved', clearing the approver and setting APPR_DATE to 0.
        ''' </summary>
        Public Sub UnApprove()
            Dim apprNotes As String = String.Empty
            ClassSchema(Of TSH).SetSubData("_apprNotes", String.Empty, apprNotes)

            Dim updateScript As String = _
                 <Script>
                     UPDATE velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> 
                        SET TS_STATUS='', APPR_DATE=0, APPR_BY='',APPR_NOTES='<%= SqlText(apprNotes) %>'
                      WHERE SITE='TSM' AND PERIOD=<%= _period.toSunPeriod %> AND EMPL_CODE='<%= SqlText(_emplCode) %>' AND TS_STATUS='Approved'
                 </Script>.Value.Trim

            SQLCommander.RunInsertUpdate(updateScript, "", 0)
        End Sub

        ''' <summary>
        ''' The call order matters. Preset lines must exist before the grouping so that stored rows
        ''' of a preset group fill that line instead of creating a duplicate, and FillApprStatus
        ''' sees the raw rows before they are folded.
        ''' </summary>
        Public Shared Function GetTSMs(ByVal pEmplCode As String, ByVal pPeriod As String) As TSMs
            ' Lay ra theo May (Empl_Code, Period)
            ' group lai thanh tung group line. Chi co group line moi co tri ChargeCode
            ' gan vao tsms

            Dim dicAbbr As Dictionary(Of String, ABBR) = TSAbbreviation.GetReverseABBRDic()
            Dim dicFreq As Dictionary(Of String, Decimal) = TsFrequency.GetTimesheetFreqDic(pEmplCode)
            Dim allStateQD As QD = QDFactory.Build_TimesheetEntriesQueryByEmplCodePerPeriod(pEmplCode, pPeriod)
            Dim rawData As TSHInfoList = TSHInfoList.GetTSHInfoListByQD(allStateQD)

            Dim Result As TSMs = TSMs.NewTSMs(pEmplCode, pPeriod)
            Result.FillInPresetLines()
            Result.FillApprStatus(rawData)

            ' One group per TsGroup. Each group becomes one line whose day quantities come from
            ' all the rows in it.
            Dim grouped = From itm As TSHInfo In rawData Group By itm.TsGroup Into Group

            Dim BDInfo As HRBDInfo = HRBDInfo.GetHRBDInfo
            Dim dicGroup As Dictionary(Of String, TSM) = Result.GetGroupDic()
            For Each group In grouped
                Dim _line As TSM
                If dicGroup.ContainsKey(group.TsGroup) Then
                    _line = dicGroup(group.TsGroup)
                Else
                    _line = TSM.NewTSM(0)
                    _line._tsGroup = group.TsGroup

                    ' Only levels listed in IsInGroupLevels copy their Ts value from the group's
                    ' first row. The other levels are blanked because the rows in a group can
                    ' differ there.
                    If BDInfo.IsInGroupLevels(0) Then
                        _line.Ts0 = group.Group(0).Ts0
                    Else
                        _line.Ts0 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(1) Then
                        _line.Ts1 = group.Group(0).Ts1
                    Else
                        _line.Ts1 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(2) Then
                        _line.Ts2 = group.Group(0).Ts2
                    Else
                        _line.Ts2 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(3) Then
                        _line.Ts3 = group.Group(0).Ts3
                    Else
                        _line.Ts3 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(4) Then
                        _line.Ts4 = group.Group(0).Ts4
                    Else
                        _line.Ts4 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(5) Then
                        _line.Ts5 = group.Group(0).Ts5
                    Else
                        _line.Ts5 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(6) Then
                        _line.Ts6 = group.Group(0).Ts6
                    Else
                        _line.Ts6 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(7) Then
                        _line.Ts7 = group.Group(0).Ts7
                    Else
                        _line.Ts7 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(8) Then
                        _line.Ts8 = group.Group(0).Ts8
                    Else
                        _line.Ts8 = String.Empty
                    End If

                    If BDInfo.IsInGroupLevels(9) Then
                        _line.Ts9 = group.Group(0).Ts9
                    Else
                        _line.Ts9 = String.Empty
                    End If

                    Result.AddNewLine(_line)
                End If
                _line.LoadValuesFrom(group.Group.ToList)
                ' The key built from the line's Ts values finds the abbreviation, if any, that
                ' would produce this line. Its display text, quantity and information flag are
                ' copied onto the line.
                Dim key As String = _line.GetAbbrKey
                If dicAbbr.ContainsKey(key) Then
                    _line._display = dicAbbr(key).Display
                    _line._abbrQty = dicAbbr(key).Qty
                    _line._isInformation = dicAbbr(key).IsInformation
                End If
                ' Every loaded line, new or preset, is marked old so only later edits count as
                ' changes.
                _line.MarkMeAsOld()
            Next

            ' Frequencies are applied after grouping so that preset lines without stored rows get
            ' them too.
            For Each itm As TSM In Result
                Dim key As String = itm.GetAbbrKey
                If dicFreq.ContainsKey(key) Then
                    itm._frequency = dicFreq(key)
                End If
            Next

            ' An employee with no presets and no rows still gets one blank line to type into. That
            ' line is not marked old.
            If Result.Count = 0 Then
                Dim _line As TSM = TSM.NewTSM(0)
                Result.AddNewLine(_line)
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Works out the timesheet status from the raw rows. None means empty status. All rows
        ''' starting with "Approved" (ignoring case) give Approved. All rows matching "Reject" give
        ''' Reject. Otherwise the first leave row with status "Reject" gives LeavesReject, or with
        ''' an empty status gives LeavesPending. If none of these apply, the status keeps its
        ''' previous value.
        ''' </summary>
        Private Sub FillApprStatus(ByVal tsh As TSHInfoList)
            If tsh.Count = 0 Then
                _tsStatus = String.Empty
                Return
            End If

            _isLocked = If(tsh.Where(Function(itm As TSHInfo) itm.isLocked).Count > 0, "Y", String.Empty)

            ' A prefix test here, whereas IsApproved counts rows equal to 'Approved' in SQL.
            Dim ApprovedCount As Integer = tsh.Where(Function(itm As TSHInfo) itm.TsStatus.StartsWith("Approved", StringComparison.OrdinalIgnoreCase)).Count
            If ApprovedCount = tsh.Count Then
                _tsStatus = "Approved"
                Return
            End If

            Dim RejectCount As Integer = tsh.Where(Function(itm As TSHInfo) itm.TsStatus.MatchesRegExp("Reject", True)).Count
            If RejectCount = tsh.Count Then
                _tsStatus = "Reject"
                Return
            End If

            ' Leave entries are identified by row LineNo, compared as strings against the list
            ' that GetLeavesTSHInPeriod returns.
            Dim lstLV As List(Of String) = QDFactory.GetLeavesTSHInPeriod(_emplCode, _period.toSunPeriod)
            For Each itm As TSHInfo In tsh
                If lstLV.Contains(itm.LineNo.ToString) Then
                    If itm.TsStatus = "Reject" Then
                        _tsStatus = "LeavesReject"
                        Exit For

                    ElseIf itm.TsStatus = String.Empty Then
                        _tsStatus = "LeavesPending"
                        Exit For
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns three tables for reporting: the lines, a day list starting at StartDate, and a
        ''' calendar for the period's month.
        ''' </summary>
        Public Function GetReportDataSet() As List(Of DataTable)
            Dim rptDataSet As New List(Of DataTable)

            Dim shredder = New ObjectShredder(Of TSM)()
            Dim dTable As DataTable = shredder.Shred(Me.ToList(), Nothing, LoadOption.OverwriteChanges)

            ' CSLA state properties are removed so that only timesheet data reaches the report.
            dTable.Columns.Remove("IsValid")
            dTable.Columns.Remove("IsNew")
            dTable.Columns.Remove("IsDeleted")
            dTable.Columns.Remove("IsDirty")
            dTable.Columns.Remove("IsSavable")
            dTable.Columns.Remove("BrokenRulesCollection")
            rptDataSet.Add(dTable)

            Dim LastDayOfPeriod As Date = _startDate.Date.AddMonths(1).AddDays(-1)
            ' The day count runs from the start date to one month later minus a day, inclusive.
            ' Starting on the 16th of a 30-day month gives 30 days.
            Dim CalendarTable As DataTable = DataSetFactory.GetCalendarList(StartDate, (LastDayOfPeriod - _startDate.Date).Days + 1, "DAYS")

            rptDataSet.Add(CalendarTable)
            rptDataSet.Add(DataSetFactory.GetCalendarTable(CByte(_period.Period), _period.Year, "Calendar", "yyyy-MM-dd", False))
            Return rptDataSet
        End Function

        ''' <summary>
        ''' Flattens the multi-employee list into one table, with the same CSLA state columns
        ''' removed as in GetReportDataSet.
        ''' </summary>
        Public Shared Function GetTSMsTableOfEmployees(ByVal pEmployees As String, ByVal pPeriod As String) As DataTable
            Dim allLinesInPeriod As TSMs = GetTSMsForEmployees(pEmployees, pPeriod)

            Dim shredder = New ObjectShredder(Of TSM)()
            Dim dTable As DataTable = shredder.Shred(allLinesInPeriod.ToList(), Nothing, LoadOption.OverwriteChanges)
            dTable.Columns.Remove("IsValid")
            dTable.Columns.Remove("IsNew")
            dTable.Columns.Remove("IsDeleted")
            dTable.Columns.Remove("IsDirty")
            dTable.Columns.Remove("IsSavable")
            dTable.Columns.Remove("BrokenRulesCollection")

            Return dTable
        End Function

        ''' <summary>
        ''' Builds one combined list for several employees, each employee's lines grouped by
        ''' TsGroup. Unlike GetTSMs, it adds no preset lines and no frequencies. The whole
        ''' pEmployees string is passed both to the query builder and as the result list's employee
        ''' code.
        ''' </summary>
        Private Shared Function GetTSMsForEmployees(ByVal pEmployees As String, ByVal pPeriod As String) As TSMs
            ' Lay ra theo May (Empl_Code, Period)
            ' group lai thanh tung group line. Chi co group line moi co tri ChargeCode
            ' gan vao tsms
            Dim dicAbbr As Dictionary(Of String, ABBR) = TSAbbreviation.GetReverseABBRDic()
            Dim allStateQD As QD = QDFactory.Build_TimesheetEntriesQueryByEmplCodePerPeriod(pEmployees, pPeriod)
            Dim rawData As TSHInfoList = TSHInfoList.GetTSHInfoListByQD(allStateQD)
            Dim groupList = (From itm As TSHInfo In rawData Group By itm.EmplCode Into Group).ToList()

            ' Loop for each employee
            Dim Result As TSMs = TSMs.NewTSMs(pEmployees, pPeriod)
            Dim BDInfo As HRBDInfo = HRBDInfo.GetHRBDInfo
            For Each grListbyEmplcode In groupList
                Dim emplTsms As TSMs = TSMs.NewTSMs(grListbyEmplcode.EmplCode, pPeriod)
                Dim groupTSHs = From itm As TSHInfo In grListbyEmplcode.Group Group By itm.TsGroup Into Group

                ' emplTsms is still empty here and dicGroup is not refreshed, so each group takes
                ' the new-line branch.
                Dim dicGroup As Dictionary(Of String, TSM) = emplTsms.GetGroupDic()
                For Each group In groupTSHs
                    Dim _line As TSM
                    If dicGroup.ContainsKey(group.TsGroup) Then
                        _line = dicGroup(group.TsGroup)
                    Else
                        _line = TSM.NewTSM(0)
                        _line._tsGroup = group.TsGroup

                        If BDInfo.IsInGroupLevels(0) Then
                            _line.Ts0 = group.Group(0).Ts0
                        Else
                            _line.Ts0 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(1) Then
                            _line.Ts1 = group.Group(0).Ts1
                        Else
                            _line.Ts1 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(2) Then
                            _line.Ts2 = group.Group(0).Ts2
                        Else
                            _line.Ts2 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(3) Then
                            _line.Ts3 = group.Group(0).Ts3
                        Else
                            _line.Ts3 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(4) Then
                            _line.Ts4 = group.Group(0).Ts4
                        Else
                            _line.Ts4 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(5) Then
                            _line.Ts5 = group.Group(0).Ts5
                        Else
                            _line.Ts5 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(6) Then
                            _line.Ts6 = group.Group(0).Ts6
                        Else
                            _line.Ts6 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(7) Then
                            _line.Ts7 = group.Group(0).Ts7
                        Else
                            _line.Ts7 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(8) Then
                            _line.Ts8 = group.Group(0).Ts8
                        Else
                            _line.Ts8 = String.Empty
                        End If

                        If BDInfo.IsInGroupLevels(9) Then
                            _line.Ts9 = group.Group(0).Ts9
                        Else
                            _line.Ts9 = String.Empty
                        End If

                        emplTsms.AddNewLine(_line)
                    End If
                    _line.LoadValuesFrom(group.Group.ToList)
                    ' The status is computed from the full rawData, across all employees, each
                    ' time a group is processed.
                    emplTsms.FillApprStatus(rawData)

                    Dim key As String = _line.GetAbbrKey
                    If dicAbbr.ContainsKey(key) Then
                        _line._display = dicAbbr(key).Display
                        _line._abbrQty = dicAbbr(key).Qty
                        _line._isInformation = dicAbbr(key).IsInformation
                    End If
                Next
                ' Each employee's lines are appended sorted by FullDescriptn. They keep the LineNo
                ' from their own list, which restarts at 1 for each employee. Employees appear in
                ' the order their first row occurs in rawData.
                For Each itm As TSM In emplTsms.OrderBy(Function(line As TSM) line.FullDescriptn).ToList
                    Result.Add(itm)
                Next
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Sets UPDATED_BY to its first three characters plus a space on every row of the employee
        ''' and period, whatever the SITE. It returns True when at least one row changed.
        ''' </summary>
        Public Shared Function UnLock(ByVal pEmplCode As String, ByVal pPeriod As String) As Boolean
            Dim _period As Integer = New SmartPeriod(pPeriod).toSunPeriod

            Dim updateScript As String = _
                       <Script>
                           UPDATE velvatix_HR_TIMESHEET<%= velvatixContext.CurrentBECode %> SET UPDATED_BY=SUBSTRING(UPDATED_BY, 1, 3) + ' ' WHERE EMPL_CODE='<%= SqlText(pEmplCode) %>' AND PERIOD=<%= _period %>
                       </Script>.Value.Trim

            Return SQLCommander.RunInsertUpdate(updateScript, "", 0) > 0
        End Function

#End Region

    End Class

End Namespace
