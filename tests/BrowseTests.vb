Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp

''' <summary>Find and browse (J13-J24).</summary>
Public Class BrowseTests

    Private Shared ReadOnly mJson As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    ''' <summary>The browser id of a tree node (or a diagram node) the server sent with this key.</summary>
    Private Shared Function NodeId(rClient As WaspClient, rKey As String) As String
        For intCall As Integer = rClient.ComponentCalls.Count - 1 To 0 Step -1
            Dim strId As String = FindKeyed(mJson.DeserializeObject(rClient.ComponentCalls(intCall)(2)), rKey)
            If strId IsNot Nothing Then Return strId
        Next
        Throw New KeyNotFoundException("node " & rKey)
    End Function

    Private Shared Function FindKeyed(rValue As Object, rKey As String) As String
        If TypeOf rValue Is Dictionary(Of String, Object) Then
            Dim lDict = CType(rValue, Dictionary(Of String, Object))
            If lDict.ContainsKey("key") AndAlso lDict.ContainsKey("id") AndAlso String.Equals(CStr(lDict("key")), rKey, StringComparison.OrdinalIgnoreCase) Then Return CStr(lDict("id"))
            For Each lChild In lDict.Values
                Dim strId As String = FindKeyed(lChild, rKey)
                If strId IsNot Nothing Then Return strId
            Next
        ElseIf TypeOf rValue Is Object() Then
            For Each lChild In CType(rValue, Object())
                Dim strId As String = FindKeyed(lChild, rKey)
                If strId IsNot Nothing Then Return strId
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>The row keys a grid shows (its last setStore / setRows, then addRow / removeRow).</summary>
    Private Shared Function GridKeys(rClient As WaspClient, rGridId As String) As List(Of String)
        Dim lKeys As New List(Of String)
        For Each lCall In rClient.ComponentCalls
            If lCall(0) <> rGridId Then Continue For
            Dim lArgs = CType(mJson.DeserializeObject(lCall(2)), Object())
            Select Case lCall(1)
                Case "setStore"
                    lKeys = (From lRow In CType(CType(lArgs(0), Dictionary(Of String, Object))("rows"), Object()) Select CStr(CType(lRow, Dictionary(Of String, Object))("key"))).ToList
                Case "setRows"
                    lKeys = (From lRow In CType(lArgs(0), Object()) Select CStr(CType(lRow, Dictionary(Of String, Object))("key"))).ToList
                Case "addRow"
                    lKeys.Add(CStr(CType(lArgs(0), Dictionary(Of String, Object))("key")))
                Case "removeRow"
                    lKeys.Remove(CStr(lArgs(0)))
            End Select
        Next
        Return lKeys
    End Function

    ''' <summary>The error dialogs' texts (message and details) the server has shown.</summary>
    Private Shared Function Errors(rClient As WaspClient) As String
        Dim lText As New System.Text.StringBuilder
        For Each lPair In rClient.Components
            If lPair.Value.ContainsKey("html") AndAlso CStr(lPair.Value("html")).Contains("Message ID") Then
                lText.AppendLine(Net.WebUtility.HtmlDecode(Regex.Replace(CStr(lPair.Value("html")), "<[^>]*>", " ")))
            End If
        Next
        Return lText.ToString
    End Function

    ''' <summary>Opens a context menu on a row / node key and clicks the entry with this text.</summary>
    Private Shared Sub ClickMenu(rClient As WaspClient, rMenuId As String, rKey As String, rText As String)
        rClient.Send(rMenuId, EventType.Before_Dropdown, rKey)
        Dim strItem As String = CType(rClient.Components(rMenuId)("children"), List(Of String)).First(
            Function(i) rClient.Components.ContainsKey(i) AndAlso rClient.Components(i).ContainsKey("text") AndAlso CStr(rClient.Components(i)("text")) = rText)
        rClient.Send(strItem, EventType.Click, "")
    End Sub

    ''' <summary>The URL the browser was last told to show.</summary>
    Private Shared Function LastUrl(rClient As WaspClient) As String
        Return CStr(CType(mJson.DeserializeObject(rClient.WindowCalls.Last(Function(c) c.Key = "setUrl").Value), Object())(0))
    End Function

    ''' <summary>The row keys of every grid showing rows, joined per grid by ",".</summary>
    Private Shared Function AllGridKeys(rClient As WaspClient) As List(Of String)
        Return (From strId In rClient.FindAll("FilterGrid", "type", "FilterGrid") Select String.Join(",", GridKeys(rClient, strId))).ToList
    End Function

    ''' <summary>The grid of the window that shows a row with this key (the last one created).</summary>
    Private Shared Function GridWith(rClient As WaspClient, rKey As String) As String
        Return rClient.FindAll("FilterGrid", "type", "FilterGrid").Last(Function(g) GridKeys(rClient, g).Contains(rKey))
    End Function

    ''' <summary>Opens a new window of a seed user's session on a route (the calls of earlier windows forgotten).</summary>
    Private Shared Function Open(rUser As String, rPath As String) As WaspClient
        Dim lClient As WaspClient = TestServer.LoggedOn(rUser)
        lClient.ComponentCalls.Clear()
        lClient.OpenWindow(rPath)
        Return lClient
    End Function

    ''' <summary>Opens the Item Explorer with a bucket's item type selected.</summary>
    Private Shared Function OpenExplorer(rUser As String, rBucketType As String) As WaspClient
        Dim lClient As WaspClient = Open(rUser, "itemexplorer")
        lClient.Send(lClient.FindAll("FilterTree", "type", "FilterTree").First, EventType.Selection_Changed, "[""" & NodeId(lClient, rBucketType) & """]")
        Return lClient
    End Function

    ''' <summary>Selects rows of a grid and clicks an entry of its row context menu.</summary>
    Private Shared Sub RowMenu(rClient As WaspClient, rGrid As String, rKeys As String(), rText As String)
        rClient.Send(rGrid, EventType.Selection_Changed, mJson.Serialize(rKeys))
        rClient.WindowCalls.Clear()
        ClickMenu(rClient, CStr(rClient.Components(rGrid)("contextMenu")), rKeys(0), rText)
    End Sub

    ''' <summary>J13: the toolbar search opens an item by ID or UID, lists several matches, else searches full text.</summary>
    <Fact>
    Public Sub QuickSearch()
        Dim lClient As WaspClient = Open("admin", "")
        Dim strSearch As String = lClient.Find("Textbox", "cue", "Search for...")
        lClient.Send(strSearch, EventType.Enter_Pressed, "SRV-0001")
        Assert.Equal("/item/display/ci:101", LastUrl(lClient))
        lClient.Send(strSearch, EventType.Enter_Pressed, "civ:105")
        Assert.Equal("/item/display/civ:105", LastUrl(lClient))
        lClient.Send(strSearch, EventType.Enter_Pressed, "Web server runbook")
        Assert.Contains("CIS:104,CIV:105,CIV:106", AllGridKeys(lClient))
        lClient.Send(strSearch, EventType.Enter_Pressed, "hypervisor")
        Assert.Equal("/search/hypervisor", LastUrl(lClient))
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J14: the Item Explorer lists a type's items of a bucket, and a stem's versions.</summary>
    <Fact>
    Public Sub ItemExplorer()
        Dim lClient As WaspClient = OpenExplorer("admin", "BKT:1/TYP:2")
        Assert.Contains(AllGridKeys(lClient), Function(k) k.Split(","c).Contains("CI:101") AndAlso k.Split(","c).Contains("CI:102"))
        lClient.Send(lClient.FindAll("FilterTree", "type", "FilterTree").First, EventType.Selection_Changed, "[""" & NodeId(lClient, "BKT:1/TYP:4") & """]")
        lClient.Send(GridWith(lClient, "CIS:104"), EventType.Selection_Changed, "[""CIS:104""]")
        Assert.Contains("CIV:105,CIV:106", AllGridKeys(lClient))
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J15: tree menu "Simple query" on a type, a condition on the name, Enter.</summary>
    <Fact>
    Public Sub SimpleQueryWithinType()
        Dim lClient As WaspClient = Open("admin", "itemexplorer")
        Dim strTree As String = lClient.FindAll("FilterTree", "type", "FilterTree").First
        ClickMenu(lClient, CStr(lClient.Components(strTree)("nodeContextMenu")), "BKT:1/TYP:2", "Simple query")
        Dim strValue As String = lClient.FindAll("Textbox", "changeEventEnabled", "true").Last
        lClient.Send(strValue, EventType.Input, "srv-web")
        lClient.Send(strValue, EventType.Enter_Pressed, "srv-web")
        Assert.Contains("CI:101", AllGridKeys(lClient))
        Assert.DoesNotContain("CI:102", String.Join(";", AllGridKeys(lClient)))
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J16: SEARCH/ route shows the hits as links; a link displays the item.</summary>
    <Fact>
    Public Sub FullTextSearch()
        Dim lClient As WaspClient = Open("admin", "search/srv-web-01")
        Dim strResults As String = lClient.FindAll("HtmlArea", "type", "HtmlArea").Last(Function(h) lClient.Components(h).ContainsKey("html") AndAlso CStr(lClient.Components(h)("html")).Contains("data-link=""DISPLAY|"))
        Dim strHtml As String = CStr(lClient.Components(strResults)("html"))
        Assert.Contains("DISPLAY|CI:101", strHtml)
        Assert.Contains("DISPLAY|CIV:105", strHtml)
        Assert.DoesNotContain("DISPLAY|CI:103", strHtml)
        lClient.Send(strResults, EventType.Link_Click, "DISPLAY|CIV:105")
        Assert.Equal("/item/display/civ:105", LastUrl(lClient))
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J17: Query menu / QUERY/RUN/everything... lists what the user owns (also as a bare user) or is assigned.</summary>
    <Fact>
    Public Sub OwnedByAndAssignedToMe()
        Dim lClient As WaspClient = Open("user", "")
        lClient.Send(lClient.Find("MenuItem", "text", "Find everything owned by me"), EventType.Click, "")
        Assert.Equal("/query/run/everythingownedbyme", LastUrl(lClient))
        Assert.Contains("CI:103", AllGridKeys(lClient))
        Open("user", "query/run/everythingassignedtome")
        Assert.Contains("CI:103", AllGridKeys(lClient))
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J18: the Home tab's queues list workflow items assigned to the user / the group; a row previews.</summary>
    <Fact>
    Public Sub WorkflowQueues()
        Dim lClient As WaspClient = Open("user", "")
        Dim lQueues = lClient.FindAll("FilterGrid", "type", "FilterGrid").Where(Function(g) GridKeys(lClient, g).Count = 1).ToList
        Assert.Equal(2, lQueues.Count)
        lClient.Send(lQueues(0), EventType.Selection_Changed, mJson.Serialize(GridKeys(lClient, lQueues(0))))
        Dim strPreview As String = lClient.Find("Panel", "titleHtml", "Preview")
        lClient.Send(strPreview, EventType.Expand, "")
        lClient.Send(strPreview, EventType.Collapse, "")
        Assert.Contains("ThinkPad T14", lClient.AllText)
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J19: row menu "List" opens the selected items in a list tab.</summary>
    <Fact>
    Public Sub ListSelected()
        Dim lClient As WaspClient = OpenExplorer("admin", "BKT:1/TYP:2")
        Dim strGrid As String = GridWith(lClient, "CI:101")
        Dim intBefore As Integer = AllGridKeys(lClient).Where(Function(k) k = "CI:102,CI:101").Count
        RowMenu(lClient, strGrid, {"CI:101", "CI:102"}, "List")
        Assert.Equal(intBefore + 1, AllGridKeys(lClient).Where(Function(k) k = "CI:102,CI:101").Count)
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J20: row menu "List related Items" lists the item and what it links with.</summary>
    <Fact>
    Public Sub ListRelated()
        Dim lClient As WaspClient = OpenExplorer("admin", "BKT:1/TYP:2")
        RowMenu(lClient, GridWith(lClient, "CI:101"), {"CI:101"}, "List related Items")
        Assert.Contains("CIV:105,CIV:106,CI:102,CI:101", AllGridKeys(lClient))
        Assert.Contains("Items related to Server", lClient.AllText)
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J21: row menu "List Versions of Stem".</summary>
    <Fact>
    Public Sub ListVersionsOfStem()
        Dim lClient As WaspClient = OpenExplorer("admin", "BKT:1/TYP:4")
        RowMenu(lClient, GridWith(lClient, "CIS:104"), {"CIS:104"}, "List Versions of Stem")
        Assert.Equal(2, AllGridKeys(lClient).Where(Function(k) k = "CIV:105,CIV:106").Count)
        Assert.Contains("Versions of Document", lClient.AllText)
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J22: row menu "Display Stem" on a version opens its stem.</summary>
    <Fact>
    Public Sub DisplayStemOfVersion()
        Dim lClient As WaspClient = OpenExplorer("admin", "BKT:1/TYP:4")
        lClient.Send(GridWith(lClient, "CIS:104"), EventType.Selection_Changed, "[""CIS:104""]")
        RowMenu(lClient, GridWith(lClient, "CIV:106"), {"CIV:106"}, "Display Stem")
        Assert.Equal("/item/display/cis:104", LastUrl(lClient))
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J23: ITEM/EXPLORE/ on a stem: its versions, their links; Set Root moves the tree.</summary>
    <Fact>
    Public Sub ExploreRelationships()
        Dim lClient As WaspClient = Open("admin", "item/explore/cis:104")
        Dim strTree As String = lClient.FindAll("FilterTree", "type", "FilterTree").Last
        lClient.Send(strTree, EventType.Expand, NodeId(lClient, "/CIS:104/VERSIONS"))
        lClient.Send(strTree, EventType.Expand, NodeId(lClient, "/CIS:104/VERSIONS/CIV:106"))
        lClient.Send(strTree, EventType.Expand, NodeId(lClient, "/CIS:104/VERSIONS/CIV:106/VLK:2:F"))
        NodeId(lClient, "/CIS:104/VERSIONS/CIV:105")
        NodeId(lClient, "/CIS:104/VERSIONS/CIV:106/VLK:2:F/CI:101")
        ClickMenu(lClient, CStr(lClient.Components(strTree)("nodeContextMenu")), "/CIS:104/VERSIONS/CIV:106/VLK:2:F/CI:101", "Set Root")
        Assert.Equal("/item/explore/ci:101", LastUrl(lClient))
        NodeId(lClient, "/CI:101/VLK:1:F")
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J24: ITEM/PEDIGREE/ draws the versions with their succession; double-click displays one.</summary>
    <Fact>
    Public Sub VersionPedigree()
        Dim lClient As WaspClient = Open("admin", "item/pedigree/cis:104/civ:106")
        Dim strDiagram As String = lClient.FindAll("DrawingSurface", "type", "DrawingSurface").Last
        Dim strDraw As String = lClient.ComponentCalls.Last(Function(c) c(0) = strDiagram AndAlso c(1) = "draw")(2)
        Assert.Contains("""from"":""CIV:105"",""to"":""CIV:106""", strDraw)
        lClient.Send(strDiagram, EventType.Double_Click, "CIV:105")
        Assert.Equal("/item/display/civ:105", LastUrl(lClient))
        Assert.Equal("", Errors(lClient))
    End Sub

    ''' <summary>J16 rule: a "within" part like status(Draft) is resolved to the status and narrows the hits.</summary>
    <Fact>
    Public Sub FullTextSearchWithinStatus()
        Dim lClient As WaspClient = Open("admin", "search/procedure/status(Draft)")
        Dim strText As String = lClient.AllText
        Assert.Contains("DISPLAY|CIV:106", strText)
        Assert.DoesNotContain("DISPLAY|CIV:105", strText)
    End Sub

    ''' <summary>J24 error path: a pedigree of an item that is no stem reports CWG131E and opens no tab.</summary>
    <Fact>
    Public Sub VersionPedigreeOfNoStem()
        Dim lClient As WaspClient = Open("admin", "item/pedigree/ci:101")
        Assert.Contains("CWG131E", Errors(lClient))
        Assert.DoesNotContain(lClient.ComponentCalls, Function(c) c(1) = "draw")
    End Sub

End Class
