Imports ZalvaRen.Wasp

''' <summary>What a browser user meets first (issue 5): the desktop opens without an error box, and a
''' new non-versionable item is created from the Create route, typed into and saved.</summary>
Public Class BrowserTests

    <Fact>
    Public Sub DesktopOpensAndNewLaptopIsSaved()
        Dim lClient As WaspClient = TestServer.Open("")
        ' Home group menu (first workflow group by position) and the Home queue (identity-only query).
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        Assert.NotEmpty(lClient.FindAll(Nothing, "titleHtml", "Item Explorer"))

        ' The Create menu's Laptop in Office: the form opens (owner, empty date) and saves.
        lClient.OpenWindow("item/create/bkt:2/typ:3")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        Dim strName As String = "browser laptop " & Guid.NewGuid.ToString("N").Substring(0, 8)
        lClient.Send(lClient.Find("Textbox", "maxLength", "100"), EventType.Leave, strName)
        lClient.Click("Save")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        Assert.Single(TestServer.FindItems("FLD:A$CINAME", strName))
    End Sub

End Class
