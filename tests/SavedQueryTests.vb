Imports System.Collections
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>Saved queries: save with publishing options, symbolics, manage, edit, delete, grid and chart (J51-J57).</summary>
Public Class SavedQueryTests

    ''' <summary>J51: File > Save As on a new CQL query, published to a group with one permitted group.</summary>
    <Fact>
    Public Sub SaveAsPublishesQueryToGroup()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/new/cql")
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Server")
        lClient.Send(lClient.Find("MenuItem", "text", "Save As..."), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "J51 servers")
        lClient.Send(lClient.Find("ComboBox", "label", "Category"), EventType.PropertyChange, "Inventory")
        lClient.Send(lClient.Find("RadioButtonSet", "type", "RadioButtonSet"), EventType.Selection_Changed, "[""PUBLIC""]")
        lClient.Send(lClient.Find("ComboBox", "label", "Owning Group"), EventType.Selection_Changed, "[""GRP:2""]")
        lClient.Send(lClient.Find("CheckBox", "text", "Service Desk"), EventType.Check, "true")
        lClient.Send(lClient.Find("Button", "text", "Create"), EventType.Click, "")

        Dim lzQuery As UserQuery = StoredQuery("J51 servers")
        Assert.NotNull(lzQuery)
        Assert.Equal("FIND Server", lzQuery.QueryString)
        Assert.Equal("Inventory", lzQuery.PublishingOptions.ShortcutCategory)
        Assert.Equal("GRP:2", lzQuery.PublishingOptions.Owner)
        Assert.Equal({"GRP:1"}, lzQuery.PublishingOptions.PermittedGroups.ToArray)
        Assert.Contains("/query/edit/" & lzQuery.ObjectID.ToLower, lClient.AllText())
    End Sub

    ''' <summary>J51: File > Properties renames the open query, File > Save updates it in place.</summary>
    <Fact>
    Public Sub PropertiesThenSaveUpdatesQuery()
        Dim strQuery As String = SaveQuery("admin", New UserQuery(New PublishingOptions("J51 before rename", "", "", "USR:1", Nothing), UserQuery.QueryType.CQL, "FIND Server", Nothing, "", UserQuery.ViewType.Grid))
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/edit/" & strQuery)
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Laptop")
        lClient.Send(lClient.Find("MenuItem", "text", "Properties..."), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Description"), EventType.PropertyChange, "All laptops")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "J51 after rename")
        lClient.Send(lClient.Find("Button", "text", "Set"), EventType.Click, "")
        lClient.Send(lClient.Find("MenuItem", "text", "Save"), EventType.Click, "")

        Dim lzQuery As UserQuery = StoredQuery("J51 after rename")
        Assert.Equal(strQuery, lzQuery.ObjectID)
        Assert.Equal("FIND Laptop", lzQuery.QueryString)
        Assert.Equal("All laptops", lzQuery.PublishingOptions.Description)
        Assert.Equal("[""Query Saved"",""Updated 'J51 after rename'"",2000]", lClient.WindowCalls.Last.Value)
    End Sub

    ''' <summary>J51: closing a changed query asks to save; Yes saves it and closes the tab.</summary>
    <Fact>
    Public Sub ClosePromptSavesChanges()
        Dim strQuery As String = SaveQuery("admin", New UserQuery(New PublishingOptions("J51 close prompt", "", "", "USR:1", Nothing), UserQuery.QueryType.CQL, "FIND Server", Nothing, "", UserQuery.ViewType.Grid))
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/edit/" & strQuery)
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Document")
        Dim strTab As String = lClient.Find("Panel", "tabTooltip", "J51 close prompt")
        lClient.Send(strTab, EventType.Close_Requested, "")
        lClient.Send("", EventType.Yes_Pressed, ConfirmId(lClient))

        Assert.Equal("FIND Document", StoredQuery("J51 close prompt").QueryString)
        Assert.False(lClient.Components.ContainsKey(strTab))
    End Sub

    ''' <summary>J51: saving a query deleted meanwhile (CIS003E) shows the error and offers Save As, which creates it anew.</summary>
    <Fact>
    Public Sub SaveOfDeletedQueryOffersSaveAs()
        Dim strQuery As String = SaveQuery("admin", New UserQuery(New PublishingOptions("J51 deleted meanwhile", "", "", "USR:1", Nothing), UserQuery.QueryType.CQL, "FIND Server", Nothing, "", UserQuery.ViewType.Grid))
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/edit/" & strQuery)
        StandIn("admin").DeletePublishableItem(strQuery, Nothing, New ErrorInfo)

        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Laptop")
        lClient.Send(lClient.Find("MenuItem", "text", "Save"), EventType.Click, "")
        Assert.Contains("CIS003E", lClient.AllText)
        lClient.Send(lClient.Find("Button", "text", "Create"), EventType.Click, "")

        Dim lzQuery As UserQuery = StoredQuery("J51 deleted meanwhile")
        Assert.NotEqual(strQuery, lzQuery.ObjectID)
        Assert.Equal("FIND Laptop", lzQuery.QueryString)
    End Sub

    ''' <summary>J52: Manage Symbolics > New defines the symbolic the query text uses; Apply, then Save As stores it.</summary>
    <Fact>
    Public Sub NewSymbolicIsSavedWithQuery()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/new/cql")
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Server WHERE Name = '$$SRV$$'")
        lClient.Send(lClient.Find("MenuItem", "text", "Manage Symbolics..."), EventType.Click, "")
        lClient.Send(lClient.Find("Button", "text", "New"), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "SRV")
        lClient.Send(lClient.Find("ComboBox", "label", "Type"), EventType.Selection_Changed, "[""1""]")
        lClient.Send(lClient.Find("ComboBox", "label", "Item Type"), EventType.Selection_Changed, "[""TYP:2""]")
        lClient.Send(lClient.Find("Textarea", "label", "'Where' Criteria (CQL)"), EventType.PropertyChange, "Status = 'In Service'")
        lClient.Send(lClient.Find("Button", "text", "Save"), EventType.Click, "")
        lClient.Send(lClient.Find("Button", "text", "Apply"), EventType.Click, "")
        lClient.Send(lClient.Find("MenuItem", "text", "Save As..."), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "J52 one server")
        lClient.Send(lClient.Find("Button", "text", "Create"), EventType.Click, "")

        Dim lzSymbolic As QuerySymbolic = StoredQuery("J52 one server").Symbolics.Item("SRV")
        Assert.Equal(QuerySymbolic.SymbolicType.ItemID, lzSymbolic.Type)
        Assert.Equal("FIND [TYP:2] WHERE Status = 'In Service'", lzSymbolic.GetItemSelectCql)
    End Sub

    ''' <summary>J52: Manage Symbolics > Edit keeps a text symbolic's type; its new prompt is stored with the query.</summary>
    <Fact>
    Public Sub EditedSymbolicKeepsItsType()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/edit/Q:201")
        lClient.Send(lClient.Find("MenuItem", "text", "Manage Symbolics..."), EventType.Click, "")
        Dim strGrid As String = lClient.FindAll(Nothing, "type", "FilterGrid").Last(Function(g) lClient.Components(g).ContainsKey("contextMenu"))
        lClient.Send(strGrid, EventType.Selection_Changed, "[""ENVIRONMENT""]")
        RowMenu(lClient, strGrid, "Edit")
        lClient.Send(lClient.Find("Textbox", "label", "User Prompt"), EventType.PropertyChange, "Which environment?")
        lClient.Send(lClient.Find("Button", "text", "Save"), EventType.Click, "")
        lClient.Send(lClient.Find("Button", "text", "Apply"), EventType.Click, "")
        lClient.Send(lClient.Find("MenuItem", "text", "Save As..."), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "J52 environment copy")
        lClient.Send(lClient.Find("Button", "text", "Create"), EventType.Click, "")

        Dim lzSymbolic As QuerySymbolic = StoredQuery("J52 environment copy").Symbolics.Item("ENVIRONMENT")
        Assert.Equal(QuerySymbolic.SymbolicType.Text, lzSymbolic.Type)
        Assert.Equal("Which environment?", lzSymbolic.UserPrompt)
    End Sub

    ''' <summary>J53: Manage Queries lists the queries of the user's groups; the admin's "show all" adds the others' private ones.</summary>
    <Fact>
    Public Sub ManageQueriesListsOwnAndAll()
        Dim strUserQuery As String = SaveQuery("user", New UserQuery(New PublishingOptions("J53 private of user", "", "", "USR:2", Nothing), UserQuery.QueryType.CQL, "FIND Laptop", Nothing, "", UserQuery.ViewType.Grid))

        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.OpenWindow("queries")
        Dim strGrid As String = lClient.FindAll(Nothing, "type", "FilterGrid").Last
        Assert.Equal({"J53 private of user", "CQL", "Private", "Uma User"}, GridRows(lClient, strGrid)(strUserQuery).Take(4).ToArray)
        Assert.False(GridRows(lClient, strGrid).ContainsKey("Q:201"))

        lClient = TestServer.LoggedOn()
        lClient.OpenWindow("queries")
        strGrid = lClient.FindAll(Nothing, "type", "FilterGrid").Last
        Assert.Equal({"Servers by environment", "CQL", "Public", "Service Desk"}, GridRows(lClient, strGrid)("Q:201").Take(4).ToArray)
        Assert.False(GridRows(lClient, strGrid).ContainsKey(strUserQuery))
        lClient.Send(lClient.Find("CheckBox", "label", "Show all private and public queries"), EventType.Check, "true")
        Assert.True(GridRows(lClient, strGrid).ContainsKey(strUserQuery))
    End Sub

    ''' <summary>J54: Manage Queries > Edit opens the saved query in an editable tab at its edit URL.</summary>
    <Fact>
    Public Sub EditFromManageQueriesOpensEditableTab()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("queries")
        Dim strGrid As String = lClient.FindAll(Nothing, "type", "FilterGrid").Last
        lClient.Send(strGrid, EventType.Selection_Changed, "[""Q:201""]")
        RowMenu(lClient, strGrid, "Edit")

        Assert.Equal("Servers by environment", lClient.Components(lClient.FindAll("Panel", "type", "Panel").Last(Function(p) lClient.Components(p).ContainsKey("tabTooltip")))("tabTooltip"))
        Assert.Equal("FIND Server WHERE Environment = '$$ENVIRONMENT$$' AND NOT Status = 'Retired'", lClient.Components(lClient.Find("Textarea", "type", "Textarea"))("text"))
        Assert.Equal("setUrl", lClient.WindowCalls.Last.Key)
        Assert.Equal("[""/query/edit/q:201""]", lClient.WindowCalls.Last.Value)
        Assert.Equal(True, lClient.Components(lClient.Find("MenuItem", "text", "Save"))("enabled"))
    End Sub

    ''' <summary>J54: a query owned by a group the user may not publish to opens read-only: Save is off, Save As stays.</summary>
    <Fact>
    Public Sub EditOfOthersQueryIsReadOnly()
        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.OpenWindow("query/edit/Q:201")
        Assert.Equal(False, lClient.Components(lClient.Find("MenuItem", "text", "Save"))("enabled"))
        Assert.Equal(True, lClient.Components(lClient.Find("MenuItem", "text", "Save As..."))("enabled"))
    End Sub

    ''' <summary>J55: Manage Queries > Delete asks first; No keeps the query, Yes deletes it and drops its row.</summary>
    <Fact>
    Public Sub DeleteAsksThenDeletes()
        Dim strQuery As String = SaveQuery("admin", New UserQuery(New PublishingOptions("J55 to delete", "", "", "USR:1", Nothing), UserQuery.QueryType.CQL, "FIND Server", Nothing, "", UserQuery.ViewType.Grid))
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("queries")
        Dim strGrid As String = lClient.FindAll(Nothing, "type", "FilterGrid").Last
        lClient.Send(strGrid, EventType.Selection_Changed, "[""" & strQuery & """]")

        RowMenu(lClient, strGrid, "Delete")
        lClient.Send("", EventType.No_Pressed, ConfirmId(lClient))
        Assert.NotNull(StoredQuery("J55 to delete"))

        RowMenu(lClient, strGrid, "Delete")
        lClient.Send("", EventType.Yes_Pressed, ConfirmId(lClient))
        Assert.Null(StoredQuery("J55 to delete"))
        Assert.False(GridRows(lClient, strGrid).ContainsKey(strQuery))
    End Sub

    ''' <summary>J56: the results grid of a run query exports as shown (pinned column first, hidden one left out) to CSV and XLS.</summary>
    <Fact>
    Public Sub GridExportsVisibleColumns()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/new/cql")
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Server WHERE Name IN ('srv-web-01', 'srv-host-01')")
        lClient.Send(lClient.Find("SplitButton", "text", "Run"), EventType.Click, "")
        Dim strGrid As String = lClient.Find("SuperGrid", "type", "SuperGrid")
        Dim strToolbar As String = Children(lClient, Parent(lClient, strGrid)).First(Function(c) Prop(lClient, c, "type") = "Toolbar")
        Dim strColumns As String = Prop(lClient, Children(lClient, strToolbar).First(Function(c) Prop(lClient, c, "text") = "Select Columns"), "menu")
        lClient.Send(Children(lClient, strColumns).First(Function(c) Prop(lClient, c, "text") = "Unique ID"), EventType.Uncheck, "false")
        Dim strPins As String = Prop(lClient, Children(lClient, strToolbar).First(Function(c) Prop(lClient, c, "text") = "Pin Columns"), "menu")
        lClient.Send(Children(lClient, strPins).First(Function(c) Prop(lClient, c, "text") = "Name"), EventType.Check, "true")

        Dim lzExport = Function(rstrTip As String) As String
                           lClient.Send(Children(lClient, strToolbar).First(Function(c) Prop(lClient, c, "toolTipText") = rstrTip), EventType.Click, "")
                           Assert.Equal("download", lClient.WindowCalls.Last.Key)
                           Dim intStatus As Integer
                           Dim strFile As String = lClient.GetPage(CStr(CType(New System.Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(lClient.WindowCalls.Last.Value), Object())(0)), intStatus)
                           Assert.Equal(200, intStatus)
                           Return strFile
                       End Function
        Dim lzLines As String() = lzExport("Export to CSV").Trim(ChrW(&HFEFF)).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.StartsWith("Name,ID,Item,Type,Bucket,Owner,Created,Updated,Status,", lzLines(0))
        Assert.Equal({"srv-web-01", "CI:101", "Server [srv-web-01]"}, lzLines(1).Split(","c).Take(3).ToArray)
        Assert.Equal(3, lzLines.Length)
        Assert.Contains("<Data ss:Type=""String"">srv-host-01</Data>", lzExport("Export to Excel"))
    End Sub

    ''' <summary>J57: a pie chart of the results grouped on a field; a double-clicked segment lists its items.</summary>
    <Fact>
    Public Sub ChartGroupsAndDrillsDown()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/new/cql")
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Server WHERE Name IN ('srv-web-01', 'srv-host-01')")
        lClient.Send(lClient.Find("SplitButton", "text", "Run"), EventType.Click, "")
        Choose(lClient, "Pie Chart")
        Choose(lClient, "Virtual", True)
        Dim strChart As String = lClient.Find("Chart", "type", "Chart")
        Assert.Equal("Pie", Prop(lClient, strChart, "chartType"))
        Assert.Contains("""rows"":[[""Physical"",""1""],[""Virtual"",""1""]]", New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(lClient.Components(strChart)("data")))

        lClient.Send(strChart, EventType.Double_Click, "Physical")
        Assert.Equal("List generated from Chart", Prop(lClient, lClient.Find("Panel", "tabTooltip", "List generated from Chart"), "tabTooltip"))
        Dim strList As String = lClient.FindAll("FilterGrid", "type", "FilterGrid").Last(Function(g) GridRows(lClient, g).Count > 0)
        Assert.Equal({"CI:102"}, GridRows(lClient, strList).Keys.ToArray)
    End Sub

    ''' <summary>J57 with J51: the chart settings and the chart view are saved with the query and come back when it runs.</summary>
    <Fact>
    Public Sub ChartSettingsAreSavedWithQuery()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("query/new/cql")
        lClient.Send(lClient.Find("Textarea", "type", "Textarea"), EventType.PropertyChange, "FIND Server")
        lClient.Send(lClient.Find("SplitButton", "text", "Run"), EventType.Click, "")
        Dim strChartPanel As String = lClient.Find("Panel", "titleHtml", "Chart")
        lClient.Send(Parent(lClient, strChartPanel), EventType.Tab_Selected, strChartPanel)
        Choose(lClient, "Bar Chart")
        Choose(lClient, "Virtual", True)
        lClient.Send(lClient.Find("MenuItem", "text", "Save As..."), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Name"), EventType.PropertyChange, "J57 servers chart")
        lClient.Send(lClient.Find("Button", "text", "Create"), EventType.Click, "")

        Dim lzQuery As UserQuery = StoredQuery("J57 servers chart")
        Assert.Equal(UserQuery.ViewType.Chart, lzQuery.DefaultView)
        Assert.Equal(ChartUserConfig.ChartType.BarChart, lzQuery.ChartConfig.Type)
        Assert.Equal("FLD:U$VIRTUAL", lzQuery.ChartConfig.GroupByField1)

        lClient.OpenWindow("query/run/" & lzQuery.ObjectID)
        Dim strChart As String = lClient.Find("Chart", "type", "Chart")
        Assert.Equal("Bar", Prop(lClient, strChart, "chartType"))
        Assert.Contains("""name"":""FLD:U$VIRTUAL""", New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(lClient.Components(strChart)("data")))
    End Sub

#Region " Helpers "

    ''' <summary>A stand-in session logged on as a seed user (its store is the running application's).</summary>
    Private Shared Function StandIn(rstrUser As String) As ZalvaRen.Weltavel.UI.Session
        Dim lzError As New ErrorInfo
        Dim lzSession As New ZalvaRen.Weltavel.UI.Session
        lzSession.Connect("localhost", 1, "localhost", 1, "localhost", 1, "localhost", 1, lzError)
        lzSession.Logon("WELTAVEL", rstrUser, rstrUser, "INMEMORY", lzError)
        Return lzSession
    End Function

    ''' <summary>The saved query of that name as the stand-in holds it (Nothing when there is none).</summary>
    Private Shared Function StoredQuery(rstrName As String) As UserQuery
        Dim lzItems As PublishableItemCollection = Nothing
        StandIn("admin").GetPublishableItemsByOwner(PublishableItemTypeFlags.UserQuery, New KeyList, lzItems, New ErrorInfo)
        Return lzItems.OfType(Of UserQuery).FirstOrDefault(Function(q) q.PublishingOptions.Name = rstrName)
    End Function

    ''' <summary>Saves a new query through the stand-in as a seed user (test data); returns its ID.</summary>
    Private Shared Function SaveQuery(rstrUser As String, rzQuery As UserQuery) As String
        Assert.Equal(0, StandIn(rstrUser).CreatePublishableItem(rzQuery, Nothing, New ErrorInfo))
        Return rzQuery.ObjectID
    End Function

    ''' <summary>Right-clicks the selected rows of a grid and clicks the entry of its row menu.</summary>
    Private Shared Sub RowMenu(rClient As WaspClient, rstrGridId As String, rstrEntry As String)
        Dim strMenu As String = Prop(rClient, rstrGridId, "contextMenu")
        rClient.Send(strMenu, EventType.Before_Dropdown, "")
        Dim lzItems = CType(rClient.Components(strMenu)("children"), List(Of String))
        rClient.Send(lzItems.First(Function(i) Prop(rClient, i, "text") = rstrEntry), EventType.Click, "")
    End Sub

    ''' <summary>The rows a grid shows now (key -> values), replayed from the calls the browser got.</summary>
    Private Shared Function GridRows(rClient As WaspClient, rstrGridId As String) As Dictionary(Of String, String())
        Dim lzJson As New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
        Dim lzRows As New Dictionary(Of String, String())
        Dim lzRow = Function(rRow As Object) As KeyValuePair(Of String, String())
                        Dim lzDict = CType(rRow, Dictionary(Of String, Object))
                        Return New KeyValuePair(Of String, String())(CStr(lzDict("key")), CType(lzDict("values"), IEnumerable).Cast(Of Object).Select(Function(v) Convert.ToString(v)).ToArray)
                    End Function
        For Each lCall In rClient.ComponentCalls.Where(Function(c) c(0) = rstrGridId)
            Dim lzArgs = CType(lzJson.DeserializeObject(lCall(2)), IEnumerable).Cast(Of Object).ToArray
            Select Case lCall(1)
                Case "setStore", "setRows"
                    lzRows.Clear()
                    Dim lzList = If(lCall(1) = "setStore", CType(lzArgs(0), Dictionary(Of String, Object))("rows"), lzArgs(0))
                    For Each lzItem In CType(lzList, IEnumerable)
                        Dim lzPair = lzRow(lzItem)
                        lzRows(lzPair.Key) = lzPair.Value
                    Next
                Case "addRow", "updateRow"
                    Dim lzPair = lzRow(lzArgs(If(lCall(1) = "addRow", 0, 1)))
                    lzRows(lzPair.Key) = lzPair.Value
                Case "removeRow"
                    lzRows.Remove(CStr(lzArgs(0)))
            End Select
        Next
        Return lzRows
    End Function

    ''' <summary>The id of the last confirm box the browser was told to show.</summary>
    Private Shared Function ConfirmId(rClient As WaspClient) As String
        Dim lzJson As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim lzArgs = CType(lzJson.DeserializeObject(rClient.WindowCalls.Last(Function(c) c.Key = "confirm").Value), IEnumerable).Cast(Of Object).ToArray
        Return CStr(lzArgs(3))
    End Function

    ''' <summary>A property the browser was given for a component, as text ("" when never set).</summary>
    Private Shared Function Prop(rClient As WaspClient, rstrId As String, rstrName As String) As String
        Dim lValue As Object = Nothing
        rClient.Components(rstrId).TryGetValue(rstrName, lValue)
        Return Convert.ToString(lValue)
    End Function

    ''' <summary>The ids of a component's children.</summary>
    Private Shared Function Children(rClient As WaspClient, rstrId As String) As List(Of String)
        Return CType(rClient.Components(rstrId)("children"), List(Of String))
    End Function

    ''' <summary>The id of the component holding that one.</summary>
    Private Shared Function Parent(rClient As WaspClient, rstrId As String) As String
        Return rClient.Components.First(Function(c) CType(c.Value("children"), List(Of String)).Contains(rstrId)).Key
    End Function

    ''' <summary>The last (or first) combo box offering an entry with that text, and that entry's key.</summary>
    Private Shared Function ComboEntry(rClient As WaspClient, rstrText As String, ByRef rstrKey As String, Optional rblnFirst As Boolean = False) As String
        Dim lzCombos As IEnumerable(Of String) = rClient.FindAll("ComboBox", "type", "ComboBox")
        For Each strId As String In If(rblnFirst, lzCombos, lzCombos.Reverse)
            Dim lItems As Object = Nothing
            If Not rClient.Components(strId).TryGetValue("items", lItems) OrElse lItems Is Nothing Then Continue For
            For Each lzItem As Dictionary(Of String, Object) In CType(lItems, IEnumerable)
                If CStr(lzItem("text")) = rstrText Then
                    rstrKey = CStr(lzItem("key"))
                    Return strId
                End If
            Next
        Next
        Throw New KeyNotFoundException("combo entry " & rstrText)
    End Function

    ''' <summary>Picks the entry with that text in the last (or first) combo box offering it.</summary>
    Private Shared Sub Choose(rClient As WaspClient, rstrText As String, Optional rblnFirst As Boolean = False)
        Dim strKey As String = Nothing
        Dim strCombo As String = ComboEntry(rClient, rstrText, strKey, rblnFirst)
        rClient.Send(strCombo, EventType.Selection_Changed, "[""" & strKey & """]")
    End Sub

#End Region

End Class
