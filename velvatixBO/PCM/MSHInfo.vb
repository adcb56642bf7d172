' Loads the reference rows of table type "MSH" for the current context code into a shared,
' read-only list of MSHInfo items, each carrying a code, description and lookup text. An MSHInfo
' expands into a forecast schedule: it fetches its MSTInfo entries by code, turns each one into a
' MileStone using a budget's effective date and amount, and maps each milestone to an FCV line
' with a proportional transaction amount and a period. The shared list in MSHInfoList is reused
' until InvalidateCache clears it or the context code changes, and both GetMileStones and
' GetMyReportDataset clear it first. MSHInfoList also provides code lookups, a validation rule and
' an XML export of a code range.
#Region " Imports "
Imports System.Linq
#End Region

Namespace PCM
#Region " MSHInfo "
''' <summary>
''' ReadOnly Child. Used to return information.
''' </summary>
<Serializable()> _
Public Class MSHInfo
    Inherits Csla.ReadOnlyBase(Of MSHInfo)
    Implements IComparable, velvatix.Helper.IInfo

#Region " Supported IInfo "

    ''' <summary>
    ''' The key sub-field with trailing spaces trimmed; CompareTo, the list lookups and GetMyMSTs
    ''' all match against this value.
    ''' </summary>
    Private _code As String = String.Empty
    Public ReadOnly Property Code() As String Implements velvatix.Helper.IInfo.Code
        Get
            Return _code
        End Get
    End Property

    Private _description As String = String.Empty
    Public ReadOnly Property Description() As String Implements velvatix.Helper.IInfo.Description
        Get
            Return _description
        End Get
    End Property

    Private _lookUp As String = String.Empty
    Public ReadOnly Property LookUp() As String Implements velvatix.Helper.IInfo.LookUp
        Get
            Return _lookUp
        End Get
    End Property

#End Region

#Region " Function "
    ''' <summary>
    ''' Return a Forecast Value list for this MSH for eg. can be used as a cashflow schedule
    ''' depending on the MSH defined
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' amount is calculated based on the encapsulated transAmount and Amount found at current NE
    ''' Conversion Code is defined at current NE
    ''' </remarks>
    Public Function ScheduleBudget(ByVal BudgetId As String) As List(Of FCV)
        ' The ByRef argument is filled when BIVInfoList has the code; otherwise FCAInfoList
        ' supplies the budget, so the rest of the method always works on whatever one of them
        ' returns.
        Dim _budget As BIVInfo = Nothing
        If BIVInfoList.ContainsCode(BudgetId, _budget) = False Then _budget = FCAInfoList.GetBIVInfo(BudgetId)
        '------ Step 1. Get all milestones of this budget using its current effectivedate
        Dim _milestones As List(Of MileStone) = GetMileStones(_budget._effectiveDate.Date.ToSunDate, _budget.Amount)

        '------ Step 2. Calculate cash flow according to defined MSH
        Dim _returndata As New List(Of FCV)
        ' Each milestone produces exactly one FCV line, in the order the milestones were returned,
        ' so the last line is the one that absorbs rounding below.
        For Each _milestone As MileStone In _milestones
            Dim _fcv As FCV = FCV.NewForecastValue(_budget.WbsId)
            _returndata.Add(_fcv)
            _fcv.ReferenceNo = _budget.ReferenceNo
            _fcv.ForecastDate = _milestone._date.ToSunDate

            _fcv.ConvCode = _budget.ConvCode
            ' The transaction amount is scaled by the milestone's share of the budget amount. For
            ' example, a milestone of 250 on a budget of Amount 1000 and TransAmount 800 gives 250
            ' * 800 / 1000 = 200. When the budget amount is zero the division is skipped and
            ' TransAmount is not set here.
            If _budget.Amount <> 0 Then
                _fcv.TransAmount = (_milestone._amount * _budget.TransAmount) _
                        / (_budget.Amount)
            End If
            _fcv.Amount = _milestone._amount
            _fcv.Descriptn = _milestone._desc
            _fcv.ApprNotes = _milestone._notes

            'PBSSTA-1200
            _fcv.AnalB0 = _milestone._analB0
            _fcv.AnalB1 = _milestone._analB1
            _fcv.AnalB2 = _milestone._analB2
            _fcv.AnalB3 = _milestone._analB3
            _fcv.AnalB4 = _milestone._analB4
            _fcv.AnalB5 = _milestone._analB5
            _fcv.AnalB6 = _milestone._analB6
            _fcv.AnalB7 = _milestone._analB7
            _fcv.AnalB8 = _milestone._analB8
            _fcv.AnalB9 = _milestone._analB9

            '------ Depends on config in milestone
            If _milestone._monthOfDueDate Then
                ' The period is the four-digit year followed by the month padded to three digits,
                ' so a March due date yields the year and then "003".
                _fcv.Period = _milestone._date.Year.ToString("0000") & _milestone._date.Month.ToString("000")
            Else
                ' Without the due-month flag, the period is derived from the budget's effective
                ' date instead, moved by the milestone's period offset through
                ' SmartPeriod.PeriodSpan, and stored as its DBValue.
                Dim NEperiod As New velvatix.Helper.SmartPeriod(_budget._effectiveDate.Date.ToSunPeriod)
                _fcv.Period = (NEperiod.PeriodSpan(_milestone._periodOffset)).DBValue
            End If
        Next

        '------ Adjust Step 2 for 100% circumstance                                    
        If (MyTotalPercentage() = 100) AndAlso _returndata.Count > 0 Then
            'calculating adjust trans amount 
            If _budget.TransAmount <> 0 Then
                ' Only when the MST percentages total exactly 100 does the last line take the
                ' remainder, so the lines sum to the budget totals. For example, three lines of
                ' 333.33 on an amount of 1000 sum to 999.99, and the last line becomes 333.34.
                Dim _sumTotalTrans As Decimal = _returndata.Sum(Function(line As FCV) line._transAmount.Float)
                _returndata(_returndata.Count - 1).TransAmount = _returndata(_returndata.Count - 1)._transAmount.Float + _
                                                                 (_budget.TransAmount - _sumTotalTrans)
            End If
            'calculating adjust amount
            Dim _sumTotalAmount As Decimal = _returndata.Sum(Function(line As FCV) line._amount.Float)
            ' The amount adjustment runs even when TransAmount is zero; it reads the Float of each
            ' line's stored amount, after the transaction amount was already adjusted.
            _returndata(_returndata.Count - 1).Amount = _returndata(_returndata.Count - 1)._amount.Float + _
                                                             (_budget.Amount - _sumTotalAmount)

        End If

        '------ Step 3. Generate a running ID
        For _i As Integer = 0 To _returndata.Count - 1
            ' IDs are assigned last, numbered 1 to n in list order, so they follow the milestone
            ' order and not any date sorting.
            _returndata(_i)._id = _i + 1
        Next

        Return _returndata
    End Function

    ''' <summary>
    ''' Create a ScheduleFC for a payment order
    ''' </summary>
    ''' <param name="BudgetId"></param>
    ''' <param name="pOrderRef"></param>
    ''' <returns></returns>
    Public Function SchedulePO(ByVal BudgetId As String, ByVal pOrderRef As String) As List(Of FCV)
        ' Runs the same steps as ScheduleBudget: budget lookup, one line per milestone, remainder
        ' adjustment at 100 percent, then running IDs.
        Dim _budget As BIVInfo = Nothing
        If BIVInfoList.ContainsCode(BudgetId, _budget) = False Then _budget = FCAInfoList.GetBIVInfo(BudgetId)
        '------ Step 1. Get all milestones of this budget using its current effectivedate
        Dim _milestones As List(Of MileStone) = GetMileStones(_budget._effectiveDate.Date.ToSunDate, _budget.Amount)

        '------ Step 2. Calculate cash flow according to defined MSH
        Dim _returndata As New List(Of FCV)
        For Each _milestone As MileStone In _milestones
            Dim _fcv As FCV = FCV.NewForecastValue(_budget.WbsId)
            _returndata.Add(_fcv)
            _fcv.ReferenceNo = _budget.ReferenceNo
            _fcv.ForecastDate = _milestone._date.ToSunDate

            _fcv.ConvCode = _budget.ConvCode
            If _budget.Amount <> 0 Then
                ' Same proportional split as in ScheduleBudget; a zero budget amount leaves
                ' TransAmount untouched.
                _fcv.TransAmount = (_milestone._amount * _budget.TransAmount) _
                        / (_budget.Amount)
            End If
            _fcv.Amount = _milestone._amount
            _fcv.Descriptn = _milestone._desc
            _fcv.ApprNotes = _milestone._notes

            'PBSSTA-1200
            _fcv.AnalB0 = _milestone._analB0
            _fcv.AnalB1 = _milestone._analB1
            _fcv.AnalB2 = _milestone._analB2
            _fcv.AnalB3 = _milestone._analB3
            _fcv.AnalB4 = _milestone._analB4
            _fcv.AnalB5 = _milestone._analB5
            _fcv.AnalB6 = _milestone._analB6
            _fcv.AnalB7 = _milestone._analB7
            _fcv.AnalB8 = _milestone._analB8
            _fcv.AnalB9 = _milestone._analB9


            '------ Depends on config in milestone
            If _milestone._monthOfDueDate Then
                _fcv.Period = _milestone._date.Year.ToString("0000") & _milestone._date.Month.ToString("000")
            Else
                Dim NEperiod As New velvatix.Helper.SmartPeriod(_budget._effectiveDate.Date.ToSunPeriod)
                _fcv.Period = (NEperiod.PeriodSpan(_milestone._periodOffset)).DBValue
            End If
        Next

        '------ Adjust Step 2 for 100% circumstance                                    
        If (MyTotalPercentage() = 100) AndAlso _returndata.Count > 0 Then
            'calculating adjust trans amount 
            If _budget.TransAmount <> 0 Then
                Dim _sumTotalTrans As Decimal = _returndata.Sum(Function(line As FCV) line._transAmount.Float)
                _returndata(_returndata.Count - 1).TransAmount = _returndata(_returndata.Count - 1)._transAmount.Float + _
                                                                 (_budget.TransAmount - _sumTotalTrans)
            End If
            'calculating adjust amount
            Dim _sumTotalAmount As Decimal = _returndata.Sum(Function(line As FCV) line._amount.Float)
            _returndata(_returndata.Count - 1).Amount = _returndata(_returndata.Count - 1)._amount.Float + _
                                                             (_budget.Amount - _sumTotalAmount)

        End If

        '------ Step 3. Generate a running ID
        For _i As Integer = 0 To _returndata.Count - 1
            _returndata(_i)._id = _i + 1
        Next

        Return _returndata
    End Function

    Private Function GetMyMSTs() As MSTInfoList
        ' Fetched by this item's trimmed code on each call; both MyTotalPercentage and
        ' GetMileStones depend on it.
        Return MSTInfoList.GetMSTInfoListByCode(_code)
    End Function

    Public Function MyTotalPercentage() As Decimal
        ' Returns zero when no MST entries exist for the code, which keeps the 100 percent
        ' adjustment in the schedule methods switched off.
        Return GetMyMSTs.Sum(Function(info As MSTInfo) info.Percentage)
    End Function

    Public Function GetMileStones(ByVal pStartDate As String, ByVal pAmount As Decimal) As List(Of MileStone)
        ' Clears the shared MSHInfoList cache, so the next GetMSHInfoList call reloads from the
        ' data context.
        InvalidateCache()
        Dim mcList As New List(Of MileStone)
        For Each info As MSTInfo In GetMyMSTs()
            mcList.Add(info.GetMileStone(pStartDate, pAmount))
        Next
        Return mcList
    End Function


#End Region

#Region " Overriden "

    ''' <summary>
    ''' CSLA uses this value as the object's identity.
    ''' </summary>
    Protected Overrides Function GetIdValue() As Object
        Return _code
    End Function

    Public Function CompareTo(ByVal IDObject As Object) As Integer Implements System.IComparable.CompareTo
        ' Only the argument is trimmed; _code already had its trailing spaces removed at
        ' construction, so " X " matches an item coded "X". The comparison is String.CompareTo,
        ' which is culture-sensitive.
        Dim sampleCode As String = IDObject.ToString
        Dim sTrimLength As String = sampleCode.Trim
        Return _code.CompareTo(sTrimLength)
    End Function

    Public Sub InvalidateCache()
        ' Delegates to the shared list cache, because items keep no cache of their own.
        MSHInfoList.InvalidateCache()
    End Sub

#End Region

#Region " Shared "

    Friend Shared Function GetMSDInfo(ByVal dr As velvatix_RFMSC) As MSHInfo
        ' Used by DataPortal_Fetch to build one item per matching row.
        Return New MSHInfo(dr)
    End Function

    Friend Shared Function EmptyMSDInfo(Optional ByVal pCode As String = "") As MSHInfo
        ' The empty item has only its code set; description and lookup stay String.Empty, which
        ' lets lookups return a non-null result for unknown codes.
        Dim aNew As New MSHInfo
        With aNew
            ._code = pCode
        End With
        Return aNew
    End Function

#End Region

#Region " Construction "

    Private Sub New(ByVal _row As velvatix_RFMSC)
        ' Code is read from the row's key fields, while description and lookup come from its data
        ' fields; the schema of MSH locates each sub-field, and trailing spaces are trimmed.
        _code = BusinessRules.ClassSchema(Of MSH).GetSubData("_code", _row.KEY_FIELDS).TrimEnd
        _description = BusinessRules.ClassSchema(Of MSH).GetSubData("_description", _row.PSM_DATA).TrimEnd
        _lookUp = BusinessRules.ClassSchema(Of MSH).GetSubData("_lookUp", _row.PSM_DATA).TrimEnd
    End Sub

    ''' <summary>
    ''' Only EmptyMSDInfo uses this constructor.
    ''' </summary>
    Private Sub New() ' prevent direct creation
    End Sub
#End Region

End Class
#End Region

#Region " MSHInfoList "
<Serializable()> _
Public Class MSHInfoList
    Inherits Csla.ReadOnlyListBase(Of MSHInfoList, MSHInfo)

#Region " Function Export/Import "
    ''' <summary>
    ''' Returns the number of exported rows, and zero when no code is in range.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, ByVal Code_To As String, ByVal FileName As String) As Integer
        ' this used to export configuration to another velvatix.env
        Dim dt As New DataTable(GetType(MSH).ToString)
        Dim ad As New Csla.Data.ObjectAdapter
        For Each info As MSHInfo In GetMSHInfoList()
            ' Both bounds are inclusive and compared as strings, so "A" to "C" takes "B1" but not
            ' "C1".
            If info.Code >= Code_From AndAlso info.Code <= Code_To Then
                ' ObjectAdapter appends one row per MSH business object, adding columns from its
                ' public properties.
                ad.Fill(dt, MSH.GetBO(info.ToString))
            End If
        Next

        ' These are CSLA status properties and carry no configuration. Any removal failure is
        ' swallowed, and the removals after it in this block do not run.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
            '' ignore all errors
        End Try

        For Each dc As DataColumn In dt.Columns
            ' Attribute mapping makes WriteXml write each row as a single element with one
            ' attribute per column.
            dc.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)
        Return dt.Rows.Count

    End Function

    ''' <summary>
    ''' Get necessary data for the report
    ''' </summary>
    ''' <returns>List of datatable</returns>
    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Forces a fresh fetch so the report reflects the current data rather than the cached
        ' list.
        InvalidateCache()

        Dim _result As List(Of DataTable)
        Dim _list As List(Of MSHInfo) = GetMSHInfoList.ToList

        ' ObjectShredder turns the item properties into columns of a single DataTable, which is
        ' the only table in the returned list.
        Dim _dtb As ObjectShredder(Of MSHInfo) = New ObjectShredder(Of MSHInfo)()
        _result = New List(Of DataTable)
        _result.Add(_dtb.Shred(_list, Nothing, LoadOption.OverwriteChanges))

        Return _result
    End Function
#End Region

#Region " Factory "
    Private Sub New()
        ' Records the context code the list is loaded for; DataPortal_Fetch filters on it and
        ' GetMSHInfoList compares against it.
        _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode   '-----BE
    End Sub
#Region " Factory "
    Public Shared Function GetMSHInfo(ByVal pCode As String) As MSHInfo
        ' name is used to call general functions that checks only tbl and key
        Dim rdInfo As MSHInfo = MSHInfo.EmptyMSDInfo(pCode)
        ContainsCode(pCode, rdInfo)
        Return rdInfo ' might be defauled empty
    End Function

    Public Shared Function GetDescription(ByVal pCode As String) As String
        Return GetMSHInfo(pCode).Description
    End Function

    Public Shared Function GetMSHInfoList() As MSHInfoList

        ' Reloads when nothing is cached or the current context code differs from the one recorded
        ' at the last load; otherwise the shared list is returned as is.
        If _list Is Nothing OrElse _DTB <> velvatix.Helper.Context.velvatixContext.CurrentBECode Then   '---BE
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode   '-----BE
            _list = Csla.DataPortal.Fetch(Of MSHInfoList)(New FilterCriteria)
        End If
        Return _list
    End Function

    Public Shared Sub InvalidateCache()
        ' Only drops the reference; the reload happens lazily on the next GetMSHInfoList call.
        _list = Nothing
    End Sub

    Public Shared Function ContainsCode(ByVal pCode As String, Optional ByRef RetInfo As MSHInfo = Nothing) As Boolean

        Dim lookFor As String = pCode
        Dim emtpryInfo As MSHInfo = MSHInfo.EmptyMSDInfo(lookFor)
        ' Returns the first item whose code matches the trimmed pCode.
        For Each _info As MSHInfo In GetMSHInfoList.Where(Function(info As MSHInfo) info.CompareTo(lookFor) = 0)
            RetInfo = _info
            Return True
        Next
        ' When nothing matches, RetInfo gets the empty item and the function falls through,
        ' returning False.
        RetInfo = emtpryInfo ' set default as empty object
    End Function

    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim aValue As String = CallByName(Target, e.PropertyName, CallType.Get)
        ' Empty values pass the rule, so the property stays optional; only a non-empty unknown
        ' code fails.
        If String.IsNullOrEmpty(aValue) Then
            Return True
        End If

        If ContainsCode(aValue) Then
            Return True
        Else
            ' ====== get return error
            e.Description = String.Format(velvatix.Helper.SatResourceProxy.ResStr("NOSUCHITEM"), _
                           velvatix.Helper.SatResourceProxy.ResStr("MSD"), _
                           aValue)
            ' Before returning False, e.Description is set to the NOSUCHITEM resource text filled
            ' with the MSD label and the offending value.
            Return False
        End If

    End Function

    ''' <summary>
    ''' Shared by all callers within the process; GetMSHInfoList and InvalidateCache are the only
    ''' members that change it.
    ''' </summary>
    Private Shared _list As MSHInfoList
    Private Shared _DTB As String = ""

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class FilterCriteria
        Public Sub New()

        End Sub
    End Class

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' Change events are suspended and the read-only lock is lifted so that Add works during
        ' loading; both are restored after the loop.
        Me.RaiseListChangedEvents = False
        Me.IsReadOnly = False
        Using ctxContext = ContextManager(Of REF_DATADataContext).GetDataContext()

            ' Only rows of the recorded context code and of table type "MSH" are loaded.
            Dim result = From _MSD As velvatix_RFMSC In ctxContext.DataContext.velvatix_RFMSCs _
                                      Where _MSD.VELVATIX_DB = _DTB _
                                      AndAlso _MSD.VELVATIX_TB = "MSH"

            For Each _row As velvatix_RFMSC In result
                Dim _newInfo As MSHInfo = MSHInfo.GetMSDInfo(_row)
                Me.Add(_newInfo)
            Next
        End Using
        ' Locks the list again before events resume, so consumers receive it read-only.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region
#End Region

End Class
#End Region
End Namespace
