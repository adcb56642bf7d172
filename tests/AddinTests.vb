Imports System.Windows.Forms
Imports ExcelHost
Imports Xunit

''' <summary>The add-in (SoldeLio) started in its host stand-in as Excel starts it.</summary>
Public Class AddinTests

    ''' <summary>
    ''' Starts the add-in in a new host (with the SQL Server stand-in, as the start script does). The
    ''' user answers the login dialog's message with OK; message receives its text. After 30 s the
    ''' open forms are closed, so a dialog that waits for something else fails the test, not the run.
    ''' </summary>
    Public Shared Function StartHost(ByRef message As String) As Host
        TestDb.EnsureStarted()
        Dim host As New Host()
        host.Load(GetType(SoldeLio.AddinModule).Assembly.Location)
        message = Answering(AddressOf host.Start).LastOrDefault
        Return host
    End Function

    ''' <summary>
    ''' The add-in started in its host, then what a successful login leaves (the login dialog itself
    ''' stays refused by the licence check): the session of TestSession and the module's LoginState.
    ''' </summary>
    Public Shared Function StartLoggedIn() As Host
        Dim message As String = Nothing
        Dim host = StartHost(message)
        TestSession.LogIn()
        host.AddinModule.GetType().GetMethod("LoginState", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(host.AddinModule, Nothing)
        Return host
    End Function

    Private Shared Function Available(host As Host, caption As String) As Boolean
        Return host.IsAvailable(host.RibbonControls.Single(Function(c) c.Caption = caption))
    End Function

    <Fact>
    Public Sub HostStartsTheAddinInTheNotLoggedInState()
        Dim message As String = Nothing
        Dim host = StartHost(message)
        Assert.Equal("Serialization Info is empty", message)
        Assert.False(SoldeLio.AddinModule._isAuthenticated)
        Assert.True(Available(host, "Login"))
        Assert.False(Available(host, "LogOut"))
        Assert.True(Available(host, "About"))
        Assert.False(Available(host, "Formula Link"))
        Assert.False(Available(host, "Analyse"))
        Assert.False(Available(host, "Recalc Sheet"))
    End Sub

    <Fact>
    Public Sub LogOutReturnsToTheNotLoggedInState()
        Dim host = StartLoggedIn()
        Assert.True(Available(host, "LogOut"))
        Assert.True(host.Click("LogOut"))
        Assert.False(SoldeLio.AddinModule._isAuthenticated)
        Assert.False(Csla.ApplicationContext.User.Identity.IsAuthenticated)
        Assert.False(velvatix.BO.PS.UTR.Exists("DEMO"))
        Assert.True(Available(host, "Login"))
        Assert.False(Available(host, "LogOut"))
    End Sub
End Class
