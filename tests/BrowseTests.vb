Imports ZalvaRen.Wasp

''' <summary>Find and browse.</summary>
Public Class BrowseTests

    ''' <summary>How many live grids show rows with all these keys.</summary>
    Private Shared Function GridsWith(rClient As WaspClient, ParamArray rKeys As String()) As Integer
        Return rClient.Grids.Where(Function(g) rKeys.All(AddressOf rClient.GridRows(g).ContainsKey)).Count
    End Function

    ''' <summary>The toolbar search opens an item by ID or UID, lists several matches, else searches full text.</summary>
    <Fact>
    Public Sub QuickSearch()
        Dim lClient As WaspClient = TestServer.Open("")
        Dim strSearch As String = lClient.Find("Textbox", "cue", "Search for...")
        lClient.Send(strSearch, EventType.Enter_Pressed, "SRV-0001")
        Assert.Equal("/item/display/ci:101", lClient.LastUrl)
        lClient.Send(strSearch, EventType.Enter_Pressed, "civ:105")
        Assert.Equal("/item/display/civ:105", lClient.LastUrl)
        lClient.Send(strSearch, EventType.Enter_Pressed, "Web server runbook")
        Assert.NotNull(lClient.GridWith("CIS:104", "CIV:105", "CIV:106"))
        lClient.Send(strSearch, EventType.Enter_Pressed, "hypervisor")
        Assert.Equal("/search/hypervisor", lClient.LastUrl)
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>The Item Explorer lists a type's items of a bucket, and a stem's versions.</summary>
    <Fact>
    Public Sub ItemExplorer()
        Dim lClient As WaspClient = TestServer.OpenExplorer("BKT:1/TYP:2")
        Assert.NotNull(lClient.GridWith("CI:101", "CI:102"))
        lClient.SendNode("BKT:1/TYP:4", EventType.Selection_Changed)
        lClient.Send(lClient.GridWith("CIS:104"), EventType.Selection_Changed, "[""CIS:104""]")
        Assert.NotNull(lClient.GridWith("CIV:105", "CIV:106"))
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>Tree menu "Simple query" on a type, a condition on the name, Enter.</summary>
    <Fact>
    Public Sub SimpleQueryWithinType()
        Dim lClient As WaspClient = TestServer.Open("itemexplorer")
        Dim strTree As String = lClient.FindAll("FilterTree", "type", "FilterTree").First
        lClient.ContextMenu(lClient.Prop(strTree, "nodeContextMenu"), "BKT:1/TYP:2", "Simple query")
        Dim strValue As String = lClient.FindAll("Textbox", "changeEventEnabled", "true").Last
        lClient.Send(strValue, EventType.Input, "srv-web")
        lClient.Send(strValue, EventType.Enter_Pressed, "srv-web")
        Assert.NotNull(lClient.GridWith("CI:101"))
        Assert.Null(lClient.GridWith("CI:102"))
        Assert.Equal("", lClient.Errors)
        ' A condition on Bucket after one on Status offers buckets, not statuses.
        lClient.Choose("Status")
        lClient.Choose("Bucket")
        Dim lKeys = lClient.FindAll("CheckBox", "type", "CheckBox").Select(Function(id) lClient.Prop(id, "key"))
        Assert.Contains("BKT:1", lKeys)
        Assert.DoesNotContain("STA:1", lKeys)
    End Sub

    ''' <summary>SEARCH/ route shows the hits as links; a link displays the item.</summary>
    <Fact>
    Public Sub FullTextSearch()
        Dim lClient As WaspClient = TestServer.Open("search/srv-web-01")
        Dim strResults As String = lClient.FindAll("HtmlArea", "type", "HtmlArea").Last(Function(h) lClient.Prop(h, "html").Contains("data-link=""DISPLAY|"))
        Dim strHtml As String = lClient.Prop(strResults, "html")
        Assert.Contains("DISPLAY|CI:101", strHtml)
        Assert.Contains("DISPLAY|CIV:105", strHtml)
        Assert.DoesNotContain("DISPLAY|CI:103", strHtml)
        lClient.Send(strResults, EventType.Link_Click, "DISPLAY|CIV:105")
        Assert.Equal("/item/display/civ:105", lClient.LastUrl)
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>Query menu / QUERY/RUN/everything... lists what the user owns (also as a bare user) or is assigned.</summary>
    <Fact>
    Public Sub OwnedByAndAssignedToMe()
        Dim lClient As WaspClient = TestServer.Open("", "user")
        lClient.Click("Find everything owned by me", "MenuItem")
        Assert.Equal("/query/run/everythingownedbyme", lClient.LastUrl)
        Assert.NotNull(lClient.GridWith("CI:103"))
        TestServer.Open("query/run/everythingassignedtome", "user")
        Assert.NotNull(lClient.GridWith("CI:103"))
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>The Home tab's queues list workflow items assigned to the user / to the group itself (to its
    ''' members too while "Include items individually assigned" is ticked); a row previews.</summary>
    <Fact>
    Public Sub WorkflowQueues()
        Dim strName As String = "srv-queue-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        TestServer.UpdateItem(TestServer.NewItem("TYP:2", strName), "FLD:O$CIASSIGNEE", "GRP:1/")
        Dim lClient As WaspClient = TestServer.Open("", "user")
        Dim lQueues As List(Of String) = lClient.FindAll(Nothing, "userClass", "weltavel-queue-itemslist")
        Assert.Equal(2, lQueues.Count)
        ' The grid and key of each row of a queue that shows the text (among what other tests assign; rows are keyed by position).
        Dim lzRowsWith = Function(rstrQueue As String, rstrText As String) (From strGrid In lClient.Grids, lRow In lClient.GridRows(strGrid)
                                                                             Where lClient.Under(strGrid, rstrQueue) AndAlso lRow.Value.Contains(rstrText)
                                                                             Select strGrid, lRow.Key).ToList
        ' My Queue lists the laptop assigned to the user in the Service Desk; the Group Queue the server assigned to the group.
        Assert.NotEmpty(lzRowsWith(lQueues(0), "Laptop [lt-0042]"))
        Assert.NotEmpty(lzRowsWith(lQueues(1), "Server [" & strName & "]"))
        Assert.Empty(lzRowsWith(lQueues(1), "Laptop [lt-0042]"))
        Dim strMembers As String = lClient.Find("CheckBox", "text", "Include items individually assigned")
        lClient.Send(strMembers, EventType.Check, "true")
        Assert.NotEmpty(lzRowsWith(lQueues(1), "Laptop [lt-0042]"))
        lClient.Send(strMembers, EventType.Check, "false")

        Dim lLaptop = lzRowsWith(lQueues(0), "Laptop [lt-0042]")(0)
        lClient.Send(lLaptop.strGrid, EventType.Selection_Changed, "[""" & lLaptop.Key & """]")
        Dim strPreview As String = lClient.Find("Panel", "titleHtml", "Preview")
        lClient.Send(strPreview, EventType.Expand, "")
        lClient.Send(strPreview, EventType.Collapse, "")
        Assert.Contains("ThinkPad T14", lClient.AllText)
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>Row menu "List" opens the selected items in a list tab.</summary>
    <Fact>
    Public Sub ListSelected()
        Dim lClient As WaspClient = TestServer.OpenExplorer("BKT:1/TYP:2")
        Dim intBefore As Integer = GridsWith(lClient, "CI:101", "CI:102")
        lClient.RowMenu(lClient.GridWith("CI:101"), {"CI:101", "CI:102"}, "List")
        Assert.Equal(intBefore + 1, GridsWith(lClient, "CI:101", "CI:102"))
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>Row menu "List related Items" lists the item and what it links with.</summary>
    <Fact>
    Public Sub ListRelated()
        Dim lClient As WaspClient = TestServer.OpenExplorer("BKT:1/TYP:2")
        lClient.RowMenu(lClient.GridWith("CI:101"), {"CI:101"}, "List related Items")
        Assert.NotNull(lClient.GridWith("CIV:105", "CIV:106", "CI:102", "CI:101"))
        Assert.Contains("Items related to Server", lClient.AllText)
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>Row menu "List Versions of Stem".</summary>
    <Fact>
    Public Sub ListVersionsOfStem()
        Dim lClient As WaspClient = TestServer.OpenExplorer("BKT:1/TYP:4")
        lClient.RowMenu(lClient.GridWith("CIS:104"), {"CIS:104"}, "List Versions of Stem")
        Assert.Equal(2, GridsWith(lClient, "CIV:105", "CIV:106"))
        Assert.Contains("Versions of Document", lClient.AllText)
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>Row menu "Display Stem" on a version opens its stem.</summary>
    <Fact>
    Public Sub DisplayStemOfVersion()
        Dim lClient As WaspClient = TestServer.OpenExplorer("BKT:1/TYP:4")
        lClient.Send(lClient.GridWith("CIS:104"), EventType.Selection_Changed, "[""CIS:104""]")
        lClient.RowMenu(lClient.GridWith("CIV:106"), {"CIV:106"}, "Display Stem")
        Assert.Equal("/item/display/cis:104", lClient.LastUrl)
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>ITEM/EXPLORE/ on a stem: its versions, their links; Set Root moves the tree.</summary>
    <Fact>
    Public Sub ExploreRelationships()
        Dim lClient As WaspClient = TestServer.Open("item/explore/cis:104")
        lClient.SendNode("/CIS:104/VERSIONS", EventType.Expand)
        lClient.SendNode("/CIS:104/VERSIONS/CIV:106", EventType.Expand)
        lClient.SendNode("/CIS:104/VERSIONS/CIV:106/VLK:2:F", EventType.Expand)
        lClient.NodeId("/CIS:104/VERSIONS/CIV:105")
        lClient.NodeId("/CIS:104/VERSIONS/CIV:106/VLK:2:F/CI:101")
        Dim strTree As String = lClient.FindAll("FilterTree", "type", "FilterTree").Last
        lClient.ContextMenu(lClient.Prop(strTree, "nodeContextMenu"), "/CIS:104/VERSIONS/CIV:106/VLK:2:F/CI:101", "Set Root")
        Assert.Equal("/item/explore/ci:101", lClient.LastUrl)
        lClient.NodeId("/CI:101/VLK:1:F")
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>ITEM/PEDIGREE/ draws the versions with their succession; double-click displays one.</summary>
    <Fact>
    Public Sub VersionPedigree()
        Dim lClient As WaspClient = TestServer.Open("item/pedigree/cis:104/civ:106")
        Dim strDiagram As String = lClient.FindAll("DrawingSurface", "type", "DrawingSurface").Last
        Dim strDraw As String = lClient.ComponentCalls.Last(Function(c) c(0) = strDiagram AndAlso c(1) = "draw")(2)
        Assert.Contains("""from"":""CIV:105"",""to"":""CIV:106""", strDraw)
        lClient.Send(strDiagram, EventType.Double_Click, "CIV:105")
        Assert.Equal("/item/display/civ:105", lClient.LastUrl)
        Assert.Equal("", lClient.Errors)
    End Sub

    ''' <summary>A "within" part like status(Draft) is resolved to the status and narrows the hits.</summary>
    <Fact>
    Public Sub FullTextSearchWithinStatus()
        Dim strText As String = TestServer.Open("search/procedure/status(Draft)").AllText
        Assert.Contains("DISPLAY|CIV:106", strText)
        Assert.DoesNotContain("DISPLAY|CIV:105", strText)
    End Sub

    ''' <summary>A pedigree of an item that is no stem reports CWG131E and opens no tab.</summary>
    <Fact>
    Public Sub VersionPedigreeOfNoStem()
        Dim lClient As WaspClient = TestServer.Open("item/pedigree/ci:101")
        Assert.Contains("CWG131E", lClient.Errors)
        Assert.DoesNotContain(lClient.ComponentCalls, Function(c) c(1) = "draw")
    End Sub

End Class
