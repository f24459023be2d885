Imports System.IO
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.WebServer

''' <summary>
''' The README's example plug-ins (examples/ExamplePlugIns), loaded by PlugInManager from the data folder's
''' Plugins folder: Standard on the Plugins menu, ObjectAction in item context menus,
''' CustomAction behind a form's custom-action button.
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

    <Fact>
    Public Sub StandardPlugInOnThePluginsMenu()
        Dim lClient As WaspClient = TestServer.Open("", "user")
        Dim lCategory As String = lClient.MenuEntry(lClient.Prop(lClient.Find("Button", "text", "Plugins"), "menu"), "Examples")
        Dim lItem As String = lClient.MenuEntry(lClient.Prop(lCategory, "subMenu"), "Who am I?")

        lClient.Send(lItem, EventType.Click, "")
        Assert.Contains("You are logged on as Uma User (user)", CStr(lClient.LastCall("msgBox")(1)))
    End Sub

    <Fact>
    Public Sub ObjectActionPlugInOnTheSelectedItems()
        Dim lClient As WaspClient = TestServer.OpenExplorer("BKT:1/TYP:4")
        lClient.Send(lClient.GridWith("CIS:104"), EventType.Selection_Changed, "[""CIS:104""]")
        Dim lItem As String = lClient.MenuEntry(lClient.RowMenu(lClient.GridWith("CIV:106"), {"CIV:105", "CIV:106"}), "Name the selection")

        lClient.Send(lItem, EventType.Click, "")
        Assert.Contains("2 selected: Document [Web server runbook-1], Document [Web server runbook-2]", CStr(lClient.LastCall("msgBox")(1)))
    End Sub

    <Fact>
    Public Sub CustomActionPlugInBehindTheFormsButton()
        Dim lClient As WaspClient = TestServer.Open("item/display/CIS:104")
        Dim lButton As String = lClient.Find("Button", "text", "Name it")
        Assert.NotEqual("False", lClient.Prop(lButton, "enabled"))

        lClient.Send(lButton, EventType.Click, "")
        Assert.Contains("This is Document [Web server runbook]", CStr(lClient.LastCall("msgBox")(1)))
    End Sub

    ''' <summary>The explorer tree's item menu kept no selection, so its plug-in entries failed.</summary>
    <Fact>
    Public Sub ObjectActionPlugInInTheExplorerTree()
        Dim lClient As WaspClient = TestServer.Open("item/explore/CI:101")
        lClient.ContextMenu(lClient.Prop(lClient.Find("FilterTree", "width", "100%"), "nodeContextMenu"), "/CI:101", "Name the selection")
        Assert.Contains("1 selected: Server [srv-web-01]", CStr(lClient.LastCall("msgBox")(1)))
    End Sub

End Class
