' Holds a batch of movement lines (MILine) built from an XML file, an Excel sheet or a set of
' allocations, validates them, and saves them either to a hold table or as posted movements. Each
' builder runs the same sequence: number the lines with FillingBatchLine, run line rules, set
' Holdable and Postable from validity, then compute running quantities per item-location key so
' lines can check stock. Hold and PostRevision set _importDestination before calling Save, and
' Save and the code it reaches branch on that field to choose the batch-number source, whether
' transfer receipt lines are added and which side line numbers continue from. The class also
' answers the IQueryWorkSheet members a worksheet screen asks for.
Imports Csla
Imports System.Xml
Imports velvatix.Helper
Imports velvatix.UsrMan
Imports velvatix.BO.DataAccess

Imports velvatix.BO.SQLBuilder

Namespace PI


    <Serializable()> _
    Public Class MI
        Inherits BusinessListBase(Of MI, MILine)
        Implements IQueryWorkSheet
        ''' <summary>
        ''' Element name that marks one movement line in the XML read by Import(String).
        ''' </summary>
        Const STR_Row As String = "row"
        ''' <summary>
        ''' Resource keys passed to SatResourceProxy.ResStr to build exception messages for an empty
        ''' file name, an invalid batch and a batch with nothing changed.
        ''' </summary>
        Const STR_XfileNameIsEmpty = "XfileNameIsEmpty"
        Const STR_NotValid = "NotValid"
        Const STR_NotDirty = "NotDirty"
        Friend _DTB As String = String.Empty
        ''' <summary>
        ''' Set only in DataPortal_Update, by GetMaxHoldNumber or GetBatchNumber; it stays 0 on a
        ''' batch that has not been saved.
        ''' </summary>
        Public _BatchNo As Integer
        Public ReadOnly Property BatchNo() As String
            Get
                ' Zero-pads to five digits, e.g. 42 becomes "00042", while 123456 stays "123456".
                ' This string is what UpdateLastBatchNum writes and what PostRevision hands to the
                ' ledger step.
                Return String.Format("{0:00000}", _BatchNo)
            End Get
        End Property
        Friend ReadOnly Property ImportDestination As MIDest
            Get
                Return _importDestination
            End Get
        End Property


        ''' <summary>
        ''' The permission key is the full type name of MI, a dot and OVERRIDENEGATIVEBALANCE. Each
        ''' builder ANDs this into Postable after the quantity check, so Postable is False for a
        ''' user without it whether or not any line runs negative.
        ''' </summary>
        Public Shared Function CanOverrideInsufficientStock() As Boolean
            Return Permission.isPermited( _
                                         String.Format("{0}.{1}", GetType(MI).ToString, _
                                                       "OverrideNegativeBalance".ToUpper))
        End Function
        ''' <summary>
        ''' Private, so instances come only from EmptyMI and the builders; the business-entity code
        ''' is fixed here and reused by every SQL statement this batch runs.
        ''' </summary>
        Private Sub New()
            _DTB = velvatix.Helper.Context.velvatixContext.CurrentBECode
        End Sub
        Public Shared Function EmptyMI() As MI
            Return New MI
        End Function


        ''' <summary>
        ''' One entry per distinct item-location key, holding the physical quantity
        ''' GetPhysicalQtyByKey returns for it. The cache is invalidated first so the figures are
        ''' read fresh for this import, and lines sharing a key cause only one lookup.
        ''' </summary>
        Private Function OpenningBalancesBeforeImporting() As Dictionary(Of String, Decimal)
            Dim OpenningBalances As New Dictionary(Of String, Decimal)
            PB.IBInfoList.InvalidateCache()

            For Each ml As MILine In Me
                Dim KEY As String = ml.ItemLocationKey()
                If Not OpenningBalances.ContainsKey(KEY) Then
                    OpenningBalances.Add(KEY, PB.IBInfoList.GetPhysicalQtyByKey(KEY))
                End If
            Next ml


            Return OpenningBalances
        End Function

        'use _runningQty attribute of MILine class to compute running balance, its replacement instead of comput it in a seperate temp attribute
        Private Sub FillRunningQtyOfChilds()
            Dim OpenningBalances As Dictionary(Of String, Decimal) = OpenningBalancesBeforeImporting()

            For Each MLine As MILine In Me
                ' The balance carries forward in list order: with an opening balance of 10 and
                ' SQuantity values -4 then -8 on the same key, the first line gets 6 and the
                ' second -2, and the dictionary keeps the latest value for the next line with that
                ' key. Every key is present because OpenningBalancesBeforeImporting walked the
                ' same lines.
                MLine._runningQty = MLine.SQuantity() + OpenningBalances.Item(MLine.ItemLocationKey())
                OpenningBalances(MLine.ItemLocationKey()) = MLine._runningQty
            Next MLine
        End Sub
        ''' <summary>
        ''' Running quantities for the whole batch are filled in before any line's own CheckQuantity
        ''' is called.
        ''' </summary>
        Private Sub CheckQuantity()

            FillRunningQtyOfChilds()

            For Each MLine As MILine In Me
                MLine.CheckQuantity()
            Next MLine

        End Sub
        ''' <summary>
        ''' Only meaningful after CheckQuantity has filled the running balances; returns True as
        ''' soon as one line's running balance is below zero.
        ''' </summary>
        Public Function isNegativeQuantity() As Boolean
            For Each MLine As MILine In Me
                If MLine._runningQty < 0 Then Return True
            Next MLine
            Return False
        End Function
        ''' <summary>
        ''' Delegates to each line; Hold always calls this, PostRevision only when asked to ignore
        ''' negative balances.
        ''' </summary>
        Public Sub SuppressNegativeQuatityBrokenRule()

            For Each ln As MILine In Me
                ln.SuppressNegativeQuatityBrokenRule()
            Next

        End Sub

        Private Sub CheckRules()
            'ATTENTION-PATCH:for enhancing performance of imporing big excel file
            'do not call 'base.CheckRules'
            For Each ln As MILine In Me
                ' Lines are checked one by one; each invalid line is logged with its MvmntLine and
                ' its broken rules, and the log is flushed once after the loop rather than per
                ' line.
                ln.CheckRules()
                If Not ln.IsValid Then
                    TextLogger.Log(String.Format("Line {0} is invalid", ln.MvmntLine))
                    TextLogger.Log(ln.BrokenRulesCollection.ToString)
                End If
            Next
            TextLogger.Flush()
        End Sub
        ''' <summary>
        ''' Defaults to Hold; Hold and PostRevision overwrite it before Save, and Save,
        ''' UpdateBatchNumber, FillingMvmntLine and UpdateAuditTrail read it.
        ''' </summary>
        Private _importDestination As MIDest = MIDest.Hold
        Private _importFileName As String = String.Empty
        ''' <summary>
        ''' Both flags start True and are replaced by the builders: Holdable by validity alone,
        ''' Postable by validity and the override permission.
        ''' </summary>
        Private _holdable As Boolean = True
        Private _postable As Boolean = True
        Public ReadOnly Property Holdable() As Boolean
            Get
                Return _holdable
            End Get
        End Property
        Public ReadOnly Property Postable() As Boolean
            Get
                Return _postable
            End Get
        End Property

        ''' <summary>
        ''' Streams the XML and turns each row element into a line through MILine.GetMILine, which
        ''' receives the reader positioned on that element. Unlike the DataTable overload, zero
        ''' lines are not filtered out here. Throws when the file name is null or empty.
        ''' </summary>
        Public Shared Function Import(ByVal IFileName As String) As MI
            If String.IsNullOrEmpty(IFileName) Then Throw New Exception(SatResourceProxy.ResStr(STR_XfileNameIsEmpty))
            Dim new_mi As MI = New MI
            Using reader = New XmlTextReader(IFileName)
                Do While reader.Read()
                    If reader.NodeType = XmlNodeType.Element And reader.Name = STR_Row Then
                        Dim ln As MILine = MILine.GetMILine(reader)
                        new_mi.Add(ln)
                    End If
                Loop
            End Using
            '----------------
            new_mi.FillingBatchLine()
            ' Both flags are taken from validity right after the rules run and before
            ' CheckQuantity; the permission then narrows Postable alone.
            new_mi.CheckRules()
            new_mi._holdable = new_mi.IsValid
            new_mi._postable = new_mi.IsValid
            new_mi.CheckQuantity()
            new_mi._postable = new_mi._postable And CanOverrideInsufficientStock()
            Return new_mi
        End Function
        Public Shared Function ImportFromExcelFile(ByVal IFile As String) As MI
            If String.IsNullOrEmpty(IFile) Then
                ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("IfileNameIsEmpty"))
            End If
            Dim new_mi As MI = EmptyMI()
            Dim renderer As New ExcelReader(IFile)
            ' A non-empty set of mapping fields for the empty key decides whether the sheet is
            ' read at all; otherwise the empty batch from EmptyMI is returned with zero lines.
            Dim has_dynamic_mapping_field As Boolean = renderer.GetMapFields("").Count > 0
            If has_dynamic_mapping_field Then
                Dim dtable As DataTable = renderer.ReadMappingRanges("")
                new_mi = Import(dtable)
            End If
            Return new_mi
        End Function
        ''' <summary>
        ''' Lines come from the Build_MILines extension with False passed, and lines whose IsZero is
        ''' True are dropped before the same numbering, rule, flag and quantity sequence as the XML
        ''' overload. The incoming table is written to the debug log first.
        ''' </summary>
        Public Shared Function Import(ByVal dt As DataTable) As MI
            Dim new_mi As MI = EmptyMI()
            TextLogger.Debug("Importing data below to movement table")
            TextLogger.Debug(dt)
            For Each mln As MILine In dt.Build_MILines(False)
                If Not mln.IsZero Then new_mi.Add(mln)
            Next
            new_mi.FillingBatchLine()
            new_mi.CheckRules()
            new_mi._holdable = new_mi.IsValid
            new_mi._postable = new_mi.IsValid
            new_mi.CheckQuantity()
            new_mi._postable = new_mi._postable And CanOverrideInsufficientStock()
            TextLogger.Debug("Creating {0} movement lines", new_mi.Count)
            Return new_mi
        End Function
        ''' <summary>
        ''' Suppressing the negative-quantity rule lets a batch with negative running balances still
        ''' be held; the Hold destination makes Save number against the hold table and skip transfer
        ''' receipts.
        ''' </summary>
        Public Function Hold() As MI
            'hold should suppress negative-quantity broken-rule by default
            SuppressNegativeQuatityBrokenRule()
            _importDestination = MIDest.Hold
            '----------------
            Return Save()
        End Function
        ''' <summary>
        ''' Save returns a new instance, so AfterPosting and the ledger call run on posted_mi, which
        ''' carries the batch number assigned during the update. A ledger exception is logged and
        ''' swallowed, so the posting stands and the posted batch is still returned.
        ''' </summary>
        Public Function PostRevision(Optional ByVal IgnoreNegativeBalance As Boolean = False) Implements IQueryWorkSheet.PostRevision
            If IgnoreNegativeBalance = True Then SuppressNegativeQuatityBrokenRule()
            _importDestination = MIDest.Movement
            Dim posted_mi As MI = Save()
            posted_mi.AfterPosting()
            Try
                '-- ledger
                M.ProcessLedgerInterface(posted_mi.BatchNo)
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try
            Return posted_mi
        End Function
        ''' <summary>
        ''' Balance updates run once per distinct item-location pair and the value update once per
        ''' distinct item code, so repeated lines cause no repeated refresh. The anonymous type uses
        ''' Key fields so Distinct compares pairs by value.
        ''' </summary>
        Private Sub AfterPosting()
            'PATCH
            '------------------------------------------------------
            For Each ItmLoc In Me.Select( _
                                        Function(ml As MILine) _
                                            New With {Key ml.ItemCode, Key ml.Location}).Distinct
                PB.IBInfo.Update_On_Order_Bal(ItmLoc.ItemCode, ItmLoc.Location)
                'PATCH
                PB.IBInfo.Update_PhysicalQty_Bal(ItmLoc.ItemCode, ItmLoc.Location)
            Next ItmLoc


            'PATCH
            '------------------------------------------------------
            For Each ItmCode As String In Me.Select(Function(ml As MILine) ml.ItemCode).Distinct
                PB.IRInfo.Update_IR_AVE_Value(ItmCode)
            Next ItmCode

        End Sub
        ''' <summary>
        ''' Order matters: validity and dirtiness are checked first, each line gets its DB values,
        ''' transfer receipt lines are added only for non-hold saves, line numbers within each
        ''' reference are assigned, then edits are applied and the base save runs. The audit trail
        ''' is written on the returned instance, not on Me.
        ''' </summary>
        Public Overloads Overrides Function Save() As MI
            If Not IsValid Then Throw New Exception(SatResourceProxy.ResStr(STR_NotValid))
            If Not IsDirty Then Throw New Exception(SatResourceProxy.ResStr(STR_NotDirty))
            prepareDBValues()
            ' Receipt clones are added before FillingMvmntLine so they receive line numbers too.
            If _importDestination <> MIDest.Hold Then ProcessTransferMovement()
            'should call FillingMvmntLine() before ApplyEdit()
            '         in order to generate correct tempID for child controls
            'which will be used by db.update
            FillingMvmntLine()
            ApplyEdit()
            Dim saved_mi As MI = MyBase.Save()
            saved_mi.UpdateAuditTrail()
            Return saved_mi
        End Function
        ''' <summary>
        ''' Clones are gathered in a separate list and added after the loop because adding to the
        ''' collection while For Each enumerates it would break the enumeration. A line whose
        ''' CloneTransferReceiptLine returns Nothing adds nothing.
        ''' </summary>
        Private Sub ProcessTransferMovement()
            'for each item in MvmntRef1, clone an recpt-movement for MvmntRef2
            Dim list_of_lines_to_be_added_for_MvmntRef_type_2 As New List(Of MILine)
            For Each mv_line In Me
                Dim recpt_line = mv_line.CloneTransferReceiptLine

                If recpt_line IsNot Nothing Then
                    list_of_lines_to_be_added_for_MvmntRef_type_2.Add(recpt_line)
                End If

            Next
            '-----------------------
            For Each mvline In list_of_lines_to_be_added_for_MvmntRef_type_2
                Me.Add(mvline)
            Next
        End Sub

        ''' <summary>
        ''' Exits without logging when line auditing is off; otherwise each line is logged as
        ''' Import-Hold or Import-Post. Any exception is logged and swallowed so an audit problem
        ''' does not fail a save that has already completed.
        ''' </summary>
        Private Sub UpdateAuditTrail()
            Try
                If Not PS.AUDInfo.GetAUDInfo.AudMILine Then Exit Sub
                Dim chk_detail As String = String.Empty
                If _importDestination = MIDest.Hold Then chk_detail = "Import-Hold" Else chk_detail = "Import-Post"
                For Each mln As MILine In Me
                    ALOG.Log(mln, chk_detail, "", Nothing)
                Next
            Catch ex As Exception
                TextLogger.Log(ex)
            End Try

        End Sub

        Protected Overrides Sub DataPortal_Update()
            ' List-changed events stay off while lines are written, and the batch number is fixed
            ' before the first line is written; all writes share one connection from
            ' ConnectionManager.
            RaiseListChangedEvents = False
            Using mgr = ConnectionManager.GetManager()

                Using cn As SqlClient.SqlConnection = mgr.Connection
                    UpdateBatchNumber(cn)

                    For Each mln As MILine In Me
                        ' New lines are inserted and existing ones updated, each given this
                        ' connection and Me as parent.
                        If mln.IsNew Then
                            mln.Insert(cn, Me)
                        Else
                            mln.Update(cn, Me)
                        End If

                    Next
                End Using
            End Using
            RaiseListChangedEvents = True

        End Sub
        ''' <summary>
        ''' A hold save takes the next number after the hold table's maximum and writes nothing
        ''' back; a posted save takes the next number after this database's high batch and then
        ''' stores it. _batchLine is then renumbered from 1 by list position, which also covers
        ''' receipt lines added during Save.
        ''' </summary>
        Private Sub UpdateBatchNumber(ByVal cn As SqlClient.SqlConnection)
            If ImportDestination = MIDest.Hold Then
                GetMaxHoldNumber(cn)
            Else
                GetBatchNumber(cn)
                UpdateLastBatchNum(cn)
            End If
            'update imp sequence of Me, this will be used in fm tab to find the displayed sequence
            For i As Integer = 0 To Count - 1
                Me(i)._batchLine = i + 1
            Next i
        End Sub
        Private Sub GetMaxHoldNumber(ByVal cn As SqlClient.SqlConnection)
            Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand

                ' An empty table gives DBNull from MAX and so batch 1; otherwise the maximum plus
                ' one, e.g. 41 becomes 42. The table name carries _DTB as its suffix.
                cmd.CommandText = <Script>SELECT MAX(BATCH_NO) FROM SMMFMOH<%= _DTB %></Script>.Value.Trim

                Dim maxBatchNo As Object = cmd.ExecuteScalar

                If IsDBNull(maxBatchNo) Then
                    _BatchNo = 1
                Else
                    _BatchNo = CInt(maxBatchNo) + 1
                End If

            End Using
        End Sub
        Private Sub GetBatchNumber(ByVal cn As SqlClient.SqlConnection)

            Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand

                ' Same next-number rule as GetMaxHoldNumber, but based on the highest batch
                ' recorded for this database code.
                cmd.CommandText = <Script>SELECT MAX(HIGH_BATCH) FROM SMMFMSC WHERE ([D_BASE] = @DTB)</Script>.Value.Trim
                cmd.Parameters.AddWithValue("@DTB", _DTB)
                Dim maxBatchNo As Object = cmd.ExecuteScalar


                If IsDBNull(maxBatchNo) Then
                    _BatchNo = 1
                Else
                    _BatchNo = CInt(maxBatchNo) + 1
                End If

            End Using

        End Sub
        Private Sub UpdateLastBatchNum(ByVal cn As SqlClient.SqlConnection)
            Using cmd As SqlClient.SqlCommand = cn.CreateSQLCommand

                ' The built statement has its {XXX} and {@BN} placeholders replaced by the
                ' database code and the zero-padded BatchNo string, then runs on the same
                ' connection.
                Dim sqlCmd As String = QDFactory.Movement.BuildSQL_UpdateNewBatchNumber

                sqlCmd = sqlCmd.Replace("{XXX}", _DTB)
                sqlCmd = sqlCmd.Replace("{@BN}", BatchNo)

                cmd.CommandText = sqlCmd.Trim

                cmd.ExecuteNonQuery()


            End Using

        End Sub

        Public Function CommandOf(ByVal shortcut As String) As String Implements IQueryWorkSheet.CommandOf
            Return Helper.Action.CommandOf(shortcut)
        End Function
        Public Function ExtendedDescriptn() As String Implements IQueryWorkSheet.ExtendedDescriptn
            Return _importFileName
        End Function
        Public Function IconName() As String Implements IQueryWorkSheet.IconName
            Return GetType(MI).ToString.Leaf
        End Function
        Public Function IsolatedFileName() As String Implements IQueryWorkSheet.IsolatedFileName
            Return "InventoryImportPreview"
        End Function
        Public Function myCommands() As String() Implements IQueryWorkSheet.myCommands
            Return New String() {"Import", "ShowMarked", "|", "Post", "Hold"}
        End Function
        Public Function myFullName() As String Implements IQueryWorkSheet.myFullName
            Return GetType(MI).ToString
        End Function
        Public Sub UnlockAll() Implements IQueryWorkSheet.UnlockAll
        End Sub

        Private Sub FillingMvmntLine()
            Dim DictionaryTotalLinesOfRef As New Dictionary(Of String, Integer)

            'if the import is for multiple-posting, there is the posibility than
            '         some lines in import,has the MvmntRef which has been existed in Hold-table
            '         then we should update the movement line accordingly in hold and MOV
            '
            '  Note:  this concern in the case of multiple-posting is for
            '         the table FMH and Posting-ALOG;
            '         since both lines(with same mvmntref) on the MOV table should have different MvmntLine number
            Dim IsHoldImport As Boolean = _importDestination = MIDest.Hold
            For Each mline In Me
                ' Line numbers continue per MvmntRef: the first line with a reference starts one
                ' past the last line GetLastLineOfMvmntRef reports for the hold or movement side,
                ' and later lines with the same reference count up from there. E.g. if 3 is
                ' reported for ref R, three lines with R get 4, 5 and 6.
                If DictionaryTotalLinesOfRef.ContainsKey(mline.MvmntRef) Then
                    mline._mvmntLine = DictionaryTotalLinesOfRef.Item(mline.MvmntRef) + 1
                    DictionaryTotalLinesOfRef.Item(mline.MvmntRef) = mline._mvmntLine
                Else
                    Dim TotalLinesOfRef As Integer = M.GetLastLineOfMvmntRef(mline.MvmntRef, IsHoldImport) + 1
                    mline._mvmntLine = TotalLinesOfRef
                    DictionaryTotalLinesOfRef.Add(mline.MvmntRef, TotalLinesOfRef)
                End If
            Next mline
        End Sub

        Private Sub FillingBatchLine()
            'assign batchLine to all movement-lines on screen.
            'batchLine will be used to show imported sequence 
            '   & will be used on GenericForm
            For i As Integer = 0 To Count - 1
                Me(i)._batchLine = i + 1
            Next i
        End Sub

        Private Sub prepareDBValues()
            For Each mline As MILine In Me
                mline.prepareDBValues(Me)
            Next mline
        End Sub
        Private Function GetMyMvmntRefs() As List(Of String)
            ' Returns each reference once; an empty batch gives an empty list.
            If Me.Count = 0 Then Return New List(Of String)
            Return (From line In Me Select line.MvmntRef Distinct).ToList
        End Function
        ''' <summary>
        ''' Keeps only references for which GetLastLineOfMvmntRef, asked for the non-hold side,
        ''' reports a line other than 0.
        ''' </summary>
        Public Function GetRefs_ToBeAppendTo() As List(Of String)
            'some MvmntReft in the import has been appended by some lines with different MvmntType

            Dim RefsToBeAppendTo As New List(Of String)
            Dim MvmntRefs As List(Of String) = GetMyMvmntRefs()
            For Each ref As String In MvmntRefs
                'there was a case that MvmntRef created by some Hold-lines but all those lines are used already
                '                              must return empty Holdline-List 9-8-2014
                If M.GetLastLineOfMvmntRef(ref, False) = 0 Then Continue For
                '-----------------------------------------
                RefsToBeAppendTo.Add(ref)
            Next
            Return RefsToBeAppendTo
        End Function
        Public Function isMultiType() As Boolean
            'if __all__ lines in the 'me' have the same mvmnttype then the reult of this function is 'false'
            Return (From line In Me
                   Select line.MvmntType Distinct).Count > 1
        End Function
        ''' <summary>
        ''' Splits the batch into one new MI per MvmntType when more than one type is present;
        ''' otherwise returns a list holding Me itself. The new batches run none of the numbering or
        ''' rule steps the builders do, so their Holdable and Postable keep the default True.
        ''' </summary>
        Public Function SubSetsOfMIByType() As List(Of MI)
            Dim SubSetsList As New List(Of MI)
            If isMultiType Then
                Dim grp = (From line In Me Group By MvmntType = line.MvmntType Into Group = Group)
                For Each itm In grp
                    Dim new_mi As MI = EmptyMI()
                    For Each mln As MILine In itm.Group
                        new_mi.Add(mln)
                    Next mln
                    SubSetsList.Add(new_mi)
                Next itm
            Else
                ' Me itself is returned, so saving the single element saves this batch.
                SubSetsList.Add(Me)
            End If
            Return SubSetsList
        End Function

#Region "ISS"
        ''' <summary>
        ''' Builds one issue line per allocation, taking type, period, reference, date and target
        ''' location from the ITP and item, location, quantity and values from the allocation. For
        ''' each overridable field the ITP value is trimmed and matched: blank takes the
        ''' allocation's value, "-" clears it, anything else is used as given. It ends with the same
        ''' numbering, rule, flag and quantity sequence as the import builders.
        ''' </summary>
        Public Shared Function GenerateIssue(ByVal pITP As ITP, ByVal pIAs As IEnumerable(Of velvatix.BO.PI.IA)) As MI
            Dim ISS_MI As MI = EmptyMI()
            For Each alloc As IA In pIAs
                Dim mline As New MILine
                mline._isPickup = True
                mline.MvmntType = pITP.MvmntType
                mline.Period = pITP.Period
                '-----------------
                mline.MvmntRef = pITP.MvmntRef
                mline.MvmntDate = pITP._mvmntDate.Date.ToSunDate
                '----------------
                mline.ToLocation = pITP.ToLocation

                '--------------
                Select Case pITP.RecptRef.Trim
                    ' E.g. an ITP RecptRef of " - " trims to "-" and clears the line's receipt
                    ' reference, while "  " trims to empty and takes the allocation's.
                    Case String.Empty
                        mline.RecptRef = alloc.RecptRef
                    Case "-"
                        mline.RecptRef = String.Empty
                    Case Else
                        mline.RecptRef = pITP.RecptRef
                End Select
                '-----------------------
                Select Case pITP.AuditDate.Trim
                    Case String.Empty
                        mline.AuditDate = alloc.AuditDate
                    Case "-"
                        mline.AuditDate = String.Empty
                    Case Else
                        mline.AuditDate = pITP.AuditDate
                End Select
                '------------------------
                Select Case pITP.RecptRef.Trim
                    Case String.Empty
                        mline.RecptRef = alloc.RecptRef
                    Case "-"
                        mline.RecptRef = String.Empty
                    Case Else
                        mline.RecptRef = pITP.RecptRef
                End Select
                '------------------------
                mline.ItemCode = alloc.ItemCode
                mline.Location = alloc.Location
                mline.Quantity = alloc.Quantity
                mline._stdValue.Float = alloc.StdValue
                mline._latValue.Float = alloc._latValue.Float
                mline._aveValue.Float = alloc._aveValue.Float

                '--------------------------
                Select Case pITP.AccntCode.Trim
                    Case String.Empty
                        mline.AccntCode = alloc.AccntCode
                    Case "-"
                        mline.AccntCode = String.Empty
                    Case Else
                        mline.AccntCode = pITP.AccntCode
                End Select
                '------------------------------------------
                Select Case pITP.AssetCode.Trim
                    Case String.Empty
                        mline.AssetCode = alloc.AssetCode
                    Case "-"
                        mline.AssetCode = String.Empty
                    Case Else
                        mline.AssetCode = pITP.AssetCode
                End Select
                '-------------------------
                Select Case pITP.AssetSub.Trim
                    Case String.Empty
                        mline.AssetSub = alloc.AssetSub
                    Case "-"
                        mline.AssetSub = String.Empty
                    Case Else
                        mline.AssetSub = pITP.AssetSub
                End Select
                '-------------------------
                Select Case pITP.AnalM0.Trim
                    Case String.Empty
                        mline.AnalM0 = alloc.AnalM0
                    Case "-"
                        mline.AnalM0 = String.Empty
                    Case Else
                        mline.AnalM0 = pITP.AnalM0
                End Select
                '-------------------------
                Select Case pITP.AnalM1.Trim
                    Case String.Empty
                        mline.AnalM1 = alloc.AnalM1
                    Case "-"
                        mline.AnalM1 = String.Empty
                    Case Else
                        mline.AnalM1 = pITP.AnalM1
                End Select
                '-------------------------
                Select Case pITP.AnalM2.Trim
                    Case String.Empty
                        mline.AnalM2 = alloc.AnalM2
                    Case "-"
                        mline.AnalM2 = String.Empty
                    Case Else
                        mline.AnalM2 = pITP.AnalM2
                End Select
                '-------------------------
                Select Case pITP.AnalM3.Trim
                    Case String.Empty
                        mline.AnalM3 = alloc.AnalM3
                    Case "-"
                        mline.AnalM3 = String.Empty
                    Case Else
                        mline.AnalM3 = pITP.AnalM3
                End Select
                '-------------------------
                Select Case pITP.AnalM4.Trim
                    Case String.Empty
                        mline.AnalM4 = alloc.AnalM4
                    Case "-"
                        mline.AnalM4 = String.Empty
                    Case Else
                        mline.AnalM4 = pITP.AnalM4
                End Select
                '-------------------------
                Select Case pITP.AnalM5.Trim
                    Case String.Empty
                        mline.AnalM5 = alloc.AnalM5
                    Case "-"
                        mline.AnalM5 = String.Empty
                    Case Else
                        mline.AnalM5 = pITP.AnalM5
                End Select
                '-------------------------
                Select Case pITP.AnalM6.Trim
                    Case String.Empty
                        mline.AnalM6 = alloc.AnalM6
                    Case "-"
                        mline.AnalM6 = String.Empty
                    Case Else
                        mline.AnalM6 = pITP.AnalM6
                End Select
                '-------------------------
                Select Case pITP.AnalM7.Trim
                    Case String.Empty
                        mline.AnalM7 = alloc.AnalM7
                    Case "-"
                        mline.AnalM7 = String.Empty
                    Case Else
                        mline.AnalM7 = pITP.AnalM7
                End Select
                '-------------------------
                Select Case pITP.AnalM8.Trim
                    Case String.Empty
                        mline.AnalM8 = alloc.AnalM8
                    Case "-"
                        mline.AnalM8 = String.Empty
                    Case Else
                        mline.AnalM8 = pITP.AnalM8
                End Select
                '-------------------------
                Select Case pITP.AnalM9.Trim
                    Case String.Empty
                        mline.AnalM9 = alloc.AnalM9
                    Case "-"
                        mline.AnalM9 = String.Empty
                    Case Else
                        mline.AnalM9 = pITP.AnalM9
                End Select
                '----------------------------

                mline.ToAnalM0 = mline.AnalM0
                ' Each target analysis code copies the resolved source code, so the issue line
                ' carries the same analysis on both sides.
                mline.ToAnalM1 = mline.AnalM1
                mline.ToAnalM2 = mline.AnalM2
                mline.ToAnalM3 = mline.AnalM3
                mline.ToAnalM4 = mline.AnalM4
                mline.ToAnalM5 = mline.AnalM5
                mline.ToAnalM6 = mline.AnalM6
                mline.ToAnalM7 = mline.AnalM7
                mline.ToAnalM8 = mline.AnalM8
                mline.ToAnalM9 = mline.AnalM9

                '-------------------------
                'allocref is the previous transfer-reference
                mline.AllocRef = String.Format("{0}{1}", alloc.MvmntRef.PadRight(10), alloc._mvmntLine.PadLeft(10))
                ' AllocRef, set just above, joins the allocation's reference left-aligned in 10
                ' and its line right-aligned in 10; e.g. AB and 7 give AB, 17 spaces, then 7.
                ISS_MI.Add(mline)
            Next alloc
            '----------------
            ISS_MI.FillingBatchLine()
            ' Flags come from rule validity, then running quantities are checked, then the
            ' override permission narrows Postable.
            ISS_MI.CheckRules()
            ISS_MI._holdable = ISS_MI.IsValid
            ISS_MI._postable = ISS_MI.IsValid
            ISS_MI.CheckQuantity()
            ISS_MI._postable = ISS_MI._postable And CanOverrideInsufficientStock()
            Return ISS_MI

        End Function


#End Region

    End Class


End Namespace
