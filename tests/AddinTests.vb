Imports System.Windows.Forms
Imports ExcelHost
Imports Xunit

''' <summary>The add-in (004 SoldeLio) started in its host stand-in as Excel starts it.</summary>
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
        Dim text As String = Nothing, until = Now.AddSeconds(30)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   If Now > until Then
                                       For Each f In Application.OpenForms.Cast(Of Form).ToList
                                           f.Close()
                                       Next
                                   End If
                                   Dim d = Application.OpenForms.OfType(Of VELSARIA.ConfirmDialog).FirstOrDefault(Function(x) x.Visible)
                                   If d Is Nothing Then Return
                                   text = d.Controls.Find("Caption", True).Single.Text
                                   DirectCast(d.Controls.Find("OK_Button", True).Single, Button).PerformClick()
                               End Sub
            t.Start()
            host.Start()
        End Using
        message = text
        Return host
    End Function

    <Fact>
    Public Sub HostStartsTheAddinInTheNotLoggedInState()
        Dim message As String = Nothing
        Dim host = StartHost(message)
        Assert.Equal("Serialization Info is empty", message)
        Assert.False(SoldeLio.AddinModule._isAuthenticated)
        Dim ribbon = host.RibbonControls
        Dim available = Function(caption As String) host.IsAvailable(ribbon.Single(Function(c) c.Caption = caption))
        Assert.True(available("Login"))
        Assert.False(available("LogOut"))
        Assert.True(available("About"))
        Assert.False(available("Formula Link"))
        Assert.False(available("Analyse"))
        Assert.False(available("Recalc Sheet"))
    End Sub
End Class
