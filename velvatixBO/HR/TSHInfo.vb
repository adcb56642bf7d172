' Each TSHInfo holds one read-only timesheet row from a table whose name ends with the current
' business-entity code, and exposes each value as formatted text and, for numbers, also as a raw
' value. A few instance methods write straight to that table: reclassifying one column, clearing
' an approval and trimming UPDATED_BY. TSHInfoList keeps one shared list of every row for the
' current business entity, plus a dictionary built from it and keyed by line-number text. Both are
' dropped and rebuilt whenever the current business-entity code differs from the one recorded in
' _DTB. Lookups return an empty info that carries the requested line number when no row matches,
' and export helpers turn rows into DataTables or an XML file.
Imports System.Data.SqlClient
Imports System.Data
Imports Csla
Imports Csla.Data
Imports velvatix.Helper

Imports System.Xml.Linq
Imports velvatix.BO.BusinessRules
Imports velvatix.BO.DataAccess

Namespace HR

    <Serializable()> _
    Partial Public Class TSHInfo
        Inherits ReadOnlyBase(Of TSHInfo)
        Implements IComparable
        Implements IInfo
        Implements IDocLink
        Implements ILockable

        Private _site As String
        Public ReadOnly Property EntryFrom() As String
            Get
                Return _site
            End Get
        End Property
        ''' <summary>
        ''' The line number is this row's identity: GetIdValue, CompareTo, Code and the dictionary
        ''' key in TSHInfoList all derive from it, and every UPDATE below targets LINE_NO with it.
        ''' </summary>
        Private _lineNo As Integer
        Public ReadOnly Property LineNo() As Integer
            Get
                Return _lineNo
            End Get
        End Property

        Private _emplCode As String
        Public ReadOnly Property EmplCode() As String
            Get
                Return _emplCode
            End Get
        End Property

        ''' <summary>
        ''' Not stored on the row: each read looks the name up again in the employee info list,
        ''' using the employee code.
        ''' </summary>
        Public ReadOnly Property EmplName() As String
            Get
                Return EMPInfoList.GetDescription(Me._emplCode)
            End Get
        End Property
        Private _timesheetNo As String
        Public ReadOnly Property TimesheetNo() As String
            Get
                Return _timesheetNo
            End Get
        End Property
        Private _descriptn As String
        Public ReadOnly Property Descriptn() As String
            Get
                Return _descriptn
            End Get
        End Property
        ''' <summary>
        ''' Declared Friend rather than Private, so other code in the assembly can reach it
        ''' directly; the property formats it as yyyy-MM-dd, while GetTimesheetDate returns the
        ''' SmartDate itself.
        ''' </summary>
        Friend _timesheetDate As SmartDate
        Public ReadOnly Property TimesheetDate() As String
            Get
                Return _timesheetDate.ToString("yyyy-MM-dd")
            End Get
        End Property
        Public Function GetTimesheetDate() As SmartDate
            Return _timesheetDate
        End Function
        Private _period As SmartPeriod
        Public ReadOnly Property Period() As String
            Get
                Return _period.Text
            End Get
        End Property
        Private _qty As SmartFloat
        Public ReadOnly Property Qty() As String
            Get
                Return _qty.SignedText
            End Get
        End Property
        ''' <summary>
        ''' Qty gives the signed display text, while SQty gives the underlying Decimal for
        ''' arithmetic.
        ''' </summary>
        Public ReadOnly Property SQty() As Decimal
            Get
                Return _qty.Float
            End Get
        End Property
        Private _unit As String
        Public ReadOnly Property Unit() As String
            Get
                Return _unit
            End Get
        End Property
        Private _value1 As SmartFloat
        Public ReadOnly Property Value1() As String
            Get
                Return _value1.SignedText
            End Get
        End Property
        ''' <summary>
        ''' Declared As String while returning the Float value, so the number reaches callers as
        ''' text through implicit conversion, unlike SQty, which stays Decimal.
        ''' </summary>
        Public ReadOnly Property SValue1() As String
            Get
                Return _value1.Float
            End Get
        End Property

        Private _value2 As SmartFloat
        Public ReadOnly Property Value2() As String
            Get
                Return _value2.SignedText
            End Get
        End Property
        Public ReadOnly Property SValue2() As String
            Get
                Return _value2.Float
            End Get
        End Property

        Private _value3 As SmartFloat
        Public ReadOnly Property Value3() As String
            Get
                Return _value3.SignedText
            End Get
        End Property
        Public ReadOnly Property SValue3() As String
            Get
                Return _value3.Float
            End Get
        End Property

        Private _value4 As SmartFloat
        Public ReadOnly Property Value4() As String
            Get
                Return _value4.SignedText
            End Get
        End Property
        Public ReadOnly Property SValue4() As String
            Get
                Return _value4.Float
            End Get
        End Property

        Private _value5 As SmartFloat
        Public ReadOnly Property Value5() As String
            Get
                Return _value5.SignedText
            End Get
        End Property
        Public ReadOnly Property SValue5() As String
            Get
                Return _value5.Float
            End Get
        End Property

        ''' <summary>
        ''' Ts0 to Ts9 are ten parallel analysis values; GetTsGroup combines the ones selected by
        ''' the group levels into one fixed-width key.
        ''' </summary>
        Private _ts0 As String
        Public ReadOnly Property Ts0() As String
            Get
                Return _ts0
            End Get
        End Property

        Private _ts1 As String
        Public ReadOnly Property Ts1() As String
            Get
                Return _ts1
            End Get
        End Property

        Private _ts2 As String
        Public ReadOnly Property Ts2() As String
            Get
                Return _ts2
            End Get
        End Property

        Private _ts3 As String
        Public ReadOnly Property Ts3() As String
            Get
                Return _ts3
            End Get
        End Property

        Private _ts4 As String
        Public ReadOnly Property Ts4() As String
            Get
                Return _ts4
            End Get
        End Property

        Private _ts5 As String
        Public ReadOnly Property Ts5() As String
            Get
                Return _ts5
            End Get
        End Property

        Private _ts6 As String
        Public ReadOnly Property Ts6() As String
            Get
                Return _ts6
            End Get
        End Property

        Private _ts7 As String
        Public ReadOnly Property Ts7() As String
            Get
                Return _ts7
            End Get
        End Property

        Private _ts8 As String
        Public ReadOnly Property Ts8() As String
            Get
                Return _ts8
            End Get
        End Property

        Private _ts9 As String
        Public ReadOnly Property Ts9() As String
            Get
                Return _ts9
            End Get
        End Property

        Private _tsGroup As String
        Public ReadOnly Property TsGroup() As String
            Get
                Return _tsGroup
            End Get
        End Property
        ''' <summary>
        ''' UnLockMe rewrites the stored UPDATED_BY column, so this cached text can differ from the
        ''' table until the list is fetched again.
        ''' </summary>
        Private _updated As SmartDate
        Public ReadOnly Property Updated() As String
            Get
                Return _updated.Text
            End Get
        End Property
        Private _updatedBy As String
        Public ReadOnly Property UpdatedBy() As String
            Get
                Return _updatedBy
            End Get
        End Property
        Private _tsStatus As String
        Public ReadOnly Property TsStatus() As String
            Get
                Return _tsStatus
            End Get
        End Property

        Private _apprDate As SmartDate
        Public ReadOnly Property ApprDate() As String
            Get
                Return _apprDate.Text
            End Get
        End Property

        Private _apprBy As String
        Public ReadOnly Property ApprBy() As String
            Get
                Return _apprBy
            End Get
        End Property

        Private _apprNotes As String
        Public ReadOnly Property ApprNotes() As String
            Get
                Return _apprNotes
            End Get
        End Property
        ''' <summary>
        ''' The ID is the line number zero-padded to ten digits, so 42 becomes "0000000042", and the
        ''' text order of IDs follows numeric order for non-negative numbers of up to ten digits.
        ''' </summary>
        Protected Overrides Function GetIdValue() As Object
            Return String.Format("{0:0000000000}", _lineNo)
        End Function
        Public Function CompareTo(ByVal IDObject As Object) As Integer Implements IComparable.CompareTo
            Dim c As String = IDObject.ToString().Trim()

            Dim s As Integer = Nz(c, 0)

            If _lineNo < s Then
                Return -1
            ElseIf _lineNo > s Then
                Return 1
            Else
                Return 0
            End If
        End Function
        Public ReadOnly Property Code() As String _
         Implements IInfo.Code
            Get
                Return _lineNo
            End Get
        End Property
        Public ReadOnly Property LookUp() As String _
          Implements IInfo.LookUp
            Get
                Return _emplCode
            End Get
        End Property
        Public ReadOnly Property Description() As String _
            Implements IInfo.Description
            Get
                Return _descriptn
            End Get
        End Property
        ''' <summary>
        ''' An instance method that clears the shared caches, so the next GetTSHInfoList call
        ''' fetches every row again.
        ''' </summary>
        Public Sub InvalidateCache()
            TSHInfoList.InvalidateCache()
        End Sub

#Region " Factory Methods "

        ''' <summary>
        ''' DataPortal_Fetch calls this once for each row the reader returns.
        ''' </summary>
        Friend Shared Function GetTSHInfo(ByVal dr As SafeDataReader) As TSHInfo
            Return New TSHInfo(dr)
        End Function

        ''' <summary>
        ''' Only the line number is set and every other field keeps its default; ContainsCode
        ''' returns this as its not-found result, so callers can still read LineNo.
        ''' </summary>
        Friend Shared Function EmptyTSHInfo(Optional ByVal pLineNo As Integer = 0) As TSHInfo
            Return New TSHInfo With {._lineNo = pLineNo}
        End Function

#End Region

#Region "Observer Pattern implementing IDocLink"
        ''' <summary>
        ''' Document Links and Revisions, or Audit History, are indirectly linked to business transactions through 
        ''' Global-Unique-Identifier representation of the business transaction.
        ''' WHAT CONSTITUTES GUI? ==> TransLink + "#", concatenated with Domain Key,(Caption, ID or Dic. Key). 
        ''' </summary>
        Public Function Get_DOL_Reference() As String Implements IDocLink.Get_DOL_Reference
            ' Built from the employee code, not the line number, so every row of one employee
            ' shares one reference: employee "E01" gives "TSH#E01".
            Return String.Format("TSH#{0}", _emplCode)
        End Function

        Public Function Get_TransType() As String Implements IDocLink.Get_TransType
            Return "TSH"
        End Function

#End Region

        ''' <summary>
        ''' Writes one analysis column of this row straight to the table; the object in memory keeps
        ''' its old value until the list is fetched again. In the value, runs of two or more hyphens
        ''' become an underscore and any run of single quotes becomes one double quote, so
        ''' O'Brien--x is stored as O"Brien_x. The column name loses every non-word character and is
        ''' upper-cased, so "ts-3" targets TS3.
        ''' </summary>
        Public Sub Reclassify(ByVal TsAnalysisColName As String, ByVal value As String)
            value = System.Text.RegularExpressions.Regex.Replace(value, "[-]{2,}", "_")
            value = System.Text.RegularExpressions.Regex.Replace(value, "[\']{1,}", """")
            TsAnalysisColName = System.Text.RegularExpressions.Regex.Replace(TsAnalysisColName, "[^\w]", String.Empty)
            Dim sqlStm As String = <Script>UPDATE velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode() %> SET <%= TsAnalysisColName.ToUpper %>='<%= value %>' WHERE LINE_NO=<%= Me.LineNo %></Script>.Value
            SQLCommander.RunInsertUpdate(sqlStm, "", 0)
        End Sub
        ''' <summary>
        ''' Builds a key from ten slots, one for each analysis level from 0 to 9. A slot holds that
        ''' level's Ts value fitted to 15 characters when the level is in the group levels, and
        ''' blank fill of the same width otherwise, so slot positions stay fixed. For example, if
        ''' only levels 0 and 2 are grouped, Ts0 and Ts2 appear at their slots and the other eight
        ''' slots are blank.
        ''' </summary>
        Private Function GetTsGroup() As String
            Dim TsGroup As String = String.Empty

            Dim Ts0Template As HRBDInfo
            ' The settings object is fetched once and reused for all ten level checks.
            Ts0Template = HRBDInfo.GetHRBDInfo
            If Ts0Template.IsInGroupLevels(0) Then
                TsGroup = TsGroup & Ts0.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(1) Then
                TsGroup = TsGroup & Ts1.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(2) Then
                TsGroup = TsGroup & Ts2.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(3) Then
                TsGroup = TsGroup & Ts3.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(4) Then
                TsGroup = TsGroup & Ts4.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(5) Then
                TsGroup = TsGroup & Ts5.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(6) Then
                TsGroup = TsGroup & Ts6.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(7) Then
                TsGroup = TsGroup & Ts7.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(8) Then
                TsGroup = TsGroup & Ts8.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            If Ts0Template.IsInGroupLevels(9) Then
                TsGroup = TsGroup & Ts9.FitRight(15, " "c)
            Else
                TsGroup = TsGroup & " ".FitRight(15, " "c)
            End If
            Return TsGroup
        End Function

        ''' <summary>
        ''' Clears the status, the approval date (stored as 0), the approver and the notes. The
        ''' TS_STATUS condition limits this to rows whose status starts with Approved, so rows in
        ''' any other state are left untouched.
        ''' </summary>
        Public Sub UnApprove()
            Dim noteErase As String = String.Empty
            ' noteErase starts empty and is handed to SetSubData before being written as
            ' APPR_NOTES.
            ClassSchema(Of TSH).SetSubData("_apprNotes", String.Empty, noteErase)
            Dim sql As String = <Script>UPDATE velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode %> 
SET TS_STATUS='', APPR_DATE=0, APPR_BY='',APPR_NOTES='<%= noteErase %>'
WHERE LINE_NO='<%= _lineNo %>' AND TS_STATUS like 'Approved%'</Script>.Value.Trim
            SQLCommander.RunInsertUpdate(sql, "", 0)

        End Sub

        ''' <summary>
        ''' isLocked tests this stored flag against the pattern Y through MatchesRegExp; the other
        ''' lock members return fixed values and do not read stored data.
        ''' </summary>
        Private _isLocked As String
        Public Function isLocked() As Boolean Implements ILockable.isLocked
            Return _isLocked.MatchesRegExp("Y", 1)
        End Function

        Public Function isLockedBy() As String Implements ILockable.isLockedBy
            Return String.Empty
        End Function
        Public Function isLockedsomeWhereInFamily() As Boolean Implements ILockable.isLockedsomeWhereInFamily
            Return False
        End Function
        ''' <summary>
        ''' The message goes through ResStr, so its wording comes from the resource lookup.
        ''' </summary>
        Public Function LockingMessage() As String Implements ILockable.LockingMessage
            Return ResStr("Timesheet is locked, no more editing")
        End Function

        Public Function LockMe() As Boolean Implements ILockable.LockMe
            Return True
        End Function

        ''' <summary>
        ''' Keeps the first three characters of UPDATED_BY and appends a space, so "JDO*" becomes
        ''' "JDO ". Returns True only when the update reports at least one changed row.
        ''' </summary>
        Public Function UnLockMe() As Boolean
            Dim sql As String = <Script>UPDATE velvatix_HR_TIMESHEET<%= Context.velvatixContext.CurrentBECode %> SET UPDATED_BY=SUBSTRING(UPDATED_BY, 1, 3) + ' ' WHERE LINE_NO='<%= _lineNo %>'</Script>.Value.Trim
            Return SQLCommander.RunInsertUpdate(sql, "", 0) > 0

        End Function

        Public Function LockMyFamily() As Boolean Implements ILockable.LockMyFamily
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Shared state is kept per application domain, not per instance: one list, one dictionary and
    ''' the business-entity code they were loaded for.
    ''' </summary>
    <Serializable()> _
    Public Class TSHInfoList : Inherits ReadOnlyListBase(Of TSHInfoList, TSHInfo)
        Implements IQueryWorkSheet
        '// Data storage for all defined business entity.
        Private Shared _list As TSHInfoList
        ''' <summary>
        ''' Records the business-entity code the cache belongs to; queries also append it to the
        ''' table name, so it must be brought up to date before a query is built.
        ''' </summary>
        Private Shared _DTB As String = String.Empty
        ''' <summary>
        ''' Guards the refetch and the assignment of the shared list in GetTSHInfoList.
        ''' </summary>
        Private Shared _lockObj As New Object
        ''' <summary>
        ''' Both bounds are read with Val and compared numerically against line numbers in the
        ''' cached list. Each matching row is loaded as a full business object through TSH.GetBO and
        ''' added to one DataTable. Framework state columns are then removed, every column is
        ''' written as an XML attribute, and the number of exported rows is returned.
        ''' </summary>
        Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
            Dim dt As New DataTable(GetType(TSH).ToString)
            Dim adapter As New Csla.Data.ObjectAdapter
            For Each info As TSHInfo In GetTSHInfoList()
                ' Both bounds are compared as numbers against the line number. For example, "9"
                ' falls before "10".
                If info.LineNo < Val(Code_From) OrElse info.LineNo > Val(Code_To) Then Continue For
                adapter.Fill(dt, TSH.GetBO(info.ToString()))
            Next
            ' All removals share one Try, so if one column is absent, its Remove throws and the
            ' removals after it are skipped without notice.
            Try
                dt.Columns.Remove("IsNew")
                dt.Columns.Remove("IsValid")
                dt.Columns.Remove("IsSavable")
                dt.Columns.Remove("IsDeleted")
                dt.Columns.Remove("IsDirty")
                dt.Columns.Remove("BrokenRulesCollection")
            Catch ex As Exception

            End Try
            For Each column As DataColumn In dt.Columns
                column.ColumnMapping = MappingType.Attribute
            Next


            dt.WriteXml(FileName)
            Return dt.Rows.Count
        End Function

        ''' <summary>
        ''' Invalidates first, so a report always fetches the table again rather than using the
        ''' cache; the result holds a single shredded table.
        ''' </summary>
        Public Shared Function GetMyReportDataset() As System.Collections.Generic.List(Of System.Data.DataTable)
            InvalidateCache()
            Dim lst As List(Of TSHInfo) = GetTSHInfoList.ToList
            Dim shredder As New ObjectShredder(Of TSHInfo)
            Dim result As New List(Of DataTable)
            result.Add(shredder.Shred(lst, Nothing, LoadOption.OverwriteChanges))
            Return result
        End Function

        ''' <summary>
        ''' Uses this instance's own rows, not the shared cache, and names the single table "data".
        ''' </summary>
        Public Function GetDataset() As System.Collections.Generic.List(Of System.Data.DataTable)
            Dim lst As List(Of TSHInfo) = Me.ToList
            Dim shredder As New ObjectShredder(Of TSHInfo)
            Dim result As New List(Of DataTable)
            Dim dt As DataTable = shredder.Shred(lst, Nothing, LoadOption.OverwriteChanges)
            dt.TableName = "data"
            result.Add(dt)
            Return result
        End Function
        Private Sub New()
            ' A switch of business entity drops the cache and records the code now in use.
            If _DTB <> Context.velvatixContext.CurrentBECode() Then InvalidateCache()
        End Sub

#Region " Factory Methods "
        ''' <summary>
        ''' Never returns Nothing: a missing line such as 999 gives an info whose LineNo is 999 and
        ''' whose other fields are unset.
        ''' </summary>
        Public Shared Function GetTSHInfo(ByVal pLineNo As Integer) As TSHInfo
            Dim info As TSHInfo = TSHInfo.EmptyTSHInfo(pLineNo)
            ContainsCode(pLineNo, info)
            Return info
        End Function
        ''' <summary>
        ''' For an unknown line this returns the unset Description of the empty info.
        ''' </summary>
        Public Shared Function GetDescription(ByVal pLineNo As Integer) As String
            Return GetTSHInfo(pLineNo).Description
        End Function

        Public Shared Function EmptyTSHInfoList() As TSHInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode() Then InvalidateCache()
            Return New TSHInfoList()
        End Function

        ''' <summary>
        ''' Refetches when there is no list yet or when the business entity has changed; _DTB is
        ''' updated before the fetch, so DataPortal_Fetch queries the table for the new code.
        ''' </summary>
        Public Shared Function GetTSHInfoList() As TSHInfoList
            If _list Is Nothing Or _DTB <> Context.velvatixContext.CurrentBECode() Then
                SyncLock _lockObj
                    _DTB = Context.velvatixContext.CurrentBECode()
                    _list = DataPortal.Fetch(Of TSHInfoList)(New FilterCriteria())
                End SyncLock
            End If
            Return _list
        End Function
        ''' <summary>
        ''' The SQL is built from the query definition with two empty arguments, and the result is
        ''' fetched fresh each time without touching the shared cache.
        ''' </summary>
        Public Shared Function GetTSHInfoListByQD(ByVal _qd As SQLBuilder.QD) As TSHInfoList
            Dim sqlText As String = _qd.BuildSQL("", "")
            Dim crt As New FilterCriteria With {._SqlText = sqlText}
            Return DataPortal.Fetch(Of TSHInfoList)(crt)
        End Function
        ''' <summary>
        ''' If possible using QD instead.
        ''' </summary>
        ''' <param name="pEmplCode"></param>
        Public Shared Function GetTSHInfosByEmpl(ByVal pEmplCode As String) As TSHInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode() Then InvalidateCache()
            Dim safeEmplCode As String = If(pEmplCode, String.Empty).Replace("'", "''")
            Dim sqlText As String = <Script>SELECT * FROM velvatix_HR_TIMESHEET<%= _DTB %> WHERE EMPL_CODE='<%= safeEmplCode %>'</Script>.Value.Trim
            Dim crt As New FilterCriteria With {._SqlText = sqlText}
            Return DataPortal.Fetch(Of TSHInfoList)(crt)
        End Function
        ''' <summary>
        ''' Also limits rows to SITE 'TSM' and to the period that toSunPeriod produces from pPeriod;
        ''' that value is inserted without quotes.
        ''' </summary>
        Public Shared Function GetTSHInfosByEmplInPeriod_For_TSM(ByVal pEmplCode As String, ByVal pPeriod As String) As TSHInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode() Then InvalidateCache()
            Dim safeEmplCode As String = If(pEmplCode, String.Empty).Replace("'", "''")
            Dim sqlText As String = <Script>SELECT * FROM velvatix_HR_TIMESHEET<%= _DTB %> WHERE SITE='TSM' AND EMPL_CODE='<%= safeEmplCode %>' AND PERIOD=<%= New SmartPeriod(pPeriod).toSunPeriod %></Script>.Value.Trim
            Dim crt As New FilterCriteria With {._SqlText = sqlText}
            Return DataPortal.Fetch(Of TSHInfoList)(crt)
        End Function
        <Obsolete()> _
        Public Shared Function GetTSHInfoListByEmpl(ByVal pEmplCode As String) As TSHInfoList
            If _DTB <> Context.velvatixContext.CurrentBECode() Then InvalidateCache()
            Dim result As New TSHInfoList()
            ' Change events stay off and the list stays writable only while rows are added, and
            ' both are restored before the list is returned.
            result.RaiseListChangedEvents = False
            result.IsReadOnly = False
            For Each info As TSHInfo In GetTSHInfoList()
                If info.EmplCode.Trim.Equals(pEmplCode.Trim) Then result.Add(info)
            Next
            result.IsReadOnly = True
            result.RaiseListChangedEvents = True
            Return result
        End Function
#End Region

#Region " Caching "

        ''' <summary>
        ''' Records the current code and drops both list and dictionary, so the next read rebuilds
        ''' them for that code.
        ''' </summary>
        Public Shared Sub InvalidateCache()
            _DTB = Context.velvatixContext.CurrentBECode()
            _list = Nothing
            _tshDic = Nothing
        End Sub

        ''' <summary>
        ''' RetInfo is always assigned: either the cached row or an empty info with the requested
        ''' number. The return value tells the two cases apart.
        ''' </summary>
        Public Shared Function ContainsCode(ByVal pLineNo As Integer, Optional ByRef RetInfo As TSHInfo = Nothing) As Boolean
            Dim result As Boolean

            RetInfo = TSHInfo.EmptyTSHInfo(pLineNo)
            If GetTSHDic.ContainsKey(pLineNo) Then
                RetInfo = GetTSHDic.Item(pLineNo)
                result = True
            End If
            Return result
        End Function

        Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' The property named by the rule is read through late binding. An empty value passes
            ' here because the missing-value check is a separate rule. A non-numeric value fails
            ' the rule.
            Dim codeValue As String = CallByName(Target, e.PropertyName, CallType.Get)

            If String.IsNullOrEmpty(codeValue) Then
                ''//  Missing check is defined elsewhere
                Return True
            Else
                Dim tempInfo As TSHInfo = Nothing
                Dim lineNoValue As Integer
                ' TryParse rejects text such as "12a" before the lookup; the failure message is
                ' built from NOSUCHITEM with the TSH caption and the value as entered.
                If Integer.TryParse(codeValue, lineNoValue) AndAlso ContainsCode(lineNoValue, tempInfo) Then
                    Return True
                Else
                    e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), ResStr("TSH"), codeValue)
                    Return False
                End If
            End If
        End Function

#End Region

#Region " Data Access "

        <Serializable()> _
        Private Class FilterCriteria
            ''' <summary>
            ''' Empty text means DataPortal_Fetch selects the whole table for the recorded
            ''' business-entity code.
            ''' </summary>
            Public _SqlText As String = String.Empty
        End Class

        ''' <summary>
        ''' The list is made writable and its change events are turned off only while rows are
        ''' added, then both are restored, so callers only ever see a finished read-only list.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
            RaiseListChangedEvents = False
            IsReadOnly = False
            Using cn As New SqlConnection(Database.LanletecConnection)
                cn.Open()
                Using cm As SqlCommand = cn.CreateSQLCommand()
                    If Not String.IsNullOrEmpty(criteria._SqlText) Then
                        cm.CommandText = criteria._SqlText
                    Else
                        cm.CommandText = <Script>SELECT * FROM velvatix_HR_TIMESHEET<%= _DTB %></Script>.Value
                    End If

                    Using dr As New SafeDataReader(cm.ExecuteReader)
                        While dr.Read()
                            Add(TSHInfo.GetTSHInfo(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
#End Region
        ''' <summary>
        ''' Keyed by the Code text of each row, so int lookups such as ContainsKey(123) reach it
        ''' through conversion to "123".
        ''' </summary>
        Private Shared _tshDic As Dictionary(Of String, TSHInfo)

        ''' <summary>
        ''' Rebuilt from the cached list whenever it is missing or the business entity has changed;
        ''' Dictionary.Add throws if two rows share a line number.
        ''' </summary>
        Private Shared Function GetTSHDic() As Dictionary(Of String, TSHInfo)
            If _tshDic Is Nothing OrElse _DTB <> Context.velvatixContext.CurrentBECode() Then
                Dim list As TSHInfoList = GetTSHInfoList()
                Dim dic As New Dictionary(Of String, TSHInfo)
                For Each item As TSHInfo In GetTSHInfoList()
                    dic.Add(item.Code, item)
                Next
                _tshDic = dic
            End If
            Return _tshDic
        End Function

#Region "IQueryWorkSheet Implementation"
        ''' <summary>
        ''' Two shortcuts are resolved here, "L" to Lock and "APPR" to Approve; any other shortcut
        ''' is passed to the shared action mapping.
        ''' </summary>
        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Select Case shortcut
                Case "L"
                    Return "Lock"
                Case "APPR"
                    Return "Approve"
                Case Else
                    Return Helper.Action.CommandOf(shortcut)
            End Select
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return String.Empty
        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "TSH"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "TimeSheet"
        End Function

        ''' <summary>
        ''' Commands are returned in this order, with "|" entries placed between the groups.
        ''' </summary>
        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return New String() {"Create", "Amend", "Delete", "|", "Approve", "Reject", "|", "Document"}
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return Me.GetType().ToClassSchemaName()
        End Function

        ''' <summary>
        ''' Returns 0 whatever option is passed.
        ''' </summary>
        Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
            Return 0
        End Function

        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll

        End Sub

#End Region
    End Class
End Namespace
