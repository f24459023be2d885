Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' Item lifecycle: create, new version, copy, create related, display, edit, promote, bulk
''' promote, bulk bucket/owner/assignee, delete, print/report, copy to clipboard; each driven over HTTP
''' as the browser does and checked in the stand-in's store.
''' </summary>
Public Class ItemTests

    ''' <summary>A new item (server: status New) in Data Centre named rName, owned by the Service Desk.</summary>
    Private Shared Function NewItem(rTypeId As String, rName As String) As String
        ' The owner is passed as a group path with nothing after the slash, so only the group is
        ' given. The returned string is the new item's id, which callers append to display and
        ' edit routes and pass to ReadItem.
        Return TestServer.NewItem(rTypeId, rName, "GRP:1/")
    End Function

    ''' <summary>Two new servers.</summary>
    Private Shared Function NewServers(rName As String) As String()
        ' The suffixes "1" and "2" make two distinct names, so "srv-bulk-p" yields srv-bulk-p1 and
        ' srv-bulk-p2. The bulk helpers expect exactly two ids, because AssertBulkUpdated looks
        ' for "2 succeeded".
        Return {NewItem("TYP:2", rName & "1"), NewItem("TYP:2", rName & "2")}
    End Function

    <Fact>
    Public Sub CreateFromToolbarMenuStoresOwnerAsHomeGroupAndUser()
        ' An empty route opens the start page, where the toolbar's Create menu lives.
        Dim lClient As WaspClient = TestServer.Open("")
        ' The menu path runs from the toolbar button to the item type and then the target bucket.
        ' The bucket picked here is checked as BKT:1 after the save.
        lClient.ButtonMenu("Create", "Server", "in Data Centre")
        ' The "Files and work log" section's hide rule ($MODE$ = 'CREATE') holds.
        Assert.Equal("False", lClient.Prop(lClient.Parent(lClient.Find("Label", "html", "Work log")), "visible"))
        lClient.TypeIn("Name", "srv-new-01")
        ' Host name is filled as well as Name because a server without it is refused, as
        ' SaveWithoutMandatoryFieldIsRefused shows.
        lClient.TypeIn("Host name", "srv-new-01.example.org")
        lClient.Click("Save")
        ' With rWarnings:=False only errors count, so an empty string means the save raised none.
        ' A warning alone would not fail the test.
        Assert.Equal("", lClient.Errors(rWarnings:=False))

        ' Assert.Single fails on zero matches and also on several, so a duplicate from a repeated
        ' save would be caught too.
        Dim lItem As CIObject = Assert.Single(TestServer.FindItems("FLD:A$CINAME", "srv-new-01"))
        Assert.Equal("TYP:2", lItem.CIType)
        Assert.Equal("BKT:1", lItem.CIBucket)
        Assert.Equal("srv-new-01.example.org", lItem.Fields("FLD:U$HOSTNAME").Value)
        ' The form makes the "[ME]" default the home group and user, the form "owned by me" looks for.
        Assert.Equal("GRP:1/USR:1", lItem.Fields("FLD:O$CIOWNER").Value)
        ' The new item starts in STA:1. The promote tests expect it to move to STA:2.
        Assert.Equal("STA:1", lItem.Fields("FLD:O$CISTATUS").Value)

        ' So "Find everything owned by me" lists it.
        Dim lCalls As Integer = lClient.ComponentCalls.Count
        ' Counting ComponentCalls before the query lets Skip(lCalls) look only at calls this query
        ' made. An earlier setStore that happened to hold the id therefore cannot satisfy the
        ' check.
        lClient.ButtonMenu("Query", "Find everything owned by me")
        ' Entry 1 of a call is its name (setStore here, addRow elsewhere) and entry 2 its payload.
        ' The new id must appear in the data the query's result grid is given.
        Assert.Contains(lClient.ComponentCalls.Skip(lCalls), Function(c) c(1) = "setStore" AndAlso c(2).Contains(lItem.ObjectID))
    End Sub

    <Fact>
    Public Sub CreateNewVersionFromRoute()
        Dim lStem As String = NewItem("TYP:4", "doc-version")
        ' The stem id is lower-cased in the route, so the route lookup has to accept ids in either
        ' case.
        Dim lClient As WaspClient = TestServer.Open("item/createversion/" & lStem.ToLower)
        lClient.TypeIn("Summary", "First edition of " & lStem)
        lClient.Click("Save")
        Assert.Equal("", lClient.Errors(rWarnings:=False))

        ' IsType checks that the match is a CIVersion and not just a CIObject, before the
        ' version-only members are read.
        Dim lVersion As CIVersion = Assert.IsType(Of CIVersion)(Assert.Single(TestServer.FindItems("FLD:U$SUMMARY", "First edition of " & lStem)))
        Assert.Equal(lStem, lVersion.CIStem)
        ' The first version is named "1". The version made from that version must then be "2".
        Assert.Equal("1", lVersion.CIVersionName)
        Assert.Equal("STA:4", lVersion.CIStatus)

        ' From the version itself, the next version goes on its stem.
        lClient = TestServer.Open("item/display/" & lVersion.ObjectID)
        ' Starting from a version rather than from the stem tests that the menu goes back to the
        ' stem instead of versioning the version.
        lClient.ButtonMenu("More", "Create new Version")
        lClient.TypeIn("Summary", "Second edition of " & lStem)
        lClient.Click("Save")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        lVersion = Assert.IsType(Of CIVersion)(Assert.Single(TestServer.FindItems("FLD:U$SUMMARY", "Second edition of " & lStem)))
        ' The stem is still lStem, so the new version sits beside the first one and not beneath
        ' it.
        Assert.Equal(lStem, lVersion.CIStem)
        Assert.Equal("2", lVersion.CIVersionName)
    End Sub

    <Fact>
    Public Sub CreateCopyFromItemMenu()
        Dim lClient As WaspClient = TestServer.Open("item/display/" & NewItem("TYP:2", "srv-copied"))
        ' Create copy opens a create form filled from the displayed item.
        lClient.ButtonMenu("More", "Create copy")
        lClient.TypeIn("Name", "srv-copy")
        lClient.Click("Save")
        Assert.Equal("", lClient.Errors(rWarnings:=False))

        Dim lCopy As CIObject = Assert.Single(TestServer.FindItems("FLD:A$CINAME", "srv-copy"))
        ' Only Name is typed on the copy form, so this host name can reach the copy only from the
        ' source item's fields.
        Assert.Equal("srv-copied.example.org", lCopy.Fields("FLD:U$HOSTNAME").Value)
    End Sub

    <Fact>
    Public Sub CreateRelatedItemIsLinkedToSelection()
        Dim lGuest As String = NewItem("TYP:2", "srv-guest")
        Dim lClient As WaspClient = TestServer.Open("item/display/" & lGuest)
        ' The third step names the new item's type with the link role in brackets. The new item is
        ' linked to the displayed one through that role.
        lClient.ButtonMenu("More", "Create related item", "Server (Runs on)")
        lClient.TypeIn("Name", "srv-guest-host")
        lClient.TypeIn("Host name", "srv-guest-host.example.org")
        lClient.Click("Save")
        Assert.Equal("", lClient.Errors(rWarnings:=False))

        ' The selection runs on the new server.
        Dim lHost As CIObject = Assert.Single(TestServer.FindItems("FLD:A$CINAME", "srv-guest-host"))
        ' The host is read back from the store so that the link check sees its stored link sets.
        Dim lLinked As CIObject = TestServer.ReadItem(lHost.ObjectID)
        ' Link sets are keyed by the string of a ValidLinkKey, made of the link id and a
        ' direction. Backward from the host's side gives the items that run on it, so lGuest must
        ' be among the targets.
        Assert.Contains(lGuest, lLinked.LinkSets(New ValidLinkKey("VLK:1", ValidLink.Direction.Backward).ToString).GetTargetIds.Cast(Of String))
    End Sub

    <Fact>
    Public Sub DisplayFromRouteShowsFields()
        ' CI:101 is already in the store before any test runs, so the display, print and clipboard
        ' tests do not create an item.
        Dim lClient As WaspClient = TestServer.Open("item/display/CI:101")
        Assert.Equal("srv-web-01", lClient.Prop(lClient.Field("Name"), "text"))
        Assert.Equal("srv-web-01.example.org", lClient.Prop(lClient.Field("Host name"), "text"))
        ' The panel title joins the type name, the item name in brackets and the mode.
        Assert.NotEmpty(lClient.FindAll("Panel", "titleHtml", "Server [srv-web-01] - Display Item"))
        Assert.Equal("", lClient.Errors(rWarnings:=False))
    End Sub

    <Fact>
    Public Sub EditAndSaveUpdatesTheItem()
        Dim lId As String = NewItem("TYP:2", "srv-edited")
        Dim lClient As WaspClient = TestServer.Open("item/display/" & lId)
        lClient.Click("Edit")
        lClient.TypeIn("Asset tag", "AT-999999")
        lClient.Click("Save")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        ' The check reads the store directly, so it confirms the save and not just the text on the
        ' form.
        Assert.Equal("AT-999999", TestServer.ReadItem(lId).Fields("FLD:U$ASSETTAG").Value)

        ' A document's stem and its version are edited from the Item Explorer's row menu as well.
        Dim lStem As String = NewItem("TYP:4", "doc-edited")
        Dim lVersion As CIVersion = Nothing
        Dim lErr As New ErrorInfo
        ' GetNewCIVersion returns 0 on success and fills lVersion for the stem. CreateCI then
        ' stores the version, so the stem has a version to edit in the explorer.
        Assert.Equal(0, TestServer.Store.GetNewCIVersion(lStem, lVersion, False, Nothing, lErr))
        ' lErr's text is the assert message, so a failed create shows its reason.
        Assert.True(TestServer.Store.CreateCI(lVersion, Nothing, lErr) = 0, lErr.ToString)
        ' The explorer route is a bucket/type path, here the documents in BKT:1.
        lClient = TestServer.OpenExplorer("BKT:1/TYP:4")
        ' RowMenu takes the grid that holds the row, the ids to select and the menu path.
        lClient.RowMenu(lClient.GridWith(lStem), {lStem}, "Edit")
        lClient.TypeIn("Document number", "DOC-30")
        lClient.Click("Save")
        ' Selecting the stem row loads its versions into a grid. Only after that can GridWith find
        ' the version's row.
        lClient.Send(lClient.GridWith(lStem), EventType.Selection_Changed, "[""" & lStem & """]")
        lClient.RowMenu(lClient.GridWith(lVersion.ObjectID), {lVersion.ObjectID}, "Edit")
        lClient.TypeIn("Summary", "Edited from the explorer")
        lClient.Click("Save")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        ' Both values are checked after both saves, so the version's save must not have
        ' overwritten the stem's edit.
        Assert.Equal("DOC-30", TestServer.ReadItem(lStem).Fields("FLD:U$DOCNUMBER").Value)
        Assert.Equal("Edited from the explorer", TestServer.ReadItem(lVersion.ObjectID).Fields("FLD:U$SUMMARY").Value)
    End Sub

    <Fact>
    Public Sub PromoteFromItemMenu()
        Dim lId As String = NewItem("TYP:2", "srv-promoted")
        Dim lClient As WaspClient = TestServer.Open("item/display/" & lId)
        ' The Promote submenu lists target states. Choosing one opens a confirmation, whose
        ' Promote button carries out the change.
        lClient.ButtonMenu("More", "Promote", "In Service")
        lClient.Click("Promote")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        ' STA:2 is the status behind "In Service", the same value the bulk promote tests expect.
        Assert.Equal("STA:2", TestServer.ReadItem(lId).Fields("FLD:O$CISTATUS").Value)
    End Sub

    <Fact>
    Public Sub DeleteFromItemMenuAfterConfirm()
        Dim lId As String = NewItem("TYP:2", "srv-deleted")
        Dim lClient As WaspClient = TestServer.Open("item/display/" & lId)
        lClient.ButtonMenu("More", "Delete")
        ' The menu entry only asks. The Delete click answers the confirmation, and only then is
        ' the item removed.
        lClient.Click("Delete")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        ' ReadItem returns Nothing for an id that is no longer stored.
        Assert.Null(TestServer.ReadItem(lId))
    End Sub

    <Fact>
    Public Sub PrintAndReportFromItemMenu()
        Dim lClient As WaspClient = TestServer.Open("item/display/CI:101")
        lClient.ButtonMenu("More", "Print")
        lClient.ButtonMenu("More", "Report")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        ' Output reaches the browser as window calls keyed "print". Print and Report both go
        ' through it, in the order they were asked.
        Dim lOutputs = lClient.WindowCalls.Where(Function(c) c.Key = "print").Select(Function(c) c.Value).ToList
        Assert.Equal(2, lOutputs.Count)
        Assert.All(lOutputs, Sub(v) Assert.Contains("srv-web-01.example.org", v))
        ' The payload's last element names the target: Printer for Print, Screen for Report.
        Assert.EndsWith(",""Printer""]", lOutputs(0))
        Assert.EndsWith(",""Screen""]", lOutputs(1))
    End Sub

    <Fact>
    Public Sub CopyToClipboardFromItemMenu()
        Dim lClient As WaspClient = TestServer.Open("item/display/CI:101")
        lClient.ButtonMenu("More", "Copy to Clipboard")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        ' Last takes the newest clipboard call, so an earlier one cannot satisfy the check.
        Dim lCall = lClient.WindowCalls.Last(Function(c) c.Key = "clipboard")
        Assert.Contains("1 item copied to clipboard", lCall.Value)
        Assert.Contains("srv-web-01", lCall.Value)
    End Sub

    ''' <summary>
    ''' Displays the items (so they are recent), opens the Recent window, selects them in its list and
    ''' opens the list's context menu on them, clicking along the path; returns the menu's id.
    ''' </summary>
    Private Shared Function RecentListMenu(rClient As WaspClient, rIds As String(), ParamArray rPath As String()) As String
        For Each lId As String In rIds
            ' OpenWindow opens each display in the same client, which puts every item in that
            ' client's Recent list.
            rClient.OpenWindow("item/display/" & lId)
        Next
        rClient.Click("Recent")
        ' rPath is passed through, so callers can pick entries one or two menu levels deep.
        Return rClient.RowMenu(rClient.GridWith(rIds), rIds, rPath)
    End Function

    ''' <summary>Answers the bulk updater's progress bar until the run reports its summary; returns it.</summary>
    Private Shared Function RunBulkUpdate(rClient As WaspClient) As String
        rClient.Click("Update")
        ' The newest progress bar is taken to be the one the bulk run just opened.
        Dim lBar As String = rClient.FindAll("ProgressBar", "type", "ProgressBar").Last
        ' Each Progress_Set event lets the run go on. Ten rounds bound the wait, and if no summary
        ' arrives the empty string makes the caller's check fail.
        For i As Integer = 1 To 10
            ' The summary is recognised as a message box whose payload starts with the title "Bulk
            ' Update".
            Dim lSummary = rClient.WindowCalls.Where(Function(c) c.Key = "msgBox" AndAlso c.Value.StartsWith("[""Bulk Update""")).ToList
            If lSummary.Count > 0 Then Return lSummary(0).Value
            rClient.Send(lBar, EventType.Progress_Set, "")
        Next
        Return ""
    End Function

    ''' <summary>Runs the bulk update and checks both items succeeded (else shows the rows' results).</summary>
    Private Shared Sub AssertBulkUpdated(rClient As WaspClient)
        Dim lSummary As String = RunBulkUpdate(rClient)
        ' On failure the message adds every addRow payload, the per-item result rows, so it shows
        ' which item failed and why.
        Assert.True(lSummary.Contains("2 succeeded"), lSummary & vbLf & String.Join(vbLf, rClient.ComponentCalls.Where(Function(c) c(1) = "addRow").Select(Function(c) c(2))))
    End Sub

    <Fact>
    Public Sub BulkPromoteFromListMenu()
        Dim lIds As String() = NewServers("srv-bulk-p")
        Dim lClient As WaspClient = TestServer.LoggedOn()
        ' Plain Promote takes its target state from the first selected item, as
        ' BulkPromoteFailsItemsNotInTheFirstItemsState relies on.
        RecentListMenu(lClient, lIds, "Promote")
        AssertBulkUpdated(lClient)
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        Assert.All(lIds, Sub(id) Assert.Equal("STA:2", TestServer.ReadItem(id).Fields("FLD:O$CISTATUS").Value))
    End Sub

    <Fact>
    Public Sub BulkUpdateBucketOwnerAndAssignee()
        Dim lIds As String() = NewServers("srv-bulk-u")
        Dim lClient As WaspClient = TestServer.LoggedOn()
        RecentListMenu(lClient, lIds, "Bulk update", "Update Bucket")
        ' Choose answers the chooser that the bulk job opens with the new bucket.
        lClient.Choose("BKT:3")
        AssertBulkUpdated(lClient)

        ' Owner and Assignee use the same group/user chooser, so one loop runs both jobs. Each run
        ' selects the items in Recent again.
        For Each lJob In {"Update Owner", "Update Assignee"}
            RecentListMenu(lClient, lIds, "Bulk update", lJob)
            lClient.Choose("GRP:1/USR:2")
            AssertBulkUpdated(lClient)
        Next
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        For Each lId As String In lIds
            Dim lItem As CIObject = TestServer.ReadItem(lId)
            ' All three values are checked together, so a later run must not undo an earlier one.
            Assert.Equal("BKT:3", lItem.CIBucket)
            Assert.Equal("GRP:1/USR:2", lItem.Fields("FLD:O$CIOWNER").Value)
            Assert.Equal("GRP:1/USR:2", lItem.Fields("FLD:O$CIASSIGNEE").Value)
        Next
    End Sub

    <Fact>
    Public Sub CreateFromLowerCasedRouteKeepsStoredIds()
        ' The create tab writes its URL lower-cased; opening that URL again must give the form.
        Dim lClient As WaspClient = TestServer.Open("item/create/bkt:1/typ:2")
        lClient.TypeIn("Name", "srv-from-route")
        lClient.TypeIn("Host name", "srv-from-route.example.org")
        lClient.Click("Save")
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        Dim lItem As CIObject = Assert.Single(TestServer.FindItems("FLD:A$CINAME", "srv-from-route"))
        ' The stored ids are upper-case even though the route gave them lower-cased.
        Assert.Equal("BKT:1", lItem.CIBucket)
        Assert.Equal("TYP:2", lItem.CIType)
    End Sub

    <Fact>
    Public Sub SaveWithoutMandatoryFieldIsRefused()
        ' Host name is left empty on purpose, so the save must be refused.
        Dim lClient As WaspClient = TestServer.Open("item/create/BKT:1/TYP:2")
        lClient.TypeIn("Name", "srv-no-host")
        lClient.Click("Save")
        Assert.Contains(lClient.WindowCalls, Function(c) c.Key = "msgBox" AndAlso c.Value.Contains("mandatory fields have not been completed"))
        ' Nothing may be stored when the mandatory fields are missing.
        Assert.Empty(TestServer.FindItems("FLD:A$CINAME", "srv-no-host"))
    End Sub

    <Fact>
    Public Sub BulkPromoteFailsItemsNotInTheFirstItemsState()
        Dim lIds As String() = NewServers("srv-bulk-mixed")
        ' UpdateItem changes the stored status without the form, so the second item already has
        ' STA:2.
        TestServer.UpdateItem(lIds(1), "FLD:O$CISTATUS", "STA:2")
        Dim lClient As WaspClient = TestServer.LoggedOn()
        RecentListMenu(lClient, lIds, "Promote")
        ' The choice comes from the first item (New: In Service), which the second already has.
        Assert.Contains("1 succeeded\r\n1 failed", RunBulkUpdate(lClient))
        Assert.Equal("STA:2", TestServer.ReadItem(lIds(0)).Fields("FLD:O$CISTATUS").Value)
        ' The failed item's addRow row carries the reason it was refused.
        Assert.Contains(lClient.ComponentCalls, Function(c) c(1) = "addRow" AndAlso c(2).Contains("Failed: Cannot be promoted to In Service"))
    End Sub

    <Fact>
    Public Sub DeleteSeveralFromListRunsThroughProgress()
        Dim lIds As String() = NewServers("srv-bulk-del")
        Dim lClient As WaspClient = TestServer.LoggedOn()
        RecentListMenu(lClient, lIds, "Delete")
        ' Deleting several items is confirmed and then runs through a progress bar. The test
        ' relies on three Progress_Set rounds to finish both deletions.
        lClient.Click("Delete")
        Dim lBar As String = lClient.FindAll("ProgressBar", "type", "ProgressBar").Last
        For i As Integer = 1 To 3
            lClient.Send(lBar, EventType.Progress_Set, "")
        Next
        Assert.Equal("", lClient.Errors(rWarnings:=False))
        Assert.All(lIds, Sub(id) Assert.Null(TestServer.ReadItem(id)))
    End Sub

    <Fact>
    Public Sub EditOpensWhenAGroupUserValueIsNotOffered()
        ' Contact holds a member of a group that is no workflow group, so the edit list lacks it.
        Dim lId As String = NewItem("TYP:2", "srv-contact")
        ' Contact is set in the store directly, to a member of GRP:2.
        TestServer.UpdateItem(lId, "FLD:U$CONTACT", "GRP:2/USR:1")
        Dim lClient As WaspClient = TestServer.Open("item/edit/" & lId)
        ' The form must open without the CWG012 error. The CWG028W warning shows up only when
        ' warnings are included.
        Assert.DoesNotContain("CWG012", lClient.Errors(rWarnings:=False))
        ' The value is dropped with a warning that says so.
        Assert.Contains("CWG028W", lClient.Errors())
        ' Components gives the field's properties, and its value must be empty because the value
        ' was dropped.
        Assert.Equal("", lClient.Components(lClient.Field("Contact"))("value"))
    End Sub

    ''' <summary>After Apply, a new edit with changes still asks before Cancel drops them.</summary>
    <Fact>
    Public Sub CancelAfterApplyAsksAboutNewChanges()
        Dim lId As String = NewItem("TYP:2", "srv-applied")
        Dim lClient As WaspClient = TestServer.Open("item/display/" & lId)
        lClient.Click("Edit")
        lClient.TypeIn("Asset tag", "AT-100001")
        ' Apply stores AT-100001 and keeps the item open, so Edit can be clicked again.
        lClient.Click("Apply")
        lClient.Click("Edit")
        lClient.TypeIn("Asset tag", "AT-100002")
        lClient.Click("Cancel")
        ' LastCall returns Nothing if no confirmation appeared, and ?(0) then yields Nothing, so
        ' the assert fails instead of throwing. Entry 0 is the dialog's title.
        Assert.Equal("Unsaved Changes", lClient.LastCall("confirm")?(0))
        ' The confirmation is left unanswered, so the store keeps the applied value.
        Assert.Equal("AT-100001", TestServer.ReadItem(lId).Fields("FLD:U$ASSETTAG").Value)
    End Sub

    ''' <summary>An Edit refused because another session is updating the item leaves the display working.</summary>
    <Fact>
    Public Sub EditOfAnItemLockedElsewhereKeepsTheDisplay()
        Dim lId As String = NewItem("TYP:2", "srv-locked")
        ' A second session opens the item's edit first, so this client's Edit is refused with
        ' CIS012E.
        TestServer.NewSession("admin").OpenWindow("item/edit/" & lId)
        Dim lClient As WaspClient = TestServer.Open("item/display/" & lId)
        lClient.Click("Edit")
        Assert.Contains("CIS012E", lClient.Errors())
        lClient.Click("Refresh")
        ' After the refused edit, Refresh must work without CIM001 and still show the item's name.
        Assert.DoesNotContain("CIM001", lClient.Errors())
        Assert.Equal("srv-locked", lClient.Prop(lClient.Field("Name"), "text"))
    End Sub

End Class
