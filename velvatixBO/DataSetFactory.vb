' Turns database queries and in-memory documents into lists of DataTables for report templates.
' Most public methods run a main QD through FlexelReporter.QD2Datatable as the main band. They
' then add companion tables, either from a private qdXX builder filtered on the same code range or
' from a clone of the main QD cut down to one grouped key column. A parameters table comes from
' FlexelReporter.QD2Parameters. For journals and movements held in memory, a listing query gives
' the column layout and a Fill_DT_From_* routine writes one row per line object. Calendar methods
' build date grids without any query, and table order and names differ per method.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Globalization
Imports velvatix.Helper
Imports velvatix.BO.PB
Imports System.Text.RegularExpressions

Partial Public Class DataSetFactory


#Region "A) Account's service"

    ''' <summary>
    ''' Returns a list holding one table named "dummy", with no columns and no rows, so a caller
    ''' gets a non-empty list of tables without any query being run.
    ''' </summary>
    Public Shared Function GetFakeDataset() As List(Of DataTable)
        Dim dt As New DataTable("dummy")
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        Return _DtList
    End Function

    ''' <summary>
    ''' Builds the bank-details query used by the account and client datasets: a QD obtained from
    ''' QD.NewQD under the name "qdBK", with a fixed set of BK fields selected and no filter. Each
    ''' caller adds its own BK\BANK_CODE filter after calling this. Every private builder in this
    ''' class sets Share to False and Descriptn to "System" in the same way.
    ''' </summary>
    Private Shared Function qdBK() As velvatix.BO.SQLBuilder.QD
        Dim _qd As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QD.NewQD("qdBK")
        With _qd
            .AnalQ0 = "BK"
            .Descriptn = "System"
            .Share = False
            ' The selected fields fix the columns of the bank table. Fill_DT_From_J and
            ' Fill_DT_From_JI write columns of the same names (LOOKUP, BANK, BRANCH, SORT_CODE and
            ' the rest) into each journal row from BKInfo.
            .AddSelectedField("BK\BANK_CODE")
            .AddSelectedField("BK\BANK_SEQUENCE")
            .AddSelectedField("BK\LOOKUP")
            .AddSelectedField("BK\UPDATED")
            .AddSelectedField("BK\BANK")
            .AddSelectedField("BK\BRANCH")
            .AddSelectedField("BK\SORT_CODE")
            .AddSelectedField("BK\ACC_NAME")
            .AddSelectedField("BK\ACC_NUM")
            .AddSelectedField("BK\TRANS_LIMIT")
            .AddSelectedField("BK\TRANS_REF")
            .AddSelectedField("BK\FIRST_PAYMENT")
            .AddSelectedField("BK\COMMENTS")
            .AddSelectedField("BK\ADDRESS_CODE")
        End With
        Return _qd
    End Function

    ''' <summary>
    ''' Client query built like qdBK. Selecting "*" means the CLIENT table takes whatever columns
    ''' the CL source exposes, so its shape follows that source without any change here.
    ''' </summary>
    Private Shared Function qdCL() As velvatix.BO.SQLBuilder.QD
        Dim _qd As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QD.NewQD("qdCL")
        With _qd
            .AnalQ0 = "CL"
            .Descriptn = "System"
            .Share = False
            .AddSelectedField("*")
        End With
        Return _qd
    End Function

    ''' <summary>
    ''' Address query built like qdCL with "*". The debtor and creditor datasets filter it on
    ''' NA\ADD_CODE with the client code, so the ADDRESS table holds records keyed by that same
    ''' code.
    ''' </summary>
    Private Shared Function qdNA() As velvatix.BO.SQLBuilder.QD
        Dim _qd As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QD.NewQD("qdNA")
        With _qd
            .AnalQ0 = "NA"
            .Descriptn = "System"
            .Share = False
            .AddSelectedField("*")
        End With
        Return _qd
    End Function

    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetAQDataset(ByVal _accntCode As String, Optional ByVal _toAccntCode As String = "") As List(Of DataTable)
        ' Lists accounts from one code to another, with a bank table for the same codes. An empty
        ' start code raises a business-rule stop through ExceptionThower before any query runs. An
        ' empty end code collapses the range to the start code, so GetAQDataset("C100") filters
        ' C100 to C100. Only the start code goes through TrimEnd; the end code reaches both
        ' filters as given.
        If String.IsNullOrEmpty(_accntCode) Then ExceptionThower.BusinessRuleStop("Querying Account Code is empty")
        If String.IsNullOrEmpty(_toAccntCode) Then _toAccntCode = _accntCode
        ' 1) Prepare additional INFO if existed
        Dim qdBK = DataSetFactory.qdBK()
        ' The bank query is filtered on the same range as the account listing, because here
        ' BK\BANK_CODE is compared with account codes, so bank rows are matched by account code.
        qdBK.AddFilter("BK\BANK_CODE", "", _accntCode.TrimEnd(), _toAccntCode)
        Dim dtBK = qdBK.Extract()
        ' Tables in the returned list are told apart by TableName. GetALDataset also names its
        ' bank table "BANK_CODE", while the debtor and creditor datasets use "BANK".
        dtBK.TableName = "BANK_CODE"
        ' 2) return the actual data
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.BuildAccountListing
        ' BuildAccountListing may come with filters of its own. Clearing them leaves the
        ' account-code range below as the only restriction on the rows.
        _qd.Filters.Clear()
        _qd.AddFilter("LA\ACCNT_CODE", "", _accntCode.TrimEnd, _toAccntCode)
        ' QD2Datatable runs the query into the main table and QD2Parameters describes the same
        ' _qd, so both reflect the range just set. A filter added after these calls would reach
        ' neither table.
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"
        Dim dtPatam = FlexelReporter.QD2Parameters(_qd)
        ' Order here is data, parameters, bank. The debtor and creditor datasets put the
        ' parameters table last instead, so code that reads the list by index must follow each
        ' method's own order.
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtPatam)
        _DtList.Add(dtBK)
        Return _DtList
    End Function

    ''' <summary>
    ''' Lists the debit accounts of one client together with the client's bank, CL and NA records.
    ''' The client is matched on an analysis column chosen from the ledger definition, not on the
    ''' account code. With ClientND "t3" the filter field becomes LA\ANAL_T3. The bank, client and
    ''' address tables are each filtered on the client code as a single start value with an empty
    ''' end.
    ''' </summary>
    Public Shared Function GetDebtorDataset(ByVal _clientCode As String) As List(Of DataTable)
        ' ClientND is upper-cased so the field name built below uses a capital letter: "t3"
        ' becomes "T3" and the field reads LA\ANAL_T3.
        Dim Td As String = LA.LDInfo.GetLDInfo.ClientND.ToUpper
        ' Without a client analysis code there is no column to match the client on, so a
        ' business-rule stop is raised before any query is built.
        If String.IsNullOrEmpty(Td) Then
            ExceptionThower.BusinessRuleStop("No T-Code is used as Client Code. Check Ledger Definition")
        End If
        ' The client-code check comes after the ledger check, so when both are missing the ledger
        ' message is raised first.
        If String.IsNullOrEmpty(_clientCode) Then ExceptionThower.BusinessRuleStop("Querying Client Code is empty")

        Dim qdBK = DataSetFactory.qdBK()
        ' The bank, client and address lookups all take the trimmed client code as the start value
        ' and an empty end value. GetAQDataset passes a full range instead.
        qdBK.AddFilter("BK\BANK_CODE", "", _clientCode.TrimEnd(), "")
        Dim dtBK = qdBK.Extract()
        ' Named "BANK" here, not "BANK_CODE" as in GetAQDataset and GetALDataset. A consumer that
        ' looks tables up by name must use the name of the method it called.
        dtBK.TableName = "BANK"

        Dim qdCL = DataSetFactory.qdCL()
        qdCL.AddFilter("CL\ADB_CODE", "", _clientCode.TrimEnd(), "")
        Dim dtCL = qdCL.Extract()
        dtCL.TableName = "CLIENT"

        Dim qdNA = DataSetFactory.qdNA()
        qdNA.AddFilter("NA\ADD_CODE", "", _clientCode.TrimEnd(), "")
        Dim dtNA = qdNA.Extract()
        dtNA.TableName = "ADDRESS"

        ' 2) return the actual data
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.BuildAccountListing()
        ' Filters from BuildAccountListing are cleared, then exactly two are added, the client
        ' analysis column and the account type, and both restrict the same listing.
        _qd.Filters.Clear()
        ' The client code goes in untrimmed here, while the bank, client and address filters above
        ' use TrimEnd. A code with trailing spaces therefore reaches the two filter sets in
        ' different forms.
        _qd.AddFilter(String.Format("LA\ANAL_{0}", Td), "", _clientCode, String.Empty)
        ' This account-type value is the only line that differs from GetCreditorDataset, which
        ' passes "C" in place of "D".
        _qd.AddFilter("LA\CA\ACCNT_TYPE", "", "D", String.Empty)
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"
        Dim dtPatam = FlexelReporter.QD2Parameters(_qd)
        ' Order is data, BANK, CLIENT, ADDRESS, parameters; the creditor dataset uses the same
        ' order.
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtBK)
        _DtList.Add(dtCL)
        _DtList.Add(dtNA)
        _DtList.Add(dtPatam)
        Return _DtList
    End Function

    ''' <summary>
    ''' Mirror of GetDebtorDataset with the account-type filter set to "C". It makes the same
    ''' ledger-definition check, builds the same bank, client and address tables keyed on the client
    ''' code, and returns the tables in the same order.
    ''' </summary>
    Public Shared Function GetCreditorDataset(ByVal _clientCode As String) As List(Of DataTable)
        Dim Td As String = LA.LDInfo.GetLDInfo.ClientND.ToUpper
        If String.IsNullOrEmpty(Td) Then
            ExceptionThower.BusinessRuleStop("No T-Code is used as Client Code. Check Ledger Definition")
        End If
        If String.IsNullOrEmpty(_clientCode) Then ExceptionThower.BusinessRuleStop("Querying Client Code is empty")

        Dim qdBK = DataSetFactory.qdBK()
        qdBK.AddFilter("BK\BANK_CODE", "", _clientCode.TrimEnd(), "")
        Dim dtBK = qdBK.Extract()
        dtBK.TableName = "BANK"

        Dim qdCL = DataSetFactory.qdCL()
        qdCL.AddFilter("CL\ADB_CODE", "", _clientCode.TrimEnd(), "")
        Dim dtCL = qdCL.Extract()
        dtCL.TableName = "CLIENT"

        Dim qdNA = DataSetFactory.qdNA()
        qdNA.AddFilter("NA\ADD_CODE", "", _clientCode.TrimEnd(), "")
        Dim dtNA = qdNA.Extract()
        dtNA.TableName = "ADDRESS"

        ' 2) return the actual data
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.BuildAccountListing()
        _qd.Filters.Clear()
        _qd.AddFilter(String.Format("LA\ANAL_{0}", Td), "", _clientCode, String.Empty)
        ' This "C" is the only value that differs from the debtor version; a change to either
        ' method needs the same change in the other.
        _qd.AddFilter("LA\CA\ACCNT_TYPE", "", "C", String.Empty)
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"
        Dim dtPatam = FlexelReporter.QD2Parameters(_qd)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtBK)
        _DtList.Add(dtCL)
        _DtList.Add(dtNA)
        _DtList.Add(dtPatam)
        Return _DtList
    End Function

    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetALDataset(ByRef _LA As SQLBuilder.QD, Optional ByVal BandName As String = "data") As List(Of DataTable)
        ' Works from a query built by the caller. MakeUp_LAReportBase receives it ByRef and runs
        ' first, so the filter scan below sees the query as adjusted. Each filter whose MyCode is
        ' ACCNT_CODE copies its from and to values onto the bank query. With no such filter the
        ' bank query runs unfiltered, and with several, each one is added. The main band takes
        ' BandName, "data" by default.
        SQLBuilder.QDFactory.MakeUp_LAReportBase(_LA)
        Dim qdBK = DataSetFactory.qdBK()
        ' Filters are matched on MyCode alone, so an account-code filter stored under another code
        ' is not carried over to the bank table.
        For Each fld In _LA.Filters
            If fld.MyCode = "ACCNT_CODE" Then
                qdBK.AddFilter("BK\BANK_CODE", "", fld.FilterFrom, fld.FilterTo)
            End If
        Next
        Dim dtBK = qdBK.Extract()
        dtBK.TableName = "BANK_CODE"
        ' 2) Return the actual data
        Dim dt = FlexelReporter.QD2Datatable(_LA)
        dt.TableName = BandName
        ' Parameters come from the caller's query after MakeUp_LAReportBase, so they describe the
        ' filters actually used for the main band.
        Dim dtParam = FlexelReporter.QD2Parameters(_LA)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtParam)
        _DtList.Add(dtBK)
        Return _DtList
    End Function

    ''' <summary>
    ''' Builds the same account-range listing as GetAQDataset, with the same empty-code rules, and
    ''' hands it to GetALVASDataset with band name "data". No bank table is built here.
    ''' </summary>
    Public Shared Function GetAQVASDataset(ByVal _accntCode As String, Optional ByVal _toAccntCode As String = "") As List(Of DataTable)
        If String.IsNullOrEmpty(_accntCode) Then ExceptionThower.BusinessRuleStop("Querying Account Code is empty")
        If String.IsNullOrEmpty(_toAccntCode) Then _toAccntCode = _accntCode
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.BuildAccountListing()
        _qd.Filters.Clear()
        _qd.AddFilter("LA\ACCNT_CODE", "", _accntCode.TrimEnd, _toAccntCode)
        Return GetALVASDataset(_qd, "data")
    End Function


    ''' <summary>
    ''' Collapses ALVAS lines that share the group keys into one line. AMOUNT and OTHER_AMT become
    ''' the group sums, TRANS_DATE comes from the first line of the group, and DESCRIPTN joins the
    ''' distinct descriptions with ", ". For example, two lines of journal 12, reference R1, account
    ''' A with amounts 10 and 5 become one line of 15. A Nothing list gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Private Shared Function ShrinkList(ByVal plist As List(Of BO.LA.ALVAS)) As List(Of BO.LA.ALVAS)
        Dim ReturnList As New List(Of BO.LA.ALVAS)
        If Not plist Is Nothing Then

            ' The group keys are JRNAL_NO, TREFERENCE, ACCNT_CODE, PERIOD, D_C, TKDU and HOLD_REF.
            ' Lines that differ in any one of them stay in separate output lines, for example the
            ' same journal and account in another period.
            Dim grp = From line In plist _
            Group line By line.JRNAL_NO, line.TREFERENCE, line.ACCNT_CODE, _
                     line.PERIOD, line.D_C, line.TKDU, line.HOLD_REF Into transGroup = Group, _
                                             total = Sum(line.AMOUNT), totalO = Sum(line.OTHER_AMT)
            For Each plst In grp
                Dim vLine As New LA.ALVAS
                vLine.TREFERENCE = plst.TREFERENCE
                vLine.PERIOD = plst.PERIOD
                ' The date is taken from the group's first line, so differing dates inside one
                ' group are not kept. Fields not copied here keep the values a new ALVAS starts
                ' with.
                vLine.TRANS_DATE = plst.transGroup.First.TRANS_DATE
                vLine.ACCNT_CODE = plst.ACCNT_CODE
                vLine.AMOUNT = plst.total
                vLine.OTHER_AMT = plst.totalO
                vLine.D_C = plst.D_C
                vLine.JRNAL_NO = plst.JRNAL_NO
                vLine.TKDU = plst.TKDU
                vLine.HOLD_REF = plst.HOLD_REF

                ' Descriptions are de-duplicated before joining, so lines described Rent, Rent and
                ' Fee give the two texts Rent and Fee joined by a comma.
                Dim arr = (From l In plst.transGroup _
                            Let tStr = l.DESCRIPTN _
                            Select tStr Distinct).ToArray
                vLine.DESCRIPTN = String.Join(", ", arr)

                ReturnList.Add(vLine)
            Next
        End If
        Return ReturnList
    End Function

    ''' <summary>
    ''' Add a total line to opposite top line if required.
    ''' It alters a current list of TF_Inteface - passed ByRef
    ''' as its result...
    ''' </summary>
    ''' <param name="pList">TF_Inteface mapped list</param>
    ''' <remarks></remarks>
    Private Shared Sub Add_TKDU_Line_for_undetermined_trans(ByRef pList As List(Of BO.LA.ALVAS))
        ' Pairs ledger lines that have no TKDU with their counterpart lines in the same journals.
        ' Lines with a null or empty TKDU are collected; lines that already hold a TKDU are left
        ' as they are. The list is materialised with ToList before pList grows below, so lines
        ' added later are not picked up. Unmatched lines are flagged, and matched lines get an
        ' offset plus one generated line per partner appended to pList.
        Dim TKDUList = (From tkdLine In pList _
                        Where String.IsNullOrEmpty(tkdLine.TKDU)
                        ).ToList
        ' With nothing to pair, the method returns before any database call.
        If TKDUList.Count = 0 Then Exit Sub

        ' Distinct journal numbers are joined for the IN list, so lines of journals 5, 5 and 9
        ' give "5,9". The "''" fallback keeps the IN list from being empty.
        Dim JrnalNoesStr = (From j In TKDUList Select CStr(j.JRNAL_NO) Distinct).ToArray
        Dim JNos = If(JrnalNoesStr.Count > 0, String.Join(",", JrnalNoesStr), "''")

        Dim CodesStr As String = Nothing
        ' Accounts of type "M" are quoted for the NOT IN list, with single quotes doubled. A code
        ' AB'C becomes 'AB''C' and stays one SQL string literal.
        Dim CAList = (From info As BO.LA.CAInfo In BO.LA.CAInfoList.GetCAInfoList() _
                                Where info.AccntType.Equals("M") _
                                Let tStr = String.Format("'{0}'", Replace(info.AccntCode, "'", "''")) _
                                Select tStr).ToList

        ' With no type "M" account, NOT IN ('') is used so the clause is still valid SQL.
        If CAList.Count = 0 Then
            CodesStr = "''"
        Else
            CodesStr = String.Join(",", CAList.ToArray)
        End If

        ' The SQL is assembled from CDATA text pieces. The table name is "SA", then the current
        ' ledger code with every "A" replaced by "L", then "FLDG" and the current BE code. Ledger
        ' "A1" with BE code "X" gives SAL1FLDGX. Rows are limited to the journals found above and
        ' to accounts outside the type "M" list.
        Dim xml As New System.Xml.Linq.XElement("Script", _
                   <s><![CDATA[
SELECT 
PERIOD, JRNAL_NO,TREFERENCE,ACCNT_CODE,AMOUNT,OTHER_AMT,D_C,HOLD_REF 
FROM SA]]></s>.Value & _
                                   velvatix.Helper.Context.velvatixContext.CurrentLDG.Replace("A", "L") & _
                                   "FLDG" & _
                                   velvatix.Helper.Context.velvatixContext.CurrentBECode & _
                                   <s><![CDATA[ 
                         WHERE [JRNAL_NO] IN (]]></s>.Value & JNos &
                                    <s><![CDATA[) AND NOT [ACCNT_CODE] IN(]]></s>.Value & CodesStr &
                                    <s><![CDATA[)
                      ]]></s>.Value)
        Dim paramStr As String = xml.Value
        ' The rows come back as ALVAS lines through Build_ALVAS_Lines, carrying the columns the
        ' SELECT names.
        Dim LAList = velvatix.BO.DataTableExtensions.Build_ALVAS_Lines(velvatix.Helper.SQLCommander.Extract(paramStr, "", 0))
        ' Shrinking merges partner rows that share all the grouping keys, so one line is generated
        ' per summed group rather than per raw row.
        LAList = DataSetFactory.ShrinkList(LAList)

        For Each TKDULine As LA.ALVAS In TKDUList
            ' The lambda below reads tl. It runs at once through ToList, so it matches against the
            ' current line.
            Dim tl As LA.ALVAS = TKDULine
            ' A partner has the same period, journal, reference and HOLD_REF as the TKDU-less
            ' line, but a different account and a different D_C.
            Dim corrList = LAList.Where(Function(rt) _
                rt.PERIOD = tl.PERIOD AndAlso _
                            rt.JRNAL_NO = tl.JRNAL_NO AndAlso _
                            rt.TREFERENCE = tl.TREFERENCE AndAlso _
                            rt.HOLD_REF = tl.HOLD_REF AndAlso _
                            rt.ACCNT_CODE <> tl.ACCNT_CODE AndAlso _
                            rt.D_C <> tl.D_C).ToList

            If corrList.Count = 0 Then
                ' No partner was found, so the line is only flagged and nothing is added for it.
                TKDULine._NoCorrespondingFound = True
            Else
                ' The offset is the sum of the partner amounts, so partners of 40 and 60 give 100.
                ' It is stored on the original line.
                Dim offset As Decimal = corrList.Sum(Function(al) al.AMOUNT)
                TKDULine._offset = offset
                ' pList grows while TKDUList, a separate list, is being iterated, so the generated
                ' lines are never scanned for partners themselves.
                For Each line In corrList
                    Dim ln As LA.ALVAS = line
                    With line
                        Dim tLine As New LA.ALVAS
                        tLine.PERIOD = TKDULine.PERIOD
                        tLine.JRNAL_NO = TKDULine.JRNAL_NO
                        tLine.TREFERENCE = TKDULine.TREFERENCE
                        tLine.ACCNT_CODE = TKDULine.ACCNT_CODE
                        tLine.HOLD_REF = TKDULine.HOLD_REF
                        tLine.D_C = TKDULine.D_C
                        tLine.DESCRIPTN = TKDULine.DESCRIPTN
                        tLine.TRANS_DATE = TKDULine.TRANS_DATE
                        ' Each generated line keeps the original line's keys, date and
                        ' description, but carries the partner's amounts with the sign flipped (40
                        ' becomes -40) and names the partner account in TKDU.
                        tLine.AMOUNT = .AMOUNT * (-1)
                        tLine.OTHER_AMT = .OTHER_AMT * (-1)
                        tLine.TKDU = .ACCNT_CODE
                        ' _original is set to "N" on every line created here; lines that came from
                        ' the caller keep their own value.
                        tLine._original = "N"

                        ' This line amount could be calculated ...
                        If Not TKDULine.CROSSCHECK = 0 Then
                            ' The generated line also carries the total offset only when the
                            ' original line's CROSSCHECK is non-zero.
                            tLine._offset = offset
                        End If
                        ' pList is passed ByRef, but the lines are added to the list object
                        ' itself, so the caller sees them either way.
                        pList.Add(tLine)
                    End With
                Next
            End If

        Next

    End Sub

#End Region

#Region "B) Journals"

    ''' <summary>
    ''' Lists one journal or a range of journal numbers. Integer.MaxValue as the end stands for no
    ''' end given and collapses the range to the start, so GetJQDataset(7) covers 7 to 7. Passing
    ''' Integer.MaxValue explicitly has the same effect. Returns data, a grouped journal table with
    ''' a LEDGER column, then parameters.
    ''' </summary>
    Public Shared Function GetJQDataset(ByVal _jrnalNo As Integer, Optional ByVal _toJrnalNo As Integer = Integer.MaxValue) As List(Of DataTable)
        If _toJrnalNo = Integer.MaxValue Then _toJrnalNo = _jrnalNo
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.BuildJournalListing()
        _qd.Filters.Clear()
        _qd.AddFilter("LA\JRNAL_NO", "N", _jrnalNo, _toJrnalNo)
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"
        Dim dtPatam = FlexelReporter.QD2Parameters(_qd)

        ' The clone is cut down to JRNAL_NO with grouping on, so it yields one row per distinct
        ' journal number among the rows its filters select.
        Dim _qdLDG = _qd.CloneQD("JRNAL_NO")

        _qdLDG.Selected.Clear()

        _qdLDG.AddSelectedField("LA\JRNAL_NO")
        _qdLDG._doGrouping = True

        ' LEDGER is a computed column whose expression is the current ledger code in single
        ' quotes. Ledger A1 gives the expression 'A1', so every journal row carries the same code.
        Dim fldLDG = New SQLBuilder.Field("", "LEDGER", "", "", False)
        fldLDG.Expression = String.Format("'{0}'", velvatix.Helper.Context.velvatixContext.CurrentLDG)
        _qdLDG.AddSelectedField(fldLDG)


        ' No TableName is set on this table, so it keeps whatever name QD2Datatable gives it.
        Dim dtLDG = FlexelReporter.QD2Datatable(_qdLDG)

        Dim DtList As New List(Of DataTable)
        DtList.Add(dt)
        DtList.Add(dtLDG)
        ' Parameters here describe _qd, the journal-range query, and they come last.
        DtList.Add(dtPatam)

        Return DtList
    End Function

    ''' <summary>
    ''' Prints a journal held in memory. The listing query, filtered on journal -1, only supplies
    ''' the column layout; Fill_DT_From_J clears its rows and writes one row per journal line. If pJ
    ''' or its Lines is Nothing, the fill returns at once and the table keeps whatever the -1 query
    ''' returned.
    ''' </summary>
    Public Shared Function GetJQDataset(ByVal pJ As velvatix.BO.LA.J) As List(Of DataTable)
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.BuildJournalListing()
        _qd.Filters.Clear()
        _qd.AddFilter("LA\JRNAL_NO", "N", -1, -1)
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"

        Fill_DT_From_J(dt, pJ)

        Dim _qdLDG = _qd.CloneQD("JRNAL_NO")
        _qdLDG.Filters.Clear()
        ' The clone's filters are replaced by the journal's own number with an empty end, so the
        ' journal table and the parameters describe this journal rather than -1.
        _qdLDG.AddFilter("LA\JRNAL_NO", "N", pJ.JrnalNo, "")

        _qdLDG.Selected.Clear()
        _qdLDG.AddSelectedField("LA\JRNAL_NO")
        _qdLDG._doGrouping = True

        Dim fldLDG = New SQLBuilder.Field("", "LEDGER", "", "", False)
        ' LEDGER depends on the journal's status. A held journal shows HOLD and a new one shows
        ' NEW,EDITING, both as quoted literals. Any other status uses pJ._LDG as the expression
        ' exactly as stored, with no quotes added.
        If pJ._status = BO.LA.JStatus.Hold Then
            fldLDG.Expression = "'HOLD'"
        ElseIf pJ._status = BO.LA.JStatus.NewJ Then
            fldLDG.Expression = "'NEW,EDITING'"

        Else
            fldLDG.Expression = pJ._LDG

        End If

        _qdLDG.AddSelectedField(fldLDG)

        Dim dtLDG = FlexelReporter.QD2Datatable(_qdLDG)
        ' Unlike the range overload, parameters here come from the journal-number clone, not from
        ' the -1 listing query.
        Dim dtPatam = FlexelReporter.QD2Parameters(_qdLDG)

        Dim DtList As New List(Of DataTable)
        DtList.Add(dt)
        DtList.Add(dtLDG)
        DtList.Add(dtPatam)

        Return DtList
    End Function


    ''' <summary>
    ''' Same layout as the in-memory journal overload of GetJQDataset, but for an import set. Rows
    ''' come from Fill_DT_From_JI, and LEDGER is always the literal NEW,IMPORTING.
    ''' </summary>
    Public Shared Function GetJIDataset(ByVal pJI As velvatix.BO.LA.JI) As List(Of DataTable)
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.BuildJournalListing()
        _qd.Filters.Clear()
        _qd.AddFilter("LA\JRNAL_NO", "N", -1, -1)
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"
        Fill_DT_From_JI(dt, pJI)

        Dim _qdLDG = _qd.CloneQD("JRNAL_NO")
        _qdLDG.Filters.Clear()
        _qdLDG.AddFilter("LA\JRNAL_NO", "N", pJI.JrnalNo, "")

        _qdLDG.Selected.Clear()
        _qdLDG.AddSelectedField("LA\JRNAL_NO")
        _qdLDG._doGrouping = True

        Dim fldLDG = New SQLBuilder.Field("", "LEDGER", "", "", False)

        fldLDG.Expression = "'NEW,IMPORTING'"

        _qdLDG.AddSelectedField(fldLDG)

        Dim dtLDG = FlexelReporter.QD2Datatable(_qdLDG)
        Dim dtPatam = FlexelReporter.QD2Parameters(_qdLDG)

        Dim DtList As New List(Of DataTable)
        DtList.Add(dt)
        DtList.Add(dtLDG)
        DtList.Add(dtPatam)

        Return DtList
    End Function


    ''' <summary>
    ''' Writes one row per JLine of the journal into _ds. Each row is built inside Try. If a lookup
    ''' or a field copy throws, the exception is logged and the partly filled row is still added,
    ''' with unset columns keeping their defaults. One failing line therefore leaves gaps instead of
    ''' stopping the fill.
    ''' </summary>
    Private Shared Sub Fill_DT_From_J(ByRef _ds As DataTable, _
    ByVal _j As BO.LA.J, Optional ByVal AppendExisting As Boolean = False)
        ' A missing journal or line list leaves the table untouched; it is not even cleared.
        If _j Is Nothing OrElse _j.Lines Is Nothing Then Exit Sub

        ' Existing rows are dropped unless AppendExisting is set; with it set, the new rows follow
        ' the old ones.
        If Not AppendExisting Then _ds.Clear()
        ' The four info-list caches are invalidated once, before the loop, not once per line.
        BO.LA.CAInfoList.InvalidateCache()
        BO.LA.NAInfoList.InvalidateCache()
        BO.FA.ARInfoList.InvalidateCache()
        BO.LA.BKInfoList.InvalidateCache()

        For Each el As velvatix.BO.LA.JLine In _j.Lines
            Dim r As DataRow = _ds.NewRow
            Try
                With el
                    ' The address and bank lookups depend on CAInfo. If the account lookup yields
                    ' Nothing, the address lookup throws before any column is set, and an empty
                    ' row is added.
                    Dim CAInfo = velvatix.BO.LA.CAInfoList.GetCAInfo(.AccntCode)
                    Dim NAInfo = velvatix.BO.LA.NAInfoList.GetNAInfo(CAInfo.AddCode)
                    Dim ARInfo = velvatix.BO.FA.ARInfoList.GetARInfo(.AssetCode)
                    ' Bank details are looked up by the account code together with the account's
                    ' default bank code.
                    Dim BKInfo = velvatix.BO.LA.BKInfoList.GetBKInfo(CAInfo.AccntCode, CAInfo.DefBankCode)

                    r("ACCNT_CODE") = .AccntCode.Trim
                    ' Each prefix column takes the first n characters of the untrimmed code, or an
                    ' empty string if the code is shorter. Code "AB" gives L1 "A", L2 "AB" and
                    ' empty L3 and L4. Code "C1 " with a trailing space gives L3 "C1 ", while
                    ' ACCNT_CODE itself holds the trimmed "C1".
                    r("ACCNT_CODE_L1") = Regex.Match(.AccntCode, "^.{1}").Value
                    r("ACCNT_CODE_L2") = Regex.Match(.AccntCode, "^.{2}").Value
                    r("ACCNT_CODE_L3") = Regex.Match(.AccntCode, "^.{3}").Value
                    r("ACCNT_CODE_L4") = Regex.Match(.AccntCode, "^.{4}").Value
                    ' Period and transaction date come from typed members. The string date fields
                    ' below are first parsed with SmartDate.StringToDate or
                    ' SmartPeriod.StringToPeriod and then converted with ToSunDate or toSunPeriod.
                    r("PERIOD") = .SPeriod.toSunPeriod
                    r("TRANS_DATE") = .SDate.DBValue

                    ' JRNAL_NO comes from the journal, not the line, so every row of one fill
                    ' carries the same number.
                    r("JRNAL_NO") = _j.JrnalNo
                    r("JRNAL_LINE") = .JrnalLine
                    r("AMOUNT") = .SAmount
                    r("D_C") = .D_C
                    r("ALLOCATION") = .Allocation
                    r("JRNAL_TYPE") = .JrnalType
                    r("JRNAL_SRCE") = .JrnalSrce
                    r("TREFERENCE") = .Treference
                    r("DESCRIPTN") = .Descriptn
                    r("ENTRY_DATE") = SmartDate.StringToDate(.EntryDate).ToSunDate
                    r("ENTRY_PRD") = SmartPeriod.StringToPeriod(.EntryPrd).toSunPeriod
                    r("DUE_DATE") = SmartDate.StringToDate(.DueDate).ToSunDate
                    r("ALLOC_REF") = .AllocRef
                    r("ALLOC_DATE") = SmartDate.StringToDate(.AllocDate).ToSunDate
                    r("ALLOC_PERIOD") = SmartPeriod.StringToPeriod(.AllocPeriod).toSunPeriod
                    r("ASSET_IND") = .AssetInd
                    r("ASSET_CODE") = .AssetCode
                    r("ASSET_SUB") = .AssetSub
                    r("CONV_CODE") = .ConvCode
                    r("CONV_RATE") = .ConvRate
                    r("OTHER_AMT") = .SOtherAmt
                    r("OTHER_DP") = .OtherDp
                    r("CLEARDOWN") = .Cleardown
                    ' Boolean flags become "Y" for True and an empty string for False.
                    r("REVERSAL") = If(.Reversal, "Y", "")
                    r("LOSS_GAIN") = .LossGain
                    r("ROUGH_FLAG") = If(.isRough, "Y", "")
                    r("IN_USE_FLAG") = .InUseFlag
                    r("ANAL_T0") = .AnalT0
                    r("ANAL_T1") = .AnalT1
                    r("ANAL_T2") = .AnalT2
                    r("ANAL_T3") = .AnalT3
                    r("ANAL_T4") = .AnalT4
                    r("ANAL_T5") = .AnalT5
                    r("ANAL_T6") = .AnalT6
                    r("ANAL_T7") = .AnalT7
                    r("ANAL_T8") = .AnalT8
                    r("ANAL_T9") = .AnalT9
                    r("POSTING_DATE") = SmartDate.StringToDate(.PostingDate).ToSunDate
                    r("ALLOC_IN_PROGRESS") = .AllocInProgress
                    ' The extended descriptions come from the line's GetMyESR object: DESCRIPTN_1
                    ' to DESCRIPTN_6 take ExtDescriptn1 to ExtDescriptn6.
                    Dim _esr = .GetMyESR
                    r("DESCRIPTN_1") = _esr.ExtDescriptn1
                    r("DESCRIPTN_2") = _esr.ExtDescriptn2
                    r("DESCRIPTN_3") = _esr.ExtDescriptn3
                    r("DESCRIPTN_4") = _esr.ExtDescriptn4
                    r("DESCRIPTN_5") = _esr.ExtDescriptn5
                    r("DESCRIPTN_6") = _esr.ExtDescriptn6
                    _esr = Nothing
                    r("REPORT_AMT") = .SReportAmt
                    r("MEMO_AMT") = .SMemoAmt
                    r("VCHR_NUM") = .VchrNum
                    r("EXT_DATE0") = ._extDate0.DBValueInt
                    r("EXT_DATE1") = ._extDate1.DBValueInt
                    r("EXT_DATE2") = ._extDate2.DBValueInt
                    r("EXT_DATE3") = ._extDate3.DBValueInt
                    r("EXT_DATE4") = ._extDate4.DBValueInt
                    r("EXT_DESC0") = .ExtDesc0
                    r("EXT_DESC1") = .ExtDesc1
                    r("EXT_DESC2") = .ExtDesc2
                    r("EXT_DESC3") = .ExtDesc3
                    r("EXT_DESC4") = .ExtDesc4
                    r("DOC_NUM_PREF_1") = .DocNumPref1
                    r("DOC_NUM_PREF_2") = .DocNumPref2
                    r("DOC_NUM_PREF_3") = .DocNumPref3
                    r("DOC_NUM_PREF_4") = .DocNumPref4
                    ' Nz is given 0 as the fallback value for each document number.
                    r("DOC_NUMBER_1") = StrUtilities.Nz(._docNumber1.Int, 0)
                    r("DOC_NUMBER_2") = StrUtilities.Nz(._docNumber2.Int, 0)
                    r("DOC_NUMBER_3") = StrUtilities.Nz(._docNumber3.Int, 0)
                    r("DOC_NUMBER_4") = StrUtilities.Nz(._docNumber4.Int, 0)

                    ' Account and journal-type names come from the line's own info objects, while
                    ' the address and bank fields below come from the lookups made at the top of
                    ' the row.
                    r("ACCNT_NAME") = .AccntInfo.Description
                    r("JRNAL_NAME") = .JrnalTypeInfo.Description


                    r("ADD_CODE") = NAInfo.Code
                    r("ADDRESS_1") = NAInfo.Description
                    r("ADDRESS_2") = NAInfo.Address2
                    r("ADDRESS_3") = NAInfo.Address3
                    r("ADDRESS_4") = NAInfo.Address4
                    r("ADDRESS_5") = NAInfo.Address5
                    r("ADDRESS_6") = NAInfo.Address6
                    r("TELEPHONE") = NAInfo.Telephone
                    r("CONTACT") = NAInfo.Contact
                    r("E_MAIL") = NAInfo.EMail

                    ' Each analysis code T0 to T9 is resolved through NCInfoList with its category
                    ' name, so ANAL_Tn_NAME holds the description of code ANAL_Tn in category Tn.
                    r("ANAL_T0_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T0", .AnalT0).Description
                    r("ANAL_T1_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T1", .AnalT1).Description
                    r("ANAL_T2_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T2", .AnalT2).Description
                    r("ANAL_T3_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T3", .AnalT3).Description
                    r("ANAL_T4_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T4", .AnalT4).Description
                    r("ANAL_T5_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T5", .AnalT5).Description
                    r("ANAL_T6_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T6", .AnalT6).Description
                    r("ANAL_T7_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T7", .AnalT7).Description
                    r("ANAL_T8_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T8", .AnalT8).Description
                    r("ANAL_T9_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T9", .AnalT9).Description

                    ' BANK_CODE and BANK_SEQUENCE hold the account code and its default bank code,
                    ' the same pair used for the BKInfo lookup.
                    r("BANK_CODE") = CAInfo.AccntCode
                    r("BANK_SEQUENCE") = CAInfo.DefBankCode

                    r("LOOKUP") = BKInfo.LookUp
                    r("BANK") = BKInfo.Bank
                    r("BRANCH") = BKInfo.Branch
                    r("SORT_CODE") = BKInfo.SortCode
                    r("ACC_NAME") = BKInfo.AccName
                    r("ACC_NUM") = BKInfo.AccNum
                    r("TRANS_LIMIT") = BKInfo.TransLimit
                    r("TRANS_REF") = BKInfo.TransRef
                    r("FIRST_PAYMENT") = BKInfo.FirstPayment
                    r("COMMENTS") = BKInfo.Comments
                    r("ADDRESS_CODE") = BKInfo.AddressCode

                End With
            Catch ex As Exception
                ' The error is logged and the loop goes on. The row is still added below with
                ' whatever columns were set before the failure.
                velvatix.Helper.TextLogger.Log(ex)
            End Try

            _ds.Rows.Add(r)
        Next
    End Sub

    ''' <summary>
    ''' Row-per-line fill for an import set, matching Fill_DT_From_J column for column. Fields that
    ''' come from no import-line member get fixed values: entry date and period are taken from the
    ''' moment of the fill, allocation and posting fields are 0, and flag fields are empty. An empty
    ''' or missing set leaves the table untouched. The caches are invalidated once, as in the
    ''' journal fill.
    ''' </summary>
    Private Shared Sub Fill_DT_From_JI(ByRef _ds As DataTable, _
       ByVal _ji As BO.LA.JI, Optional ByVal AppendExisting As Boolean = False)

        If _ji Is Nothing OrElse _ji.Count = 0 Then Exit Sub

        If Not AppendExisting Then _ds.Clear()
        BO.LA.CAInfoList.InvalidateCache()
        BO.LA.NAInfoList.InvalidateCache()
        BO.FA.ARInfoList.InvalidateCache()
        BO.LA.BKInfoList.InvalidateCache()

        For Each el As velvatix.BO.LA.JILine In _ji
            Dim r As DataRow = _ds.NewRow
            Try
                With el
                    Dim CAInfo = velvatix.BO.LA.CAInfoList.GetCAInfo(.AccntCode)
                    Dim NAInfo = velvatix.BO.LA.NAInfoList.GetNAInfo(CAInfo.AddCode)
                    Dim ARInfo = velvatix.BO.FA.ARInfoList.GetARInfo(.AssetCode)
                    Dim BKInfo = velvatix.BO.LA.BKInfoList.GetBKInfo(CAInfo.AccntCode, CAInfo.DefBankCode)

                    r("ACCNT_CODE") = .AccntCode.Trim
                    r("ACCNT_CODE_L1") = Regex.Match(.AccntCode, "^.{1}").Value
                    r("ACCNT_CODE_L2") = Regex.Match(.AccntCode, "^.{2}").Value
                    r("ACCNT_CODE_L3") = Regex.Match(.AccntCode, "^.{3}").Value
                    r("ACCNT_CODE_L4") = Regex.Match(.AccntCode, "^.{4}").Value
                    ' Period and transaction date come from the line's _period and _transDate
                    ' fields, not the SPeriod and SDate used for journal lines.
                    r("PERIOD") = ._period.toSunPeriod
                    r("TRANS_DATE") = ._transDate.DBValue


                    r("JRNAL_NO") = _ji.JrnalNo
                    r("JRNAL_LINE") = .JrnalLine
                    r("AMOUNT") = .SAmount
                    r("D_C") = .D_C
                    r("ALLOCATION") = .Allocation
                    r("JRNAL_TYPE") = .JrnalType
                    r("JRNAL_SRCE") = .JrnalSrce
                    r("TREFERENCE") = .Treference
                    r("DESCRIPTN") = .Descriptn
                    ' Entry date and period use Now, so two prints of the same import set at
                    ' different times can show different values.
                    r("ENTRY_DATE") = Now.ToSunDate
                    r("ENTRY_PRD") = Now.ToSunPeriod
                    r("DUE_DATE") = SmartDate.StringToDate(.DueDate).ToSunDate
                    ' Allocation and posting fields are written as 0 and the flag fields as empty
                    ' strings, whatever the line holds.
                    r("ALLOC_REF") = 0
                    r("ALLOC_DATE") = 0
                    r("ALLOC_PERIOD") = 0
                    r("ASSET_IND") = .AssetInd
                    r("ASSET_CODE") = .AssetCode
                    r("ASSET_SUB") = .AssetSub
                    r("CONV_CODE") = .ConvCode
                    r("CONV_RATE") = .ConvRate
                    r("OTHER_AMT") = .SOtherAmt
                    r("OTHER_DP") = String.Empty
                    r("CLEARDOWN") = String.Empty
                    r("REVERSAL") = String.Empty
                    r("LOSS_GAIN") = String.Empty
                    r("ROUGH_FLAG") = String.Empty
                    r("IN_USE_FLAG") = String.Empty
                    r("ANAL_T0") = .AnalT0
                    r("ANAL_T1") = .AnalT1
                    r("ANAL_T2") = .AnalT2
                    r("ANAL_T3") = .AnalT3
                    r("ANAL_T4") = .AnalT4
                    r("ANAL_T5") = .AnalT5
                    r("ANAL_T6") = .AnalT6
                    r("ANAL_T7") = .AnalT7
                    r("ANAL_T8") = .AnalT8
                    r("ANAL_T9") = .AnalT9
                    r("POSTING_DATE") = 0
                    r("ALLOC_IN_PROGRESS") = String.Empty
                    r("DESCRIPTN_1") = .ExtDescriptn1
                    r("DESCRIPTN_2") = .ExtDescriptn2
                    r("DESCRIPTN_3") = .ExtDescriptn3
                    r("DESCRIPTN_4") = .ExtDescriptn4
                    r("DESCRIPTN_5") = .ExtDescriptn5
                    r("DESCRIPTN_6") = .ExtDescriptn6
                    r("REPORT_AMT") = .SReportAmt
                    r("MEMO_AMT") = .SMemoAmt
                    r("VCHR_NUM") = .VchrNum
                    r("EXT_DATE0") = ._extDate0.DBValueInt
                    r("EXT_DATE1") = ._extDate1.DBValueInt
                    r("EXT_DATE2") = ._extDate2.DBValueInt
                    r("EXT_DATE3") = ._extDate3.DBValueInt
                    r("EXT_DATE4") = ._extDate4.DBValueInt
                    r("EXT_DESC0") = .ExtDesc0
                    r("EXT_DESC1") = .ExtDesc1
                    r("EXT_DESC2") = .ExtDesc2
                    r("EXT_DESC3") = .ExtDesc3
                    r("EXT_DESC4") = .ExtDesc4
                    r("DOC_NUM_PREF_1") = .DocNumPref1
                    r("DOC_NUM_PREF_2") = .DocNumPref2
                    r("DOC_NUM_PREF_3") = .DocNumPref3
                    r("DOC_NUM_PREF_4") = .DocNumPref4
                    ' Document numbers are read from DocNumber1 to DocNumber4 directly, where the
                    ' journal fill reads the Int of the _docNumber fields. Both fall back to 0
                    ' through Nz.
                    r("DOC_NUMBER_1") = StrUtilities.Nz(.DocNumber1, 0)
                    r("DOC_NUMBER_2") = StrUtilities.Nz(.DocNumber2, 0)
                    r("DOC_NUMBER_3") = StrUtilities.Nz(.DocNumber3, 0)
                    r("DOC_NUMBER_4") = StrUtilities.Nz(.DocNumber4, 0)

                    r("ACCNT_NAME") = .AccntInfo.Description
                    ' The journal name is looked up by the line's journal type through JDInfoList,
                    ' not read from an info object on the line.
                    r("JRNAL_NAME") = LA.JDInfoList.GetJDInfo(.JrnalType).Description

                    r("ADD_CODE") = NAInfo.Code
                    r("ADDRESS_1") = NAInfo.Description
                    r("ADDRESS_2") = NAInfo.Address2
                    r("ADDRESS_3") = NAInfo.Address3
                    r("ADDRESS_4") = NAInfo.Address4
                    r("ADDRESS_5") = NAInfo.Address5
                    r("ADDRESS_6") = NAInfo.Address6
                    r("TELEPHONE") = NAInfo.Telephone
                    r("CONTACT") = NAInfo.Contact
                    r("E_MAIL") = NAInfo.EMail

                    r("ANAL_T0_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T0", .AnalT0).Description
                    r("ANAL_T1_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T1", .AnalT1).Description
                    r("ANAL_T2_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T2", .AnalT2).Description
                    r("ANAL_T3_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T3", .AnalT3).Description
                    r("ANAL_T4_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T4", .AnalT4).Description
                    r("ANAL_T5_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T5", .AnalT5).Description
                    r("ANAL_T6_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T6", .AnalT6).Description
                    r("ANAL_T7_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T7", .AnalT7).Description
                    r("ANAL_T8_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T8", .AnalT8).Description
                    r("ANAL_T9_NAME") = velvatix.BO.LA.NCInfoList.GetNCInfo("T9", .AnalT9).Description

                    r("BANK_CODE") = CAInfo.AccntCode
                    r("BANK_SEQUENCE") = CAInfo.DefBankCode

                    r("LOOKUP") = BKInfo.LookUp
                    r("BANK") = BKInfo.Bank
                    r("BRANCH") = BKInfo.Branch
                    r("SORT_CODE") = BKInfo.SortCode
                    r("ACC_NAME") = BKInfo.AccName
                    r("ACC_NUM") = BKInfo.AccNum
                    r("TRANS_LIMIT") = BKInfo.TransLimit
                    r("TRANS_REF") = BKInfo.TransRef
                    r("FIRST_PAYMENT") = BKInfo.FirstPayment
                    r("COMMENTS") = BKInfo.Comments
                    r("ADDRESS_CODE") = BKInfo.AddressCode

                End With
            Catch ex As Exception
                velvatix.Helper.TextLogger.Log(ex)
            End Try
            _ds.Rows.Add(r)
        Next
    End Sub


    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters + LDS (32)
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetJLDataset(ByRef _LA As SQLBuilder.QD, Optional ByVal BandName As String = "data") As List(Of DataTable)
        ' Works from a caller-built journal query. A clone cut down to JRNAL_NO with grouping on
        ' gives one row per distinct journal number, and the main band takes BandName. Returns
        ' data, the journal-number table and the parameters of the caller's query. Unlike
        ' GetJQDataset, no LEDGER column is added to the journal-number table.
        Dim _GRQ As velvatix.BO.SQLBuilder.QD = _LA.CloneQD("JRNAL_NO")
        With _GRQ
            .Selected.Clear()
            .AddSelectedField("LA\JRNAL_NO")
            ._doGrouping = True
        End With
        Dim dtGRQ = FlexelReporter.QD2Datatable(_GRQ)
        ' 2) return the actual data
        Dim dt = FlexelReporter.QD2Datatable(_LA)
        dt.TableName = BandName
        Dim dtParam = FlexelReporter.QD2Parameters(_LA)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtGRQ)
        _DtList.Add(dtParam)
        Return _DtList
    End Function

#End Region

#Region "C) Ledger"

    ''' <summary>
    ''' Ledger report on a caller-built query. Besides the main "data" table it returns two grouped
    ''' clones, one with the distinct account codes and one with the distinct journal numbers, then
    ''' the parameters of the caller's query. Each clone is built from _LA separately, so neither
    ''' affects the other.
    ''' </summary>
    Public Shared Function GetLQDataset(ByRef _LA As SQLBuilder.QD) As List(Of DataTable)
        Dim dt = FlexelReporter.QD2Datatable(_LA)
        dt.TableName = "data"

        Dim _qdAC = _LA.CloneQD("ACCNT_CODE")
        _qdAC.Selected.Clear()
        _qdAC.AddSelectedField("LA\ACCNT_CODE")
        _qdAC._doGrouping = True
        Dim dtAC = FlexelReporter.QD2Datatable(_qdAC)

        Dim _qdLDG = _LA.CloneQD("JRNAL_NO")
        _qdLDG.Selected.Clear()
        _qdLDG.AddSelectedField("LA\JRNAL_NO")
        _qdLDG._doGrouping = True
        Dim dtLDG = FlexelReporter.QD2Datatable(_qdLDG)

        Dim dtPatam = FlexelReporter.QD2Parameters(_LA)

        Dim DtList As New List(Of DataTable)
        DtList.Add(dt)
        DtList.Add(dtAC)
        DtList.Add(dtLDG)
        DtList.Add(dtPatam)

        Return DtList
    End Function

#End Region

#Region "D) Assets service"

    ''' <summary>
    ''' Asset query built like qdBK, with a fixed list of AR fields. Each analysis code ANAL_F0 to
    ''' ANAL_F9 sits next to its name, reached through AR\Fn\NAME. Callers add an AR\ASSET_CODE
    ''' filter.
    ''' </summary>
    Private Shared Function qdAR() As velvatix.BO.SQLBuilder.QD
        Dim _qd As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QD.NewQD("qdAR")
        With _qd
            .AnalQ0 = "AR"
            .Descriptn = "System"
            .Share = False
            .AddSelectedField("AR\ASSET_CODE")
            .AddSelectedField("AR\LOOKUP")
            .AddSelectedField("AR\UPDATED")
            .AddSelectedField("AR\NAME")
            .AddSelectedField("AR\STATUS")
            .AddSelectedField("AR\START_PERD")
            .AddSelectedField("AR\END_PERD")
            .AddSelectedField("AR\LAST_PERD")
            .AddSelectedField("AR\DISP_PERD")
            .AddSelectedField("AR\BS_AC")
            .AddSelectedField("AR\PL_AC")
            .AddSelectedField("AR\DISPOSED")
            .AddSelectedField("AR\TRANS_PRES")
            .AddSelectedField("AR\LAST_TRANS")
            .AddSelectedField("AR\BASE_GROSS")
            .AddSelectedField("AR\BASE_DEP")
            .AddSelectedField("AR\BASE_NET")
            .AddSelectedField("AR\BASE_METH")
            .AddSelectedField("AR\BASE_PERC")
            .AddSelectedField("AR\BASE_FINAL")
            .AddSelectedField("AR\TABLE_CODE")
            .AddSelectedField("AR\TABLE_COL")
            .AddSelectedField("AR\CONV_CODE")
            .AddSelectedField("AR\OTHER_GROS")
            .AddSelectedField("AR\OTHER_DEP")
            .AddSelectedField("AR\OTHER_NET")
            .AddSelectedField("AR\OTHER_METH")
            .AddSelectedField("AR\OTHER_PERC")
            .AddSelectedField("AR\OTHER_FINL")
            .AddSelectedField("AR\OTHER_CODE")
            .AddSelectedField("AR\OTHER_COL")
            .AddSelectedField("AR\ANAL_F0")
            .AddSelectedField("AR\F0\NAME")
            .AddSelectedField("AR\ANAL_F1")
            .AddSelectedField("AR\F1\NAME")
            .AddSelectedField("AR\ANAL_F2")
            .AddSelectedField("AR\F2\NAME")
            .AddSelectedField("AR\ANAL_F3")
            .AddSelectedField("AR\F3\NAME")
            .AddSelectedField("AR\ANAL_F4")
            .AddSelectedField("AR\F4\NAME")
            .AddSelectedField("AR\ANAL_F5")
            .AddSelectedField("AR\F5\NAME")
            .AddSelectedField("AR\ANAL_F6")
            .AddSelectedField("AR\F6\NAME")
            .AddSelectedField("AR\ANAL_F7")
            .AddSelectedField("AR\F7\NAME")
            .AddSelectedField("AR\ANAL_F8")
            .AddSelectedField("AR\F8\NAME")
            .AddSelectedField("AR\ANAL_F9")
            .AddSelectedField("AR\F9\NAME")
            .AddSelectedField("AR\BASE_DAYS_1ST_PD")
            .AddSelectedField("AR\BASE_ACTIVE_DAYS")
            .AddSelectedField("AR\OTHER_DAYS_1ST_PD")
            .AddSelectedField("AR\OTHER_ACTIVE_DAYS")
            .AddSelectedField("AR\LAST_DEP_AM")
            .AddSelectedField("AR\LAST_DEP_O_AM")
            .AddSelectedField("AR\BASE_POST_FIN_VAL")
            .AddSelectedField("AR\OTHER_POST_FIN_VAL")
        End With
        Return _qd
    End Function

    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetSQDataset(ByVal _assettCode As String, Optional ByVal _toAssetCode As String = "") As List(Of DataTable)
        ' Lists ledger rows for one asset code or a range, plus the asset records for the same
        ' range as an ASSET_CODE table. An empty start raises a business-rule stop and an empty
        ' end collapses the range to the start; only the start is trimmed. Order is data,
        ' parameters, ASSET_CODE.
        If String.IsNullOrEmpty(_assettCode) Then ExceptionThower.BusinessRuleStop("Querying Asset Code is empty")
        If String.IsNullOrEmpty(_toAssetCode) Then _toAssetCode = _assettCode
        Dim qdAR = DataSetFactory.qdAR()
        qdAR.AddFilter("AR\ASSET_CODE", "", _assettCode.TrimEnd, _toAssetCode)
        Dim dtAR = qdAR.Extract()
        dtAR.TableName = "ASSET_CODE"

        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.BuildAssetListing
        _qd.Filters.Clear()
        ' The ledger listing is filtered on LA\ASSET_CODE, so the main band holds ledger rows that
        ' carry those asset codes, while the ASSET_CODE table holds the asset records.
        _qd.AddFilter("LA\ASSET_CODE", "", _assettCode.TrimEnd, _toAssetCode)
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"
        Dim dtPatam = FlexelReporter.QD2Parameters(_qd)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtPatam)
        _DtList.Add(dtAR)
        Return _DtList
    End Function

    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetSLDataset(ByRef _LA As SQLBuilder.QD, Optional ByVal BandName As String = "data") As List(Of DataTable)
        ' Works from a caller-built asset query. Each ASSET_CODE filter's range is copied onto the
        ' asset-record query, which runs unfiltered when there is no such filter. Same order as
        ' GetSQDataset: data, parameters, ASSET_CODE.
        Dim qdAR = DataSetFactory.qdAR()
        For Each fld In _LA.Filters
            If fld.MyCode = "ASSET_CODE" Then
                qdAR.AddFilter("AR\ASSET_CODE", "", fld.FilterFrom, fld.FilterTo)
            End If
        Next
        Dim dtAR = qdAR.Extract()
        dtAR.TableName = "ASSET_CODE"
        ' 2) Return the actual data
        Dim dt = FlexelReporter.QD2Datatable(_LA)
        dt.TableName = BandName
        Dim dtParam = FlexelReporter.QD2Parameters(_LA)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtParam)
        _DtList.Add(dtAR)
        Return _DtList
    End Function

#End Region

#Region "E) Items service"

    ''' <summary>
    ''' Item-record query with a fixed field list. GetIQDataset and GetILDataset filter it on
    ''' IR\ITEM_CODE and name the result ITEM_CODE.
    ''' </summary>
    Private Shared Function qdIR() As velvatix.BO.SQLBuilder.QD
        Dim _qd As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QD.NewQD("qdIR")
        With _qd
            .AnalQ0 = "IR"  ' optional as filter is applied by AddFilter function
            .Descriptn = "System"
            .Share = False
            ' Define Selected FIELDS
            .AddSelectedField("IR\ITEM_CODE")
            .AddSelectedField("IR\LOOKUP")
            .AddSelectedField("IR\UPDATED")
            .AddSelectedField("IR\DESCRIPTN")
            .AddSelectedField("IR\UNIT_STOCK")
            .AddSelectedField("IR\UNIT_SALE")
            .AddSelectedField("IR\BASE_PRICE1")
            .AddSelectedField("IR\BASE_PRICE2")
            .AddSelectedField("IR\BASE_PRICE3")
            .AddSelectedField("IR\BASE_PRICE4")
            .AddSelectedField("IR\NEXT_PRICE1")
            .AddSelectedField("IR\NEXT_PRICE2")
            .AddSelectedField("IR\NEXT_PRICE3")
            .AddSelectedField("IR\NEXT_PRICE4")
            .AddSelectedField("IR\NEXT_DATE1")
            .AddSelectedField("IR\NEXT_DATE2")
            .AddSelectedField("IR\NEXT_DATE3")
            .AddSelectedField("IR\NEXT_DATE4")
            .AddSelectedField("IR\UNIT_WGHT")
            .AddSelectedField("IR\STD_COST")
            .AddSelectedField("IR\LAT_COST")
            .AddSelectedField("IR\AVE_COST")
            .AddSelectedField("IR\WHOLE_UNIT")
            .AddSelectedField("IR\WHOLE_UNIT_SALE")
            .AddSelectedField("IR\ALLOC_METH")
            .AddSelectedField("IR\ITEM_PROC")
            .AddSelectedField("IR\SUPP_CNTRL")
            .AddSelectedField("IR\CUST_CNTRL")
            .AddSelectedField("IR\COMMENTS")
            .AddSelectedField("IR\SALES_ACC")
            .AddSelectedField("IR\PURCH_ACC")
            .AddSelectedField("IR\ST_FREQ")
            .AddSelectedField("IR\ALT_ITEM_CODE")
            .AddSelectedField("IR\ANAL_I0")
            .AddSelectedField("IR\ANAL_I1")
            .AddSelectedField("IR\ANAL_I2")
            .AddSelectedField("IR\ANAL_I3")
            .AddSelectedField("IR\ANAL_I4")
            .AddSelectedField("IR\ANAL_I5")
            .AddSelectedField("IR\ANAL_I6")
            .AddSelectedField("IR\ANAL_I7")
            .AddSelectedField("IR\ANAL_I8")
            .AddSelectedField("IR\ANAL_I9")
            .AddSelectedField("IR\COMM_CODE")
            .AddSelectedField("IR\ASSEMBLY_LEVEL")
            .AddSelectedField("IR\PROCESS_COMP")
            .AddSelectedField("IR\SOP_EXT_DESC")
            .AddSelectedField("IR\POP_EXT_DESC")
            .AddSelectedField("IR\GLI_ACCOUNT_1")
            .AddSelectedField("IR\GLI_ACCOUNT_2")
            .AddSelectedField("IR\GLI_ACCOUNT_3")
            .AddSelectedField("IR\GLI_ACCOUNT_4")
            .AddSelectedField("IR\GLI_ACCOUNT_5")
            .AddSelectedField("IR\GLI_ACCOUNT_6")
            .AddSelectedField("IR\GLI_ACCOUNT_7")
            .AddSelectedField("IR\GLI_ACCOUNT_8")
            .AddSelectedField("IR\UPD_PURCH_PRICE")
            .AddSelectedField("IR\DEF_PURCH_PRICE")
            .AddSelectedField("IR\SET_PURCH_PRICE")
            .AddSelectedField("IR\PICK_BY_X_DATE")
            .AddSelectedField("IR\ITEM_QUANTITY")


        End With
        Return _qd
    End Function

    ''' <summary>
    ''' Item-description query, filtered on the same item range as qdIR and returned as
    ''' ITEM_DESCRIPTION.
    ''' </summary>
    Private Shared Function qdID() As velvatix.BO.SQLBuilder.QD
        Dim _qd As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QD.NewQD("qdID")
        With _qd
            .AnalQ0 = "ID"  ' optional as filter is applied by AddFilter function
            .Descriptn = "System"
            .Share = False
            ' Define Selected FIELDS
            .AddSelectedField("ID\ITEM_CODE")
            .AddSelectedField("ID\ADD_CODE")
            .AddSelectedField("ID\ANAL_CAT")
            .AddSelectedField("ID\ANAL_CODE")
            .AddSelectedField("ID\RECORD_NUMBER")
            .AddSelectedField("ID\LOOKUP")
            .AddSelectedField("ID\DESCRIPTN")
        End With

        Return _qd
    End Function

#End Region

#Region "F) Movements service"

    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetMQDataset( _
                        ByVal _fromMvmntRef As String _
                      , Optional ByVal _toMvmntRef As String = "" _
                       ) As List(Of DataTable)
        ' Lists movements from one reference to another, with a grouped batch table. An empty end
        ' reference collapses the range to the start reference, giving one movement. Returns data,
        ' batch numbers, then parameters.
        If String.IsNullOrEmpty(_toMvmntRef) Then _toMvmntRef = _fromMvmntRef

        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.Movement.BuildMovementListing
        _qd.Filters.Clear()
        _qd.AddFilter("_ME\MVMNT_REF", "", _fromMvmntRef, _toMvmntRef)
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"

        ' The clone, cut down to BATCH_NO with grouping on, gives one row per distinct batch
        ' number and is returned second, between data and parameters.
        Dim _qdBN = _qd.CloneQD("BATCH_NO")
        _qdBN.Selected.Clear()
        _qdBN.AddSelectedField("_ME\BATCH_NO")
        _qdBN._doGrouping = True
        Dim dtBN = FlexelReporter.QD2Datatable(_qdBN)

        Dim dtPatam = FlexelReporter.QD2Parameters(_qd)

        Dim DtList As New List(Of DataTable)
        DtList.Add(dt)
        DtList.Add(dtBN)
        DtList.Add(dtPatam)

        Return DtList
    End Function

    ''' <summary>
    ''' Fills one row per line of the object returned by pM.GetReportableM. Only pM and pM.Mlines
    ''' are checked for Nothing; the loop itself runs over the returned object's Mlines, and
    ''' BATCH_NO on every row is that object's batch number. As in the journal fills, each row is
    ''' built inside Try and is added even if a step fails, with the error logged.
    ''' </summary>
    Private Shared Sub Fill_DT_From_M(ByRef _ds As DataTable, _
    ByVal pM As BO.PI.M, Optional ByVal AppendExisting As Boolean = False)

        If pM Is Nothing OrElse pM.Mlines Is Nothing Then Exit Sub

        If Not AppendExisting Then _ds.Clear()

        Dim _m = pM.GetReportableM

        For Each el As BO.PI.MLine In _m.Mlines
            Dim r As DataRow = _ds.NewRow
            Try
                With el
                    ' Movement-type and item details come from properties of the line; only the
                    ' asset record is fetched through ARInfoList.
                    Dim MvmntTypeInfo = .MvmntTypeInfo
                    Dim ItemInfo = .ItemInfo
                    Dim ARInfo = BO.FA.ARInfoList.GetARInfo(.AssetCode)

                    r("MM_KEY_ID") = el._mmKeyId
                    r("SEQUENCE") = el._sequence
                    r("SERIAL_IDX") = el._serialIdx
                    r("LINKED_TEXT") = el._linkedText
                    r("MVMNT_REF") = .MvmntRef
                    ' Line numbers are zero-padded to four digits: 7 becomes "0007", while 12345
                    ' keeps all five digits.
                    r("MVMNT_LINE") = String.Format("{0:0000}", .MvmntLine)
                    r("LOCATION") = .Location
                    r("ITEM_CODE") = .ItemCode
                    r("MVMNT_DATE") = .SDate.Date.ToSunDate
                    r("STATUS") = el._status
                    r("RI_IND") = el._riInd
                    r("BATCH_NO") = _m.BatchNo
                    r("BATCH_LINE") = .BatchLine
                    r("RECPT_REF") = .RecptRef

                    r("QUANTITY") = .SQuantity
                    ' Value fields are read as .Float, dates as .DBValueInt and document numbers
                    ' as .Int, all from the line's own fields.
                    r("STD_VALUE") = el._stdValue.Float
                    r("LAT_VALUE") = el._latValue.Float
                    r("AVE_VALUE") = el._aveValue.Float

                    r("PERIOD") = .SPeriod.toSunPeriod
                    r("UNITS") = .Units
                    r("MVMNT_TYPE") = .MvmntType
                    ' UPDTE_PHYS and UPDTE_ORDR come from the movement type, not from the line.
                    r("UPDTE_PHYS") = MvmntTypeInfo._phBalance
                    r("UPDTE_ORDR") = MvmntTypeInfo._orderBalance
                    r("ALLOC_REF") = .AllocRef
                    r("AUDIT_DATE") = el._auditDate.DBValueInt
                    r("ID_ENTERED") = el._idEntered
                    r("ID_ALLOC") = .IdAlloc

                    r("ACCNT_CODE") = .AccntCode
                    r("ASSET_CODE") = .AssetCode
                    r("ASSET_SUB") = .AssetSub

                    r("ANAL_M0") = .AnalM0
                    r("ANAL_M1") = .AnalM1
                    r("ANAL_M2") = .AnalM2
                    r("ANAL_M3") = .AnalM3
                    r("ANAL_M4") = .AnalM4
                    r("ANAL_M5") = .AnalM5
                    r("ANAL_M6") = .AnalM6
                    r("ANAL_M7") = .AnalM7
                    r("ANAL_M8") = .AnalM8
                    r("ANAL_M9") = .AnalM9

                    r("ORIG_LINE_NO") = el._origLineNo
                    r("PO_VALUE") = el._poValue.Float

                    r("MVMNT_TYPE_DESC") = MvmntTypeInfo.Description

                    r("IR_DESCRIPTN") = ItemInfo.Description
                    r("IR_DEF_PURCH_PRICE") = ItemInfo.DefPurchPrice
                    r("IR_BASE_PRICE1") = ItemInfo.BasePrice1
                    r("IR_BASE_PRICE2") = ItemInfo.BasePrice2
                    r("IR_BASE_PRICE3") = ItemInfo.BasePrice3
                    r("IR_BASE_PRICE4") = ItemInfo.BasePrice4
                    r("IR_UNIT_SALE") = ItemInfo.UnitSale
                    r("IR_UNIT_STOCK") = ItemInfo.UnitStock
                    r("IR_STD_COST") = ItemInfo.StdCost
                    r("IR_LAT_COST") = ItemInfo.LatCost
                    r("IR_AVE_COST") = ItemInfo.AveCost
                    r("IR_ANAL_I0") = ItemInfo.AnalI0
                    r("IR_ANAL_I1") = ItemInfo.AnalI1
                    r("IR_ANAL_I2") = ItemInfo.AnalI2
                    r("IR_ANAL_I3") = ItemInfo.AnalI3
                    r("IR_ANAL_I4") = ItemInfo.AnalI4
                    r("IR_ANAL_I5") = ItemInfo.AnalI5
                    r("IR_ANAL_I6") = ItemInfo.AnalI6
                    r("IR_ANAL_I7") = ItemInfo.AnalI7
                    r("IR_ANAL_I8") = ItemInfo.AnalI8
                    r("IR_ANAL_I9") = ItemInfo.AnalI9

                    ' Item analysis codes I0 to I9 and movement analysis codes M0 to M9 are
                    ' resolved to descriptions through NCInfoList.GetDescription with their
                    ' category name.
                    r("IR_ANAL_I0_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I0", ItemInfo.AnalI0)
                    r("IR_ANAL_I1_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I1", ItemInfo.AnalI1)
                    r("IR_ANAL_I2_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I2", ItemInfo.AnalI2)
                    r("IR_ANAL_I3_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I3", ItemInfo.AnalI3)
                    r("IR_ANAL_I4_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I4", ItemInfo.AnalI4)
                    r("IR_ANAL_I5_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I5", ItemInfo.AnalI5)
                    r("IR_ANAL_I6_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I6", ItemInfo.AnalI6)
                    r("IR_ANAL_I7_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I7", ItemInfo.AnalI7)
                    r("IR_ANAL_I8_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I8", ItemInfo.AnalI8)
                    r("IR_ANAL_I9_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I9", ItemInfo.AnalI9)

                    r("ANAL_M0_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M0", .AnalM0)
                    r("ANAL_M1_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M1", .AnalM1)
                    r("ANAL_M2_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M2", .AnalM2)
                    r("ANAL_M3_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M3", .AnalM3)
                    r("ANAL_M4_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M4", .AnalM4)
                    r("ANAL_M5_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M5", .AnalM5)
                    r("ANAL_M6_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M6", .AnalM6)
                    r("ANAL_M7_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M7", .AnalM7)
                    r("ANAL_M8_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M8", .AnalM8)
                    r("ANAL_M9_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M9", .AnalM9)

                    r("ASSET_NAME") = ARInfo.Name
                    r("LOT_NO") = .LotNo
                    r("PROD_DATE") = el._prodDate.DBValueInt
                    r("EXPIRY_DATE") = el._expiryDate.DBValueInt
                    r("SERIAL_NO") = .SerialNo
                    r("TXN_AMOUNT") = el._txnAmount.Float
                    r("BAR_CODE") = .BarCode
                    r("CONV_CODE") = .ConvCode
                    r("CONV_RATE") = .ConvRate
                    r("AMOUNT") = el._amount.Float
                    r("VAL01") = el._val01.Float
                    r("VAL02") = el._val02.Float
                    r("VAL03") = el._val03.Float
                    r("VAL04") = el._val04.Float
                    r("VAL05") = el._val05.Float
                    r("VAL06") = el._val06.Float
                    r("VAL07") = el._val07.Float
                    r("VAL08") = el._val08.Float
                    r("VAL09") = el._val09.Float
                    r("VAL10") = el._val10.Float
                    r("VAL11") = el._val11.Float
                    r("VAL12") = el._val12.Float
                    r("VAL13") = el._val13.Float
                    r("VAL14") = el._val14.Float
                    r("VAL15") = el._val15.Float

                    r("SALES_ORD") = .SalesOrd
                    r("PURCH_ORD") = .PurchOrd
                    r("INVOICE_NO") = .InvoiceNo
                    r("DOC_PREF1") = .DocPref1
                    r("DOC_NO1") = el._docNo1.Int
                    r("MOV_DESC1") = .MovDesc1
                    r("MOV_DATE1") = el._movDate1.DBValueInt
                    r("DOC_PREF2") = .DocPref2
                    r("DOC_NO2") = el._docNo2.Int
                    r("MOV_DESC2") = .MovDesc2
                    r("MOV_DATE2") = el._movDate2.DBValueInt
                    r("DOC_PREF3") = .DocPref3
                    r("DOC_NO3") = el._docNo3.Int
                    r("MOV_DESC3") = .MovDesc3
                    r("MOV_DATE3") = el._movDate3.DBValueInt
                    r("DOC_PREF4") = .DocPref4
                    r("DOC_NO4") = el._docNo4.Int
                    r("MOV_DESC4") = .MovDesc4
                    r("MOV_DATE4") = el._movDate4.DBValueInt
                    r("MOV_DESC5") = .MovDesc5
                    r("MOV_DATE5") = el._movDate5.DBValueInt
                End With
            Catch ex As Exception
                velvatix.Helper.TextLogger.Log(ex)
            End Try
            _ds.Rows.Add(r)
        Next
    End Sub

    ''' <summary>
    ''' Movement-import version of Fill_DT_From_M with the same columns. STATUS is always "85",
    ''' BATCH_NO 0, SEQUENCE and SERIAL_IDX 0, and ID_ENTERED is the current user. Unlike the
    ''' journal fills, no info-list cache is invalidated first. The three value columns get a sign
    ''' chosen by the movement type.
    ''' </summary>
    Private Shared Sub Fill_DT_From_MI(ByRef _ds As DataTable, _
   ByVal pMI As BO.PI.MI, Optional ByVal AppendExisting As Boolean = False)

        If pMI Is Nothing OrElse pMI.Count = 0 Then Exit Sub
        If Not AppendExisting Then _ds.Clear()
        For Each el As BO.PI.MILine In pMI
            Dim r As DataRow = _ds.NewRow
            Try
                With el
                    Dim MvmntTypeInfo = .MvmntTypeInfo
                    ' qRit is 1 when the movement type's Rit is "R" and -1 for any other value,
                    ' including an empty one.
                    Dim qRit = If(MvmntTypeInfo.Rit = "R", 1, -1)
                    Dim ItemInfo = .ItemInfo
                    Dim ARInfo = BO.FA.ARInfoList.GetARInfo(.AssetCode)

                    r("MM_KEY_ID") = el._mmKeyId
                    r("SEQUENCE") = 0
                    r("SERIAL_IDX") = 0
                    r("LINKED_TEXT") = String.Empty
                    r("MVMNT_REF") = .MvmntRef
                    r("MVMNT_LINE") = String.Format("{0:0000}", .MvmntLine)
                    r("LOCATION") = .Location
                    r("ITEM_CODE") = .ItemCode
                    r("MVMNT_DATE") = ._mvmntDate.Date.ToSunDate
                    r("STATUS") = "85"
                    r("RI_IND") = el._riInd
                    r("BATCH_NO") = 0
                    r("BATCH_LINE") = .BatchLine
                    r("RECPT_REF") = .RecptRef

                    ' We change a Sign +/-, needed for reporting
                    r("QUANTITY") = .SQuantity
                    ' The stored sign is discarded. A standard value of -12.5 prints as 12.5 for
                    ' an "R" type and as -12.5 for any other type, while QUANTITY keeps its own
                    ' sign.
                    r("STD_VALUE") = Math.Abs(el._stdValue.Float) * qRit
                    r("LAT_VALUE") = Math.Abs(el._latValue.Float) * qRit
                    r("AVE_VALUE") = Math.Abs(el._aveValue.Float) * qRit

                    r("PERIOD") = .SPeriod.toSunPeriod
                    r("UNITS") = .Units
                    r("MVMNT_TYPE") = .MvmntType
                    r("UPDTE_PHYS") = MvmntTypeInfo._phBalance
                    r("UPDTE_ORDR") = MvmntTypeInfo._orderBalance
                    r("ALLOC_REF") = .AllocRef
                    ' Audit date is written through Date.ToSunDate here, while Fill_DT_From_M
                    ' writes DBValueInt.
                    r("AUDIT_DATE") = el._auditDate.Date.ToSunDate
                    ' ID_ENTERED records the user running the report, not a value stored on the
                    ' line.
                    r("ID_ENTERED") = velvatix.Helper.Context.velvatixContext.CurrentUserCode
                    r("ID_ALLOC") = .IdAlloc

                    r("ACCNT_CODE") = .AccntCode
                    r("ASSET_CODE") = .AssetCode
                    r("ASSET_SUB") = .AssetSub

                    r("ANAL_M0") = .AnalM0
                    r("ANAL_M1") = .AnalM1
                    r("ANAL_M2") = .AnalM2
                    r("ANAL_M3") = .AnalM3
                    r("ANAL_M4") = .AnalM4
                    r("ANAL_M5") = .AnalM5
                    r("ANAL_M6") = .AnalM6
                    r("ANAL_M7") = .AnalM7
                    r("ANAL_M8") = .AnalM8
                    r("ANAL_M9") = .AnalM9

                    r("ORIG_LINE_NO") = el._origLineNo
                    r("PO_VALUE") = el._poValue.Float

                    r("MVMNT_TYPE_DESC") = MvmntTypeInfo.Description

                    r("IR_DESCRIPTN") = ItemInfo.Description
                    r("IR_DEF_PURCH_PRICE") = ItemInfo.DefPurchPrice
                    r("IR_BASE_PRICE1") = ItemInfo.BasePrice1
                    r("IR_BASE_PRICE2") = ItemInfo.BasePrice2
                    r("IR_BASE_PRICE3") = ItemInfo.BasePrice3
                    r("IR_BASE_PRICE4") = ItemInfo.BasePrice4
                    r("IR_UNIT_SALE") = ItemInfo.UnitSale
                    r("IR_UNIT_STOCK") = ItemInfo.UnitStock
                    r("IR_STD_COST") = ItemInfo.StdCost
                    r("IR_LAT_COST") = ItemInfo.LatCost
                    r("IR_AVE_COST") = ItemInfo.AveCost
                    r("IR_ANAL_I0") = ItemInfo.AnalI0
                    r("IR_ANAL_I1") = ItemInfo.AnalI1
                    r("IR_ANAL_I2") = ItemInfo.AnalI2
                    r("IR_ANAL_I3") = ItemInfo.AnalI3
                    r("IR_ANAL_I4") = ItemInfo.AnalI4
                    r("IR_ANAL_I5") = ItemInfo.AnalI5
                    r("IR_ANAL_I6") = ItemInfo.AnalI6
                    r("IR_ANAL_I7") = ItemInfo.AnalI7
                    r("IR_ANAL_I8") = ItemInfo.AnalI8
                    r("IR_ANAL_I9") = ItemInfo.AnalI9

                    r("IR_ANAL_I0_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I0", ItemInfo.AnalI0)
                    r("IR_ANAL_I1_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I1", ItemInfo.AnalI1)
                    r("IR_ANAL_I2_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I2", ItemInfo.AnalI2)
                    r("IR_ANAL_I3_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I3", ItemInfo.AnalI3)
                    r("IR_ANAL_I4_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I4", ItemInfo.AnalI4)
                    r("IR_ANAL_I5_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I5", ItemInfo.AnalI5)
                    r("IR_ANAL_I6_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I6", ItemInfo.AnalI6)
                    r("IR_ANAL_I7_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I7", ItemInfo.AnalI7)
                    r("IR_ANAL_I8_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I8", ItemInfo.AnalI8)
                    r("IR_ANAL_I9_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("I9", ItemInfo.AnalI9)


                    r("ANAL_M0_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M0", .AnalM0)
                    r("ANAL_M1_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M1", .AnalM1)
                    r("ANAL_M2_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M2", .AnalM2)
                    r("ANAL_M3_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M3", .AnalM3)
                    r("ANAL_M4_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M4", .AnalM4)
                    r("ANAL_M5_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M5", .AnalM5)
                    r("ANAL_M6_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M6", .AnalM6)
                    r("ANAL_M7_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M7", .AnalM7)
                    r("ANAL_M8_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M8", .AnalM8)
                    r("ANAL_M9_DESC") = velvatix.BO.LA.NCInfoList.GetDescription("M9", .AnalM9)

                    r("ASSET_NAME") = ARInfo.Name
                    r("LOT_NO") = .LotNo
                    r("PROD_DATE") = el._prodDate.DBValueInt
                    r("EXPIRY_DATE") = el._expiryDate.DBValueInt
                    r("SERIAL_NO") = .SerialNo
                    r("TXN_AMOUNT") = el._txnAmount.Float
                    r("BAR_CODE") = .BarCode
                    r("CONV_CODE") = .ConvCode
                    r("CONV_RATE") = .ConvRate
                    r("AMOUNT") = el._amount.Float
                    r("VAL01") = el._val01.Float
                    r("VAL02") = el._val02.Float
                    r("VAL03") = el._val03.Float
                    r("VAL04") = el._val04.Float
                    r("VAL05") = el._val05.Float
                    r("VAL06") = el._val06.Float
                    r("VAL07") = el._val07.Float
                    r("VAL08") = el._val08.Float
                    r("VAL09") = el._val09.Float
                    r("VAL10") = el._val10.Float
                    r("VAL11") = el._val11.Float
                    r("VAL12") = el._val12.Float
                    r("VAL13") = el._val13.Float
                    r("VAL14") = el._val14.Float
                    r("VAL15") = el._val15.Float

                    r("SALES_ORD") = .SalesOrd
                    r("PURCH_ORD") = .PurchOrd
                    r("INVOICE_NO") = .InvoiceNo
                    r("DOC_PREF1") = .DocPref1
                    r("DOC_NO1") = el._docNo1.Int
                    r("MOV_DESC1") = .MovDesc1
                    r("MOV_DATE1") = el._movDate1.DBValueInt
                    r("DOC_PREF2") = .DocPref2
                    r("DOC_NO2") = el._docNo2.Int
                    r("MOV_DESC2") = .MovDesc2
                    r("MOV_DATE2") = el._movDate2.DBValueInt
                    r("DOC_PREF3") = .DocPref3
                    r("DOC_NO3") = el._docNo3.Int
                    r("MOV_DESC3") = .MovDesc3
                    r("MOV_DATE3") = el._movDate3.DBValueInt
                    r("DOC_PREF4") = .DocPref4
                    r("DOC_NO4") = el._docNo4.Int
                    r("MOV_DESC4") = .MovDesc4
                    r("MOV_DATE4") = el._movDate4.DBValueInt
                    r("MOV_DESC5") = .MovDesc5
                    r("MOV_DATE5") = el._movDate5.DBValueInt
                End With
            Catch ex As Exception
                velvatix.Helper.TextLogger.Log(ex)
            End Try
            _ds.Rows.Add(r)
        Next
    End Sub


    ''' <summary>
    ''' Prints a movement held in memory. The listing filtered on "M" to "M" supplies the columns
    ''' and Fill_DT_From_M replaces its rows. If pM's lines are Nothing, the fill leaves the queried
    ''' rows in place. The batch table is a clone filtered on pM.BatchNo, or on 0 through Nz when
    ''' there is none, and the parameters describe that clone.
    ''' </summary>
    Public Shared Function GetMQDataset(ByVal pM As BO.PI.M) As List(Of DataTable)
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.Movement.BuildMovementListing
        _qd.Filters.Clear()
        _qd.AddFilter("_ME\MVMNT_REF", "", "M", "M")     ' From any to any, but only M
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"

        Fill_DT_From_M(dt, pM)

        Dim _qdBN = _qd.CloneQD("BATCH_NO")
        _qdBN.Filters.Clear()
        ' The batch filter has an empty end value, as the journal-number filters of the in-memory
        ' journal methods do.
        _qdBN.AddFilter("_ME\BATCH_NO", "", velvatix.Helper.StrUtilities.Nz(pM.BatchNo, 0), "")
        _qdBN.Selected.Clear()
        _qdBN.AddSelectedField("_ME\BATCH_NO")
        _qdBN._doGrouping = True
        Dim dtBN = FlexelReporter.QD2Datatable(_qdBN)

        Dim dtPatam = FlexelReporter.QD2Parameters(_qdBN)

        Dim DtList As New List(Of DataTable)
        DtList.Add(dt)
        DtList.Add(dtBN)
        DtList.Add(dtPatam)

        Return DtList
    End Function

    ''' <summary>
    ''' Import-set counterpart of the method above. Rows come from Fill_DT_From_MI, and the batch
    ''' clone is filtered on 0 to 0, matching the BATCH_NO of 0 written into every row.
    ''' </summary>
    Public Shared Function GetMQDataset(ByVal pMI As BO.PI.MI) As List(Of DataTable)
        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.Movement.BuildMovementListing
        _qd.Filters.Clear()
        _qd.AddFilter("_ME\MVMNT_REF", "", "M", "M")     ' From any to any, but only M
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"

        Fill_DT_From_MI(dt, pMI)

        Dim _qdBN = _qd.CloneQD("BATCH_NO")
        _qdBN.Filters.Clear()
        _qdBN.AddFilter("_ME\BATCH_NO", "", 0, 0)
        _qdBN.Selected.Clear()
        _qdBN.AddSelectedField("_ME\BATCH_NO")
        _qdBN._doGrouping = True
        Dim dtBN = FlexelReporter.QD2Datatable(_qdBN)

        Dim dtPatam = FlexelReporter.QD2Parameters(_qdBN)

        Dim DtList As New List(Of DataTable)
        DtList.Add(dt)
        DtList.Add(dtBN)
        DtList.Add(dtPatam)

        Return DtList
    End Function

    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters + LDS (32)
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetMLDataset(ByRef _MQ As SQLBuilder.QD, Optional ByVal BandName As String = "data") As List(Of DataTable)
        ' Works from a caller-built movement query. A grouped BATCH_NO clone is taken first and
        ' supplies both the batch table and the parameters. The main band takes BandName.
        Dim _BNQ = _MQ.CloneQD("BATCH_NO")
        _BNQ.Selected.Clear()
        _BNQ.AddSelectedField("_ME\BATCH_NO")
        _BNQ._doGrouping = True
        Dim dtBN = FlexelReporter.QD2Datatable(_BNQ)

        ' The flag is set on the caller's own object after the clone was made, and it stays set on
        ' that object when the method returns.
        _MQ._Description_As_Output_Alias = True
        Dim dt = FlexelReporter.QD2Datatable(_MQ)
        dt.TableName = BandName
        ' Parameters describe the batch clone, not the main query.
        Dim dtParam = FlexelReporter.QD2Parameters(_BNQ)

        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtBN)
        _DtList.Add(dtParam)

        Return _DtList
    End Function

#End Region

#Region "G) Items service"


    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetIQDataset(ByVal _itemCode As String, Optional ByVal _toItemCode As String = "") As List(Of DataTable)
        ' Lists movements for one item code or a range, with IR and ID tables filtered on the same
        ' range. An empty start code raises a business-rule stop, and an empty end collapses the
        ' range to the start. Returns data, ITEM_CODE, ITEM_DESCRIPTION and parameters, in that
        ' order.
        If String.IsNullOrEmpty(_itemCode) Then ExceptionThower.BusinessRuleStop("Querying Account Code is empty")
        If String.IsNullOrEmpty(_toItemCode) Then _toItemCode = _itemCode

        Dim qdIR = DataSetFactory.qdIR()
        qdIR.AddFilter("IR\ITEM_CODE", "", _itemCode.TrimEnd(), _toItemCode)
        Dim dtIR = qdIR.Extract()
        dtIR.TableName = "ITEM_CODE"

        Dim qdID = DataSetFactory.qdID()
        qdID.AddFilter("ID\ITEM_CODE", "", _itemCode.TrimEnd(), _toItemCode)
        Dim dtID = qdID.Extract()
        dtID.TableName = "ITEM_DESCRIPTION"

        Dim _qd = velvatix.BO.SQLBuilder.QDFactory.Movement.BuildMovementListing
        _qd.Filters.Clear()
        ' The movement listing is filtered on _ME\ITEM_CODE, so the main band holds movements of
        ' the items in the range rather than the item records.
        _qd.AddFilter("_ME\ITEM_CODE", "", _itemCode.TrimEnd, _toItemCode)
        Dim dt = FlexelReporter.QD2Datatable(_qd)
        dt.TableName = "data"

        Dim dtPatam = FlexelReporter.QD2Parameters(_qd)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtIR)
        _DtList.Add(dtID)

        _DtList.Add(dtPatam)

        Return _DtList

    End Function

    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters + LDS (32)
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetILDataset(ByRef _IQ As SQLBuilder.QD, Optional ByVal BandName As String = "data") As List(Of DataTable)
        ' Works from a caller-built item query. Each filter whose MyCode is ITEM_CODE is copied
        ' onto both the IR and ID queries, so all three tables cover the same item range. Without
        ' such a filter, both companion queries run unfiltered.
        Dim qdIR = DataSetFactory.qdIR()
        Dim qdID = DataSetFactory.qdID()
        For Each fld In _IQ.Filters
            If fld.MyCode = "ITEM_CODE" Then
                qdIR.AddFilter("IR\ITEM_CODE", "", fld.FilterFrom, fld.FilterTo)
                qdID.AddFilter("ID\ITEM_CODE", "", fld.FilterFrom, fld.FilterTo)
            End If
        Next

        Dim dtIR = qdIR.Extract()
        dtIR.TableName = "ITEM_CODE"
        Dim dtID = qdID.Extract()
        dtID.TableName = "ITEM_DESCRIPTION"

        ' 2) Return the actual data
        Dim dt = FlexelReporter.QD2Datatable(_IQ)
        dt.TableName = BandName
        Dim dtParam = FlexelReporter.QD2Parameters(_IQ)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtIR)
        _DtList.Add(dtID)
        _DtList.Add(dtParam)
        Return _DtList
    End Function

#End Region

#Region "H) Payroll"

    ''' <summary>
    ''' Returns the time-sheet rows as "data", an "EMP" table and parameters. The EMP table comes
    ''' from a clone cut down to the employee code and employee fields reached through TSH\EMP, with
    ''' grouping on. It therefore holds one row per distinct combination of those fields, however
    ''' many time-sheet rows share them.
    ''' </summary>
    Public Shared Function GetTimeSheetDataset(ByRef _TSH As SQLBuilder.QD) As List(Of DataTable)
        Dim dt = FlexelReporter.QD2Datatable(_TSH)
        dt.TableName = "data"
        Dim pQD As velvatix.BO.SQLBuilder.QD = _TSH.CloneQD("EMP")
        With pQD
            .Selected.Clear()
            .AddSelectedField("TSH\EMPL_CODE")
            .AddSelectedField("TSH\EMP\FIRST_NAME")
            .AddSelectedField("TSH\EMP\MID_NAME")
            .AddSelectedField("TSH\EMP\LAST_NAME")

            .AddSelectedField("TSH\EMP\GENDER")
            .AddSelectedField("TSH\EMP\DOB")
            .AddSelectedField("TSH\EMP\POB")
            .AddSelectedField("TSH\EMP\MARITAL_STATUS")
            .AddSelectedField("TSH\EMP\ETHNIC")
            .AddSelectedField("TSH\EMP\NATIONALITY")
            .AddSelectedField("TSH\EMP\EMAIL")

            ._doGrouping = True
        End With
        Dim bDt2 = FlexelReporter.QD2Datatable(pQD)
        bDt2.TableName = "EMP"


        Dim dtParam As DataTable = FlexelReporter.QD2Parameters(_TSH)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(bDt2)
        _DtList.Add(dtParam)
        Return _DtList
    End Function


    ''' <summary>
    ''' Same shape as GetTimeSheetDataset, built on EPR fields instead of TSH ones.
    ''' </summary>
    Public Shared Function GetPayRollDataset(ByRef _EPR As SQLBuilder.QD) As List(Of DataTable)
        Dim dt = FlexelReporter.QD2Datatable(_EPR)
        dt.TableName = "data"
        Dim pQD As velvatix.BO.SQLBuilder.QD = _EPR.CloneQD("EMP")
        With pQD
            .Selected.Clear()
            .AddSelectedField("EPR\EMPL_CODE")
            .AddSelectedField("EPR\EMP\FIRST_NAME")
            .AddSelectedField("EPR\EMP\MID_NAME")
            .AddSelectedField("EPR\EMP\LAST_NAME")

            .AddSelectedField("EPR\EMP\GENDER")
            .AddSelectedField("EPR\EMP\DOB")
            .AddSelectedField("EPR\EMP\POB")
            .AddSelectedField("EPR\EMP\MARITAL_STATUS")
            .AddSelectedField("EPR\EMP\ETHNIC")
            .AddSelectedField("EPR\EMP\NATIONALITY")
            .AddSelectedField("EPR\EMP\EMAIL")

            ._doGrouping = True
        End With
        Dim bDt2 = FlexelReporter.QD2Datatable(pQD)
        bDt2.TableName = "EMP"


        Dim dtParam As DataTable = FlexelReporter.QD2Parameters(_EPR)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(bDt2)
        _DtList.Add(dtParam)
        Return _DtList
    End Function

    ''' <summary>
    ''' Same shape again, built on EEV fields; the three methods differ only in the field prefix.
    ''' </summary>
    Public Shared Function GetEventDataset(ByRef _EEV As SQLBuilder.QD) As List(Of DataTable)
        Dim dt = FlexelReporter.QD2Datatable(_EEV)
        dt.TableName = "data"
        Dim pQD As velvatix.BO.SQLBuilder.QD = _EEV.CloneQD("EMP")
        With pQD
            .Selected.Clear()
            .AddSelectedField("EEV\EMPL_CODE")
            .AddSelectedField("EEV\EMP\FIRST_NAME")
            .AddSelectedField("EEV\EMP\MID_NAME")
            .AddSelectedField("EEV\EMP\LAST_NAME")

            .AddSelectedField("EEV\EMP\GENDER")
            .AddSelectedField("EEV\EMP\DOB")
            .AddSelectedField("EEV\EMP\POB")
            .AddSelectedField("EEV\EMP\MARITAL_STATUS")
            .AddSelectedField("EEV\EMP\ETHNIC")
            .AddSelectedField("EEV\EMP\NATIONALITY")
            .AddSelectedField("EEV\EMP\EMAIL")

            ._doGrouping = True
        End With
        Dim bDt2 = FlexelReporter.QD2Datatable(pQD)
        bDt2.TableName = "EMP"


        Dim dtParam As DataTable = FlexelReporter.QD2Parameters(_EEV)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(bDt2)
        _DtList.Add(dtParam)
        Return _DtList
    End Function

    ''' <summary>
    ''' Reutn a list of DataTables: Data + Parameters + LDs
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetWODataset(ByRef _LA As SQLBuilder.QD) As List(Of DataTable)
        ' Returns data, then two grouped clones of the caller's query, then parameters. One clone
        ' lists the distinct WO\WO_ID values and the other the distinct WO\REFERENCE_NO values.
        ' Neither clone is given a TableName here.
        Dim dt = FlexelReporter.QD2Datatable(_LA)
        dt.TableName = "data"

        Dim _WOQ = _LA.CloneQD("WO_ID")
        _WOQ.Selected.Clear()
        _WOQ.AddSelectedField("WO\WO_ID")
        _WOQ._doGrouping = True
        Dim dtWOQ = FlexelReporter.QD2Datatable(_WOQ)

        Dim _RNOQ = _LA.CloneQD("REFERENCE_NO")
        _RNOQ.Selected.Clear()
        _RNOQ.AddSelectedField("WO\REFERENCE_NO")
        _RNOQ._doGrouping = True
        Dim dtRNOQ = FlexelReporter.QD2Datatable(_RNOQ)


        ' 2) Return the actual data
        Dim dtParam = FlexelReporter.QD2Parameters(_LA)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(dtWOQ)
        _DtList.Add(dtRNOQ)
        _DtList.Add(dtParam)
        Return _DtList
    End Function


    ''' <summary>
    ''' The main table is named "EVENT", not "data" as elsewhere. The companion "PRO" table is a
    ''' grouped clone holding the fields reached through PEV\PRO, one row per distinct combination
    ''' of them. Parameters describe the caller's query.
    ''' </summary>
    Public Shared Function GetMainternanceEventDataset(ByRef _PEV As SQLBuilder.QD) As List(Of DataTable)
        Dim dt = FlexelReporter.QD2Datatable(_PEV)
        dt.TableName = "EVENT"
        Dim pQD As velvatix.BO.SQLBuilder.QD = _PEV.CloneQD("PRO")
        With pQD
            .Selected.Clear()
            .AddSelectedField("PEV\PRO\PROPERTY_ID")
            .AddSelectedField("PEV\PRO\CAPTION")
            .AddSelectedField("PEV\PRO\MARKET")
            .AddSelectedField("PEV\PRO\PROP_TYPE")
            .AddSelectedField("PEV\PRO\PROP_LOCATION")
            .AddSelectedField("PEV\PRO\IS_PROMOTE")
            .AddSelectedField("PEV\PRO\PRICE_TYPE")
            .AddSelectedField("PEV\PRO\PRICE")
            .AddSelectedField("PEV\PRO\PRICE1")
            .AddSelectedField("PEV\PRO\PRICE2")
            .AddSelectedField("PEV\PRO\PRICE3")
            .AddSelectedField("PEV\PRO\PRICE4")
            .AddSelectedField("PEV\PRO\AGE")
            .AddSelectedField("PEV\PRO\STATUS")
            .AddSelectedField("PEV\PRO\AG_RECV_DATE")
            .AddSelectedField("PEV\PRO\AG_EXPR_DATE")
            .AddSelectedField("PEV\PRO\SALE_METHOD")
            .AddSelectedField("PEV\PRO\BRANCH")
            .AddSelectedField("PEV\PRO\NEGOTIATOR")
            .AddSelectedField("PEV\PRO\NOTES")
            .AddSelectedField("PEV\PRO\STREET")
            .AddSelectedField("PEV\PRO\TOWN_CITY")
            .AddSelectedField("PEV\PRO\COUNTRY_STATE")
            .AddSelectedField("PEV\PRO\ZIP_POSTCODE")
            .AddSelectedField("PEV\PRO\LONG_LAT")
            .AddSelectedField("PEV\PRO\OWNER")
            .AddSelectedField("PEV\PRO\O_LEGAL_REP")
            .AddSelectedField("PEV\PRO\PURCHASER")
            .AddSelectedField("PEV\PRO\P_LEGAL_REP")
            .AddSelectedField("PEV\PRO\DESCRIPTN")
            .AddSelectedField("PEV\PRO\SHORT_DESC")
            .AddSelectedField("PEV\PRO\BUILT")
            .AddSelectedField("PEV\PRO\PLOT_AREA")
            .AddSelectedField("PEV\PRO\PLOT_AREA_UNIT")
            .AddSelectedField("PEV\PRO\PLOT_AREA_TEXT")
            .AddSelectedField("PEV\PRO\FLOOR_AREA")
            .AddSelectedField("PEV\PRO\FLOOR_AREA_UNIT")
            .AddSelectedField("PEV\PRO\FLOOR_AREA_TEXT")
            .AddSelectedField("PEV\PRO\FLOORS")
            .AddSelectedField("PEV\PRO\BATHROOMS")
            .AddSelectedField("PEV\PRO\BEDROOMS")
            .AddSelectedField("PEV\PRO\LIVING_AREA")
            .AddSelectedField("PEV\PRO\GARAGES")
            .AddSelectedField("PEV\PRO\TARGET_CLOSING_DATE")
            .AddSelectedField("PEV\PRO\CLOSED_BY")
            .AddSelectedField("PEV\PRO\CONTR_NO")
            .AddSelectedField("PEV\PRO\CONTR_DATE")
            .AddSelectedField("PEV\PRO\SELLING_PRICE")
            .AddSelectedField("PEV\PRO\FEES_AMT")
            .AddSelectedField("PEV\PRO\VAT_RATE")
            .AddSelectedField("PEV\PRO\DISCOUNT")
            .AddSelectedField("PEV\PRO\ANAL_P0")
            .AddSelectedField("PEV\PRO\ANAL_P1")
            .AddSelectedField("PEV\PRO\ANAL_P2")
            .AddSelectedField("PEV\PRO\ANAL_P3")
            .AddSelectedField("PEV\PRO\ANAL_P4")
            .AddSelectedField("PEV\PRO\ANAL_P5")
            .AddSelectedField("PEV\PRO\ANAL_P6")
            .AddSelectedField("PEV\PRO\ANAL_P7")
            .AddSelectedField("PEV\PRO\ANAL_P8")
            .AddSelectedField("PEV\PRO\ANAL_P9")
            .AddSelectedField("PEV\PRO\EXT_DESC01")
            .AddSelectedField("PEV\PRO\EXT_DESC02")
            .AddSelectedField("PEV\PRO\EXT_DESC03")
            .AddSelectedField("PEV\PRO\EXT_DESC04")
            .AddSelectedField("PEV\PRO\EXT_DESC05")
            .AddSelectedField("PEV\PRO\EXT_DESC06")
            .AddSelectedField("PEV\PRO\EXT_DESC07")
            .AddSelectedField("PEV\PRO\EXT_DESC08")
            .AddSelectedField("PEV\PRO\EXT_DESC09")
            .AddSelectedField("PEV\PRO\EXT_DESC10")
            .AddSelectedField("PEV\PRO\UPDATED")
            .AddSelectedField("PEV\PRO\UPDATED_BY")
            .AddSelectedField("PEV\PRO\LOCKED")
            ._doGrouping = True

        End With
        Dim bDt2 = FlexelReporter.QD2Datatable(pQD)
        bDt2.TableName = "PRO"


        Dim dtParam As DataTable = FlexelReporter.QD2Parameters(_PEV)
        Dim _DtList As New List(Of DataTable)
        _DtList.Add(dt)
        _DtList.Add(bDt2)
        _DtList.Add(dtParam)
        Return _DtList
    End Function
#End Region

#Region "All for SOH"
    ''' <summary>
    ''' Returns two tables only, SOH and SOD, with no parameters table. The header query passed in
    ''' is extracted directly. The TRANS_REF values found in its rows then select the detail rows
    ''' through an IN filter on a query from BuildSOD_QD.
    ''' </summary>
    Public Shared Function GetSOHDataset(ByRef _soq As SQLBuilder.QD) As List(Of DataTable)
        Dim DsList As New List(Of DataTable)

        ' _qd refers to the caller's own query object.
        Dim _qd = _soq
        Dim dt = _qd.Extract
        dt.TableName = "SOH"
        DsList.Add(dt)

        Dim sTransRef As String
        Dim _fields As New List(Of String)

        ' Collects distinct trimmed TRANS_REF values. A null becomes an empty string and is
        ' skipped.
        For Each row As DataRow In dt.Rows
            Dim _tRef = StrUtilities.DNz(row.Item("TRANS_REF"), String.Empty).Trim
            If _tRef.Length > 0 AndAlso Not _fields.Contains(_tRef) Then
                _fields.Add(_tRef)
            End If
        Next

        sTransRef = If(_fields.Count > 0, String.Join(",", _fields.ToArray), "NULL")

        Dim _qd2 = SQLBuilder.QDFactory.BuildSOD_QD(False)
        ' The filter value carries its own IN (...) text. References 101 and 102 give "IN
        ' (101,102)", and no SOH rows give "IN (NULL)".
        _qd2.AddFilter("SOD\TRANS_REF", "", String.Format("IN ({0})", sTransRef), "")
        ' The detail table is named SOD after extraction and added after the header, so the list
        ' is header first, then detail.
        Dim dt2 = _qd2.Extract
        dt2.TableName = "SOD"
        DsList.Add(dt2)

        Return DsList
    End Function
#End Region

#Region "Printibg Work Order"

    ''' <summary>
    ''' Main table "WOR" comes from the caller's query. A clone lists the work-order numbers, and
    ''' ConvertToParameter turns them into one filter value. That value is applied to each of the
    ''' TSK, WPL, WPM, WPT, WAL, WAT and WAM queries built by QDFactory.WorkOrder. The list holds
    ''' WOR, those seven tables in that order, then parameters from the caller's query.
    ''' </summary>
    Public Shared Function GetWORDataset(ByRef _WOR As SQLBuilder.QD) As List(Of DataTable)
        Dim WORList As New List(Of DataTable)
        '-----------------------------------------------------------------------------------------------------------
        'Main table Work Order
        Dim dtWOR = FlexelReporter.QD2Datatable(_WOR)
        dtWOR.TableName = "WOR"
        WORList.Add(dtWOR)

        '-----------------------------------------------------------------------------------------------------------
        ' WORK ORDER TASK - "TSK"

        Dim _qdWOR2 = _WOR.Clone
        ' The clone keeps none of the caller's selected fields. Only WO_NUM and a COUNT field on
        ' it are selected, and only the first column, WO_NUM, is read back.
        _qdWOR2.Selected.Clear()

        _qdWOR2.AddSelectedField("WOR\WO_NUM")
        _qdWOR2.AddSelectedField(New BO.SQLBuilder.Field("COUNT", "WOR\WO_NUM", "Count", "", False))

        Dim dtWOR2 = _qdWOR2.Extract
        Dim _numlist As New List(Of String)

        For Each row As DataRow In dtWOR2.Rows
            ' row(0) is WO_NUM because it is the first field selected. Each value is added in row
            ' order, with no de-duplication here.
            _numlist.Add(row(0))
        Next
        ' The numbers become one string built with the markers "<<", "|" and "!". Every child
        ' query below receives that same string as its filter start value, with an empty end.
        Dim s_num = velvatix.Helper.spcExtensions.ConvertToParameter(_numlist, "<<", "|", "!")

        Dim _qdTSK As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.WorkOrder.Build_WO_TSK_QD()
        _qdTSK.AddFilter("TSK\WO_NUM", "", s_num, "")

        Dim dtTSK = _qdTSK.Extract
        dtTSK.TableName = "TSK"
        WORList.Add(dtTSK)

        ' WORK  PLAN   "WPL"

        Dim _qdWPL As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.WorkOrder.Build_WO_WPL_QD()
        _qdWPL.AddFilter("WPL\WO_NUM", "", s_num, "")

        Dim dtWPL = _qdWPL.Extract
        dtWPL.TableName = "WPL"
        WORList.Add(dtWPL)

        ' WORK  PLAN   ITEMS  "WPM"

        Dim _qdWPM As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.WorkOrder.Build_WO_WPM_QD()
        _qdWPM.AddFilter("WPM\WO_NUM", "", s_num, "")

        Dim dtWPM = _qdWPM.Extract
        dtWPM.TableName = "WPM"
        WORList.Add(dtWPM)


        '-----------------------------------------------------------------------------------------------------------
        ' WORK ORDER TASK LINKS -  "WPT"

        Dim _qdWPT As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.WorkOrder.Build_WO_WPT_QD()
        _qdWPT.AddFilter("WPT\WO_NUM", "", s_num, "")

        Dim dtWPT = _qdWPT.Extract
        dtWPT.TableName = "WPT"
        WORList.Add(dtWPT)

        '-----------------------------------------------------------------------------------------------------------
        'ALERT  WAL

        Dim _qdWAL As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.WorkOrder.Build_WO_WAL_QD()
        _qdWAL.AddFilter("WAL\WO_NUM", "", s_num, "")

        Dim dtWAL = _qdWAL.Extract
        dtWAL.TableName = "WAL"
        WORList.Add(dtWAL)

        ' ALERT TARGET "WAT"
        Dim _qdWAT As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.WorkOrder.Build_WO_WAT_QD()
        _qdWAT.AddFilter("WAT\WO_NUM", "", s_num, "")

        Dim dtWAT = _qdWAT.Extract
        dtWAT.TableName = "WAT"
        WORList.Add(dtWAT)

        ' ALERT MEASERMENT"WAM"
        Dim _qdWAM As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.WorkOrder.Build_WO_WAM_QD()
        ' WAM is filtered on _ME\MEX\WORK_ORD instead of a WO_NUM field, but with the same
        ' work-order value.
        _qdWAM.AddFilter("_ME\MEX\WORK_ORD", "", s_num, "")

        Dim dtWAM = _qdWAM.Extract
        dtWAM.TableName = "WAM"
        WORList.Add(dtWAM)

        ' Parameters describe the caller's WOR query, not the child queries.
        Dim dtParam = FlexelReporter.QD2Parameters(_WOR)
        WORList.Add(dtParam)

        Return WORList
    End Function

    ''' <summary>
    ''' Builds a work-order query from BuildWOQDByDic(Nothing), replaces its filters with an
    ''' equipment-number range and runs the query overload above. An empty start raises a
    ''' business-rule stop, and an empty end collapses the range to the start.
    ''' </summary>
    Public Shared Function GetWORDataset(ByVal _equNo As String, Optional ByVal _toEquNo As String = "") As List(Of DataTable)

        If String.IsNullOrEmpty(_equNo) Then ExceptionThower.BusinessRuleStop("Querying equipment Code is empty")
        If String.IsNullOrEmpty(_toEquNo) Then _toEquNo = _equNo

        Dim WORQD As velvatix.BO.SQLBuilder.QD = velvatix.BO.SQLBuilder.QDFactory.BuildWOQDByDic(Nothing)

        WORQD.Filters.Clear()

        WORQD.AddFilter("WOR\EQU_NO", "", _equNo.TrimEnd, _toEquNo)

        Return GetWORDataset(WORQD)

    End Function

#End Region


#Region "PRINT CALENDAR AND YEAR CALENDAR/LIST CALENDAR"

    ''' <summary>
    ''' Return a calendar datatable for the given month and year.
    ''' It is optimized for given reports when grouped by final month.
    ''' I.e. it returns 5-6 rows, as well as the first row can contain
    ''' day of another month...
    ''' This table can be used in a report/template either by direct
    ''' expanding or as FlexCel linked collection with start_row,
    ''' end_row and advance parameters set to 1.
    ''' </summary>
    ''' <param name="pMonth"></param>
    ''' <param name="pYear"></param>
    ''' <returns></returns>
    Public Shared Function GetCalendarTable(ByVal pMonth As Byte, ByVal pYear As Integer, _
                                            Optional ByVal tableName As String = "Calendar", _
                                            Optional ByVal DateFormat As String = "yyyy-MM-dd", _
                                            Optional ByVal ShowDateOfOtherMonth As Boolean = False) As DataTable

        ' Month 0 means the current month and year 0 the current year. The month is then clamped
        ' to 1 through 12 and the year to 1900 through 2999, so month 13 gives December. Cells
        ' hold formatted text, not dates.
        Dim ReturnTable As New DataTable(tableName)

        ' Columns run Sunday to Saturday, matching the Sunday start used below.
        ReturnTable.Columns.Add("SUN", GetType(String))
        ReturnTable.Columns.Add("MON", GetType(String))
        ReturnTable.Columns.Add("TUE", GetType(String))
        ReturnTable.Columns.Add("WED", GetType(String))
        ReturnTable.Columns.Add("THU", GetType(String))
        ReturnTable.Columns.Add("FRI", GetType(String))
        ReturnTable.Columns.Add("SAT", GetType(String))

        If pMonth = 0 Then pMonth = Today.Month
        If pYear = 0 Then pYear = Today.Year

        pMonth = Math.Min(pMonth, 12)
        pMonth = Math.Max(pMonth, 1)

        pYear = Math.Max(pYear, 1900)
        pYear = Math.Min(pYear, 2999)

        Dim _currMonth As New DateTime(pYear, pMonth, 1)
        Dim _nextMonth As DateTime = _currMonth.AddMonths(1)
        Dim _monthEnd As DateTime = _nextMonth.AddDays(-1)

        Dim _culture = My.Application.Culture

        Dim _weeks As Integer = _culture.Calendar.GetWeekOfYear(_currMonth, CalendarWeekRule.FirstDay, DayOfWeek.Sunday)

        ' dow ZERO base ..
        ' Starts Sunday

        Dim dowError = (_currMonth.DayOfWeek) * -1

        ' dowError is minus the weekday number of the 1st, with Sunday as 0. A month starting on a
        ' Wednesday (3) steps back three days to the Sunday before, and a month starting on a
        ' Sunday does not move.
        Dim _rowDate As DateTime = _currMonth.AddDays(dowError)
        Dim _tainerDate As DateTime = _rowDate
        ' The caller's format is wrapped as a composite-format item, so "yyyy-MM-dd" becomes
        ' {0:yyyy-MM-dd} for String.Format.
        DateFormat = "{0:" + DateFormat + "}"

        ' One row is added per week while that week's Sunday is on or before the month's last day.
        ' A 31-day month starting on a Saturday needs six rows; a 28-day month starting on a
        ' Sunday needs only four.
        While _tainerDate <= _monthEnd
            Dim _dr As DataRow = ReturnTable.NewRow

            ' A cell is written only when its day falls in the requested month, unless
            ' ShowDateOfOtherMonth is set; cells left unwritten stay null.
            If _tainerDate.Month = pMonth OrElse ShowDateOfOtherMonth Then _dr("SUN") = String.Format(DateFormat, _tainerDate)
            If _tainerDate.AddDays(1).Month = pMonth OrElse ShowDateOfOtherMonth Then _dr("MON") = String.Format(DateFormat, _tainerDate.AddDays(1))
            If _tainerDate.AddDays(2).Month = pMonth OrElse ShowDateOfOtherMonth Then _dr("TUE") = String.Format(DateFormat, _tainerDate.AddDays(2))
            If _tainerDate.AddDays(3).Month = pMonth OrElse ShowDateOfOtherMonth Then _dr("WED") = String.Format(DateFormat, _tainerDate.AddDays(3))
            If _tainerDate.AddDays(4).Month = pMonth OrElse ShowDateOfOtherMonth Then _dr("THU") = String.Format(DateFormat, _tainerDate.AddDays(4))
            If _tainerDate.AddDays(5).Month = pMonth OrElse ShowDateOfOtherMonth Then _dr("FRI") = String.Format(DateFormat, _tainerDate.AddDays(5))
            If _tainerDate.AddDays(6).Month = pMonth OrElse ShowDateOfOtherMonth Then _dr("SAT") = String.Format(DateFormat, _tainerDate.AddDays(6))

            ReturnTable.Rows.Add(_dr)
            _tainerDate = _tainerDate.AddDays(7)
        End While

        Return ReturnTable

    End Function

    ''' <summary>
    ''' Return table returning a list of anonymous items
    ''' starting to a startDate, one per day, for ListSize duration.
    ''' </summary>
    ''' <param name="ListSize"></param>
    ''' <returns></returns>
    Public Shared Function GetCalendarList(ByVal startDate As String, _
                                           ByVal ListSize As Integer, _
                                           Optional ByVal tableName As String = "CalendarList") As DataTable

        ' Builds one row per day for ListSize days from the parsed startDate; a ListSize of 0 or
        ' less gives an empty table. CODE is D plus the index padded to two digits, so D01 to D99,
        ' then D100. DOW is the .NET DayOfWeek number, 0 for Sunday.
        Dim ReturnTable As New DataTable(tableName)

        ReturnTable.Columns.Add("CODE", GetType(String))
        ReturnTable.Columns.Add("DATE", GetType(Date))
        ReturnTable.Columns.Add("SDATE", GetType(String))
        ReturnTable.Columns.Add("DOY", GetType(Integer))
        ReturnTable.Columns.Add("DAY", GetType(Integer))
        ReturnTable.Columns.Add("DOW", GetType(Integer))
        ReturnTable.Columns.Add("WEEK_NO", GetType(Integer))
        ReturnTable.Columns.Add("NON_WORKING", GetType(String))

        Dim _culture = My.Application.Culture


        ' The holiday dictionary is read once, before the loop, and looked up below by a
        ' four-digit month-day key.
        Dim Holis = velvatix.BO.WorkingDay.MyHolidays



        Dim _currDate = velvatix.Helper.SmartDate.Parse(startDate).Date
        For i = 1 To ListSize
            Dim _dr As DataRow = ReturnTable.NewRow
            _dr("CODE") = String.Format("D{0:00}", i)
            _dr("DATE") = _currDate
            _dr("SDATE") = _currDate.ToSunDate
            _dr("DOY") = _currDate.DayOfYear
            _dr("DAY") = _currDate.Day
            _dr("DOW") = _currDate.DayOfWeek
            ' Week numbers use the first-day rule with weeks starting on Sunday: week 1 is the one
            ' containing the 1st of January, and each Sunday starts a new week.
            _dr("WEEK_NO") = _culture.Calendar.GetWeekOfYear(_currDate, CalendarWeekRule.FirstDay, DayOfWeek.Sunday)

            ' A non-working day takes its name from the holiday list when its MMdd key is there;
            ' the 7th of March looks up "0307". Otherwise it is labelled WeekEnd. Working days get
            ' an empty string.
            If Not velvatix.BO.WorkingDay.IsWorkingDay(_currDate) Then
                Dim c As String = String.Format("{0:00}{1:00}", _currDate.Month, _currDate.Day)
                If Holis.ContainsKey(c) Then
                    _dr("NON_WORKING") = Holis.Item(c)
                Else
                    _dr("NON_WORKING") = "WeekEnd"
                End If
            Else
                _dr("NON_WORKING") = String.Empty
            End If


            ReturnTable.Rows.Add(_dr)
            _currDate = _currDate.AddDays(1)
        Next

        Return ReturnTable

    End Function

    ''' <summary>
    ''' Maps 1 to 7 onto Su to Sa, one more than .NET DayOfWeek, where Sunday is 0; anything else
    ''' gives an empty string. Used for the day-column names of GetYearCalendar.
    ''' </summary>
    Private Shared Function Dow2Str(ByVal dow As Integer) As String
        Select Case dow
            Case 1
                Return "Su"
            Case 2
                Return "Mo"
            Case 3
                Return "Tu"
            Case 4
                Return "We"
            Case 5
                Return "Th"
            Case 6
                Return "Fr"
            Case 7
                Return "Sa"
            Case Else
                Return String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Gives the three-letter English month name for 1 to 12 and an empty string otherwise; used
    ''' for the Month column of GetYearCalendar.
    ''' </summary>
    Private Shared Function Month2Str(ByVal month As Integer) As String
        Select Case month
            Case 1
                Return "Jan"
            Case 2
                Return "Feb"
            Case 3
                Return "Mar"
            Case 4
                Return "Apr"
            Case 5
                Return "May"
            Case 6
                Return "Jun"
            Case 7
                Return "Jul"
            Case 8
                Return "Aug"
            Case 9
                Return "Sep"
            Case 10
                Return "Oct"
            Case 11
                Return "Nov"
            Case 12
                Return "Dec"
            Case Else
                Return String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Builds a year grid with columns Type, No and Month, then 37 day columns, and 60 rows, twelve
    ''' per row type. Each month's day 1 lands in the column of its weekday, counted Monday first,
    ''' so the columns line up by weekday across months. Type D rows hold every day number, W only
    ''' working days, H only holidays, WK only weekend days, and F each date in ToSunDate form.
    ''' </summary>
    Public Shared Function GetYearCalendar(ByVal Year As Integer, _
                                            Optional ByVal tableName As String = "YearCalendar") As DataTable

        Dim ReturnTable As New DataTable(tableName)

        ReturnTable.Columns.Add(New DataColumn("Type", GetType(String)))
        ReturnTable.Columns.Add(New DataColumn("No", GetType(String)))
        ReturnTable.Columns.Add(New DataColumn("Month", GetType(String)))

        '///////////////////////////////////days
        For i As Integer = 1 To 37
            ' Column names follow i: i = 1 gives W1_Mo, i = 6 W1_Sa, i = 7 W2_Su, i = 8 W2_Mo and
            ' i = 37 W6_Mo. Each block of seven therefore runs Monday to Sunday, with the Sunday
            ' carrying the next block's number. Day column i sits at index i + 2.
            Dim d As Integer = i Mod 7 + 1
            Dim e As Integer = i \ 7 + 1
            Dim cName = String.Format("W{0}_{1}", e, Dow2Str(d))
            ReturnTable.Columns.Add(New DataColumn(cName, GetType(String)))
        Next


        '///////////////////days
        For iMo As Integer = 1 To 12

            ' Each of the five row blocks repeats the same start and end computation for its
            ' month, so a change to the column layout must be made in all five.
            Dim newRow As DataRow = ReturnTable.NewRow

            newRow.Item(0) = "D"
            newRow.Item(1) = iMo
            newRow.Item(2) = Month2Str(iMo)

            Dim rDate As New DateTime(Year, iMo, 1)
            Dim dow As Integer = rDate.DayOfWeek
            Dim represent_Monday As Integer
            ' represent_Monday counts days from Monday: Monday is 0, Saturday 5 and Sunday 6.
            If dow = 0 Then represent_Monday = 6 Else represent_Monday = dow - 1

            ' Day 1 goes to index represent_Monday + 3, past the three label columns. A month
            ' starting on a Monday puts day 1 in W1_Mo, and one starting on a Sunday puts it in
            ' W2_Su. The highest index used is 6 + 3 + 31 - 1 = 39, the 37th day column.
            Dim iStart As Integer = represent_Monday + 3
            Dim iEnd As Integer = DateTime.DaysInMonth(Year, iMo) + iStart - 1
            For kDay = iStart To iEnd
                ' Day numbers are stored in string columns, so they become text.
                newRow.Item(kDay) = kDay - iStart + 1

            Next
            ReturnTable.Rows.Add(newRow)


        Next

        '/////////////////////////////////working
        For iMo As Integer = 1 To 12
            Dim newRow As DataRow = ReturnTable.NewRow

            newRow.Item(0) = "W"
            newRow.Item(1) = iMo
            newRow.Item(2) = Month2Str(iMo)

            Dim rDate As New DateTime(Year, iMo, 1)
            Dim dow As Integer = rDate.DayOfWeek
            Dim represent_Monday As Integer
            If dow = 0 Then represent_Monday = 6 Else represent_Monday = dow - 1

            Dim iStart As Integer = represent_Monday + 3
            Dim iEnd As Integer = DateTime.DaysInMonth(Year, iMo) + iStart - 1

            For kDay = iStart To iEnd

                Dim dayDate As New DateTime(Year, iMo, kDay - iStart + 1)
                ' Working-day rows leave non-working days empty; the H and WK blocks below use
                ' IsHoliday and IsWeekEnd in the same way.
                If WorkingDay.IsWorkingDay(dayDate) Then
                    newRow.Item(kDay) = kDay - iStart + 1
                End If
            Next

            ReturnTable.Rows.Add(newRow)


        Next

        '//////////////////////////////////////////////holiday
        For iMo As Integer = 1 To 12
            Dim newRow As DataRow = ReturnTable.NewRow

            newRow.Item(0) = "H"
            newRow.Item(1) = iMo
            newRow.Item(2) = Month2Str(iMo)

            Dim rDate As New DateTime(Year, iMo, 1)
            Dim dow As Integer = rDate.DayOfWeek
            Dim represent_Monday As Integer
            If dow = 0 Then represent_Monday = 6 Else represent_Monday = dow - 1

            Dim iStart As Integer = represent_Monday + 3
            Dim iEnd As Integer = DateTime.DaysInMonth(Year, iMo) + iStart - 1

            For kDay = iStart To iEnd

                Dim dayDate As New DateTime(Year, iMo, kDay - iStart + 1)
                If WorkingDay.IsHoliday(dayDate) Then
                    newRow.Item(kDay) = kDay - iStart + 1
                End If
            Next

            ReturnTable.Rows.Add(newRow)


        Next

        '///////////////////////////////////week end
        For iMo As Integer = 1 To 12
            Dim newRow As DataRow = ReturnTable.NewRow

            newRow.Item(0) = "WK"
            newRow.Item(1) = iMo
            newRow.Item(2) = Month2Str(iMo)

            Dim rDate As New DateTime(Year, iMo, 1)
            Dim dow As Integer = rDate.DayOfWeek
            Dim represent_Monday As Integer
            If dow = 0 Then represent_Monday = 6 Else represent_Monday = dow - 1

            Dim iStart As Integer = represent_Monday + 3
            Dim iEnd As Integer = DateTime.DaysInMonth(Year, iMo) + iStart - 1

            For kDay = iStart To iEnd

                Dim dayDate As New DateTime(Year, iMo, kDay - iStart + 1)
                If WorkingDay.IsWeekEnd(dayDate) Then
                    newRow.Item(kDay) = kDay - iStart + 1
                End If
            Next

            ReturnTable.Rows.Add(newRow)


        Next

        '///////////////////////////////////first day
        For iMo As Integer = 1 To 12
            Dim newRow As DataRow = ReturnTable.NewRow

            newRow.Item(0) = "F"
            newRow.Item(1) = iMo
            newRow.Item(2) = Month2Str(iMo)

            Dim rDate As New DateTime(Year, iMo, 1)
            Dim dow As Integer = rDate.DayOfWeek
            Dim represent_Monday As Integer
            If dow = 0 Then represent_Monday = 6 Else represent_Monday = dow - 1

            Dim iStart As Integer = represent_Monday + 3
            Dim iEnd As Integer = DateTime.DaysInMonth(Year, iMo) + iStart - 1

            For kDay = iStart To iEnd

                Dim dayDate As New DateTime(Year, iMo, kDay - iStart + 1)
                ' F rows carry the full date in ToSunDate form for every day of the month, at the
                ' same column as its day number in the other rows.
                newRow.Item(kDay) = dayDate.ToSunDate


            Next

            ReturnTable.Rows.Add(newRow)


        Next


        Return ReturnTable

    End Function

#End Region

End Class
