Imports velvatix.BO
Imports velvatix.BO.PS
Imports velvatix.Helper
Imports Xunit

Public Class SessionTests
    Private Shared Function UtrRows(user As String) As Integer
        ' Counts the SSINSTAL rows with INS_TB 'UTR' for the given user key; after LogIn DEMO has
        ' one, and after logout none.
        Return SQLCommander.GetScalarInteger("SELECT COUNT(*) FROM SSINSTAL WHERE INS_TB='UTR' AND INS_KEY='" & user & "'")
    End Function

    ''' <summary>Login, activity and logout events of the user table; with no serial a second user is over the limit.</summary>
    <Fact>
    Public Sub LoginEventsAndTheUserLimit()
        TestSession.LogIn()
        Assert.Equal(1, UtrRows("DEMO"))
        UTR.WriteActivityEvent("DEMO", "ChangeDB")
        Assert.Equal("ChangeDB", UTR.GetUTR("DEMO").CurrentActivity)
        UTR.WriteActivityEvent("DEMO", "Report", "R1", "run")
        Assert.Equal("Report", UTR.GetUTR("DEMO").CurrentActivity)
        Assert.False(UTR.IsOverUserLimit)
        ' A login event for a second user, with no serial, puts the count over the limit. UTR2 is
        ' cleared in Finally so the limit is lifted again.
        UTR.WriteLoginEvent("UTR2")
        Try
            Assert.True(UTR.Exists("UTR2"))
            Assert.True(UTR.IsOverUserLimit)
            ' Changing database while over the limit fails with exactly this message.
            Assert.Equal("Maximum user limit is reached", Assert.Throws(Of Csla.Validation.ValidationException)(Function() CD.ChangeDB("DEM", False)).Message)
        Finally
            UTR.ClearUsers("UTR2")
        End Try
        Assert.False(UTR.IsOverUserLimit)
        UTR.WriteLogOutEvent()
        Assert.Equal(0, UtrRows("DEMO"))
        Assert.False(UTR.Exists("DEMO"))
        ' After logout, any activity event for DEMO is refused with a message containing "already
        ' logout".
        Assert.Contains("already logout", Assert.Throws(Of Csla.Validation.ValidationException)(Sub() UTR.WriteActivityEvent("DEMO", "Report")).Message)
    End Sub
End Class
