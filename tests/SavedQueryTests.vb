Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>Saved queries: save with publishing options, symbolics, manage, edit, delete, grid and chart.</summary>
Public Class SavedQueryTests

    ''' <summary>File > Save As on a new CQL query, published to a group with one permitted group.</summary>
    <Fact>
    Public Sub SaveAsPublishesQueryToGroup()
        Dim lClient As WaspClient = TestServer.Open("query/new/cql")
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Server")
        lClient.Click("Save As...", "MenuItem")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "Published servers")
        lClient.Send(lClient.Find("ComboBox", "label", "Category"), EventType.PropertyChange, "Inventory")
        lClient.Send(lClient.Find("RadioButtonSet", "type", "RadioButtonSet"), EventType.Selection_Changed, "[""PUBLIC""]")
        lClient.Send(lClient.Find("ComboBox", "label", "Owning Group"), EventType.Selection_Changed, "[""GRP:2""]")
        lClient.Send(lClient.Find("CheckBox", "text", "Service Desk"), EventType.Check, "true")
        lClient.Click("Create")

        Dim lzQuery As UserQuery = StoredQuery("Published servers")
        Assert.NotNull(lzQuery)
        Assert.Equal("FIND Server", lzQuery.QueryString)
        Assert.Equal("Inventory", lzQuery.PublishingOptions.ShortcutCategory)
        Assert.Equal("GRP:2", lzQuery.PublishingOptions.Owner)
        Assert.Equal({"GRP:1"}, lzQuery.PublishingOptions.PermittedGroups.ToArray)
        Assert.Contains("/query/edit/" & lzQuery.ObjectID.ToLower, lClient.AllText())
    End Sub

    ''' <summary>File > Properties renames the open query, File > Save updates it in place.</summary>
    <Fact>
    Public Sub PropertiesThenSaveUpdatesQuery()
        Dim strQuery As String = SaveQuery("Before rename", "FIND Server")
        Dim lClient As WaspClient = TestServer.Open("query/edit/" & strQuery)
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Laptop")
        lClient.Click("Properties...", "MenuItem")
        lClient.Send(lClient.Find("Textbox", "label", "Description"), EventType.PropertyChange, "All laptops")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "After rename")
        lClient.Click("Set")
        lClient.Click("Save", "MenuItem")

        Dim lzQuery As UserQuery = StoredQuery("After rename")
        Assert.Equal(strQuery, lzQuery.ObjectID)
        Assert.Equal("FIND Laptop", lzQuery.QueryString)
        Assert.Equal("All laptops", lzQuery.PublishingOptions.Description)
        Assert.Equal("[""Query Saved"",""Updated 'After rename'"",2000]", lClient.WindowCalls.Last.Value)
    End Sub

    ''' <summary>Closing a changed query asks to save; Yes saves it and closes the tab.</summary>
    <Fact>
    Public Sub ClosePromptSavesChanges()
        Dim strQuery As String = SaveQuery("Close prompt", "FIND Server")
        Dim lClient As WaspClient = TestServer.Open("query/edit/" & strQuery)
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Document")
        Dim strTab As String = lClient.Find("Panel", "tabTooltip", "Close prompt")
        lClient.Send(strTab, EventType.Close_Requested, "")
        lClient.Answer(EventType.Yes_Pressed)

        Assert.Equal("FIND Document", StoredQuery("Close prompt").QueryString)
        Assert.False(lClient.Components.ContainsKey(strTab))
    End Sub

    ''' <summary>Saving a query deleted meanwhile (CIS003E) shows the error and offers Save As, which creates it anew.</summary>
    <Fact>
    Public Sub SaveOfDeletedQueryOffersSaveAs()
        Dim strQuery As String = SaveQuery("Deleted meanwhile", "FIND Server")
        Dim lClient As WaspClient = TestServer.Open("query/edit/" & strQuery)
        TestServer.Store.DeletePublishableItem(strQuery, Nothing, New ErrorInfo)

        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Laptop")
        lClient.Click("Save", "MenuItem")
        Assert.Contains("CIS003E", lClient.AllText)
        lClient.Click("Create")

        Dim lzQuery As UserQuery = StoredQuery("Deleted meanwhile")
        Assert.NotEqual(strQuery, lzQuery.ObjectID)
        Assert.Equal("FIND Laptop", lzQuery.QueryString)
    End Sub

    ''' <summary>Manage Symbolics > New defines the symbolic the query text uses; Apply, then Save As stores it.</summary>
    <Fact>
    Public Sub NewSymbolicIsSavedWithQuery()
        Dim lClient As WaspClient = TestServer.Open("query/new/cql")
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Server WHERE Name = '$$SRV$$'")
        lClient.Click("Manage Symbolics...", "MenuItem")
        lClient.Click("New")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "SRV")
        lClient.Send(lClient.Find("ComboBox", "label", "Type"), EventType.Selection_Changed, "[""1""]")
        lClient.Send(lClient.Find("ComboBox", "label", "Item Type"), EventType.Selection_Changed, "[""TYP:2""]")
        lClient.Send(lClient.Find("Textarea", "label", "'Where' Criteria (CQL)"), EventType.PropertyChange, "Status = 'In Service'")
        ApplySymbolicAndSaveAs(lClient, "One server")

        Dim lzSymbolic As QuerySymbolic = StoredQuery("One server").Symbolics.Item("SRV")
        Assert.Equal(QuerySymbolic.SymbolicType.ItemID, lzSymbolic.Type)
        Assert.Equal("FIND [TYP:2] WHERE Status = 'In Service'", lzSymbolic.GetItemSelectCql)
    End Sub

    ''' <summary>Manage Symbolics > Edit keeps a text symbolic's type; its new prompt is stored with the query.</summary>
    <Fact>
    Public Sub EditedSymbolicKeepsItsType()
        Dim lClient As WaspClient = TestServer.Open("query/edit/Q:201")
        lClient.Click("Manage Symbolics...", "MenuItem")
        Dim strGrid As String = lClient.FindAll(Nothing, "type", "FilterGrid").Last(Function(g) lClient.Components(g).ContainsKey("contextMenu"))
        lClient.RowMenu(strGrid, {"ENVIRONMENT"}, "Edit")
        lClient.Send(lClient.Find("Textbox", "label", "User Prompt"), EventType.PropertyChange, "Which environment?")
        ApplySymbolicAndSaveAs(lClient, "Environment copy")

        Dim lzSymbolic As QuerySymbolic = StoredQuery("Environment copy").Symbolics.Item("ENVIRONMENT")
        Assert.Equal(QuerySymbolic.SymbolicType.Text, lzSymbolic.Type)
        Assert.Equal("Which environment?", lzSymbolic.UserPrompt)
    End Sub

    ''' <summary>Manage Queries lists the queries of the user's groups; the admin's "show all" adds the others' private ones.</summary>
    <Fact>
    Public Sub ManageQueriesListsOwnAndAll()
        Dim strUserQuery As String = SaveQuery("Private of user", "FIND Laptop", "user")

        Dim lClient As WaspClient = TestServer.Open("queries", "user")
        Dim strGrid As String = lClient.FindAll(Nothing, "type", "FilterGrid").Last
        Assert.Equal({"Private of user", "CQL", "Private", "Uma User"}, lClient.GridRows(strGrid)(strUserQuery).Take(4).ToArray)
        Assert.False(lClient.GridRows(strGrid).ContainsKey("Q:201"))

        lClient = TestServer.Open("queries")
        strGrid = lClient.FindAll(Nothing, "type", "FilterGrid").Last
        Assert.Equal({"Servers by environment", "CQL", "Public", "Service Desk"}, lClient.GridRows(strGrid)("Q:201").Take(4).ToArray)
        Assert.False(lClient.GridRows(strGrid).ContainsKey(strUserQuery))
        lClient.Send(lClient.Find("CheckBox", "label", "Show all private and public queries"), EventType.Check, "true")
        Assert.True(lClient.GridRows(strGrid).ContainsKey(strUserQuery))
    End Sub

    ''' <summary>Manage Queries > Edit opens the saved query in an editable tab at its edit URL.</summary>
    <Fact>
    Public Sub EditFromManageQueriesOpensEditableTab()
        Dim lClient As WaspClient = TestServer.Open("queries")
        lClient.RowMenu(lClient.FindAll(Nothing, "type", "FilterGrid").Last, {"Q:201"}, "Edit")

        Assert.Equal("Servers by environment", lClient.Prop(lClient.FindAll("Panel", "type", "Panel").Last(Function(p) lClient.Components(p).ContainsKey("tabTooltip")), "tabTooltip"))
        Assert.Equal("FIND Server WHERE Environment = '$$ENVIRONMENT$$' AND NOT Status = 'Retired'", lClient.Prop(lClient.Find("Textarea", "type", "Textarea"), "text"))
        Assert.Equal("setUrl", lClient.WindowCalls.Last.Key)
        Assert.Equal("[""/query/edit/q:201""]", lClient.WindowCalls.Last.Value)
        Assert.Equal("True", lClient.Prop(lClient.Find("MenuItem", "text", "Save"), "enabled"))
    End Sub

    ''' <summary>A query owned by a group the user may not publish to opens read-only: Save is off, Save As stays.</summary>
    <Fact>
    Public Sub EditOfOthersQueryIsReadOnly()
        Dim lClient As WaspClient = TestServer.Open("query/edit/Q:201", "user")
        Assert.Equal("False", lClient.Prop(lClient.Find("MenuItem", "text", "Save"), "enabled"))
        Assert.Equal("True", lClient.Prop(lClient.Find("MenuItem", "text", "Save As..."), "enabled"))
    End Sub

    ''' <summary>Manage Queries > Delete asks first; No keeps the query, Yes deletes it and drops its row.</summary>
    <Fact>
    Public Sub DeleteAsksThenDeletes()
        Dim strQuery As String = SaveQuery("To delete", "FIND Server")
        Dim lClient As WaspClient = TestServer.Open("queries")
        Dim strGrid As String = lClient.FindAll(Nothing, "type", "FilterGrid").Last

        lClient.RowMenu(strGrid, {strQuery}, "Delete")
        lClient.Answer(EventType.No_Pressed)
        Assert.NotNull(StoredQuery("To delete"))

        lClient.RowMenu(strGrid, {strQuery}, "Delete")
        lClient.Answer(EventType.Yes_Pressed)
        Assert.Null(StoredQuery("To delete"))
        Assert.False(lClient.GridRows(strGrid).ContainsKey(strQuery))
    End Sub

    ''' <summary>The results grid of a run query exports as shown (pinned column first, hidden one left out) to CSV and XLS.</summary>
    <Fact>
    Public Sub GridExportsVisibleColumns()
        Dim lClient As WaspClient = RunCql("FIND Server WHERE Name IN ('srv-web-01', 'srv-host-01')")
        Dim strGrid As String = lClient.Find("SuperGrid", "type", "SuperGrid")
        Dim strToolbar As String = lClient.Children(lClient.Parent(strGrid)).First(Function(c) lClient.Prop(c, "type") = "Toolbar")
        Dim lzEntry = Function(rstrMenuButton As String, rstrText As String) As String
                          Dim strMenu As String = lClient.Prop(lClient.Children(strToolbar).First(Function(c) lClient.Prop(c, "text") = rstrMenuButton), "menu")
                          Return lClient.Children(strMenu).First(Function(c) lClient.Prop(c, "text") = rstrText)
                      End Function
        lClient.Send(lzEntry("Select Columns", "Unique ID"), EventType.Uncheck, "false")
        lClient.Send(lzEntry("Pin Columns", "Name"), EventType.Check, "true")

        Dim lzExport = Function(rstrTip As String) As String
                           lClient.Send(lClient.Children(strToolbar).First(Function(c) lClient.Prop(c, "toolTipText") = rstrTip), EventType.Click, "")
                           Assert.Equal("download", lClient.WindowCalls.Last.Key)
                           Return lClient.Download
                       End Function
        Dim lzLines As String() = lzExport("Export to CSV").Trim(ChrW(&HFEFF)).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.StartsWith("Name,ID,Item,Type,Bucket,Owner,Created,Updated,Status,", lzLines(0))
        Assert.Equal({"srv-web-01", "CI:101", "Server [srv-web-01]"}, lzLines(1).Split(","c).Take(3).ToArray)
        Assert.Equal(3, lzLines.Length)
        Assert.Contains("<Data ss:Type=""String"">srv-host-01</Data>", lzExport("Export to Excel"))
    End Sub

    ''' <summary>A pie chart of the results grouped on a field, then a column chart with no second field; a double-clicked segment lists its items.</summary>
    <Fact>
    Public Sub ChartGroupsAndDrillsDown()
        Dim lClient As WaspClient = RunCql("FIND Server WHERE Name IN ('srv-web-01', 'srv-host-01')")
        lClient.Choose("Pie Chart")
        lClient.Choose("Virtual", True)
        Dim strChart As String = lClient.Find("Chart", "type", "Chart")
        Assert.Equal("Pie", lClient.Prop(strChart, "chartType"))
        Assert.Contains("""rows"":[[""Physical"",""1""],[""Virtual"",""1""]]", New JavaScriptSerializer().Serialize(lClient.Components(strChart)("data")))
        lClient.Choose("Column Chart")
        strChart = lClient.Find("Chart", "type", "Chart")
        Assert.Equal("Column", lClient.Prop(strChart, "chartType"))
        lClient.Choose("Status")
        lClient.Choose("<none>")
        Assert.Equal("", lClient.Errors())
        strChart = lClient.Find("Chart", "type", "Chart")

        lClient.Send(strChart, EventType.Double_Click, "Physical")
        Assert.Equal("List generated from Chart", lClient.Prop(lClient.Find("Panel", "tabTooltip", "List generated from Chart"), "tabTooltip"))
        Dim strList As String = lClient.FindAll("FilterGrid", "type", "FilterGrid").Last(Function(g) lClient.GridRows(g).Count > 0)
        Assert.Equal({"CI:102"}, lClient.GridRows(strList).Keys.ToArray)
    End Sub

    ''' <summary>The chart settings and the chart view are saved with the query and come back when it runs.</summary>
    <Fact>
    Public Sub ChartSettingsAreSavedWithQuery()
        Dim lClient As WaspClient = RunCql("FIND Server")
        Dim strChartPanel As String = lClient.Find("Panel", "titleHtml", "Chart")
        lClient.Send(lClient.Parent(strChartPanel), EventType.Tab_Selected, strChartPanel)
        lClient.Choose("Bar Chart")
        lClient.Choose("Virtual", True)
        SaveAs(lClient, "Servers chart")

        Dim lzQuery As UserQuery = StoredQuery("Servers chart")
        Assert.Equal(UserQuery.ViewType.Chart, lzQuery.DefaultView)
        Assert.Equal(ChartUserConfig.ChartType.BarChart, lzQuery.ChartConfig.Type)
        Assert.Equal("FLD:U$VIRTUAL", lzQuery.ChartConfig.GroupByField1)

        lClient.OpenWindow("query/run/" & lzQuery.ObjectID)
        Dim strChart As String = lClient.Find("Chart", "type", "Chart")
        Assert.Equal("Bar", lClient.Prop(strChart, "chartType"))
        Assert.Contains("""name"":""FLD:U$VIRTUAL""", New JavaScriptSerializer().Serialize(lClient.Components(strChart)("data")))
    End Sub

#Region " Helpers "

    ''' <summary>The saved query of that name as the stand-in holds it (Nothing when there is none).</summary>
    Private Shared Function StoredQuery(rstrName As String) As UserQuery
        Dim lzItems As PublishableItemCollection = Nothing
        TestServer.Store.GetPublishableItemsByOwner(PublishableItemTypeFlags.UserQuery, New KeyList, lzItems, New ErrorInfo)
        Return lzItems.OfType(Of UserQuery).FirstOrDefault(Function(q) q.PublishingOptions.Name = rstrName)
    End Function

    ''' <summary>Saves a new private CQL query (grid view) through the stand-in as a seed user (test data); returns its ID.</summary>
    Private Shared Function SaveQuery(rstrName As String, rstrCql As String, Optional rstrUser As String = "admin") As String
        Dim lzSession As ZalvaRen.Weltavel.UI.Session = TestServer.StandIn(rstrUser)
        Dim lzQuery As New UserQuery(New PublishingOptions(rstrName, "", "", lzSession.User.ObjectID, Nothing), UserQuery.QueryType.CQL, rstrCql, Nothing, "", UserQuery.ViewType.Grid)
        Assert.Equal(0, lzSession.CreatePublishableItem(lzQuery, Nothing, New ErrorInfo))
        Return lzQuery.ObjectID
    End Function

    ''' <summary>Opens a new CQL query tab (as admin) and runs the text.</summary>
    Private Shared Function RunCql(rstrCql As String) As WaspClient
        Dim lClient As WaspClient = TestServer.Open("query/new/cql")
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, rstrCql)
        lClient.Click("Run", "SplitButton")
        Return lClient
    End Function

    ''' <summary>File > Save As: names the query and creates it.</summary>
    Private Shared Sub SaveAs(rClient As WaspClient, rstrName As String)
        rClient.Click("Save As...", "MenuItem")
        rClient.Send(rClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, rstrName)
        rClient.Click("Create")
    End Sub

    ''' <summary>Saves the symbolic being edited, applies the symbolics to the query and saves it as a new one.</summary>
    Private Shared Sub ApplySymbolicAndSaveAs(rClient As WaspClient, rstrName As String)
        rClient.Click("Save")
        rClient.Click("Apply")
        SaveAs(rClient, rstrName)
    End Sub

#End Region

End Class
