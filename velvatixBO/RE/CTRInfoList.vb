' Keeps one shared, cached, read-only list of contract summaries for the current business entity
' and site, and answers lookups, validation rules, XML export, report data and payment-plan
' generation from it. GetCTRInfoList rebuilds the cache through the data portal when none exists
' or when the entity code or site differs from the ones it was built for. After a rebuild it marks
' contracts that appear in the ledger. ContainsCode searches that cache and backs the lookup and
' rule methods.
Imports Csla
Imports System.Data
Imports Csla.Data
Imports System.Data.SqlClient
Imports velvatix.Helper
Imports velvatix.Helper.Context
Namespace RE
<Serializable()> _
Public Class CTRInfoList
    Inherits ReadOnlyListBase(Of CTRInfoList, CTRInfo)
    Implements IQueryWorkSheet

    ''' <summary>
    ''' Shared entity code: it is the cache key, and it also supplies the fetch filter and the
    ''' ledger table suffix. The constructor and GetCTRInfoList both overwrite it.
    ''' </summary>
    Private Shared _DTB As String = String.Empty
    Private Shared _list As CTRInfoList
    ''' <summary>
    ''' Site recorded when the list is built; GetCTRInfoList compares it with the current site to
    ''' detect a stale cache.
    ''' </summary>
    Private _SITE As String = String.Empty

    ''' <summary>
    ''' Compares each cached contract's Code as a string, with both bounds included. Each contract
    ''' in range has its full business object loaded as one row, and the method returns the number
    ''' of rows written.
    ''' </summary>
    Public Shared Function TransferOut(ByVal Code_From As String, _
                                       ByVal Code_To As String, _
                                       ByVal FileName As String) As Integer
        Dim dt As New DataTable(GetType(CTR).ToString())
        Dim DA As New ObjectAdapter

        For Each c As CTRInfo In GetCTRInfoList()
            If c.Code < Code_From OrElse c.Code > Code_To Then Continue For
            DA.Fill(dt, CTR.GetBO(c.ToString))
        Next

        ' All removals share one Try, so a missing column stops the removal of the columns after
        ' it.
        Try
            dt.Columns.Remove("IsNew")
            dt.Columns.Remove("IsValid")
            dt.Columns.Remove("IsSavable")
            dt.Columns.Remove("IsDeleted")
            dt.Columns.Remove("IsDirty")
            dt.Columns.Remove("BrokenRulesCollection")
        Catch ex As Exception
        End Try

        ' Attribute mapping makes WriteXml emit each row as one element that carries its values as
        ' attributes.
        For Each column As DataColumn In dt.Columns
            column.ColumnMapping = MappingType.Attribute
        Next

        dt.WriteXml(FileName)

        Return dt.Rows.Count

    End Function

    Public Shared Function GetMyReportDataset() As List(Of DataTable)
        ' Clearing the cache forces a fresh fetch, so the single returned table reflects current
        ' data.
        InvalidateCache()
        Dim lst As List(Of CTRInfo) = GetCTRInfoList.ToList()

        Dim TheShredder As ObjectShredder(Of CTRInfo) = New ObjectShredder(Of CTRInfo)()
        Dim ReportDataTables As New List(Of DataTable)
        ReportDataTables.Add(TheShredder.Shred(lst, Nothing, LoadOption.OverwriteChanges))

        Return ReportDataTables
    End Function

    Private Sub New()
        ' The entity code must be set before the fetch runs, because DataPortal_Fetch filters on
        ' it.
        _DTB = velvatixContext.CurrentBECode
        ' require use of factory methods
        _SITE = velvatixContext.MySite
    End Sub
    ''' <summary>
    ''' A miss returns an empty info rather than Nothing, so callers can read properties such as
    ''' Description directly.
    ''' </summary>
    Public Shared Function GetCTRInfo(ByVal pContractId As String) As CTRInfo
        Dim RetInfo As CTRInfo = CTRInfo.EmptyCTRInfo("")
        ContainsCode(pContractId, RetInfo)
        Return RetInfo
    End Function
    Public Shared Function GetDescription(ByVal pContractId As String) As String
        Dim RetInfo As CTRInfo = GetCTRInfo(pContractId)
        Return RetInfo.Description
    End Function

    Public Shared Function GetCTRInfoList() As CTRInfoList
        ' check the cache timing
        If (_list Is Nothing) OrElse _DTB <> velvatixContext.CurrentBECode OrElse _list._SITE <> velvatixContext.MySite Then
            _DTB = velvatixContext.CurrentBECode
            _list = Csla.DataPortal.Fetch(Of CTRInfoList)(New FilterCriteria())
            ' For example, if the ledger holds only "C1", only the info whose ContractId is
            ' exactly "C1" gets _hasTrans set; the others keep their default.
            Dim withTrans = GetContractsWithTrans()
            For Each info In _list
                If withTrans.Contains(info.ContractId) Then info._hasTrans = True
            Next
        End If
        Return _list
    End Function

    Private Shared Function GetContractsWithTrans() As List(Of String)
        ' The table name is the ledger prefix plus the entity code. The condition drops empty and
        ' null contract ids.
        Dim sql = <Script>SELECT DISTINCT CONTRACT_ID FROM velvatix_ARLDG<%= _DTB %> WHERE CONTRACT_ID > '' </Script>.Value.Trim
        Dim dt = SQLCommander.Extract(sql, "", 0)
        Dim result As New List(Of String)
        For Each row As DataRow In dt.Rows
            ' Nulls become empty strings and ids are trimmed so they match ContractId exactly.
            result.Add(DNz(row(0), String.Empty).Trim)
        Next
        Return result
    End Function

    Public Shared Sub InvalidateCache()
        _list = Nothing
    End Sub

    ''' <summary>
    ''' Returns True on the first cached info whose CompareTo with the id gives 0, and hands that
    ''' info back through the ByRef RetInfo. Otherwise it returns False with an empty info.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal pContractId As String, _
    Optional ByRef RetInfo As CTRInfo = Nothing) As Boolean

        Dim RetunValue As CTRInfo = CTRInfo.EmptyCTRInfo("")

        Dim chk = From info In GetCTRInfoList() _
                  Where info.CompareTo(pContractId) = 0

        For Each info As CTRInfo In chk
            RetInfo = info
            Return True
        Next
        RetInfo = RetunValue
        Return False
    End Function
    ''' <summary>
    ''' Validation rule that reads the named property by late binding. An empty value passes, and an
    ''' unknown code fails with a localized message.
    ''' </summary>
    Public Shared Function ContainsCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim TheCode As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(TheCode) Then Return True
        If ContainsCode(TheCode) Then Return True
        e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CTR"), TheCode)
        Return False
    End Function
    ''' <summary>
    ''' Stricter than ContainsCode: a known contract still fails when Closed or Suspended, and any
    ''' other status passes.
    ''' </summary>
    Public Shared Function ContainsLiveCode(ByVal Target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim info As CTRInfo
        Dim TheCode As String = CallByName(Target, e.PropertyName, CallType.Get)
        If String.IsNullOrEmpty(TheCode) Then Return True
        info = CTRInfo.EmptyCTRInfo("")

        If ContainsCode(TheCode, info) Then
            Dim st As CTRStatus = info.ContrStatus
            If st = CTRStatus.Closed Then
                e.Description = String.Format(SatResourceProxy.ResStr("CLOSED"), SatResourceProxy.ResStr("CTR"), TheCode) : Return False
            ElseIf st = CTRStatus.Suspended Then
                e.Description = String.Format(SatResourceProxy.ResStr("SUSPENDED"), SatResourceProxy.ResStr("CTR"), TheCode) : Return False
            End If
        Else
            e.Description = String.Format(SatResourceProxy.ResStr("NOSUCHITEM"), SatResourceProxy.ResStr("CTR"), TheCode)
            Return False
        End If
        Return True
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)

        ' List-change events are silenced and read-only is lifted while rows are added; both are
        ' restored at the end.
        Me.RaiseListChangedEvents = False
        IsReadOnly = False

        Using ctx = ContextManager(Of REDataContext).GetDataContext()
            ' Rows are filtered by entity code and site, then kept only when CanAccess approves
            ' the row's Dag.
            Dim result = From lst In ctx.DataContext.velvatix_CONTRACTs Where lst.DTB = _DTB AndAlso lst.SITE = _SITE
            For Each contract In result
                Dim info As CTRInfo = CTRInfo.GetCTRInfo(contract)
                If velvatix.UsrMan.DAG.CanAccess(info.Dag) Then Me.Add(info)
            Next
        End Using

        IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub
    Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
        Return String.Empty
    End Function
    Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
        Return String.Empty
    End Function
    Public Function IconName() As String Implements IQueryWorkSheet.IconName
        Return "CTR"
    End Function
    Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
        Return "ContractList"
    End Function
    Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
        Dim cmdArray As String() = {"Examine", "|", "Release", "Issue", "|", "PreviewPlan", "PaymentPlan", "|", "Document"}
        Return cmdArray
    End Function
    Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
        Return Me.GetType.ToClassSchemaName
    End Function
    Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
        Return 0
    End Function
    Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
    End Sub

    <Serializable()> _
    Private Class FilterCriteria

    End Class

    ''' <summary>
    ''' Merges the plans of all given contracts. The first successful plan becomes the base, and
    ''' later plans' lines are inserted into it. A failing contract adds to the error text without
    ''' stopping the loop.
    ''' </summary>
    Public Shared Function CreatePaymentPlan(ByVal pContracts As IEnumerable(Of String)) As DataTable
        Dim Errors As String = String.Empty
        Dim plan As ARJ = Nothing
        For Each contractId As String In pContracts
            Velvatix.Helper.TextLogger.Log("Generate payment plan for contract {0}", contractId)
            Dim info = GetCTRInfo(contractId)
            Try
                Dim a = info.CreatePaymentPlan
                If plan Is Nothing Then
                    plan = a
                Else
                    For Each line In a.Lines
                        plan.Lines.InsertExistedLine(line)
                    Next
                End If
            Catch ex As Exception
                ' The message fills slot {2} and the newline fills slot {1}, so each error ends
                ' with a line break.
                Errors &= String.Format(SatResourceProxy.ResStr("Can not process contract#{0}: {2}{1}"), info.ContractId, Environment.NewLine, ex.Message)
            End Try
        Next

        If Not String.IsNullOrEmpty(Errors) Then Velvatix.Helper.TextLogger.Log("{0}", Errors)

        ' If no contract produced a plan, a new plan is used so an empty table is still returned.
        If plan Is Nothing Then plan = ARJ.NewARJ("SYSTM")

        Return List2Table.CreateTable(plan.Lines, "")

    End Function
End Class
End Namespace
