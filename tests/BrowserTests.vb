Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI

''' <summary>What a browser user meets first (issue 5): the desktop opens without an error box, and a
''' new non-versionable item is created from the Create route, typed into and saved.</summary>
Public Class BrowserTests

    <Fact>
    Public Sub DesktopOpensAndNewLaptopIsSaved()
        Dim lClient As WaspClient = TestServer.LoggedOn("admin")
        lClient.OpenWindow("")
        ' Home group menu (first workflow group by position) and the Home queue (identity-only query).
        Assert.Empty(lClient.FindAll("Form", "titleHtml", "Error"))
        Assert.NotEmpty(lClient.FindAll(Nothing, "titleHtml", "Item Explorer"))

        ' The Create menu's Laptop in Office: the form opens (owner, empty date) and saves.
        lClient.OpenWindow("item/create/bkt:2/typ:3")
        Assert.Empty(lClient.FindAll("Form", "titleHtml", "Error"))
        Dim strName As String = "browser laptop " & Guid.NewGuid.ToString("N").Substring(0, 8)
        lClient.Send(lClient.Find("Textbox", "maxLength", "100"), EventType.Leave, strName)
        lClient.Send(lClient.Find("Button", "text", "Save"), EventType.Click, "")
        Assert.Empty(lClient.FindAll("Form", "titleHtml", "Error"))

        Dim lErr As New ErrorInfo
        Dim lSession As New Session
        lSession.Connect("localhost", 1, "localhost", 2, "localhost", 3, "localhost", 4, lErr)
        lSession.Logon("WELTAVEL", "admin", "admin", "INMEMORY", lErr)
        Dim lFound As LiveObjects = Nothing
        lSession.Query(New CIQuery(CIObject.CIObjectType.NonVersionable, ge_CIDetail.basicAttributes, ge_CIDetail.basicAttributes, ge_CIDetail.basicAttributes,
                                   New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.eqEqualTo, strName), False, False, Nothing, False), lFound, lErr)
        Assert.Equal(1, lFound.Count)
    End Sub

End Class
