Imports System.Text
Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' Editing fields on the item form (J37-J43): ordinary fields, group/user fields, links and their details,
''' file attachments, history entries, custom action buttons. Each test works on servers of its own, made
''' through the stand-in, and drives the item form over HTTP.
''' </summary>
Public Class FieldTests
    Private Shared ReadOnly mJson As New JavaScriptSerializer

    <Fact>
    Public Sub OrdinaryFieldsValidateCalculateAndSave()
        Dim lId = NewServer("srv-j37")
        Dim c = OpenForm("item/edit/" & lId)
        Dim lCpus = Field(c, "CPUs", "Textbox")
        c.Send(lCpus, EventType.Leave, "0")
        Assert.Equal("CPUs must not be below 1", Prop(c, Field(c, "CPUs", "ErrorIndicator"), "errorMessage"))
        c.Send(lCpus, EventType.Leave, "8")
        c.Send(Field(c, "Memory (GB)", "Textbox"), EventType.Leave, "16")
        Assert.Equal("2", Prop(c, Field(c, "Per CPU (GB)", "Textbox"), "text"))
        Dim lEnvironment = Field(c, "Environment", "ComboBox")
        c.Send(lEnvironment, EventType.Selection_Changed, "[""Test""]")
        c.Send(lEnvironment, EventType.Leave, "")
        Save(c)
        Dim lCI = ReadCI(lId)
        Assert.Equal("8", lCI.Fields("FLD:U$CPUS").Value)
        Assert.Equal("2", lCI.Fields("FLD:U$MEMORYPERCPU").Value)
        Assert.Equal("Test", lCI.Fields("FLD:U$ENVIRONMENT").Value)
    End Sub

    <Fact>
    Public Sub GroupUserFieldsMeButtonAndDisplayUser()
        Dim lId = NewServer("srv-j38")
        Dim c = OpenForm("item/edit/" & lId)
        Dim lOwner = Field(c, "Owner", "ComboBox")
        c.Send(lOwner, EventType.Selection_Changed, "[""GRP:1/""]")
        c.Send(lOwner, EventType.Leave, "")
        c.Send(Field(c, "Contact", "Button", "Me"), EventType.Click, "")
        Assert.Equal("GRP:1/USR:1", Prop(c, Field(c, "Contact", "ComboBox"), "value"))
        Save(c)
        Dim lCI = ReadCI(lId)
        Assert.Equal("GRP:1/", lCI.Fields("FLD:O$CIOWNER").Value)
        Assert.Equal("GRP:1/USR:1", lCI.Fields("FLD:U$CONTACT").Value)

        c = OpenForm("item/display/" & lId)
        c.Send(Field(c, "Contact", "Button", "Show user details"), EventType.Click, "")
        Assert.Equal("[""/user/usr:1""]", c.WindowCalls.Last(Function(k) k.Key = "setUrl").Value)
    End Sub

    <Fact>
    Public Sub LinkAndUnlinkRelatedItem()
        Dim lHost = NewServer("srv-j39-host")
        Dim lId = NewServer("srv-j39")
        Dim c = OpenForm("item/edit/" & lId)
        c.Send(Field(c, "Runs on", "Button", "Link"), EventType.Click, "")
        Dim lPicker = c.Find("Form", "titleHtml", "Select Server(s)")
        c.Send(GridWithRow(c, lHost, lPicker), EventType.Selection_Changed, mJson.Serialize({lHost}))
        c.Send(c.FindAll("Button", "text", "Select").First(Function(id) Under(c, id, lPicker)), EventType.Click, "")
        ' The new relationship's details form: Save there adds the link to the field, the item's Save stores it.
        c.Send(Field(c, "Role", "Textbox"), EventType.Leave, "Web tier")
        c.Send(c.Find("Button", "toolTipText", "Save & Close"), EventType.Click, "")
        Save(c)
        Dim lOlk = RunsOn(lId).Single
        Assert.Equal(lHost, ReadLink(lOlk).TargetObjectID)
        Assert.Equal("Web tier", ReadLink(lOlk).Fields("FLD:U$LKROLE").Value)

        c = OpenForm("item/edit/" & lId)
        c.Send(GridWithRow(c, lOlk, c.Find("Label", "html", "Runs on")), EventType.Selection_Changed, mJson.Serialize({lOlk}))
        c.Send(Field(c, "Runs on", "Button", "Unlink"), EventType.Click, "")
        Save(c)
        Assert.Empty(RunsOn(lId))
    End Sub

    <Fact>
    Public Sub RelationshipDetailsEditAndHistory()
        Dim lHost = NewServer("srv-j40-host")
        Dim lId = NewServer("srv-j40", lHost)
        Dim lOlk = RunsOn(lId).Single

        Dim c = OpenForm("link/display/" & lOlk)
        Assert.Contains(Values(c, "titleHtml"), Function(t) t.Contains("[srv-j40]</font> <i>Runs on</i> Server <font color='#5ABDB4'>[srv-j40-host]</font> - Display Relationship"))

        c = OpenForm("item/edit/" & lId)
        c.Send(GridWithRow(c, lOlk, c.Find("Label", "html", "Runs on")), EventType.Selection_Changed, mJson.Serialize({lOlk}))
        c.Send(Field(c, "Runs on", "Button", "History"), EventType.Click, "")
        Assert.Contains(Values(c, "html"), Function(h) h.Contains("Create link") AndAlso h.Contains("[srv-j40-host]"))
        c.Send(Field(c, "Runs on", "Button", "Edit"), EventType.Click, "")
        c.Send(Field(c, "Role", "Textbox"), EventType.Leave, "Database tier")
        c.Send(c.Find("Button", "toolTipText", "Save & Close"), EventType.Click, "")
        Save(c)
        Assert.Equal("Database tier", ReadLink(lOlk).Fields("FLD:U$LKROLE").Value)
    End Sub

    <Fact>
    Public Sub FileAttachmentsUploadDownloadRenameRemove()
        Dim lId = NewServer("srv-j41")
        Dim c = OpenForm("item/edit/" & lId)
        Dim lServerName = UploadFile(c, Field(c, "Attachments", "FilePickerButton"), "notes.txt", "hello")
        c.Send(c.Find("Button", "toolTipText", "Save & keep open"), EventType.Click, "")
        Dim lKey = "FIL:" & lServerName
        Assert.Equal("notes.txt", Attachments(lId).Single.Name)

        AttachmentMenu(c, lKey, "Download")
        Dim lStatus As Integer
        Assert.Equal("hello", c.GetPage(JsonArg(c.WindowCalls.Last(Function(k) k.Key = "download").Value, 0), lStatus))
        AttachmentMenu(c, lKey, "Properties")
        Assert.NotEmpty(c.FindAll("Form", "titleHtml", "notes.txt Properties"))

        c.Send(c.Find("Button", "toolTipText", "Edit"), EventType.Click, "")
        AttachmentMenu(c, lKey, "Rename")
        c.Send(c.FindAll("Textbox", "text", "notes.txt").Last, EventType.PropertyChange, "readme")
        c.Send(c.Find("Button", "text", "Rename"), EventType.Click, "")
        c.Send(c.Find("Button", "toolTipText", "Save & keep open"), EventType.Click, "")
        Assert.Equal("readme.txt", Attachments(lId).Single.Name)

        c.Send(c.Find("Button", "toolTipText", "Edit"), EventType.Click, "")
        AttachmentMenu(c, lKey, "Remove")
        Save(c)
        Assert.Empty(Attachments(lId))
    End Sub

    <Fact>
    Public Sub HistoryEntryWithAttachment()
        Dim lId = NewServer("srv-j42")
        Dim c = OpenForm("item/edit/" & lId)
        c.Send(Field(c, "Work log", "Textarea"), EventType.Leave, "Rebooted after patching")
        UploadFile(c, Field(c, "Work log", "FilePickerButton"), "boot.log", "ok!")
        c.Send(c.Find("Button", "toolTipText", "Save & keep open"), EventType.Click, "")
        Assert.Contains("<Text>Rebooted after patching</Text>", ReadCI(lId).Fields("FLD:U$WORKLOG").Value)

        ' The stored entry is shown read-only, its attachment as a download link.
        Assert.NotEmpty(c.FindAll("HtmlArea", "html", "<div class='weltavel-historyEntryBody'>Rebooted after patching</div>"))
        Dim lHtml = Values(c, "html").Single(Function(h) h.Contains("/download?filestore=IL"))
        Dim lUrl = Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(lHtml, "href='([^']*)'").Groups(1).Value)
        Dim lStatus As Integer
        Assert.Equal("ok!", c.GetPage(lUrl, lStatus))
    End Sub

    <Fact>
    Public Sub CustomActionOpensResolvedUrl()
        Dim lId = NewServer("srv-j43")
        Dim c = OpenForm("item/display/" & lId)
        c.Send(Field(c, "Web page", "Button"), EventType.Click, "")
        Assert.Equal("[""http://srv-j43.example.org/"",""_blank""]", c.WindowCalls.Last(Function(k) k.Key = "openWindow").Value)
    End Sub

    <Fact>
    Public Sub CrossFieldRuleBlocksSave()
        Dim lId = NewServer("srv-cross")
        Dim c = OpenForm("item/edit/" & lId)
        c.Send(Field(c, "Purchased", "Datebox"), EventType.PropertyChange, "2024-02-01")
        c.Send(Field(c, "Last boot", "DateTimeBox"), EventType.PropertyChange, "2024-01-01T10:00:00")
        Assert.Equal("The last boot cannot be before the purchase date", Prop(c, Field(c, "Last boot", "ErrorIndicator"), "errorMessage"))
        c.Send(c.Find("Button", "toolTipText", "Save & close"), EventType.Click, "")
        Assert.Equal("[""Error"",""One or more fields has an invalid value""]", c.WindowCalls.Last.Value)
        Assert.Equal("", ReadCI(lId).Fields("FLD:U$PURCHASED").Value)
    End Sub

    <Fact>
    Public Sub ConditionalReadOnlyRevertsAndRestoresEntry()
        Dim lId = NewServer("srv-readonly")
        Dim c = OpenForm("item/edit/" & lId)
        Dim lBackup = Field(c, "Backup time", "Timebox")
        c.Send(lBackup, EventType.PropertyChange, "02:30:00")
        Dim lVirtual = Field(c, "Virtual", "ComboBox")
        c.Send(lVirtual, EventType.Selection_Changed, "[""1""]")
        c.Send(lVirtual, EventType.Leave, "")
        Assert.Equal("True", Prop(c, lBackup, "readOnly"))
        Assert.Equal("", Prop(c, lBackup, "value"))
        c.Send(lVirtual, EventType.Selection_Changed, "[""0""]")
        c.Send(lVirtual, EventType.Leave, "")
        Assert.Equal("False", Prop(c, lBackup, "readOnly"))
        Assert.Equal("02:30:00", Prop(c, lBackup, "value"))
    End Sub

    <Fact>
    Public Sub LinksAboveMaximumBlockSave()
        Dim lId = NewServer("srv-max", NewServer("srv-max-host"))
        Dim lOther = NewServer("srv-max-other")
        Dim c = OpenForm("item/edit/" & lId)
        c.Send(Field(c, "Runs on", "Button", "Link"), EventType.Click, "")
        Dim lPicker = c.Find("Form", "titleHtml", "Select Server(s)")
        c.Send(GridWithRow(c, lOther, lPicker), EventType.Selection_Changed, mJson.Serialize({lOther}))
        c.Send(c.FindAll("Button", "text", "Select").First(Function(id) Under(c, id, lPicker)), EventType.Click, "")
        c.Send(c.Find("Button", "toolTipText", "Save & Close"), EventType.Click, "")
        Assert.StartsWith("There are 2 links which is more than the maximum", Prop(c, Field(c, "Runs on", "ErrorIndicator"), "errorMessage"))
        c.Send(c.Find("Button", "toolTipText", "Save & close"), EventType.Click, "")
        Assert.Equal("msgBox", c.WindowCalls.Last.Key)
        Assert.Single(RunsOn(lId))
    End Sub

#Region " Helpers "

    ''' <summary>A session of the stand-in (the store the web application uses), logged on as admin.</summary>
    Private Shared ReadOnly Property Store As ZalvaRen.Weltavel.UI.Session
        Get
            TestServer.EnsureStarted()
            Static lSession As ZalvaRen.Weltavel.UI.Session
            If lSession Is Nothing Then
                Dim lErr As ErrorInfo = Nothing
                lSession = New ZalvaRen.Weltavel.UI.Session
                lSession.Connect("localhost", 1, "localhost", 1, "localhost", 1, "localhost", 1, lErr)
                lSession.Logon("WELTAVEL", "admin", "admin", "INMEMORY", lErr)
            End If
            Return lSession
        End Get
    End Property

    ''' <summary>Creates a server in the Data Centre (optionally running on another) through the stand-in.</summary>
    Private Shared Function NewServer(rName As String, Optional rRunsOn As String = "") As String
        Dim lCI As CIObject = Nothing
        Dim lErr As ErrorInfo = Nothing
        Assert.Equal(0, Store.GetNewCI("TYP:2", "BKT:1", lCI, lErr))
        lCI.Fields("FLD:A$CINAME").Value = rName
        lCI.Fields("FLD:U$HOSTNAME").Value = rName & ".example.org"
        lCI.Fields("FLD:U$CPUS").Value = "4"
        If rRunsOn <> "" Then
            Dim lLink As CILink = Nothing
            Dim lKey As New ValidLinkKey("VLK:1:F")
            Assert.Equal(0, Store.GetNewCILink(lKey, "", rRunsOn, lLink, lErr))
            lCI.LinkSets(lKey).CILinks.Add(lLink)
        End If
        Assert.True(Store.CreateCI(lCI, Nothing, lErr) <= 4, lErr.ToString)
        Return lCI.ObjectID
    End Function

    Private Shared Function ReadCI(rId As String) As CIObject
        Dim lCI As CIObject = Nothing
        Assert.Equal(0, Store.GetCI(rId, lCI, Nothing, ge_CIDetail.AttributesAndLinks, False, False, Nothing))
        Return lCI
    End Function

    ''' <summary>The IDs of the item's "Runs on" links.</summary>
    Private Shared Function RunsOn(rId As String) As List(Of String)
        Return ReadCI(rId).LinkSets("VLK:1:F").CILinks.Cast(Of CILinkData).Select(Function(l) l.ObjectID).ToList
    End Function

    Private Shared Function ReadLink(rOlk As String) As CILink
        Dim lLink As CILink = Nothing
        Assert.Equal(0, Store.GetCILink(rOlk, lLink, Nothing))
        Return lLink
    End Function

    Private Shared Function Attachments(rId As String) As List(Of FileAttachmentsEntry)
        Return New FileAttachmentCollection(New SerializedData(ReadCI(rId).Fields("FLD:U$ATTACHMENTS").Value)).Cast(Of FileAttachmentsEntry).ToList
    End Function

    ''' <summary>Opens a route in a new window as admin.</summary>
    Private Shared Function OpenForm(rPath As String) As WaspClient
        Dim c = TestServer.LoggedOn()
        c.OpenWindow(rPath)
        Return c
    End Function

    ''' <summary>Clicks the item tab's Save (save and close) and checks it closed.</summary>
    Private Shared Sub Save(c As WaspClient)
        c.Send(c.Find("Button", "toolTipText", "Save & close"), EventType.Click, "")
        Assert.DoesNotContain("/item/edit/", c.WindowCalls.Last(Function(k) k.Key = "setUrl").Value)
    End Sub

    Private Shared Function Prop(c As WaspClient, rId As String, rName As String) As String
        Return Convert.ToString(If(c.Components(rId).ContainsKey(rName), c.Components(rId)(rName), ""))
    End Function

    ''' <summary>Every value of a property among the live components (titles, HTML ...).</summary>
    Private Shared Function Values(c As WaspClient, rName As String) As List(Of String)
        Return c.Components.Values.Where(Function(p) p.ContainsKey(rName)).Select(Function(p) Convert.ToString(p(rName))).ToList
    End Function

    Private Shared Function JsonArg(rArgs As String, rIndex As Integer) As String
        Return CStr(CType(mJson.DeserializeObject(rArgs), Object())(rIndex))
    End Function

    Private Shared Function Children(c As WaspClient, rId As String) As List(Of String)
        Return If(c.Components.ContainsKey(rId), CType(c.Components(rId)("children"), List(Of String)), New List(Of String))
    End Function

    ''' <summary>True when rId is rRoot or lies below it.</summary>
    Private Shared Function Under(c As WaspClient, rId As String, rRoot As String) As Boolean
        If rId = rRoot Then Return True
        Return Children(c, rRoot).Any(Function(lChild) Under(c, rId, lChild))
    End Function

    ''' <summary>The input of a labelled field on the form: the last visible component of the type (and text or tooltip) in the label's row.</summary>
    Private Shared Function Field(c As WaspClient, rLabel As String, rType As String, Optional rText As String = Nothing) As String
        Dim lLabel = c.Find("Label", "html", rLabel)
        Dim lRow = c.Components.Last(Function(p) Children(c, p.Key).Contains(lLabel)).Key
        Return c.Components.Keys.Last(Function(id) CStr(c.Components(id)("type")) = rType AndAlso
                                          (rText Is Nothing OrElse Prop(c, id, "text") = rText OrElse Prop(c, id, "toolTipText") = rText) AndAlso
                                          Prop(c, id, "visible") <> "False" AndAlso Under(c, id, lRow))
    End Function

    ''' <summary>The grid below rRoot (a component, or a label's row) whose rows include the key.</summary>
    Private Shared Function GridWithRow(c As WaspClient, rKey As String, rRoot As String) As String
        If CStr(c.Components(rRoot)("type")) = "Label" Then rRoot = c.Components.Last(Function(p) Children(c, p.Key).Contains(rRoot)).Key
        Return c.ComponentCalls.Last(Function(k) k(1) = "setRows" AndAlso k(2).Contains(mJson.Serialize(rKey)) AndAlso Under(c, k(0), rRoot))(0)
    End Function

    ''' <summary>Picks a file in an upload control, posts its bytes as the browser does, reports it uploaded; returns its server name.</summary>
    Private Shared Function UploadFile(c As WaspClient, rControl As String, rName As String, rContent As String) As String
        Dim lBytes = Encoding.UTF8.GetBytes(rContent)
        c.Send(rControl, EventType.File_Selected, mJson.Serialize({New With {.name = rName, .size = lBytes.Length, .lastModified = 1700000000000L}}))
        Dim lServerName = JsonArg(c.ComponentCalls.Last(Function(k) k(0) = rControl AndAlso k(1) = "upload")(2), 1)
        Assert.Equal(200, c.Upload(lServerName, lBytes))
        c.Send(rControl, EventType.File_Uploaded, mJson.Serialize(New With {.name = rName, .serverName = lServerName, .size = lBytes.Length, .lastModified = 1700000000000L}))
        Return lServerName
    End Function

    ''' <summary>Selects an attachment row and clicks an entry of its row menu.</summary>
    Private Shared Sub AttachmentMenu(c As WaspClient, rKey As String, rEntry As String)
        Dim lGrid = GridWithRow(c, rKey, c.Find("Label", "html", "Attachments"))
        c.Send(lGrid, EventType.Selection_Changed, mJson.Serialize({rKey}))
        Dim lMenu = Prop(c, lGrid, "contextMenu")
        c.Send(lMenu, EventType.Before_Dropdown, rKey)
        c.Send(Children(c, lMenu).Single(Function(id) Prop(c, id, "text") = rEntry), EventType.Click, "")
    End Sub

#End Region

End Class
