Imports velvatix.BO
Imports velvatix.Helper
Imports velvatix.UI
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Transfer mappings (TM), tasks (Task), form data (PFD), service work order types (CSM) and
''' dashboard links (Gadget) as their screens (lanletec://X?id, SendCmd) and commands reach them.
''' </summary>
Public Class WorkTests
    Implements IDisposable

    ''' <summary>Closes the part windows a failed test left open.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new instance for each test and disposes it afterwards, so this runs after
        ' every test, passing or failing.
        CloseParts()
    End Sub

    ''' <summary>The screen a command names for the id (SendCmd(shortcut, ID)): what it holds.</summary>
    Private Shared Function Screen(name As String, id As String) As Object
        ' Builds the arguments a command with a name and an id carries, and returns the part's
        ' data, which is the business object the screen would show.
        Return SOUIPartFactory.GetPart(name, New velvatixCmdArgs(name, id)).Data
    End Function

    <Fact>
    Public Sub TransferMappingWithItsLineIsSavedAndShownOnItsScreens()
        TestSession.LogIn()
        ' The database lives for the whole run, and a second NewBO on a saved code throws, so each
        ' test uses codes of its own.
        Dim tmd = TM.TMD.NewBO("WKTMD1")
        tmd.QdId = "WKQ1"
        tmd.Descriptn = "Hours to ledger"
        tmd.PostingLedger = "A"
        tmd.FromPeriod = "2025/1"
        tmd.ToPeriod = "2025/12"
        tmd.Save()
        ' A line key is the mapping code and the line code joined by a colon, so WKTMD1:01 reads
        ' back as TmdCode WKTMD1 and TmlCode 01.
        Dim line = TM.TML.NewBO("WKTMD1:01")
        line.AccntCode = "[ACCNT_CODE]"
        line.Amount = "[AMOUNT]"
        line.Dc = "D"
        line.Save()
        Dim shown = Assert.IsType(Of TM.TMD)(Screen("TMD", "WKTMD1"))
        Assert.Equal({"WKTMD1", "WKQ1", "Hours to ledger", "A", "2025/1", "2025/12"}, {shown.TmdCode, shown.QdId, shown.Descriptn, shown.PostingLedger, shown.FromPeriod, shown.ToPeriod})
        Dim shownLine = Assert.IsType(Of TM.TML)(Screen("TML", "WKTMD1:01"))
        Assert.Equal({"WKTMD1", "01", "[ACCNT_CODE]", "[AMOUNT]", "D"}, {shownLine.TmdCode, shownLine.TmlCode, shownLine.AccntCode, shownLine.Amount, shownLine.Dc})
        ' The mapping's lines come back as one entry, checked as its line code and account joined
        ' by a bar.
        Assert.Equal({"01|[ACCNT_CODE]"}, TM.TMLInfoList.GetTMLInfoListByTmdCode("WKTMD1").Select(Function(i) i.TmlCode & "|" & i.AccntCode))
    End Sub

    <Fact>
    Public Sub TransferMappingLineKeepsItsVoucherNumber()
        TestSession.LogIn()
        Dim line = TM.TML.NewBO("WKTMD4:01")
        line.VchrNum = "[VCHR_NUM]"
        line.Save()
        Assert.Equal("[VCHR_NUM]", TM.TML.GetBO("WKTMD4:01").VchrNum)
    End Sub

    <Fact>
    Public Sub TransferMappingRefusesATakenCodeAReversedPeriodRangeOrAnUnknownLedger()
        TestSession.LogIn()
        Dim tmd = TM.TMD.NewBO("WKTMD2")
        tmd.QdId = "WKQ2"
        tmd.Save()
        ' The code was saved just above, so asking for a new object under it throws a security
        ' exception.
        Assert.Throws(Of Security.SecurityException)(Function() TM.TMD.NewBO("WKTMD2"))
        Dim bad = TM.TMD.NewBO("WKTMD3")
        bad.QdId = "WKQ3"
        bad.FromPeriod = "2025/6"
        bad.ToPeriod = "2025/3"
        ' A range from 2025/6 to 2025/3 runs backwards; moving the end to 2025/9 makes the object
        ' valid again.
        Assert.False(bad.IsValid)
        bad.ToPeriod = "2025/9"
        Assert.True(bad.IsValid)
        bad.SourceLDG = "Q"
        Assert.False(bad.IsValid)
        ' Saving an invalid object throws, and the key check after it shows that nothing reached
        ' the table.
        Assert.Throws(Of Csla.Validation.ValidationException)(Function() bad.Save())
        Assert.False(TM.TMD.KeyDuplicated("WKTMD3"))
    End Sub

    <Fact>
    Public Sub TransferMappingTakesAPostingLedgerOfItsSourceEntity()
        TestSession.LogIn()
        ' Budget ledger E is added to DEM so that the posting ledger can be checked against the
        ' ledgers of the source entity.
        Dim b = LA.BD.NewBD("E")
        b.Descriptn = "Budget E"
        b.Save()
        Try
            Dim tmd = TM.TMD.NewBO("WKTMD5")
            tmd.QdId = "WKQ5"
            tmd.SourceDTB = "DEM"
            tmd.PostingLedger = "E"
            Assert.True(tmd.IsValid)
            tmd.PostingLedger = "Q"
            Assert.False(tmd.IsValid)
        Finally
            ' The budget row is removed straight from its table and the cache is dropped, so later
            ' tests in the run do not see ledger E.
            TestDb.Run("DELETE FROM SSRFMSC WHERE SUN_DB = 'DEM' AND SUN_TB = 'BUD' AND KEY_FIELDS = 'E'")
            LA.BDInfoList.InvalidateCache()
        End Try
    End Sub

    <Fact>
    Public Sub TransferRatioIsSavedAndShownOnItsScreen()
        TestSession.LogIn()
        Dim tmr = TM.TMR.NewBO("WKTMR1")
        tmr.QdId = "WKQR"
        tmr.SourceDTB = "DEM"
        tmr.SourceLDG = "A"
        tmr.Factor = "[HOURS]"
        tmr.RatioFilter = "[DEPT]"
        tmr.AccntCode = "[ACCNT_CODE]"
        tmr.Save()
        Dim shown = Assert.IsType(Of TM.TMR)(Screen("TMR", "WKTMR1"))
        Assert.Equal({"WKTMR1", "WKQR", "DEM", "A", "[HOURS]", "[DEPT]", "[ACCNT_CODE]"}, {shown.TmrCode, shown.QdId, shown.SourceDTB, shown.SourceLDG, shown.Factor, shown.RatioFilter, shown.AccntCode})
        Assert.True(TM.TMR.Exists("WKTMR1"))
    End Sub

    <Fact>
    Public Sub TaskGetsTheNextNumberAndIsReadBackOnItsScreen()
        TestSession.LogIn()
        ' This is the highest task number in DEM before the save, and the new task must take the
        ' next one.
        Dim last = SQLCommander.GetScalarInteger("SELECT MAX(TASK_ID) FROM velvatix_TASK WHERE DTB = 'DEM'", "")
        Dim t = Task.TSK.NewBO("0")
        t.Notes = "Call the supplier WK"
        t.ExecuteBy = "DEMO"
        t.DueDate = "2025-03-31"
        ' Save returns the saved object, which carries the assigned number; with 41 as the last
        ' number, for example, the task gets 42.
        t = t.Save()
        Assert.Equal(last + 1, t.TaskId)
        Dim shown = Assert.IsType(Of Task.TSK)(Screen("TSK", CStr(t.TaskId)))
        Assert.Equal({"Call the supplier WK", "DEMO", "DEMO"}, {shown.Notes, shown.ExecuteBy, shown.CreatedBy})
        Assert.Equal(New Date(2025, 3, 31), New SmartDate(shown.DueDate).Date)
        Assert.False(shown.Done)
    End Sub

    <Fact>
    Public Sub DeleteCommandRemovesOnlyTasksTheUserCreated()
        TestSession.LogIn()
        Const cls = "velvatix.BO.Task.TSK"
        Dim own = Task.TSK.NewTSK().Save().TaskId
        Dim other = Task.TSK.NewTSK().Save().TaskId
        ' The second task's creator is changed in the table and the list cache is dropped, so the
        ' command sees that task as another user's.
        TestDb.Run("UPDATE velvatix_TASK SET CREATED_BY = 'OTHR' WHERE DTB = 'DEM' AND TASK_ID = " & other)
        Task.TSKInfoList.InvalidateCache()
        ' Delete needs this permission on the class; Grant adds it for ADMIN, and the next LogIn
        ' takes it back.
        TestSession.Grant(cls & ".Delete")
        Dim delete = Function(id As Integer) DeleteCmd.Delete(velvatixCmdArgs.NewArgsFromURLLink("lanletec://delete?" & cls & "&TaskId=" & id))
        Assert.Equal("", delete(own))
        Assert.Equal("Cannot delete task, created by other user", delete(other))
        Assert.False(Task.TSK.KeyDuplicated(own))
        Assert.True(Task.TSK.KeyDuplicated(other))
    End Sub

    <Fact>
    Public Sub FormDataGetsItsIdentityNumberAndIsReadBackOnItsScreen()
        TestSession.LogIn()
        ' Made under key 0, the record gets its number from the save, which is read from the
        ' returned object.
        Dim f = PFD.NewBO("0")
        f.PbfCode = "WKFORM"
        f.Reference = "WKREF1"
        f.Descriptn = "Expense claim"
        f.AccntCode = "WK100"
        f.DocValue1 = "250.5"
        f.Data = "WKDATA"
        f = f.Save()
        Assert.True(f.FormDataId > 0)
        Dim shown = Assert.IsType(Of PFD)(Screen("PFD", CStr(f.FormDataId)))
        Assert.Equal({"WKFORM", "WKREF1", "Expense claim", "WK100", "DEMO"}, {shown.PbfCode, shown.Reference, shown.Descriptn, shown.AccntCode, shown.UpdatedBy})
        Assert.Equal(250.5D, CDec(shown.DocValue1))
        Assert.Equal({"WKREF1"}, PFDInfoList.GetPFDInfoListByFormCode("WKFORM").Cast(Of PFDInfo).Select(Function(i) i.Reference))
        f.Descriptn = "Expense claim, amended"
        f.Save()
        Assert.Equal("WKDATA", PFD.GetPFD(f.FormDataId).Data)
    End Sub

    <Fact>
    Public Sub ServiceWorkOrderTypeIsSavedAndShownOnItsScreen()
        TestSession.LogIn()
        Dim wot = CSM.WOT.NewBO("WKSRV")
        wot.Descriptn = "Field service"
        wot.DocTemplate = "WKDOC"
        wot.PartsValue1 = "Price"
        wot.LaborMultiCurrency = True
        wot.Save()
        Dim shown = Assert.IsType(Of CSM.WOT)(Screen("WOT", "WKSRV"))
        Assert.Equal({"WKSRV", "Field service", "WKDOC", "Price"}, {shown.WoType, shown.Descriptn, shown.DocTemplate, shown.PartsValue1})
        Assert.True(shown.LaborMultiCurrency)
        Assert.True(CSM.WOT.Exists("WKSRV"))
    End Sub

    <Fact>
    Public Sub WorkOrderSaveKeepsItsMovementChangesOrSavesNothing()
        TestSession.LogIn()
        ' Key gives codes unique in the run; a clock of 1234 and a count of 3, for example, make
        ' R012343, so the movement type, location, item and order are all new.
        Dim mtype = Key("R"), loc = Key("L"), item = Key("I"), wn = Key("WKWO")
        Dim md = PI.MD.NewMD(mtype)
        md.Descriptn = "Receipt " & mtype
        md.Rit = "R"
        md.Save()
        Dim lo = PB.LO.NewLO(loc)
        lo.Descriptn = "Store " & loc
        lo.Save()
        ' The item is written straight into its table and the item cache is dropped, so the
        ' movement line can find it.
        TestDb.Run(String.Format("INSERT INTO SSRFITM (SUN_DB, ITEM_CODE, DESCRIPTN, UNIT_STOCK, UNIT_SALE) VALUES ('DEM', '{0}', 'Seal', 'EA', 'EA')", item))
        PB.IRInfoList.InvalidateCache()
        Dim wo = EAM.WO.NewWO(wn)
        wo.Descriptn = "Pump"
        wo.Save()
        Dim m = PI.M.NewM()
        m.MvmntType = mtype
        m.Period = "001/2025"
        m.MvmntDate = "2025-01-15"
        m.MvmntRef = Key("WKREF")
        Dim line = m.Mlines.AddNew()
        line.ItemCode = item
        line.Location = loc
        line.Quantity = "4"
        line.WorkOrd = wn
        ' Posting the receipt of 4 links its line to the work order, and the order's WAMs then
        ' holds that line.
        m.Post()
        Dim back = EAM.WO.GetWO(wn)
        back.Descriptn = "Pump seal"
        back.Save()
        back = EAM.WO.GetWO(wn)
        back.WAMs(0).Quantity = "6"
        back.Descriptn = "Pump flange"
        ' Either the whole save goes through, movement included, or it fails and the header stays.
        Dim failed = Record.Exception(Sub() back.Save()) IsNot Nothing
        Dim saved = EAM.WO.GetWO(wn)
        ' Both outcomes are accepted: a failed save must leave Pump seal and 4, a good one Pump
        ' flange and 6; CInt turns the quantity into a whole number before it is compared as text.
        Assert.Equal(If(failed, {"Pump seal", "4"}, {"Pump flange", "6"}), {saved.Descriptn, CStr(CInt(saved.WAMs(0).Quantity))})
        ' The movement list read for the order saves in the entity it was read in.
        Dim moves = PI.IAList.GetIAListByWorkOrd(wn)
        moves(0).Quantity = "7"
        moves.Save()
        ' The quantity is read through a fresh list, so a 7 shows that the list's save reached the
        ' table.
        Assert.Equal(7, CInt(PI.IAList.GetIAListByWorkOrd(wn)(0).Quantity))
    End Sub

    <Fact>
    Public Sub DashboardLinkOpensItsDashboardWithTheLinkParameters()
        ' This test goes through the add-in host, so the link is run by the add-in's own command,
        ' as a workbook would run it.
        Dim host = AddinTests.StartLoggedIn()
        Dim ddb = Gadget.DDB.NewDDB("")
        ddb.Description = "Regional sales WK"
        ddb = ddb.Save()
        Dim link = Gadget.DBL.NewBO("")
        link.Descriptn = "North WK"
        link.LinkText = "WKNORTH"
        link.DdbCode = ddb.DdbPage
        link.P1 = "North"
        link = link.Save()
        ' The saved link gets a five-digit number in place of the blank key.
        Assert.Matches("^[0-9]{5}$", link.DblId)
        ' The link is found by its text WKNORTH, and no message may show while the command runs.
        Assert.Empty(Answering(Sub() LanletecCmd(host, "lanletec://DDB?id=WKNORTH&popup=Y")))
        Using f = Assert.Single(Parts())
            Dim shown = Assert.IsType(Of Gadget.DDB)(f.Part.Data)
            Assert.Equal({ddb.DdbPage, "Regional sales WK", "North"}, {shown.DdbPage, shown.Description, shown.P1})
        End Using
    End Sub

    <Fact>
    Public Sub DashboardLinkRefusesAnUnknownParentOrOneAmongItsChildren()
        TestSession.LogIn()
        Dim top = Gadget.DBL.NewBO("")
        top.Descriptn = "Sales links WK"
        top = top.Save()
        Dim child = Gadget.DBL.NewBO("")
        child.Descriptn = "West WK"
        child.ParentDbl = top.DblId
        child = child.Save()
        Assert.Equal(top.DblId, Gadget.DBL.GetDBL(child.DblId).ParentDbl)
        Dim looped = Gadget.DBL.GetDBL(top.DblId)
        ' Making the top link a child of its own child would form a loop, so it is refused.
        looped.ParentDbl = child.DblId
        Assert.False(looped.IsValid)
        ' A parent number with no link behind it is refused as well; an empty parent makes a top
        ' link, which is valid.
        looped.ParentDbl = "99999"
        Assert.False(looped.IsValid)
        looped.ParentDbl = ""
        Assert.True(looped.IsValid)
    End Sub

    <Fact>
    Public Sub ClosedDashboardLinkIsReadClosedAndNotFoundByItsText()
        TestSession.LogIn()
        Dim link = Gadget.DBL.NewBO("")
        link.Descriptn = "Closed WK"
        link.LinkText = "WKCLOSED"
        link.Close = True
        link = link.Save()
        Assert.True(Gadget.DBLInfoList.GetDBLInfo(link.DblId).Close)
        Assert.False(Gadget.DBLInfoList.HavingLink("WKCLOSED"))
    End Sub

    <Fact>
    Public Sub PlanMaterialLineMadeAsAChildKeepsTheLineNumberItIsGiven()
        TestSession.LogIn()
        ' NewChildWPM is static and not public, so it is called through reflection with line
        ' number 7.
        Dim line = DirectCast(GetType(EAM.WPM).GetMethod("NewChildWPM", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, {"7"}), EAM.WPM)
        Assert.Equal("7", line.LineNo)
    End Sub

    <Fact>
    Public Sub LabourListedWithItsStoreLocationRefusesAnUnknownLocationCode()
        TestSession.LogIn()
        Dim asm = GetType(EAM.LBO).Assembly
        Dim fieldType = asm.GetType("velvatix.BO.BusinessRules.ClassField")
        ' This is the static field list of the schema closed over LBO; swapping it decides which
        ' fields AddBusinessRules sets rules for.
        Dim schema = asm.GetType("velvatix.BO.BusinessRules.ClassSchema`1").MakeGenericType(GetType(EAM.LBO)).GetField("_fieldList")
        Dim listed = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(fieldType)), IList)
        For Each name In {"WorkLoc", "StoreLoc"}
            ' Each field is built from a field element whose id attribute names it; only WorkLoc
            ' and StoreLoc are listed here.
            listed.Add(Activator.CreateInstance(fieldType, New XElement("field", New XAttribute("id", name))))
        Next
        Dim kept = schema.GetValue(Nothing)
        Dim labour = EAM.LBO.BlankLBO()
        Try
            schema.SetValue(Nothing, Activator.CreateInstance(GetType(ObjectModel.ReadOnlyCollection(Of )).MakeGenericType(fieldType), listed))
            ' Rules are added to the object while the two-field list is in place.
            GetType(EAM.LBO).GetMethod("AddBusinessRules", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(labour, Nothing)
        Finally
            ' The real list is put back even if adding the rules fails, so other tests see the
            ' full schema.
            schema.SetValue(Nothing, kept)
        End Try
        labour.StoreLoc = "WKNOSUCH"
        Assert.False(labour.IsValid)
        labour.StoreLoc = ""
        Assert.True(labour.IsValid)
    End Sub
End Class
