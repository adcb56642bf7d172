' Defines a ledger interface as one row in the shared velvatix_RFMSCs table, keyed by
' business-entity code, the tag "PLI" and the interface code, with description and ledger packed
' into a single data string. Shared methods turn source transactions into one journal (JI):
' inventory batches, goods receipts, purchase invoices, proforma and real-estate invoices, cash
' receipt journals and sale invoices. Each private worker finds an interface code and loads that
' code's lines with LILineInfoList.Get_LI_Set_ByCode. It then calls FillLedgerJournal into a
' journal shared across the loop, and the public overload finishes with Apply_Multi_Currency and
' CheckRules. Separate Mark*AsInterfaced methods set a flag column on the matching source rows
' through raw SQL in per-entity tables.
Imports Csla
Imports velvatix.BO.BusinessRules
Imports velvatix.Helper
Imports velvatix.Helper.Context

Namespace LA

    <Serializable()> _
    Public Class LI
        Inherits BusinessBase(Of LI)
        Implements IGenPartObject
        Implements IComparable
        ''' <summary>
        ''' Business-entity code captured in the constructor; together with _SUNTB it scopes every
        ''' query, insert and delete against velvatix_RFMSCs.
        ''' </summary>
        Private _DTB As String = String.Empty
        ''' <summary>
        ''' Record-type tag that separates interface headers from other rows sharing the table; the
        ''' line rows deleted in DataPortal_Delete use the tag "LIL" instead.
        ''' </summary>
        Const _SUNTB As String = "PLI"

        ''' <summary>
        ''' Primary key; returned by GetIdValue, compared in CompareTo and used to load the
        ''' interface lines.
        ''' </summary>
        Private _liCode As String = String.Empty

        ''' <summary>
        ''' Module code; it selects the source list in MyInterfaceableSource, is resolved in
        ''' LinkSourceCode and is checked by the ModuleDictionary rule.
        ''' </summary>
        Private _lookUp As String = String.Empty
        Private _descriptn As String = String.Empty
        Private _ledger As String = String.Empty
        Private _updated As velvatix.Helper.SmartDate = New velvatix.Helper.SmartDate
        ''' <summary>
        ''' Packed storage for the _descriptn and _ledger sub-fields, read and written through
        ''' ClassSchema(Of LI).GetSubData/SetSubData and persisted as PSM_DATA.
        ''' </summary>
        Private _data As String = String.Empty

        ''' <summary>
        ''' Returns the pending source records for the module in _lookUp. "POD" and any code not
        ''' listed return Nothing, so callers must handle Nothing. TestingMode only changes the
        ''' result for "SOD".
        ''' </summary>
        Public Shadows Function MyInterfaceableSource(Optional ByVal TestingMode As Boolean = False) As System.Collections.IEnumerable
            Select Case _lookUp
                Case "_ME" : Return velvatix.BO.PI.MInfoList.GetInterfaceableMovements
                Case "GRN" : Return velvatix.BO.PO.GRHInfoList.GetInterfaceableGRN
                Case "AINV" : Return velvatix.BO.PO.INHInfoList.GetInterfaceableINV
                Case "RESID" : Return velvatix.BO.RE.SINVInfoList.GetInterfaceablePROF
                Case "ARJ" : Return velvatix.BO.RE.CJInfoList.GetInterfaceableCJ
                Case "SOD" ' Interface Invoice from POS 
                    If TestingMode Then Return velvatix.BO.SO.SODInfoList.GetInterfaceableSI_Testing Else Return velvatix.BO.SO.SODInfoList.GetInterfaceableSI
                Case "POD" : Return Nothing
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Unlike the shared conversions, uses this instance's own code rather than one taken from
        ''' a source record, and passes a batch range (from/to). The journal gets multi-currency
        ''' applied and rules checked, and is returned unsaved. The "Test" entry in myCommands
        ''' matches this method's name.
        ''' </summary>
        Public Function Test(ByVal BatchNoFrom As String, ByVal BatchNoTo As String) As JI
            Dim _ji As JI = JI.NewJI
            Dim o As LILineInfoList = LILineInfoList.Get_LI_Set_ByCode(_liCode)
            o.FillLedgerJournal(_ji, BatchNoFrom, BatchNoTo)
            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function
        'Inventory Control to LA
        Private Shared Function IC2LA(ByRef _ji As JI, ByVal batchNo As String) As Integer
            ' Worker shared by both public IC2LA overloads. ByRef lets a Nothing journal be
            ' created here and seen by the caller. The return value is the journal's total count,
            ' not the lines added by this batch. The whole batch is posted with the GlInterface
            ' code of the first movement's type. An empty batch leaves the journal unchanged.
            Dim ial As velvatix.BO.PI.IAList = velvatix.BO.PI.IAList.GetIAListByBatchNo(batchNo)
            If _ji Is Nothing Then _ji = JI.NewJI
            If ial.Count > 0 Then
                Dim LiCode As String = ial(0).MvmntTypeInfo().GlInterface
                Dim l As LILineInfoList = LILineInfoList.Get_LI_Set_ByCode(LiCode)
                l.FillLedgerJournal(_ji, batchNo, "")
            End If
            Return _ji.Count
        End Function
        ''' <summary>
        ''' Single-batch form: fills a fresh journal, then applies multi-currency and checks rules
        ''' once all lines are in. Unlike the list overload, it does not invalidate any caches
        ''' first.
        ''' </summary>
        Public Shared Function IC2LA(ByVal batchNo As String) As JI
            Dim _ji As JI = JI.NewJI
            IC2LA(_ji, batchNo)

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' An empty list returns an empty journal before any cache is touched. The interface, line
        ''' and MD caches are cleared once so definitions edited since the last load are reread.
        ''' Batches are sorted and deduplicated, e.g. {"B2","B1","B2"} is processed as B1 then B2,
        ''' so no batch is posted twice. Multi-currency and rule checks run once over the combined
        ''' journal.
        ''' </summary>
        Public Shared Function IC2LA(ByVal BatchNoList As IEnumerable(Of String)) As JI
            Dim _ji As JI = JI.NewJI
            If BatchNoList.Count = 0 Then Return _ji

            '>>> Invalidate LILines
            LIInfoList.InvalidateCache()
            LILineInfoList.InvalidateCache()
            velvatix.BO.PI.MDInfoList.InvalidateCache()

            For Each v As String In (From no As String In BatchNoList Order By no Select no Distinct)
                IC2LA(_ji, v)
            Next

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' Builds the IN list by quoting each reference and doubling embedded quotes, e.g.
        ''' {"A1","O'K"} becomes 'A1','O''K'; a null item becomes ''. With a null or empty input the
        ''' list stays a single quoted literal rather than an empty IN (), which SQL Server rejects,
        ''' so the update still runs.
        ''' </summary>
        Public Shared Sub MarkICAsInterfaced(ByVal Batches As IEnumerable(Of String))
            Dim BatchStr As String = "''"
            If Not Batches Is Nothing AndAlso Batches.Count > 0 Then
                BatchStr = String.Join(",", (From ref In Batches Select String.Format("'{0}'", If(ref, "").Replace("'", "''"))).ToArray)
            End If

            Dim sql As String
            ' An XML literal holds the SQL text; the embedded expressions put the current
            ' business-entity code into the table name and insert the IN list, and .Value extracts
            ' the plain text.
            Dim script = <Script>
                             UPDATE SMMFMOV<%= velvatixContext.CurrentBECode %> 
                             SET [LINKED_TEXT] = 'Y'
                             WHERE [BATCH_NO] IN (<%= BatchStr %>)
                         </Script>
            sql = script.Value
            SQLCommander.RunInsertUpdate(sql, "", 0)
        End Sub

        'Good Receipt Note to LA
        Private Shared Function GRN2LA(ByRef _ji As JI, ByVal GrnRef As String) As Integer
            ' Goods-receipt worker: same pattern as IC2LA, taking the interface code from the
            ' first header's transaction type (LiInventory) and posting the whole receipt with it.
            Dim grhl As velvatix.BO.PO.GRHInfoList = velvatix.BO.PO.GRHInfoList.GetInterfaceableByGrnRef(GrnRef)
            If _ji Is Nothing Then _ji = JI.NewJI
            If grhl.Count > 0 Then
                Dim LiCode As String = grhl(0).GetTransTypeInfo.LiInventory
                Dim l As LILineInfoList = LILineInfoList.Get_LI_Set_ByCode(LiCode)
                l.FillLedgerJournal(_ji, GrnRef, "")
            End If
            Return _ji.Count
        End Function
        ''' <summary>
        ''' Single-receipt form; no cache invalidation, unlike the list overload.
        ''' </summary>
        Public Shared Function GRN2LA(ByVal pGrnRef As String) As JI
            Dim _ji As JI = JI.NewJI
            GRN2LA(_ji, pGrnRef)

            ' apply multi-currency
            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function
        ''' <summary>
        ''' Same flow as the IC2LA list overload, but it clears the PD cache instead of MD.
        ''' References are sorted and deduplicated before posting.
        ''' </summary>
        Public Shared Function GRN2LA(ByVal GrnRefList As IEnumerable(Of String)) As JI
            Dim _ji As JI = JI.NewJI
            If GrnRefList.Count = 0 Then Return _ji

            '>>> Invalidate LILines
            LIInfoList.InvalidateCache()
            LILineInfoList.InvalidateCache()
            velvatix.BO.PO.PDInfoList.InvalidateCache()

            For Each v As String In (From no As String In GrnRefList Order By no Select no Distinct)
                GRN2LA(_ji, v)
            Next

            ' apply multi-currency
            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' Sets LINK_TEXT on the per-entity goods-receipt table; quoting and the empty-input
        ''' fallback work as in MarkICAsInterfaced.
        ''' </summary>
        Public Shared Sub MarkGRNAsInterfaced(ByVal GrnRefs As IEnumerable(Of String))
            Dim RefStr As String = "''"
            If Not GrnRefs Is Nothing AndAlso GrnRefs.Count > 0 Then
                RefStr = String.Join(",", (From ref In GrnRefs Select String.Format("'{0}'", If(ref, "").Replace("'", "''"))).ToArray)
            End If

            Dim sql As String
            Dim script = <Script>
                             UPDATE SPMFGRN<%= velvatixContext.CurrentBECode %> 
                             SET [LINK_TEXT] = 'Y'
                             WHERE [GRN_REF] IN (<%= RefStr %>)
                         </Script>
            sql = script.Value
            SQLCommander.RunInsertUpdate(sql, "", 0)
        End Sub

        'Invoice to LA
        Private Shared Function INV2LA(ByRef _ji As JI, ByVal InvRef As String) As Integer
            ' Purchase-invoice worker: the interface code comes from the first header's
            ' transaction type (LiApprInv) and applies to the whole invoice.
            Dim invl As velvatix.BO.PO.INHInfoList = velvatix.BO.PO.INHInfoList.GetInterfaceableByInvRef(InvRef)
            If _ji Is Nothing Then _ji = JI.NewJI
            If invl.Count > 0 Then
                Dim LiCode As String = invl(0).GetTransTypeInfo.LiApprInv
                Dim l As LILineInfoList = LILineInfoList.Get_LI_Set_ByCode(LiCode)
                l.FillLedgerJournal(_ji, InvRef, "")
            End If
            Return _ji.Count
        End Function
        Public Shared Function INV2LA(ByVal pInvRef As String) As JI
            Dim _ji As JI = JI.NewJI
            INV2LA(_ji, pInvRef)

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' Same flow as GRN2LA's list overload, including the PD cache invalidation.
        ''' </summary>
        Public Shared Function INV2LA(ByVal InvRefList As IEnumerable(Of String)) As JI
            Dim _ji As JI = JI.NewJI
            If InvRefList.Count = 0 Then Return _ji

            '>>> Invalidate LILines
            LIInfoList.InvalidateCache()
            LILineInfoList.InvalidateCache()
            velvatix.BO.PO.PDInfoList.InvalidateCache()

            For Each v As String In (From no As String In InvRefList Order By no Select no Distinct)
                INV2LA(_ji, v)
            Next

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' Sets LINK_TEXT on the per-entity invoice table, matched on INV_REF.
        ''' </summary>
        Public Shared Sub MarkINVAsInterfaced(ByVal InvRefs As IEnumerable(Of String))
            Dim RefStr As String = "''"
            If Not InvRefs Is Nothing AndAlso InvRefs.Count > 0 Then
                RefStr = String.Join(",", (From ref In InvRefs Select String.Format("'{0}'", If(ref, "").Replace("'", "''"))).ToArray)
            End If

            Dim sql As String
            Dim script = <Script>
                             UPDATE SPMFINV<%= velvatixContext.CurrentBECode %> 
                             SET [LINK_TEXT] = 'Y'
                             WHERE [INV_REF] IN (<%= RefStr %>)
                         </Script>
            sql = script.Value
            SQLCommander.RunInsertUpdate(sql, "", 0)
        End Sub

        'Proforma Sale Invoice to LA
        Private Shared Function PROF2LA(ByRef _ji As JI, ByVal ProfRef As String) As Integer
            ' Proforma worker: the interface code comes from the RED settings (ProformaInterface),
            ' not from the record, so every proforma uses the same definition.
            Dim invl As BO.RE.SINVInfoList = BO.RE.SINVInfoList.GetInterfaceableByProformaNo(ProfRef)
            If _ji Is Nothing Then _ji = JI.NewJI

            If invl.Count > 0 Then
                Dim RED As BO.RE.REDInfo = BO.RE.REDInfo.GetREDInfo
                Dim LiCode As String = RED.ProformaInterface

                Dim l As LILineInfoList = LILineInfoList.Get_LI_Set_ByCode(LiCode)
                l.FillLedgerJournal(_ji, ProfRef, "")
            End If
            Return _ji.Count
        End Function
        Public Shared Function PROF2LA(ByVal pProformaNo As String) As JI
            Dim _ji As JI = JI.NewJI
            PROF2LA(_ji, pProformaNo)

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' The RED cache is cleared first so the current ProformaInterface is read. If that code is
        ''' not in LIInfoList, a business-rule error stops the run before any lines are built. The
        ''' check uses the cached interface list, because that list is only invalidated afterwards.
        ''' </summary>
        Public Shared Function PROF2LA(ByVal ProfList As IEnumerable(Of String)) As JI
            Dim _ji As JI = JI.NewJI
            If ProfList.Count = 0 Then Return _ji

            Dim code As String

            BO.RE.REDInfo.InvalidateCache()
            code = BO.RE.REDInfo.GetREDInfo.ProformaInterface
            If Not LIInfoList.ContainsCode(code) Then ExceptionThower.BusinessRuleStop("Ledger interface of proforma invoices is not defined")
            '>>> Invalidate LILines
            LIInfoList.InvalidateCache()
            LILineInfoList.InvalidateCache()

            For Each v As String In (From no As String In ProfList Order By no Select no Distinct)
                PROF2LA(_ji, v)
            Next

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function
        ''' <summary>
        ''' Unlike the IC, GRN, INV and SI marking methods, a null or empty input returns without
        ''' running any SQL. FLAG_1 marks proformas as posted.
        ''' </summary>
        Public Shared Sub MarkProfAsInterfaced(ByVal pProfs As IEnumerable(Of String))
            Dim RefStr As String = "''"
            If Not pProfs Is Nothing AndAlso pProfs.Count > 0 Then
                RefStr = String.Join(",", (From ref In pProfs Select String.Format("'{0}'", If(ref, "").Replace("'", "''"))).ToArray)
            Else : Return
            End If

            Dim sql As String
            Dim script = <Script>
                             UPDATE SIMFHDR<%= velvatixContext.CurrentBECode %> 
                             SET [FLAG_1] = 'Y'
                             WHERE [PROFORMA_NO] IN (<%= RefStr %>)
                         </Script>
            sql = script.Value
            SQLCommander.RunInsertUpdate(sql, "", 0)
        End Sub

        'Real estate sale invoice to LA
        Private Shared Function REI2LA(ByRef _ji As JI, ByVal ProfRef As String) As Integer
            ' Real-estate invoice worker: like PROF2LA, but it looks up records with
            ' GetInterfaceableByREI and posts with RED.SaleInvInterface.
            Dim invl As BO.RE.SINVInfoList = BO.RE.SINVInfoList.GetInterfaceableByREI(ProfRef)
            If _ji Is Nothing Then _ji = JI.NewJI

            If invl.Count > 0 Then
                Dim RED As BO.RE.REDInfo = BO.RE.REDInfo.GetREDInfo
                Dim LiCode As String = RED.SaleInvInterface

                Dim l As LILineInfoList = LILineInfoList.Get_LI_Set_ByCode(LiCode)
                l.FillLedgerJournal(_ji, ProfRef, "")
            End If
            Return _ji.Count
        End Function
        Public Shared Function REI2LA(ByVal pProformaNo As String) As JI
            Dim _ji As JI = JI.NewJI
            REI2LA(_ji, pProformaNo)

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' Same guard-then-post flow as the PROF2LA list overload, validating SaleInvInterface
        ''' instead.
        ''' </summary>
        Public Shared Function REI2LA(ByVal ProfList As IEnumerable(Of String)) As JI
            Dim _ji As JI = JI.NewJI
            If ProfList.Count = 0 Then Return _ji

            Dim code As String

            BO.RE.REDInfo.InvalidateCache()
            code = BO.RE.REDInfo.GetREDInfo.SaleInvInterface
            If Not LIInfoList.ContainsCode(code) Then ExceptionThower.BusinessRuleStop("Ledger interface of real estate invoices is not defined")
            '>>> Invalidate LILines
            LIInfoList.InvalidateCache()
            LILineInfoList.InvalidateCache()

            For Each v As String In (From no As String In ProfList Order By no Select no Distinct)
                REI2LA(_ji, v)
            Next

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function
        ''' <summary>
        ''' Uses the same SIMFHDR rows as MarkProfAsInterfaced, keyed by PROFORMA_NO, but sets
        ''' FLAG_2. The proforma and real-estate postings are therefore tracked separately on one
        ''' row.
        ''' </summary>
        Public Shared Sub MarkREIAsInterfaced(ByVal pProfs As IEnumerable(Of String))
            Dim RefStr As String = "''"
            If Not pProfs Is Nothing AndAlso pProfs.Count > 0 Then
                RefStr = String.Join(",", (From ref In pProfs Select String.Format("'{0}'", If(ref, "").Replace("'", "''"))).ToArray)
            Else : Return
            End If

            Dim sql As String
            Dim script = <Script>
                             UPDATE SIMFHDR<%= velvatixContext.CurrentBECode %> 
                             SET [FLAG_2] = 'Y'
                             WHERE [PROFORMA_NO] IN (<%= RefStr %>)
                         </Script>
            sql = script.Value
            SQLCommander.RunInsertUpdate(sql, "", 0)
        End Sub
        'Cash Receipt transaction to LA
        Private Shared Function CRJ2LA(ByRef _ji As JI, ByVal pJrnalNo As Integer) As Integer
            ' Cash-receipt worker: the integer journal number is converted with CStr for both the
            ' lookup and the reference passed to FillLedgerJournal. The interface code comes from
            ' RED.CjInterface.
            Dim invl As BO.RE.CJInfoList = BO.RE.CJInfoList.GetInterfaceableCJByJrnalNo(CStr(pJrnalNo))
            If _ji Is Nothing Then _ji = JI.NewJI

            If invl.Count > 0 Then
                Dim RED As BO.RE.REDInfo = BO.RE.REDInfo.GetREDInfo
                Dim LiCode As String = RED.CjInterface

                Dim l As LILineInfoList = LILineInfoList.Get_LI_Set_ByCode(LiCode)
                l.FillLedgerJournal(_ji, CStr(pJrnalNo), "")
            End If
            Return _ji.Count
        End Function
        Public Shared Function CRJ2LA(ByVal pJrnalNo As Integer) As JI
            Dim _ji As JI = JI.NewJI
            CRJ2LA(_ji, pJrnalNo)

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' Journal numbers are sorted numerically and deduplicated, e.g. {10,2,10} is processed as
        ''' 2 then 10. An undefined CjInterface stops the run before any lines are built.
        ''' </summary>
        Public Shared Function CRJ2LA(ByVal pJrnalNos As IEnumerable(Of Integer)) As JI
            Dim _ji As JI = JI.NewJI
            If pJrnalNos.Count = 0 Then Return _ji

            Dim code As String

            BO.RE.REDInfo.InvalidateCache()
            code = BO.RE.REDInfo.GetREDInfo.CjInterface
            If Not LIInfoList.ContainsCode(code) Then ExceptionThower.BusinessRuleStop("Ledger interface of cash receipt journal is not defined")
            '>>> Invalidate LILines
            LIInfoList.InvalidateCache()
            LILineInfoList.InvalidateCache()

            For Each v As Integer In (From no As Integer In pJrnalNos Order By no Select no Distinct)
                CRJ2LA(_ji, v)
            Next

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function
        ''' <summary>
        ''' Numbers are joined without quotes because JRNAL_NO is compared as a number. The update
        ''' only touches rows of journal type DPS or CRJ at the current site. An empty input returns
        ''' without running SQL.
        ''' </summary>
        Public Shared Sub MarkCRJAsInterfaced(ByVal pJrnalNos As IEnumerable(Of Integer))
            Dim RefStr As String = ""
            If Not pJrnalNos Is Nothing AndAlso pJrnalNos.Count > 0 Then
                RefStr = String.Join(",", (From ref In pJrnalNos Select String.Format("{0}", ref)).ToArray)
            Else : Return
            End If

            Dim sql As String
            Dim script = <Script>
                             UPDATE velvatix_ARLDG<%= velvatixContext.CurrentBECode %> SET [OTHER_DP] = 'Y'
                             WHERE ([JRNAL_TYPE]='<%= JrnalType.DPS %>' OR [JRNAL_TYPE]='<%= JrnalType.CRJ %>') AND [SITE]='<%= velvatixContext.MySite %>'   
                             AND [JRNAL_NO] IN (<%= RefStr %>) 
                         </Script>
            sql = script.Value
            SQLCommander.RunInsertUpdate(sql, "", 0)
        End Sub

        'Sale Invoice to LA
        Private Shared Function SI2LA(ByRef _ji As JI, ByVal pInvNo As String) As Integer
            ' Sale-invoice worker: the interface code is the InvInterface of the first detail's
            ' transaction type.
            Dim invl As BO.SO.SODInfoList = BO.SO.SODInfoList.GetInterfaceableSIByInvNo(pInvNo)
            If _ji Is Nothing Then _ji = JI.NewJI
            If invl.Count > 0 Then
                Dim LiCode As String = invl(0).GetTransType.InvInterface
                Dim l As LILineInfoList = LILineInfoList.Get_LI_Set_ByCode(LiCode)
                l.FillLedgerJournal(_ji, pInvNo, "")
            End If
            Return _ji.Count
        End Function
        Public Shared Function SI2LA(ByVal pTransRef As String) As JI
            Dim _ji As JI = JI.NewJI
            SI2LA(_ji, pTransRef)

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' Same flow as the other list overloads; here the SD cache is cleared along with the
        ''' interface and line caches.
        ''' </summary>
        Public Shared Function SI2LA(ByVal InvRefList As IEnumerable(Of String)) As JI
            Dim _ji As JI = JI.NewJI
            If InvRefList.Count = 0 Then Return _ji

            '>>> Invalidate LILines
            LIInfoList.InvalidateCache()
            LILineInfoList.InvalidateCache()
            velvatix.BO.SO.SDInfoList.InvalidateCache()

            For Each v As String In (From no As String In InvRefList Order By no Select no Distinct)
                SI2LA(_ji, v)
            Next

            _ji.Apply_Multi_Currency()
            _ji.CheckRules()
            Return _ji
        End Function

        ''' <summary>
        ''' Sets IS_INTERFACED on the per-entity sale-detail table for the given invoice numbers;
        ''' quoting and the empty fallback work as in MarkICAsInterfaced.
        ''' </summary>
        Public Shared Sub MarkSIAsInterfaced(ByVal pInvNo As IEnumerable(Of String))
            Dim InvStr As String = "''"
            If Not pInvNo Is Nothing AndAlso pInvNo.Count > 0 Then
                InvStr = String.Join(",", (From ref In pInvNo Select String.Format("'{0}'", If(ref, "").Replace("'", "''"))).ToArray)
            End If

            Dim sql As String
            Dim script = <Script>
                             UPDATE velvatix_SO_DET<%= velvatixContext.CurrentBECode %> 
                             SET [IS_INTERFACED] = 'Y'
                             WHERE [INV_NO] IN (<%= InvStr %>)
                         </Script>
            sql = script.Value
            SQLCommander.RunInsertUpdate(sql, "", 0)
        End Sub


        ''' <summary>
        ''' Marked as the data key, not an identity. It is read-only; the code is set only through
        ''' factory criteria, DataPortal_Fetch or CloneLI.
        ''' </summary>
        <ComponentModel.DataObjectField(True, False)> _
        Public ReadOnly Property LiCode() As String
            Get
                Return _liCode
            End Get
        End Property

        ''' <summary>
        ''' Like the other setters: checks write access, maps Nothing to an empty string, and raises
        ''' PropertyHasChanged only on a real change, so assigning the same value leaves the object
        ''' clean and does not rerun the rules.
        ''' </summary>
        Public Property LookUp() As String
            Get
                Return _lookUp
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _lookUp.Equals(value) Then
                    _lookUp = value
                    PropertyHasChanged()
                End If
            End Set
        End Property


        ''' <summary>
        ''' Returns the LookUp of the first module whose Code matches _lookUp ignoring case, or an
        ''' empty string when none matches.
        ''' </summary>
        Public Function LinkSourceCode() As String
            Dim code As String = String.Empty
            For Each item In SimpleInfoLists.GetModules.Where(Function(info) info.Code.Equals(_lookUp, StringComparison.OrdinalIgnoreCase)).Select(Function(info) info.LookUp)
                code = item
                Exit For
            Next
            Return code
        End Function
        Public Property Descriptn() As String
            Get
                Return _descriptn
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _descriptn.Equals(value) Then
                    _descriptn = value
                    PropertyHasChanged()
                End If
            End Set
        End Property


        Public Property Ledger() As String
            Get
                Return _ledger
            End Get
            Set(ByVal value As String)
                CanWriteProperty(True)
                If value Is Nothing Then value = String.Empty
                If Not _ledger.Equals(value) Then
                    _ledger = value
                    PropertyHasChanged()
                End If
            End Set
        End Property


        ''' <summary>
        ''' Text form of the last-updated value; it is only filled by DataPortal_Fetch.
        ''' </summary>
        Public ReadOnly Property Updated() As String
            Get
                Return _updated.Text
            End Get
        End Property

        ''' <summary>
        ''' Re-queries the lines on every read and returns a new list each time, so changes to that
        ''' list are not saved with this object.
        ''' </summary>
        Public ReadOnly Property Lines() As List(Of LILineInfo)
            Get
                Return LILineInfoList.Get_LI_Set_ByCode(_liCode).ToList
            End Get
        End Property

        ''' <summary>
        ''' Private so that instances come from the factories or the data portal. The
        ''' business-entity code is fixed here, so later data access uses the entity current at
        ''' creation.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
            _DTB = velvatixContext.CurrentBECode
        End Sub

        Protected Overrides Function GetIdValue() As Object
            Return _liCode
        End Function

        ''' <summary>
        ''' Compares the trimmed code with the argument's trimmed ToString text, so it accepts any
        ''' object; passing Nothing throws a NullReferenceException.
        ''' </summary>
        Public Function CompareTo(ByVal IDObject As Object) As Integer _
            Implements System.IComparable.CompareTo
            Dim aID As String = IDObject.ToString
            Dim tmp As String = aID.Trim
            If _liCode.Trim < tmp Then
                Return -1
            ElseIf _liCode.Trim > tmp Then
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Creates an instance without the data portal, so no key is set and DataPortal_Create's
        ''' rule check does not run.
        ''' </summary>
        Public Shared Function BlankLI() As LI
            Return New LI
        End Function

        ''' <summary>
        ''' Checks the database (not the cache) through ExistsCommand and stops with a business-rule
        ''' error if the code is already stored. Otherwise the data portal runs DataPortal_Create
        ''' locally.
        ''' </summary>
        Public Shared Function NewLI(ByVal pLiCode As String) As LI
            If KeyDuplicated(pLiCode) Then ExceptionThower.BusinessRuleStop(SatResourceProxy.ResStr("NOACCESS"), SatResourceProxy.ResStr("LI"))
            Return DataPortal.Create(Of LI)(New Criteria(pLiCode))
        End Function
        ''' <summary>
        ''' NewBO and GetBO trim the ID first; NewLI and GetLI pass the code through unchanged.
        ''' </summary>
        Public Shared Function NewBO(ByVal ID As String) As LI
            Dim tmp As String = ID.Trim
            Return NewLI(tmp)
        End Function
        ''' <summary>
        ''' When no row matches, the fetch loop does nothing and an object with empty fields is
        ''' still returned.
        ''' </summary>
        Public Shared Function GetLI(ByVal pLiCode As String) As LI
            Return DataPortal.Fetch(Of LI)(New Criteria(pLiCode))
        End Function
        Public Shared Function GetBO(ByVal ID As String) As LI
            Dim tmp As String = ID.Trim
            Return GetLI(tmp)
        End Function

        ''' <summary>
        ''' The data-portal delete removes the header and its lines; the line cache is cleared here,
        ''' and LIInfoList is cleared in DataPortal_OnDataPortalInvokeComplete on the server.
        ''' </summary>
        Public Shared Sub DeleteLI(ByVal pLiCode As String)
            DataPortal.Delete(New Criteria(pLiCode))
            LILineInfoList.InvalidateCache()
        End Sub

        ''' <summary>
        ''' Rejects saves of unchanged or invalid objects with localized messages. ApplyEdit commits
        ''' any open edit level first, because CSLA refuses to save an object that is still being
        ''' edited. The list cache is cleared before the save.
        ''' </summary>
        Public Overrides Function Save() As LI
            If Not IsDirty Then
                Throw New Validation.ValidationException(SatResourceProxy.ResStr("NOTDIRTY"))
            ElseIf Not IsSavable Then
                Throw New Validation.ValidationException(String.Format(SatResourceProxy.ResStr("INVALID"), SatResourceProxy.ResStr("LI")))
            End If
            Me.ApplyEdit()
            LIInfoList.InvalidateCache()
            Return MyBase.Save
        End Function

        ''' <summary>
        ''' Clones through CSLA's deep copy, replaces the key with the trimmed ID and marks the copy
        ''' new, so saving it inserts a new row. Unlike NewLI, it performs no duplicate check.
        ''' </summary>
        Public Function CloneLI(ByVal ID As String) As LI
            Dim BO As LI = MyBase.Clone
            Dim tmp As String = ID.Trim
            BO._liCode = tmp
            BO.MarkNew()
            BO.ApplyEdit()
            Return BO
        End Function
#Region " Data Access "

        <Serializable()> _
        Private Class Criteria
            Public _liCode As String = String.Empty
            Sub New(ByVal pLiCode As String)
                _liCode = pLiCode
            End Sub
        End Class

        ''' <summary>
        ''' Data-portal command that checks for an existing key directly in the table, whereas
        ''' Exists reads the cached LIInfoList.
        ''' </summary>
        <Serializable()> _
            Private Class ExistsCommand
            Inherits CommandBase

            Public _DTB As String = String.Empty
            Public _liCode As String = String.Empty
            Sub New(ByVal pLiCode As String)
                _DTB = velvatixContext.CurrentBECode
                _liCode = pLiCode
            End Sub
            Private mExists As Boolean
            Public ReadOnly Property Exists() As Boolean
                Get
                    Return mExists
                End Get
            End Property

            Protected Overrides Sub DataPortal_Execute()
                Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                    Dim list = From row In ctx.DataContext.velvatix_RFMSCs _
                                Where (row.VELVATIX_DB = _DTB And row.VELVATIX_TB = _SUNTB) And row.KEY_FIELDS = _liCode
                    mExists = (list.Count > 0)
                End Using
            End Sub
        End Class

        ''' <summary>
        ''' Runs on the client without touching the database: it only sets the key and checks the
        ''' rules, so a new object shows its broken rules straight away.
        ''' </summary>
        <RunLocal()> _
        Private Shadows Sub DataPortal_Create(ByVal criteria As Criteria)
            _liCode = criteria._liCode

            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Trims the key and lookup and trims only the end of the packed data before its sub-fields
        ''' are parsed. If several rows match, the last one read wins.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim list = From row In ctx.DataContext.velvatix_RFMSCs _
                                Where (row.VELVATIX_DB = _DTB And row.VELVATIX_TB = _SUNTB) And row.KEY_FIELDS = criteria._liCode
                For Each row In list
                    _liCode = row.KEY_FIELDS.Trim
                    _lookUp = row.LOOKUP.Trim
                    _data = row.PSM_DATA.TrimEnd
                    _descriptn = ClassSchema(Of LI).GetSubData("_descriptn", _data).Trim
                    _ledger = ClassSchema(Of LI).GetSubData("_ledger", _data).Trim
                    _updated.Text = row.UPDATED.Trim
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Writes the description and ledger back into _data, then calls one stored procedure with
        ''' today's date; DataPortal_Update calls this method too, so the same procedure handles
        ''' inserts and updates.
        ''' </summary>
        Protected Overrides Sub DataPortal_Insert()
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                ClassSchema(Of LI).SetSubData("_descriptn", _descriptn, _data)
                ClassSchema(Of LI).SetSubData("_ledger", _ledger, _data)
                ctx.DataContext.velvatix_RFMSC_InsertUpdate(_DTB, _SUNTB, _liCode, _lookUp, Today.ToSunDate, _data)
            End Using
        End Sub

        Protected Overrides Sub DataPortal_Update()
            DataPortal_Insert()
        End Sub

        Protected Overrides Sub DataPortal_DeleteSelf()
            DataPortal_Delete(New Criteria(_liCode))
        End Sub

        ''' <summary>
        ''' Deletes the header rows and submits, then scans every "LIL" row of the entity. A line is
        ''' deleted when its key, passed through FitRight with width 5 and trimmed, equals the code.
        ''' The header deletion is committed before the line deletions.
        ''' </summary>
        Private Sub DataPortal_Delete(ByVal criteria As Criteria)
            Using ctx = ContextManager(Of REF_DATADataContext).GetDataContext
                Dim list = From row In ctx.DataContext.velvatix_RFMSCs _
                            Where (row.VELVATIX_DB = _DTB And row.VELVATIX_TB = _SUNTB) And row.KEY_FIELDS = criteria._liCode
                ctx.DataContext.velvatix_RFMSCs.DeleteAllOnSubmit(list)
                ctx.DataContext.SubmitChanges()

                Dim LnList = From row In ctx.DataContext.velvatix_RFMSCs _
                    Where row.VELVATIX_DB = _DTB And row.VELVATIX_TB = "LIL"
                For Each row In LnList
                    If FitRight(row.KEY_FIELDS, 5, " "c).Trim = criteria._liCode Then ctx.DataContext.velvatix_RFMSCs.DeleteOnSubmit(row)
                Next
                ctx.DataContext.SubmitChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Clears the interface list cache after every data-portal call that runs on the server, so
        ''' lists reflect inserts, updates and deletes.
        ''' </summary>
        Protected Overrides Sub DataPortal_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
            If ApplicationContext.ExecutionLocation = ApplicationContext.ExecutionLocations.Server Then LIInfoList.InvalidateCache()
        End Sub

#End Region

        ''' <summary>
        ''' Cached check; KeyDuplicated below queries the table instead.
        ''' </summary>
        Public Shared Function Exists(ByVal pLiCode As String) As Boolean
            Return LIInfoList.ContainsCode(pLiCode)
        End Function

        Public Shared Function KeyDuplicated(ByVal pLiCode As String) As Boolean
            Dim cmd As ExistsCommand = New ExistsCommand(pLiCode)
            cmd = DataPortal.Execute(Of ExistsCommand)(cmd)
            Return cmd.Exists
        End Function


#Region " Interfaces "

        Public Function CloneBO(ByVal newId As String) As Object Implements velvatix.Helper.IGenPartObject.CloneBO
            Return CloneLI(newId)
        End Function

        Public Function getBO1(ByVal id As String) As Object
            Return GetBO(id)
        End Function

        Private Function IGenPartObject_GetBO(ByVal id As String) As Object Implements velvatix.Helper.IGenPartObject.GetBO
            Return Me.getBO1(id)
        End Function

        ''' <summary>
        ''' Standard reference commands, then a "|" entry and a "Test" command.
        ''' </summary>
        Public Function myCommands() As String() Implements velvatix.Helper.IGenPartObject.myCommands
            Dim mys As New List(Of String)
            mys.AddRange(Action.StandardReferenceCommands)
            mys.Add("|")
            mys.Add("Test")
            Return mys.ToArray
        End Function

        Public Function myFullName() As String Implements velvatix.Helper.IGenPartObject.myFullName
            Return GetType(LI).ToString
        End Function

        Public Function myName() As String Implements velvatix.Helper.IGenPartObject.myName
            ' Short type name, taken as the last segment of the full name through Leaf.
            Return GetType(LI).ToString.Leaf
        End Function

        Public Function myQueryList() As System.Collections.IList Implements velvatix.Helper.IGenPartObject.myQueryList
            Return LIInfoList.GetLIInfoList
        End Function

#End Region

#Region " BusinessRule "

        ''' <summary>
        ''' LookUp must equal some module Code exactly, unlike LinkSourceCode, which ignores case.
        ''' E.g. lookUp "grn" against a module coded "GRN" breaks this rule, yet LinkSourceCode
        ''' would still find that module.
        ''' </summary>
        Private Shared Function ModuleDictionary(Of T As LI)(ByVal target As T, _
                                ByVal e As Validation.RuleArgs) As Boolean
            Dim classSettings = target.LookUp
            If Not SimpleInfoLists.GetModules.Select(Function(info) info.Code).Contains(classSettings) Then
                e.Description = String.Format(SatResourceProxy.ResStr("Interface Dictionary {0} is not exists"), classSettings)
                Return False
            Else : Return True
            End If
        End Function

        Private Sub AddSharedCommonRules()
            ValidationRules.AddRule(Of LI)(AddressOf ModuleDictionary, "LookUp")
            ' The Ledger value is checked by the budget-code rule from BDInfoList.
            ValidationRules.AddRule(AddressOf BDInfoList.ValidBudgetCode, "Ledger")
        End Sub

        ''' <summary>
        ''' Adds the lookup and ledger rules, then schema-driven rules from ClassSchema's field
        ''' list: StringRequired at priority 0 for required fields and RegExMatch at priority 1 for
        ''' fields with a pattern.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            AddSharedCommonRules()
            For Each item As ClassField In ClassSchema(Of LI)._fieldList
                If item.Required Then ValidationRules.AddRule(AddressOf Validation.CommonRules.StringRequired, item.FieldName, 0)
                If Not String.IsNullOrEmpty(item.RegexPattern) Then ValidationRules.AddRule(AddressOf Validation.CommonRules.RegExMatch, New Validation.CommonRules.RegExRuleArgs(item.FieldName, item.RegexPattern), 1)
            Next
            MyBase.AddBusinessRules()
        End Sub

#End Region

    End Class

End Namespace
