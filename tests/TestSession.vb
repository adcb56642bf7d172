Imports velvatix.BO

''' <summary>
''' What a successful login in the add-in leaves (DoLogin after the licence check, then
''' ConnectToDefaultDatabase): the DEMO user's principal in the client context, its login event, and
''' the seed entity DEM opened. Tests of the jobs begin behind the licence check from here.
''' </summary>
Public Module TestSession
    Public Function LogIn() As String
        TestDb.EnsureStarted()
        velvatix.UsrMan.velvatixPrincipal.Login("DEMO", "demo")
        Csla.ApplicationContext.ClientContext("_Principal_") = Csla.ApplicationContext.User
        Csla.ApplicationContext.ClientContext("_HostedInExcel_") = True
        PS.UTR.WriteLoginEvent(Csla.ApplicationContext.User.Identity.Name)
        Return CD.ChangeDB("DEM", False)
    End Function
End Module
