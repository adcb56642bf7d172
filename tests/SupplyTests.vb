Imports velvatix.BO
Imports Xunit

Public Class SupplyTests
    ''' <summary>A receipt movement type and a location made through their BOs, and an item.</summary>
    Private Shared Sub StockSetup(mtype As String, loc As String, item As String)
        ' The receipt tests rely on Rit "R" and PhBalance True; the split test later switches the
        ' same type to "I".
        Dim md = PI.MD.NewMD(mtype)
        md.Descriptn = "Receipt " & mtype
        md.Rit = "R"
        md.PhBalance = True
        md.Save()
        Dim lo = PB.LO.NewLO(loc)
        lo.Descriptn = "Store " & loc
        lo.Save()
        ' The item row goes straight into SSRFITM for DEM, and the item cache is cleared so
        ' movement lines can find the new item.
        TestDb.Run(String.Format("INSERT INTO SSRFITM (SUN_DB, ITEM_CODE, DESCRIPTN, UNIT_STOCK, UNIT_SALE) VALUES ('DEM', '{0}', 'Bolt', 'EA', 'EA')", item))
        PB.IRInfoList.InvalidateCache()
    End Sub

    ''' <summary>A receipt of qty of the item at the location, dated in the first period of 2025.</summary>
    Private Shared Function NewReceipt(mtype As String, ref As String, item As String, loc As String, qty As String) As PI.M
        Dim m = PI.M.NewM()
        m.MvmntType = mtype
        ' The period is written as "001/2025" and the date as "2025-01-15"; the export test
        ' expects that date back after import.
        m.Period = "001/2025"
        m.MvmntDate = "2025-01-15"
        m.MvmntRef = ref
        ' Each receipt has one line, which callers reach as Mlines(0) to set its lot, cost or
        ' quantity before posting.
        Dim line = m.Mlines.AddNew()
        line.ItemCode = item
        line.Location = loc
        line.Quantity = qty
        Return m
    End Function

    <Fact>
    Public Sub StockMovementIsPostedAndReadBack()
        TestSession.LogIn()
        ' Each code comes from Key with its own prefix; the reference is what the posted lines are
        ' looked up by afterwards.
        Dim mtype = Key("R"), loc = Key("L"), item = Key("I"), ref = Key("REF")
        StockSetup(mtype, loc, item)
        Dim m = NewReceipt(mtype, ref, item, loc, "12")
        m.Mlines(0).LotNo = "LOT7"
        Dim batch = m.Post()
        Dim ia = PI.IAList.GetIAListByMvmntRef(ref)
        Assert.Equal(1, ia.Count)
        Assert.Equal(item, ia(0).ItemCode)
        Assert.Equal(12D, CDec(ia(0).Quantity))
        Assert.Equal("R", ia(0).RiInd)
        Assert.Equal("LOT7", ia(0).LotNo)
        ' Post returns the batch number, which the posted line must carry; both are compared as
        ' Integer.
        Assert.Equal(CInt(batch), CInt(ia(0).BatchNo))
        ' The physical balance for the item at this location must equal the 12 received.
        Assert.Equal(12D, PB.IB.GetIB(item, loc).Physical)
        ' A key with no balance row read in between leaves the item's cached balance as it is.
        Dim dyn = {PB.IBDynamicInfo.GetIBDynamicInfo(item, loc, True), PB.IBDynamicInfo.GetIBDynamicInfo(item, loc & "X"), PB.IBDynamicInfo.GetIBDynamicInfo(item, loc)}
        ' The expected 12, 0, 12 show that a read for loc & "X" gives zero and leaves the cached
        ' 12 for the real location in place.
        Assert.Equal({12D, 0D, 12D}, dyn.Select(Function(d) d.Physical))
    End Sub

    <Fact>
    Public Sub HeldMovementPostedFromTheSameObjectReachesTheMovementFile()
        TestSession.LogIn()
        Dim mtype = Key("R"), loc = Key("L"), item = Key("I"), ref = Key("REF")
        StockSetup(mtype, loc, item)
        Dim m = NewReceipt(mtype, ref, item, loc, "4")
        ' The movement is held first, and its quantity is then changed to 5 on the same object.
        ' Posting must write 5, not the held 4, and only one line may result.
        m.Hold()
        m.Mlines(0).Quantity = "5"
        m.Post()
        Assert.Equal(5D, CDec(PI.IAList.GetIAListByMvmntRef(ref).Single().Quantity))
    End Sub

    <Fact>
    Public Sub PhysicalCountHeaderIsSavedAndFetched()
        TestSession.LogIn()
        Dim adj = "ADJPC", code = "PCT1"
        ' The adjustment type must exist before the count definition names it as both AdjR and
        ' AdjI.
        Dim md = PI.MD.NewMD(adj)
        md.Descriptn = "Count adjustment"
        md.Save()
        Dim pcd = PI.PCD.NewPCD(code)
        pcd.Descriptn = "Shelf count"
        pcd.AdjR = adj
        pcd.AdjI = adj
        pcd.PcTemplate = "PC"
        pcd.Save()
        Assert.Equal(adj, PI.PCDInfoList.GetPCDInfo(code).AdjR)
        Dim h = PI.PCH.NewPCH(code)
        h.Notes = "Aisle 3"
        ' Save returns the stored header, whose PcNo is used to fetch it again.
        Dim saved = h.Save()
        Assert.Equal("Aisle 3", PI.PCH.GetPCH(saved.PcNo).Notes)
    End Sub

    <Fact>
    Public Sub SplitOfAnIssueLineKeepsTheSignOfItsAmounts()
        TestSession.LogIn()
        Dim mtype = Key("I"), loc = Key("L"), item = Key("I"), ref = Key("REF")
        StockSetup(mtype, loc, item)
        Dim md = PI.MD.GetMD(mtype)
        ' The type is turned into an issue type, with Cost1Ctrl "Y", before the line is posted.
        md.Rit = "I"
        md.Cost1Ctrl = "Y"
        md.Save()
        Dim m = NewReceipt(mtype, ref, item, loc, "10")
        m.Mlines(0).Cost = 2
        m.Post()
        Dim line = PI.IAList.GetIAListByMvmntRef(ref).Single()
        ' Ten units at cost 2 post as -20. Split(3) gives the new part -6 (3 × -2) and leaves -14
        ' (7 × -2) on the line, so both keep the negative sign.
        Dim part = line.Split(3)
        Assert.Equal({-6D, -14D}, {part.TxnAmount, line.TxnAmount})
    End Sub

    <Fact>
    Public Sub MovementOfAClosedItemIsRefused()
        TestSession.LogIn()
        Dim mtype = Key("R"), loc = Key("L"), item = Key("I"), ref = Key("REF")
        StockSetup(mtype, loc, item)
        ' SOP_EXT_DESC 'C' marks the item closed, and the cache is cleared so that validation sees
        ' the change.
        TestDb.Run(String.Format("UPDATE SSRFITM SET SOP_EXT_DESC = 'C' WHERE ITEM_CODE = '{0}'", item))
        PB.IRInfoList.InvalidateCache()
        Dim m = NewReceipt(mtype, ref, item, loc, "5")
        ' The movement is already invalid before posting; the post must then throw, and no line
        ' may exist for the reference.
        Assert.False(m.IsValid)
        Assert.Throws(Of Csla.Validation.ValidationException)(Function() m.Post())
        Assert.Equal(0, PI.IAList.GetIAListByMvmntRef(ref).Count)
    End Sub

    <Fact>
    Public Sub PurchaseRequisitionIsImportedWithItsLine()
        TestSession.LogIn()
        Dim prNo = Key("PR")
        Dim hdr As New DataTable, det As New DataTable
        ' Both tables carry PrNo, which ties the detail row to its header.
        For Each c In {"PrNo", "DateRequest", "RequestedBy"} : hdr.Columns.Add(c) : Next
        For Each c In {"PrNo", "ItemDesc", "Quantity"} : det.Columns.Add(c) : Next
        hdr.Rows.Add(prNo, "2025-01-15", "Anna")
        det.Rows.Add(prNo, "Copy paper", "3")
        ' PostRevision returns the ids of the requisitions it posted, here just prNo.
        Dim ids = PO.PRH.ImportFromDataTable(hdr, det).PostRevision()
        Assert.Equal({prNo}, ids.ToArray)
        Dim pr = PO.PRH.GetPRH(prNo)
        Assert.Equal("Anna", pr.RequestedBy)
        ' DateRequest is parsed through SmartDate so that it compares as a Date.
        Assert.Equal(New Date(2025, 1, 15), New Helper.SmartDate(pr.DateRequest).Date)
        Dim lines = PO.PRDInfoList.GetPRDInfoListByPrNo(prNo)
        Assert.Equal(1, lines.Count)
        Assert.Equal("Copy paper", lines(0).ItemDesc)
        Assert.Equal(3D, CDec(lines(0).Quantity))
    End Sub

    <Fact>
    Public Sub NewRequisitionLineRecalculatesItsAmountsAndRate()
        TestSession.LogIn()
        RoundTrip(Of LA.CN)("PRQ", "ConvName=Requisition currency", "UseDaily=True")
        ' The daily rate row for PRQ uses operator * with rate 1.5, which the line below applies.
        RoundTrip(Of LA.DC)("PRQ:20250115::", "Operator=*", "Rate=1.5")
        Dim line = PO.PRD.NewPRD(0)
        line.ConvCode = "PRQ"
        line.UnitPrice = "25"
        line.Quantity = "4"
        ' 4 × 25 gives the transaction amount 100, and 100 × 1.5 gives the amount 150.
        Assert.Equal({100D, 150D}, {CDec(line.TxnAmount), CDec(line.Amount)})
        ' Setting the amount to 120 makes the line work the rate out instead: 120 / 100 = 1.2.
        line.Amount = "120"
        Assert.Equal(1.2D, line.ConvRate)
    End Sub

    <Fact>
    Public Sub BudgetLineIsSavedAndFetched()
        TestSession.LogIn()
        Dim wbsId = Key("W"), code = Key("BC")
        Dim wbi = PCM.WBI.NewWBI(wbsId)
        wbi.WbsCode = code
        wbi.WbsName = "Site works"
        wbi.IsBdgItem = True
        wbi.Save()
        ' The value is created under the WBS id saved above with IsBdgItem True; the BudgetCode
        ' read back must be that item's WbsCode.
        Dim biv = PCM.BIV.NewBudgetItemValue(wbsId)
        biv.ReferenceNo = "B-" & code
        biv.Descriptn = "Initial budget"
        biv.Period = "001/2025"
        biv.EffectiveDate = "2025-01-15"
        biv.Amount = "1500"
        Dim saved = biv.Save()
        Dim back = PCM.BIV.GetBIV(CStr(saved.Id))
        Assert.Equal(wbsId, back.WbsId)
        Assert.Equal(code, back.BudgetCode)
        Assert.Equal("Initial budget", back.Descriptn)
        Assert.Equal(1500D, CDec(back.Amount))
        ' The period saved as "001/2025" must convert back through SmartPeriod to 2025001.
        Assert.Equal(2025001, New Helper.SmartPeriod(back.Period).toSunPeriod)
    End Sub

    <Fact>
    Public Sub StoredForecastLineIsFetchedById()
        TestSession.LogIn()
        ' The row is inserted directly under the current site with id 9001, and fetching "9001"
        ' must find it.
        TestDb.Run(String.Format("INSERT INTO velvatix_WBI_FORECAST (DTB, SITE, ID, REC_TYPE, WBS_ID, REFERENCE_NO) VALUES ('DEM', '{0}', 9001, 'E', '', 'F-9001')", Helper.Context.velvatixContext.MySite))
        Assert.Equal("F-9001", PCM.FCV.GetFCV("9001").ReferenceNo)
    End Sub

    <Fact>
    Public Sub NewForecastLineIsSavedUnderTheCurrentEntityAndSite()
        TestSession.LogIn()
        Dim wbsId = Key("W"), code = Key("FC")
        Dim wbi = PCM.WBI.NewWBI(wbsId)
        wbi.WbsCode = code
        wbi.WbsName = "Forecast works"
        wbi.IsBdgItem = True
        wbi.Save()
        Dim fcv = PCM.FCV.NewForecastValue(wbsId)
        fcv.ReferenceNo = "F-" & code
        fcv.Descriptn = "Forecast"
        fcv.Period = "001/2025"
        fcv.EffectiveDate = "2025-01-15"
        fcv.Amount = "700"
        Dim saved = fcv.Save()
        ' The id returned by Save, as text, fetches the line back.
        Dim back = PCM.FCV.GetFCV(CStr(saved.Id))
        Assert.Equal("F-" & code, back.ReferenceNo)
        Assert.Equal(700D, CDec(back.Amount))
    End Sub

    <Fact>
    Public Sub PaymentTermsLineWithoutRoundingDatesIsSavedAndReadBack()
        TestSession.LogIn()
        Dim code = Key("MS")
        Dim h = PCM.MSH.NewMSH(code)
        h.Description = "Half now"
        h.Save()
        ' The terms line's key joins the header code and 1 with a colon.
        Dim t = RoundTrip(Of PCM.MST)(code & ":1", "Percentage=50")
        Assert.Equal(50D, CDec(t.Percentage))
        ' With none set, the fixed due date and all four rounding dates must read back as empty
        ' strings.
        Assert.Equal({"", "", "", "", ""}, {t.FixedDueDate, t.RoundingDate1, t.RoundingDate2, t.RoundingDate3, t.RoundingDate4})
    End Sub

    <Fact>
    Public Sub ItemListBuiltByQueryAfterACompanySwitchDoesNotKeepTheOldCompanysCache()
        ' Builds a query over the IR fields plus LONG_DESCRIPTN as the constant expression '',
        ' then loads the item list from it while IRX is current.
        AssertCompanySwitchDropsTheOldItems(Sub()
                                                Dim q = SQLBuilder.QD.NewQD(Key("IRQ"))
                                                q.AnalQ0 = "IR"
                                                q.AddSelectedField("IR\*")
                                                q.AddSelectedField(New SQLBuilder.Field(String.Empty, "LONG_DESCRIPTN") With {.Expression = "''"})
                                                PB.IRInfoList.GetIRInfoListByQD(q)
                                            End Sub)
    End Sub

    <Fact>
    Public Sub ItemListReloadedAfterACompanySwitchDoesNotKeepTheOldCompanysCodes()
        AssertCompanySwitchDropsTheOldItems(Sub() PB.IRInfoList.GetIRInfoList())
    End Sub

    <Fact>
    Public Sub ItemsWithMovementAfterACompanySwitchAreReadFromTheNewCompanysMovementTable()
        TestSession.LogIn()
        Dim item = Key("I")
        ' The movement tables are created only if missing, one for each company suffix.
        TestDb.Run("IF OBJECT_ID('SMMFMOVDEM') IS NULL CREATE TABLE SMMFMOVDEM (ITEM_CODE nvarchar(15))")
        TestDb.Run("IF OBJECT_ID('SMMFMOVIRX') IS NULL CREATE TABLE SMMFMOVIRX (ITEM_CODE nvarchar(15))")
        TestDb.Run(String.Format("INSERT INTO SSRFITM (SUN_DB, ITEM_CODE, DESCRIPTN, UNIT_STOCK, UNIT_SALE) VALUES ('IRX', '{0}', 'Bolt', 'EA', 'EA');INSERT INTO SMMFMOVIRX (ITEM_CODE) VALUES ('{0}')", item))
        PB.IRInfoList.InvalidateCache()
        ' The list is loaded once while DEM is current, so its cache holds DEM items before the
        ' switch.
        PB.IRInfoList.GetIRInfoList()
        Csla.ApplicationContext.ClientContext("DTB") = "IRX"
        Try
            ' Only the item that has a row in SMMFMOVIRX may come back.
            Assert.Equal({item}, PB.IRInfoList.GetIRWithMov().Select(Function(i) i.ItemCode))
        Finally
            ' The company is set back to DEM and the cache cleared in Finally, so later tests read
            ' DEM items.
            Csla.ApplicationContext.ClientContext("DTB") = "DEM"
            PB.IRInfoList.InvalidateCache()
        End Try
    End Sub

    ' An item of DEM is found; after switching to company IRX and reloading the list, it is not.
    Private Shared Sub AssertCompanySwitchDropsTheOldItems(reload As Action)
        TestSession.LogIn()
        Dim item = Key("I")
        TestDb.Run(String.Format("INSERT INTO SSRFITM (SUN_DB, ITEM_CODE, DESCRIPTN, UNIT_STOCK, UNIT_SALE) VALUES ('DEM', '{0}', 'Bolt', 'EA', 'EA')", item))
        PB.IRInfoList.InvalidateCache()
        ' Before the switch, the item inserted for DEM must be found.
        Assert.True(PB.IRInfoList.ContainsCode(item))
        Csla.ApplicationContext.ClientContext("DTB") = "IRX"
        Try
            ' reload runs the list load under test while DTB points at IRX; afterwards the DEM
            ' item must be gone.
            reload()
            Assert.False(PB.IRInfoList.ContainsCode(item))
        Finally
            Csla.ApplicationContext.ClientContext("DTB") = "DEM"
            PB.IRInfoList.InvalidateCache()
        End Try
    End Sub

    <Fact>
    Public Sub ExportedMovementImportsBackWithItsDate()
        TestSession.LogIn()
        Dim mtype = Key("R"), loc = Key("L"), item = Key("I"), ref = Key("REF")
        StockSetup(mtype, loc, item)
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "velvatix-mov-" & Guid.NewGuid.ToString("N") & ".xml")
        ' The unposted receipt is exported to XML and imported back as a new object, and the file
        ' is deleted right after reading.
        NewReceipt(mtype, ref, item, loc, "3").Export(file)
        Dim back = PI.M.Import(file)
        IO.File.Delete(file)
        ' Comparing DBValue checks that the line date survives the round trip through the file
        ' unchanged.
        Assert.Equal(New Helper.SmartDate("2025-01-15").DBValue, back.Mlines(0).SDate().DBValue)
    End Sub

    <Fact>
    Public Sub InvalidValueFormulaOfAMovementLineIsReportedNotTakenAsZero()
        TestSession.LogIn()
        Dim line = PI.M.NewM().Mlines.AddNew()
        ' "2*3" must give 6, while the malformed "2*(" must throw rather than come out as 0.
        Assert.Equal(6D, PI.ICContext.getValue("2*3", line))
        Assert.ThrowsAny(Of Exception)(Function() PI.ICContext.getValue("2*(", line))
    End Sub
End Class
