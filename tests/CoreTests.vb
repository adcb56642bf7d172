Imports velvatix.BO
Imports velvatix.Helper.Context
Imports Xunit

Public Class CoreTests
    <Fact>
    Public Sub ChangeDBSwitchesToTheSeedEntity()
        TestSession.LogIn()
        Assert.Equal("DEM", velvatixContext.CurrentBECode)
        Assert.Equal("A", velvatixContext.CurrentLDG)
        Assert.Equal("2025001", CStr(Csla.ApplicationContext.ClientContext("CP")))
        Assert.Equal(1, velvatix.Helper.SQLCommander.GetScalarInteger("SELECT COUNT(*) FROM dbo.sysobjects WHERE name='SALFLDGDEM'"))
        Assert.Equal("DEMO", velvatixContext.CurrentUserCode)
    End Sub
End Class
