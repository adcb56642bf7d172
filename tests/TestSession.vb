Imports velvatix.BO

''' <summary>
''' What a successful login in the add-in leaves (DoLogin after the licence check, then
''' ConnectToDefaultDatabase): the DEMO user's principal in the client context, its login event, and
''' the seed entity DEM opened. Tests of the jobs begin behind the licence check from here.
''' </summary>
Public Module TestSession
    Private ReadOnly _granted As New List(Of String)

    Public Function LogIn() As String
        TestDb.EnsureStarted()
        If _granted.Count > 0 Then
            TestDb.Run(String.Join(";", _granted.Select(Function(p) "DELETE FROM SSINSTAL WHERE INS_TB = 'POP' AND INS_KEY = 'ADMIN" & p & "'")))
            _granted.Clear()
            PermissionsChanged()
        End If
        velvatix.UsrMan.velvatixPrincipal.Login("DEMO", "demo")
        Csla.ApplicationContext.ClientContext("_Principal_") = Csla.ApplicationContext.User
        Csla.ApplicationContext.ClientContext("_HostedInExcel_") = True
        PS.UTR.WriteLoginEvent(Csla.ApplicationContext.User.Identity.Name)
        Return CD.ChangeDB("DEM", False)
    End Function

    ''' <summary>Grants the logged-in user's role (ADMIN) a permission (its POP row) for the test: the next LogIn takes it back.</summary>
    Public Sub Grant(permission As String)
        If velvatix.Helper.SQLCommander.GetScalarInteger("SELECT COUNT(*) FROM SSINSTAL WHERE INS_TB = 'POP' AND INS_KEY = 'ADMIN" & permission & "'") = 0 Then
            TestDb.Run("INSERT INTO SSINSTAL (INS_TB, INS_KEY, SUN_DATA) VALUES ('POP', 'ADMIN" & permission & "', '')")
            _granted.Add(permission)
        End If
        PermissionsChanged()
    End Sub

    Private Sub PermissionsChanged()
        velvatix.UsrMan.OPInfoList.InvalidateCache()
        velvatix.UsrMan.Permission.InvalidateCache()
    End Sub
End Module
