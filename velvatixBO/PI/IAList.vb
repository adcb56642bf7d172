' Loads, edits, saves and exports collections of IA lines held in the SMMFMOV tables named after
' the current business-entity code, with each table's _EXT table left-joined on MVMNT_REF and
' MVMNT_LINE. Every shared getter either builds SQL text directly or goes through a SQLBuilder
' query definition. All of them reach DataPortal_Fetch through a FilterCriteria that carries the
' SQL text and its parameters. Save runs in a fixed order: PrepareBeforeSaving normalises signs
' and numbers new lines, the CSLA save writes each line through Insert or Update, and then the
' audit trail and cost updates run on the returned instance. CalculateRec and CalculateIss change
' line costs in memory only, so a Save must follow to persist them.
Imports velvatix.Helper
Imports velvatix.BO.DataAccess

Namespace PI
<Serializable()> _
Public Class IAList
    Inherits Csla.BusinessListBase(Of IAList, IA)
    Implements SQLBuilder.IQueryWorkSheet

#Region " Constants "
    Private Const STR_IAList As String = "IAList"
    Private Const STR_IQ As String = "IQ"
    Private Const STR_MQ As String = "MQ"
    Private Const STR_NotValid As String = "NotValid"
    Private Const STR_NotDirty As String = "NotDirty"
#End Region

#Region " Fields "
    ''' <summary>
    ''' Holds the business-entity code that was current when the list was built. PrepareBeforeSaving
    ''' compares it with the current code, so a list built under one database cannot be saved after
    ''' the context switches to another.
    ''' </summary>
    Public _DTB As String = Context.velvatixContext.CurrentBECode
#End Region

    ''' <summary>
    ''' Ignores Nothing, so callers such as PostRevision can pass lines without checking them first.
    ''' </summary>
    Friend Sub AddNewLine(ByVal line As IA)
        If line Is Nothing Then Return
        Me.Add(line)
    End Sub
    ''' <summary>
    ''' save the current instance of IAList</summary>
    ''' <returns>return the saved instance</returns>
    Public Overrides Function Save() As IAList
        ' An unchanged list raises a validation exception here instead of being saved as a no-op.
        If Not Me.IsDirty Then Throw New Csla.Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
        Me.PrepareBeforeSaving()
        ' CSLA's save returns a new instance, so the audit and cost steps below work on tmp and
        ' not on Me, and callers must use the returned list.
        Dim tmp = MyBase.Save()
        tmp.UpdateAuditTrail()
        UpdateCostAfterSaving(tmp)
        Return tmp
    End Function
    ''' <summary>
    ''' Runs only when the AUDInfo flag AudIa is set, and then logs every line as an "Update". Any
    ''' exception is written to the text log and swallowed, so an audit failure never undoes or
    ''' blocks a save that has already completed.
    ''' </summary>
    Private Sub UpdateAuditTrail()
        Try
            If Not velvatix.BO.PS.AUDInfo.GetAUDInfo().AudIa Then Return
            For Each line As IA In Me
                ALOG.Log(line, "Update", "", Nothing)
            Next
        Catch ex As Exception
            TextLogger.Log(ex)
        End Try
    End Sub
    Private Sub PrepareBeforeSaving()
        ' For example, a list created under code A and saved while code B is current stops with a
        ' business-rule error that names both codes.
        If Me._DTB <> Context.velvatixContext.CurrentBECode Then
            ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("Movement create for Database {0}. You can not post it to current Databade {1}"), _DTB, Context.velvatixContext.CurrentBECode)
        End If
        ' Line numbers are assigned before the sign loop below, and only to new lines.
        Me.ProcessMovementLineNumber()

        For Each line As IA In Me
            If Not line.IsDirty Then Continue For
            ' A line with no RiInd takes the Rit value of its movement type. The sign rule below
            ' depends on that value, so it must be set first.
            If String.IsNullOrEmpty(line.RiInd) Then line._riInd = line.MvmntTypeInfo.Rit
            line._quantity.Float = line.SQuantity
            ' Each of the three values is rounded and then signed by RiInd: "R" makes it positive
            ' and any other value makes it negative. For example, a stdValue of -12.5 becomes 12.5
            ' for "R" and -12.5 otherwise, and 12.5 becomes -12.5 for a non-"R" line.
            line._stdValue.Float = If(line._riInd = "R", Math.Abs(line._stdValue.Float.RoundBV), -1 * Math.Abs(line._stdValue.Float.RoundBV()))
            line._latValue.Float = If(line._riInd = "R", Math.Abs(line._latValue.Float.RoundBV), -1 * Math.Abs(line._latValue.Float.RoundBV()))
            line._aveValue.Float = If(line._riInd = "R", Math.Abs(line._aveValue.Float.RoundBV), -1 * Math.Abs(line._aveValue.Float.RoundBV()))
        Next
    End Sub
    ''' <summary>
    ''' First updates the stored average value once for each distinct item and location pair among
    ''' the saved lines, then once for each distinct item code. Failures are logged with their
    ''' message and swallowed, so the save result is still returned.
    ''' </summary>
    Private Sub UpdateCostAfterSaving(ByVal thelist As IAList)
        'update average cost for this item
        Try
            'Calculate Average Cost for the item and update IB_Info
            For Each itemlocation In (From line As IA In thelist _
                        Select line.ItemCode, line.Location).Distinct
                TextLogger.Log("Updating average cost for item {0}@{1}.", itemlocation.ItemCode, itemlocation.Location)
                velvatix.BO.PB.IBInfo.Update_IB_AVE_Value(itemlocation.ItemCode, itemlocation.Location)
            Next

            'update Replacement cost
            For Each _itemcode In (From ml As IA In thelist Select ml.ItemCode).Distinct
                velvatix.BO.PB.IRInfo.Update_IR_AVE_Value(_itemcode)
            Next
        Catch ex As Exception
            TextLogger.Log("After Posting of Movement failed. {0}", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Numbers the new lines by counting down within each MvmntRef. New lines are sorted by
    ''' MvmntRef in descending order. The first line of each ref gets GetLowestSplitLineOfMvmntRef,
    ''' and each later line with the same ref gets the previous number minus one. For example, if
    ''' the lowest value returned is 5, three new lines sharing that ref get 5, 4 and 3. LINQ
    ''' OrderBy is stable, so lines with equal refs keep their list order.
    ''' </summary>
    Private Sub ProcessMovementLineNumber()
        Dim line_count As Integer = 0
        Dim lastMvRef As String = String.Empty
        Dim _orderedList = (From line As IA In Me Where line.IsNew Order By line.MvmntRef Descending)
        For Each line As IA In _orderedList
            If line.MvmntRef <> lastMvRef Then
                lastMvRef = line.MvmntRef
                line._mvmntLine = IA.GetLowestSplitLineOfMvmntRef(lastMvRef)
            Else
                line._mvmntLine = line_count - 1
            End If
            line_count = CInt(line._mvmntLine)
        Next
    End Sub
    ''' <summary>
    ''' Auto correct purchase price of lines with movement date in specified period</summary>
    ''' <param name="Period">YYYYMM-Period without -. Ex: 201207</param>
    ''' <remarks></remarks>
    Public Function CalculateRec(Period As String) As String
        Dim ret = 0
        ' Groups the lines by item code so that CalculateAveCost runs only once per item, not once
        ' per line.
        Dim grp = (From iar As IA In Me Group By iar.ItemCode Into IALines = Group).ToList
        For Each gr In grp
            Dim icost = IA.CalculateAveCost(Period, gr.ItemCode)
            For Each iar In gr.IALines
                ' The average-cost dictionary is used only as a gate on location here. A line
                ' qualifies when its location has an entry, RiInd is "R", it is not interfaced and
                ' its Cost is 0. It then gets the item's default purchase price, and every line
                ' assigned this way is counted.
                If icost.ContainsKey(iar.Location) AndAlso iar.RiInd = "R" AndAlso Not iar.IsInterfaced AndAlso iar.Cost = 0 Then
                    iar.Cost = iar.GetItemInfo().DefPurchPrice
                    ret += 1
                End If
            Next
        Next
        Return String.Format("Put purchase price for {0} lines", ret)
    End Function
    Public Function CalculateIss(Period As String) As String
        Dim ret = 0
        ' Lines with zero quantity are left out of both passes.
        Dim grp = (From iar As IA In Me Where iar.Quantity <> 0 Group By iar.ItemCode Into IALines = Group).ToList
        ' Collects the movement types whose Rit is "T". A group that uses any of them also gets
        ' the alternative cost table that ignores transfers.
        Dim mds = (From md As MDInfo In MDInfoList.GetMDInfoList() Where md.Rit = "T" Select md.MovementType).ToList()
        For Each gr In grp
            Dim icost = IA.CalculateAveCost(Period, gr.ItemCode)
            Dim tkeys = (From l In gr.IALines Select l.MvmntType).Distinct.ToList
            Dim tcost As New Dictionary(Of String, Decimal)
            Dim hasInt = mds.Intersect(tkeys).Count > 0
            If hasInt Then tcost = IA.CalculateAveCostIgnoreTransfer(Period, gr.ItemCode)

            For Each iar In gr.IALines
                ' A non-interfaced "I" line takes the transfer-ignoring cost for its location when
                ' that cost exists and is non-zero. Otherwise it falls back to the ordinary
                ' average cost for the location, if there is one. Only lines that are dirty after
                ' the assignment are counted, so a line that was already dirty counts even if its
                ' cost did not change.
                If Not iar.IsInterfaced _
                        AndAlso iar.RiInd = "I" _
                        AndAlso tcost.ContainsKey(iar.Location) _
                        AndAlso tcost.Item(iar.Location) <> 0 Then
                    'set ignoring transfer cost
                    iar.Cost = tcost(iar.Location)
                    If iar.IsDirty Then ret += 1
                ElseIf Not iar.IsInterfaced _
                        AndAlso icost.ContainsKey(iar.Location) _
                        AndAlso iar.RiInd = "I" Then
                    iar.Cost = icost(iar.Location)
                    If iar.IsDirty Then ret += 1
                End If
            Next
        Next

        ' In the second pass, lines whose movement type has Rit "T" are grouped by item, batch and
        ' ref. The first "I" line's cost, which may have just been set by the first pass, is
        ' copied onto every non-interfaced "R" line in the same group. RiInd is trimmed and
        ' upper-cased here, unlike in the first pass.
        For Each transfergr In (From iar As IA In Me Where iar.Quantity <> 0 AndAlso iar.MvmntTypeInfo.Rit = "T" Group By iar.ItemCode, iar.BatchNo, iar.MvmntRef Into IALines = Group).ToList
            Dim Tincom = (From t In transfergr.IALines Where t.RiInd.ToUpper.Trim = "I" Take 1)
            ' A group with no "I" line has no cost to copy and is skipped.
            If Tincom.Count = 0 Then Continue For
            Dim icost = Tincom(0).Cost
            For Each iali As IA In transfergr.IALines
                If Not iali.IsInterfaced AndAlso iali.RiInd.Trim.ToUpper = "R" Then
                    iali.Cost = icost
                    If Not iali.IsDirty Then Continue For
                    ret += 1
                End If
            Next
        Next
        Return String.Format("Average cost has been set for {0} movement lines", ret)
    End Function
    ''' <summary>
    ''' Export list to define file</summary>
    ''' <param name="ExportFileName">full file name to describe it</param>
    ''' <returns>return number of Movement rows</returns>
    Public Function Export(ExportFileName As String) As Integer
        ' Builds an XML document with an InventoryMovement root element and one row element per
        ' line. Every line in the list is written and counted, including any total line. Dates are
        ' written through their DBValue, and LatValue and AveValue come from the raw fields.
        ' doc.Save writes the document to the given path and replaces any file already there.
        Dim doc As New XDocument( _
            New XDeclaration("1.0", Nothing, Nothing) _
            , New XElement(XName.Get("InventoryMovement" _
                              )) _
                              )
        doc.Root.Add( _
                From line In Me _
                Select <row MvmntType=<%= line.MvmntType %>
                            Period=<%= line.Period %>
                            MvmntDate=<%= line.GetMvmntDate.DBValue %>
                            BatchNo=<%= line.BatchNo %>
                            BatchLine=<%= line.BatchLine %>
                            MvmntRef=<%= line.MvmntRef %>
                            RecptRef=<%= line.RecptRef %>
                            Location=<%= line.Location %>
                            ItemCode=<%= line.ItemCode %>
                            Units=<%= line.Units %>
                            Quantity=<%= line.Quantity %>
                            Cost=<%= line.Cost %>
                            StdValue=<%= line.StdValue %>
                            LatValue=<%= line._latValue.Float %>
                            AveValue=<%= line._aveValue.Float %>
                            AuditDate=<%= line.GetAuditDate.DBValue %>
                            AccntCode=<%= line.AccntCode %>
                            AssetCode=<%= line.AssetCode %>
                            AssetSub=<%= line.AssetSub %>
                            AnalM0=<%= line.AnalM0 %>
                            AnalM1=<%= line.AnalM1 %>
                            AnalM2=<%= line.AnalM2 %>
                            AnalM3=<%= line.AnalM3 %>
                            AnalM4=<%= line.AnalM4 %>
                            AnalM5=<%= line.AnalM5 %>
                            AnalM6=<%= line.AnalM6 %>
                            AnalM7=<%= line.AnalM7 %>
                            AnalM8=<%= line.AnalM8 %>
                            AnalM9=<%= line.AnalM9 %>/>
              )
        doc.Save(ExportFileName)
        Return Me.Count

    End Function
    Public Shared Function NewIAList() As IAList
        Return New IAList()
    End Function
    ''' <summary>
    ''' When AllocRef is given, first looks for the single posted or saved "R" line at that ref and
    ''' line for the item and location. If that finds nothing, or no AllocRef was given, it returns
    ''' all such "R" lines for the item and location. Either result gets analysis descriptions
    ''' added.
    ''' </summary>
    Public Shared Function GetPickableList(ByVal ItemCode As String, ByVal Location As String, Optional AllocRef As String = "") As IAList
        Dim sql As String = String.Empty
        Dim ret As IAList = New IAList
        Dim xsql As XElement
        Dim Mvr, MvL As String
        If Not String.IsNullOrEmpty(AllocRef) Then
            ' AllocRef is padded to 20 characters so that both Substring calls stay in range. The
            ' first 10 characters are the ref and the next 10 are the line. For example, "MV001
            ' 0003" gives Mvr "MV001" and MvL "0003". Characters after the twentieth are ignored.
            Mvr = AllocRef.PadRight(20).Substring(0, 10).Trim()
            MvL = AllocRef.PadRight(20).Substring(10, 10).Trim()
            Dim params As New Dictionary(Of String, Object) From { _
                {"@ItemCode", ItemCode}, _
                {"@Location", Location}, _
                {"@MvmntRef", Mvr}, _
                {"@MvmntLine", MvL}}
            xsql = <script>
                                              SELECT m.*,e.* FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> m LEFT OUTER JOIN SMMFMOV<%= Context.velvatixContext.CurrentBECode %>_EXT e 
                                    ON m.MVMNT_REF=e.MVMNT_REF AND m.MVMNT_LINE=e.MVMNT_LINE  WHERE 
    m.ITEM_CODE=@ItemCode AND m.LOCATION = @Location AND m.RI_IND = 'R' AND 
    (m.STATUS='<%= IA.Posted %>' OR m.STATUS = '<%= IA.Saved %>') AND
    m.MVMNT_REF=@MvmntRef AND m.MVMNT_LINE=@MvmntLine
                          </script>

            ' The XML literal's Value is the SQL text, with the entity code and status values
            ' already embedded. The ItemCode, Location, ref and line values are bound later as
            ' parameters.
            sql = xsql.Value
            ret = Csla.DataPortal.Fetch(Of IAList)(FilterCriteria.NewWithSQLText(sql, params))
        End If
        If ret.Count = 0 Then
            Dim params As New Dictionary(Of String, Object) From { _
                {"@ItemCode", ItemCode}, _
                {"@Location", Location}}
            xsql = <script>
                                              SELECT m.*,e.* FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> m LEFT OUTER JOIN SMMFMOV<%= Context.velvatixContext.CurrentBECode %>_EXT e 
                                    ON m.MVMNT_REF=e.MVMNT_REF AND m.MVMNT_LINE=e.MVMNT_LINE WHERE 
    m.ITEM_CODE = @ItemCode AND m.LOCATION = @Location AND m.RI_IND = 'R' AND 
    (m.STATUS = '<%= IA.Posted %>' OR  m.STATUS = '<%= IA.Saved %>')                                   
                          </script>
            sql = xsql.Value
            ret = Csla.DataPortal.Fetch(Of IAList)(FilterCriteria.NewWithSQLText(sql, params))
        End If
        DecorateAnalysisDescription(ret)
        Return ret
    End Function
    ''' <summary>
    ''' Matches BATCH_NO after casting it to INT, and only rows whose LINKED_TEXT is empty. This
    ''' getter calls the data portal directly, so its lines get no analysis descriptions.
    ''' </summary>
    Public Shared Function GetIAListByBatchNo(ByVal BatchNo As String) As IAList
        Dim params As New Dictionary(Of String, Object) From {{"@BatchNo", BatchNo}}
        Dim xsql = <script> SELECT m.*,e.* FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> m LEFT OUTER JOIN SMMFMOV<%= Context.velvatixContext.CurrentBECode %>_EXT e 
                                    ON m.MVMNT_REF=e.MVMNT_REF AND m.MVMNT_LINE=e.MVMNT_LINE
                              WHERE CAST(m.BATCH_NO AS INT) = @BatchNo AND m.[LINKED_TEXT] = ''
</script>

        Dim sql = xsql.Value
        Return Csla.DataPortal.Fetch(Of IAList)(FilterCriteria.NewWithSQLText(sql, params))
    End Function
    ''' <summary>
    ''' Sets the ITEM_CODE entry in the caller's dictionary, or its lower-case form if that key is
    ''' already present, which changes the dictionary that was passed in. A null dictionary is
    ''' replaced with a new one.
    ''' </summary>
    Public Shared Function GetIAListByItemCode(ByVal ItemCode As String, Optional dic As Dictionary(Of String, String) = Nothing) As IAList
        If dic Is Nothing Then dic = New Dictionary(Of String, String)
        If dic.ContainsKey("ITEM_CODE") Then
            dic("ITEM_CODE") = ItemCode
        ElseIf dic.ContainsKey("item_code") Then
            dic("item_code") = ItemCode
        Else
            dic.Add("ITEM_CODE", ItemCode)
        End If
        Dim qd As SQLBuilder.QD = SQLBuilder.QDFactory.Movement.BuildIAByDic(dic)
        Return GetIAListByQD(qd)
    End Function
    Public Shared Function GetIAListByLocation(ByVal Location As String) As IAList
        Dim params As New Dictionary(Of String, Object) From {{"@Location", Location.Trim}}
        Dim xsql = <script>
                                              SELECT m.*,e.* FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> m LEFT OUTER JOIN SMMFMOV<%= Context.velvatixContext.CurrentBECode %>_EXT e 
                                ON m.MVMNT_REF=e.MVMNT_REF AND m.MVMNT_LINE=e.MVMNT_LINE WHERE m.LOCATION = @Location 
                          </script>

        Dim sql = xsql.Value
        Return GetIAListBySQLText(sql, params)
    End Function
    Public Shared Function GetIAListByMvmntRef(ByVal MvmntRef As String) As IAList
        Dim params As New Dictionary(Of String, Object) From {{"@MvmntRef", MvmntRef.TrimEnd()}}
        Dim xsql = <script>
                                              SELECT m.*,e.* FROM SMMFMOV<%= Context.velvatixContext.CurrentBECode %> m LEFT OUTER JOIN SMMFMOV<%= Context.velvatixContext.CurrentBECode %>_EXT e 
                                ON m.MVMNT_REF=e.MVMNT_REF AND m.MVMNT_LINE=e.MVMNT_LINE WHERE m.MVMNT_REF = @MvmntRef 
                          </script>
        Dim sql = xsql.Value
        Return GetIAListBySQLText(sql, params)
    End Function
    ''' <summary>
    ''' Period is a starting period: FilterFrom is set and FilterTo is left empty. Movement types
    ''' are joined with commas into the builder's filter text, and an empty type list skips that
    ''' filter. An empty ItemCode means all items.
    ''' </summary>
    Public Shared Function GetItemMvmntByPeriod(Period As String, ByVal mtypes As IEnumerable(Of String), Optional ItemCode As String = "") As IAList
        Dim sql As String = String.Empty
        'Period as Starting Period
        Dim qd = SQLBuilder.QDFactory.Movement.BuildAverageUpdateList()
        Dim p1 = New SQLBuilder.Field("", "_ME\PERIOD", "SPN", "", False)
        p1.FilterFrom = Period
        p1.FilterTo = ""
        qd.AddFilter(p1)
        If mtypes.Count > 0 Then
            Dim mtypestr As String = String.Join(",", mtypes.ToArray)
            Dim p2 As New SQLBuilder.Field("", "_ME\MVMNT_TYPE", "", "", False)
            p2.FilterFrom = String.Format("<<{0}", mtypestr)
            p2.FilterTo = "z"
            qd.AddFilter(p2)
        End If
        If Not String.IsNullOrEmpty(ItemCode) Then
            Dim p3 As New SQLBuilder.Field("", "_ME\ITEM_CODE", "", "", False)
            p3.FilterFrom = ItemCode
            p3.FilterTo = ""
            qd.AddFilter(p3)
        End If
        sql = qd.BuildSQL("", "")
        Return GetIAListBySQLText(sql)
    End Function
    Public Shared Function GetIAListByWorkOrd(ByVal WorkOrdRef As String) As IAList
        ' An empty or null work-order ref returns an empty list without querying.
        If String.IsNullOrEmpty(WorkOrdRef) Then Return New IAList()

        Dim qd = SQLBuilder.QDFactory.Movement.BuildIAByDic(Nothing)
        Dim fld = New SQLBuilder.Field("", "_ME\MEX\WORK_ORD", "", "", False)
        fld.FilterFrom = velvatix.Helper.StrUtilities.Nz(WorkOrdRef, "!")
        qd.AddFilter(fld)

        Return GetIAListByQD(qd)
    End Function
    Public Shared Function GetIAListByQD(_QD As SQLBuilder.QD, Optional dic As Dictionary(Of String, String) = Nothing) As IAList
        ' Works on a clone, so the filters and the work-order fields added here do not change the
        ' caller's query definition. The WORK_ORD and WORK_ORD_LINE fields are added to the
        ' selection only when they are not already there.
        Dim qd = _QD.Clone()
        qd.AddFilterDictionary(dic)
        Dim fld1 As New SQLBuilder.Field("", "_ME\MEX\WORK_ORD", "", "", False)
        Dim fld2 As New SQLBuilder.Field("", "_ME\MEX\WORK_ORD_LINE", "", "", False)
        If Not qd.Selected.Contains(fld1) Then qd.AddSelectedField(fld1)
        If Not qd.Selected.Contains(fld2) Then qd.AddSelectedField(fld2)
        Dim sql As String = qd.BuildSQL("", "")
        Return GetIAListBySQLText(sql)

    End Function
    Public Shared Function GetByDic(ByVal _dic As Dictionary(Of String, String)) As IAList
        ' A null or empty dictionary returns an empty list instead of running an unfiltered query.
        If _dic Is Nothing OrElse _dic.Count = 0 Then Return NewIAList()
        Dim qd = SQLBuilder.QDFactory.Movement.BuildIAByDic(_dic)
        Return GetIAListByQD(qd)
    End Function
    Public Shared Function GetIAListBySQLText(ByVal SqlText As String) As IAList
        Dim ret = Csla.DataPortal.Fetch(Of IAList)(FilterCriteria.NewWithSQLText(SqlText))
        DecorateAnalysisDescription(ret)
        Return ret
    End Function
    Private Shared Function GetIAListBySQLText(ByVal SqlText As String, ByVal Parameters As Dictionary(Of String, Object)) As IAList
        Dim ret = Csla.DataPortal.Fetch(Of IAList)(FilterCriteria.NewWithSQLText(SqlText, Parameters))
        DecorateAnalysisDescription(ret)
        Return ret
    End Function
    ''' <summary>
    ''' Loads the batch and calls AllocateMe on each of its lines in turn, all sharing one Tracer.
    ''' Tracer is passed ByRef, so a caller that passes Nothing gets back the new builder. If the
    ''' batch is empty, the method returns before Tracer is created.
    ''' </summary>
    Public Shared Sub ProcessAllocation(ByVal BatchNo As String, ByRef Tracer As Text.StringBuilder, Optional scope As List(Of IA) = Nothing)
        Dim MovementIAList As IAList = GetIAListByBatchNo(BatchNo)
        If MovementIAList.Count = 0 Then Return
        If Tracer Is Nothing Then Tracer = New System.Text.StringBuilder
        For Each ia_line As IA In MovementIAList
            ia_line.AllocateMe(Tracer, Nothing, scope)
        Next

    End Sub
    ''' <summary>
    ''' Fills the ten analysis description fields only when InfoListSize is positive and the list is
    ''' no larger than it. For example, with a size of 500, a 800-row result gets no descriptions.
    ''' Each of the ten lookup dictionaries is built once per call, and a code that is missing from
    ''' its dictionary leaves the description unchanged.
    ''' </summary>
    Private Shared Sub DecorateAnalysisDescription(ret As IAList)
        If ret Is Nothing OrElse ret.Count = 0 Then Return
        Dim noil As Integer = spcExtensions.InfoListSize
        If noil > 0 AndAlso ret.Count <= noil Then

            Dim MSource0 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM0")
            Dim MSource1 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM1")
            Dim MSource2 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM2")
            Dim MSource3 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM3")
            Dim MSource4 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM4")
            Dim MSource5 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM5")
            Dim MSource6 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM6")
            Dim MSource7 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM7")
            Dim MSource8 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM8")
            Dim MSource9 = LinkSources.DetectInfoDictionaryBySourceCode("AnalM9")

            For Each line In ret
                If MSource0.ContainsKey(line.AnalM0) Then line._analDescM0 = MSource0(line.AnalM0)
                If MSource1.ContainsKey(line.AnalM1) Then line._analDescM1 = MSource1(line.AnalM1)
                If MSource2.ContainsKey(line.AnalM2) Then line._analDescM2 = MSource2(line.AnalM2)
                If MSource3.ContainsKey(line.AnalM3) Then line._analDescM3 = MSource3(line.AnalM3)
                If MSource4.ContainsKey(line.AnalM4) Then line._analDescM4 = MSource4(line.AnalM4)
                If MSource5.ContainsKey(line.AnalM5) Then line._analDescM5 = MSource5(line.AnalM5)
                If MSource6.ContainsKey(line.AnalM6) Then line._analDescM6 = MSource6(line.AnalM6)
                If MSource7.ContainsKey(line.AnalM7) Then line._analDescM7 = MSource7(line.AnalM7)
                If MSource8.ContainsKey(line.AnalM8) Then line._analDescM8 = MSource8(line.AnalM8)
                If MSource9.ContainsKey(line.AnalM9) Then line._analDescM9 = MSource9(line.AnalM9)
            Next
        End If
    End Sub

#Region " Data Access & Factory Methods "
    ''' <summary>
    ''' Must be serializable because it travels through the CSLA data portal as the fetch criteria.
    ''' Passing null parameters keeps the empty dictionary.
    ''' </summary>
    <Serializable()> _
    Private Class FilterCriteria
        Public _SQLText As String = String.Empty
        Public _Parameters As New Dictionary(Of String, Object)
        Public Sub New()

        End Sub
        Public Shared Function NewWithSQLText(SQLText As String, Optional Parameters As Dictionary(Of String, Object) = Nothing) As FilterCriteria
            Dim tmp = New FilterCriteria
            tmp._SQLText = SQLText
            If Parameters IsNot Nothing Then tmp._Parameters = Parameters
            Return tmp
        End Function
    End Class
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FilterCriteria)
        ' List-changed events are switched off while rows are added, and switched back on after
        ' the connection closes.
        Me.RaiseListChangedEvents = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            ExecuteFetch(cn, criteria)
        End Using
        Me.RaiseListChangedEvents = True
    End Sub
    Private Sub ExecuteFetch(ByVal cn As SqlClient.SqlConnection, criteria As FilterCriteria)
        Using cm As SqlClient.SqlCommand = cn.CreateSQLCommand()
            cm.CommandText = criteria._SQLText
            For Each p In criteria._Parameters
                ' Null parameter values are sent as empty strings. SafeDataReader turns database
                ' nulls into default values before each row is turned into a line.
                cm.Parameters.AddWithValue(p.Key, If(p.Value, String.Empty))
            Next
            Using dr As New Csla.Data.SafeDataReader(cm.ExecuteReader)
                While dr.Read()
                    Me.Add(IA.GetIA(dr))
                End While
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Writes each line in list order, inserting new lines and updating existing ones, with this
    ''' list passed as the parent. The deleted list is not processed here.
    ''' </summary>
    Protected Overrides Sub DataPortal_Update()
        Me.RaiseListChangedEvents = False
        Using cn As New SqlClient.SqlConnection(Database.LanletecConnection)
            cn.Open()
            For Each item As IA In Me
                If item.IsNew Then
                    item.Insert(cn, Me)
                Else
                    item.Update(cn, Me)
                End If
            Next
        End Using
        Me.RaiseListChangedEvents = True
    End Sub
    ''' <summary>
    ''' Used when the list is saved inside another connection. Lines with an SQuantity of 0 are
    ''' removed first. The deleted list is then cleared without writing any deletes, and a single
    ''' log entry is written if it held anything. The remaining lines are then inserted or updated
    ''' with the given parent.
    ''' </summary>
    Friend Overloads Sub Update(ByVal cn As SqlClient.SqlConnection, parent As IAList)

        Me.RaiseListChangedEvents = False
        Dim removedLines As New List(Of IA)
        For Each line As IA In Me
            If line.SQuantity = 0 Then removedLines.Add(line)
        Next
        For Each dl As IA In removedLines
            Me.RemoveItem(IndexOf(dl))
        Next
        For Each dl As IA In Me.DeletedList
            TextLogger.Log("Delete movement transaction is disable")
            Exit For
        Next
        Me.DeletedList.Clear()
        For Each item As IA In Me
            If item.IsNew Then
                item.Insert(cn, parent)
            Else
                item.Update(cn, parent)
            End If
        Next
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

#Region " IQueryWorkSheet "

    Public Function CommandOf(shortcut As String) As String Implements SQLBuilder.IQueryWorkSheet.CommandOf
        Return Action.CommandOf(shortcut)

    End Function

    Public Function ExtendedDescriptn() As String Implements SQLBuilder.IQueryWorkSheet.ExtendedDescriptn
        Return "Inventory Allocation"
    End Function

    Public Function IconName() As String Implements SQLBuilder.IQueryWorkSheet.IconName
        Return "IA"
    End Function

    Public Function IsolatedFileName() As String Implements SQLBuilder.IQueryWorkSheet.IsolatedFileName
        Return "InventoryAllocation"
    End Function

    Public Function myCommands() As String() Implements SQLBuilder.IQueryWorkSheet.myCommands
        Return New String() {"Amend", "Split", "PostRevision", "|", "Document", "TransferOut"}
    End Function

    Public Function myFullName() As String Implements SQLBuilder.IQueryWorkSheet.myFullName
        Return Me.GetType().ToString()
    End Function

    ''' <summary>
    ''' Revise is to post new and unsaved changes to a new IAList
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PostRevision(Optional ByVal zPost As Boolean = False) As Object Implements SQLBuilder.IQueryWorkSheet.PostRevision
        ' Rejects a list that is invalid or has no changes, using the resource strings for
        ' NotValid and NotDirty.
        If Not Me.IsValid Then Throw New System.Exception(SatResourceProxy.ResStr(STR_NotValid))
        If Not Me.IsDirty Then Throw New System.Exception(SatResourceProxy.ResStr(STR_NotDirty))
        Dim newlist As New IAList

        ' Only new or changed lines go into the revision list. Its Save result gives the returned
        ' count, so the unchanged lines in Me are not written again.
        For Each ia_line As IA In Me
            If Not (ia_line.IsNew OrElse ia_line.IsDirty) Then Continue For
            newlist.AddNewLine(ia_line)
        Next
        newlist.ApplyEdit()
        Return newlist.Save().Count
    End Function

    Public Sub UnlockAll() Implements SQLBuilder.IQueryWorkSheet.UnlockAll
    End Sub

#End Region

    ''' <summary>
    ''' Reuses the first existing total line if there is one, and otherwise creates one and appends
    ''' it, so repeated calls keep a single total line up to date.
    ''' </summary>
    Public Sub AddTotalLine()
        Dim totalline = From line In Me Where line._isTotalLine

        If totalline.Count > 0 Then
            CalculateTotal(totalline(0))
        Else
            Dim line As IA = IA.NewTotalLine()
            CalculateTotal(line)
            Me.Add(line)
        End If
    End Sub
    Private Sub CalculateTotal(totalline As IA)
        ' Total lines are left out of the sums, so recalculating does not add the previous total
        ' to itself.
        Dim total = (From line In Me Where Not (line._isTotalLine))
        Dim ntal = New With { _
            .amt = total.Sum(Function(line As IA) line.MvmntValue), _
            .r = total.Sum(Function(line As IA) line.Received), _
            .i = total.Sum(Function(line As IA) line.Issued), _
            .Value4 = total.Sum(Function(line As IA) line.Val04), _
            .Value5 = total.Sum(Function(line As IA) line.Val05), _
            .Oth = total.Sum(Function(line As IA) line.TxnAmount)}
        ' SetTotalValue takes the sums in the order amount, TxnAmount, Val04, Val05, received,
        ' issued, which differs from the order in which they are built above.
        totalline.SetTotalValue(ntal.amt, ntal.Oth, ntal.Value4, ntal.Value5, ntal.r, ntal.i)
    End Sub
    Private Sub IAList_RemovingItem(sender As Object, e As Csla.Core.RemovingItemEventArgs)
        Dim _IA As IA = DirectCast(e.RemovingItem, IA)
        _IA.DeleteWorkOrderMovement()

    End Sub
End Class
End Namespace
