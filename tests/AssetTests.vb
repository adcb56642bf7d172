Imports velvatix.BO
Imports velvatix.Helper
Imports Xunit

''' <summary>
''' Round-trip tests of the real estate (RE), maintenance (EAM) and fixed asset (FA) business
''' objects against the test database. Each test logs in first and uses keys of its own, such as
''' T2C01 or T3PR04, so the rows it writes and queries do not overlap with another test's.
''' </summary>
Public Class AssetTests
    <Fact>
    Public Sub ContractIsSavedAndFetched()
        TestSession.LogIn()
        Dim ctr = RE.CTR.NewCTR("T2C01")
        ctr.Title = "Lease of unit 4"
        ctr.Notes = "two years"
        ' Amount is set as text and read back through CDec, so the check compares the decimal 1200
        ' rather than the string.
        ctr.Amount = "1200"
        ctr.Save()
        Dim back = RE.CTR.GetCTR("T2C01")
        Assert.Equal("Lease of unit 4", back.Title)
        Assert.Equal("two years", back.Notes)
        Assert.Equal(1200D, CDec(back.Amount))
        ' The info list is a second read path, so the title must show up there as well as through
        ' GetCTR.
        Assert.Equal("Lease of unit 4", RE.CTRInfoList.GetCTRInfo("T2C01").Title)
    End Sub

    <Fact>
    Public Sub WorkOrderWithATaskIsSavedAndReadBack()
        TestSession.LogIn()
        Dim wo = EAM.WO.NewWO("T2WO01")
        wo.Descriptn = "Replace pump seal"
        ' The task is created through the order's Tasks collection and saved with the order. That
        ' is why back.Tasks(0).WoNum is T2WO01 even though it is never set on the task.
        Dim task = wo.Tasks.AddNew()
        task.Descriptn = "Drain the line"
        task.OutLabCost = "40"
        task.WoExtDesc1 = "Seal kit ordered"
        ' Save returns the saved object, and wo is reassigned to it.
        wo = wo.Save()
        Dim back = EAM.WO.GetWO("T2WO01")
        Assert.Equal("Replace pump seal", back.Descriptn)
        Assert.Equal(1, back.Tasks.Count)
        Assert.Equal("Drain the line", back.Tasks(0).Descriptn)
        Assert.Equal("T2WO01", back.Tasks(0).WoNum)
        ' The cost of 40 was set on the task, but this assertion reads OutLabCost from the order
        ' itself.
        Assert.Equal(40D, CDec(back.OutLabCost))
        ' This second save changes only the description. The following assertion checks that
        ' WoExtDesc1, set only before the first save, is still stored.
        back.Tasks(0).Descriptn = "Drain and flush the line"
        back.Save()
        Assert.Equal("Seal kit ordered", EAM.WO.GetWO("T2WO01").Tasks(0).WoExtDesc1)
    End Sub

    <Fact>
    Public Sub TakenNumbersAreRefused()
        TestSession.LogIn()
        Dim ctr = RE.CTR.NewCTR("T2C02")
        ctr.Title = "Office lease"
        ctr.Save()
        ' A taken number is refused when NewCTR is called, before any save, by throwing
        ' SecurityException. The same holds for NewWO and for CloneRTP onto the type's own code.
        Assert.Throws(Of Security.SecurityException)(Function() RE.CTR.NewCTR("T2C02"))
        Dim wo = EAM.WO.NewWO("T2WO02")
        wo.Descriptn = "Inspect boiler"
        wo.Save()
        Assert.Throws(Of Security.SecurityException)(Function() EAM.WO.NewWO("T2WO02"))
        Dim rtp = RE.RTP.NewRTP("T2RT1")
        rtp.Descriptn = "Bedroom"
        rtp = rtp.Save()
        Assert.Throws(Of Security.SecurityException)(Function() rtp.CloneRTP("T2RT1"))
    End Sub

    <Fact>
    Public Sub MaintenanceReferenceDataIsCreatedOnItsScreensSavedAndReadBack()
        TestSession.LogIn()
        ' Each key and "Property=value" pair is passed as text, and the assertions read the
        ' properties from the objects returned. The JPM key is one string of three colon-separated
        ' parts.
        Dim equ = RoundTrip(Of EAM.EQU)("T2EQ1", "Descriptn=Boiler pump", "SerialNumber=BP-9")
        Dim tool = RoundTrip(Of EAM.TOOL)("T2TL1", "ToolName=Torque wrench", "ToolRate=12.5")
        Dim jpm = RoundTrip(Of EAM.JPM)("T2JP1:10:T2IT1", "JmDesc1=Seal kit", "Quantity=2")
        Dim bom = RoundTrip(Of EAM.BOM)("T2BOM1", "Descriptn=Pump spares", "Status=ACTIVE")
        Assert.Equal({"Boiler pump", "BP-9", "Torque wrench", "Seal kit", "Pump spares", "ACTIVE"}, {equ.Descriptn, equ.SerialNumber, tool.ToolName, jpm.JmDesc1, bom.Descriptn, bom.Status})
        ' ToolRate and Quantity come back as text and are compared as decimals, 12.5 and 2.
        Assert.Equal({12.5D, 2D}, {CDec(tool.ToolRate), CDec(jpm.Quantity)})
        Assert.Equal("Pump overhaul", RoundTrip(Of EAM.JOP)("T2JOB1", "Descriptn=Pump overhaul").Descriptn)
    End Sub

    ''' <summary>A report's PayPlan user table: the contract's amount split by its payment terms into receivable journal lines.</summary>
    <Fact>
    Public Sub PaymentPlanOfAContractListsItsInstalments()
        TestSession.LogIn()
        Dim ptd = RE.PTD.NewPTD("T2PT7")
        ptd.Description = "Two payments"
        ptd.Save()
        ' Each entry is "instalment:percentage:quantity". With TimeUnit "M", "01:60:0" is 60% with
        ' quantity 0 and "02:40:3" is 40% with quantity 3.
        For Each i In {"01:60:0", "02:40:3"}
            Dim p = i.Split(":"c), pti = RE.PTI.NewPTI("T2PT7", p(0))
            pti.Percentage = p(1)
            pti.TimeUnit = "M"
            pti.Quantity = p(2)
            pti.Save()
        Next
        Dim ctr = RE.CTR.NewCTR("T2C07")
        ctr.Title = "Lease of unit 7"
        ctr.Amount = "1000"
        ctr.PaymtTerms = "T2PT7"
        ctr.StartDate = "20250115"
        ctr.Save()
        ' For an amount of 1000 starting 20250115, the plan has 600 due on 20250115 and 400 due on
        ' 20250415, three months later.
        Dim plan = RE.CTRInfoList.CreatePaymentPlan({"T2C07"})
        ' Treference is the terms code and the instalment number joined by an underscore, for
        ' example T2PT7_01. The {1:0.##} format prints 600 rather than 600.00, and dates are
        ' compared as SmartDate text.
        Assert.Equal({"T2PT7_01 600 " & New SmartDate("20250115").Text, "T2PT7_02 400 " & New SmartDate("20250415").Text},
                     plan.Rows.Cast(Of DataRow).Select(Function(r) String.Format("{0} {1:0.##} {2}", r("Treference"), r("SAmount"), r("DueDate"))))
        ' Every plan row names the contract it came from.
        Assert.Equal({"T2C07", "T2C07"}, plan.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ContractId"))))
    End Sub

    <Fact>
    Public Sub PropertySavedTwiceKeepsItsStatusAndOneRowPerFeature()
        TestSession.LogIn()
        Dim pro = RE.PRO.NewPRO("T2PR01")
        pro.Caption = "Flat 2"
        pro.Status = "LISTED"
        pro.Dag = "A1"
        pro.Features.AddNew().FeatureId = "POOL"
        ' The object returned by the first save must still carry the LISTED status that was set
        ' before saving.
        pro = pro.Save()
        Assert.Equal("LISTED", pro.Status)
        ' The only feature changes from POOL to GYM. The re-read must then hold just GYM, not POOL
        ' as well.
        pro.Features(0).FeatureId = "GYM"
        pro.Save()
        Dim back = RE.PRO.GetPRO("T2PR01")
        Assert.Equal({"LISTED", "A1"}, {back.Status, back.Dag})
        Assert.Equal({"GYM"}, back.Features.Select(Function(f) f.FeatureId))
    End Sub

    <Fact>
    Public Sub FeatureAddedToAPropertyTakesItsPropertyIdAndNoFeatureId()
        TestSession.LogIn()
        Dim ft = RE.PRO.NewPRO("T3PR01").Features.AddNew()
        ' A feature from AddNew takes its property's id and starts with an empty feature id.
        Assert.Equal({"T3PR01", ""}, {ft.PropertyId, ft.FeatureId})
    End Sub

    <Fact>
    Public Sub ImagesSavedAtTheSameTimeTakeDifferentIds()
        TestSession.LogIn()
        ' The table is created only when it is missing, so this step does nothing where it already
        ' exists.
        TestDb.Run("IF OBJECT_ID('velvatix_DAOG') IS NULL CREATE TABLE velvatix_DAOG (DAG nvarchar(20), OG nvarchar(20))")
        Dim pro = RE.PRO.NewPRO("T3PR02")
        pro.Caption = "Flat 3"
        pro.Save()
        ' Eight images of the same property are saved concurrently. Counting 8 rows shows that no
        ' save overwrote another's row.
        SaveEightAtOnce(Function(i)
                            Dim img = RE.PRI.NewPRI()
                            img.PropertyId = "T3PR02"
                            img.Notes = "view " & i
                            Return Sub() img.Save()
                        End Function)
        Assert.Equal(8, SQLCommander.GetScalarInteger("SELECT COUNT(*) FROM velvatix_REM_PROPERTY_IMAGES WHERE PROPERTY_ID='T3PR02'", ""))
    End Sub

    <Fact>
    Public Sub EditedRoomsAndEventsOfAPropertyKeepTheirRows()
        TestSession.LogIn()
        Dim pro = RE.PRO.NewPRO("T3PR03")
        pro.Caption = "Flat 4"
        pro.Rooms.AddNew().Comments = "north"
        pro.Events.AddNew().Subject = "viewing"
        pro.Save()
        ' A room keyed by another runtime's string hash.
        TestDb.Run("UPDATE velvatix_REM_PROPERTY_ROOMS SET AUTO_ID = 7 WHERE PROPERTY_ID = 'T3PR03'")
        Dim back = RE.PRO.GetPRO("T3PR03")
        back.Rooms(0).Comments = "south"
        ' The event number is edited and saved. The events query expects exactly one row, holding
        ' 2, so the edit updated the row instead of adding one.
        back.Events(0).EventNo = 2
        back.Save()
        Dim rooms = SQLCommander.Extract("SELECT AUTO_ID, COMMENTS FROM velvatix_REM_PROPERTY_ROOMS WHERE PROPERTY_ID = 'T3PR03'", "", 0).Rows.Cast(Of DataRow)
        ' AUTO_ID is still 7, so the edited room was updated under its stored key and not
        ' re-keyed.
        Assert.Equal({"7 south"}, rooms.Select(Function(r) r(0) & " " & CStr(r(1)).Trim))
        Dim events = SQLCommander.Extract("SELECT EVENT_NO FROM velvatix_REM_PROPERTY_EVENT WHERE PROPERTY_ID = 'T3PR03'", "", 0).Rows.Cast(Of DataRow)
        Assert.Equal({2}, events.Select(Function(r) CInt(r(0))))
    End Sub

    <Fact>
    Public Sub NewRoomDoesNotOverwriteAStoredRoomHoldingTheSameHash()
        TestSession.LogIn()
        ' Room 9 of T3PR05, stored by a runtime whose string hash of "T3PR05.9" is this one's of "T3PR04.1".
        TestDb.Run(String.Format("INSERT INTO velvatix_REM_PROPERTY_ROOMS (DTB, SITE, AUTO_ID, PROPERTY_ID, ROOM_NO, COMMENTS) VALUES ('{0}', '{1}', {2}, 'T3PR05', 9, 'attic')",
                                 Context.velvatixContext.CurrentBECode, Context.velvatixContext.MySite, "T3PR04.1".GetHashCode))
        ' The new room of T3PR04 is its first. The expected result keeps both the new hall and the
        ' stored attic of T3PR05.
        Dim pro = RE.PRO.NewPRO("T3PR04")
        pro.Caption = "Flat 5"
        pro.Rooms.AddNew().Comments = "hall"
        pro.Save()
        Dim rooms = SQLCommander.Extract("SELECT PROPERTY_ID, ROOM_NO, COMMENTS FROM velvatix_REM_PROPERTY_ROOMS WHERE PROPERTY_ID IN ('T3PR04', 'T3PR05') ORDER BY PROPERTY_ID", "", 0).Rows.Cast(Of DataRow)
        ' Ordering by PROPERTY_ID puts T3PR04 before T3PR05.
        Assert.Equal({"T3PR04 1 hall", "T3PR05 9 attic"}, rooms.Select(Function(r) String.Format("{0} {1} {2}", CStr(r(0)).Trim, r(1), CStr(r(2)).Trim)))
    End Sub

    <Fact>
    Public Sub NewFeaturesKeepTheStoredKeyOfTheSameFeatureAndOverwriteNoOtherFeature()
        TestSession.LogIn()
        ' Sauna of T3PR07, stored by a runtime whose string hash of it is this one's of T3PR06's pool,
        ' and the gym of T3PR06, stored by a runtime that hashed it to 11.
        TestDb.Run(String.Format("INSERT INTO velvatix_REM_PROPERTY_FEATURES (DTB, SITE, AUTO_ID, PROPERTY_ID, FEATURE_ID, FEATURE_TYPE, DESCRIPTN) VALUES ('{0}', '{1}', {2}, 'T3PR07', 'SAUNA', '0', ''), ('{0}', '{1}', 11, 'T3PR06', 'GYM', '0', '')",
                                 Context.velvatixContext.CurrentBECode, Context.velvatixContext.MySite, String.Format("{0}.{1}.{2}", "T3PR06", "POOL", RE.FeatureType.Feature).GetHashCode))
        ' The inserted sauna's AUTO_ID is the hash of "T3PR06.POOL." followed by the feature type,
        ' matching the pool added below.
        Dim pro = RE.PRO.NewPRO("T3PR06")
        pro.Caption = "Flat 6"
        pro.Features.AddNew().FeatureId = "POOL"
        pro.Features.AddNew().FeatureId = "GYM"
        pro.Save()
        Dim features = SQLCommander.Extract("SELECT PROPERTY_ID, FEATURE_ID FROM velvatix_REM_PROPERTY_FEATURES WHERE PROPERTY_ID IN ('T3PR06', 'T3PR07') ORDER BY PROPERTY_ID, FEATURE_ID", "", 0).Rows.Cast(Of DataRow)
        ' There is exactly one GYM row for T3PR06, so the new gym reused the stored one. The sauna
        ' of T3PR07 also survives beside the new pool.
        Assert.Equal({"T3PR06 GYM", "T3PR06 POOL", "T3PR07 SAUNA"}, features.Select(Function(r) CStr(r(0)).Trim & " " & CStr(r(1)).Trim))
    End Sub

    <Fact>
    Public Sub ReceivableJournalsSavedAtTheSameTimeTakeDifferentNumbers()
        TestSession.LogIn()
        ' The client row is inserted straight into SSRFADB. The cached client list is then
        ' invalidated so the journals can find T3ARC, and the same is done for journal type T3J
        ' after its save.
        TestDb.Run("INSERT INTO SSRFADB (SUN_DB, ADB_CODE, LOOKUP) VALUES ('DEM', 'T3ARC', 'Client three')")
        LA.CLInfoList.InvalidateCache()
        RE.JD.NewJD("T3J").Save()
        RE.JDInfoList.InvalidateCache()
        ' All eight journals share the reference T3ARJ and differ only in line amount, 1 to 8.
        ' Counting 8 distinct JRNAL_NO values shows each concurrent save took its own number.
        SaveEightAtOnce(Function(i)
                            Dim arj = RE.ARJ.NewARJ("T3J")
                            arj.ClientId = "T3ARC"
                            arj.Treference = "T3ARJ"
                            arj.Period = "2025001"
                            arj.TransDate = "20250115"
                            Dim line = arj.Lines.AddNew()
                            line.AccntCode = "1210"
                            line.D_C = "D"
                            line.Amount = CStr(i)
                            Return Sub() arj.Save()
                        End Function)
        Assert.Equal(8, SQLCommander.GetScalarInteger("SELECT COUNT(DISTINCT JRNAL_NO) FROM velvatix_ARLDGDEM WHERE TREFERENCE = 'T3ARJ'", ""))
    End Sub

    <Fact>
    Public Sub AssetNumberedFromATemplateIsUpdatedWhenSavedAgain()
        TestSession.LogIn()
        TestDb.Accounts("AT1000=Vans", "AT2000=Depreciation")
        Dim art = FA.ART.NewART("ATV")
        ' The asset code is a numbering pattern. The first asset made from this template comes out
        ' as AT00001.
        art.AssetCode = "AT{00000}"
        art.Name = "Vans"
        art.BsAc = "AT1000"
        art.PlAc = "AT2000"
        art.Save()
        FA.ARTInfoList.InvalidateCache()
        Dim a = FA.AR.NewAR(FA.ARTInfoList.GetARTInfo("ATV"))
        a.Name = "Van"
        ' The asset is renamed and saved again. The query expects a single row, AT00001 with "Blue
        ' van", so the second save updated the first row instead of adding another.
        a = a.Save()
        a.Name = "Blue van"
        a.Save()
        Dim rows = SQLCommander.Extract("SELECT ASSET_CODE, NAME FROM SSRFFVR WHERE ASSET_CODE LIKE 'AT%'", "", 0).Rows.Cast(Of DataRow)
        Assert.Equal({"AT00001 Blue van"}, rows.Select(Function(r) CStr(r(0)).Trim & " " & CStr(r(1)).Trim))
    End Sub

    ''' <summary>Prepares eight saves, each on its own thread, and lets them all save at the same moment.</summary>
    Private Shared Sub SaveEightAtOnce(ByVal prepare As Func(Of Integer, System.Action))
        ' A barrier of eight participants makes each task wait in SignalAndWait until all eight
        ' have arrived.
        Dim gate As New Threading.Barrier(8)
        ' LongRunning gives each task its own thread, so all eight can be blocked at the barrier
        ' at once without depending on thread pool growth. WaitAll rethrows any save's exception,
        ' which fails the test.
        Threading.Tasks.Task.WaitAll(Enumerable.Range(1, 8).Select(Function(i) Threading.Tasks.Task.Factory.StartNew(
            Sub()
                ' Preparation runs on the worker before the barrier, so only the save calls are
                ' released together.
                Dim save = prepare(i)
                gate.SignalAndWait()
                save()
            End Sub, Threading.Tasks.TaskCreationOptions.LongRunning)).ToArray())
    End Sub

End Class
