Imports velvatix.UsrMan
Imports Xunit

Public Class UsrManTests
    ''' <summary>A POD user record: role at 107, status at 300, password hash at 432 (as velvatixIdentity reads them).</summary>
    Private Shared Sub AddUser(user As String, password As String, role As String, status As String)
        ' The record is a 960-character string filled with spaces; the summary's offsets count
        ' from 1, so they become indices 106, 299 and 431 here.
        Dim data = New String(" "c, 960).ToCharArray()
        role.CopyTo(0, data, 106, role.Length)
        status.CopyTo(0, data, 299, status.Length)
        ' The hash covers user and password joined, e.g. SUSP with pw hashes SUSPpw, and only its
        ' first 50 characters fill positions 432 to 481.
        Dim hash = velvatix.Helper.velvatixHash.Hash(user & password).Substring(0, 50)
        hash.CopyTo(0, data, 431, 50)
        ' Deleting first lets a later call write the same user again; the GO line splits the
        ' script into two batches.
        TestDb.Run(String.Format("DELETE FROM SSINSTAL WHERE INS_TB='POD' AND INS_KEY='{0}'" & vbLf & "GO" & vbLf &
                                 "INSERT INTO SSINSTAL (INS_TB, INS_KEY, SUN_DATA) VALUES ('POD', '{0}', '{1}')", user, New String(data)))
    End Sub

    <Fact>
    Public Sub GoodLoginGivesAnAuthenticatedPrincipalWithItsRole()
        TestDb.EnsureStarted()
        Assert.True(velvatixPrincipal.Login("DEMO", "demo"))
        Dim p = Csla.ApplicationContext.User
        Assert.True(p.Identity.IsAuthenticated)
        Assert.Equal("DEMO", p.Identity.Name)
        Assert.True(p.IsInRole("ADMIN"))
        velvatixPrincipal.Logout()
        Assert.False(Csla.ApplicationContext.User.Identity.IsAuthenticated)
    End Sub

    <Fact>
    Public Sub WrongPasswordAndSuspendedUserAreRefused()
        TestDb.EnsureStarted()
        Assert.False(velvatixPrincipal.Login("DEMO", "wrong"))
        Assert.False(Csla.ApplicationContext.User.Identity.IsAuthenticated)
        ' Role and password are right for both users, so the status character alone decides: S is
        ' refused and a blank is let in.
        AddUser("SUSP", "pw", "ADMIN", "S")
        Assert.False(velvatixPrincipal.Login("SUSP", "pw"))
        Assert.False(Csla.ApplicationContext.User.Identity.IsAuthenticated)
        AddUser("OPEN", "pw", "ADMIN", " ")
        Assert.True(velvatixPrincipal.Login("OPEN", "pw"))
        velvatixPrincipal.Logout()
    End Sub

    <Fact>
    Public Sub FixedSuperUserNameAndPasswordAreRefused()
        TestDb.EnsureStarted()
        Assert.False(velvatixPrincipal.Login("VELVATIX", "<SUPERUSER_PASSWORD>"))
        Assert.False(Csla.ApplicationContext.User.Identity.IsAuthenticated)
    End Sub
End Class
