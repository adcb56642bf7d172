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
        Assert.True(DBO.TableExists("SALFLDGDEM"))
    End Sub
End Class
