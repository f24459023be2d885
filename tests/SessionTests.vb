Imports ZalvaRen.Wasp

''' <summary>Log on, the desktop and its routes, sign out (J01-J03).</summary>
Public Class SessionTests

    <Fact>
    Public Sub LogonShowsDesktopAndWrongPasswordShowsMessage()
        TestServer.EnsureStarted()
        Dim lClient As New WaspClient(TestServer.BASEURL)
        Dim lStatus As Integer
        Dim lPage As String = lClient.GetPage("/item/display/CI:1", lStatus)
        Assert.Contains("WELTAVEL - Weltavel", lPage)
        Assert.Contains("/item/display/CI:1", lPage)

        Dim lBody As String = Nothing
        Assert.Equal(200, lClient.Logon("admin", "wrong", lBody))
        Assert.Contains("form", lBody)
        Assert.DoesNotContain("$$MSG$$", lBody)

        Assert.Equal(303, lClient.Logon("admin", "admin", lBody))
        lClient.OpenWindow("")
        Assert.NotEqual("", lClient.WindowId)
        Assert.NotEmpty(lClient.FindAll("TabPanel", "type", "TabPanel"))
    End Sub

End Class
