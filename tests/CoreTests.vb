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
        ' Order-free: the install trace is empty when an earlier test opened the entity first.
        Assert.Equal(1, velvatix.Helper.SQLCommander.GetScalarInteger("SELECT OBJECTPROPERTY(object_id('SALFLDGDEM'), 'IsUserTable')", ""))
        Assert.Equal("DEMO", velvatixContext.CurrentUserCode)
    End Sub
End Class
