' Holds a set of receivables ledger lines for the current database and handles loading, posting,
' locking and export. Shared factory methods build SQL and go through the data portal, which fills
' the list row by row and then adds each line's client name and invoice status. Posting copies the
' dirty lines into a second list, picks an allocation reference if any line's allocation changed,
' numbers split lines, then saves that list. Saving updates existing lines, inserts new ones, and
' gives lines without a journal number a fresh shared number while holding the journal lock. The
' lock helpers clear or report the in-use and allocation flags on ledger rows.
Option Strict On
Imports velvatix.Helper
Imports velvatix.BO.DataAccess


Namespace RE


    <Serializable()> _
    Public Class ARLQList
        Inherits BusinessListBase(Of ARLQList, ARLQ)
        Implements IQueryWorkSheet


        ''' <summary>
        ''' Set to the current database code when the list is constructed; Post refuses to run if
        ''' the session has since moved to another database.
        ''' </summary>
        Public _DTB As String = String.Empty
        Public _LEDGER As String = String.Empty
#Region " Utilities "


#Region " Post Revision "

        Public Function Periods() As List(Of String)
            ' Each period appears once, in the order it first shows up in the list.
            Return (From line As ARLQ In Me Select line.Period).Distinct.ToList()
        End Function

#End Region ' Post Revision 

#End Region

        ''' <summary>
        ''' Only lines whose allocation changed are summed, and both Amount and OtherAmt must total
        ''' zero before posting. For example, +100 and -100 pass, while +100 and -90 stop with the
        ''' totals shown.
        ''' </summary>
        Public Function PostRevision() As Integer

            Dim t = Aggregate line As ARLQ In Me Where line.AllocationChanged() _
                    Into BA = Sum(line.Amount), OTH = Sum(line.OtherAmt)

            If t.BA <> 0 OrElse t.OTH <> 0 Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Total Amount = {0}. Total transaction amount={1}. Allocation is valid if all total = Zero"), t.BA, t.OTH)
            End If


            Return Post()

        End Function

        ''' <summary>
        ''' Posts without the zero-total allocation check.
        ''' </summary>
        Public Function ZPostRevision() As Integer
            Return Post()

        End Function

        ''' <summary>
        ''' Returns the number of dirty lines handed to Save, or 0 when nothing was edited.
        ''' </summary>
        Private Function Post() As Integer

            If _DTB <> Context.velvatixContext.CurrentBECode Then
                ExceptionThower.BusinessRuleStop("Transaction from database {0} can not be posted to databse {1}", _DTB, Context.velvatixContext.CurrentBECode)
            End If
            velvatix.BO.LA.LedgerPosting.CheckTemporaryTable()

            ' The new list's constructor reads the same database code that was just checked, so
            ' its save goes to the same ledger tables.
            Dim newTransactions As New ARLQList()
            For Each line As ARLQ In Me
                If line.IsDirty Then newTransactions.Add(line)

            Next
            If newTransactions.Count = 0 Then Return 0

            ' Only the first qualifying line matters: one allocation reference and the current
            ' period are used for the whole save, and the stored next reference is advanced once.
            For Each Line In newTransactions
                If Not Line.IsDeleted AndAlso Line.AllocationChanged AndAlso Line.Allocation.Trim <> String.Empty Then
                    newTransactions._nextAllocRef = velvatix.BO.LA.LD.GetNextAllocationReference()
                    newTransactions._updateMode = UpdateMode.Allocation
                    newTransactions._allocPeriod = SmartPeriod.CurrentPeriod

                    velvatix.BO.LA.LD.SetNextAllocationReference()

                    Exit For
                End If
            Next

            ' This runs over the whole list, but it changes the same line objects held in
            ' newTransactions, so the new line numbers are saved too.
            FillLineForSplitedTrans(Me, _LEDGER)

            newTransactions.ApplyEdit()
            newTransactions.Save()

            newTransactions.UpdateAuditTrail()

            Return newTransactions.Count

        End Function

        ''' <summary>
        ''' Audit writing is controlled by the ARLQ audit setting; any failure is logged and
        ''' swallowed, so a completed post is never undone by logging.
        ''' </summary>
        Private Sub UpdateAuditTrail()
            Try
                If Not velvatix.BO.PS.AUDInfo.GetAUDInfo().AudARLQ Then Exit Sub

                For Each line As ARLQ In Me
                    ALOG.Log(line, ACT_Update)
                Next
            Catch ex As Exception
                TextLogger.Log(ex)

            End Try
        End Sub

        ''' <summary>
        ''' New lines that already have a journal are grouped by journal number and given line
        ''' numbers counting down from just below the lowest existing split line. For example, if
        ''' journal 12's lowest line above 5000000 is 5000003, its new lines get 5000002, then
        ''' 5000001; with no such line they get 9999999, then 9999998.
        ''' </summary>
        Private Sub FillLineForSplitedTrans(ByVal thelist As IEnumerable(Of ARLQ), ByVal ledger As String)

            Dim LineNo As Integer = 0, oldNo As Integer = 0

            For Each line As ARLQ In From l As ARLQ In thelist Where l.IsNew AndAlso l.JrnalNo > 0 Order By l.JrnalNo
                If line.JrnalNo <> oldNo Then
                    oldNo = line.JrnalNo
                    line._jrnalLine = GetLowestSplitLineOfJrnal(oldNo)
                Else
                    line._jrnalLine = LineNo - 1
                End If
                LineNo = line._jrnalLine
            Next
        End Sub

        ''' <summary>
        ''' Only lines above 5000000 count as split lines. A zero result means the journal has none,
        ''' and 9999999 is used as the starting value.
        ''' </summary>
        Private Shared Function GetLowestSplitLineOfJrnal(ByVal JrnalNo As Integer) As Integer
            Dim val As Integer
            Dim script As String = <script>Select MIN(JRNAL_LINE) FROM velvatix_ARLDG<%= Context.velvatixContext.CurrentBECode %> WHERE JRNAL_NO = <%= JrnalNo %> AND JRNAL_LINE > 5000000 </script>.Value

            val = SQLCommander.GetScalarInteger(script, "")

            If val = 0 Then
                val = 9999999

            Else
                val = val - 1
            End If
            Return val
        End Function

        ''' <summary>
        ''' Doubles single quotes so the value can sit inside a T-SQL string literal; Nothing is
        ''' returned unchanged.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return Nothing
            Return value.Replace("'", "''")
        End Function


        ''' <summary>
        ''' Clears both lock flags and the holder on every row held by the signed-in user, whether
        ''' or not a flag is set.
        ''' </summary>
        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
            Dim tbl As String = String.Format("velvatix_ARLDG{0}", Context.velvatixContext.CurrentBECode)

            Dim script As String = <Script>
UPDATE  <%= tbl %> SET [ALLOC_IN_PROGRESS] = '', [IN_USE_FLAG] = '',   HOLD_OP_ID = '' 
WHERE [HOLD_OP_ID] = '<%= SqlText(Context.velvatixContext.CurrentUserCode) %>'
                   </Script>.Value
            SQLCommander.RunInsertUpdate(script, "", 0)
        End Sub

        ''' <summary>
        ''' Unlike UnlockAll, this takes any user code and only touches rows where at least one of
        ''' the two flags is 'Y'.
        ''' </summary>
        Public Shared Sub UnlockTransForUser(UserID As String)

            Dim tbl As String = String.Format("velvatix_ARLDG{0}", Context.velvatixContext.CurrentBECode)

            Dim script As String = <Script>
        UPDATE  <%= tbl %> SET [ALLOC_IN_PROGRESS] = '',[IN_USE_FLAG] = '',  HOLD_OP_ID = '' 
        WHERE ([HOLD_OP_ID] = '<%= SqlText(UserID) %>') AND ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y')
                          </Script>.Value
            SQLCommander.RunInsertUpdate(script, "", 0)
        End Sub


        ''' <summary>
        ''' Produces one entry per holder, with the user code, the number of rows they hold as the
        ''' lookup text, and the user's name as the description.
        ''' </summary>
        Public Shared Function GetUsersWhoLockingLedger() As List(Of SimpleInfo)
            Dim tbl As String = String.Format("velvatix_ARLDG{0}", Context.velvatixContext.CurrentBECode)

            Dim script As String = <Script>
SELECT     HOLD_OP_ID, COUNT(*) AS LOCKED_TRANS
FROM    <%= tbl %>
WHERE     (IN_USE_FLAG = 'Y') OR (ALLOC_IN_PROGRESS = 'Y')
GROUP BY HOLD_OP_ID
                          </Script>.Value
            Dim locks = SQLCommander.Extract(script, "", 0)
            Dim res As New List(Of SimpleInfo)
            Dim usercode As String
            For Each ldr As DataRow In locks.Rows
                usercode = ldr(0).ToString.Trim
                res.Add(New SimpleInfo() With {._Code = usercode, ._LookUp = ldr(1).ToString, ._Description = velvatix.UsrMan.ODInfoList.GetName(usercode)})
            Next
            Return res
        End Function

#Region " Export "

        ''' <summary>
        ''' Writes one element per line, using each line's own XML row, under a single root, and
        ''' returns the number of lines exported.
        ''' </summary>
        Public Function Export(ByVal ExportFileName As String) As Integer

            Dim xdoc As XDocument = New XDocument(
               New XDeclaration("1.0", Nothing, Nothing),
               Nothing)
            xdoc.Add(<RealEstate_Ledger>
                         <%= From _lq As ARLQ In Me Select _lq.ToXMLRow %>
                     </RealEstate_Ledger>)
            xdoc.Save(ExportFileName, SaveOptions.None)

            Return Count
        End Function

#End Region


#Region " Constructors "

        Private Sub New()


            _DTB = Context.velvatixContext.CurrentBECode()
        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function EmptyARLQList() As ARLQList
            Return New ARLQList()
        End Function

        ''' <summary>
        ''' Returns an empty list, with no query, when the journal does not exist.
        ''' </summary>
        Public Shared Function GetByJrnalNo(ByVal pJrnalNo As Integer) As ARLQList
            If Not ARJ.Exists(CStr(pJrnalNo)) Then Return EmptyARLQList()

            Dim itmQD As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.BuildARLQByJrnalNo(CStr(pJrnalNo))
            Return GetByQD(itmQD)
        End Function

        Public Shared Function GetByProperty(ByVal PropertyId As String) As ARLQList

            Dim itmQD As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.BuildARLQByPropertyID(PropertyId)
            Return GetByQD(itmQD)

        End Function

        Public Shared Function GetByContractID(pContractId As String) As ARLQList

            Dim itmQD As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.BuildARLQByContractID(pContractId)
            Return GetByQD(itmQD)
        End Function
        Public Shared Function GetByClient(ClientId As String) As ARLQList

            Dim itmQD As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.BuildARLQByClient(ClientId)
            Return GetByQD(itmQD)
        End Function

        ''' <summary>
        ''' Sums all amounts for the client at the signed-in user's site only.
        ''' </summary>
        Public Shared Function GetClientBalance(ClientId As String) As Decimal
            Dim script As String = <Script>SELECT SUM(AMOUNT) FROM velvatix_ARLDG<%= Context.velvatixContext.CurrentBECode %> 
                                        WHERE [CLIENT_ID]='<%= SqlText(ClientId) %>' AND [SITE]='<%= SqlText(Context.velvatixContext.MySite) %>'</Script>.Value

            Return SQLCommander.GetScalarDecimal(script, "")
        End Function

        Public Shared Function GetByQD(ByVal _QD As velvatix.BO.SQLBuilder.QD) As ARLQList
            ' SQL is built from a clone of the query definition, not from the one passed in.
            Dim script As String = _QD.Clone.BuildSQL("", "")
            Return GetByScript(script)
        End Function

        Public Shared Function GetByScript(sqlText As String) As ARLQList

            ' The invoice cache is cleared first so that the statuses looked up below come from
            ' fresh data.
            SINVInfoList.InvalidateCache()

            Dim lst = Csla.DataPortal.Fetch(Of ARLQList)(New FilterCriteria(sqlText))

            For Each line In lst
                line._cLientName = velvatix.BO.LA.CLInfoList.GetDescription(line.ClientId)

                ' Lines without a proforma number are marked as having no invoice; the others take
                ' the status of their proforma invoice.
                If String.IsNullOrEmpty(line.ProfInvNo) Then
                    line._status = SaleInvStatus.NoInvoice
                Else
                    line._status = SINVInfoList.GetSINVInfo(line.ProfInvNo).Status
                End If

            Next
            Return lst

        End Function

#End Region
#Region " Data Access "

        <Serializable()> _
        Private Class FilterCriteria
            Public _sqlText As String = String.Empty

            Public Sub New(sqlText As String)
                _sqlText = sqlText
            End Sub
        End Class

        Private Sub DataPortal_Fetch(criteria As FilterCriteria)

            ' List-change events are turned off while rows are added and turned back on after the
            ' connection closes.
            RaiseListChangedEvents = False

            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)

                cn.Open()

                ExecuteFetch(cn, criteria)

            End Using
            RaiseListChangedEvents = True


        End Sub

        Private Sub ExecuteFetch(cn As SqlClient.SqlConnection, criteria As FilterCriteria)

            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()

                cm.CommandText = criteria._sqlText

                Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader())

                    While dr.Read
                        ' The False argument is passed to GetARLQ for every row read in this
                        ' fetch.
                        Dim line = ARLQ.GetARLQ(dr, False)
                        Add(line)
                    End While
                End Using
            End Using
        End Sub


#Region " Insert Update "
        ''' <summary>
        ''' Filled by GetJournalNumber during the save and then copied onto every line that had no
        ''' journal number.
        ''' </summary>
        Private _newJrnalNo As Integer = 0
        Private ReadOnly _allocBalance As New LA.Cummulator
        ''' <summary>
        ''' These three fields are set by Post on the list being saved and read by the lines while
        ''' they are inserted or updated.
        ''' </summary>
        Friend _nextAllocRef As Integer = 0
        Friend _allocPeriod As SmartPeriod = New SmartPeriod()
        Friend _updateMode As UpdateMode = UpdateMode.Revise

        Friend Enum UpdateMode As Integer
            Allocation = 0
            Revise = 1
        End Enum


        Protected Overrides Sub DataPortal_Update()

            RaiseListChangedEvents = False

            Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
                cn.Open()

                ' The deleted list is emptied without writing anything, so removed lines are not
                ' deleted from the ledger by this save.
                DeletedList.Clear()
                ARJLines.StartInsertUpdate(cn, _DTB)
                Dim newTransactions As New List(Of ARLQ)
                For Each line As ARLQ In Me
                    ' Lines flagged 'Y' are marked with the reference that Post reserved. When no
                    ' allocation changed, that reference is still 0.
                    If line.Allocation = "Y" Then line.MarkAsAllocated(_nextAllocRef)
                    If line.IsNew Then
                        ' A negative journal number marks a new line that needs a fresh journal.
                        ' These lines are held back and inserted under the lock below.
                        If line.JrnalNo < 0 Then
                            newTransactions.Add(line)
                        Else
                            line.Insert(cn, Me)
                        End If
                    Else
                        line.Update(cn, Me)
                    End If
                Next
                ' The journal numbering lock is held until the lines are written (see ARJ).
                SyncLock ARJ._jrnalNoLock
                    ' The number is read and written back before any line uses it, so another save
                    ' under the same lock cannot take the same number. Held-back lines are
                    ' numbered 1, 2, 3 and so on in list order.
                    If newTransactions.Count > 0 Then
                        GetJournalNumber(cn)
                        UpdateLastJournalNum(cn)

                        For i As Integer = 0 To newTransactions.Count - 1
                            newTransactions(i)._jrnalNo = _newJrnalNo
                            newTransactions(i)._jrnalLine = i + 1
                            newTransactions(i).Insert(cn, Me)
                        Next
                    End If

                    ARJLines.CommitInsertUpdate(cn, _DTB)
                End SyncLock

            End Using

            RaiseListChangedEvents = True

        End Sub

        Private Sub GetJournalNumber(cn As SqlClient.SqlConnection)

            Dim script, scriptTMP As String

            script = <Script>SELECT [HIGH_JRNAL]  FROM [SALFMSC] WHERE ([D_BASE] = '<%= _DTB %>')AND([A_B]= 'Z')</Script>.Value
            scriptTMP = <Script>SELECT MAX(JRNAL_NO) FROM velvatix_ARLDG<%= _DTB %></Script>.Value
            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                cm.CommandText = script.Trim()
                Dim val = cm.ExecuteScalar()

                cm.CommandText = scriptTMP.Trim()
                Dim valTMP = cm.ExecuteScalar()

                ' Takes the larger of the stored high-water mark and the highest journal number in
                ' the ledger, with a null read as 0, and adds 1. For example, a stored 0000120 and
                ' a ledger maximum of 118 give 121.
                _newJrnalNo = Math.Max(CInt(StrUtilities.DNz(val, CStr(0))), CInt(StrUtilities.DNz(valTMP, CStr(0)))) + 1
            End Using

        End Sub

        ''' <summary>
        ''' Stores the new number as seven zero-padded digits (121 becomes 0000121). It updates the
        ''' database's 'Z' control row, or creates that row with fixed values for the other columns
        ''' when it is missing.
        ''' </summary>
        Private Sub UpdateLastJournalNum(cn As SqlClient.SqlConnection)
            Dim script As String

            script = <script>
IF EXISTS (SELECT [D_BASE] FROM [SALFMSC] WHERE ([D_BASE] = '<%= _DTB %>') AND ([A_B] = 'Z'))
	BEGIN
		UPDATE    SALFMSC
		SET              HIGH_JRNAL = '<%= String.Format("{0:0000000}", _newJrnalNo) %>'
		WHERE     ([D_BASE] =  '<%= _DTB %>') AND ([A_B] = 'Z') 
	END
ELSE
	BEGIN
		INSERT INTO [SALFMSC] 
		([D_BASE], [A_B], [HIGH_JRNAL], [HIGH_CLRDN], [VERSION], [LANG_CODE], [FIRST_ROUGH_JNL])
		VALUES
		('<%= _DTB %>','Z',  '<%= String.Format("{0:0000000}", _newJrnalNo) %>', '00000', '420', '01', '')
	END
</script>.Value

            Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
                cm.CommandText = script.Trim()
                cm.ExecuteNonQuery()
            End Using

        End Sub


#End Region
#End Region

#Region "IQueryWorksheet"

        Public Function CommandOf(shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return Helper.Action.CommandOf(shortcut)
        End Function

        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return ""
        End Function

        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return "ARLQ"
        End Function

        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "AccountReceivableInquiry"
        End Function

        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return {"AmendDetails", "Split", "AmendAllocation", "PostRevision", _
                        "|", "Collect", "Invoice", "Transfer", "|", "Report", "Document"}
        End Function

        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return Me.GetType().ToString
        End Function


        ''' <summary>
        ''' Chooses between posting with the zero-total allocation check and posting without it.
        ''' </summary>
        Public Function PostRevision(Optional zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision

            Return If(zPostOption, ZPostRevision(), PostRevision())


        End Function
#End Region

#Region "PMS_RE_TRF para 3 "


        Public ReadOnly Property AllocBalance() As LA.Cummulator
            Get
                Return _allocBalance
            End Get
        End Property

        ''' <summary>
        ''' Every line ends with Allocation set to 'Y'. A line that was already 'Y' is first set to
        ''' a blank, so it passes through a different value before being set back, and the whole
        ''' list is then posted with the zero-total check.
        ''' </summary>
        Public Function Allocation_Match() As Integer

            For Each line As ARLQ In Me
                If line.Allocation = "Y" Then line.Allocation = " "
                line.Allocation = "Y"
            Next
            Return PostRevision()

        End Function


#End Region 'PMS_RE_TRF para 3

#Region "PMS_22032011.pdf  12.3.3 tab for PMS_Top_Menu_RE_Prop_Info.pdf"

        Public Shared Function GetARJ_ForAllocation(pARJNo As Integer) As ARLQList
            ' A journal number of 0 gives an empty list. Unlike GetByJrnalNo, this does not check
            ' whether the journal exists.
            If pARJNo = 0 Then Return EmptyARLQList()

            Dim itmQD As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.BuildARLQByJrnalNo(CStr(pARJNo))
            Return GetByQD(itmQD)

        End Function

#End Region

        ''' <summary>
        ''' Stamps every line with the proforma number and date, then posts. The post can still stop
        ''' if the changed allocations do not total zero.
        ''' </summary>
        Public Sub PopulateProformaNo(No As String, prof_date As String)
            For Each line As ARLQ In Me
                line.ProfInvNo = No
                line.ProfInvDate = prof_date
            Next
            PostRevision()

        End Sub

        Public Shared Sub UpdateInvoiceRef(ProformaNo As String, InvoiceRef As String, invDate As String)
            Try

                ' The date text is passed through SmartDate so the stored value is in the form
                ' that SmartDate gives for the database.
                Dim dt As New SmartDate(invDate)
                invDate = CStr(dt.DBValue)
                ' Every ledger row in the current database that carries the proforma number gets
                ' the invoice reference and date. Any error is logged and not raised to the
                ' caller.
                Dim script As String = <Script>UPDATE velvatix_ARLDG<%= Context.velvatixContext.CurrentBECode %> SET INVOICE_NO='<%= SqlText(InvoiceRef) %>',INVOICE_DATE='<%= SqlText(invDate) %>' WHERE PROF_INV_NO='<%= SqlText(ProformaNo) %>'</Script>.Value.Trim

                SQLCommander.RunInsertUpdate(script, "", 0)
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try

        End Sub

    End Class

End Namespace
