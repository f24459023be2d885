Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' Item lifecycle (J25-J36): create, new version, copy, create related, display, edit, promote, bulk
''' promote, bulk bucket/owner/assignee, delete, print/report, copy to clipboard; each driven over HTTP
''' as the browser does and checked in the stand-in's store.
''' </summary>
Public Class ItemTests

    Private Shared mSession As ZalvaRen.Weltavel.UI.Session

    ''' <summary>A stand-in session of its own (admin), to read what the jobs stored.</summary>
    Private Shared Function Store() As ZalvaRen.Weltavel.UI.Session
        If mSession Is Nothing Then
            TestServer.EnsureStarted()
            Dim lErr As New ErrorInfo
            Dim lSession As New ZalvaRen.Weltavel.UI.Session
            lSession.Connect("localhost", 1, "localhost", 1, "localhost", 1, "localhost", 1, lErr)
            lSession.Logon("WELTAVEL", "admin", "admin", "INMEMORY", lErr)
            mSession = lSession
        End If
        Return mSession
    End Function

    ''' <summary>The stored item, Nothing when there is none.</summary>
    Private Shared Function GetItem(rObjectId As String) As CIObject
        Dim lItem As CIObject = Nothing
        Store.GetCI(rObjectId, lItem, New ErrorInfo, ge_CIDetail.allAttributes, False, False, Nothing)
        Return lItem
    End Function

    ''' <summary>A new item (server: status New) in Data Centre named rName, stored through the stand-in.</summary>
    Private Shared Function NewItem(rTypeId As String, rName As String) As String
        Dim lItem As CIObject = Nothing
        Dim lErr As New ErrorInfo
        Store.GetNewCI(rTypeId, "BKT:1", lItem, lErr)
        lItem.Fields("FLD:A$CINAME").Value = rName
        If rTypeId = "TYP:2" Then lItem.Fields("FLD:U$HOSTNAME").Value = rName & ".example.org"
        lItem.Fields("FLD:O$CIOWNER").Value = "GRP:1/"
        Assert.True(Store.CreateCI(lItem, Nothing, lErr) <= 4, lErr.ToString)
        Return lItem.ObjectID
    End Function

    ''' <summary>Two new servers.</summary>
    Private Shared Function NewServers(rName As String) As String()
        Return {NewItem("TYP:2", rName & "1"), NewItem("TYP:2", rName & "2")}
    End Function

    ''' <summary>The stored items whose field equals the value.</summary>
    Private Shared Function FindItems(rFieldId As String, rValue As String) As List(Of CIObject)
        Dim lResults As LiveObjects = Nothing
        Dim lQuery As New CIQuery(CIObject.CIObjectType.anyCIType, ge_CIDetail.allAttributes, ge_CIDetail.allAttributes, ge_CIDetail.allAttributes,
                                  New QueryCondition(rFieldId, QueryCondition.QueryOperator.eqEqualTo, rValue), False, False, Nothing, False)
        Store.Query(lQuery, lResults, New ErrorInfo)
        Dim lItems As New List(Of CIObject)
        For i As Integer = 1 To lResults.Count
            lItems.Add(lResults.GetCIObject(i))
        Next
        Return lItems
    End Function

    ''' <summary>The details (all HTML inside) of each error box the window shows.</summary>
    Private Shared Function ErrorBoxes(rClient As WaspClient) As List(Of String)
        Return (From lPair In rClient.Components
                Where CStr(lPair.Value("type")) = "Form" AndAlso Convert.ToString(Prop(rClient, lPair.Key, "titleHtml")) = "Error"
                Select String.Join(" ", From lId In Descendants(rClient, lPair.Key)
                                        Where rClient.Components(lId).ContainsKey("html")
                                        Select Convert.ToString(rClient.Components(lId)("html")))).ToList
    End Function

    Private Shared Iterator Function Descendants(rClient As WaspClient, rId As String) As IEnumerable(Of String)
        For Each lChild As String In CType(rClient.Components(rId)("children"), List(Of String))
            If Not rClient.Components.ContainsKey(lChild) Then Continue For
            Yield lChild
            For Each lId As String In Descendants(rClient, lChild)
                Yield lId
            Next
        Next
    End Function

    ''' <summary>Fails with the error details when an error box or error message was shown after rBefore boxes.</summary>
    Private Shared Sub AssertNoNewErrors(rClient As WaspClient, rBefore As Integer)
        Dim lErrors = ErrorBoxes(rClient)
        Assert.True(lErrors.Count <= rBefore, String.Join(vbLf, lErrors.Skip(rBefore)))
        Dim lMessages = rClient.WindowCalls.Where(Function(c) c.Key = "msgBox" AndAlso c.Value.StartsWith("[""Error""")).Select(Function(c) c.Value).ToList
        Assert.True(lMessages.Count = 0, String.Join(vbLf, lMessages))
    End Sub

    ''' <summary>The input control of a form field: the first child of the box beside the field's label.</summary>
    Private Shared Function Field(rClient As WaspClient, rLabel As String) As String
        Dim lLabel As String = rClient.Find("Label", "html", rLabel)
        Dim lRow = rClient.Components.Values.First(Function(c) CType(c("children"), List(Of String)).Contains(lLabel))
        Dim lChildren = CType(lRow("children"), List(Of String))
        Dim lBox As String = lChildren(lChildren.IndexOf(lLabel) + 1)
        Return CType(rClient.Components(lBox)("children"), List(Of String))(0)
    End Function

    ''' <summary>Types a value into a field and leaves it, as the browser reports it.</summary>
    Private Shared Sub TypeIn(rClient As WaspClient, rLabel As String, rText As String)
        rClient.Send(Field(rClient, rLabel), EventType.Leave, rText)
    End Sub

    ''' <summary>The visible menu item of a menu with the given text.</summary>
    Private Shared Function MenuItem(rClient As WaspClient, rMenuId As String, rText As String) As String
        Return CType(rClient.Components(rMenuId)("children"), List(Of String)).Last(
            Function(id) Convert.ToString(Prop(rClient, id, "text")) = rText AndAlso Not False.Equals(Prop(rClient, id, "visible")))
    End Function

    ''' <summary>A property the browser was given, Nothing when none.</summary>
    Private Shared Function Prop(rClient As WaspClient, rId As String, rName As String) As Object
        If Not rClient.Components.ContainsKey(rId) OrElse Not rClient.Components(rId).ContainsKey(rName) Then Return Nothing
        Return rClient.Components(rId)(rName)
    End Function

    ''' <summary>Clicks the last shown, enabled button with the text.</summary>
    Private Shared Sub Click(rClient As WaspClient, rText As String)
        rClient.Send(ShownButton(rClient, rText), EventType.Click, "")
    End Sub

    Private Shared Function ShownButton(rClient As WaspClient, rText As String) As String
        Return rClient.FindAll("Button", "text", rText).Last(Function(id) Not False.Equals(Prop(rClient, id, "visible")) AndAlso Not False.Equals(Prop(rClient, id, "enabled")))
    End Function

    ''' <summary>Chooses an entry in the last combo box that lists it, as the browser reports a pick.</summary>
    Private Shared Sub Choose(rClient As WaspClient, rKey As String)
        Dim lCombo As String = rClient.FindAll("ComboBox", "type", "ComboBox").Last(
            Function(id) New JavaScriptSerializer().Serialize(Prop(rClient, id, "items")).Contains("""key"":""" & rKey & """"))
        rClient.Send(lCombo, EventType.Selection_Changed, "[""" & rKey & """]")
    End Sub

    ''' <summary>Opens a button's drop-down menu (the item tab's "More") and clicks the items along the path.</summary>
    Private Shared Sub ClickMenu(rClient As WaspClient, rButtonText As String, ParamArray rPath As String())
        Dim lButton As String = ShownButton(rClient, rButtonText)
        rClient.Send(lButton, EventType.Before_Dropdown, "")
        ClickPath(rClient, CStr(rClient.Components(lButton)("menu")), rPath)
    End Sub

    Private Shared Sub ClickPath(rClient As WaspClient, rMenuId As String, rPath As String())
        Dim lItem As String = rMenuId
        For i As Integer = 0 To rPath.Length - 1
            lItem = MenuItem(rClient, rMenuId, rPath(i))
            If i < rPath.Length - 1 Then rMenuId = CStr(rClient.Components(lItem)("subMenu"))
        Next
        rClient.Send(lItem, EventType.Click, "")
    End Sub

    ''' <summary>Opens a new window on the display tab of an item.</summary>
    Private Shared Function Display(rObjectId As String) As WaspClient
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("item/display/" & rObjectId)
        Return lClient
    End Function

    <Fact>
    Public Sub CreateFromToolbarMenuStoresOwnerAsHomeGroupAndUser()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("")
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickMenu(lClient, "Create", "Server", "in Data Centre")
        TypeIn(lClient, "Name", "srv-new-01")
        TypeIn(lClient, "Host name", "srv-new-01.example.org")
        Click(lClient, "Save")
        AssertNoNewErrors(lClient, lBefore)

        Dim lItem As CIObject = Assert.Single(FindItems("FLD:A$CINAME", "srv-new-01"))
        Assert.Equal("TYP:2", lItem.CIType)
        Assert.Equal("BKT:1", lItem.CIBucket)
        Assert.Equal("srv-new-01.example.org", lItem.Fields("FLD:U$HOSTNAME").Value)
        ' The form makes the "[ME]" default the home group and user, the form "owned by me" looks for.
        Assert.Equal("GRP:1/USR:1", lItem.Fields("FLD:O$CIOWNER").Value)
        Assert.Equal("STS:1", lItem.Fields("FLD:O$CISTATUS").Value)

        ' So "Find everything owned by me" lists it.
        Dim lCalls As Integer = lClient.ComponentCalls.Count
        ClickPath(lClient, CStr(lClient.Components(ShownButton(lClient, "Query"))("menu")), {"Find everything owned by me"})
        Assert.Contains(lClient.ComponentCalls.Skip(lCalls), Function(c) c(1) = "setStore" AndAlso c(2).Contains(lItem.ObjectID))
    End Sub

    <Fact>
    Public Sub CreateNewVersionFromRoute()
        Dim lStem As String = NewItem("TYP:4", "doc-version")
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("item/createversion/" & lStem.ToLower)
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        TypeIn(lClient, "Summary", "First edition of " & lStem)
        Click(lClient, "Save")
        AssertNoNewErrors(lClient, lBefore)

        Dim lVersion As CIVersion = Assert.IsType(Of CIVersion)(Assert.Single(FindItems("FLD:U$SUMMARY", "First edition of " & lStem)))
        Assert.Equal(lStem, lVersion.CIStem)
        Assert.Equal("1", lVersion.CIVersionName)
        Assert.Equal("STS:4", lVersion.CIStatus)
    End Sub

    <Fact>
    Public Sub CreateCopyFromItemMenu()
        Dim lClient As WaspClient = Display(NewItem("TYP:2", "srv-copied"))
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickMenu(lClient, "More", "Create copy")
        TypeIn(lClient, "Name", "srv-copy")
        Click(lClient, "Save")
        AssertNoNewErrors(lClient, lBefore)

        Dim lCopy As CIObject = Assert.Single(FindItems("FLD:A$CINAME", "srv-copy"))
        Assert.Equal("srv-copied.example.org", lCopy.Fields("FLD:U$HOSTNAME").Value)
    End Sub

    <Fact>
    Public Sub CreateRelatedItemIsLinkedToSelection()
        Dim lGuest As String = NewItem("TYP:2", "srv-guest")
        Dim lClient As WaspClient = Display(lGuest)
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickMenu(lClient, "More", "Create related item", "Server (Runs on)")
        TypeIn(lClient, "Name", "srv-guest-host")
        TypeIn(lClient, "Host name", "srv-guest-host.example.org")
        Click(lClient, "Save")
        AssertNoNewErrors(lClient, lBefore)

        ' The selection runs on the new server.
        Dim lHost As CIObject = Assert.Single(FindItems("FLD:A$CINAME", "srv-guest-host"))
        Dim lLinked As CIObject = Nothing
        Store.GetCI(lHost.ObjectID, lLinked, New ErrorInfo, ge_CIDetail.SimpleWithFields, True, False, Nothing)
        Assert.Contains(lGuest, lLinked.LinkSets(New ValidLinkKey("VLK:1", ValidLink.Direction.Backward).ToString).GetTargetIds.Cast(Of String))
    End Sub

    <Fact>
    Public Sub DisplayFromRouteShowsFields()
        Dim lClient As WaspClient = Display("CI:101")
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        Assert.Equal("srv-web-01", lClient.Components(Field(lClient, "Name"))("text"))
        Assert.Equal("srv-web-01.example.org", lClient.Components(Field(lClient, "Host name"))("text"))
        Assert.NotEmpty(lClient.FindAll("Panel", "titleHtml", "Server [srv-web-01] - Display Item"))
        AssertNoNewErrors(lClient, lBefore)
    End Sub

    <Fact>
    Public Sub EditAndSaveUpdatesTheItem()
        Dim lId As String = NewItem("TYP:2", "srv-edited")
        Dim lClient As WaspClient = Display(lId)
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        Click(lClient, "Edit")
        TypeIn(lClient, "Asset tag", "AT-999999")
        Click(lClient, "Save")
        AssertNoNewErrors(lClient, lBefore)
        Assert.Equal("AT-999999", GetItem(lId).Fields("FLD:U$ASSETTAG").Value)
    End Sub

    <Fact>
    Public Sub PromoteFromItemMenu()
        Dim lId As String = NewItem("TYP:2", "srv-promoted")
        Dim lClient As WaspClient = Display(lId)
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickMenu(lClient, "More", "Promote", "In Service")
        Click(lClient, "Promote")
        AssertNoNewErrors(lClient, lBefore)
        Assert.Equal("STS:2", GetItem(lId).Fields("FLD:O$CISTATUS").Value)
    End Sub

    <Fact>
    Public Sub DeleteFromItemMenuAfterConfirm()
        Dim lId As String = NewItem("TYP:2", "srv-deleted")
        Dim lClient As WaspClient = Display(lId)
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickMenu(lClient, "More", "Delete")
        Click(lClient, "Delete")
        AssertNoNewErrors(lClient, lBefore)
        Assert.Null(GetItem(lId))
    End Sub

    <Fact>
    Public Sub PrintAndReportFromItemMenu()
        Dim lClient As WaspClient = Display("CI:101")
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickMenu(lClient, "More", "Print")
        ClickMenu(lClient, "More", "Report")
        AssertNoNewErrors(lClient, lBefore)
        Dim lOutputs = lClient.WindowCalls.Where(Function(c) c.Key = "print").Select(Function(c) c.Value).ToList
        Assert.Equal(2, lOutputs.Count)
        Assert.All(lOutputs, Sub(v) Assert.Contains("srv-web-01.example.org", v))
        Assert.EndsWith(",""Printer""]", lOutputs(0))
        Assert.EndsWith(",""Screen""]", lOutputs(1))
    End Sub

    <Fact>
    Public Sub CopyToClipboardFromItemMenu()
        Dim lClient As WaspClient = Display("CI:101")
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickMenu(lClient, "More", "Copy to Clipboard")
        AssertNoNewErrors(lClient, lBefore)
        Dim lCall = lClient.WindowCalls.Last(Function(c) c.Key = "clipboard")
        Assert.Contains("1 item copied to clipboard", lCall.Value)
        Assert.Contains("srv-web-01", lCall.Value)
    End Sub

    ''' <summary>
    ''' Displays the items (so they are recent), opens the Recent window, selects them in its list and
    ''' opens the list's context menu on them; returns the menu's id.
    ''' </summary>
    Private Shared Function RecentListMenu(rClient As WaspClient, rIds As String()) As String
        For Each lId As String In rIds
            rClient.OpenWindow("item/display/" & lId)
        Next
        Click(rClient, "Recent")
        Dim lGrid As String = rClient.ComponentCalls.Last(Function(c) c(1) = "setStore" AndAlso rIds.All(Function(id) c(2).Contains("""key"":""" & id & """")))(0)
        rClient.Send(lGrid, EventType.Selection_Changed, New JavaScriptSerializer().Serialize(rIds))
        Dim lMenu As String = CStr(rClient.Components(lGrid)("contextMenu"))
        rClient.Send(lMenu, EventType.Before_Dropdown, rIds(0))
        Return lMenu
    End Function

    ''' <summary>Answers the bulk updater's progress bar until the run reports its summary; returns it.</summary>
    Private Shared Function RunBulkUpdate(rClient As WaspClient) As String
        Click(rClient, "Update")
        Dim lBar As String = rClient.FindAll("ProgressBar", "type", "ProgressBar").Last
        For i As Integer = 1 To 10
            Dim lSummary = rClient.WindowCalls.Where(Function(c) c.Key = "msgBox" AndAlso c.Value.StartsWith("[""Bulk Update""")).ToList
            If lSummary.Count > 0 Then Return lSummary(0).Value
            rClient.Send(lBar, EventType.Progress_Set, "")
        Next
        Return ""
    End Function

    ''' <summary>Runs the bulk update and checks both items succeeded (else shows the rows' results).</summary>
    Private Shared Sub AssertBulkUpdated(rClient As WaspClient)
        Dim lSummary As String = RunBulkUpdate(rClient)
        Assert.True(lSummary.Contains("2 succeeded"), lSummary & vbLf & String.Join(vbLf, rClient.ComponentCalls.Where(Function(c) c(1) = "addRow").Select(Function(c) c(2))))
    End Sub

    <Fact>
    Public Sub BulkPromoteFromListMenu()
        Dim lIds As String() = NewServers("srv-bulk-p")
        Dim lClient As WaspClient = TestServer.LoggedOn()
        Dim lMenu As String = RecentListMenu(lClient, lIds)
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickPath(lClient, lMenu, {"Promote"})
        AssertBulkUpdated(lClient)
        AssertNoNewErrors(lClient, lBefore)
        Assert.All(lIds, Sub(id) Assert.Equal("STS:2", GetItem(id).Fields("FLD:O$CISTATUS").Value))
    End Sub

    <Fact>
    Public Sub BulkUpdateBucketOwnerAndAssignee()
        Dim lIds As String() = NewServers("srv-bulk-u")
        Dim lClient As WaspClient = TestServer.LoggedOn()
        Dim lMenu As String = RecentListMenu(lClient, lIds)
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        ClickPath(lClient, lMenu, {"Bulk update", "Update Bucket"})
        Choose(lClient, "BKT:3")
        AssertBulkUpdated(lClient)

        For Each lJob In {"Update Owner", "Update Assignee"}
            lMenu = RecentListMenu(lClient, lIds)
            ClickPath(lClient, lMenu, {"Bulk update", lJob})
            Choose(lClient, "GRP:1/USR:2")
            AssertBulkUpdated(lClient)
        Next
        AssertNoNewErrors(lClient, lBefore)
        For Each lId As String In lIds
            Dim lItem As CIObject = GetItem(lId)
            Assert.Equal("BKT:3", lItem.CIBucket)
            Assert.Equal("GRP:1/USR:2", lItem.Fields("FLD:O$CIOWNER").Value)
            Assert.Equal("GRP:1/USR:2", lItem.Fields("FLD:O$CIASSIGNEE").Value)
        Next
    End Sub

    <Fact>
    Public Sub CreateFromLowerCasedRouteKeepsStoredIds()
        ' The create tab writes its URL lower-cased; opening that URL again must give the form.
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("item/create/bkt:1/typ:2")
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        TypeIn(lClient, "Name", "srv-from-route")
        TypeIn(lClient, "Host name", "srv-from-route.example.org")
        Click(lClient, "Save")
        AssertNoNewErrors(lClient, lBefore)
        Dim lItem As CIObject = Assert.Single(FindItems("FLD:A$CINAME", "srv-from-route"))
        Assert.Equal("BKT:1", lItem.CIBucket)
        Assert.Equal("TYP:2", lItem.CIType)
    End Sub

    <Fact>
    Public Sub SaveWithoutMandatoryFieldIsRefused()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("item/create/BKT:1/TYP:2")
        TypeIn(lClient, "Name", "srv-no-host")
        Click(lClient, "Save")
        Assert.Contains(lClient.WindowCalls, Function(c) c.Key = "msgBox" AndAlso c.Value.Contains("mandatory fields have not been completed"))
        Assert.Empty(FindItems("FLD:A$CINAME", "srv-no-host"))
    End Sub

    <Fact>
    Public Sub BulkPromoteFailsItemsNotInTheFirstItemsState()
        Dim lIds As String() = NewServers("srv-bulk-mixed")
        Dim lSecond As CIObject = Nothing
        Store.GetCIForUpdate(lIds(1), lSecond, New ErrorInfo, ge_CIDetail.allAttributes, False, True, Nothing)
        lSecond.Fields("FLD:O$CISTATUS").Value = "STS:2"
        Store.UpdateCI(lSecond, Nothing, New ErrorInfo)
        Dim lClient As WaspClient = TestServer.LoggedOn()
        ClickPath(lClient, RecentListMenu(lClient, lIds), {"Promote"})
        ' The choice comes from the first item (New: In Service), which the second already has.
        Assert.Contains("1 succeeded\r\n1 failed", RunBulkUpdate(lClient))
        Assert.Equal("STS:2", GetItem(lIds(0)).Fields("FLD:O$CISTATUS").Value)
        Assert.Contains(lClient.ComponentCalls, Function(c) c(1) = "addRow" AndAlso c(2).Contains("Failed: Cannot be promoted to In Service"))
    End Sub

    <Fact>
    Public Sub DeleteSeveralFromListRunsThroughProgress()
        Dim lIds As String() = NewServers("srv-bulk-del")
        Dim lClient As WaspClient = TestServer.LoggedOn()
        ClickPath(lClient, RecentListMenu(lClient, lIds), {"Delete"})
        Dim lBefore As Integer = ErrorBoxes(lClient).Count
        Click(lClient, "Delete")
        Dim lBar As String = lClient.FindAll("ProgressBar", "type", "ProgressBar").Last
        For i As Integer = 1 To 3
            lClient.Send(lBar, EventType.Progress_Set, "")
        Next
        AssertNoNewErrors(lClient, lBefore)
        Assert.All(lIds, Sub(id) Assert.Null(GetItem(id)))
    End Sub

    <Fact>
    Public Sub EditOpensWhenAGroupUserValueIsNotOffered()
        ' Contact holds a member of a group that is no workflow group, so the edit list lacks it.
        Dim lId As String = NewItem("TYP:2", "srv-contact")
        Dim lItem As CIObject = Nothing
        Store.GetCIForUpdate(lId, lItem, New ErrorInfo, ge_CIDetail.allAttributes, False, True, Nothing)
        lItem.Fields("FLD:U$CONTACT").Value = "GRP:2/USR:1"
        Store.UpdateCI(lItem, Nothing, New ErrorInfo)
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("item/edit/" & lId)
        Assert.DoesNotContain(ErrorBoxes(lClient), Function(e) e.Contains("CWG012"))
        Assert.Equal("", lClient.Components(Field(lClient, "Contact"))("value"))
    End Sub

End Class
