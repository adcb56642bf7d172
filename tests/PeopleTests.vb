Imports velvatix.BO
Imports velvatix.Helper
Imports Xunit

Public Class PeopleTests
    <Fact>
    Public Sub EmployeeIsSavedAndFetched()
        TestSession.LogIn()
        ' After saving, the direct fetch and the cached info list must both show the values set
        ' here.
        Dim emp = HR.EMP.NewEMP("T2E01")
        emp.FirstName = "Lan"
        emp.LastName = "Tran"
        emp.Email = "lan@example.com"
        emp.Save()
        Dim back = HR.EMP.GetEMP("T2E01")
        Assert.Equal("Tran", back.LastName)
        Assert.Equal("lan@example.com", back.Email)
        Assert.Equal("Lan", HR.EMPInfoList.GetEMPInfo("T2E01").FirstName)
    End Sub

    <Fact>
    Public Sub TimesheetLineGetsItsIdentityNumber()
        TestSession.LogIn()
        ' The employee must exist first, because a timesheet line for an unknown employee is
        ' refused.
        NewEmployee("T2E02")
        Dim line = HR.TSH.NewTSH(0)
        line.EmplCode = "T2E02"
        line.TimesheetNo = "T2TS01"
        line.Qty = "7.5"
        ' NewTSH(0) starts at line number 0. The copy returned by Save must carry a positive
        ' LineNo, which is then used to fetch it.
        line = line.Save()
        Assert.True(line.LineNo > 0)
        Dim back = HR.TSH.GetTSH(line.LineNo)
        Assert.Equal("T2TS01", back.TimesheetNo)
        Assert.Equal("T2E02", back.EmplCode)
    End Sub

    <Fact>
    Public Sub WorkflowTaskIsCreatedAndReadBack()
        TestSession.LogIn()
        NewEmployee("T2E03")
        ' The workflow header is saved first so that the task's WfCode names an existing flow; a
        ' task with an unknown flow code is refused.
        Dim whd = WF.WHD.NewWHD("T2WF")
        whd.Descriptn = "Leave request"
        whd.Save()
        Dim task = WF.WFT.NewWFT(0)
        task.WfCode = "T2WF"
        task.WfStep = "S1"
        task.AssignedTo = "T2E03"
        task.Descriptn = "Approve leave T2"
        task.TaskDate = Today.ToSunDate
        task.TaskStatus = "PENDING"
        ' The returned task carries the TaskId that the fetch below uses.
        task = task.Save()
        Assert.True(task.TaskId > 0)
        Dim back = WF.WFT.GetWFT(task.TaskId)
        Assert.Equal("Approve leave T2", back.Descriptn)
        Assert.Equal("T2E03", back.AssignedTo)
        Assert.Equal("PENDING", back.TaskStatus)
    End Sub

    <Fact>
    Public Sub ApprovedWorkflowTaskCountsAsApproved()
        TestSession.LogIn()
        NewEmployee("T2E06")
        Dim whd = WF.WHD.NewWHD("T2WF6")
        whd.Descriptn = "Purchase request"
        whd.Save()
        Dim task = WF.WFT.NewWFT(0)
        task.WfCode = "T2WF6"
        task.WfStep = "S1"
        task.AssignedTo = "T2E06"
        task.Descriptn = "Approve purchase T2"
        task.TaskDate = Today.ToSunDate
        task.TaskStatus = "PENDING"
        task = task.Save()
        ' Approving with a note must make IsApproved true on the same object, without fetching it
        ' again.
        task.Approve("ok")
        Assert.True(task.IsApproved)
    End Sub

    <Fact>
    Public Sub WorkflowItemsAreExportedByTheirNumberRange()
        TestSession.LogIn()
        ' Template for one raw workflow-item row; {0} fills both the id and the key, so 9 gives
        ' WIT_ID 9 and key K9.
        Dim row = "INSERT INTO velvatix_WF_ITMDEM (WIT_ID, OBJ_TYPE, OBJ_KEY, OBJ_DATA, SUBMIT_BY_EMPL, SUBMIT_DATE, WIT_STATUS, LINK_REF, TASK) VALUES ({0}, 'T2', 'K{0}', '', 'DEMO', 20240101, '', '', '')"
        ' Rows 9 and 10 are deleted before they are inserted, so reruns do not duplicate them; all
        ' three statements go in one batch.
        TestDb.Run("DELETE FROM velvatix_WF_ITMDEM WHERE WIT_ID IN (9, 10);" & String.Format(row, 9) & ";" & String.Format(row, 10))
        WF.WFIInfoList.InvalidateCache()
        ' Exporting the range "9" to "10" must report 2 items, so both ends of the range count.
        Assert.Equal(2, WF.WFIInfoList.TransferOut("9", "10", IO.Path.GetTempFileName()))
    End Sub

    <Fact>
    Public Sub TakenCodesAndUnknownReferencesAreRefused()
        TestSession.LogIn()
        NewEmployee("T2E04")
        ' A taken code is refused when the new employee is created, with a SecurityException
        ' rather than a validation error.
        Assert.Throws(Of Security.SecurityException)(Function() HR.EMP.NewEMP("T2E04"))
        Dim line = HR.TSH.NewTSH(0)
        line.EmplCode = "T2NOBODY"
        line.Qty = "1"
        ' T2NOBODY is never created, so saving a line for it fails validation.
        Assert.Throws(Of Csla.Validation.ValidationException)(Function() line.Save())
        Dim task = WF.WFT.NewWFT(0)
        task.WfCode = "T2NOFLOW"
        task.Descriptn = "x"
        ' T2NOFLOW names no saved workflow header.
        Assert.Throws(Of Csla.Validation.ValidationException)(Function() task.Save())
    End Sub

    <Fact>
    Public Sub PeopleRecordsAreCreatedOnTheirScreensSavedAndReadBack()
        TestSession.LogIn()
        NewEmployee("T2E05")
        Dim cdd = HR.CDD.NewCDD("T2C05")
        cdd.LastName = "Candidate"
        cdd.Save()
        ' Each call also passes a function that reads the record's key from the saved object. The
        ' numbered records start from "0", and CStr turns their numeric key into text.
        Dim elc = RoundTrip(Of HR.ELC)("T2CT05", Function(x) x.CtrNo, "EmplCode=T2E05", "BaseSalary=1500")
        Dim ehr = RoundTrip(Of HR.EHR)("0", Function(x) CStr(x.PageNo), "EmplCode=T2E05", "BloodGroup=O")
        Dim hrq = RoundTrip(Of HR.HRQ)("0", Function(x) x.ReqId, "ReqNo=RQ05", "Qty=2")
        Dim itv = RoundTrip(Of HR.ITV)("0", Function(x) CStr(x.LineNo), "CddCode=T2C05", "IvPlace=Room 5")
        Dim ins = RoundTrip(Of HR.INS)("0", Function(x) CStr(x.LineNo), "EmplCode=T2E05", "InsRegNo=IR05")
        Assert.Equal({"T2E05", "T2E05", "O", "RQ05", "T2C05", "Room 5", "T2E05", "IR05"}, {elc.EmplCode, ehr.EmplCode, ehr.BloodGroup, hrq.ReqNo, itv.CddCode, itv.IvPlace, ins.EmplCode, ins.InsRegNo})
        Assert.Equal({1500D, 2D}, {CDec(elc.BaseSalary), CDec(hrq.Qty)})
        ' The insurance line's number, as text, must be a known code in its info list.
        Assert.True(HR.INSInfoList.ContainsCode(CStr(ins.LineNo)))
    End Sub

    <Fact>
    Public Sub CloningACandidateOntoATakenCodeIsRefusedAndKeepsThatCandidate()
        TestSession.LogIn()
        Dim first = HR.CDD.NewCDD("T2C08")
        first.LastName = "First"
        first.Save()
        Dim second = HR.CDD.NewCDD("T2C09")
        second.LastName = "Second"
        second = second.Save()
        ' Cloning the second candidate onto T2C08 must fail at save with a SecurityException. The
        ' stored T2C08 must keep the last name First.
        Assert.Throws(Of Security.SecurityException)(Function() second.CloneCDD("T2C08").Save())
        Assert.Equal("First", HR.CDD.GetCDD("T2C08").LastName)
    End Sub

    <Fact>
    Public Sub EmployeeOfAnUnreachableAccessGroupIsNotHandedOut()
        TestSession.LogIn()
        ' The access-group table is created only if it is missing, and T2NODAG is given no row in
        ' it.
        TestDb.Run("IF OBJECT_ID('velvatix_DAOG') IS NULL CREATE TABLE velvatix_DAOG (DAG nvarchar(20), OG nvarchar(20))")
        Dim emp = HR.EMP.NewEMP("T2E07")
        emp.LastName = "Hidden"
        emp.DataAccessGroup = "T2NODAG"
        emp.Save()
        HR.EMPInfoList.InvalidateCache()
        ' The info for T2E07 still comes back, but with an empty last name, so the details are
        ' withheld rather than an error raised.
        Assert.Equal("", HR.EMPInfoList.GetEMPInfo("T2E07").LastName)
    End Sub

    ''' <summary>
    ''' Creates the smallest employee the tests need as a reference, with its last name set to its
    ''' code.
    ''' </summary>
    Private Shared Sub NewEmployee(code As String)
        Dim emp = HR.EMP.NewEMP(code)
        emp.LastName = code
        emp.Save()
    End Sub
End Class
