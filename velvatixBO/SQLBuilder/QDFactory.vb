' Builds ready-made QD objects, plus a few raw SQL strings, for many data sources. Each builder
' starts from QD.SysNewQD or QD.NewQD, sets Descriptn, AnalQ0 and Share, selects columns and adds
' filter Fields with FilterFrom and FilterTo text. Shared MakeUp_ helpers set a source's base
' selection and run first, and the Build functions add their filters after them; a helper that
' clears Selected has to run before any other field is added. Some builders read or write stored
' queries: Load_Query and BuildPFD_Inquiry load compressed XML from RFMSCRepository, and the
' timesheet-approval, leaves and workflow builders reuse a saved QD by id or create and save one.
' Filter text is composed here from the caller's input, the user context and lookup lists, then
' handed to Field and QD unchanged.
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports velvatix.Helper
Imports velvatix.BO.SQLBuilder

Namespace SQLBuilder

#Region " QD Factory "

    ''' <summary>
    ''' QDFactory is a shrink of common QD in PB
    ''' </summary>
    ''' <remarks></remarks>
    Public Class QDFactory

#Region " Load from repository "

        ''' <summary>
        ''' Returns Nothing both when DataExists reports no entry for key and when any later step
        ''' throws, because the Catch discards every exception, so a caller cannot tell a missing
        ''' query from one that failed to load. A new repository object is created on each call and
        ''' nothing is cached, so every call reads the store again.
        ''' </summary>
        Public Shared Function Load_Query(ByVal key As String) As QD
            Dim _qd As QD = Nothing
            Dim _repos As New velvatix.BO.RFMSCRepository
            Try
                If _repos.DataExists(key) Then
                    ' The stored value is compressed XML text, so Decompress must run before
                    ' XElement.Parse; a payload that is not valid XML makes Parse throw, which
                    ' ends in the Catch and a Nothing result.
                    Dim data As String = Compressor.Decompress(_repos.LoadFromRepository(key, False))
                    Dim xe As XElement = XElement.Parse(data)
                    ' QD.NewQD receives the parsed element and builds the returned QD from it; if
                    ' it throws, _qd stays Nothing.
                    _qd = QD.NewQD(xe)
                End If
            Catch ex As Exception
                _qd = Nothing
            End Try

            Return _qd
        End Function

        ''' <summary>
        ''' Any failure is swallowed: whatever creating the repository or DeleteItem throws, the Sub
        ''' returns normally, so callers get no signal that the item may still exist.
        ''' </summary>
        Public Shared Sub Delete_Query(ByVal key As String)
            Try
                Dim _repos As New velvatix.BO.RFMSCRepository
                _repos.DeleteItem(key)
            Catch ex As Exception
            End Try
        End Sub

#End Region

#Region "Ledger Query"
        ''' <summary>
        '''   Query on LA datasource
        ''' </summary>
        ''' <param name="_QD"></param>
        ''' <remarks></remarks>
        Public Shared Sub MakeUp_LedgerQuery(ByRef _QD As QD)
            ' A Nothing argument makes the call do nothing instead of failing on the first
            ' property access.
            If _QD Is Nothing Then Exit Sub
            ' Descriptn is overwritten only when DAG is not "SYSTM"; a QD with that DAG keeps its
            ' current description, while AnalQ0, Share and the selection are still set.
            If _QD.DAG <> "SYSTM" Then _QD.Descriptn = "System Query - Ledger"
            _QD.AnalQ0 = "LA"
            _QD.Share = False
            ' Selected is not cleared first, so the wildcard field is appended after any fields
            ' the QD already holds; the report builders that need a fixed column set use
            ' MakeUp_LABase, which clears.
            _QD.Selected.AddField(New Field("", "*", ""))
        End Sub

        ''' <summary>
        ''' Base LA query for report
        ''' </summary>
        ''' <param name="_QD"></param>
        ''' <remarks></remarks>
        Private Shared Sub MakeUp_LABase(ByRef _QD As QD)
            ' Called only by MakeUp_LAReportBase. Unlike MakeUp_LedgerQuery, it sets Descriptn
            ' with no DAG check and rebuilds Selected from scratch, giving the report builders one
            ' fixed, ordered column list over LA.
            If _QD Is Nothing Then Exit Sub
            _QD.Descriptn = "System Query - Ledger"
            _QD.AnalQ0 = "LA"
            _QD.Share = False
            ' Clearing before adding makes the column list independent of what the QD held on
            ' entry, so anything a caller wants on top must be added after this Sub returns, which
            ' is why MakeUp_LAReportBase calls it first.
            _QD.Selected.Clear()

            _QD.Selected.AddField(New Field("", "LA\ACCNT_CODE"))
            ' Four extra columns read the same LA\ACCNT_CODE with SubFieldStart 1 and SubFieldLen
            ' 1, 2, 3 and 4, under the aliases ACCNT_CODE_L1 to ACCNT_CODE_L4; the aliases keep
            ' them apart from the plain ACCNT_CODE column added just before.
            Dim Field0 As New Field("", "LA\ACCNT_CODE", "ACCNT_CODE_L1")
            Field0.SubFieldStart = 1
            Field0.SubFieldLen = 1
            _QD.Selected.AddField(Field0)
            Dim Field1 As New Field("", "LA\ACCNT_CODE", "ACCNT_CODE_L2")
            Field1.SubFieldStart = 1
            Field1.SubFieldLen = 2
            _QD.Selected.AddField(Field1)
            Dim Field2 As New Field("", "LA\ACCNT_CODE", "ACCNT_CODE_L3")
            Field2.SubFieldStart = 1
            Field2.SubFieldLen = 3
            _QD.Selected.AddField(Field2)
            Dim Field3 As New Field("", "LA\ACCNT_CODE", "ACCNT_CODE_L4")
            Field3.SubFieldStart = 1
            Field3.SubFieldLen = 4
            _QD.Selected.AddField(Field3)
            _QD.Selected.AddField(New Field("", "LA\PERIOD"))
            _QD.Selected.AddField(New Field("", "LA\TRANS_DATE"))
            _QD.Selected.AddField(New Field("", "LA\JRNAL_NO"))
            _QD.Selected.AddField(New Field("", "LA\JRNAL_LINE"))
            _QD.Selected.AddField(New Field("", "LA\AMOUNT"))
            _QD.Selected.AddField(New Field("", "LA\BASE_AMOUNT"))
            _QD.Selected.AddField(New Field("", "LA\D_C"))
            _QD.Selected.AddField(New Field("", "LA\ALLOCATION"))
            _QD.Selected.AddField(New Field("", "LA\JRNAL_TYPE"))
            _QD.Selected.AddField(New Field("", "LA\JRNAL_SRCE"))
            _QD.Selected.AddField(New Field("", "LA\TREFERENCE"))
            _QD.Selected.AddField(New Field("", "LA\DESCRIPTN"))
            _QD.Selected.AddField(New Field("", "LA\ENTRY_DATE"))
            _QD.Selected.AddField(New Field("", "LA\ENTRY_PRD"))
            _QD.Selected.AddField(New Field("", "LA\DUE_DATE"))
            _QD.Selected.AddField(New Field("", "LA\ALLOC_REF"))
            _QD.Selected.AddField(New Field("", "LA\ALLOC_DATE"))
            _QD.Selected.AddField(New Field("", "LA\ALLOC_PERIOD"))
            _QD.Selected.AddField(New Field("", "LA\ASSET_IND"))
            _QD.Selected.AddField(New Field("", "LA\ASSET_CODE"))
            _QD.Selected.AddField(New Field("", "LA\ASSET_SUB"))
            _QD.Selected.AddField(New Field("", "LA\CONV_CODE"))
            _QD.Selected.AddField(New Field("", "LA\CONV_RATE"))
            _QD.Selected.AddField(New Field("", "LA\OTHER_AMT"))
            _QD.Selected.AddField(New Field("", "LA\OTHER_DP"))
            _QD.Selected.AddField(New Field("", "LA\CLEARDOWN"))
            _QD.Selected.AddField(New Field("", "LA\REVERSAL"))
            _QD.Selected.AddField(New Field("", "LA\LOSS_GAIN"))
            _QD.Selected.AddField(New Field("", "LA\ROUGH_FLAG"))
            _QD.Selected.AddField(New Field("", "LA\IN_USE_FLAG"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T0"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T1"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T2"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T3"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T4"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T5"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T6"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T7"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T8"))
            _QD.Selected.AddField(New Field("", "LA\ANAL_T9"))
            _QD.Selected.AddField(New Field("", "LA\POSTING_DATE"))
            _QD.Selected.AddField(New Field("", "LA\ALLOC_IN_PROGRESS"))

            ' The remaining columns are requested through QD.AddSelectedField with a bare path
            ' instead of a constructed Field, so none of them has an alias or sub-field setting;
            ' they are requested in the order written.
            _QD.AddSelectedField("LA\REPORT_RATE")
            _QD.AddSelectedField("LA\REPORT_OPERATOR")
            _QD.AddSelectedField("LA\REPORT_AMT")
            _QD.AddSelectedField("LA\MEMO_AMT")

            _QD.AddSelectedField("LA\CV4_AMT")
            _QD.AddSelectedField("LA\CV4_CONV_RATE")
            _QD.AddSelectedField("LA\CV4_OPERATOR")
            _QD.AddSelectedField("LA\CV4_DP")
            _QD.AddSelectedField("LA\CV5_CONV_CODE")
            _QD.AddSelectedField("LA\CV5_AMT")
            _QD.AddSelectedField("LA\CV5_CONV_RATE")
            _QD.AddSelectedField("LA\CV5_OPERATOR")
            _QD.AddSelectedField("LA\CV5_DP")

            _QD.AddSelectedField("LA\SPLIT_ORIG_LINE")
            _QD.AddSelectedField("LA\VCHR_NUM")
            _QD.AddSelectedField("LA\ALLOC_ID")
            _QD.AddSelectedField("LA\DOC_1_DATETIME")
            _QD.AddSelectedField("LA\DOC_2_DATETIME")
            _QD.AddSelectedField("LA\DOC_3_DATETIME")
            _QD.AddSelectedField("LA\DOC_4_DATETIME")
            _QD.AddSelectedField("LA\DOC_NUM_PREF_1")
            _QD.AddSelectedField("LA\DOC_NUMBER_1")
            _QD.AddSelectedField("LA\DOC_NUM_PREF_2")
            _QD.AddSelectedField("LA\DOC_NUMBER_2")
            _QD.AddSelectedField("LA\DOC_NUM_PREF_3")
            _QD.AddSelectedField("LA\DOC_NUMBER_3")
            _QD.AddSelectedField("LA\DOC_NUM_PREF_4")
            _QD.AddSelectedField("LA\DOC_NUMBER_4")
            _QD.AddSelectedField("LA\EXT_DESC0")
            _QD.AddSelectedField("LA\EXT_DESC1")
            _QD.AddSelectedField("LA\EXT_DESC2")
            _QD.AddSelectedField("LA\EXT_DESC3")
            _QD.AddSelectedField("LA\EXT_DESC4")
            _QD.AddSelectedField("LA\EXT_DATE0")
            _QD.AddSelectedField("LA\EXT_DATE1")
            _QD.AddSelectedField("LA\EXT_DATE2")
            _QD.AddSelectedField("LA\EXT_DATE3")
            _QD.AddSelectedField("LA\EXT_DATE4")
        End Sub

        ''' <summary>
        ''' Base LA query for report
        ''' </summary>
        ''' <param name="_QD"></param>
        ''' <remarks></remarks>
        Public Shared Sub MakeUp_LAReportBase(ByRef _QD As QD)
            If _QD Is Nothing Then Exit Sub

            ' MakeUp_LABase runs first because it clears Selected and overwrites Descriptn and
            ' AnalQ0; any field added before this call would be lost, and every field added below
            ' comes after the base columns in the output order.
            MakeUp_LABase(_QD)
            ' The output-alias flag is switched on only in this report variant; MakeUp_LedgerQuery
            ' and MakeUp_LABase never set it, so ledger inquiries built on those keep the value
            ' SysNewQD gave them.
            _QD._Description_As_Output_Alias = True
            ' From here the paths go past the LA columns themselves into longer paths (LA\ESR\,
            ' LA\JD\, LA\CA\, LA\CA\NA\, LA\T0\ to LA\T9\), all appended after the base LA
            ' columns.
            _QD.Selected.AddField(New Field("", " LA\ESR\DESCRIPTN_1"))
            _QD.Selected.AddField(New Field("", " LA\ESR\DESCRIPTN_2"))
            _QD.Selected.AddField(New Field("", " LA\ESR\DESCRIPTN_3"))
            _QD.Selected.AddField(New Field("", " LA\ESR\DESCRIPTN_4"))
            _QD.Selected.AddField(New Field("", " LA\ESR\DESCRIPTN_5"))
            _QD.Selected.AddField(New Field("", " LA\ESR\DESCRIPTN_6"))
            _QD.Selected.AddField(New Field("", "LA\CA\ACCNT_NAME"))
            _QD.Selected.AddField(New Field("", "LA\JD\Journal_Name", "JRNAL_NAME"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\ADD_CODE"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\ADDRESS_1"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\ADDRESS_2"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\ADDRESS_3"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\ADDRESS_4"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\ADDRESS_5"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\ADDRESS_6"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\TELEPHONE"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\TELEX"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\CONTACT"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\E_MAIL"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\COMMENT_1"))
            _QD.Selected.AddField(New Field("", " LA\CA\NA\COMMENT_2"))
            ' The ten NAME columns under T0 to T9 would otherwise all share the name NAME, so each
            ' gets its own alias, ANAL_T0_NAME to ANAL_T9_NAME; JRNAL_NAME above is aliased the
            ' same way.
            _QD.Selected.AddField(New Field("", " LA\T0\NAME", "ANAL_T0_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T1\NAME", "ANAL_T1_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T2\NAME", "ANAL_T2_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T3\NAME", "ANAL_T3_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T4\NAME", "ANAL_T4_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T5\NAME", "ANAL_T5_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T6\NAME", "ANAL_T6_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T7\NAME", "ANAL_T7_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T8\NAME", "ANAL_T8_NAME"))
            _QD.Selected.AddField(New Field("", " LA\T9\NAME", "ANAL_T9_NAME"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A0"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A1"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A2"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A3"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A4"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A5"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A6"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A7"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A8"))
            _QD.Selected.AddField(New Field("", " LA\CA\ANAL_A9"))
            _QD.Selected.AddField(New Field("", " LA\CA\PAYMNT_DAY"))
            _QD.Selected.AddField(New Field("", " LA\CA\DISC_DAYS"))
            _QD.Selected.AddField(New Field("", " LA\CA\DISCOUNT"))
            _QD.Selected.AddField(New Field("", " LA\CA\DISC_DAYS2"))
            _QD.Selected.AddField(New Field("", " LA\CA\DISCOUNT_2"))
            _QD.Selected.AddField(New Field("", " LA\CA\TAX_CODE"))
            _QD.Selected.AddField(New Field("", " LA\CA\DEF_BANK_CODE"))
            ' The LA\CA\BK\ columns are requested through AddSelectedField by path and come last,
            ' after all the Field-based joined columns.
            _QD.AddSelectedField("LA\CA\BK\BANK_CODE")
            _QD.AddSelectedField("LA\CA\BK\BANK_SEQUENCE")
            _QD.AddSelectedField("LA\CA\BK\LOOKUP")
            _QD.AddSelectedField("LA\CA\BK\UPDATED")
            _QD.AddSelectedField("LA\CA\BK\BANK")
            _QD.AddSelectedField("LA\CA\BK\BRANCH")
            _QD.AddSelectedField("LA\CA\BK\SORT_CODE")
            _QD.AddSelectedField("LA\CA\BK\ACC_NAME")
            _QD.AddSelectedField("LA\CA\BK\ACC_NUM")
            _QD.AddSelectedField("LA\CA\BK\TRANS_LIMIT")
            _QD.AddSelectedField("LA\CA\BK\TRANS_REF")
            _QD.AddSelectedField("LA\CA\BK\FIRST_PAYMENT")
            _QD.AddSelectedField("LA\CA\BK\COMMENTS")
            _QD.AddSelectedField("LA\CA\BK\ADDRESS_CODE")
        End Sub

#End Region

#Region "Today Query"
        ''' <summary>
        ''' Base query of stock movements
        ''' </summary>
        ''' <param name="_QD"></param>
        ''' <remarks></remarks>
        Public Shared Sub MakeUp_MovementQD(ByRef _QD As QD)
            ' Every call overwrites Descriptn and AnalQ0, with no DAG check, and appends to
            ' Selected without clearing. MakeUp_ICReportBase and the Movement builders rely on
            ' this base adding the _ME columns first, so their own columns follow.
            If _QD Is Nothing Then Exit Sub
            _QD.Descriptn = "System Query - Movements"
            _QD.AnalQ0 = "_ME"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "_ME\MM_KEY_ID"))
            _QD.Selected.AddField(New Field("", "_ME\SEQUENCE"))
            _QD.Selected.AddField(New Field("", "_ME\SERIAL_IDX"))
            _QD.Selected.AddField(New Field("", "_ME\LINKED_TEXT"))
            _QD.Selected.AddField(New Field("", "_ME\MVMNT_REF"))
            _QD.Selected.AddField(New Field("", "_ME\MVMNT_LINE"))
            _QD.Selected.AddField(New Field("", "_ME\LOCATION"))
            _QD.Selected.AddField(New Field("", "_ME\ITEM_CODE"))
            _QD.Selected.AddField(New Field("", "_ME\MVMNT_DATE"))
            _QD.Selected.AddField(New Field("", "_ME\STATUS"))
            _QD.Selected.AddField(New Field("", "_ME\RI_IND"))
            _QD.Selected.AddField(New Field("", "_ME\BATCH_NO"))
            _QD.Selected.AddField(New Field("", "_ME\BATCH_LINE"))
            _QD.Selected.AddField(New Field("", "_ME\RECPT_REF"))
            _QD.Selected.AddField(New Field("", "_ME\QUANTITY"))
            _QD.Selected.AddField(New Field("", "_ME\STD_VALUE"))
            _QD.Selected.AddField(New Field("", "_ME\LAT_VALUE"))
            _QD.Selected.AddField(New Field("", "_ME\AVE_VALUE"))
            _QD.Selected.AddField(New Field("", "_ME\PERIOD"))
            _QD.Selected.AddField(New Field("", "_ME\UNITS"))
            _QD.Selected.AddField(New Field("", "_ME\MVMNT_TYPE"))
            _QD.Selected.AddField(New Field("", "_ME\UPDTE_PHYS"))
            _QD.Selected.AddField(New Field("", "_ME\UPDTE_ORDR"))
            _QD.Selected.AddField(New Field("", "_ME\ALLOC_REF"))
            _QD.Selected.AddField(New Field("", "_ME\AUDIT_DATE"))
            _QD.Selected.AddField(New Field("", "_ME\ID_ENTERED"))
            _QD.Selected.AddField(New Field("", "_ME\ID_ALLOC"))
            _QD.Selected.AddField(New Field("", "_ME\ACCNT_CODE"))
            _QD.Selected.AddField(New Field("", "_ME\ASSET_CODE"))
            _QD.Selected.AddField(New Field("", "_ME\ASSET_SUB"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M0"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M1"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M2"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M3"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M4"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M5"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M6"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M7"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M8"))
            _QD.Selected.AddField(New Field("", "_ME\ANAL_M9"))
            _QD.Selected.AddField(New Field("", "_ME\ORIG_LINE_NO"))
            _QD.Selected.AddField(New Field("", "_ME\PO_VALUE"))
            ' Columns under _ME\MEX\ use one more path segment than the direct _ME columns above;
            ' all are appended in the order written.
            _QD.Selected.AddField(New Field("", "_ME\MEX\LOT_NO"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\PROD_DATE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\EXPIRY_DATE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\SERIAL_NO"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\TXN_AMOUNT"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\BAR_CODE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\CONV_CODE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\CONV_RATE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\AMOUNT"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL01"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL02"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL03"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL04"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL05"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL06"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL07"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL08"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL09"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL10"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL11"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL12"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL13"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL14"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\VAL15"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\SALES_ORD"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\SALES_ORD_LINE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\PURCH_ORD"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\PURCH_ORD_LINE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\INVOICE_NO"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\INVOICE_LINE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\WORK_ORD"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\WORK_ORD_LINE"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\DOC_PREF1"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\DOC_PREF2"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\DOC_PREF3"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\DOC_PREF4"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\DOC_NO1"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\DOC_NO2"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\DOC_NO3"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\DOC_NO4"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DESC1"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DESC2"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DESC3"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DESC4"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DESC5"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DATE1"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DATE2"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DATE3"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DATE4"))
            _QD.Selected.AddField(New Field("", "_ME\MEX\MOV_DATE5"))
        End Sub

#End Region

#Region "Aresst Code listing"

        ''' <summary>
        ''' create a sys query for ARestCode listing
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildAssetinfoQD(ByVal AssetIds As String) As QD
            ' SysNewQD supplies the QD for the id "SYSARQD"; Selected is then cleared, so the
            ' wildcard added next is the only selected field whatever the returned QD already
            ' held.
            Dim _qd As QD
            _qd = QD.SysNewQD("SYSARQD")
            _qd.Descriptn = "System Query - Asset Code"
            _qd.AnalQ0 = "AR"
            _qd.Share = False
            _qd.Selected.Clear()
            _qd.Selected.AddField(New Field("", "*"))
            Dim Field0 As New Field("", "AR\ASSET_CODE")
            ' A Nothing or empty AssetIds becomes "<ALL>", so the filter never has an empty
            ' FilterFrom. Any other text, including a comma list, is stored unchanged with no IN
            ' (...) wrapping, so the caller must supply it in final form.
            If String.IsNullOrEmpty(AssetIds) Then
                Field0.FilterFrom = "<ALL>"
            Else
                Field0.FilterFrom = AssetIds
            End If

            ' The flag is set before AddFilter, so the Field is handed over already marked as
            ' fixed; this builder passes the Field itself to AddFilter rather than a CloneFilter
            ' result.
            Field0._IsFixFilter = True
            _qd.AddFilter(Field0)

            Return _qd

        End Function

        ''' <summary>
        ''' build QD for listing of Asset Report
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildAssetListing() As QD
            ' Starts from the full report column set of MakeUp_LAReportBase and adds two range
            ' filters through Filters.AddField(CloneFilter), so the collection receives
            ' CloneFilter's result rather than the local Field objects.
            Dim _qd As velvatix.BO.SQLBuilder.QD = QD.SysNewQD("SYSASL")

            MakeUp_LAReportBase(_qd)

            ' The fourth constructor argument, "SP" here, is a format code passed to Field; the
            ' bounds "C" and "+1" are stored exactly as written.
            Dim Field5 As New Field("", "LA\PERIOD", "", "SP")
            Field5.FilterFrom = "C"
            Field5.FilterTo = "+1"
            _qd.Filters.AddField(Field5.CloneFilter)

            ' The "0" to "z" bounds form an open text range on ASSET_CODE; as an ordinary filter
            ' it is not marked fixed or forced-AND.
            Dim Field6 As New Field("", "LA\ASSET_CODE")
            Field6.FilterFrom = "0"
            Field6.FilterTo = "z"
            _qd.Filters.AddField(Field6.CloneFilter)

            Return _qd
        End Function
#End Region

#Region "Ledger Inquiry Queries"

        ''' <summary>
        ''' Built on MakeUp_LedgerQuery, so it selects the wildcard column; six filters follow. List
        ''' criteria such as account type and allocation are written as IN (...) and NOT IN (...)
        ''' text in FilterFrom, with no FilterTo.
        ''' </summary>
        Public Shared Function BuildLedgerRevaluationInquiry() As QD
            Dim _QD As QD = QD.SysNewQD("LRV01")
            MakeUp_LedgerQuery(_QD)

            ' This period filter uses format code "SPN", a literal seven-digit lower bound
            ' "1900001" and "-1" as upper bound, unlike the "SP" filters elsewhere that start at
            ' "C".
            Dim Field0 As New Field("", "LA\PERIOD", "", "SPN")
            Field0.FilterFrom = "1900001"
            Field0.FilterTo = "-1"
            _QD.Filters.AddField(Field0.CloneFilter)

            Dim Field01 As New Field("", "LA\CONV_CODE")
            ' CONV_CODE with "<>!" is the only filter in this query that carries both the
            ' _IsFixFilter and _forcedAND flags.
            Field01.FilterFrom = "<>!"
            Field01._IsFixFilter = True
            Field01._forcedAND = True
            _QD.Filters.AddField(Field01.CloneFilter)

            Dim Field1 As New Field("", "LA\JRNAL_TYPE")
            Field1.FilterFrom = "0"
            Field1.FilterTo = "z"
            _QD.Filters.AddField(Field1.CloneFilter)
            Dim Field2 As New Field("", "LA\ACCNT_CODE")
            Field2.FilterFrom = "0"
            Field2.FilterTo = "z"
            _QD.Filters.AddField(Field2.CloneFilter)
            Dim Field3 As New Field("", "LA\CA\ACCNT_TYPE")
            ' The list value is literal text: the codes B, C and D are not quoted, and no FilterTo
            ' is set.
            Field3.FilterFrom = "IN (B,C,D)"
            _QD.Filters.AddField(Field3.CloneFilter)
            Dim Field5 As New Field("", "LA\ALLOCATION")
            Field5.FilterFrom = "NOT IN (A,P,C)"
            _QD.Filters.AddField(Field5.CloneFilter)
            Return _QD
        End Function

        ''' <summary>
        ''' Four default criteria on the wildcard ledger query: PERIOD "C" to "+1" with format "SP",
        ''' TRANS_DATE "1" to "30" with format "SD", and open "0" to "z" text ranges on JRNAL_TYPE
        ''' and JRNAL_SRCE. None is marked fixed or forced-AND.
        ''' </summary>
        Public Shared Function BuildLedgerInquiry() As QD
            Dim _QD As QD = QD.SysNewQD("LQ001")
            MakeUp_LedgerQuery(_QD)

            Dim Field0 As New Field("", "LA\PERIOD", "", "SP")
            Field0.FilterFrom = "C"
            Field0.FilterTo = "+1"
            _QD.Filters.AddField(Field0.CloneFilter)
            Dim Field4 As New Field("", "LA\TRANS_DATE", "", "SD")
            Field4.FilterFrom = "1"
            Field4.FilterTo = "30"
            _QD.Filters.AddField(Field4.CloneFilter)
            Dim Field15 As New Field("", "LA\JRNAL_TYPE")
            Field15.FilterFrom = "0"
            Field15.FilterTo = "z"
            _QD.Filters.AddField(Field15.CloneFilter)
            Dim Field16 As New Field("", "LA\JRNAL_SRCE")
            Field16.FilterFrom = "0"
            Field16.FilterTo = "z"
            _QD.Filters.AddField(Field16.CloneFilter)
            Return _QD
        End Function

#End Region

#Region "Finacial Reports Queries"

        ''' <summary>
        ''' Create account list QD
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildAccountListing() As QD
            ' Report column set from MakeUp_LAReportBase with a single-period filter, "C" as both
            ' bounds under format "SP", and an open account code range.
            Dim _qd As velvatix.BO.SQLBuilder.QD = QD.SysNewQD("SYSAL")

            MakeUp_LAReportBase(_qd)

            Dim Field0 As New Field("", "LA\PERIOD", "", "SP")
            Field0.FilterFrom = "C"
            Field0.FilterTo = "C"
            _qd.Filters.AddField(Field0.CloneFilter)
            Dim Field00 As New Field("", "LA\ACCNT_CODE")
            Field00.FilterFrom = "0"
            Field00.FilterTo = "z"
            _qd.Filters.AddField(Field00.CloneFilter)

            Return _qd
        End Function


#End Region

#Region "Debtor Statement"

        ''' <summary>
        ''' Create QD for Debtor statement
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildDebtorStatementQD() As QD
            ' Report column set plus three filters: PERIOD from "1900001" to "C", account type "D"
            ' with an empty FilterTo, and an open range on the analysis column configured as the
            ' client code.
            Dim _qd As velvatix.BO.SQLBuilder.QD = QD.SysNewQD("SYSDRS")

            MakeUp_LAReportBase(_qd)

            Dim Field0 As New Field("", "LA\PERIOD", "", "SP")
            Field0.FilterFrom = "1900001"
            Field0.FilterTo = "C"
            _qd.Filters.AddField(Field0.CloneFilter)

            Dim Field1 As New velvatix.BO.SQLBuilder.Field("", "LA\CA\ACCNT_TYPE")
            Field1.FilterFrom = "D"
            Field1.FilterTo = ""
            _qd.Filters.AddField(Field1.CloneFilter)

            ' ClientND is upper-cased before use, so a setting of "t3" gives "T3" and the filter
            ' path "LA\ANAL_T3".
            Dim tCode As String = velvatix.BO.LA.LDInfo.GetLDInfo.ClientND.ToUpper
            ' The empty check sits between reading the setting and building the path, so an unset
            ' client code stops before a path "LA\ANAL_" could be formed.
            If String.IsNullOrEmpty(tCode) Then ExceptionThower.BusinessRuleStop("No T-Code is used as Client Code. Check Ledger Definition")
            Dim Field2 As New velvatix.BO.SQLBuilder.Field("", String.Format("LA\ANAL_{0}", tCode))
            Field2.FilterFrom = "0"
            Field2.FilterTo = "z"
            _qd.Filters.AddField(Field2.CloneFilter)

            Return _qd

        End Function

#End Region

#Region "Journal listing"
        ''' <summary>
        ''' Build QD for Journal listing
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildJournalListing() As QD
            ' Report column set with five filters: PERIOD "C" to "+1", TRANS_DATE "T" to "T" under
            ' "SD", JRNAL_NO "0" to "999999", and open text ranges on JRNAL_TYPE and JRNAL_SRCE.
            Dim _qd As velvatix.BO.SQLBuilder.QD = QD.SysNewQD("SYSJL")

            MakeUp_LAReportBase(_qd)

            Dim Field0 As New Field("", "LA\PERIOD", "", "SP")
            Field0.FilterFrom = "C"
            Field0.FilterTo = "+1"
            _qd.Filters.AddField(Field0.CloneFilter)
            Dim Field1 As New Field("", "LA\TRANS_DATE", "", "SD")
            Field1.FilterFrom = "T"
            Field1.FilterTo = "T"
            _qd.Filters.AddField(Field1.CloneFilter)
            Dim Field4 As New Field("", "LA\JRNAL_NO")
            Field4.FilterFrom = "0"
            Field4.FilterTo = "999999"
            _qd.Filters.AddField(Field4.CloneFilter)
            Dim Field5 As New Field("", "LA\JRNAL_TYPE")
            Field5.FilterFrom = "0"
            Field5.FilterTo = "z"
            _qd.Filters.AddField(Field5.CloneFilter)
            Dim Field6 As New Field("", "LA\JRNAL_SRCE")
            Field6.FilterFrom = "0"
            Field6.FilterTo = "z"
            _qd.Filters.AddField(Field6.CloneFilter)
            Return _qd
        End Function

#End Region

#Region " Drilldown and explosive "
        ''' <summary>
        ''' Build QD by Account Code
        ''' </summary>
        ''' <param name="AccountCode">Account ID</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildLQByAccount(ByVal AccountCode As String) As QD
            ' Drill-down to one account. The filter is fixed and forced-AND, and FilterTo is set
            ' to String.Empty so the whole criterion sits in FilterFrom. AccountCode is stored
            ' unchanged, so Nothing or an empty code reaches the filter as given.
            Dim _QD As QD = QD.SysNewQD("SYSLQ")

            MakeUp_LedgerQuery(_QD)

            Dim Field0 As New Field("", "LA\ACCNT_CODE")
            Field0.FilterFrom = AccountCode
            Field0.FilterTo = String.Empty
            Field0._forcedAND = True
            Field0._IsFixFilter = True
            _QD.AddFilter(Field0)

            Return _QD
        End Function

        ''' <summary>
        ''' Build LQ query by Debtor Code
        ''' </summary>
        ''' <param name="DebtorCode">Debtor Code</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildLQByDebtor(ByVal DebtorCode As String) As QD

            ' The client code column is read and checked before SysNewQD is called, so a missing
            ' setting stops the call before any QD is created.
            Dim tCode As String = velvatix.BO.LA.LDInfo.GetLDInfo.ClientND.ToUpper
            If String.IsNullOrEmpty(tCode) Then ExceptionThower.BusinessRuleStop("No T-Code is used as Client Code. Check Ledger Definition")

            ' The id "SYSDR" is shared with BuildLQByCreditor; the two builders differ only in the
            ' account type letter, "D" here and "C" there.
            Dim _QD As QD = QD.SysNewQD("SYSDR")

            MakeUp_LedgerQuery(_QD)

            Dim Field5 As New Field("", "LA\CA\ACCNT_TYPE")
            Field5.FilterFrom = "D"
            Field5.FilterTo = String.Empty
            Field5._IsFixFilter = True
            Field5._forcedAND = True
            _QD.AddFilter(Field5)
            ' Both filters are fixed and forced-AND. With ClientND "t1" and DebtorCode "C100", the
            ' second filter is on LA\ANAL_T1 with FilterFrom "C100" and an empty FilterTo.
            Dim Field0 As New Field("", String.Format("LA\ANAL_{0}", tCode))
            Field0.FilterFrom = DebtorCode
            Field0.FilterTo = String.Empty
            Field0._IsFixFilter = True
            Field0._forcedAND = True
            _QD.AddFilter(Field0)
            Return _QD
        End Function

        ''' <summary>
        ''' Creat LQ query by Creditor Code
        ''' </summary>
        ''' <param name="Creditor">Creditor Code</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildLQByCreditor(ByVal Creditor As String) As QD
            ' Same flow as BuildLQByDebtor: the client code column is resolved and checked first.
            ' Then come a fixed, forced-AND account type filter "C" and a fixed, forced-AND filter
            ' that puts Creditor on that column.
            Dim tCode As String = velvatix.BO.LA.LDInfo.GetLDInfo.ClientND.ToUpper
            If String.IsNullOrEmpty(tCode) Then ExceptionThower.BusinessRuleStop("No T-Code is used as Client Code. Check Ledger Definition")

            Dim _QD As QD = QD.SysNewQD("SYSDR")

            MakeUp_LedgerQuery(_QD)

            Dim Field5 As New Field("", "LA\CA\ACCNT_TYPE")
            Field5.FilterFrom = "C"
            Field5.FilterTo = String.Empty
            Field5._IsFixFilter = True
            Field5._forcedAND = True
            _QD.AddFilter(Field5)
            Dim Field0 As New Field("", String.Format("LA\ANAL_{0}", tCode))
            Field0.FilterFrom = Creditor
            Field0.FilterTo = String.Empty
            Field0._IsFixFilter = True
            Field0._forcedAND = True
            _QD.AddFilter(Field0)
            Return _QD
        End Function

        ''' <summary>
        ''' Create LQ query by Asset code
        ''' </summary>
        ''' <param name="AssetCode">Asset Code</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildLQByAsset(ByVal AssetCode As String) As QD
            ' The asset code filter is fixed and forced-AND, while the ASSET_IND range "1" to "z"
            ' is added through AddFilter as an ordinary filter.
            Dim _QD As QD = QD.SysNewQD("SYSSQ")

            MakeUp_LedgerQuery(_QD)

            Dim Field0 As New Field("", "LA\ASSET_CODE")
            Field0.FilterFrom = AssetCode
            Field0.FilterTo = String.Empty
            Field0._IsFixFilter = True
            Field0._forcedAND = True
            _QD.AddFilter(Field0)
            Dim Field2 As New Field("", "LA\ASSET_IND")
            Field2.FilterFrom = "1"
            Field2.FilterTo = "z"
            _QD.AddFilter(Field2)
            Return _QD
        End Function

        ''' <summary>
        ''' Create LQ query by Jounal Number
        ''' </summary>
        ''' <param name="JrnalNo">Journal Number</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildLQByJrnalNo(ByVal JrnalNo As String) As QD

            ' The journal number filter is neither fixed nor forced-AND, unlike the account,
            ' debtor, creditor and asset drill-downs above.
            Dim _QD As QD = QD.SysNewQD("SYSJQ")

            MakeUp_LedgerQuery(_QD)

            Dim Field0 As New Field("", "LA\JRNAL_NO")
            Field0.FilterFrom = JrnalNo
            Field0.FilterTo = String.Empty
            _QD.AddFilter(Field0)

            Return _QD
        End Function

#End Region
        ''' <summary>
        ''' Build QD from a Dictionary of parameters
        ''' </summary>
        ''' <param name="dic"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildLQByDic(ByVal dic As Dictionary(Of String, String)) As QD
            ' The wildcard ledger base plus whatever AddFilterDictionary derives from the
            ' dictionary entries; nothing else restricts the query. The id "SYSJQ" is the same one
            ' BuildLQByJrnalNo uses.
            Dim _QD As QD = QD.SysNewQD("SYSJQ")

            MakeUp_LedgerQuery(_QD)
            _QD.AddFilterDictionary(dic)
            Return _QD

        End Function

        ''' <summary>
        ''' Create LQ query by Jounal Reference
        ''' </summary>
        ''' <param name="Treference">Journal Reference</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildLQByTReference(ByVal Treference As String) As QD
            ' The journal reference filter goes through Filters.AddField(CloneFilter) rather than
            ' AddFilter and is not marked fixed.
            Dim _QD As QD = QD.SysNewQD("SYSLA")

            MakeUp_LedgerQuery(_QD)

            Dim Field0 As New Field("", "LA\TREFERENCE")
            Field0.FilterFrom = Treference
            Field0.FilterTo = String.Empty
            _QD.Filters.AddField(Field0.CloneFilter)

            Return _QD
        End Function

#Region "BS Balance calculation on SQL"

        Public Shared Function BuildAccountBalance(Optional ByVal DecoratedWithContext As Boolean = True) As String
            ' The SQL is the text of a VB XML literal. {LLL} and {XXX} are placeholders inside the
            ' table name SA{LLL}FLDG{XXX}, and the statement totals AMOUNT per account and period,
            ' sorted the same way.
            Dim strSQL As String = <sql>SELECT ACCNT_CODE, PERIOD, SUM(AMOUNT) AS [AMOUNT] FROM SA{LLL}FLDG{XXX} GROUP BY ACCNT_CODE, PERIOD ORDER BY ACCNT_CODE, PERIOD</sql>.Value

            ' With DecoratedWithContext False, the placeholders are returned unreplaced and the
            ' caller must substitute them.
            If DecoratedWithContext Then
                strSQL = strSQL.Replace("{XXX}", velvatix.Helper.Context.velvatixContext.CurrentBECode)
                ' Every "A" in the current ledger code becomes "L" before insertion: with
                ' CurrentLDG "A" and CurrentBECode "XYZ", the table name becomes SALFLDGXYZ.
                strSQL = strSQL.Replace("{LLL}", velvatix.Helper.Context.velvatixContext.CurrentLDG.Replace("A", "L"))
            End If

            Return strSQL

        End Function

#End Region

#Region "Allocation queries"

        ''' <summary>
        ''' Wildcard ledger base with an open account code range and two ALLOCATION filters. One has
        ''' FilterFrom "!" and an empty FilterTo, the other the range "0" to "9"; both are added as
        ''' separate entries on the same column.
        ''' </summary>
        Public Shared Function BuildPrepaymentAllocation() As QD
            Dim _QD As QD = QD.SysNewQD("SYSPALS")

            MakeUp_LedgerQuery(_QD)

            Dim Field0 As New Field("", "LA\ACCNT_CODE")
            Field0.FilterFrom = "0"
            Field0.FilterTo = "z"
            _QD.Filters.AddField(Field0.CloneFilter)
            Dim Field2 As New Field("", "LA\ALLOCATION")
            Field2.FilterFrom = "!"
            Field2.FilterTo = ""
            _QD.Filters.AddField(Field2.CloneFilter)
            Dim Field12 As New Field("", "LA\ALLOCATION")
            Field12.FilterFrom = "0"
            Field12.FilterTo = "9"
            _QD.Filters.AddField(Field12.CloneFilter)
            Return _QD
        End Function

        ''' <summary>
        ''' Same filters as BuildPrepaymentAllocation; the only difference is the QD id "SYSRVAS".
        ''' </summary>
        Public Shared Function BuildUnearnedRevenueAllocation() As QD
            Dim _QD As QD = QD.SysNewQD("SYSRVAS")

            MakeUp_LedgerQuery(_QD)

            Dim Field0 As New Field("", "LA\ACCNT_CODE")
            Field0.FilterFrom = "0"
            Field0.FilterTo = "z"
            _QD.Filters.AddField(Field0.CloneFilter)
            Dim Field2 As New Field("", "LA\ALLOCATION")
            Field2.FilterFrom = "!"
            Field2.FilterTo = ""
            _QD.Filters.AddField(Field2.CloneFilter)
            Dim Field12 As New Field("", "LA\ALLOCATION")
            Field12.FilterFrom = "0"
            Field12.FilterTo = "9"
            _QD.Filters.AddField(Field12.CloneFilter)
            Return _QD
        End Function

#End Region

#Region "TimeSheet Query"

        ''' <summary>
        ''' Build default QD for TimeSheet inquiry
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildTimeSheetInquiry() As QD
            ' Built inline rather than through a MakeUp_ helper: the description is DAG-guarded as
            ' in MakeUp_LedgerQuery and the wildcard is appended. Two filters follow: EMPL_CODE
            ' from "0" to "zzz", and PERIOD "C" under format "SP" with an empty upper bound.
            Dim _qd As QD = QD.SysNewQD("TSH001")
            If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - TimeSheet"
            _qd.AnalQ0 = "TSH"
            _qd.Share = False
            _qd.Selected.AddField(New Field("", "*"))
            Dim Field1 As New Field("", "TSH\EMPL_CODE")
            Field1.FilterFrom = "0"
            Field1.FilterTo = "zzz"
            _qd.Filters.AddField(Field1.CloneFilter)
            Dim Field0 As New Field("", "TSH\PERIOD", "", "SP")
            Field0.FilterFrom = "C"
            Field0.FilterTo = ""
            _qd.Filters.AddField(Field0.CloneFilter)

            Return _qd
        End Function

#End Region

#Region "Payroll Query"

        ''' <summary>
        ''' Build Payroll query for inquiry
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildPayrollInquiry() As QD
            ' Same inline pattern as BuildTimeSheetInquiry on the EPR source, with three filters:
            ' an EMPL_CODE range, JRNAL_NO "0" to "9999999", and PERIOD "C" under format "SP".
            Dim _qd As QD = QD.SysNewQD("EPR001")
            If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - Payroll"
            _qd.AnalQ0 = "EPR"
            _qd.Share = False
            _qd.Selected.AddField(New Field("", "*"))
            Dim Field1 As New Field("", "EPR\EMPL_CODE")
            Field1.FilterFrom = "0"
            Field1.FilterTo = "ÿ"
            _qd.Filters.AddField(Field1.CloneFilter)
            Dim Field2 As New Field("", "EPR\JRNAL_NO")
            Field2.FilterFrom = "0"
            Field2.FilterTo = "9999999"
            _qd.Filters.AddField(Field2.CloneFilter)
            Dim Field0 As New Field("", "EPR\PERIOD", "", "SP")
            Field0.FilterFrom = "C"
            Field0.FilterTo = ""
            _qd.Filters.AddField(Field0.CloneFilter)

            Return _qd
        End Function
#End Region

#Region "Event query"
        ''' <summary>
        ''' Build Event query for inquiry
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildEventInquiry() As QD

            ' Event inquiry on EEV. The three Fields are passed to AddFilter directly, not through
            ' Filters.AddField(CloneFilter), and EVENT_DATE uses format "SDN" with the bounds "FM"
            ' and "LM".
            Dim _qd As QD = QD.SysNewQD("EEV001")
            If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - Event"
            _qd.AnalQ0 = "EEV"
            _qd.Share = False
            _qd.Selected.AddField(New Field("", "*"))
            Dim Field0 As New Field("", "EEV\EVENT_TYPE")
            Field0.FilterFrom = "0"
            Field0.FilterTo = "zzz"
            _qd.AddFilter(Field0)
            Dim Field1 As New Field("", "EEV\EMPL_CODE")
            Field1.FilterFrom = "0"
            Field1.FilterTo = "zzz"
            _qd.AddFilter(Field1)
            Dim Field2 As New Field("", "EEV\EVENT_DATE", "", "SDN")
            Field2.FilterFrom = "FM"
            Field2.FilterTo = "LM"
            _qd.AddFilter(Field2)
            Return _qd

        End Function
#End Region


#Region "EPR Query"

        ''' <summary>
        ''' Public payroll base: DAG-guarded description, the wildcard, then the four name columns
        ''' under EPR\EMP\. EPRQD declares a private Sub with this same name that omits the name
        ''' columns, and calls made inside EPRQD bind to that nested one.
        ''' </summary>
        Public Shared Sub MakeUp_PayrollQuery(ByRef _QD As QD)
            If _QD Is Nothing Then Exit Sub
            If _QD.DAG <> "SYSTM" Then _QD.Descriptn = "System Query - Payroll"
            _QD.AnalQ0 = "EPR"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "*"))
            _QD.AddSelectedField("EPR\EMP\OTHER_NAME")
            _QD.AddSelectedField("EPR\EMP\FIRST_NAME")
            _QD.AddSelectedField("EPR\EMP\MID_NAME")
            _QD.AddSelectedField("EPR\EMP\LAST_NAME")

        End Sub

        Public Shared Function Build_PayrollQueryByEmplCode(ByRef pEmpl As String) As QD
            ' pEmpl is ByRef, so the caller's variable is replaced by the StrUtilities.Nz result,
            ' with "!" as the alternative value; the filter below uses that same value.
            pEmpl = StrUtilities.Nz(pEmpl, "!")
            Dim _QD As QD = QD.SysNewQD("EPR_EMP")
            _QD.Descriptn = "System Query - Payroll by Employee Codes"
            _QD.AnalQ0 = "EPR"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "*"))
            _QD.AddSelectedField("EPR\EMP\OTHER_NAME")
            _QD.AddSelectedField("EPR\EMP\FIRST_NAME")
            _QD.AddSelectedField("EPR\EMP\MID_NAME")
            _QD.AddSelectedField("EPR\EMP\LAST_NAME")

            Dim Field1 As New Field("", "EPR\EMPL_CODE")

            ' Only FilterFrom is set on the employee filter, and it is added through CloneFilter
            ' with neither the fixed nor the forced-AND flag.
            Field1.FilterFrom = pEmpl
            _QD.Filters.AddField(Field1.CloneFilter)
            Return _QD
        End Function

        ''' <summary>
        ''' pJrnalNo is ByRef but never assigned, so the caller's value is unchanged. The id
        ''' "EPR_EMP" is shared with Build_PayrollQueryByEmplCode, and the selection is the same
        ''' wildcard plus four name columns.
        ''' </summary>
        Public Shared Function Build_PayrollQueryByJrnalNo(ByRef pJrnalNo As Integer) As QD
            Dim _QD As QD = QD.SysNewQD("EPR_EMP")
            _QD.Descriptn = "System Query - Payroll by Jrnal Number"
            _QD.AnalQ0 = "EPR"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "*"))
            _QD.AddSelectedField("EPR\EMP\OTHER_NAME")
            _QD.AddSelectedField("EPR\EMP\FIRST_NAME")
            _QD.AddSelectedField("EPR\EMP\MID_NAME")
            _QD.AddSelectedField("EPR\EMP\LAST_NAME")

            Dim Field1 As New Field("", "EPR\JRNAL_NO")

            ' CStr turns the journal number into filter text, so 1024 becomes "1024".
            Field1.FilterFrom = CStr(pJrnalNo)
            _QD.AddFilter(Field1)

            Return _QD
        End Function

#End Region
        ''' <summary>
        ''' Turns a caller's employee argument into filter text for the TSH builders. Empty input
        ''' widens to every employee for an HR admin and to the user's staff list otherwise. Text
        ''' already starting with &lt;&lt;, *=, ^= or IN ( comes back unchanged, a bare list
        ''' separated by commas or pipes is wrapped in IN (...), and a single code passes through as
        ''' given.
        ''' </summary>
        Private Shared Function GetEmployeesCriteria(ByVal pEmpl As String) As String
            ' VB's string = treats Nothing as equal to String.Empty, so a Nothing argument takes
            ' this branch too.
            If pEmpl = String.Empty Then
                If velvatix.BO.HR.HRBDInfo.GetHRBDInfo.ImHRAdmin Then
                    pEmpl = "<ALL>"
                Else
                    ' The staff codes from MyCompany.MyStaff(True) are joined with commas and
                    ' wrapped, so staff E1 and E2 give "IN (E1,E2)"; the codes are not quoted.
                    pEmpl = "IN (" & String.Join(",", velvatix.BO.MyCompany.MyStaff(True).ToArray) & ")"
                End If
            Else
                ' Text with these prefixes is returned at once, exactly as the caller wrote it.
                If pEmpl.StartsWith("<<") OrElse pEmpl.StartsWith("*=") OrElse pEmpl.StartsWith("^=") Then
                    Return pEmpl
                ElseIf pEmpl.Equals("ALL", StringComparison.OrdinalIgnoreCase) OrElse pEmpl.Equals("<ALL>", StringComparison.OrdinalIgnoreCase) Then
                    If velvatix.BO.HR.HRBDInfo.GetHRBDInfo.ImHRAdmin Then
                        pEmpl = "ALL"
                    Else
                        pEmpl = "IN (" & String.Join(",", velvatix.BO.MyCompany.MyStaff(True).ToArray) & ")"
                    End If
                ElseIf pEmpl.StartsWith("IN (") Then
                    '== do nothing
                ElseIf pEmpl.Contains(",") OrElse pEmpl.Contains("|") Then
                    ' Text starting with "IN (" was left alone by the branch above. Anything else
                    ' containing "," or "|" is wrapped with its separator kept, so "E1|E2" becomes
                    ' "IN (E1|E2)".
                    pEmpl = "IN (" & pEmpl & ")"
                End If
            End If
            Return pEmpl
        End Function

#Region "Time sheet entries query"
        ''' <summary>
        ''' Timesheet entries for an employee selection in one period. The employee text goes
        ''' through GetEmployeesCriteria and then Nz with "!", and the period through
        ''' SmartPeriod.toSunPeriod, before either reaches a filter; the SITE filter is set to
        ''' "TSM".
        ''' </summary>
        Public Shared Function Build_TimesheetEntriesQueryByEmplCodePerPeriod(ByVal pEmpl As String, ByVal pPeriod As String) As QD
            ' Order matters: GetEmployeesCriteria first turns an empty argument into "<ALL>" or a
            ' staff IN list, so the Nz fallback "!" only applies to what that step returns.
            pEmpl = GetEmployeesCriteria(pEmpl)
            pEmpl = StrUtilities.Nz(pEmpl, "!")
            pPeriod = New velvatix.Helper.SmartPeriod(pPeriod).toSunPeriod

            Dim _QD As QD = QD.SysNewQD("TSH_EMP_PRD")
            _QD.Descriptn = "System Query - Timesheet Employee Codes per Period"
            _QD.AnalQ0 = "TSH"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "*"))
            Dim Field1 As New Field("", "TSH\EMPL_CODE", pEmpl)
            Field1.FilterFrom = pEmpl
            ' AddFilter with a path and a named FilterFrom builds the Field itself; the PERIOD
            ' call passes "SP" as its format code.
            _QD.AddFilter("TSH\EMPL_CODE", FilterFrom:=pEmpl)
            _QD.AddFilter("TSH\PERIOD", "SP", pPeriod)
            _QD.AddFilter("TSH\SITE", FilterFrom:="TSM")
            Return _QD
        End Function

        ''' <summary>
        ''' Build standard QD to apply Timesheet approval process,
        ''' that bases on QD:TSAPPR_SYS
        ''' </summary>
        ''' <param name="pEmpl"></param>
        ''' <param name="pPeriod"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Build_TSAByEmplCodesPerPeriod(ByVal pEmpl As String, ByVal pPeriod As String) As QD
            ' Returns a working QD based on the shared "TSAPPR_SYS" query, with its employee and
            ' period filters replaced by the arguments. If the shared query exists, it must use
            ' the TSH source. If not, it is created, shared and saved, and a failure there falls
            ' back to an unsaved per-user query.
            Dim _QD As QD = Nothing
            Dim _toReturn As QD = Nothing
            If QD.Exists("TSAPPR_SYS") Then
                _QD = QD.GetQD("TSAPPR_SYS")
                ' A stored TSAPPR_SYS on another source is rejected through BusinessRuleStop
                ' instead of being used.
                If _QD.AnalQ0 = "TSH" Then
                    ' All later edits are made on the Clone result, not on the QD that GetQD
                    ' returned.
                    _toReturn = _QD.Clone
                Else
                    ExceptionThower.BusinessRuleStop("Timesheet Approval query must base on TSH data source")
                End If
            Else
                Try
                    _QD = QD.NewQD("TSAPPR_SYS")
                    _QD.AnalQ0 = "TSH"
                    _QD.Descriptn = SatResourceProxy.ResStr("System Query - Timesheet Employee Codes per Period")
                    _QD.Share = True
                    ' Save runs before Clone, so the shared query is stored without the employee,
                    ' period and site filters added later in this function.
                    _toReturn = _QD.Save().Clone
                Catch ex As Exception
                    TextLogger.Log(ex)
                    ' On any failure during creation or save, the exception is logged and a
                    ' per-user QD named "TSH_" plus the user code is used instead; for user U1
                    ' that is "TSH_U1". It is not saved here.
                    _toReturn = QD.NewQD("TSH_" & Context.velvatixContext.CurrentUserCode)
                    _toReturn.AnalQ0 = "TSH"
                End Try

            End If

            pEmpl = GetEmployeesCriteria(pEmpl)
            pEmpl = StrUtilities.Nz(pEmpl, "!")
            pPeriod = New velvatix.Helper.SmartPeriod(pPeriod).toSunPeriod

            ' The selection is reset to the wildcard, discarding whatever columns the stored query
            ' selected.
            _toReturn.Selected.Clear()
            _toReturn.Selected.AddField(New Field("", "*"))
            Dim pl As New List(Of Field)
            ' Filters whose MyCode matches EMPL_CODE|PERIOD are collected first and removed in a
            ' second loop, so Filters is not changed while For Each walks it; this drops stored
            ' employee and period criteria before the new ones are added.
            For Each f As Field In _toReturn.Filters
                If f.MyCode.MatchesRegExp("EMPL_CODE|PERIOD") Then
                    pl.Add(f)
                End If
            Next
            For Each f As Field In pl
                _toReturn.Filters.Remove(f)
            Next

            ' These filters are added after the removal, so the employee and period criteria come
            ' from the arguments; any other filters from the stored query remain.
            _toReturn.AddFilter("TSH\EMPL_CODE", FilterFrom:=pEmpl)
            _toReturn.AddFilter("TSH\PERIOD", "SP", pPeriod)
            _toReturn.AddFilter("TSH\SITE", FilterFrom:="TSM")
            Return _toReturn
        End Function

        ''' <summary>
        ''' Selects only the MIN or MAX of TSH\PERIOD for the employee selection at site "TSM", with
        ''' no wildcard column and no period filter. The employee text follows the same
        ''' GetEmployeesCriteria-then-Nz path as the other timesheet builders, and the id
        ''' "TSH_EMP_PRD" is shared with Build_TimesheetEntriesQueryByEmplCodePerPeriod.
        ''' </summary>
        Public Shared Function GetMaxMinPeriodOfListQD(ByVal pEmpl As String, ByVal IsMin As Boolean) As QD
            pEmpl = GetEmployeesCriteria(pEmpl)
            pEmpl = StrUtilities.Nz(pEmpl, "!")

            Dim _QD As QD = QD.SysNewQD("TSH_EMP_PRD")
            _QD.Descriptn = "System Query - First Period"
            _QD.AnalQ0 = "TSH"
            _QD.Share = False
            If IsMin Then
                ' IsMin picks the aggregate name passed to AddSelectedAgregatedField: True gives
                ' "MIN", False gives "MAX".
                _QD.AddSelectedAgregatedField("MIN", "TSH\PERIOD")
            Else
                _QD.AddSelectedAgregatedField("MAX", "TSH\PERIOD")
            End If
            Dim Field1 As New Field("", "TSH\EMPL_CODE", pEmpl)
            Field1.FilterFrom = pEmpl
            _QD.AddFilter("TSH\EMPL_CODE", FilterFrom:=pEmpl)
            _QD.AddFilter("TSH\SITE", FilterFrom:="TSM")
            Return _QD
        End Function

        ''' <summary>
        ''' Timesheet query on TSH with a wildcard selection and filters taken only from the
        ''' dictionary; unlike the other TSH builders, no employee or site filter is added.
        ''' </summary>
        Public Shared Function BuildTSH_QD_ByDic(ByVal dic As Dictionary(Of String, String)) As QD

            Dim _QD As QD = QD.SysNewQD("SYSTSH")
            _QD.Descriptn = "System Query - Timesheet by dictionary"
            _QD.AnalQ0 = "TSH"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "*"))
            _QD.AddFilterDictionary(dic)

            Return _QD

        End Function

#End Region

#Region "Leaves query"

        ''' <summary>
        ''' Builds a leaves query on TSH for an employee selection. _employees accepts the keywords
        ''' "MyStaff" and "MySelf" or a literal filter value, and TS_STATUS is filtered with "!".
        ''' AdhocParams may add further filters, but its EMPL_CODE keys are removed before they are
        ''' applied.
        ''' </summary>
        Public Shared Function BuildLeavesQD(Optional ByVal _employees As String = "MyStaff", _
                                             Optional ByVal AdhocParams As Dictionary(Of String, String) = Nothing) As QD
            Dim _QD As QD = Nothing
            Dim _toReturn As QD = Nothing
            ' An existing LEAVES_SYS must be on TSH, and its Clone becomes the working query.
            If QD.Exists("LEAVES_SYS") Then
                _QD = QD.GetQD("LEAVES_SYS")
                If _QD.AnalQ0 = "TSH" Then
                    _toReturn = _QD.Clone
                Else
                    ExceptionThower.BusinessRuleStop("Leaves query must base on TSH data source")
                End If
            Else
                ' When LEAVES_SYS is missing it is created, shared and saved, but _toReturn stays
                ' Nothing, so this call still continues with the per-user fallback below; only
                ' later calls find and clone the saved query. A save failure is logged and changes
                ' nothing else.
                Try
                    _QD = QD.NewQD("LEAVES_SYS")
                    _QD.AnalQ0 = "TSH"
                    _QD.Descriptn = SatResourceProxy.ResStr("System Query - Leaves of employees in my department")
                    _QD.Share = True
                    _QD.Save()
                Catch ex As Exception
                    TextLogger.Log(ex)
                End Try
            End If

            ' Reached with Nothing on the first-creation path; the fallback is named "TSH_" plus
            ' the user code.
            If _toReturn Is Nothing Then
                _toReturn = QD.NewQD("TSH_" & Context.velvatixContext.CurrentUserCode)
                _toReturn.AnalQ0 = "TSH"
            End If

            ' Description, selection and DAG are reset on every path, so a cloned LEAVES_SYS
            ' contributes only its filters and its other settings.
            _toReturn.Descriptn = SatResourceProxy.ResStr("System Query-Leaves of employees in my department")
            _toReturn.Selected.Clear()
            _toReturn.AddSelectedField("*")
            _toReturn.DAG = "SYSTEM"
            ' "MyStaff" converts the staff list through ConvertToParameter with "<<", "," and "!";
            ' "MySelf" uses the current employee code; anything else passes through Nz with "!" as
            ' the alternative value.
            If _employees = "MyStaff" Then
                _employees = velvatix.Helper.ConvertToParameter(MyCompany.MyStaff(True), "<<", ",", "!")
            ElseIf _employees = "MySelf" Then
                _employees = StrUtilities.Nz(Context.velvatixContext.EmplCode, "!")
            Else
                _employees = StrUtilities.Nz(_employees, "!")
            End If
            _toReturn.AddFilter("TSH\EMPL_CODE", FilterFrom:=_employees)
            _toReturn.AddFilter("TSH\TS_STATUS", FilterFrom:="!")
            ' The two Remove calls act on the caller's own dictionary, so its EMPL_CODE and
            ' empl_code entries are gone after the call; this keeps the adhoc filters from adding
            ' an employee criterion next to the one set above.
            If Not AdhocParams Is Nothing Then
                If AdhocParams.ContainsKey("EMPL_CODE") Then AdhocParams.Remove("EMPL_CODE")
                If AdhocParams.ContainsKey("empl_code") Then AdhocParams.Remove("empl_code")
                _toReturn.AddFilterDictionary(AdhocParams)
            End If
            Return _toReturn
        End Function

        ''' <summary>
        ''' Returns the LINE_NO values of leave rows for the employee selection in one period.
        ''' pEmplCode is passed as BuildLeavesQD's first argument, so "MyStaff" and "MySelf" keep
        ''' their keyword meaning and TS_STATUS stays filtered with "!".
        ''' </summary>
        Public Shared Function GetLeavesTSHInPeriod(ByVal pEmplCode As String, ByVal pPeriod As String) As List(Of String)
            Dim _qd As QD = BuildLeavesQD(pEmplCode)
            _qd.Selected.Clear()
            _qd.AddSelectedField("TSH\LINE_NO")
            _qd.DAG = "SYSTEM"
            ' The period goes through SmartPeriod.toSunPeriod before becoming the filter value; no
            ' format code is given for it.
            _qd.AddFilter("TSH\PERIOD", FilterFrom:=New velvatix.Helper.SmartPeriod(pPeriod).toSunPeriod)
            ' The SQL is built and run through SQLCommander.Extract rather than QD.Extract. Only
            ' the first column of each row is read, which is the LINE_NO field the selection was
            ' cut down to.
            Dim sql As String = _qd.BuildSQL()
            Dim dt As DataTable = Helper.SQLCommander.Extract(sql)
            Dim toReturn As New List(Of String)
            For Each row As DataRow In dt.Rows
                toReturn.Add(row(0).ToString)
            Next
            Return toReturn
        End Function

        ''' <summary>
        ''' Same as GetLeavesTSHInPeriod except for an extra TS_STATUS filter with "&lt;ALL&gt;" and
        ''' an empty format code, added after the "!" filter that BuildLeavesQD placed on the same
        ''' column.
        ''' </summary>
        Public Shared Function GetAllLeavesInPeriod(ByVal pEmplCode As String, ByVal pPeriod As String) As List(Of String)
            Dim _qd As QD = BuildLeavesQD(pEmplCode)
            _qd.Selected.Clear()
            _qd.AddSelectedField("TSH\LINE_NO")
            _qd.DAG = "SYSTEM"
            _qd.AddFilter("TSH\PERIOD", FilterFrom:=New velvatix.Helper.SmartPeriod(pPeriod).toSunPeriod)
            _qd.AddFilter("TSH\TS_STATUS", "", "<ALL>")
            Dim sql As String = _qd.BuildSQL()
            Dim dt As DataTable = Helper.SQLCommander.Extract(sql)
            Dim toReturn As New List(Of String)
            For Each row As DataRow In dt.Rows
                toReturn.Add(row(0).ToString)
            Next
            Return toReturn
        End Function

#End Region

#Region " Emplyee query "

        ''' <summary>
        ''' Returns the trimmed employee codes that match the dictionary's filters. The QD id is
        ''' "EMP_" plus the user code, so the same name is reused on every call by that user.
        ''' </summary>
        Public Shared Function GetFilteredEmplList(ByVal dic As Dictionary(Of String, String)) As List(Of String)
            Dim _qd As QD = QD.NewQD("EMP_" & Context.velvatixContext.CurrentUserCode)
            _qd.AnalQ0 = "EMP"
            _qd.Descriptn = "Runtime"
            _qd.AddFilterDictionary(dic)
            Dim toReturn As New List(Of String)
            ' If AddFilterDictionary produced no filter, the empty list is returned before any
            ' extraction, so an empty or unusable dictionary never runs the query without
            ' criteria.
            If _qd.Filters.Count = 0 Then Return toReturn
            _qd.AddSelectedField("EMP\EMPL_CODE")
            Dim dt As DataTable = _qd.Extract()
            For Each r As DataRow In dt.Rows
                ' Each code is trimmed, so padded values come back without surrounding spaces.
                toReturn.Add(r(0).ToString.Trim)
            Next
            Return toReturn
        End Function

        ''' <summary>
        ''' Employee query with the dictionary's filters, the wildcard and thirty EEX extension
        ''' columns. The filters are added before the selection, and the QD is neither saved nor run
        ''' here.
        ''' </summary>
        Public Shared Function BuildEmplQD(ByVal dic As Dictionary(Of String, String)) As QD
            Dim _qd As QD = QD.NewQD("EMP_" & Context.velvatixContext.CurrentUserCode)
            _qd.AnalQ0 = "EMP"
            _qd.Descriptn = "Employee's query"
            _qd.AddFilterDictionary(dic)
            _qd.AddSelectedField("*")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC0")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC1")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC2")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC3")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC4")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC5")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC6")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC7")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC8")
            _qd.AddSelectedField("EMP\EEX\EMP_DESC9")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE0")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE1")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE2")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE3")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE4")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE5")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE6")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE7")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE8")
            _qd.AddSelectedField("EMP\EEX\EMP_DATE9")
            _qd.AddSelectedField("EMP\EEX\EMP_PERIOD0")
            _qd.AddSelectedField("EMP\EEX\EMP_PERIOD1")
            _qd.AddSelectedField("EMP\EEX\EMP_PERIOD2")
            _qd.AddSelectedField("EMP\EEX\EMP_PERIOD3")
            _qd.AddSelectedField("EMP\EEX\EMP_PERIOD4")
            _qd.AddSelectedField("EMP\EEX\EMP_NOTE1")
            _qd.AddSelectedField("EMP\EEX\EMP_NOTE2")
            _qd.AddSelectedField("EMP\EEX\EMP_NOTE3")
            _qd.AddSelectedField("EMP\EEX\EMP_NOTE4")
            _qd.AddSelectedField("EMP\EEX\EMP_NOTE5")
            Return _qd
        End Function

#End Region

#Region " Advance for employee query "
        ''' <summary>
        ''' Uses QD.NewQD with the fixed id "SYSADE" rather than SysNewQD. Filters come only from
        ''' the dictionary, and the wildcard is selected after them.
        ''' </summary>
        Public Shared Function BuildADE_QD(ByVal dic As Dictionary(Of String, String)) As QD
            Dim _qd As QD = QD.NewQD("SYSADE")
            _qd.AnalQ0 = "ADE"
            _qd.Descriptn = "Advance for employee"
            _qd.AddFilterDictionary(dic)
            _qd.AddSelectedField("*")
            Return _qd
        End Function

#End Region

#Region " Advance for employee header query "
        ''' <summary>
        ''' Same as BuildADE_QD, on the ADH source with id "SYSADH"; the description text is
        ''' identical to the ADE one.
        ''' </summary>
        Public Shared Function BuildADH_QD(ByVal dic As Dictionary(Of String, String)) As QD
            Dim _qd As QD = QD.NewQD("SYSADH")
            _qd.AnalQ0 = "ADH"
            _qd.Descriptn = "Advance for employee"
            _qd.AddFilterDictionary(dic)
            _qd.AddSelectedField("*")
            Return _qd
        End Function

#End Region

#Region "Work Order Query"
        ''' <summary>
        ''' Build default QD for Work Order inquiry
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildWorkOrderInquiry() As QD
            ' Work order inquiry on the WO source: CONTACT_ID and SERIAL_NO ranges from "!" to
            ' "zzz", and a WO_DATE range from "1" to "LM" under format "SDN".
            Dim _qd As QD = QD.SysNewQD("WO0001")

            If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - Work Order"
            _qd.AnalQ0 = "WO"
            _qd.Share = False
            _qd.Selected.AddField(New Field("", "*"))

            Dim Field0 As New Field("", "WO\CONTACT_ID")
            Field0.FilterFrom = "!"
            Field0.FilterTo = "zzz"
            _qd.Filters.AddField(Field0.CloneFilter)
            Dim Field1 As New Field("", "WO\SERIAL_NO")
            Field1.FilterFrom = "!"
            Field1.FilterTo = "zzz"
            _qd.Filters.AddField(Field1.CloneFilter)
            Dim Field2 As New Field("", "WO\WO_DATE", "", "SDN")
            Field2.FilterFrom = "1"
            Field2.FilterTo = "LM"
            _qd.Filters.AddField(Field2.CloneFilter)
            Return _qd
        End Function


        ''' <summary>
        ''' Same id "WO0001" and base as BuildWorkOrderInquiry, but with a single WO_DATE filter
        ''' whose bounds are the caller's strings, used unchanged under format "SDN".
        ''' </summary>
        Public Shared Function Build_WorkOrder_InPeriod(ByVal fromDate As String, ByVal todate As String) As QD
            Dim _qd As QD = QD.SysNewQD("WO0001")
            If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - Work Order"
            _qd.AnalQ0 = "WO"
            _qd.Share = False
            _qd.Selected.AddField(New Field("", "*"))
            Dim Field2 As New Field("", "WO\WO_DATE", "", "SDN")
            Field2.FilterFrom = fromDate
            Field2.FilterTo = todate
            _qd.Filters.AddField(Field2.CloneFilter)
            Return _qd
        End Function

        Public Shared Function BuildWorkOrderInquiryByDic(ByVal dic As Dictionary(Of String, String)) As QD
            Dim _qd As QD = QDFactory.BuildWorkOrderInquiry
            ' The default filters of BuildWorkOrderInquiry are cleared, so only the dictionary's
            ' filters remain; its description, source and wildcard selection are kept.
            _qd.Filters.Clear()
            _qd.AddFilterDictionary(dic)
            Return _qd
        End Function

#End Region

        ''' <summary>
        ''' LTN query with a wildcard selection and filters taken from the dictionary only.
        ''' </summary>
        Public Shared Function BuildLTNQByDic(ByVal dic As Dictionary(Of String, String)) As QD

            Dim _QD As QD = QD.SysNewQD("SYSLTN")
            _QD.Descriptn = "System Query - Loan by dictionary"
            _QD.AnalQ0 = "LTN"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "*"))
            _QD.AddFilterDictionary(dic)

            Return _QD

        End Function

#Region " RFQ Header "

        ''' <summary>
        ''' Always overwrites Descriptn, with no DAG check, and appends the wildcard through
        ''' AddSelectedField.
        ''' </summary>
        Public Shared Sub MakeUp_RQH(ByRef _QD As QD)
            If _QD Is Nothing Then Exit Sub
            _QD.Descriptn = "System Query - RQH"
            _QD.AnalQ0 = "RQH"
            _QD.Share = False
            _QD.AddSelectedField("*")

        End Sub

        ''' <summary>
        ''' The RQH base is applied first, then the dictionary's filters on top.
        ''' </summary>
        Public Shared Function BuildRQH_QD(ByVal dic As Dictionary(Of String, String)) As QD
            Dim _QD As QD = QD.SysNewQD("SYRQH")
            MakeUp_RQH(_QD)
            _QD.AddFilterDictionary(dic)
            Return _QD
        End Function
#End Region

#Region " RFQ Detail "

        Public Shared Sub MakeUp_RQD(ByRef _QD As QD)
            If _QD Is Nothing Then Exit Sub
            _QD.Descriptn = "System Query - RQD"
            _QD.AnalQ0 = "RQD"
            _QD.Share = False
            ' RFQ_NO "!" is added before any caller filter, so every QD from BuildRQD_QD carries
            ' it ahead of the dictionary's entries.
            _QD.AddFilter("RQD\RFQ_NO", FilterFrom:="!")
            _QD.AddSelectedField("*")
        End Sub

        Public Shared Function BuildRQD_QD(ByVal dic As Dictionary(Of String, String)) As QD
            Dim _QD As QD = QD.SysNewQD("SYRQD")
            MakeUp_RQD(_QD)
            _QD.AddFilterDictionary(dic)
            Return _QD
        End Function

#End Region

#Region " Purchase Order Detail "
        ''' <summary>
        ''' Detail lines for one item from the SOD source, with a fixed, forced-AND ITEM_CODE
        ''' filter; the id is "SYPOD2", while the supplier variant below uses "SYSPOD".
        ''' </summary>
        Public Shared Function BuildPODByItemCode(ByVal ItemCode As String) As QD
            Dim _QD As QD = QD.SysNewQD("SYPOD2")

            _QD.Descriptn = "System Query - Purch.Order Detail"
            _QD.AnalQ0 = "SOD"
            _QD.Share = False
            _QD.AddSelectedField("*")
            Dim Field0 As New Field("", "SOD\ITEM_CODE")
            Field0.FilterFrom = ItemCode
            Field0.FilterTo = String.Empty
            Field0._IsFixFilter = True
            Field0._forcedAND = True
            _QD.AddFilter(Field0)
            Return _QD
        End Function

        ''' <summary>
        ''' Same as BuildPODByItemCode, with the fixed, forced-AND filter on SUPP_CODE instead of
        ''' ITEM_CODE.
        ''' </summary>
        Public Shared Function BuildPODBySupplierCode(ByVal SuppCode As String) As QD
            Dim _QD As QD = QD.SysNewQD("SYSPOD")

            _QD.Descriptn = "System Query - Purch.Order Detail"
            _QD.AnalQ0 = "SOD"
            _QD.Share = False
            _QD.AddSelectedField("*")
            Dim Field0 As New Field("", "SOD\SUPP_CODE")
            Field0.FilterFrom = SuppCode
            Field0.FilterTo = String.Empty
            Field0._IsFixFilter = True
            Field0._forcedAND = True
            _QD.AddFilter(Field0)
            Return _QD
        End Function

#End Region

#Region "Sales header QD"

        ''' <summary>
        ''' Sales header inquiry limited to the transaction types the user may access, plus default
        ''' order number, order date and customer ranges.
        ''' </summary>
        Public Shared Function BuildSOH_Inquiry() As QD
            Dim _qd As QD = QD.SysNewQD("SO001")
            If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - Sales Header"
            _qd.AnalQ0 = "SOH"
            _qd.Share = False
            _qd.Selected.AddField(New Field("", "*"))


            Dim transcodes As String = String.Join(",", velvatix.BO.SO.SDInfoList.GetAccessibleTransTypes())

            Dim _field0 As New Field(String.Empty, "SOH\TRANS_CODE", SatResourceProxy.ResStr("TransCode"))
            ' The accessible types are joined with commas and wrapped, so types SO and QT give "IN
            ' (SO,QT)". The filter is fixed and forced-AND, and its label comes from
            ' SatResourceProxy.ResStr.
            _field0.FilterFrom = String.Format("IN ({0})", transcodes)
            _field0._forcedAND = True
            _field0._IsFixFilter = True
            _qd.AddFilter(_field0)

            Dim _fOrderno As New Field("", "SOH\ORDER_NO")
            _fOrderno.FilterFrom = "0"
            _fOrderno.FilterTo = "z"
            _qd.AddFilter(_fOrderno)

            ' ORDER_DATE uses format "SDN" with the bounds "1" and "31".
            Dim _fOrderdate As New Field("", "SOH\ORDER_DATE", "", "SDN")
            _fOrderdate.FilterFrom = "1"
            _fOrderdate.FilterTo = "31"
            _qd.AddFilter(_fOrderdate)

            Dim _fCustCode As New Field("", "SOH\CUST_CODE")
            _fCustCode.FilterFrom = "0"
            _fCustCode.FilterTo = "z"
            _qd.AddFilter(_fCustCode)

            Return _qd
        End Function

        Public Shared Function BuildSOH_QD(Optional ByVal AllTypes As Boolean = False) As QD

            Dim _qd As QD = QD.SysNewQD("SYSOH")
            _qd.Descriptn = "System Query - SOH"
            _qd.AnalQ0 = "SOH"
            _qd.Share = False
            ' AllTypes True skips the accessible-type filter, so this builder then adds no
            ' restriction of its own.
            If Not AllTypes Then
                Dim transcodes As String = String.Join(",", velvatix.BO.SO.SDInfoList.GetAccessibleTransTypes())
                Dim _field0 As New Field(String.Empty, "SOH\TRANS_CODE", SatResourceProxy.ResStr("TransCode"))
                _field0.FilterFrom = String.Format("IN ({0})", transcodes)
                _field0._forcedAND = True
                _field0._IsFixFilter = True
                _qd.AddFilter(_field0)
            End If
            _qd.AddSelectedField("*")
            Return _qd

        End Function

#End Region

#Region "SOH & SOD QD"

        ''' <summary>
        ''' SOD counterpart of BuildSOH_QD; the type restriction is on SOD\TRANS_TYPE rather than
        ''' TRANS_CODE.
        ''' </summary>
        Public Shared Function BuildSOD_QD(Optional ByVal AllTypes As Boolean = False) As QD
            Dim _qd As QD = QD.SysNewQD("SYSOD")
            _qd.Descriptn = "System Query - SOD"
            _qd.AnalQ0 = "SOD"
            _qd.Share = False
            If Not AllTypes Then
                Dim transcodes As String = String.Join(",", velvatix.BO.SO.SDInfoList.GetAccessibleTransTypes())
                Dim _field0 As New Field(String.Empty, "SOD\TRANS_TYPE", SatResourceProxy.ResStr("TransType"))
                _field0.FilterFrom = String.Format("IN ({0})", transcodes)
                _field0._forcedAND = True
                _field0._IsFixFilter = True
                _qd.AddFilter(_field0)
            End If
            _qd.AddSelectedField("*")
            Return _qd
        End Function


#End Region

#Region "Released SO Query lists"
        ''' <summary>
        ''' Build Released order lists query
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildReleasedSalesOrder_QD() As QD
            ' Released order lines: accessible transaction types on SOD, plus a header status of
            ' "Released" read through the SOD\SOH\ path, both fixed and forced-AND.
            Dim _qd As velvatix.BO.SQLBuilder.QD = QD.SysNewQD("SYSRL")

            _qd.Descriptn = "System Query - Released"
            _qd.AnalQ0 = "SOD"
            _qd.Share = False

            Dim transcodes As String = String.Join(",", velvatix.BO.SO.SDInfoList.GetAccessibleTransTypes())
            Dim _field0 As New Field(String.Empty, "SOD\TRANS_TYPE", SatResourceProxy.ResStr("TransType"))
            _field0.FilterFrom = String.Format("IN ({0})", transcodes)
            _field0._forcedAND = True
            _field0._IsFixFilter = True
            _qd.AddFilter(_field0)

            Dim _field1 As New Field(String.Empty, "SOD\SOH\STATUS", SatResourceProxy.ResStr("Status"))
            _field1.FilterFrom = "Released"
            _field1._forcedAND = True
            _field1._IsFixFilter = True
            _qd.AddFilter(_field1)

            _qd.AddSelectedField("*")

            Return _qd

        End Function
#End Region

#Region "Batch Picking List"

        ''' <summary>
        ''' Same two fixed filters as BuildReleasedSalesOrder_QD, plus four ordinary criteria: due
        ''' date, line status "!", and open ranges on the header order number and customer code.
        ''' </summary>
        Public Shared Function BuildPickingList_QD() As QD
            Dim _qd As velvatix.BO.SQLBuilder.QD = QD.SysNewQD("SYSPK")

            _qd.Descriptn = "System Query - Picking List"
            _qd.AnalQ0 = "SOD"
            _qd.Share = False

            Dim transcodes As String = String.Join(",", velvatix.BO.SO.SDInfoList.GetAccessibleTransTypes())
            Dim _field0 As New Field(String.Empty, "SOD\TRANS_TYPE", SatResourceProxy.ResStr("TransType"))
            _field0.FilterFrom = String.Format("IN ({0})", transcodes)
            _field0._forcedAND = True
            _field0._IsFixFilter = True
            _qd.AddFilter(_field0)

            Dim _field1 As New Field(String.Empty, "SOD\SOH\STATUS", SatResourceProxy.ResStr("Status"))
            _field1.FilterFrom = "Released"
            _field1._forcedAND = True
            _field1._IsFixFilter = True
            _qd.AddFilter(_field1)

            '<= To table the date filter for EDD reports
            _qd.AddFilter("SOD\DUE_DATE", "SDN", "!", "T")
            ' AddFilter's second argument is the format code, empty here, and the third is
            ' FilterFrom.
            _qd.AddFilter("SOD\STATUS", "", "!")
            _qd.AddFilter("SOD\SOH\ORDER_NO", FilterFrom:="0", FilterTo:="z")
            _qd.AddFilter("SOD\SOH\CUST_CODE", FilterFrom:="0", FilterTo:="z")

            _qd.AddSelectedField("*")

            Return _qd

        End Function

        ''' <summary>
        ''' Billing list: accessible transaction types plus INV_NO "!", both fixed and forced-AND.
        ''' </summary>
        Public Shared Function BuildInvoiceAbleList_QD() As QD
            Dim _qd As velvatix.BO.SQLBuilder.QD = QD.SysNewQD("SYSSI")

            _qd.Descriptn = "System Query - Billing"
            _qd.AnalQ0 = "SOD"
            _qd.Share = False

            Dim transcodes As String = String.Join(",", velvatix.BO.SO.SDInfoList.GetAccessibleTransTypes())
            Dim _field0 As New Field(String.Empty, "SOD\TRANS_TYPE", SatResourceProxy.ResStr("TransType"))
            _field0.FilterFrom = String.Format("IN ({0})", transcodes)
            _field0._forcedAND = True
            _field0._IsFixFilter = True
            _qd.AddFilter(_field0)

            Dim _field1 As New Field(String.Empty, "SOD\INV_NO", SatResourceProxy.ResStr("InvNo"))
            _field1.FilterFrom = "!"
            _field1._forcedAND = True
            _field1._IsFixFilter = True
            _qd.AddFilter(_field1)

            _qd.AddSelectedField("*")

            Return _qd


        End Function

#End Region

#Region "Rea estate Ledger query (TheOne BI)"

        ''' <summary>
        ''' Base for the ARJ queries: DAG-guarded description and a wildcard appended without
        ''' clearing Selected.
        ''' </summary>
        Public Shared Sub MakeUp_ARLedgerQuery(ByRef _QD As QD)
            If _QD Is Nothing Then Exit Sub
            If _QD.DAG <> "SYSTM" Then _QD.Descriptn = "RealEstate Ledger"

            _QD.AnalQ0 = "ARJ"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "*"))
        End Sub

        ''' <summary>
        ''' Every ARJ drill-down below uses the id "SRESQ". This one adds a fixed, forced-AND
        ''' CLIENT_ID filter with ClientId and an empty FilterTo.
        ''' </summary>
        Public Shared Function BuildARLQByClient(ByVal ClientId As String) As QD
            Dim _QD As QD = QD.SysNewQD("SRESQ")

            MakeUp_ARLedgerQuery(_QD)

            Dim Field0 As New Field("", "ARJ\CLIENT_ID")
            Field0.FilterFrom = ClientId
            Field0.FilterTo = String.Empty
            Field0._forcedAND = True
            Field0._IsFixFilter = True
            _QD.AddFilter(Field0)

            Return _QD

        End Function

        ''' <summary>
        ''' Same as BuildARLQByClient, with the fixed filter on CONTRACT_ID.
        ''' </summary>
        Public Shared Function BuildARLQByContractID(ByVal pContractId As String) As QD
            Dim _QD As QD = QD.SysNewQD("SRESQ")

            MakeUp_ARLedgerQuery(_QD)

            Dim Field0 As New Field("", "ARJ\CONTRACT_ID")
            Field0.FilterFrom = pContractId
            Field0.FilterTo = String.Empty
            Field0._forcedAND = True
            Field0._IsFixFilter = True
            _QD.AddFilter(Field0)

            Return _QD

        End Function
        ''' <summary>
        ''' Same pattern, on PROPERTY_ID.
        ''' </summary>
        Public Shared Function BuildARLQByPropertyID(ByVal pPropertyId As String) As QD
            Dim _QD As QD = QD.SysNewQD("SRESQ")

            MakeUp_ARLedgerQuery(_QD)

            Dim Field0 As New Field("", "ARJ\PROPERTY_ID")
            Field0.FilterFrom = pPropertyId
            Field0.FilterTo = String.Empty
            Field0._forcedAND = True
            Field0._IsFixFilter = True
            _QD.AddFilter(Field0)

            Return _QD

        End Function
        ''' <summary>
        ''' Unlike the other ARJ drill-downs, the JRNAL_NO filter is neither fixed nor forced-AND.
        ''' </summary>
        Public Shared Function BuildARLQByJrnalNo(ByVal pJrnalNo As String) As QD
            Dim _QD As QD = QD.SysNewQD("SRESQ")

            MakeUp_ARLedgerQuery(_QD)

            Dim Field0 As New Field("", "ARJ\JRNAL_NO")
            Field0.FilterFrom = pJrnalNo
            Field0.FilterTo = String.Empty
            _QD.AddFilter(Field0)

            Return _QD

        End Function

#End Region

#Region "Maintenance Event Query"
        ''' <summary>
        ''' Build default QD for Maintenance Event inquiry
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildMainternanceEventInquiry() As QD
            ' Maintenance event inquiry on PEV: PEV_TYPE and PROPERTY_ID ranges "0" to "zzz" and
            ' EVENT_DATE "FM" to "LM" under "SDN", all passed to AddFilter directly.
            Dim _qd As QD = QD.SysNewQD("PEV001")

            If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - Maintenance Event"
            _qd.AnalQ0 = "PEV"
            _qd.Share = False
            _qd.Selected.AddField(New Field("", "*"))

            Dim Field0 As New Field("", "PEV\PEV_TYPE")
            Field0.FilterFrom = "0"
            Field0.FilterTo = "zzz"
            _qd.AddFilter(Field0)
            Dim Field1 As New Field("", "PEV\PROPERTY_ID")
            Field1.FilterFrom = "0"
            Field1.FilterTo = "zzz"
            _qd.AddFilter(Field1)
            Dim Field2 As New Field("", "PEV\EVENT_DATE", "", "SDN")
            Field2.FilterFrom = "FM"
            Field2.FilterTo = "LM"
            _qd.AddFilter(Field2)
            Return _qd
        End Function
#End Region

#Region " Form data query "

        ''' <summary>
        ''' Output column list shared by the PFD builders. BuildPFD_Inquiry reapplies it to a stored
        ''' query after clearing Selected, so stored column choices are not kept.
        ''' </summary>
        Private Shared Sub BuildPFD_Base_Ouput(ByRef _QD As QD)
            ' FORM_DATA_ID is added first, aliased ID with format "N1" and OrderBy "-1"; it is the
            ' only column here with an alias or an ordering setting.
            Dim f0 As New Field("", "PFD\FORM_DATA_ID", "ID", "N1")
            f0.OrderBy = "-1"
            _QD.AddSelectedField(f0)
            _QD.AddSelectedField("PFD\PBF_CODE")
            _QD.AddSelectedField("PFD\DESCRIPTN")
            _QD.AddSelectedField("PFD\REFERENCE")
            _QD.AddSelectedField("PFD\DOCUMENT_DATE")
            _QD.AddSelectedField("PFD\VERSION")
            _QD.AddSelectedField("PFD\DESCRIPTN")
            _QD.AddSelectedField("PFD\STATUS")
            _QD.AddSelectedField("PFD\UPDATED")
            _QD.AddSelectedField("PFD\UPDATED_TIME")
            _QD.AddSelectedField("PFD\UPDATED_BY")
            _QD.AddSelectedField("PFD\WORK_STATION")
            _QD.AddSelectedField("PFD\LOCKED")
            _QD.AddSelectedField("PFD\FLAG1")
            _QD.AddSelectedField("PFD\FLAG2")
            _QD.AddSelectedField("PFD\FLAG3")
            _QD.AddSelectedField("PFD\FLAG4")
            _QD.AddSelectedField("PFD\FLAG5")
            _QD.AddSelectedField("PFD\ACCNT_CODE")
            _QD.AddSelectedField("PFD\CLIENT_CODE")
            _QD.AddSelectedField("PFD\EMPL_CODE")
            _QD.AddSelectedField("PFD\ASSET_CODE")
            _QD.AddSelectedField("PFD\ITEM_CODE")
            _QD.AddSelectedField("PFD\LOCATION")
            _QD.AddSelectedField("PFD\CONTRACT_CODE")
            _QD.AddSelectedField("PFD\PART_NO")
            _QD.AddSelectedField("PFD\BAR_CODE")
            _QD.AddSelectedField("PFD\SERIAL_NO")
            _QD.AddSelectedField("PFD\DOC_VALUE1")
            _QD.AddSelectedField("PFD\DOC_VALUE2")
            _QD.AddSelectedField("PFD\DOC_VALUE3")
            _QD.AddSelectedField("PFD\DOC_VALUE4")
            _QD.AddSelectedField("PFD\DOC_VALUE5")
            _QD.AddSelectedField("PFD\DATA_FORMAT")
            _QD.AddSelectedField("PFD\REF1")
            _QD.AddSelectedField("PFD\REF2")
            _QD.AddSelectedField("PFD\REF3")
            _QD.AddSelectedField("PFD\REF4")
            _QD.AddSelectedField("PFD\REF5")
        End Sub

        ''' <summary>
        ''' Build default QD for form Data header inquiry
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function BuildPFD_Base() As QD
            ' The id combines the user code with fixed text, so for user U1 it is "PFD_U1001" and
            ' each user gets a separate base query name.
            Dim _qd As QD = QD.SysNewQD("PFD_" & Context.velvatixContext.CurrentUserCode() & "001")
            If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - Form Data"
            _qd.AnalQ0 = "PFD"
            _qd.Share = False
            BuildPFD_Base_Ouput(_qd)
            Return _qd
        End Function

        ''' <summary>
        ''' Descriptn becomes the id as text, so 42 gives "42", and the single FORM_DATA_ID filter
        ''' uses the same text under format "N1".
        ''' </summary>
        Public Shared Function BuildPFD_ByFormDataId(ByVal DataId As Integer) As QD
            Dim _qd As QD = BuildPFD_Base()
            _qd.Descriptn = CStr(DataId)
            Dim Field0 As New Field(String.Empty, "PFD\FORM_DATA_ID", "", "N1")
            Field0.FilterFrom = CStr(DataId)
            _qd.AddFilter(Field0)
            Return _qd
        End Function

        ''' <summary>
        ''' Build default QD for form Data header inquiry
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function BuildPFD_Inquiry(Optional ByVal FormCode As String = "") As QD

            Dim u As New velvatix.BO.RFMSCRepository
            ' The stored-query key is the user code, an underscore and FormCode; with the default
            ' empty FormCode, user U1 looks up "U1_".
            Dim UQD As String = String.Format("{0}_{1}", velvatix.Helper.Context.velvatixContext.CurrentUserCode, FormCode)

            Dim _qd As QD = Nothing
            Try
                ' A stored query is decompressed, parsed and rebuilt, its selection is replaced by
                ' the standard PFD columns, and it is returned with its stored filters. No
                ' form-type or user filter is added on this path.
                If u.DataExists(UQD) Then
                    Dim data As String = Compressor.Decompress(u.LoadFromRepository(UQD, False))
                    Dim xe As XElement = XElement.Parse(data)
                    _qd = QD.NewQD(xe)
                    _qd.Selected.Clear()
                    BuildPFD_Base_Ouput(_qd)
                    Return _qd
                End If
            Catch ex As Exception
                ' Any failure while loading, parsing or rebuilding leads here, and the function
                ' falls through to the default build below.
                _qd = Nothing
            End Try

            If Not _qd Is Nothing Then Return _qd
            _qd = BuildPFD_Base()
            ' The default query's description is FormCode, which is empty when no form code was
            ' given.
            _qd.Descriptn = FormCode
            ' A given FormCode becomes a fixed, forced-AND PBF_CODE filter. Without one, the
            ' filter is an IN list of the accessible form types, so F1 and F2 give "IN (F1,F2)".
            If Not String.IsNullOrEmpty(FormCode) Then
                Dim form As New Field(String.Empty, "PFD\PBF_CODE", SatResourceProxy.ResStr("Form Type"))
                form.FilterFrom = FormCode
                form._forcedAND = True
                form._IsFixFilter = True
                _qd.AddFilter(form)
            Else
                Dim pbflist As String = String.Join(",", velvatix.BO.PBFInfoList.GetAccessibleFormTypes())
                Dim form As New Field(String.Empty, "PFD\PBF_CODE", SatResourceProxy.ResStr("Form Type"))
                form.FilterFrom = String.Format("IN ({0})", pbflist)
                form._forcedAND = True
                form._IsFixFilter = True
                _qd.AddFilter(form)
            End If
            ' REFERENCE is filtered with "<ALL>" and UPDATED_BY with the current user code;
            ' neither is fixed or forced-AND.
            Dim ref As New Field("", "PFD\REFERENCE")
            ref.FilterFrom = "<ALL>"
            _qd.AddFilter(ref)

            Dim updatedBy As New Field("", "PFD\UPDATED_BY")
            updatedBy.FilterFrom = velvatix.Helper.Context.velvatixContext.CurrentUserCode
            _qd.AddFilter(updatedBy)
            Return _qd

        End Function

        ''' <summary>
        ''' Dictionary filters are added before the fixed accessible-form-type filter, so that
        ''' restriction is appended even when the dictionary already names a form.
        ''' </summary>
        Public Shared Function BuildPFD_InquiryByDic(ByVal dic As Dictionary(Of String, String)) As QD
            Dim _qd As QD = BuildPFD_Base()
            _qd.AddFilterDictionary(dic)

            Dim pbflist As String = String.Join(",", velvatix.BO.PBFInfoList.GetAccessibleFormTypes())
            Dim form As New Field(String.Empty, "PFD\PBF_CODE", SatResourceProxy.ResStr("Form Type"))
            form.FilterFrom = String.Format("IN ({0})", pbflist)
            form._forcedAND = True
            form._IsFixFilter = True
            _qd.AddFilter(form)
            Return _qd
        End Function
#End Region

#Region " Work flow task queries "

        ''' <summary>
        ''' Returns the user's workflow task query for a show mode, reusing a stored one if present.
        ''' The id is the user code, "WF1" and the mode: user U1 with mode "PEN" uses "U1WF1PEN",
        ''' and the default empty mode uses "U1WF1".
        ''' </summary>
        Public Shared Function BuildWF_Base(Optional ByVal pShowMode As String = "") As QD
            Dim qd_id As String = Context.velvatixContext.CurrentUserCode & "WF1" & pShowMode
            Dim _QD As QD = Nothing
            TextLogger.Debug("Search for user query {0}", qd_id)
            ' A stored query is used with its own filters untouched; only a missing one is built
            ' from pShowMode.
            If Not QD.Exists(qd_id) Then
                TextLogger.Debug("Not found user query {0}. Build a new query", qd_id)
                _QD = QD.NewQD(qd_id)
                _QD.AnalQ0 = "WFT"
                _QD.Descriptn = SatResourceProxy.ResStr("Change criteria->")
                _QD.AddSelectedField("*")
                _QD.Share = False
                ' Modes are tested in this order. A "DON" match gets the status list
                ' "<<RELEASE|APPROVED|DONE", and an "ALL" match gets no status filter. A "PEN"
                ' match or the empty mode gets "<<START|PENDING", and any other mode becomes a
                ' TAGS filter, so "URG" gives "^=%URG%".
                If pShowMode.MatchesRegExp("DON", True) Then
                    _QD.AddFilter("WFT\TASK_STATUS", FilterFrom:="<<RELEASE|APPROVED|DONE")
                ElseIf pShowMode.MatchesRegExp("ALL", True) Then
                Else
                    If pShowMode.MatchesRegExp("PEN|^$", True) Then
                        _QD.AddFilter("WFT\TASK_STATUS", FilterFrom:="<<START|PENDING")
                    Else
                        _QD.AddFilter("WFT\TAGS", FilterFrom:="^=%" & pShowMode & "%")
                    End If
                End If
                ' Only the default empty-mode query is saved, so a query for any other mode is
                ' built afresh on each call unless one with that id already exists.
                If String.IsNullOrEmpty(pShowMode) Then _QD.Save()
            Else
                TextLogger.Debug("Found and use user query {0}", qd_id)
                _QD = QD.GetQD(qd_id)
            End If

            '-- add select fields
            AddSelectedField_WFT(_QD)

            ' AddSelectedField_WFT has just reset the selection, so even a stored query comes back
            ' with the standard task columns.
            Return _QD
        End Function

        ''' <summary>
        ''' Adds two fixed, forced-AND filters that limit tasks to the user's WLO ids and to tasks
        ''' assigned to "!" or the current employee. BuildWF_Base and the TaskID, WorkItem and
        ''' PFDCode builders do not add these.
        ''' </summary>
        Public Shared Sub AddFixedFilters_WorkFlowTask(ByVal pQD As QD)
            If pQD Is Nothing Then Exit Sub
            Dim wlos As String = ConvertToParameter(MyCompany.MyWLOs_WorkFlow(False), "<<", ",", "!")
            Dim _Field2 As New Field("", "WFT\WLO_ID")
            _Field2.FilterFrom = wlos
            _Field2._forcedAND = True
            _Field2._IsFixFilter = True
            pQD.AddFilter(_Field2)
            ' The value is "<<!|" followed by the employee code, so employee E7 gives "<<!|E7".
            Dim filter_assigned_to As String = "<<!|" & Context.velvatixContext.EmplCode()
            Dim _Field21 As New Field("", "WFT\ASSIGNED_TO")
            _Field21.FilterFrom = filter_assigned_to
            _Field21._forcedAND = True
            _Field21._IsFixFilter = True
            pQD.AddFilter(_Field21)

        End Sub

        ''' <summary>
        ''' Adhoc query for one task: named "WFT001" through QD.NewQD, not saved here, with a
        ''' TASK_ID filter of pTaskId under format "N1".
        ''' </summary>
        Public Shared Function BuildWFQD_ByTaskID(ByVal pTaskId As String) As QD

            Dim _QD As QD = QD.NewQD("WFT001")
            _QD.AnalQ0 = "WFT"
            _QD.Descriptn = SatResourceProxy.ResStr("Adhoc")

            _QD.AddFilter("WFT\TASK_ID", "N1", pTaskId)


            AddSelectedField_WFT(_QD)


            Return _QD

        End Function

        Public Shared Function BuildWFQD_ByWorkItem(ByVal pWorkFlowItem As Integer, ByVal pLatestRejectID As Integer) As QD
            Dim _QD As QD = QD.NewQD("WFT001")
            _QD.AnalQ0 = "WFT"
            _QD.Descriptn = SatResourceProxy.ResStr("Adhoc")

            _QD.AddFilter("WFT\WORKFLOW_ITEM", "N1", CStr(pWorkFlowItem))
            ' The reject id is appended after ">", so 57 gives FilterFrom ">57" under format "N1",
            ' next to the WORKFLOW_ITEM filter above.
            _QD.AddFilter("WFT\TASK_ID", "N1", ">" & pLatestRejectID)
            AddSelectedField_WFT(_QD)


            Return _QD

        End Function
        ''' <summary>
        ''' pPfdCode becomes the FilterFrom of a WORKFLOW_ITEM filter under format "N1", used as
        ''' given.
        ''' </summary>
        Public Shared Function BuildWFQD_By_PFDCode(ByVal pPfdCode As String) As QD
            Dim _QD As QD = QD.NewQD("WFT001")
            _QD.AnalQ0 = "WFT"
            _QD.Descriptn = SatResourceProxy.ResStr("Adhoc")

            _QD.AddFilter("WFT\WORKFLOW_ITEM", "N1", pPfdCode)
            AddSelectedField_WFT(_QD)


            Return _QD

        End Function
        ''' <summary>
        ''' Sets the output-alias flag and rebuilds the selection from an empty list, so stored and
        ''' freshly built queries get the same column set in the same order.
        ''' </summary>
        Private Shared Sub AddSelectedField_WFT(ByVal pQD As QD)

            pQD._Description_As_Output_Alias = True
            pQD.Selected.Clear()
            pQD.AddSelectedField("WFT\TASK_ID")
            pQD.AddSelectedField("WFT\WORKFLOW_ITEM")
            pQD.AddSelectedField("WFT\WF_CODE")
            pQD.AddSelectedField("WFT\WF_STEP")
            pQD.AddSelectedField("WFT\FROM_EMP")
            pQD.AddSelectedField("WFT\WLO_ID")

            pQD.AddSelectedField("WFT\TASK_DATE")
            pQD.AddSelectedField("WFT\DUE_DATE")
            pQD.AddSelectedField("WFT\DESCRIPTN")
            pQD.AddSelectedField("WFT\ASSIGNED_TO")
            pQD.AddSelectedField("WFT\TASK_STATUS")
            pQD.AddSelectedField("WFT\PROCESSED_BY")
            pQD.AddSelectedField("WFT\PROCESSED_DATE")
            pQD.AddSelectedField("WFT\NOTES")
            pQD.AddSelectedField("WFT\EXT_DATE1")
            pQD.AddSelectedField("WFT\EXT_DATE2")
            pQD.AddSelectedField("WFT\EXT_DATE3")
            pQD.AddSelectedField("WFT\EXT_DATE4")
            pQD.AddSelectedField("WFT\ENTRY_TIME")
            pQD.AddSelectedField("WFT\PROCESSED_TIME")
            pQD.AddSelectedField("WFT\TAGS")
            pQD.AddSelectedField("WFT\IMPORTANT")
            pQD.AddSelectedField("WFT\PFD\REFERENCE")
            pQD.AddSelectedField("WFT\PFD\PBF_CODE")
            pQD.AddSelectedField("WFT\PFD\DOCUMENT_DATE")
            ' The joined PFD description is aliased DOC_DESC with format "uni", which keeps it
            ' apart from the task's own WFT\DESCRIPTN column.
            pQD.AddSelectedField(New Field("", "WFT\PFD\DESCRIPTN", "DOC_DESC", "uni"))
        End Sub


#End Region

#Region " WO Query "

#Region "Work Order Query"

        ''' <summary>
        ''' WOR query built from the dictionary's filters; when the dictionary yields none, WO_NUM
        ''' "&lt;ALL&gt;" is added so the query still has one filter.
        ''' </summary>
        Public Shared Function BuildWOQDByDic(ByVal dic As Dictionary(Of String, String)) As QD
            Dim _QD As QD = QD.SysNewQD("SYSEWO")
            MakeUp_WOQuery(_QD)
            _QD.AddFilterDictionary(dic)
            If _QD.Filters.Count = 0 Then _QD.AddFilter("WOR\WO_NUM", FilterFrom:="<ALL>")
            Return _QD
        End Function

        ''' <summary>
        ''' Two date filters use the same caller bounds: SCHED_START with format "Date", and
        ''' TARG_START_DATE with "SDN", the second flagged _forcedOR.
        ''' </summary>
        Public Shared Function Build_WO_QD_InPeriod(fromDate As String, todate As String) As QD
            Dim _QD As QD = QD.SysNewQD("SYSEWO")
            MakeUp_WOQuery(_QD)

            Dim _field1 As New Field("", "WOR\SCHED_START", "", "Date")
            _field1.FilterFrom = fromDate
            _field1.FilterTo = todate
            _QD.Filters.AddField(_field1.CloneFilter)

            Dim _field2 As New Field("", "WOR\TARG_START_DATE", "", "SDN")
            _field2.FilterFrom = fromDate
            _field2.FilterTo = todate
            _field2._forcedOR = True
            _QD.Filters.AddField(_field2.CloneFilter)

            Return _QD
        End Function

        ''' <summary>
        ''' Single-filter WOR query on PM_NUM with the caller's value.
        ''' </summary>
        Public Shared Function BuildWOQDByPMNum(pmNum As String) As QD
            Dim _QD As QD = QD.SysNewQD("SYSEWO")
            MakeUp_WOQuery(_QD)
            _QD.AddFilter("WOR\PM_NUM", FilterFrom:=pmNum)
            Return _QD
        End Function

        ''' <summary>
        ''' Single-filter WOR query on EQU_NO with the caller's value.
        ''' </summary>
        Public Shared Function BuildWOQDByEquNum(EquNo As String) As QD
            Dim _QD As QD = QD.SysNewQD("SYSEWO")
            MakeUp_WOQuery(_QD)
            _QD.AddFilter("WOR\EQU_NO", FilterFrom:=EquNo)
            Return _QD
        End Function


        ''' <summary>
        ''' Private base for the WOR builders; the nested WorkOrder class can still call it, because
        ''' a nested class can reach its containing class's private members.
        ''' </summary>
        Private Shared Sub MakeUp_WOQuery(ByRef _QD As QD)
            If _QD Is Nothing Then Exit Sub
            If _QD.DAG <> "SYSTM" Then _QD.Descriptn = "System Query - Work Order"

            _QD.AnalQ0 = "WOR"
            _QD.Share = False
            _QD.Selected.AddField(New Field("", "*"))


        End Sub

#End Region

#End Region

#Region "Inner class of Movement and transaction"
        ''' <summary>
        ''' Builders on the _ME source; each starts from QDFactory.MakeUp_MovementQD or
        ''' MakeUp_ICReportBase and adds its own filters.
        ''' </summary>
        Public Class Movement
            ''' <summary>
            ''' Movement base with filters taken from the dictionary only; the id "SYSIA" is shared
            ''' with BuildIAByItem.
            ''' </summary>
            Public Shared Function BuildIAByDic(ByVal dic As Dictionary(Of String, String)) As QD
                Dim _QD As QD = QD.SysNewQD("SYSIA")
                QDFactory.MakeUp_MovementQD(_QD)
                _QD.AddFilterDictionary(dic)
                Return _QD
            End Function

            ''' <summary>
            ''' Movement inquiry with type, date ("SD", "1" to "31"), reference and batch number
            ''' ranges. The batch upper bound here is the eight-digit "99999999", while
            ''' BuildMovementListing and BuildInventoryInquiry use "99999".
            ''' </summary>
            Public Shared Function BuildMovementInquiry() As QD
                Dim _QD As QD = QD.SysNewQD("SYSIQ")

                QDFactory.MakeUp_MovementQD(_QD)

                Dim Field0 As New Field("", "_ME\MVMNT_TYPE")
                Field0.FilterFrom = "0"
                Field0.FilterTo = "z"
                _QD.Filters.AddField(Field0.CloneFilter)
                Dim Field2 As New Field("", "_ME\MVMNT_DATE", "", "SD")
                Field2.FilterFrom = "1"
                Field2.FilterTo = "31"
                _QD.Filters.AddField(Field2.CloneFilter)
                Dim Field12 As New Field("", "_ME\MVMNT_REF")
                Field12.FilterFrom = "0"
                Field12.FilterTo = "z"
                _QD.Filters.AddField(Field12.CloneFilter)
                Dim Field30 As New Field("", "_ME\BATCH_NO")
                Field30.FilterFrom = "0"
                Field30.FilterTo = "99999999"
                _QD.Filters.AddField(Field30.CloneFilter)
                Return _QD
            End Function

            ''' <summary>
            ''' Build query list from _ME and stock sumaries
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function BuildMovementListing() As QD
                ' Same filters as BuildMovementInquiry except the five-digit batch bound, on the
                ' report column set from MakeUp_ICReportBase.
                Dim _QD As QD = QD.SysNewQD("SYSMQ")

                MakeUp_ICReportBase(_QD)

                Dim Field0 As New Field("", "_ME\MVMNT_TYPE")
                Field0.FilterFrom = "0"
                Field0.FilterTo = "z"
                _QD.Filters.AddField(Field0.CloneFilter)
                Dim Field2 As New Field("", "_ME\MVMNT_DATE", "", "SD")
                Field2.FilterFrom = "1"
                Field2.FilterTo = "31"
                _QD.Filters.AddField(Field2.CloneFilter)
                Dim Field12 As New Field("", "_ME\MVMNT_REF")
                Field12.FilterFrom = "0"
                Field12.FilterTo = "z"
                _QD.Filters.AddField(Field12.CloneFilter)
                Dim Field30 As New Field("", "_ME\BATCH_NO")
                Field30.FilterFrom = "0"
                Field30.FilterTo = "99999"
                _QD.Filters.AddField(Field30.CloneFilter)
                Return _QD
            End Function

            ''' <summary>
            '''   Base Query for Item Inquiry reporting
            ''' </summary>
            ''' <param name="_QD"></param>
            ''' <remarks>When use: query is _Description_As_Output_Alias = True</remarks>
            Friend Shared Sub MakeUp_ICReportBase(ByRef _QD As QD)
                ' Friend, so code elsewhere in the assembly, such as WorkOrder.Build_WO_WAM_QD,
                ' can use it. It sets the alias flag and appends the movement base, then the
                ' joined item, movement type, analysis and asset columns, each aliased so the
                ' several DESCRIPTN and NAME sources get distinct output names.
                If _QD Is Nothing Then Exit Sub
                _QD._Description_As_Output_Alias = True
                QDFactory.MakeUp_MovementQD(_QD)
                _QD.Selected.AddField(New Field("", "_ME\MD\Descriptn", "MVMNT_TYPE_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\DESCRIPTN", "IR_DESCRIPTN"))
                _QD.Selected.AddField(New Field("", "_ME\IR\DEF_PURCH_PRICE", "IR_DEF_PURCH_PRICE"))
                _QD.Selected.AddField(New Field("", "_ME\IR\BASE_PRICE1", "IR_BASE_PRICE1"))
                _QD.Selected.AddField(New Field("", "_ME\IR\BASE_PRICE2", "IR_BASE_PRICE2"))
                _QD.Selected.AddField(New Field("", "_ME\IR\BASE_PRICE3", "IR_BASE_PRICE3"))
                _QD.Selected.AddField(New Field("", "_ME\IR\BASE_PRICE4", "IR_BASE_PRICE4"))
                _QD.Selected.AddField(New Field("", "_ME\IR\UNIT_SALE", "IR_UNIT_SALE"))
                _QD.Selected.AddField(New Field("", "_ME\IR\UNIT_STOCK", "IR_UNIT_STOCK"))
                _QD.Selected.AddField(New Field("", "_ME\IR\STD_COST", "IR_STD_COST"))
                _QD.Selected.AddField(New Field("", "_ME\IR\LAT_COST", "IR_LAT_COST"))
                _QD.Selected.AddField(New Field("", "_ME\IR\AVE_COST", "IR_AVE_COST"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I0", "IR_ANAL_I0"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I1", "IR_ANAL_I1"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I2", "IR_ANAL_I2"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I3", "IR_ANAL_I3"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I4", "IR_ANAL_I4"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I5", "IR_ANAL_I5"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I6", "IR_ANAL_I6"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I7", "IR_ANAL_I7"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I8", "IR_ANAL_I8"))
                _QD.Selected.AddField(New Field("", "_ME\IR\ANAL_I9", "IR_ANAL_I9"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I0\NAME", "IR_ANAL_I0_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I1\NAME", "IR_ANAL_I1_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I2\NAME", "IR_ANAL_I2_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I3\NAME", "IR_ANAL_I3_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I4\NAME", "IR_ANAL_I4_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I5\NAME", "IR_ANAL_I5_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I6\NAME", "IR_ANAL_I6_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I7\NAME", "IR_ANAL_I7_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I8\NAME", "IR_ANAL_I8_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\IR\I9\NAME", "IR_ANAL_I9_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M0\NAME", "ANAL_M0_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M1\NAME", "ANAL_M1_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M2\NAME", "ANAL_M2_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M3\NAME", "ANAL_M3_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M4\NAME", "ANAL_M4_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M5\NAME", "ANAL_M5_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M6\NAME", "ANAL_M6_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M7\NAME", "ANAL_M7_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M8\NAME", "ANAL_M8_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\M9\NAME", "ANAL_M9_DESC"))
                _QD.Selected.AddField(New Field("", "_ME\AR\NAME", "ASSET_NAME"))
            End Sub

            ''' <summary>
            ''' Build Inventory Inquiry System query
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function BuildInventoryInquiry() As QD
                ' Inventory inquiry: the movement inquiry's filters plus an open ITEM_CODE range,
                ' with the five-digit batch bound.
                Dim _QD As QD = QD.SysNewQD("SYSNQ")

                QDFactory.MakeUp_MovementQD(_QD)

                Dim Field0 As New Field("", "_ME\MVMNT_TYPE")
                Field0.FilterFrom = "0"
                Field0.FilterTo = "z"
                _QD.Filters.AddField(Field0.CloneFilter)
                Dim Field6 As New Field("", "_ME\ITEM_CODE")
                Field6.FilterFrom = "0"
                Field6.FilterTo = "z"
                _QD.Filters.AddField(Field6.CloneFilter)
                Dim Field2 As New Field("", "_ME\MVMNT_DATE", "", "SD")
                Field2.FilterFrom = "1"
                Field2.FilterTo = "31"
                _QD.Filters.AddField(Field2.CloneFilter)
                Dim Field12 As New Field("", "_ME\MVMNT_REF")
                Field12.FilterFrom = "0"
                Field12.FilterTo = "z"
                _QD.Filters.AddField(Field12.CloneFilter)
                Dim Field30 As New Field("", "_ME\BATCH_NO")
                Field30.FilterFrom = "0"
                Field30.FilterTo = "99999"
                _QD.Filters.AddField(Field30.CloneFilter)
                Return _QD
            End Function

            ''' <summary>
            ''' Buld SQL updates new batch number on table SMMFMSC
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function BuildSQL_UpdateNewBatchNumber() As String
                ' Returns an IF EXISTS update-or-insert script for SMMFMSC with {XXX} and {@BN}
                ' left in place; nothing here substitutes them, so the caller must replace both
                ' before running it.
                Dim x As New XElement("Script")

                x.Add(<s>
IF EXISTS (SELECT [D_BASE] FROM [SMMFMSC] WHERE [D_BASE]='{XXX}')
   BEGIN
    UPDATE [SMMFMSC] SET [HIGH_BATCH]='{@BN}' WHERE ([D_BASE]='{XXX}')
   END
ELSE
   BEGIN
    INSERT INTO [SMMFMSC] ([D_BASE],[VERSION],[HIGH_BATCH],[HIGH_USAGE],[LANGUAGE_CODE]) VALUES ('{XXX}', 420, '{@BN}', 00000,'')
   END                
                </s>)

                ' x.Value joins the literal's text, including the line breaks and indentation
                ' around the script; Trim removes that outer whitespace.
                Return x.Value.Trim
            End Function

            ''' <summary>
            ''' Build query to list of all items
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function BuildItemListing() As QD
                ' Item listing on the report column set, with open ranges on item, type, location
                ' and reference and PERIOD "C" to "+1" under "SP".
                Dim _QD As QD = QD.SysNewQD("SYSIL")

                MakeUp_ICReportBase(_QD)

                Dim Field1 As New Field("", "_ME\ITEM_CODE")
                Field1.FilterFrom = "0"
                Field1.FilterTo = "z"
                _QD.Filters.AddField(Field1.CloneFilter)
                Dim Field0 As New Field("", "_ME\PERIOD", "", "SP")
                Field0.FilterFrom = "C"
                Field0.FilterTo = "+1"
                _QD.Filters.AddField(Field0.CloneFilter)
                Dim Field2 As New Field("", "_ME\MVMNT_TYPE")
                Field2.FilterFrom = "0"
                Field2.FilterTo = "z"
                _QD.Filters.AddField(Field2.CloneFilter)
                Dim Field12 As New Field("", "_ME\LOCATION")
                Field12.FilterFrom = "0"
                Field12.FilterTo = "z"
                _QD.Filters.AddField(Field12.CloneFilter)
                Dim Field30 As New Field("", "_ME\MVMNT_REF")
                Field30.FilterFrom = "0"
                Field30.FilterTo = "z"
                _QD.Filters.AddField(Field30.CloneFilter)
                Return _QD
            End Function

            ''' <summary>
            ''' Build query IA by an item
            ''' </summary>
            ''' <param name="ItemCode">The item ID</param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function BuildIAByItem(ByVal ItemCode As String) As QD
                ' Drill-down to one item with a fixed, forced-AND ITEM_CODE filter.
                Dim _QD As QD = QD.SysNewQD("SYSIA")

                QDFactory.MakeUp_MovementQD(_QD)

                Dim Field7 As New Field("", "_ME\ITEM_CODE")
                Field7.FilterFrom = ItemCode
                Field7.FilterTo = String.Empty
                Field7._IsFixFilter = True
                Field7._forcedAND = True
                _QD.AddFilter(Field7)
                Return _QD
            End Function

            ''' <summary>
            ''' Build Pick list QD
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function BuildPickList() As QD
                Dim _QD As QD = QD.SysNewQD("SYSITPS")
                QDFactory.MakeUp_MovementQD(_QD)
                Dim Field0 As New Field("", "_ME\STATUS")
                ' The status value uses the "<<" prefix with comma-separated entries, a prefix
                ' GetEmployeesCriteria also passes through unchanged; RI_IND is filtered with "R".
                Field0.FilterFrom = "<<05,85"
                Field0.FilterTo = ""
                _QD.Filters.AddField(Field0.CloneFilter)
                Dim Field13 As New Field("", "_ME\RI_IND")
                Field13.FilterFrom = "R"
                Field13.FilterTo = ""
                _QD.Filters.AddField(Field13.CloneFilter)
                Dim Field6 As New Field("", "_ME\ITEM_CODE")
                Field6.FilterFrom = "0"
                Field6.FilterTo = "z"
                _QD.Filters.AddField(Field6.CloneFilter)
                Dim Field12 As New Field("", "_ME\LOCATION")
                Field12.FilterFrom = "0"
                Field12.FilterTo = "z"
                _QD.Filters.AddField(Field12.CloneFilter)
                Return _QD
            End Function

            ''' <summary>
            ''' Build query to list items with average movements
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function BuildAverageUpdateList() As QD
                ' Movement base with no filters added here.
                Dim _QD As QD = QD.SysNewQD("SYSAVEUPD")

                QDFactory.MakeUp_MovementQD(_QD)
                Return _QD
            End Function

            ''' <summary>
            '''    Build Query IQ list from _ME and stock sumaries
            '''</summary>
            '''<returns>
            ''' </returns>
            ''' <remarks></remarks>
            Public Shared Function BuildBOMQD() As QD
                Dim _QD As QD = QD.SysNewQD("SYSBOMS")
                QDFactory.MakeUp_MovementQD(_QD)
                Dim Field6 As New Field("", "_ME\ITEM_CODE")
                Field6.FilterFrom = "0"
                Field6.FilterTo = "z"
                _QD.Filters.AddField(Field6.CloneFilter)
                Dim Field12 As New Field("", "_ME\LOCATION")
                Field12.FilterFrom = "0"
                Field12.FilterTo = "z"
                _QD.Filters.AddField(Field12.CloneFilter)

                ' Movement types whose ExplodeType is set are collected from the MD info list.
                ' With none found the type filter is "!"; otherwise it is an IN list, so types M1
                ' and M2 give "IN (M1,M2)".
                Dim mlist As List(Of String) = (From info As PI.MDInfo In PI.MDInfoList.GetMDInfoList
                                               Where Not String.IsNullOrEmpty(info.ExplodeType) Select info.MovementType).ToList

                If mlist.Count = 0 Then
                    _QD.AddFilter("_ME\MVMNT_TYPE", FilterFrom:="!")
                Else
                    Dim p As String = String.Join(",", mlist.ToArray)
                    _QD.AddFilter("_ME\MVMNT_TYPE", FilterFrom:=String.Format("IN ({0})", p))
                End If

                Return _QD
            End Function

        End Class

        Public Class Ledger
            ''' <summary>
            ''' Journal summary SQL: one row per journal number, period, posting date, type, source,
            ''' reference, in-use flag and hold id, with the line count and debit and credit totals
            ''' split on D_C, highest journal number first.
            ''' </summary>
            Public Shared Function JInfoList(Optional ByVal DecoratedWithContext As Boolean = False) As String
                Dim x As New XElement("Script")
                x.Add(<sql>
SELECT  JRNAL_NO, 
		JRNAL_TYPE,
        TREFERENCE, 
		COUNT(JRNAL_LINE) AS LINES, 
		JRNAL_SRCE, 
		PERIOD, 
		IN_USE_FLAG,  
        POSTING_DATE,  
        HOLD_OP_ID,  
		SUM(CASE [D_C] WHEN 'D' THEN AMOUNT ELSE 0 END) AS DEBIT, 
        SUM(CASE [D_C] WHEN 'C' THEN AMOUNT ELSE 0 END) AS CREDIT
FROM
	[dbo].[SA{LLL}FLDG{XXX}]
GROUP BY JRNAL_NO, PERIOD, POSTING_DATE, JRNAL_TYPE, JRNAL_SRCE,TREFERENCE,IN_USE_FLAG,HOLD_OP_ID
ORDER BY JRNAL_NO DESC
                </sql>.Value)
                Dim sql As String = x.Value
                ' DecoratedWithContext defaults to False here, unlike BuildAccountBalance, so by
                ' default the caller gets the {LLL} and {XXX} placeholders. When True, they are
                ' filled the same way, with every "A" in the ledger code turned into "L".
                If DecoratedWithContext Then
                    sql = sql.Replace("{XXX}", velvatix.Helper.Context.velvatixContext.CurrentBECode)
                    sql = sql.Replace("{LLL}", velvatix.Helper.Context.velvatixContext.CurrentLDG.Replace("A", "L"))
                End If

                Return sql
            End Function
        End Class

        Public Class DOL

            ''' <summary>
            ''' Document-link query on DOL with an explicit column list: the three EXT_DATE columns
            ''' have format "SDN" and the three VALUE columns "N", and REFERENCE gets an open "0" to
            ''' "z" range.
            ''' </summary>
            Public Shared Function BuilDOLs() As QD
                Dim _QD As QD = QD.SysNewQD("SYSDOLs")

                _QD.Descriptn = "System Query - Document Links"
                _QD.AnalQ0 = "DOL"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", " DOL\ID"))
                _QD.Selected.AddField(New Field("", " DOL\REFERENCE"))
                _QD.Selected.AddField(New Field("", " DOL\DOC_ID"))
                _QD.Selected.AddField(New Field("", " DOL\TRANS_TYPE"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D0"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D1"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D2"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D3"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D4"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D5"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D6"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D7"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D8"))
                _QD.Selected.AddField(New Field("", " DOL\ANAL_D9"))
                _QD.Selected.AddField(New Field("", " DOL\UPDATED_BY"))
                _QD.Selected.AddField(New Field("", " DOL\UPDATED"))
                _QD.Selected.AddField(New Field("", " DOL\TITLE"))
                _QD.Selected.AddField(New Field("", " DOL\KEYWORDS"))
                _QD.Selected.AddField(New Field("", " DOL\COMMENTS"))
                _QD.Selected.AddField(New Field("", " DOL\EXT_DATE1", "", "SDN"))
                _QD.Selected.AddField(New Field("", " DOL\EXT_DATE2", "", "SDN"))
                _QD.Selected.AddField(New Field("", " DOL\EXT_DATE3", "", "SDN"))
                _QD.Selected.AddField(New Field("", " DOL\VALUE1", "", "N"))
                _QD.Selected.AddField(New Field("", " DOL\VALUE2", "", "N"))
                _QD.Selected.AddField(New Field("", " DOL\VALUE3", "", "N"))
                _QD.AddFilter("DOL\REFERENCE", FilterFrom:="0", FilterTo:="z")
                Return _QD
            End Function

        End Class

        Public Class EPRQD
            ''' <summary>
            ''' Dictionary filters on the payroll base. For a user who is not an HR admin, a fixed,
            ''' forced-AND EMPL_CODE filter on the user's own employee code is appended after them.
            ''' </summary>
            Public Shared Function BuildQDByDic(ByVal dic As Dictionary(Of String, String)) As QD
                Dim _QD As QD = QD.SysNewQD("SYSEPR")
                ' Binds to EPRQD's private MakeUp_PayrollQuery, not the outer public one, so this
                ' query selects only the wildcard, without the EMP name columns.
                MakeUp_PayrollQuery(_QD)
                _QD.AddFilterDictionary(dic)
                If Not velvatix.BO.HR.HRBDInfo.GetHRBDInfo.ImHRAdmin Then
                    Dim Field0 As New Field("", "EPR\EMPL_CODE")
                    Field0.FilterFrom = Context.velvatixContext.EmplCode()
                    Field0._forcedAND = True
                    Field0._IsFixFilter = True
                    _QD.Filters.AddField(Field0.CloneFilter)
                End If
                Return _QD
            End Function

            Private Shared Sub MakeUp_PayrollQuery(ByRef _QD As QD)
                If _QD Is Nothing Then Exit Sub
                If _QD.DAG <> "SYSTM" Then _QD.Descriptn = "System Query - Payroll"
                _QD.AnalQ0 = "EPR"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))
            End Sub
        End Class

        Public Class WorkOrder
            ''' <summary>
            ''' WOR inquiry on the outer MakeUp_WOQuery, with WO_NUM "0" to "z"; EQU_NO, LOCATION
            ''' and PM_NUM "!" to "z"; and TARG_START_DATE "1" to "LM" under "SDN".
            ''' </summary>
            Public Shared Function BuildWORInquiry() As QD
                Dim _QD As QD = QD.SysNewQD("WOQ001")

                MakeUp_WOQuery(_QD)

                Dim Field5 As New Field("", "WOR\WO_NUM")
                Field5.FilterFrom = "0"
                Field5.FilterTo = "z"
                _QD.Filters.AddField(Field5.CloneFilter)
                Dim Field3 As New Field("", "WOR\EQU_NO")
                Field3.FilterFrom = "!"
                Field3.FilterTo = "z"
                _QD.Filters.AddField(Field3.CloneFilter)
                Dim Field4 As New Field("", "WOR\LOCATION")
                Field4.FilterFrom = "!"
                Field4.FilterTo = "z"
                _QD.Filters.AddField(Field4.CloneFilter)
                Dim Field0 As New Field("", "WOR\PM_NUM")
                Field0.FilterFrom = "!"
                Field0.FilterTo = "z"
                _QD.Filters.AddField(Field0.CloneFilter)
                Dim Field2 As New Field("", "WOR\TARG_START_DATE", "", "SDN")
                Field2.FilterFrom = "1"
                Field2.FilterTo = "LM"
                _QD.Filters.AddField(Field2.CloneFilter)

                Return _QD
            End Function

            ''' <summary>
            ''' Build query WOR
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Function Build_WOR_QD() As QD
                ' The Build_ functions from here to Build_WO_WAT_QD each set a description and
                ' source on a fixed SysNewQD id and append the wildcard with no filters;
                ' Build_WO_WPM_QD and Build_WO_WPT_QD both use the id "SYSWPT".
                Dim _QD As QD = QD.SysNewQD("SYSWOR")

                _QD.Descriptn = "System Query - Work Order header"
                _QD.AnalQ0 = "WOR"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))


                Return _QD
            End Function

            Public Shared Function Build_WO_TSK_QD() As QD
                Dim _QD As QD = QD.SysNewQD("SYSTSK")

                _QD.Descriptn = "System Query - Work Order task"
                _QD.AnalQ0 = "TSK"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))

                Return _QD
            End Function

            Public Shared Function Build_WO_WPL_QD() As QD
                Dim _QD As QD = QD.SysNewQD("SYSWPL")

                _QD.Descriptn = "System Query - Work Order Plan labor"
                _QD.AnalQ0 = "WPL"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))

                Return _QD
            End Function

            Public Shared Function Build_WO_WPM_QD() As QD
                Dim _QD As QD = QD.SysNewQD("SYSWPT")

                _QD.Descriptn = "System Query - Work Order Plan Material"
                _QD.AnalQ0 = "WPM"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))

                Return _QD
            End Function

            Public Shared Function Build_WO_WPT_QD() As QD
                Dim _QD As QD = QD.SysNewQD("SYSWPT")

                _QD.Descriptn = "System Query - Work Order tool"
                _QD.AnalQ0 = "WPT"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))

                Return _QD
            End Function

            Public Shared Function Build_WO_WAL_QD() As QD
                Dim _QD As QD = QD.SysNewQD("SYSWAL")

                _QD.Descriptn = "System Query - Work Order actual labor"
                _QD.AnalQ0 = "WAL"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))

                Return _QD
            End Function

            Public Shared Function Build_WO_WAT_QD() As QD
                Dim _QD As QD = QD.SysNewQD("SYSWAT")

                _QD.Descriptn = "System Query - Work Order actual tool"
                _QD.AnalQ0 = "WAT"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))

                Return _QD
            End Function

            Public Shared Function Build_WO_WAM_QD() As QD
                Dim _QD As QD = QD.SysNewQD("SYSWAM")

                _QD.Descriptn = "System Query - Work Order Actual Material"
                _QD.AnalQ0 = "_ME"
                _QD.Share = False
                QDFactory.Movement.MakeUp_ICReportBase(_QD)

                Return _QD
            End Function

        End Class

        Public Class PM
            Public Shared Function BuildByDic(ByVal dic As Dictionary(Of String, String)) As QD
                Dim _QD As QD = QD.SysNewQD("SYSPM")
                MakeUp_PMQuery(_QD)
                _QD.AddFilterDictionary(dic)
                ' When the dictionary yields no filter, PM_NUM "<ALL>" is added, as in
                ' BuildWOQDByDic.
                If _QD.Filters.Count = 0 Then _QD.AddFilter("PM\PM_NUM", FilterFrom:="<ALL>")
                Return _QD
            End Function

            ''' <summary>
            ''' Single PM_NUM filter with the caller's value, on the same "SYSPM" id as BuildByDic.
            ''' </summary>
            Public Shared Function BuildInfoListByPmNum(pmNum As String) As QD
                Dim _QD As QD = QD.SysNewQD("SYSPM")
                MakeUp_PMQuery(_QD)
                _QD.AddFilter("PM\PM_NUM", FilterFrom:=pmNum)
                Return _QD

            End Function

            Private Shared Sub MakeUp_PMQuery(ByRef _QD As QD)
                If _QD Is Nothing Then Exit Sub
                If _QD.DAG <> "SYSTM" Then _QD.Descriptn = "System Query - PM"

                _QD.AnalQ0 = "PM"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))
            End Sub
        End Class

        Public Class Equipment
            Public Shared Function BuildEQUList_ByDic(ByVal dic As Dictionary(Of String, String)) As QD
                Dim _qd As QD = QD.SysNewQD("SYSEQU")
                MakeUp_EQU_Query(_qd)

                _qd.AddFilterDictionary(dic)
                ' Falls back to EQU_NO "<ALL>" when the dictionary yields no filter.
                If _qd.Filters.Count = 0 Then _qd.AddFilter("EQU\EQU_NO", FilterFrom:="<ALL>")

                Return _qd

            End Function

            ''' <summary>
            ''' Meter query built inline on METER with id "SYSMETER01"; it falls back to
            ''' METER\EQU_NO "&lt;ALL&gt;" when the dictionary yields no filter.
            ''' </summary>
            Public Shared Function BuildMETER_ByDic(ByVal dic As Dictionary(Of String, String)) As QD
                Dim _qd As QD = QD.SysNewQD("SYSMETER01")
                If _qd.DAG <> "SYSTM" Then _qd.Descriptn = "System Query - meter reading"
                _qd.AnalQ0 = "METER"
                _qd.Share = False
                _qd.Selected.AddField(New Field("", "*"))

                _qd.AddFilterDictionary(dic)
                If _qd.Filters.Count = 0 Then _qd.AddFilter("METER\EQU_NO", FilterFrom:="<ALL>")

                Return _qd

            End Function

            Private Shared Sub MakeUp_EQU_Query(ByRef _QD As QD)

                If _QD Is Nothing Then Exit Sub
                If _QD.DAG <> "SYSTM" Then _QD.Descriptn = "System Query - Equipment"

                _QD.AnalQ0 = "EQU"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))

            End Sub

            ''' <summary>
            ''' Equipment at one location, on the same "SYSEQU" id as BuildEQUList_ByDic.
            ''' </summary>
            Public Shared Function BuildEQUList_ByLocation(ByVal Location As String) As QD
                Dim _qd As QD = QD.SysNewQD("SYSEQU")
                MakeUp_EQU_Query(_qd)

                _qd.AddFilter("EQU\LOCATION", FilterFrom:=Location)
                Return _qd
            End Function

        End Class

        Public Class Hierarchy
            ''' <summary>
            ''' Public base for HIERARCHY queries, with the usual DAG-guarded description and the
            ''' wildcard appended without clearing Selected.
            ''' </summary>
            Public Shared Sub MakeUp_Query(ByRef _QD As QD)
                If _QD Is Nothing Then Exit Sub
                If _QD.DAG <> "SYSTM" Then _QD.Descriptn = "System Query - Hierarchy"

                _QD.AnalQ0 = "HIERARCHY"
                _QD.Share = False
                _QD.Selected.AddField(New Field("", "*"))

            End Sub

        End Class
#End Region
    End Class
#End Region


End Namespace
