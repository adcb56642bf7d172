Imports velvatix.BO
Imports Xunit

Public Class AssetTests
    <Fact>
    Public Sub ContractIsSavedAndFetched()
        TestSession.LogIn()
        Dim ctr = RE.CTR.NewCTR("T2C01")
        ctr.Title = "Lease of unit 4"
        ctr.Notes = "two years"
        ctr.Amount = "1200"
        ctr.Save()
        Dim back = RE.CTR.GetCTR("T2C01")
        Assert.Equal("Lease of unit 4", back.Title)
        Assert.Equal("two years", back.Notes)
        Assert.Equal(1200D, CDec(back.Amount))
        Assert.Equal("Lease of unit 4", RE.CTRInfoList.GetCTRInfo("T2C01").Title)
    End Sub

    <Fact>
    Public Sub WorkOrderWithATaskIsSavedAndReadBack()
        TestSession.LogIn()
        Dim wo = EAM.WO.NewWO("T2WO01")
        wo.Descriptn = "Replace pump seal"
        Dim task = wo.Tasks.AddNew()
        task.Descriptn = "Drain the line"
        task.OutLabCost = "40"
        wo = wo.Save()
        Dim back = EAM.WO.GetWO("T2WO01")
        Assert.Equal("Replace pump seal", back.Descriptn)
        Assert.Equal(1, back.Tasks.Count)
        Assert.Equal("Drain the line", back.Tasks(0).Descriptn)
        Assert.Equal("T2WO01", back.Tasks(0).WoNum)
        Assert.Equal(40D, CDec(back.OutLabCost))
    End Sub

    <Fact>
    Public Sub TakenNumbersAreRefused()
        TestSession.LogIn()
        Dim ctr = RE.CTR.NewCTR("T2C02")
        ctr.Title = "Office lease"
        ctr.Save()
        Assert.Throws(Of Security.SecurityException)(Function() RE.CTR.NewCTR("T2C02"))
        Dim wo = EAM.WO.NewWO("T2WO02")
        wo.Descriptn = "Inspect boiler"
        wo.Save()
        Assert.Throws(Of Security.SecurityException)(Function() EAM.WO.NewWO("T2WO02"))
    End Sub
End Class
