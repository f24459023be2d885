Imports System.Text
Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' Editing fields on the item form: ordinary fields, group/user fields, links and their details,
''' file attachments, history entries, custom action buttons. Each test works on servers of its own, made
''' through the stand-in, and drives the item form over HTTP.
''' </summary>
Public Class FieldTests
    ''' <summary>
    ''' One serializer is shared by every test and helper. It builds the JSON payloads that events
    ''' carry, such as selected row keys and file lists, and reads back the arguments of component
    ''' calls such as "upload".
    ''' </summary>
    Private Shared ReadOnly mJson As New JavaScriptSerializer

    ''' <summary>
    ''' A CPU count of 0 trips the range check. Then 8 CPUs and 16 GB give the calculated per-CPU
    ''' field 16 / 8 = 2. The Environment pick is followed by Leave, as a user tabbing out would do.
    ''' After Save the stored values are read back by field ID.
    ''' </summary>
    <Fact>
    Public Sub OrdinaryFieldsValidateCalculateAndSave()
        Dim lId = TestServer.NewItem("TYP:2", "srv-j37")
        Dim c = TestServer.Open("item/edit/" & lId)
        c.TypeIn("CPUs", "0")
        Assert.Equal("CPUs must not be below 1", c.Prop(c.Field("CPUs", "ErrorIndicator"), "errorMessage"))
        c.TypeIn("CPUs", "8")
        c.TypeIn("Memory (GB)", "16")
        Assert.Equal("2", c.Prop(c.Field("Per CPU (GB)", "Textbox"), "text"))
        Dim lEnvironment = c.Field("Environment", "ComboBox")
        c.Send(lEnvironment, EventType.Selection_Changed, "[""Test""]")
        c.Send(lEnvironment, EventType.Leave, "")
        Save(c)
        Dim lCI = TestServer.ReadItem(lId)
        Assert.Equal("8", lCI.Fields("FLD:U$CPUS").Value)
        Assert.Equal("2", lCI.Fields("FLD:U$MEMORYPERCPU").Value)
        Assert.Equal("Test", lCI.Fields("FLD:U$ENVIRONMENT").Value)
    End Sub

    ''' <summary>
    ''' Owner is set to the group itself: "GRP:1/" has an empty user part. The Me button fills
    ''' Contact with the current user within that group, "GRP:1/USR:1". On the display form, the
    ''' user-details button navigates to that user's route.
    ''' </summary>
    <Fact>
    Public Sub GroupUserFieldsMeButtonAndDisplayUser()
        Dim lId = TestServer.NewItem("TYP:2", "srv-j38")
        Dim c = TestServer.Open("item/edit/" & lId)
        Dim lOwner = c.Field("Owner", "ComboBox")
        c.Send(lOwner, EventType.Selection_Changed, "[""GRP:1/""]")
        c.Send(lOwner, EventType.Leave, "")
        c.Send(c.Field("Contact", "Button", "Me"), EventType.Click, "")
        Assert.Equal("GRP:1/USR:1", c.Prop(c.Field("Contact", "ComboBox"), "value"))
        Save(c)
        Dim lCI = TestServer.ReadItem(lId)
        Assert.Equal("GRP:1/", lCI.Fields("FLD:O$CIOWNER").Value)
        Assert.Equal("GRP:1/USR:1", lCI.Fields("FLD:U$CONTACT").Value)

        c = TestServer.Open("item/display/" & lId)
        c.Send(c.Field("Contact", "Button", "Show user details"), EventType.Click, "")
        Assert.Equal("/user/usr:1", c.LastUrl)
    End Sub

    ''' <summary>
    ''' The link is built through the picker and the relationship details form, then read back. The
    ''' form is opened again, the link row is selected and Unlink is clicked. After the second save
    ''' no "Runs on" link remains.
    ''' </summary>
    <Fact>
    Public Sub LinkAndUnlinkRelatedItem()
        Dim lHost = TestServer.NewItem("TYP:2", "srv-j39-host")
        Dim lId = TestServer.NewItem("TYP:2", "srv-j39")
        Dim c = TestServer.Open("item/edit/" & lId)
        PickServer(c, lHost)
        ' The new relationship's details form: Save there adds the link to the field, the item's Save stores it.
        c.TypeIn("Role", "Web tier")
        c.Click("Save & Close", rProperty:="toolTipText")
        Save(c)
        ' Single fails if the save stored no link or more than one, so one link per pick is also
        ' checked.
        Dim lOlk = RunsOn(lId).Single
        Assert.Equal(lHost, ReadLink(lOlk).TargetObjectID)
        Assert.Equal("Web tier", ReadLink(lOlk).Fields("FLD:U$LKROLE").Value)

        ' Save closed the tab, so the edit form is opened again for the unlink step.
        c = TestServer.Open("item/edit/" & lId)
        ' The grid is found within the "Runs on" label's area by its row key, the link ID. The
        ' selection is sent as a JSON array holding that one ID.
        c.Send(c.GridWithin(c.Find("Label", "html", "Runs on"), lOlk), EventType.Selection_Changed, mJson.Serialize({lOlk}))
        c.Send(c.Field("Runs on", "Button", "Unlink"), EventType.Click, "")
        Save(c)
        Assert.Empty(RunsOn(lId))
    End Sub

    ''' <summary>
    ''' The item is created already linked through rRunsOn, so the link exists before any form
    ''' opens. The test then checks the relationship's display title, its history, and an edit of
    ''' its Role.
    ''' </summary>
    <Fact>
    Public Sub RelationshipDetailsEditAndHistory()
        Dim lHost = TestServer.NewItem("TYP:2", "srv-j40-host")
        Dim lId = TestServer.NewItem("TYP:2", "srv-j40", rRunsOn:=lHost)
        Dim lOlk = RunsOn(lId).Single

        Dim c = TestServer.Open("link/display/" & lOlk)
        Assert.Contains(Values(c, "titleHtml"), Function(t) t.Contains("[srv-j40]</font> <i>Runs on</i> Server <font color='#5ABDB4'>[srv-j40-host]</font> - Display Relationship"))

        c = TestServer.Open("item/edit/" & lId)
        c.Send(c.GridWithin(c.Find("Label", "html", "Runs on"), lOlk), EventType.Selection_Changed, mJson.Serialize({lOlk}))
        c.Send(c.Field("Runs on", "Button", "History"), EventType.Click, "")
        ' The history shown for the selected link holds a "Create link" entry that names the host.
        Assert.Contains(Values(c, "html"), Function(h) h.Contains("Create link") AndAlso h.Contains("[srv-j40-host]"))
        c.Send(c.Field("Runs on", "Button", "Edit"), EventType.Click, "")
        c.TypeIn("Role", "Database tier")
        c.Click("Save & Close", rProperty:="toolTipText")
        Save(c)
        Assert.Equal("Database tier", ReadLink(lOlk).Fields("FLD:U$LKROLE").Value)
    End Sub

    ''' <summary>
    ''' UploadFile returns the file's server-side name. The attachment grid keys rows as "FIL:" plus
    ''' that name, which the row-menu steps below rely on.
    ''' </summary>
    <Fact>
    Public Sub FileAttachmentsUploadDownloadRenameRemove()
        Dim lId = TestServer.NewItem("TYP:2", "srv-j41")
        Dim c = TestServer.Open("item/edit/" & lId)
        Dim lServerName = UploadFile(c, c.Field("Attachments", "FilePickerButton"), "notes.txt", "hello")
        ' "Save & keep open" stores the item but leaves the tab open, so the same client can go on
        ' using the attachment menu.
        c.Click("Save & keep open", rProperty:="toolTipText")
        Dim lKey = "FIL:" & lServerName
        Assert.Equal("notes.txt", Attachments(lId).Single.Name)

        AttachmentMenu(c, lKey, "Download")
        Assert.Equal("hello", c.Download)
        AttachmentMenu(c, lKey, "Properties")
        Assert.NotEmpty(c.FindAll("Form", "titleHtml", "notes.txt Properties"))

        ' After keep-open the form shows read-only, so Edit is clicked before Rename and again
        ' before Remove.
        c.Click("Edit", rProperty:="toolTipText")
        AttachmentMenu(c, lKey, "Rename")
        ' Only "readme" is typed, yet the stored name becomes "readme.txt", so renaming keeps the
        ' extension.
        c.Send(c.FindAll("Textbox", "text", "notes.txt").Last, EventType.PropertyChange, "readme")
        c.Click("Rename")
        c.Click("Save & keep open", rProperty:="toolTipText")
        Assert.Equal("readme.txt", Attachments(lId).Single.Name)

        c.Click("Edit", rProperty:="toolTipText")
        AttachmentMenu(c, lKey, "Remove")
        Save(c)
        Assert.Empty(Attachments(lId))

        ' A file over the upload limit is refused and the next one still uploads.
        c = TestServer.Open("item/edit/" & lId)
        Dim lPicker = c.Field("Attachments", "FilePickerButton")
        ' Both files arrive in one File_Selected event. The first claims 1000000000000 bytes,
        ' above the upload limit.
        c.Send(lPicker, EventType.File_Selected, mJson.Serialize({New With {.name = "huge.iso", .size = 1000000000000L, .lastModified = 1700000000000L},
                                                                   New With {.name = "small.txt", .size = 2, .lastModified = 1700000000000L}}))
        Assert.Contains("CWG016E", c.Errors())
        ' The last "upload" call for this picker still names small.txt, so the refused file did
        ' not stop the batch.
        Assert.Contains("small.txt", c.ComponentCalls.Last(Function(k) k(0) = lPicker AndAlso k(1) = "upload")(2))
    End Sub

    ''' <summary>
    ''' The Work log entry's text travels as the Leave payload, and a file is attached to the same
    ''' entry before saving.
    ''' </summary>
    <Fact>
    Public Sub HistoryEntryWithAttachment()
        Dim lId = TestServer.NewItem("TYP:2", "srv-j42")
        Dim c = TestServer.Open("item/edit/" & lId)
        c.Send(c.Field("Work log", "Textarea"), EventType.Leave, "Rebooted after patching")
        UploadFile(c, c.Field("Work log", "FilePickerButton"), "boot.log", "ok!")
        c.Click("Save & keep open", rProperty:="toolTipText")
        ' The field stores entries as markup, so the text is checked inside its Text element.
        Assert.Contains("<Text>Rebooted after patching</Text>", TestServer.ReadItem(lId).Fields("FLD:U$WORKLOG").Value)

        ' The stored entry is shown read-only, its attachment as a download link.
        Assert.NotEmpty(c.FindAll("HtmlArea", "html", "<div class='weltavel-historyEntryBody'>Rebooted after patching</div>"))
        ' Single requires exactly one HTML value to hold a download link into the IL file store.
        Dim lHtml = Values(c, "html").Single(Function(h) h.Contains("/download?filestore=IL"))
        ' The href is HTML-encoded in the markup, so it is decoded before being requested.
        Dim lUrl = Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(lHtml, "href='([^']*)'").Groups(1).Value)
        Dim lStatus As Integer
        Assert.Equal("ok!", c.GetPage(lUrl, lStatus))
    End Sub

    <Fact>
    Public Sub CustomActionOpensResolvedUrl()
        Dim lId = TestServer.NewItem("TYP:2", "srv-j43")
        Dim c = TestServer.Open("item/display/" & lId)
        c.Send(c.Field("Web page", "Button"), EventType.Click, "")
        Assert.Equal({"http://srv-j43.example.org/", "_blank"}, c.LastCall("openWindow"))
    End Sub

    ''' <summary>
    ''' The purchase date of 2024-02-01 falls after a last boot of 2024-01-01, which breaks the
    ''' cross-field rule. The item's Save then shows an error box, and Purchased stays "" in the
    ''' store.
    ''' </summary>
    <Fact>
    Public Sub CrossFieldRuleBlocksSave()
        Dim lId = TestServer.NewItem("TYP:2", "srv-cross")
        Dim c = TestServer.Open("item/edit/" & lId)
        c.Send(c.Field("Purchased", "Datebox"), EventType.PropertyChange, "2024-02-01")
        c.Send(c.Field("Last boot", "DateTimeBox"), EventType.PropertyChange, "2024-01-01T10:00:00")
        Assert.Equal("The last boot cannot be before the purchase date", c.Prop(c.Field("Last boot", "ErrorIndicator"), "errorMessage"))
        c.Click("Save & close", rProperty:="toolTipText")
        ' The value of the last window call is its JSON argument list: a title and a message.
        Assert.Equal("[""Error"",""One or more fields has an invalid value""]", c.WindowCalls.Last.Value)
        Assert.Equal("", TestServer.ReadItem(lId).Fields("FLD:U$PURCHASED").Value)
    End Sub

    ''' <summary>
    ''' Choosing "1" for Virtual makes Backup time read-only and empties it. Choosing "0" makes it
    ''' editable again and brings back the earlier entry, 02:30:00.
    ''' </summary>
    <Fact>
    Public Sub ConditionalReadOnlyRevertsAndRestoresEntry()
        Dim lId = TestServer.NewItem("TYP:2", "srv-readonly")
        Dim c = TestServer.Open("item/edit/" & lId)
        Dim lBackup = c.Field("Backup time", "Timebox")
        c.Send(lBackup, EventType.PropertyChange, "02:30:00")
        Dim lVirtual = c.Field("Virtual", "ComboBox")
        c.Send(lVirtual, EventType.Selection_Changed, "[""1""]")
        c.Send(lVirtual, EventType.Leave, "")
        Assert.Equal("True", c.Prop(lBackup, "readOnly"))
        Assert.Equal("", c.Prop(lBackup, "value"))
        c.Send(lVirtual, EventType.Selection_Changed, "[""0""]")
        c.Send(lVirtual, EventType.Leave, "")
        Assert.Equal("False", c.Prop(lBackup, "readOnly"))
        Assert.Equal("02:30:00", c.Prop(lBackup, "value"))
    End Sub

    ''' <summary>
    ''' The item already has one "Runs on" link, and picking another makes two. "Save &amp; Close"
    ''' on the details form puts the error on the field. "Save &amp; close" on the item then gives a
    ''' message box, and only the first link stays stored.
    ''' </summary>
    <Fact>
    Public Sub LinksAboveMaximumBlockSave()
        Dim lId = TestServer.NewItem("TYP:2", "srv-max", rRunsOn:=TestServer.NewItem("TYP:2", "srv-max-host"))
        Dim lOther = TestServer.NewItem("TYP:2", "srv-max-other")
        Dim c = TestServer.Open("item/edit/" & lId)
        PickServer(c, lOther)
        c.Click("Save & Close", rProperty:="toolTipText")
        Assert.StartsWith("There are 2 links which is more than the maximum", c.Prop(c.Field("Runs on", "ErrorIndicator"), "errorMessage"))
        c.Click("Save & close", rProperty:="toolTipText")
        Assert.Equal("msgBox", c.WindowCalls.Last.Key)
        Assert.Single(RunsOn(lId))
    End Sub

#Region " Helpers "

    ''' <summary>The IDs of the item's "Runs on" links.</summary>
    Private Shared Function RunsOn(rId As String) As List(Of String)
        ' "VLK:1:F" is the link-set key the item form shows as "Runs on". Its links are cast to
        ' CILinkData to read their IDs.
        Return TestServer.ReadItem(rId).LinkSets("VLK:1:F").CILinks.Cast(Of CILinkData).Select(Function(l) l.ObjectID).ToList
    End Function

    Private Shared Function ReadLink(rOlk As String) As CILink
        Dim lLink As CILink = Nothing
        ' GetCILink returns 0 on success, which is asserted here, and fills lLink through its
        ' ByRef argument.
        Assert.Equal(0, TestServer.Store.GetCILink(rOlk, lLink, Nothing))
        Return lLink
    End Function

    Private Shared Function Attachments(rId As String) As List(Of FileAttachmentsEntry)
        ' The attachments field holds serialized data, which is parsed into a
        ' FileAttachmentCollection to list the entries.
        Return New FileAttachmentCollection(New SerializedData(TestServer.ReadItem(rId).Fields("FLD:U$ATTACHMENTS").Value)).Cast(Of FileAttachmentsEntry).ToList
    End Function

    ''' <summary>Clicks the item tab's Save (save and close) and checks it closed.</summary>
    Private Shared Sub Save(c As WaspClient)
        c.Click("Save & close", rProperty:="toolTipText")
        ' The item route leaving the URL shows that the tab closed, which it does only when the
        ' save went through.
        Assert.DoesNotContain("/item/edit/", c.LastUrl)
    End Sub

    ''' <summary>Every value of a property among the live components (titles, HTML ...).</summary>
    Private Shared Function Values(c As WaspClient, rName As String) As List(Of String)
        ' Components lacking the property are skipped. Convert.ToString turns a Nothing value into
        ' "".
        Return c.Components.Values.Where(Function(p) p.ContainsKey(rName)).Select(Function(p) Convert.ToString(p(rName))).ToList
    End Function

    ''' <summary>"Runs on" › Link: picks a server in the selection form.</summary>
    Private Shared Sub PickServer(c As WaspClient, rServer As String)
        c.Send(c.Field("Runs on", "Button", "Link"), EventType.Click, "")
        Dim lPicker = c.Find("Form", "titleHtml", "Select Server(s)")
        c.Send(c.GridWithin(lPicker, rServer), EventType.Selection_Changed, mJson.Serialize({rServer}))
        ' Other open forms may hold a "Select" button too, so the first one under the picker form
        ' is clicked.
        c.Send(c.FindAll("Button", "text", "Select").First(Function(id) c.Under(id, lPicker)), EventType.Click, "")
    End Sub

    ''' <summary>Picks a file in an upload control, posts its bytes as the browser does, reports it uploaded; returns its server name.</summary>
    Private Shared Function UploadFile(c As WaspClient, rControl As String, rName As String, rContent As String) As String
        Dim lBytes = Encoding.UTF8.GetBytes(rContent)
        c.Send(rControl, EventType.File_Selected, mJson.Serialize({New With {.name = rName, .size = lBytes.Length, .lastModified = 1700000000000L}}))
        ' The third element of the upload call is a JSON array, and its second entry is the name
        ' the server gave the file.
        Dim lServerName = CStr(CType(mJson.DeserializeObject(c.ComponentCalls.Last(Function(k) k(0) = rControl AndAlso k(1) = "upload")(2)), Object())(1))
        Assert.Equal(200, c.Upload(lServerName, lBytes))
        ' File_Uploaded sends the server name back with the original name and size, after the
        ' bytes were accepted with HTTP 200.
        c.Send(rControl, EventType.File_Uploaded, mJson.Serialize(New With {.name = rName, .serverName = lServerName, .size = lBytes.Length, .lastModified = 1700000000000L}))
        Return lServerName
    End Function

    ''' <summary>Selects an attachment row and clicks an entry of its row menu.</summary>
    Private Shared Sub AttachmentMenu(c As WaspClient, rKey As String, rEntry As String)
        ' The grid is found within the Attachments label's area by the attachment's row key, and
        ' only that row is selected before the menu entry is clicked.
        c.RowMenu(c.GridWithin(c.Find("Label", "html", "Attachments"), rKey), {rKey}, rEntry)
    End Sub

#End Region

End Class
