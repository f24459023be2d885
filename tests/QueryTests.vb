Imports System.Text.RegularExpressions
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>Audit history, my activities, saved queries, queries on the selection, CQL queries (J44-J48).</summary>
Public Class QueryTests

    ''' <summary>Everything the browser was told, with the JSON escapes undone (raw HTML).</summary>
    Private Shared Function Shown(rClient As WaspClient) As String
        Return Regex.Unescape(rClient.AllText)
    End Function

    ''' <summary>The live grid last given rows holding this text; Nothing when none.</summary>
    Private Shared Function GridWith(rClient As WaspClient, rText As String) As String
        Return (From lCall In rClient.ComponentCalls
                Where rClient.Components.ContainsKey(lCall(0)) AndAlso (lCall(1) = "setStore" OrElse lCall(1) = "setRows" OrElse lCall(1) = "load") AndAlso
                      lCall(2).Contains(rText)
                Select lCall(0)).LastOrDefault
    End Function

    ''' <summary>Answers the symbolic prompt of a saved query and presses Ok.</summary>
    Private Shared Sub AnswerSymbolic(rClient As WaspClient, rValue As String)
        Dim lForm As String = rClient.Find("Form", "iconCls", "weltavel-icon-querySymbolic")
        Dim lBox As String = rClient.FindAll("Textbox", "text", "").Last(Function(id) CInt(id.Substring(1)) > CInt(lForm.Substring(1)))
        rClient.Send(lBox, EventType.PropertyChange, rValue)
        rClient.Send(rClient.Find("Button", "text", "Ok"), EventType.Click, "")
    End Sub

    ''' <summary>J44: a non-admin opens an item's history by URL, follows a [history] link, and opens a link's history.</summary>
    <Fact>
    Public Sub AuditHistoryOfItemAndLink()
        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.OpenWindow("item/history/CI:101")
        Dim lText As String = Shown(lClient)
        Assert.Contains("History of Server <font color='#5ABDB4'>[srv-web-01]</font>", lText)
        Assert.Contains("<b>Create link</b> Runs on <b>Server [srv-host-01]</b>", lText)
        Assert.Contains("<td class=HistoryAddedValue>Hypervisor</td>", lText)

        lClient.Send(lClient.FindAll("HtmlArea", "scrollable", "True").Last, EventType.Link_Click, "HISTORY:CI:102")
        Assert.Contains("History of Server <font color='#5ABDB4'>[srv-host-01]</font>", Shown(lClient))
        Assert.Contains("<b>Create link</b> Hosts <b>Server [srv-web-01]</b>", Shown(lClient))

        lClient.OpenWindow("item/history/OLK:107")
        Assert.Contains("History of Link: Server <font color='#5ABDB4'>[srv-web-01]</font> - Runs on - Server <font color='#5ABDB4'>[srv-host-01]</font>", Shown(lClient))
    End Sub

    ''' <summary>J44: a non-admin without read access to the item gets the error and no history tab.</summary>
    <Fact>
    Public Sub HistoryNeedsReadAccessForNonAdmin()
        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.OpenWindow("item/history/CI:999")
        Assert.Contains("Object CI:999 does not exist or may not be read", Shown(lClient))
        Dim lMainTabs As String = lClient.Find("TabPanel", "ui", "main-tabs")
        Assert.DoesNotContain(CType(lClient.Components(lMainTabs)("children"), List(Of String)),
                              Function(id) lClient.Components(id).ContainsKey("iconCls") AndAlso CStr(lClient.Components(id)("iconCls")) = "weltavel-icon-history")
    End Sub

    ''' <summary>J46: Run reuses the symbolic values given; Run (reset symbolics) asks again, offering the last value.</summary>
    <Fact>
    Public Sub RunAgainKeepsSymbolicsUntilReset()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/run/Q:201")
        AnswerSymbolic(lClient, "Production")
        lClient.Send(lClient.Find("SplitButton", "text", "Run"), EventType.Click, "")
        Assert.Empty(lClient.FindAll("Form", "iconCls", "weltavel-icon-querySymbolic"))

        lClient.Send(lClient.Find("MenuItem", "text", "Run (reset symbolics)"), EventType.Click, "")
        Dim lForm As String = lClient.Find("Form", "iconCls", "weltavel-icon-querySymbolic")
        Assert.Contains(lClient.FindAll("Textbox", "text", "Production"), Function(id) CInt(id.Substring(1)) > CInt(lForm.Substring(1)))
    End Sub

    ''' <summary>J45: Audit › My activities today lists a change made today; selecting it shows its actions, its menu opens the history.</summary>
    <Fact>
    Public Sub MyActivitiesToday()
        Dim lErr As New ErrorInfo
        Dim lSession As New ZalvaRen.Weltavel.UI.Session
        lSession.Connect("localhost", 1, "localhost", 1, "localhost", 1, "localhost", 1, lErr)
        lSession.Logon("WELTAVEL", "admin", "admin", "INMEMORY", lErr)
        Dim lCI As CIObject = Nothing
        lSession.GetCI("CI:102", lCI, lErr, ge_CIDetail.allAttributes, False, False, Nothing)
        lCI.Fields("FLD:U$NOTES").Value = "Fan replaced"
        Assert.Equal(0, lSession.UpdateCI(lCI, Nothing, lErr))

        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("")
        lClient.Send(lClient.Find("MenuItem", "text", "My activities today"), EventType.Click, "")
        Dim lGrid As String = GridWith(lClient, """Update Server [srv-host-01]""")
        Assert.NotNull(lGrid)
        Dim lKey As String = Regex.Match(lClient.AllText, """key"":""(ACT:\d+)"",""values"":\[""[^""]*"",""Ada Administrator"",""Update Server \[srv-host-01\]""").Groups(1).Value
        lClient.Send(lGrid, EventType.Selection_Changed, "[""" & lKey & """]")
        Assert.Contains("<td class=HistoryFieldName>Notes</td><td class=HistoryAddedValue>Fan replaced</td>", Shown(lClient))

        Dim lMenu As String = CStr(lClient.Components(lGrid)("contextMenu"))
        lClient.Send(lMenu, EventType.Before_Dropdown, lKey)
        lClient.Send(lClient.Find("MenuItem", "text", "History of Server [srv-host-01]"), EventType.Click, "")
        Assert.Contains("History of Server <font color='#5ABDB4'>[srv-host-01]</font>", Shown(lClient))
    End Sub

    ''' <summary>J46: Query › Servers › Servers by environment asks for its symbolic and lists the matching servers.</summary>
    <Fact>
    Public Sub RunSavedQueryFromQueryMenu()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("")
        lClient.Send(lClient.Find("Button", "text", "Query"), EventType.Before_Dropdown, "")
        Assert.NotEmpty(lClient.FindAll("MenuItem", "text", "Servers"))
        lClient.Send(lClient.Find("MenuItem", "text", "Servers by environment"), EventType.Click, "")
        AnswerSymbolic(lClient, "Production")

        Dim lGrid As String = GridWith(lClient, """key"":""CI:101""")
        Assert.NotNull(lGrid)
        Assert.Equal(lGrid, GridWith(lClient, """key"":""CI:102"""))
        Assert.Null(GridWith(lClient, """key"":""CI:103"""))
    End Sub

    ''' <summary>J47: the item menu of a hardware row offers the query with an item symbolic and runs it on that row.</summary>
    <Fact>
    Public Sub RunQueryOnSelectedItem()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/run/Q:201")
        AnswerSymbolic(lClient, "Production")
        Dim lGrid As String = GridWith(lClient, """key"":""CI:101""")
        lClient.Send(lGrid, EventType.Selection_Changed, "[""CI:101""]")
        lClient.Send(CStr(lClient.Components(lGrid)("contextMenu")), EventType.Before_Dropdown, "CI:101")
        lClient.Send(lClient.Find("MenuItem", "text", "Documents of the hardware"), EventType.Click, "")

        Assert.NotEmpty(lClient.FindAll("Panel", "titleHtml", "Documents of the hardware"))
        Assert.NotNull(GridWith(lClient, """key"":""CIV:105"""))
        Assert.NotNull(GridWith(lClient, """key"":""CIV:106"""))
        Assert.Empty(lClient.FindAll("Form", "iconCls", "weltavel-icon-querySymbolic"))
    End Sub

    ''' <summary>J48: new CQL query: the dictionary inserts CQL, Run lists the matches, a syntax error is reported, the guide opens.</summary>
    <Fact>
    Public Sub WriteAndRunCqlQuery()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/new/cql")
        Dim lCql As String = lClient.FindAll("Textarea", "spellCheck", "False").Last
        lClient.Send(lClient.Find("ComboBox", "cue", "Select Item Type..."), EventType.Selection_Changed, "[""TYP:3""]")
        Dim lDictionary As String = lClient.FindAll("HtmlArea", "scrollable", "True").Last
        Assert.Contains("data-link=""FIELD|Model""", Shown(lClient))
        lClient.Send(lDictionary, EventType.Link_Click, "TYPE|Laptop")
        Assert.Equal("FIND Laptop WHERE ", lClient.Components(lCql)("text"))

        lClient.Send(lCql, EventType.PropertyChange, "FIND Laptop WHERE Model = 'ThinkPad T14'")
        lClient.Send(lClient.Find("SplitButton", "text", "Run"), EventType.Click, "")
        Assert.NotNull(GridWith(lClient, """key"":""CI:103"""))
        Assert.Null(GridWith(lClient, """key"":""CI:101"""))

        lClient.Send(lCql, EventType.PropertyChange, "FIND Laptop WHERE Model =")
        lClient.Send(lClient.Find("SplitButton", "text", "Run"), EventType.Click, "")
        Assert.Contains("Error parsing CQL: Value expected at the end of the query", Shown(lClient))

        lClient.Send(lClient.Find("Button", "text", "CQL Guide"), EventType.Click, "")
        Assert.Contains(lClient.WindowCalls, Function(c) c.Key = "openWindow" AndAlso c.Value.Contains("cql_syntax"))
    End Sub

End Class
