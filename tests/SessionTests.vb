Imports ZalvaRen.Wasp

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Log on, the desktop and its routes, sign out, personal settings, preview and recent items.</summary>
Public Class SessionTests

    <Fact>
    Public Sub LogonPageWrongPasswordAndDesktop()
        TestServer.EnsureStarted()
        Dim lStatus As Integer
        Dim lPage As String = New WaspClient(TestServer.BASEURL).GetPage("/item/display/CI:1", lStatus)
        Assert.Contains("WELTAVEL - Weltavel", lPage)
        Assert.Contains("/item/display/CI:1", lPage)
        Assert.Contains("wrong password", TestServer.WrongPasswordPage)

        Dim lClient As WaspClient = TestServer.Open("")
        Assert.NotEqual("", lClient.WindowId)
        Assert.NotEmpty(lClient.FindAll("TabPanel", "type", "TabPanel"))
    End Sub

    ''' <summary>Settings › Log out asks first; No keeps the logon, Yes ends the logon, so the browser gets the logon page again.</summary>
    <Fact>
    Public Sub SignOut()
        Dim lClient As WaspClient = TestServer.NewSession("user")
        lClient.OpenWindow("")
        lClient.Click("Log out", "MenuItem")
        lClient.Answer(EventType.No_Pressed)
        Assert.Null(lClient.LastCall("logout"))
        lClient.Click("Log out", "MenuItem")
        Assert.Equal("Are you sure you want to sign out?", lClient.LastCall("confirm")(1))
        lClient.Answer(EventType.Yes_Pressed)
        Assert.NotNull(lClient.LastCall("logout"))
        Dim lStatus As Integer
        Assert.Contains("nexturl", lClient.GetPage("/", lStatus))
        Assert.Equal("logout", CStr(lClient.OpenWindow("")(0)("n")))
    End Sub

    ''' <summary>Settings › Change Password… changes the user's password in the back end.</summary>
    <Fact>
    Public Sub ChangePassword()
        Dim lClient As WaspClient = ChangePasswordDialog("user", "s3cret", "s3cret")
        Assert.Empty(lClient.FindAll("Textbox", "label", "Old password"))
        Dim lSession As ZalvaRen.Weltavel.UI.Session = TestServer.StandIn("user", "s3cret")
        Assert.True(lSession.IsLoggedIn)
        lSession.SetPassword("USR:2", "s3cret", "user", New ZalvaRen.Weltavel.Common.ErrorInfo)
    End Sub

    ''' <summary>Route USER/&lt;userid&gt; shows another user's profile (no Edit) and its e-mail button mails them.</summary>
    <Fact>
    Public Sub UserProfile()
        Dim lClient As WaspClient = TestServer.Open("user/admin", "user")
        Assert.Equal("/user/usr:1", lClient.LastUrl)
        Assert.Equal("admin@example.org", lClient.Prop(lClient.Find("Textbox", "label", "Email"), "text"))
        Assert.Contains("""Administrators"",""Publisher""", lClient.AllText())
        Assert.Equal("False", lClient.Prop(lClient.Find("Button", "text", "Edit"), "visible"))
        lClient.Click("Send Email", rProperty:="toolTipText")
        Assert.Equal("admin@example.org", CStr(lClient.LastCall("email")(0)))
    End Sub

    ''' <summary>Settings › User Details…, Edit, change contact fields, Apply saves them to the user.</summary>
    <Fact>
    Public Sub EditOwnContactDetails()
        Dim lClient As WaspClient = TestServer.Open("", "user")
        lClient.Click("User Details...", "MenuItem")
        lClient.Click("Edit")
        Dim strPhone As String = "+44 20 " & Date.Now.Ticks Mod 10000000
        lClient.Send(lClient.Find("Textbox", "label", "Phone 1"), EventType.Input, strPhone)
        lClient.Send(lClient.Find("Textbox", "label", "Job Title"), EventType.Input, "Senior Analyst")
        lClient.Click("Apply")
        Assert.Equal("True", lClient.Prop(lClient.Find("Button", "text", "Edit"), "visible"))
        Dim lUser = TestServer.StandIn().Cache.Users("USR:2")
        Assert.Equal(strPhone, lUser.Phone1)
        Assert.Equal("Senior Analyst", lUser.JobTitle)
        Assert.Equal("Uma", lUser.FirstName)
    End Sub

    ''' <summary>Settings › Home group › &lt;group&gt; switches the home group and keeps it for the next logon.</summary>
    <Fact>
    Public Sub HomeGroup()
        Dim lClient As WaspClient = TestServer.NewSession("user")
        lClient.OpenWindow("")
        Dim strMenu As String = lClient.Find("MenuItem", "text", "Home group: Service Desk")
        lClient.Click("Change Board", "MenuItem")
        Assert.Equal("Home group: Change Board", lClient.Prop(strMenu, "text"))

        Dim lNext As WaspClient = TestServer.NewSession("user")
        lNext.OpenWindow("")
        strMenu = lNext.Find("MenuItem", "text", "Home group: Change Board")
        lNext.Click("Service Desk", "MenuItem")
        Assert.Equal("Home group: Service Desk", lNext.Prop(strMenu, "text"))
    End Sub

    ''' <summary>Settings › "Hide items in final state" decides whether queries leave final-state items out, and is kept.</summary>
    <Fact>
    Public Sub HideItemsInFinalState()
        Dim lClient As WaspClient = TestServer.NewSession("user")
        lClient.OpenWindow("")
        Dim strCheck As String = lClient.Find("CheckedMenuItem", "text", "Hide items in final state")
        Assert.Equal("True", lClient.Prop(strCheck, "checked"))
        lClient.Send(strCheck, EventType.Uncheck, "false")
        lClient.OpenWindow("")
        strCheck = lClient.Find("CheckedMenuItem", "text", "Hide items in final state")
        Assert.Equal("False", lClient.Prop(strCheck, "checked"))
        lClient.Click("Find everything owned by me", "MenuItem")
        Assert.DoesNotContain("ignoring items in final state", lClient.AllText())

        lClient.Send(strCheck, EventType.Check, "true")
        lClient.Click("Find everything owned by me", "MenuItem")
        Assert.Contains("Items owned by me (ignoring items in final state)", lClient.AllText())
    End Sub

    ''' <summary>An administrator's "Elevated mode" offers every status of the life cycle to promote to.</summary>
    <Fact>
    Public Sub ElevatedMode()
        Dim lClient As WaspClient = RecentAfter("admin", "item/history/CI:101")
        Dim strMenu As String = lClient.RowMenu(lClient.GridWith("CI:101"), {"CI:101"})
        Assert.Empty(PromoteTargets(lClient, strMenu, "New"))
        Assert.Single(PromoteTargets(lClient, strMenu, "Retired"))

        lClient.Send(lClient.Find("CheckedMenuItem", "text", "Elevated mode"), EventType.Check, "true")
        lClient.ContextMenu(strMenu, "CI:101")
        Assert.Single(PromoteTargets(lClient, strMenu, "New"))
    End Sub

    ''' <summary>An administrator's Settings › Server Status lists the sessions, their users, windows and tabs.</summary>
    <Fact>
    Public Sub ServerStatus()
        Dim lClient As WaspClient = TestServer.Open("")
        Assert.Equal("True", lClient.Prop(lClient.Find("MenuItem", "text", "Server Status"), "visible"))
        lClient.Click("Server Status", "MenuItem")
        lClient.Find("Form", "titleHtml", "Web Server Status")
        Dim lText As String = lClient.AllText()
        Assert.Contains("User: Ada Administrator (admin)", lText)
        Assert.Contains("User: Uma User (user)", lText)
        Assert.Contains("Tab: Item Explorer", lText)
        Assert.Contains("Browser Window: " & lClient.WindowId, lText)

        Dim lUser As WaspClient = TestServer.Open("", "user")
        Assert.Equal("False", lUser.Prop(lUser.Find("MenuItem", "text", "Server Status"), "visible"))
    End Sub

    ''' <summary>Selecting one row previews the item in the side pane; a linked item opens in the pane with a way back.</summary>
    <Fact>
    Public Sub PreviewItem()
        Dim lClient As WaspClient = RecentAfter("admin", "item/history/CI:101")
        Dim strPane As String = lClient.Find("Panel", "titleHtml", "Preview")
        lClient.Send(strPane, EventType.Expand, "")
        lClient.Send(lClient.GridWith("CI:101"), EventType.Selection_Changed, "[""CI:101""]")
        Dim strHtml As String = lClient.Children(strPane).Last
        Assert.Contains("srv-web-01.example.org", lClient.Prop(strHtml, "html"))
        Assert.Contains("data-link=""CI:102""", lClient.Prop(strHtml, "html"))

        lClient.Send(strHtml, EventType.Link_Click, "CI:102")
        Assert.Contains("srv-host-01.example.org", lClient.Prop(strHtml, "html"))
        Assert.Contains("Previous Item", lClient.Prop(strHtml, "html"))
        lClient.Send(strHtml, EventType.Link_Click, "PREVIOUS")
        Assert.Contains("srv-web-01.example.org", lClient.Prop(strHtml, "html"))
    End Sub

    ''' <summary>The toolbar's Recent lists the items the user has just worked with, as many as chosen; a link displayed between them is passed over.</summary>
    <Fact>
    Public Sub RecentItems()
        Dim lClient As WaspClient = RecentAfter("user", "item/history/CI:103", "link/display/OLK:107", "item/history/CI:101")
        Assert.Equal("", lClient.Errors())
        Dim strGrid As String = lClient.GridWith("CI:103", "CI:101")
        Assert.NotNull(strGrid)
        lClient.ComponentCalls.Clear()
        lClient.Send(lClient.Find("ComboBox", "label", "Number of items to list"), EventType.Selection_Changed, "[""25""]")
        Assert.Contains("CI:101", lClient.GridRows(strGrid).Keys)
    End Sub

    ''' <summary>Changing the password: new and confirm must match, and a wrong old password keeps the dialog open and the password.</summary>
    <Fact>
    Public Sub ChangePasswordRejected()
        Dim lClient As WaspClient = ChangePasswordDialog("wrong", "abc", "abd")
        Assert.Equal("New passwords do not match", CStr(lClient.LastCall("msgBox")(1)))

        lClient.Send(lClient.Find("Textbox", "label", "Confirm password"), EventType.Input, "abc")
        lClient.Click("Change")
        Assert.Contains("The current password is not correct", lClient.AllText())
        Assert.NotEmpty(lClient.FindAll("Textbox", "label", "Old password"))
        Assert.True(TestServer.StandIn("user").IsLoggedIn)
    End Sub

    ''' <summary>Route USER/&lt;unknown&gt; shows error CWG130 and opens no user tab.</summary>
    <Fact>
    Public Sub UnknownUserRoute()
        Dim lClient As WaspClient = TestServer.Open("user/nobody", "user")
        Assert.Contains("CWG130E", lClient.AllText())
        Assert.Empty(lClient.FindAll("Textbox", "label", "Userid"))
    End Sub

    ''' <summary>Closing one's own details tab with unsaved edits asks first; Yes saves them and closes the tab.</summary>
    <Fact>
    Public Sub CloseEditedDetailsSaves()
        Dim lClient As WaspClient = TestServer.Open("user/user", "user")
        lClient.Click("Edit")
        lClient.Send(lClient.Find("Textbox", "label", "Phone 2"), EventType.Input, "0800 123")
        Dim strTab As String = lClient.Find("Panel", "titleHtml", "Uma User")
        lClient.Send(strTab, EventType.Close_Requested, "")
        Assert.Equal("Unsaved Changes", lClient.LastCall("confirm")(0))
        Assert.True(lClient.Components.ContainsKey(strTab))
        lClient.Answer(EventType.Yes_Pressed)
        Assert.False(lClient.Components.ContainsKey(strTab))
        Assert.Equal("0800 123", TestServer.StandIn("user").Cache.Users("USR:2").Phone2)
    End Sub

    ''' <summary>A new session of the user that opened these routes, then the toolbar's Recent list.</summary>
    Private Shared Function RecentAfter(rUser As String, ParamArray rPaths As String()) As WaspClient
        Dim lClient As WaspClient = TestServer.NewSession(rUser)
        For Each strPath As String In rPaths
            lClient.OpenWindow(strPath)
        Next
        lClient.Click("Recent")
        Return lClient
    End Function

    ''' <summary>A new session of "user" that fills Settings › Change Password… with these passwords and presses Change.</summary>
    Private Shared Function ChangePasswordDialog(rOld As String, rNew As String, rConfirm As String) As WaspClient
        Dim lClient As WaspClient = TestServer.NewSession("user")
        lClient.OpenWindow("")
        lClient.Click("Change Password...", "MenuItem")
        lClient.Send(lClient.Find("Textbox", "label", "Old password"), EventType.Input, rOld)
        lClient.Send(lClient.Find("Textbox", "label", "New password"), EventType.Input, rNew)
        lClient.Send(lClient.Find("Textbox", "label", "Confirm password"), EventType.Input, rConfirm)
        lClient.Click("Change")
        Return lClient
    End Function

    ''' <summary>Entries with that text in the Promote submenu of a context menu.</summary>
    Private Shared Function PromoteTargets(rClient As WaspClient, rMenu As String, rText As String) As List(Of String)
        Return rClient.Children(rClient.Prop(rClient.MenuEntry(rMenu, "Promote"), "subMenu")).Where(Function(id) rClient.Prop(id, "text") = rText).ToList
    End Function

End Class
