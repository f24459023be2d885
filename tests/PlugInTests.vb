Imports System.IO
Imports System.Text.RegularExpressions
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.WebServer

''' <summary>
''' The README's example plug-ins (examples/ExamplePlugIns), loaded by PlugInManager from the data folder's
''' Plugins folder: Standard on the Plugins menu (J58), ObjectAction in item context menus (J59),
''' CustomAction behind a form's custom-action button (J43).
''' </summary>
Public Class PlugInTests
    Implements IDisposable

    Private ReadOnly mPlugInFile As String

    Public Sub New()
        TestServer.EnsureStarted()
        mPlugInFile = LoadExample()
    End Sub

    ''' <summary>
    ''' Copies the built example DLL into WebApp.DataDirectory\Plugins and loads it with the real loader
    ''' (Startup loaded the folder while it was empty).
    ''' </summary>
    Private Shared Function LoadExample() As String
        Dim lBuilt As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "examples", "ExamplePlugIns", "bin", "ExamplePlugIns.dll")
        Dim lTarget As String = gzPlugInManager.PlugInsPath & "\ExamplePlugIns.dll"
        File.Copy(lBuilt, lTarget, True)
        Dim lErr As New ErrorInfo
        Assert.Equal(0, gzPlugInManager.LoadPlugIns(lErr))
        Assert.True(gzPlugInManager.PlugIns.ContainsKey("ExamplePlugIns.NameTheSelection"))
        Return lTarget
    End Function

    ''' <summary>Removes the example again, so other tests run without plug-ins.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(mPlugInFile)
        gzPlugInManager.LoadPlugIns(New ErrorInfo)
    End Sub

    Private Shared Function Children(rClient As WaspClient, rId As String) As List(Of String)
        Return CType(rClient.Components(rId)("children"), List(Of String))
    End Function

    ''' <summary>The grid whose rows the server last set to a list holding the item.</summary>
    Private Shared Function GridShowing(rClient As WaspClient, rObjectId As String) As String
        Return rClient.ComponentCalls.Last(Function(c) c(1) = "setRows" AndAlso c(2).Contains("{""key"":""" & rObjectId & """"))(0)
    End Function

    Private Shared Function LastMsgBox(rClient As WaspClient) As String
        Return rClient.WindowCalls.Last(Function(c) c.Key = "msgBox").Value
    End Function

    <Fact>
    Public Sub StandardPlugInOnThePluginsMenu()
        Dim lClient As WaspClient = TestServer.LoggedOn("user")
        lClient.OpenWindow("")
        Dim lMenu As String = CStr(lClient.Components(lClient.Find("Button", "text", "Plugins"))("menu"))
        Dim lCategory As String = lClient.Find("MenuItem", "text", "Examples")
        Assert.Contains(lCategory, Children(lClient, lMenu))
        Dim lItem As String = lClient.Find("MenuItem", "text", "Who am I?")
        Assert.Contains(lItem, Children(lClient, CStr(lClient.Components(lCategory)("subMenu"))))

        lClient.Send(lItem, EventType.Click, "")
        Assert.Contains("You are logged on as Uma User (user)", LastMsgBox(lClient))
    End Sub

    <Fact>
    Public Sub ObjectActionPlugInOnTheSelectedItems()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("itemexplorer")
        Dim lNode As String = Regex.Match(lClient.AllText, """id"":""(n\d+)"",""key"":""BKT:1/TYP:4""").Groups(1).Value
        lClient.Send(lClient.Find("FilterTree", "ui", "gridtree-buckets"), EventType.Selection_Changed, "[""" & lNode & """]")
        lClient.Send(GridShowing(lClient, "CIS:104"), EventType.Selection_Changed, "[""CIS:104""]")
        Dim lVersions As String = GridShowing(lClient, "CIV:106")
        lClient.Send(lVersions, EventType.Selection_Changed, "[""CIV:105"",""CIV:106""]")
        Dim lMenu As String = CStr(lClient.Components(lVersions)("contextMenu"))
        lClient.Send(lMenu, EventType.Before_Dropdown, "CIV:106")
        Dim lItem As String = lClient.Find("MenuItem", "text", "Name the selection")
        Assert.Contains(lItem, Children(lClient, lMenu))

        lClient.Send(lItem, EventType.Click, "")
        Assert.Contains("2 selected: Document [Web server runbook-1], Document [Web server runbook-2]", LastMsgBox(lClient))
    End Sub

    <Fact>
    Public Sub CustomActionPlugInBehindTheFormsButton()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("item/display/CIS:104")
        Dim lButton As String = lClient.Find("Button", "text", "Name it")
        Assert.DoesNotContain(lButton, lClient.FindAll("Button", "enabled", "False"))

        lClient.Send(lButton, EventType.Click, "")
        Assert.Contains("This is Document [Web server runbook]", LastMsgBox(lClient))
    End Sub

    ''' <summary>The explorer tree's item menu kept no selection, so its plug-in entries failed.</summary>
    <Fact>
    Public Sub ObjectActionPlugInInTheExplorerTree()
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("item/explore/CI:101")
        Dim lMenu As String = CStr(lClient.Components(lClient.Find("FilterTree", "width", "100%"))("nodeContextMenu"))
        lClient.Send(lMenu, EventType.Before_Dropdown, "/CI:101")
        lClient.Send(lClient.Find("MenuItem", "text", "Name the selection"), EventType.Click, "")
        Assert.Contains("1 selected: Server [srv-web-01]", LastMsgBox(lClient))
    End Sub

End Class
