Imports System.IO
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.WebServer

''' <summary>
''' Report templates on the selection (TEMPLATE#... files in the plug-ins folder, listed in item context
''' menus; the entry opens the filled template) and the error dialog with its details and error log.
''' </summary>
Public Class ErrorTests
    Public Sub New()
        TestServer.EnsureStarted()
    End Sub

    ''' <summary>
    ''' A version template ("#V" key) is offered for a selection of versions, a type template for items whose type
    ''' inherits it, neither elsewhere; the entry opens the filled template, and a template file gone since the
    ''' start gives "Report template not found".
    ''' </summary>
    <Fact>
    Public Sub TemplateEntriesForMatchingItems()
        Dim lFiles = {"TEMPLATE#TYP#4#V Version report.htm", "TEMPLATE#TYP#1 Hardware sheet.txt"}.Select(Function(f) gzPlugInManager.PlugInsPath & "\" & f).ToArray
        For Each lFile In lFiles
            File.WriteAllText(lFile, "<h1>{$TITLE$}</h1>{$BODY$}")
        Next
        Try
            Assert.Equal(0, gzPlugInManager.LoadPlugIns(New ErrorInfo))
            Dim c As WaspClient = TestServer.OpenExplorer("BKT:1/TYP:4")
            c.Send(c.GridWith("CIS:104"), EventType.Selection_Changed, "[""CIS:104""]")
            Dim lItem As String = c.MenuEntry(c.RowMenu(c.GridWith("CIV:106"), {"CIV:105", "CIV:106"}), "Version report")
            Assert.Empty(c.FindAll("MenuItem", "text", "Hardware sheet"))

            c.Send(lItem, EventType.Click, "")
            Assert.Equal("", c.Errors(rWarnings:=False))
            Assert.Matches("^/download\?filestore=TEMP&filename=Version%20report%20.*\.htm&downloadas=&open=true$", CStr(c.LastCall("download")(0)))
            Dim lReport As String = c.Download
            Assert.StartsWith("<h1>Version report</h1>", lReport)
            Assert.Contains(">Document [Web server runbook-1]<", lReport)
            Assert.Contains(">Document [Web server runbook-2]<", lReport)

            c = TestServer.Open("item/display/CI:101")
            c.ButtonMenu("More")
            Assert.Empty(c.FindAll("MenuItem", "text", "Version report"))
            File.Delete(lFiles(1))
            c.Send(c.FindAll("MenuItem", "text", "Hardware sheet").Single, EventType.Click, "")
            Assert.Contains("CWG003S", c.Errors(rWarnings:=False)) ' Report template not found
        Finally
            For Each lFile In lFiles
                File.Delete(lFile)
            Next
            gzPlugInManager.LoadPlugIns(New ErrorInfo)
        End Try
    End Sub

    ''' <summary>
    ''' An unknown route shows the error dialog: "+" shows the details, the text-file button writes the error log
    ''' (errors, system information, assemblies) to the TEMP store and downloads it.
    ''' </summary>
    <Fact>
    Public Sub ErrorDetailsAndLogDownload()
        Dim c As WaspClient = TestServer.Open("nosuchroute")
        Dim lPane As String = c.Components.Keys.Single(Function(id) c.Prop(id, "html").Contains("CWG129E"))
        Dim lForm As String = c.Parent(lPane)
        Assert.Equal("Error", c.Prop(lForm, "titleHtml"))
        Dim lFormChildren = c.Children(lForm)
        Dim lExpand As String = c.Children(lFormChildren(lFormChildren.IndexOf(lPane) - 1)).Last
        Assert.Equal("False", c.Prop(lPane, "visible"))

        c.Send(lExpand, EventType.Click, "")
        Assert.Equal("True", c.Prop(lPane, "visible"))
        Assert.Equal("-", c.Prop(lExpand, "text"))

        c.Send(c.Children(lFormChildren(0)).Single(Function(b) c.Prop(b, "toolTipText") = "Download errors as text file"), EventType.Click, "")
        Assert.StartsWith("/download?filestore=TEMP&filename=Errorlog", CStr(c.LastCall("download")(0)))
        Dim lLog As String = c.Download
        Assert.Contains("Message Text  " & vbTab & "Invalid url: nosuchroute", lLog)
        Assert.Contains("Database: WELTAVEL", lLog)
    End Sub

End Class
