Imports ZalvaRen.Wasp

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Log on, the desktop and its routes, sign out (J01-J03).</summary>
Public Class SessionTests

    <Fact>
    Public Sub LogonPageWrongPasswordAndDesktop()
        TestServer.EnsureStarted()
        Dim lStatus As Integer
        Dim lPage As String = New WaspClient(TestServer.BASEURL).GetPage("/item/display/CI:1", lStatus)
        Assert.Contains("WELTAVEL - Weltavel", lPage)
        Assert.Contains("/item/display/CI:1", lPage)
        Assert.Contains("wrong password", TestServer.WrongPasswordPage)

        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("")
        Assert.NotEqual("", lClient.WindowId)
        Assert.NotEmpty(lClient.FindAll("TabPanel", "type", "TabPanel"))
    End Sub

End Class
