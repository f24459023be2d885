Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.WebServer

''' <summary>
''' Report templates on the selection (J60: TEMPLATE#... files in the plug-ins folder, listed in item context
''' menus; the entry only collects the selection) and the error dialog with its details and error log (J61).
''' </summary>
Public Class ErrorTests
    Private Shared ReadOnly mJson As New JavaScriptSerializer

    Public Sub New()
        TestServer.EnsureStarted()
    End Sub

    Private Shared Function Children(c As WaspClient, rId As String) As List(Of String)
        Return CType(c.Components(rId)("children"), List(Of String))
    End Function

    Private Shared Function ParentOf(c As WaspClient, rId As String) As String
        Return c.Components.First(Function(p) CType(p.Value("children"), List(Of String)).Contains(rId)).Key
    End Function

    Private Shared Function Prop(c As WaspClient, rId As String, rName As String) As String
        Return Convert.ToString(If(c.Components(rId).ContainsKey(rName), c.Components(rId)(rName), ""))
    End Function

    Private Shared Function GridShowing(c As WaspClient, rObjectId As String) As String
        Return c.ComponentCalls.Last(Function(k) k(1) = "setRows" AndAlso k(2).Contains("{""key"":""" & rObjectId & """"))(0)
    End Function

    ''' <summary>
    ''' A version template ("#V" key) is offered for a selection of versions, a type template for items whose type
    ''' inherits it, neither elsewhere; clicking the entry fails nowhere.
    ''' </summary>
    <Fact>
    Public Sub TemplateEntriesForMatchingItems()
        Dim lFiles = {"TEMPLATE#TYP#4#V Version report.txt", "TEMPLATE#TYP#1 Hardware sheet.txt"}.Select(Function(f) gzPlugInManager.PlugInsPath & "\" & f).ToArray
        For Each lFile In lFiles
            File.WriteAllText(lFile, "report")
        Next
        Try
            Assert.Equal(0, gzPlugInManager.LoadPlugIns(New ErrorInfo))
            Dim c As WaspClient = TestServer.LoggedOn()
            c.OpenWindow("itemexplorer")
            Dim lNode As String = Regex.Match(c.AllText, """id"":""(n\d+)"",""key"":""BKT:1/TYP:4""").Groups(1).Value
            c.Send(c.Find("FilterTree", "ui", "gridtree-buckets"), EventType.Selection_Changed, "[""" & lNode & """]")
            c.Send(GridShowing(c, "CIS:104"), EventType.Selection_Changed, "[""CIS:104""]")
            Dim lVersions As String = GridShowing(c, "CIV:106")
            c.Send(lVersions, EventType.Selection_Changed, "[""CIV:105"",""CIV:106""]")
            Dim lMenu As String = CStr(c.Components(lVersions)("contextMenu"))
            c.Send(lMenu, EventType.Before_Dropdown, "CIV:106")
            Dim lItem As String = c.Find("MenuItem", "text", "Version report")
            Assert.Contains(lItem, Children(c, lMenu))
            Assert.Empty(c.FindAll("MenuItem", "text", "Hardware sheet"))

            Dim lErrors As Integer = c.FindAll("Form", "titleHtml", "Error").Count
            Dim lCalls As Integer = c.WindowCalls.Count
            c.Send(lItem, EventType.Click, "")
            Assert.Equal(lErrors, c.FindAll("Form", "titleHtml", "Error").Count)
            Assert.Equal(lCalls, c.WindowCalls.Count)

            c.OpenWindow("item/display/CI:101")
            c.Send(c.Find("Button", "text", "More"), EventType.Before_Dropdown, "")
            Assert.NotEmpty(c.FindAll("MenuItem", "text", "Hardware sheet"))
            Assert.Empty(c.FindAll("MenuItem", "text", "Version report"))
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
        Dim c As WaspClient = TestServer.LoggedOn()
        c.OpenWindow("nosuchroute")
        Dim lPane As String = c.Components.Single(Function(p) Prop(c, p.Key, "html").Contains("CWG129E")).Key
        Dim lForm As String = ParentOf(c, lPane)
        Assert.Equal("Error", Prop(c, lForm, "titleHtml"))
        Dim lFormChildren = Children(c, lForm)
        Dim lExpand As String = Children(c, lFormChildren(lFormChildren.IndexOf(lPane) - 1)).Last
        Assert.Equal("False", Prop(c, lPane, "visible"))

        c.Send(lExpand, EventType.Click, "")
        Assert.Equal("True", Prop(c, lPane, "visible"))
        Assert.Equal("-", Prop(c, lExpand, "text"))

        Dim lTextFile As String = Children(c, lFormChildren(0)).Single(Function(b) Prop(c, b, "toolTipText") = "Download errors as text file")
        c.Send(lTextFile, EventType.Click, "")
        Dim lUrl As String = CStr(CType(mJson.DeserializeObject(c.WindowCalls.Last(Function(k) k.Key = "download").Value), Object())(0))
        Assert.StartsWith("/download?filestore=TEMP&filename=Errorlog", lUrl)
        Dim lStatus As Integer
        Dim lLog As String = c.GetPage(lUrl, lStatus)
        Assert.Equal(200, lStatus)
        Assert.Contains("Message Text  " & vbTab & "Invalid url: nosuchroute", lLog)
        Assert.Contains("Database: WELTAVEL", lLog)
    End Sub

End Class
