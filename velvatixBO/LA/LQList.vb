' Loads ledger transaction lines through a query built from a QD, fills in analysis descriptions
' and lock flags, and posts edited lines back to the ledger table. The shared factories build the
' SQL, DataPortal.Fetch runs DataPortal_Fetch to read the rows into LQ items, and
' DecorateAnalysisDescription adds the descriptions. PostRevision checks that accounts balance,
' then Post copies the dirty lines into a fresh list, validates them and saves it, which runs
' DataPortal_Update. DataPortal_Update gives new lines with a negative journal number a fresh
' journal number, read from and written back to SALFMSC. The class also clears lock columns,
' exports XML, keeps a grand total line and implements IQueryWorkSheet.
Imports Csla
Imports velvatix.Helper
Imports velvatix.BO.DataAccess
Imports velvatix.BO.SQLBuilder
Imports FlexCel.Core
Namespace LA

    ''' <summary>PHLQ (LEDGER TRANSACTION LOG) LEDGER INQUIRY BUSINES OBJECT LQList</summary>
	<Serializable()> _
	Public Class LQList
		Inherits BusinessListBase(Of LQList, LQ)
		Implements IQueryWorkSheet

#Region " General " '######################################## General ########################################

		''' <summary>
		''' Post sets this on the list it saves to the negated value from
		''' LD.GetNextAllocationReference, so 123 becomes -123; it stays 0 when no line needs a new
		''' allocation.
		''' </summary>
		Friend _nextAllocRef As Integer = 0
		Friend _allocPeriod As New SmartPeriod
		''' <summary>
		''' Stays Revise unless Post finds a line whose allocation changed, in which case the saved
		''' list switches to Allocation.
		''' </summary>
		Friend _updateMode As UpdateMode = UpdateMode.Revise
		Private _allocBalance As New Cummulator
		''' <summary>
		''' The constructor captures _DTB and _LEDGER from the context, Post refuses to run if the
		''' context has changed since, and DataPortal_Update uses them to pick the SALFMSC row;
		''' GetBudgetByQD overwrites _LEDGER with the budget code.
		''' </summary>
		Public _DTB As String = String.Empty
		Public _LEDGER As String = String.Empty

		''' <summary>
		''' LDInfo's flag decides between today's date turned into a period by ToSunPeriod and the
		''' current period's DB value; Post passes the result to a new SmartPeriod.
		''' </summary>
		Private Function GetAllocationPeriod() As String
			If (LDInfo.GetLDInfo.UseSystemDateAsAllocPeriod) Then
				Return CInt(Date.Today.ToSunPeriod)
			Else
				Return SmartPeriod.CurrentPeriod.DBValue
			End If
		End Function

		Public ReadOnly Property AllocBalance() As Cummulator
			Get
				Return _allocBalance
			End Get
		End Property
		''' <summary>
		'''  Posting all changed lines as typically revision (some or all lines without changing the allocation code, value or percentage <.> allocation balanced by BA)
		''' </summary>
		''' <returns>number of lines be posted</returns>
		''' <remarks>
		''' </remarks>
		Public Function PostRevision() As Integer
			' Nothing is checked or posted unless the allocation balance reports isBalanceByBA.
			If Not _allocBalance.isBalanceByBA Then ExceptionThower.BusinessRuleStop("CANNOT_POST_REVISION")
			' If any line is marked _matchBase, an unbalanced OtherAmt no longer stops the
			' posting; only Amount is still enforced.
			Dim MatchBase As Boolean = (From line As LQ In Me Where line._matchBase).Count > 0
			' Groups the dirty, allocation-changed lines of accounts whose type is not "M" by
			' account code, and each group must net to zero. For example, +50 and -50 on one
			' account pass, while +50 and -40 stop the posting.
			For Each t In (From line As LQ In Me Where line.GetAccntInfo.AccntType <> "M" AndAlso line.IsDirty AndAlso line.AllocationChanged _
						   Group By line.AccntCode Into gr = Group, AMT = Sum(line.Amount), OTH = Sum(line.OtherAmt))
				If t.AMT <> 0 Then
					ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Total Debit and Credit of Account {0} is not balance"), t.AccntCode)
				ElseIf t.OTH <> 0 Then
					If Not MatchBase Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Total Debit OtherAmount and Credit Other Amount of account {0} is not balance"), t.AccntCode)
				End If
			Next
			Return Post()
		End Function
		''' <summary>
		''' ZZZ post
		''' </summary>
		''' <returns>number of lines be posted</returns>
		''' <remarks>
		''' </remarks>
		Public Function ZPostRevision() As Integer
			' Skips the balance checks of PostRevision; Post then runs the reverse reprocessing
			' path after saving.
			Return Post(True)
		End Function
		Private Function Post(Optional ByVal ZOption As Boolean = False) As Integer

			' Lines loaded under one BE code or ledger cannot be saved after the context has
			' switched to another.
			If _DTB <> Context.velvatixContext.CurrentBECode Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Transaction from database {0} can not be posted to database {1}"), _DTB, Context.velvatixContext.CurrentBECode)
			If _LEDGER <> Context.velvatixContext.CurrentLDG Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Transaction from ledger {0} can not be posted to ledger {1}"), _LEDGER, Context.velvatixContext.CurrentLDG)

			LedgerPosting.CheckTemporaryTable()

			'# Get the changed line
			Dim objList As New LQList
			' Only dirty lines go into the new list, and that list takes its own _DTB and _LEDGER
			' from the current context through the constructor.
			For Each objLine As LQ In Me
				If objLine.IsDirty Then objList.Add(objLine)
			Next
			' With nothing changed, nothing is logged, saved or reprocessed.
			If objList.Count = 0 Then Return 0
			'# Post the changed lines
			Dim nextAllocReferece As Integer = 0
			Dim smPeriod As New SmartPeriod(GetAllocationPeriod)
			' At most one reference is taken per posting. The first line that is not deleted, has
			' a changed allocation and has a non-blank allocation triggers it, and Exit For keeps
			' the remaining lines from taking another.
			For Each objLine As LQ In objList
				If Not objLine.IsDeleted AndAlso objLine.AllocationChanged AndAlso objLine.Allocation.Trim <> String.Empty Then
					nextAllocReferece = LD.GetNextAllocationReference() : LD.SetNextAllocationReference()
					objList._nextAllocRef = (-1) * nextAllocReferece : objList._updateMode = UpdateMode.Allocation : objList._allocPeriod = smPeriod
					Exit For
				End If
			Next
			' Works on this list, not the copy, so new lines with positive journal numbers get
			' split line numbers before validation.
			FillLineForSplitedTrans(Me, _LEDGER)


			' Gathers the broken rules of every invalid line into one message, one "Invalid line
			' n:..." entry per line, and stops with it.
			If Not objList.IsValid Then
				Dim sMsg As String = String.Empty
				For Each objLine As LQ In objList
					If Not objLine.IsValid Then
						sMsg &= String.Format("Invalid line {0}:{1}{2}", objLine.JrnalLine, objLine.BrokenRulesCollection.ToString(), Environment.NewLine)
					End If
				Next
				ExceptionThower.BusinessRuleStop(sMsg)
			End If
			ALOG.Log("LQ", String.Format("{0}-{1}", _DTB, _LEDGER), String.Format("Posting revision of '{0}' ledger transactions", objList.Count), "PostRevision")
			' Save runs DataPortal_Update, where deletes, updates, inserts and journal numbering
			' take place.
			objList.ApplyEdit()
			objList.Save()
			' With the Z option the reverse reprocessing is called even when no reference was
			' taken (value 0); otherwise reprocessing runs only when a reference was taken.
			If ZOption Then
				ALOG.Log("LQ", String.Format("{0}-{1}", _DTB, _LEDGER), String.Format("Z Posting may make allocation of {0} not balance", nextAllocReferece), "PostRevision")
				GP.ReProcessingAllocation_ReverseAllocaRef(nextAllocReferece)
			ElseIf nextAllocReferece <> 0 Then
				GP.ReProcessingAllocation(nextAllocReferece)
			End If
			ClearUnusedESR(objList)
			objList.UpdateAuditTrail()

			' The count is of dirty lines copied, including any line skipped as a total line
			' during the update.
			Return objList.Count
		End Function
		''' <summary>
		''' Distinct journal numbers ensure ESR.ClearESRForJournal is called once per journal,
		''' however many lines it has.
		''' </summary>
		Private Sub ClearUnusedESR(ByVal thelist As LQList)
			Dim jNoList = (From line In thelist Select line.JrnalNo).Distinct.ToList
			For Each jNo As Integer In jNoList
				ESR.ClearESRForJournal(jNo)
			Next
		End Sub
		''' <summary>
		''' Returns at once when the PS.AUDInfo AudLq flag is off. Any exception is written to
		''' TextLogger and swallowed, so an audit failure never makes the finished posting throw.
		''' </summary>
		Private Sub UpdateAuditTrail()

			Try
				If Not PS.AUDInfo.GetAUDInfo.AudLq Then Exit Sub

				For Each item As LQ In Me
					ALOG.Log(item, "Update")
				Next
			Catch ex As Exception
				TextLogger.Log(ex)
			End Try

		End Sub
		''' <summary>
		''' New lines with positive journal numbers are taken in journal order. The first line of
		''' each journal gets one below the lowest existing split line, and each following line of
		''' that journal counts down by one. For example, with a lowest split of 5000010 for journal
		''' 42, its new lines become 5000009, 5000008 and 5000007.
		''' </summary>
		Private Sub FillLineForSplitedTrans(ByVal thelist As IEnumerable(Of LQ), ByVal ledger As String)
			Dim lnNo As Integer = 0
			Dim lastJrnalNbr As Integer = 0
			For Each item As LQ In (From line In thelist Where line.IsNew AndAlso line.JrnalNo > 0 Order By line.JrnalNo)
				If item.JrnalNo <> lastJrnalNbr Then
					lastJrnalNbr = item.JrnalNo
					item._jrnalLine = GetLowestSplitLineOfJrnal(lastJrnalNbr, ledger)
				Else
					item._jrnalLine = lnNo - 1
				End If
				lnNo = item._jrnalLine
			Next
		End Sub
		''' <summary>
		''' Reads the smallest line above 5000000 from the table named from the ledger code (with
		''' "A" replaced by "L") and the current BE code. A result of 0 counts as no split line and
		''' gives 9999999; otherwise the value is reduced by one, so 5000010 gives 5000009.
		''' </summary>
		Private Shared Function GetLowestSplitLineOfJrnal(ByVal JrnalNo As Integer, ByVal ledger As String) As Integer
			Dim sql = <script>Select MIN(JRNAL_LINE) FROM SA<%= ledger.Replace("A", "L") %>FLDG<%= Context.velvatixContext.CurrentBECode %> WHERE JRNAL_NO = <%= JrnalNo %> AND JRNAL_LINE > 5000000 </script>.Value()
			Dim lowestLn = SQLCommander.GetScalarInteger(sql)
			If lowestLn = 0 Then lowestLn = 9999999 Else lowestLn -= 1
			Return lowestLn
		End Function

		''' <summary>
		''' Clears all three lock columns on every row held by the current user, whatever the flag
		''' values; single quotes in the user code are doubled.
		''' </summary>
		Public Sub UnlockAll()
			Dim tableName As String = "SA" & Context.velvatixContext.CurrentLDG.Replace("A", "L") & "FLDG" & Context.velvatixContext.CurrentBECode
			Dim sql = <Script>
UPDATE  <%= tableName %> SET [ALLOC_IN_PROGRESS] = '', [IN_USE_FLAG] = '',   HOLD_OP_ID = '' 
WHERE [HOLD_OP_ID] = '<%= Replace(Context.velvatixContext.CurrentUserCode, "'", "''") %>'
                   </Script>.Value
			SQLCommander.RunInsertUpdate(sql)
		End Sub
		''' <summary>
		''' Unlike UnlockAll, this clears only rows where either flag is 'Y', and it works for any
		''' user id passed in.
		''' </summary>
		Public Shared Sub UnlockTransForUser(ByVal UserID As String)
			Dim tableName As String = "SA" & Context.velvatixContext.CurrentLDG.Replace("A", "L") & "FLDG" & Context.velvatixContext.CurrentBECode
			Dim sql = <Script>
        UPDATE  <%= tableName %> SET [ALLOC_IN_PROGRESS] = '',[IN_USE_FLAG] = '',  HOLD_OP_ID = '' 
        WHERE ([HOLD_OP_ID] = '<%= Replace(UserID, "'", "''") %>') AND ([ALLOC_IN_PROGRESS] = 'Y' OR [IN_USE_FLAG] = 'Y')
                          </Script>.Value
			SQLCommander.RunInsertUpdate(sql)
		End Sub
		''' <summary>
		''' Returns one entry per holding operator: the trimmed id as _Code, the locked-row count as
		''' text in _LookUp, and the name from UsrMan as _Description.
		''' </summary>
		Public Shared Function GetUsersWhoLockingLedger() As List(Of SimpleInfo)
			Dim tableName As String = "SA" & Context.velvatixContext.CurrentLDG.Replace("A", "L") & "FLDG" & Context.velvatixContext.CurrentBECode
			Dim sql = <Script>
SELECT     HOLD_OP_ID, COUNT(*) AS LOCKED_TRANS
FROM    <%= tableName %>
WHERE     (IN_USE_FLAG = 'Y') OR (ALLOC_IN_PROGRESS = 'Y')
GROUP BY HOLD_OP_ID
                          </Script>.Value
			Dim dt As DataTable = SQLCommander.Extract(sql)
			Dim ret As New List(Of SimpleInfo)
			For Each dr As DataRow In dt.Rows
				Dim holdByUser As String = dr(0).ToString.Trim
				ret.Add(New SimpleInfo() With {._Code = holdByUser _
											 , ._LookUp = dr(1).ToString _
											 , ._Description = UsrMan.ODInfoList.GetName(holdByUser)})
			Next
			Return ret
		End Function
		''' <summary>
		''' Each line's ToXMLRow output goes under one root element in JrnalLine order. The returned
		''' Count includes a total line if AddTotalLine has added one.
		''' </summary>
		Public Function Export(ByVal ExportFileName As String) As Integer

			Dim doc As New XDocument(New XDeclaration("1.0", Nothing, Nothing))

			doc.Add(New XElement("Lanletec_Ledger", From _lq In Me Order By _lq.JrnalLine Select _lq.ToXMLRow))

			doc.Save(ExportFileName)

			Return Count

		End Function

#End Region ' General

#Region " Property And Construtor Object SQL " '################################# Property And Construtor Object SQL ############################

#Region " Construction " '===================================== Construction ===========================

		''' <summary>
		''' Every list, including those made by the data portal, takes the BE code and ledger
		''' current at creation.
		''' </summary>
		Private Sub New()
			_DTB = Context.velvatixContext.CurrentBECode
			_LEDGER = Context.velvatixContext.CurrentLDG
		End Sub ' Default
		Public Shared Function EmptyLQList() As LQList
			Return New LQList
		End Function
		''' <summary>
		''' The factories return an empty list without querying when the key is null or empty.
		''' </summary>
		Public Shared Function GetByJournalNo(ByVal JournalNo As String) As LQList
			If String.IsNullOrEmpty(JournalNo) Then
				Return EmptyLQList()
			Else
				Return GetByQD(QDFactory.BuildLQByJrnalNo(JournalNo))
			End If
		End Function
		Public Shared Function GetByTreference(ByVal Treference As String) As LQList
			If String.IsNullOrEmpty(Treference) Then
				Return EmptyLQList()
			Else
				Return GetByQD(QDFactory.BuildLQByTReference(Treference))
			End If
		End Function
		''' <summary>
		''' The optional dictionary is applied by GetByQD as extra filters on top of the account
		''' query.
		''' </summary>
		Public Shared Function GetByAccount(ByVal AccntCode As String, Optional ByVal dic As Dictionary(Of String, String) = Nothing) As LQList
			If String.IsNullOrEmpty(AccntCode) Then
				Return EmptyLQList()
			Else
				Return GetByQD(QDFactory.BuildLQByAccount(AccntCode), dic)
			End If
		End Function
		Public Shared Function GetByAsset(ByVal AssetCode As String) As LQList
			If String.IsNullOrEmpty(AssetCode) Then
				Return EmptyLQList()
			Else
				Return GetByQD(QDFactory.BuildLQByAsset(AssetCode))
			End If
		End Function
		Public Shared Function GetBudgetLQByAsset(ByVal AssetCode As String, ByVal Budgetcode As String) As LQList
			If String.IsNullOrEmpty(AssetCode) Then
				Return EmptyLQList()
			Else
				Return GetBudgetByQD(QDFactory.BuildLQByAsset(AssetCode), Budgetcode)
			End If
		End Function
		''' <summary>
		''' Clears the caller's selected columns so MakeUp_LedgerQuery sets them, which changes the
		''' QD passed in; the built SQL text then goes to the fetch.
		''' </summary>
		Public Shared Function GetByQD(ByVal _QD As QD, Optional ByVal dic As Dictionary(Of String, String) = Nothing) As LQList
			_QD.Selected.Clear()
			QDFactory.MakeUp_LedgerQuery(_QD)
			_QD.AddFilterDictionary(dic)
			Dim sqlQuery As String = _QD.BuildSQL

			Dim ret = DataPortal.Fetch(Of LQList)(New FilterCriteria(sqlQuery))
			DecorateAnalysisDescription(ret)
			Return ret
		End Function
		''' <summary>
		''' Descriptions are filled only when InfoListSize is not positive or the list is no larger
		''' than it. With a size of 500, a list of 600 lines gets none. Codes missing from a
		''' dictionary leave that description as it was.
		''' </summary>
		Private Shared Sub DecorateAnalysisDescription(ByVal ret As LQList)
			If ret Is Nothing OrElse ret.Count = 0 Then Exit Sub
			Dim size As Integer = spcExtensions.InfoListSize
			If size <= 0 OrElse ret.Count <= size Then
				Dim AnalT0Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT0")
				Dim AnalT1Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT1")
				Dim AnalT2Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT2")
				Dim AnalT3Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT3")
				Dim AnalT4Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT4")
				Dim AnalT5Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT5")
				Dim AnalT6Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT6")
				Dim AnalT7Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT7")
				Dim AnalT8Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT8")
				Dim AnalT9Dic = LinkSources.DetectInfoDictionaryBySourceCode("AnalT9")
				For Each _lq As LQ In ret
					If AnalT0Dic.ContainsKey(_lq.AnalT0) Then _lq._analDescT0 = AnalT0Dic.Item(_lq.AnalT0)
					If AnalT1Dic.ContainsKey(_lq.AnalT1) Then _lq._analDescT1 = AnalT1Dic.Item(_lq.AnalT1)
					If AnalT2Dic.ContainsKey(_lq.AnalT2) Then _lq._analDescT2 = AnalT2Dic.Item(_lq.AnalT2)
					If AnalT3Dic.ContainsKey(_lq.AnalT3) Then _lq._analDescT3 = AnalT3Dic.Item(_lq.AnalT3)
					If AnalT4Dic.ContainsKey(_lq.AnalT4) Then _lq._analDescT4 = AnalT4Dic.Item(_lq.AnalT4)
					If AnalT5Dic.ContainsKey(_lq.AnalT5) Then _lq._analDescT5 = AnalT5Dic.Item(_lq.AnalT5)
					If AnalT6Dic.ContainsKey(_lq.AnalT6) Then _lq._analDescT6 = AnalT6Dic.Item(_lq.AnalT6)
					If AnalT7Dic.ContainsKey(_lq.AnalT7) Then _lq._analDescT7 = AnalT7Dic.Item(_lq.AnalT7)
					If AnalT8Dic.ContainsKey(_lq.AnalT8) Then _lq._analDescT8 = AnalT8Dic.Item(_lq.AnalT8)
					If AnalT9Dic.ContainsKey(_lq.AnalT9) Then _lq._analDescT9 = AnalT9Dic.Item(_lq.AnalT9)
				Next
			End If
		End Sub
		''' <summary>
		''' A null or empty dictionary yields an empty list rather than an unfiltered query.
		''' </summary>
		Public Shared Function GetByDic(ByVal _dic As Dictionary(Of String, String)) As LQList
			If _dic Is Nothing OrElse _dic.Count = 0 Then Return EmptyLQList()
			Return GetByQD(QDFactory.BuildLQByDic(_dic))
		End Function
		''' <summary>
		''' The SQL is built for the current BE code and the budget code, and _LEDGER is set to the
		''' budget code, so Post's ledger check compares against that.
		''' </summary>
		Public Shared Function GetBudgetByQD(ByVal _QD As QD, ByVal BudgetCode As String) As LQList
			_QD.Selected.Clear()
			QDFactory.MakeUp_LedgerQuery(_QD)
			Dim sqlQuery As String = _QD.BuildSQL(Context.velvatixContext.CurrentBECode, BudgetCode)

			Dim ret = DataPortal.Fetch(Of LQList)(New FilterCriteria(sqlQuery))
			ret._LEDGER = BudgetCode
			DecorateAnalysisDescription(ret)
			Return ret

		End Function

#End Region ' Construction

#Region " EditAccess " '-----------------------------------EditAccess---------------------------------

		''' <summary>
		''' Sorting by account means account info is fetched once per run of equal codes. A line
		''' whose account info has an empty description is marked as having no account access.
		''' </summary>
		Public Sub EnableDAG()
			Dim ai As CAInfo = CAInfo.EmptyCAInfo
			For Each line As LQ In From _ln As LQ In Me Order By _ln.AccntCode
				If ai.AccntCode <> line.AccntCode Then ai = line.GetAccntInfo
				If ai.Description = String.Empty Then line._noAccountAccess = True
			Next
		End Sub

		''' <summary>
		''' List-change events stay off while rows are added, and one connection serves both the
		''' fetch and the lock lookup.
		''' </summary>
		Private Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
			RaiseListChangedEvents = False
			Using cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(Database.LanletecConnection)
				cn.Open()
				ExecuteFetch(cn, criteria)
				PopulateAccountLockingStatus(cn)
			End Using
			RaiseListChangedEvents = True
		End Sub
		''' <summary>
		''' Accounts with ALLOC_PROG 'Y' for the current BE code are read, trimmed and matched
		''' exactly against each line's AccntCode.
		''' </summary>
		Private Sub PopulateAccountLockingStatus(ByVal cn As SqlClient.SqlConnection)
			Dim lockedAccounts As New List(Of String)
			Dim sql = <Script>
                SELECT [ACCNT_CODE] FROM SSRFACC WHERE [SUN_DB] = @SunDb AND [ALLOC_PROG] = 'Y' 
                          </Script>.Value()

			Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
				cmd.CommandText = sql.Trim
				cmd.Parameters.AddWithValue("@SunDb", If(Context.velvatixContext.CurrentBECode, String.Empty))
				Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
					While dr.Read
						lockedAccounts.Add(dr.GetString("ACCNT_CODE").Trim)
					End While
				End Using
			End Using
			For Each line As LQ In Me
				If lockedAccounts.Contains(line.AccntCode) Then line._accountIsLocked = True
			Next
		End Sub

		''' <summary>
		''' The criteria's SQL text runs as is, and each row becomes an LQ via LQ.GetLQ in reader
		''' order.
		''' </summary>
		Private Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, ByVal criteria As FilterCriteria)
			Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
				cmd.CommandText = criteria._sqlText
				Using dr As New Csla.Data.SafeDataReader(cmd.ExecuteReader)
					While dr.Read
						Dim newLQ As LQ = LQ.GetLQ(dr)
						Add(newLQ)
					End While
				End Using
			End Using
		End Sub

		''' <summary>
		''' Deleted lines are removed first and DeletedList is cleared. Existing lines are then
		''' updated, and new lines with a journal number of zero or more are inserted. New lines
		''' with a negative journal number are held back to receive a fresh number together. Total
		''' lines are skipped throughout, and CommitInsertUpdate runs last on the same connection.
		''' </summary>
		Protected Overrides Sub DataPortal_Update()
			RaiseListChangedEvents = False
			Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
				cn.Open()
				For Each _lq As LQ In DeletedList
					_lq.DeleteSelf(cn)
				Next
				DeletedList.Clear()
				Dim sPostedLines As New List(Of LQ)
				For Each _lq As LQ In Me
					If _lq._isTotalLine Then Continue For
					If _lq.IsNew Then
						If _lq.JrnalNo < 0 Then
							'post revision
							sPostedLines.Add(_lq)
						Else
							_lq.Insert(cn, Me)
						End If
					Else
						_lq.Update(cn, Me)
					End If
				Next

				If sPostedLines.Count > 0 Then
					' Reading the highest number and writing it back happen together inside the
					' lock.
					SyncLock _locObj
						GetJournalNumber(cn)
						UpdateLastJournalNum(cn)
					End SyncLock
					For lnNo As Integer = 0 To sPostedLines.Count - 1
						sPostedLines(lnNo).JrnalNo = _newJrnalNo
						sPostedLines(lnNo).JrnalLine = lnNo + 1
						sPostedLines(lnNo).Insert(cn, Me)
					Next
				End If

				LedgerPosting.CommitInsertUpdate(_DTB, _LEDGER, cn)

			End Using
			RaiseListChangedEvents = True
		End Sub


#End Region ' EditAccess

#End Region ' Object SQL

#Region "      Post Revision Modes       "
		Friend Enum UpdateMode
			Allocation
			Revise
		End Enum
#End Region

#Region " Result structure Object Fetch " '################################# Result structure Object Fetch ####################
		''' <summary>
		''' Carries the raw SQL text through the data portal to DataPortal_Fetch, so it must be
		''' serializable.
		''' </summary>
		<Serializable()> _
		Private Class FilterCriteria
			Public _sqlText As String = String.Empty

			Public Sub New(ByVal sqlText As String)
				_sqlText = sqlText
			End Sub

		End Class


#End Region ' Result structure Object Fetch

#Region " Journal Number Generation "

		''' <summary>
		''' Set by GetJournalNumber, then written back by UpdateLastJournalNum and stamped onto
		''' lines by DataPortal_Update.
		''' </summary>
		Private _newJrnalNo As Integer = 0
		Private _locObj As New Object

		''' <summary>
		''' A missing or null HIGH_JRNAL counts as 0 through DNz, so the first journal number is 1.
		''' </summary>
		Private Sub GetJournalNumber(ByVal cn As SqlClient.SqlConnection)

			Dim sql = <Script>
						  SELECT [HIGH_JRNAL]  FROM [SALFMSC] WHERE ([D_BASE] = @DBase)AND([A_B]= @AB)
                          </Script>.Value()

			Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
				cmd.CommandText = sql.Trim
				cmd.Parameters.AddWithValue("@DBase", If(_DTB, String.Empty))
				cmd.Parameters.AddWithValue("@AB", If(_LEDGER, String.Empty))
				Dim ob As Object = cmd.ExecuteScalar
				_newJrnalNo = CInt(StrUtilities.DNz(ob, 0)) + 1
			End Using

		End Sub			' Call from Data Portal Update Method
		''' <summary>
		''' Stores the number as seven zero-padded digits (121 becomes "0000121"), inserting the
		''' SALFMSC row with fixed defaults when none exists for this BE code and ledger.
		''' </summary>
		Private Sub UpdateLastJournalNum(ByVal cn As SqlClient.SqlConnection)
			Dim sql = <Script>
IF EXISTS (SELECT [D_BASE] FROM [SALFMSC] WHERE ([D_BASE] = @DBase) AND ([A_B] = @AB))
	BEGIN
		UPDATE    SALFMSC
		SET              HIGH_JRNAL = '<%= String.Format("{0:0000000}", _newJrnalNo) %>'
		WHERE     ([D_BASE] =  @DBase) AND ([A_B] = @AB) 
	END
ELSE
	BEGIN
		INSERT INTO [SALFMSC] 
		([D_BASE], [A_B], [HIGH_JRNAL], [HIGH_CLRDN], [VERSION], [LANG_CODE], [FIRST_ROUGH_JNL])
		VALUES
		(@DBase,@AB,  '<%= String.Format("{0:0000000}", _newJrnalNo) %>', '00000', '420', '01', '')
	END
</Script>.Value()
			Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand
				cmd.CommandText = sql.Trim
				cmd.Parameters.AddWithValue("@DBase", If(_DTB, String.Empty))
				cmd.Parameters.AddWithValue("@AB", If(_LEDGER, String.Empty))
				cmd.ExecuteNonQuery()
			End Using
		End Sub         ' Call from Data Portal update Method

#End Region

#Region " IQueryWorkSheet "
		Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
			Return velvatix.Helper.Action.CommandOf(shortcut)
		End Function
		Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
			Return ""
		End Function
		Public Function IconName() As String Implements IQueryWorkSheet.IconName
			Return "LQ"
		End Function
		Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
			Return "LedgerInquiry"
		End Function
		Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands

			Return New String() {"AmendDetails", "Split", "AmendAllocation", "PostRevision", "|", "Document", "|", "GeneratePayment", "GenerateDebit"}
		End Function
		Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
			Return Me.GetType.ToString()
		End Function
		''' <summary>
		''' True routes to ZPostRevision and false to the checked PostRevision; the Integer count is
		''' returned boxed.
		''' </summary>
		Public Function PostRevision(Optional ByVal zPostOption As Boolean = False) As Object Implements IQueryWorkSheet.PostRevision
			If zPostOption Then Return Me.ZPostRevision Else Return Me.PostRevision
		End Function

#End Region

#Region "   Grand Total Line Code   "
		''' <summary>
		''' An existing total line is recalculated in place, so repeated calls never add a second
		''' one.
		''' </summary>
		Public Sub AddTotalLine()
			Dim lst = Me.Where(Function(line As LQ) line._isTotalLine)
			If lst.Count > 0 Then
				CalculateTotal(lst(0))
			Else
				Dim line As LQ = LQ.NewTotalLine
				CalculateTotal(line)
				Me.Add(line)
			End If
		End Sub
		''' <summary>
		''' Sums every non-total line, then debit lines only and credit lines only. SetTotalValue
		''' receives the net of all four amounts, plus debit and credit splits for Amount and
		''' OtherAmt only.
		''' </summary>
		Private Sub CalculateTotal(ByVal totalline As LQ)
			Dim ul = (From line As LQ In Me Where Not line._isTotalLine)
			Dim amdc = New With {.amt = ul.Sum(Function(line As LQ) line.Amount), .oth = ul.Sum(Function(line As LQ) line.OtherAmt), .mem = ul.Sum(Function(line As LQ) line.MemoAmt), .rp = ul.Sum(Function(line) line.ReportAmt)}
			ul = (From line As LQ In Me Where Not line._isTotalLine AndAlso line.D_C = "D")
			Dim amd = New With {.amt = ul.Sum(Function(line As LQ) line.Amount), .oth = ul.Sum(Function(line As LQ) line.OtherAmt), .mem = ul.Sum(Function(line As LQ) line.MemoAmt), .rp = ul.Sum(Function(line) line.ReportAmt)}
			ul = (From line As LQ In Me Where Not line._isTotalLine AndAlso line.D_C = "C")
			Dim amc = New With {.amt = ul.Sum(Function(line As LQ) line.Amount), .oth = ul.Sum(Function(line As LQ) line.OtherAmt), .mem = ul.Sum(Function(line As LQ) line.MemoAmt), .rp = ul.Sum(Function(line) line.ReportAmt)}

			totalline.SetTotalValue(amdc.amt, amdc.oth, amdc.mem, amdc.rp, amd.amt, amc.amt, amd.oth, amc.oth)
		End Sub
#End Region



	End Class


End Namespace
