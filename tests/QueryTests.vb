Imports System.Text.RegularExpressions
Imports ZalvaRen.Wasp

''' <summary>Audit history, my activities, saved queries, queries on the selection, CQL queries.</summary>
Public Class QueryTests

    ''' <summary>Everything the browser was told, with the JSON escapes undone (raw HTML).</summary>
    Private Shared Function Shown(rClient As WaspClient) As String
        Return Regex.Unescape(rClient.AllText)
    End Function

    ''' <summary>Answers the symbolic prompt of a saved query and presses Ok.</summary>
    Private Shared Sub AnswerSymbolic(rClient As WaspClient, rValue As String)
        Dim lForm As String = rClient.Find("Form", "iconCls", "weltavel-icon-querySymbolic")
        Dim lBox As String = rClient.FindAll("Textbox", "text", "").Last(Function(id) CInt(id.Substring(1)) > CInt(lForm.Substring(1)))
        rClient.Send(lBox, EventType.PropertyChange, rValue)
        rClient.Click("Ok")
    End Sub

    ''' <summary>A non-admin opens an item's history by URL, follows a [history] link, and opens a link's history.</summary>
    <Fact>
    Public Sub AuditHistoryOfItemAndLink()
        Dim lClient As WaspClient = TestServer.Open("item/history/CI:101", "user")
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

    ''' <summary>A non-admin without read access to the item gets the error and no history tab.</summary>
    <Fact>
    Public Sub HistoryNeedsReadAccessForNonAdmin()
        Dim lClient As WaspClient = TestServer.Open("item/history/CI:999", "user")
        Assert.Contains("Object CI:999 does not exist or may not be read", Shown(lClient))
        Dim lMainTabs As String = lClient.Find("TabPanel", "ui", "main-tabs")
        Assert.DoesNotContain(lClient.Children(lMainTabs), Function(id) lClient.Prop(id, "iconCls") = "weltavel-icon-history")
    End Sub

    ''' <summary>Run reuses the symbolic values given; Run (reset symbolics) asks again, offering the last value.</summary>
    <Fact>
    Public Sub RunAgainKeepsSymbolicsUntilReset()
        Dim lClient As WaspClient = TestServer.Open("query/run/Q:201")
        AnswerSymbolic(lClient, "Production")
        lClient.Click("Run", "SplitButton")
        Assert.Empty(lClient.FindAll("Form", "iconCls", "weltavel-icon-querySymbolic"))

        lClient.Click("Run (reset symbolics)", "MenuItem")
        Dim lForm As String = lClient.Find("Form", "iconCls", "weltavel-icon-querySymbolic")
        Assert.Contains(lClient.FindAll("Textbox", "text", "Production"), Function(id) CInt(id.Substring(1)) > CInt(lForm.Substring(1)))
    End Sub

    ''' <summary>Audit › My activities today lists a change made today; selecting it shows its actions, its menu opens the history.</summary>
    <Fact>
    Public Sub MyActivitiesToday()
        TestServer.UpdateItem("CI:102", "FLD:U$NOTES", "Fan replaced")

        Dim lClient As WaspClient = TestServer.Open("")
        lClient.Click("My activities today", "MenuItem")
        Dim lActivity = (From strGrid In lClient.Grids, lRow In lClient.GridRows(strGrid)
                         Where lRow.Key.StartsWith("ACT:") AndAlso lRow.Value.Skip(1).Take(2).SequenceEqual({"Ada Administrator", "Update Server [srv-host-01]"})
                         Select strGrid, lRow.Key).First
        lClient.Send(lActivity.strGrid, EventType.Selection_Changed, "[""" & lActivity.Key & """]")
        Assert.Contains("<td class=HistoryFieldName>Notes</td><td class=HistoryAddedValue>Fan replaced</td>", Shown(lClient))

        lClient.ContextMenu(lClient.Prop(lActivity.strGrid, "contextMenu"), lActivity.Key, "History of Server [srv-host-01]")
        Assert.Contains("History of Server <font color='#5ABDB4'>[srv-host-01]</font>", Shown(lClient))
    End Sub

    ''' <summary>Query › Servers › Servers by environment asks for its symbolic and lists the matching servers.</summary>
    <Fact>
    Public Sub RunSavedQueryFromQueryMenu()
        Dim lClient As WaspClient = TestServer.Open("")
        lClient.ButtonMenu("Query", "Servers", "Servers by environment")
        AnswerSymbolic(lClient, "Production")

        Dim lGrid As String = lClient.GridWith("CI:101")
        Assert.NotNull(lGrid)
        Assert.Equal(lGrid, lClient.GridWith("CI:102"))
        Assert.Null(lClient.GridWith("CI:103"))
    End Sub

    ''' <summary>The item menu of a hardware row offers the query with an item symbolic and runs it on that row.</summary>
    <Fact>
    Public Sub RunQueryOnSelectedItem()
        Dim lClient As WaspClient = TestServer.Open("query/run/Q:201")
        AnswerSymbolic(lClient, "Production")
        lClient.RowMenu(lClient.GridWith("CI:101"), {"CI:101"})
        lClient.Click("Documents of the hardware", "MenuItem")

        Assert.NotEmpty(lClient.FindAll("Panel", "titleHtml", "Documents of the hardware"))
        Assert.NotNull(lClient.GridWith("CIV:105"))
        Assert.NotNull(lClient.GridWith("CIV:106"))
        Assert.Empty(lClient.FindAll("Form", "iconCls", "weltavel-icon-querySymbolic"))
    End Sub

    ''' <summary>New CQL query: the dictionary inserts CQL, Run lists the matches, a syntax error is reported, the guide opens.</summary>
    <Fact>
    Public Sub WriteAndRunCqlQuery()
        Dim lClient As WaspClient = TestServer.Open("query/new/cql")
        Dim lCql As String = lClient.FindAll("Textarea", "spellCheck", "False").Last
        lClient.Send(lClient.Find("ComboBox", "cue", "Select Item Type..."), EventType.Selection_Changed, "[""TYP:3""]")
        Dim lDictionary As String = lClient.FindAll("HtmlArea", "scrollable", "True").Last
        Assert.Contains("data-link=""FIELD|Model""", Shown(lClient))
        lClient.Send(lDictionary, EventType.Link_Click, "TYPE|Laptop")
        Assert.Equal("FIND Laptop WHERE ", lClient.Prop(lCql, "text"))

        lClient.Send(lCql, EventType.PropertyChange, "FIND Laptop WHERE Model = 'ThinkPad T14'")
        lClient.Click("Run", "SplitButton")
        Assert.NotNull(lClient.GridWith("CI:103"))
        Assert.Null(lClient.GridWith("CI:101"))

        lClient.Send(lCql, EventType.PropertyChange, "FIND Laptop WHERE Model =")
        lClient.Click("Run", "SplitButton")
        Assert.Contains("Error parsing CQL: Value expected at the end of the query", Shown(lClient))

        lClient.Click("CQL Guide")
        Assert.Contains(lClient.WindowCalls, Function(c) c.Key = "openWindow" AndAlso c.Value.Contains("cql_syntax"))
    End Sub

End Class
