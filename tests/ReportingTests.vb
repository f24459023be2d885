Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' Reporting-DB SQL run through SqlClient on the stand-in's reporting server, written by the Reporting DB
''' Assistant of the SQL query tab.
''' </summary>
Public Class ReportingTests

    Public Sub New()
        TestServer.EnsureStarted()
    End Sub

    ''' <summary>Saves a server, and a document whose first version documents it, through the stand-in.</summary>
    Private Shared Sub NewDocumentedServer(rServer As String, rDocument As String)
        Dim lErr As New ErrorInfo
        Dim strServer As String = TestServer.NewItem("TYP:2", rServer)
        Dim lVersion As CIVersion = Nothing
        Assert.Equal(0, TestServer.Store.GetNewCIVersion(TestServer.NewItem("TYP:4", rDocument), lVersion, False, Nothing, lErr))
        Dim lKey As New ValidLinkKey("VLK:2", ValidLink.Direction.Forward)
        Dim lLink As CILink = Nothing
        Assert.Equal(0, TestServer.Store.GetNewCILink(lKey, "", strServer, lLink, lErr))
        lVersion.LinkSets(lKey).CILinks.Add(lLink)
        Assert.True(TestServer.Store.CreateCI(lVersion, Nothing, lErr) = 0, lErr.ToString)
    End Sub

    ''' <summary>Opens a new SQL query tab from the desktop's Query menu, offered as the reporting DB runs.</summary>
    Private Shared Function NewSqlQuery() As WaspClient
        Dim lClient As WaspClient = TestServer.Open("")
        Dim lItem As String = lClient.MenuEntry(lClient.ButtonMenu("Query"), "New SQL Query (Reporting DB)...")
        Assert.Equal("True", lClient.Prop(lItem, "enabled"))
        lClient.Send(lItem, EventType.Click, "")
        Return lClient
    End Function

    ''' <summary>Runs the SQL text in the query tab.</summary>
    Private Shared Sub RunSql(rClient As WaspClient, rSql As String)
        rClient.Send(rClient.Find("Textarea", "spellCheck", "false"), EventType.PropertyChange, rSql)
        rClient.Click("Run", "SplitButton")
    End Sub

    <Fact>
    Public Sub AssistantSqlGetsTheRowsOfNewItems()
        Dim lServer As String = "srv-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim lDocument As String = "doc-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        NewDocumentedServer(lServer, lDocument)

        Dim lClient As WaspClient = NewSqlQuery()
        lClient.Click("Show Reporting DB Assistant", "MenuItem")
        ' Server › Documented by › Document [Version]; the server's name, the document's name and version ticked.
        lClient.SendNode("TYP:2", EventType.Expand)
        lClient.SendNode("TYP:2|VLK:2:R", EventType.Expand)
        lClient.SendNode("TYP:2|VLK:2:R|TYP:4V", EventType.Selection_Changed)
        lClient.Click("Generate SQL")
        For Each lField As String In {"Name (Name)", "[Stem] Name (Name)", "[Version] Version (Version)"}
            lClient.Send(lClient.Find("CheckBox", "text", lField), EventType.Check, "true")
        Next
        lClient.Click("Replace Query")
        lClient.Click("Run", "SplitButton")

        Dim lText As String = lClient.AllText
        Assert.Contains("""" & lServer & """,""1"",""" & lDocument & """", lText)
    End Sub

    <Fact>
    Public Sub BadSqlGivesCWG077()
        Dim lClient As WaspClient = NewSqlQuery()
        RunSql(lClient, "SELECT [Name] FROM vw_NoSuchView")
        Assert.Contains("CWG077E", lClient.AllText)
        Assert.Contains("no such table: vw_NoSuchView", lClient.AllText)

        ' Markup in the SQL is shown as text, in the message and in the details.
        RunSql(lClient, "SELECT [Name] FROM [<i>x</i>]")
        Assert.Equal(2, Enumerable.Count(lClient.Components.Keys, Function(id) lClient.Prop(id, "html").Contains("&lt;i&gt;x&lt;/i&gt;")))
        Assert.DoesNotContain(lClient.Components.Keys, Function(id) lClient.Prop(id, "html").Contains("<i>x</i>"))
    End Sub

    ''' <summary>One row of numbers can be charted as a summary row, one segment per column.</summary>
    <Fact>
    Public Sub SingleRowOfNumbersChartsEachColumn()
        Dim lClient As WaspClient = NewSqlQuery()
        RunSql(lClient, "SELECT 2.0 AS [Open], 3.0 AS [Closed]")
        lClient.Choose("Summary single row")
        lClient.Choose("Pie Chart")
        Dim strChart As String = lClient.Find("Chart", "type", "Chart")
        Assert.Contains("""rows"":[[""Open"",""2""],[""Closed"",""3""]]", New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(lClient.Components(strChart)("data")))
    End Sub

End Class
