Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Log on, the desktop and its routes, sign out, personal settings, preview and recent items (J01-J12).</summary>
Public Class SessionTests

    <Fact>
    Public Sub LogonPageWrongPasswordAndDesktop()
        TestServer.EnsureStarted()
        Dim lStatus As Integer
        Dim lPage As String = New WaspClient(TestServer.BASEURL).GetPage("/item/display/CI:1", lStatus)
        Assert.Contains("WELTAVEL - Weltavel", lPage)
        Assert.Contains("/item/display/CI:1", lPage)
        Assert.Contains("wrong password", TestServer.WrongPasswordPage)

        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("")
        Assert.NotEqual("", lClient.WindowId)
        Assert.NotEmpty(lClient.FindAll("TabPanel", "type", "TabPanel"))
    End Sub

    ''' <summary>J03: Settings › Log out asks first; No keeps the logon, Yes ends the logon, so the browser gets the logon page again.</summary>
    <Fact>
    Public Sub SignOut()
        Dim lClient As WaspClient = NewSession("user")
        lClient.OpenWindow("")
        lClient.Send(lClient.Find("MenuItem", "text", "Log out"), EventType.Click, "")
        lClient.Send("", EventType.No_Pressed, CStr(LastCall(lClient, "confirm")(3)))
        Assert.Null(LastCall(lClient, "logout"))
        lClient.Send(lClient.Find("MenuItem", "text", "Log out"), EventType.Click, "")
        Dim lConfirm As Object() = LastCall(lClient, "confirm")
        Assert.Equal("Are you sure you want to sign out?", lConfirm(1))
        lClient.Send("", EventType.Yes_Pressed, CStr(lConfirm(3)))
        Assert.NotNull(LastCall(lClient, "logout"))
        Dim lStatus As Integer
        Assert.Contains("nexturl", lClient.GetPage("/", lStatus))
        Assert.Equal("logout", CStr(lClient.OpenWindow("")(0)("n")))
    End Sub

    ''' <summary>J04: Settings › Change Password… changes the user's password in the back end.</summary>
    <Fact>
    Public Sub ChangePassword()
        Dim lClient As WaspClient = NewSession("user")
        lClient.OpenWindow("")
        lClient.Send(lClient.Find("MenuItem", "text", "Change Password..."), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Old password"), EventType.Input, "user")
        lClient.Send(lClient.Find("Textbox", "label", "New password"), EventType.Input, "s3cret")
        lClient.Send(lClient.Find("Textbox", "label", "Confirm password"), EventType.Input, "s3cret")
        lClient.Send(lClient.Find("Button", "text", "Change"), EventType.Click, "")
        Assert.Empty(lClient.FindAll("Textbox", "label", "Old password"))
        Dim lSession As ZalvaRen.Weltavel.UI.Session = BackEnd("user", "s3cret")
        Assert.True(lSession.IsLoggedIn)
        lSession.SetPassword("USR:2", "s3cret", "user", New ZalvaRen.Weltavel.Common.ErrorInfo)
    End Sub

    ''' <summary>J05: route USER/&lt;userid&gt; shows another user's profile (no Edit) and its e-mail button mails them.</summary>
    <Fact>
    Public Sub UserProfile()
        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.ComponentCalls.Clear()
        lClient.OpenWindow("user/admin")
        Assert.Equal("/user/usr:1", CStr(LastCall(lClient, "setUrl")(0)))
        Assert.Equal("admin@example.org", lClient.Components(lClient.Find("Textbox", "label", "Email"))("text"))
        Assert.Contains("""Administrators"",""Publisher""", lClient.AllText())
        Assert.Equal(False, lClient.Components(lClient.Find("Button", "text", "Edit"))("visible"))
        lClient.Send(lClient.Find("Button", "toolTipText", "Send Email"), EventType.Click, "")
        Assert.Equal("admin@example.org", CStr(LastCall(lClient, "email")(0)))
    End Sub

    ''' <summary>J06: Settings › User Details…, Edit, change contact fields, Apply saves them to the user.</summary>
    <Fact>
    Public Sub EditOwnContactDetails()
        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.OpenWindow("")
        lClient.Send(lClient.Find("MenuItem", "text", "User Details..."), EventType.Click, "")
        lClient.Send(lClient.Find("Button", "text", "Edit"), EventType.Click, "")
        Dim strPhone As String = "+44 20 " & Date.Now.Ticks Mod 10000000
        lClient.Send(lClient.Find("Textbox", "label", "Phone 1"), EventType.Input, strPhone)
        lClient.Send(lClient.Find("Textbox", "label", "Job Title"), EventType.Input, "Senior Analyst")
        lClient.Send(lClient.Find("Button", "text", "Apply"), EventType.Click, "")
        Assert.Equal(True, lClient.Components(lClient.Find("Button", "text", "Edit"))("visible"))
        Dim lUser = BackEnd("admin", "admin").Cache.Users("USR:2")
        Assert.Equal(strPhone, lUser.Phone1)
        Assert.Equal("Senior Analyst", lUser.JobTitle)
        Assert.Equal("Uma", lUser.FirstName)
    End Sub

    ''' <summary>J07: Settings › Home group › &lt;group&gt; switches the home group and keeps it for the next logon.</summary>
    <Fact>
    Public Sub HomeGroup()
        Dim lClient As WaspClient = NewSession("user")
        lClient.OpenWindow("")
        Dim strMenu As String = lClient.Find("MenuItem", "text", "Home group: Service Desk")
        lClient.Send(lClient.Find("MenuItem", "text", "Change Board"), EventType.Click, "")
        Assert.Equal("Home group: Change Board", lClient.Components(strMenu)("text"))

        Dim lNext As WaspClient = NewSession("user")
        lNext.OpenWindow("")
        strMenu = lNext.Find("MenuItem", "text", "Home group: Change Board")
        lNext.Send(lNext.Find("MenuItem", "text", "Service Desk"), EventType.Click, "")
        Assert.Equal("Home group: Service Desk", lNext.Components(strMenu)("text"))
    End Sub

    ''' <summary>J08: Settings › "Hide items in final state" decides whether queries leave final-state items out, and is kept.</summary>
    <Fact>
    Public Sub HideItemsInFinalState()
        Dim lClient As WaspClient = NewSession("user")
        lClient.OpenWindow("")
        Dim strCheck As String = lClient.Find("CheckedMenuItem", "text", "Hide items in final state")
        Assert.Equal(True, lClient.Components(strCheck)("checked"))
        lClient.Send(strCheck, EventType.Uncheck, "false")
        lClient.OpenWindow("")
        strCheck = lClient.Find("CheckedMenuItem", "text", "Hide items in final state")
        Assert.Equal(False, lClient.Components(strCheck)("checked"))
        lClient.Send(lClient.Find("MenuItem", "text", "Find everything owned by me"), EventType.Click, "")
        Assert.DoesNotContain("ignoring items in final state", lClient.AllText())

        lClient.Send(strCheck, EventType.Check, "true")
        lClient.Send(lClient.Find("MenuItem", "text", "Find everything owned by me"), EventType.Click, "")
        Assert.Contains("Items owned by me (ignoring items in final state)", lClient.AllText())
    End Sub

    ''' <summary>J09: an administrator's "Elevated mode" offers every status of the life cycle to promote to.</summary>
    <Fact>
    Public Sub ElevatedMode()
        Dim lClient As WaspClient = NewSession("admin")
        lClient.OpenWindow("item/history/CI:101")
        lClient.Send(lClient.Find("Button", "text", "Recent"), EventType.Click, "")
        Dim strGrid As String = lClient.ComponentCalls.Last(Function(c) c(1) = "setStore")(0)
        Dim strMenu As String = CStr(lClient.Components(strGrid)("contextMenu"))
        lClient.Send(strGrid, EventType.Selection_Changed, "[""CI:101""]")
        lClient.Send(strMenu, EventType.Before_Dropdown, "CI:101")
        Assert.Empty(PromoteTargets(lClient, strMenu, "New"))
        Assert.Single(PromoteTargets(lClient, strMenu, "Retired"))

        lClient.Send(lClient.Find("CheckedMenuItem", "text", "Elevated mode"), EventType.Check, "true")
        lClient.Send(strMenu, EventType.Before_Dropdown, "CI:101")
        Assert.Single(PromoteTargets(lClient, strMenu, "New"))
    End Sub

    ''' <summary>J10: an administrator's Settings › Server Status lists the sessions, their users, windows and tabs.</summary>
    <Fact>
    Public Sub ServerStatus()
        Dim lClient As WaspClient = TestServer.LoggedOn("admin")
        lClient.OpenWindow("")
        Assert.Equal(True, lClient.Components(lClient.Find("MenuItem", "text", "Server Status"))("visible"))
        lClient.Send(lClient.Find("MenuItem", "text", "Server Status"), EventType.Click, "")
        lClient.Find("Form", "titleHtml", "Web Server Status")
        Dim lText As String = lClient.AllText()
        Assert.Contains("User: Ada Administrator (admin)", lText)
        Assert.Contains("User: Uma User (user)", lText)
        Assert.Contains("Tab: Item Explorer", lText)
        Assert.Contains("Browser Window: " & lClient.WindowId, lText)

        Dim lUser As WaspClient = TestServer.LoggedOn("user")
        lUser.OpenWindow("")
        Assert.Equal(False, lUser.Components(lUser.Find("MenuItem", "text", "Server Status"))("visible"))
    End Sub

    ''' <summary>J11: selecting one row previews the item in the side pane; a linked item opens in the pane with a way back.</summary>
    <Fact>
    Public Sub PreviewItem()
        Dim lClient As WaspClient = NewSession("admin")
        lClient.OpenWindow("item/history/CI:101")
        lClient.Send(lClient.Find("Button", "text", "Recent"), EventType.Click, "")
        Dim strGrid As String = lClient.ComponentCalls.Last(Function(c) c(1) = "setStore")(0)
        Dim strPane As String = lClient.Find("Panel", "titleHtml", "Preview")
        lClient.Send(strPane, EventType.Expand, "")
        lClient.Send(strGrid, EventType.Selection_Changed, "[""CI:101""]")
        Dim strHtml As String = CType(lClient.Components(strPane)("children"), List(Of String)).Last
        Assert.Contains("srv-web-01.example.org", PaneHtml(lClient, strHtml))
        Assert.Contains("data-link=""CI:102""", PaneHtml(lClient, strHtml))

        lClient.Send(strHtml, EventType.Link_Click, "CI:102")
        Assert.Contains("srv-host-01.example.org", PaneHtml(lClient, strHtml))
        Assert.Contains("Previous Item", PaneHtml(lClient, strHtml))
        lClient.Send(strHtml, EventType.Link_Click, "PREVIOUS")
        Assert.Contains("srv-web-01.example.org", PaneHtml(lClient, strHtml))
    End Sub

    ''' <summary>J12: the toolbar's Recent lists the items the user has just worked with, as many as chosen.</summary>
    <Fact>
    Public Sub RecentItems()
        Dim lClient As WaspClient = NewSession("user")
        lClient.OpenWindow("item/history/CI:103")
        lClient.OpenWindow("item/history/CI:101")
        lClient.ComponentCalls.Clear()
        lClient.Send(lClient.Find("Button", "text", "Recent"), EventType.Click, "")
        Dim lRows As String = String.Join("", lClient.ComponentCalls.Where(Function(c) c(1) = "setRows").Select(Function(c) c(2)))
        Assert.Contains("""lt-0042""", lRows)
        Assert.Contains("""srv-web-01""", lRows)
        lClient.ComponentCalls.Clear()
        lClient.Send(lClient.Find("ComboBox", "label", "Number of items to list"), EventType.Selection_Changed, "[""25""]")
        Assert.Contains("""srv-web-01""", String.Join("", lClient.ComponentCalls.Where(Function(c) c(1) = "setRows").Select(Function(c) c(2))))
    End Sub

    ''' <summary>Changing the password: new and confirm must match, and a wrong old password keeps the dialog open and the password.</summary>
    <Fact>
    Public Sub ChangePasswordRejected()
        Dim lClient As WaspClient = NewSession("user")
        lClient.OpenWindow("")
        lClient.Send(lClient.Find("MenuItem", "text", "Change Password..."), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Old password"), EventType.Input, "wrong")
        lClient.Send(lClient.Find("Textbox", "label", "New password"), EventType.Input, "abc")
        lClient.Send(lClient.Find("Textbox", "label", "Confirm password"), EventType.Input, "abd")
        lClient.Send(lClient.Find("Button", "text", "Change"), EventType.Click, "")
        Assert.Equal("New passwords do not match", CStr(LastCall(lClient, "msgBox")(1)))

        lClient.Send(lClient.Find("Textbox", "label", "Confirm password"), EventType.Input, "abc")
        lClient.Send(lClient.Find("Button", "text", "Change"), EventType.Click, "")
        Assert.Contains("The current password is not correct", lClient.AllText())
        Assert.NotEmpty(lClient.FindAll("Textbox", "label", "Old password"))
        Assert.True(BackEnd("user", "user").IsLoggedIn)
    End Sub

    ''' <summary>Route USER/&lt;unknown&gt; shows error CWG130 and opens no user tab.</summary>
    <Fact>
    Public Sub UnknownUserRoute()
        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.OpenWindow("user/nobody")
        Assert.Contains("CWG130E", lClient.AllText())
        Assert.Empty(lClient.FindAll("Textbox", "label", "Userid"))
    End Sub

    ''' <summary>Closing one's own details tab with unsaved edits asks first; Yes saves them and closes the tab.</summary>
    <Fact>
    Public Sub CloseEditedDetailsSaves()
        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.OpenWindow("user/user")
        lClient.Send(lClient.Find("Button", "text", "Edit"), EventType.Click, "")
        lClient.Send(lClient.Find("Textbox", "label", "Phone 2"), EventType.Input, "0800 123")
        Dim strTab As String = lClient.Find("Panel", "titleHtml", "Uma User")
        lClient.Send(strTab, EventType.Close_Requested, "")
        Dim lConfirm As Object() = LastCall(lClient, "confirm")
        Assert.Equal("Unsaved Changes", lConfirm(0))
        Assert.True(lClient.Components.ContainsKey(strTab))
        lClient.Send("", EventType.Yes_Pressed, CStr(lConfirm(3)))
        Assert.False(lClient.Components.ContainsKey(strTab))
        Assert.Equal("0800 123", BackEnd("user", "user").Cache.Users("USR:2").Phone2)
    End Sub

    ''' <summary>A new client logged on over HTTP as a seed user (for jobs that change the session or its settings).</summary>
    Private Shared Function NewSession(rUser As String) As WaspClient
        TestServer.EnsureStarted()
        Dim lClient As New WaspClient(TestServer.BASEURL)
        Dim strBody As String = Nothing
        Assert.Equal(303, lClient.Logon(rUser, rUser, strBody))
        Return lClient
    End Function

    ''' <summary>A session of the stand-in logged on directly (to check what the back end holds).</summary>
    Private Shared Function BackEnd(rUser As String, rPassword As String) As ZalvaRen.Weltavel.UI.Session
        Dim lSession As New ZalvaRen.Weltavel.UI.Session
        Dim lErr As New ZalvaRen.Weltavel.Common.ErrorInfo
        lSession.Connect("localhost", 1, "localhost", 1, "localhost", 1, "localhost", 1, lErr)
        lSession.Logon("WELTAVEL", rUser, rPassword, "INMEMORY", lErr)
        Return lSession
    End Function

    ''' <summary>The arguments of the last window call of that name, Nothing when there was none.</summary>
    Private Shared Function LastCall(rClient As WaspClient, rName As String) As Object()
        Dim lCalls = rClient.WindowCalls.Where(Function(c) c.Key = rName).ToList
        If lCalls.Count = 0 Then Return Nothing
        Return New JavaScriptSerializer().Deserialize(Of Object())(lCalls.Last.Value)
    End Function

    Private Shared Function PaneHtml(rClient As WaspClient, rHtmlArea As String) As String
        Return CStr(rClient.Components(rHtmlArea)("html"))
    End Function

    ''' <summary>Entries with that text in the Promote submenu of a context menu.</summary>
    Private Shared Function PromoteTargets(rClient As WaspClient, rMenu As String, rText As String) As List(Of String)
        Dim strPromote As String = Children(rClient, rMenu).First(Function(id) Convert.ToString(rClient.Components(id)("text")) = "Promote")
        Return Children(rClient, CStr(rClient.Components(strPromote)("subMenu"))).Where(
            Function(id) Convert.ToString(rClient.Components(id)("text")) = rText).ToList
    End Function

    ''' <summary>The live child components of a component.</summary>
    Private Shared Function Children(rClient As WaspClient, rId As String) As List(Of String)
        Return CType(rClient.Components(rId)("children"), List(Of String)).Where(Function(id) rClient.Components.ContainsKey(id)).ToList
    End Function

End Class
