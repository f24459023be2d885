Imports System.Text.RegularExpressions
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' Reporting-DB SQL (J49) run through SqlClient on the stand-in's reporting server, written by the Reporting DB
''' Assistant (J50) of the SQL query tab.
''' </summary>
Public Class ReportingTests

    Public Sub New()
        TestServer.EnsureStarted()
    End Sub

    ''' <summary>Saves a server, and a document whose first version documents it, through the stand-in.</summary>
    Private Shared Sub NewDocumentedServer(rServer As String, rDocument As String)
        Dim lSession As New ZalvaRen.Weltavel.UI.Session
        Dim lErr As New ErrorInfo
        Assert.Equal(0, lSession.Connect("localhost", 1, "localhost", 2, "localhost", 3, "", 0, lErr))
        Assert.Equal(0, lSession.Logon("WELTAVEL", "admin", "admin", "INMEMORY", lErr))
        Dim lServer As CIObject = Nothing
        Assert.Equal(0, lSession.GetNewCI("TYP:2", "BKT:1", lServer, lErr))
        lServer.Fields("FLD:A$CINAME").Value = rServer
        lServer.Fields("FLD:U$HOSTNAME").Value = rServer & ".example.org"
        Assert.True(lSession.CreateCI(lServer, Nothing, lErr) = 0, lErr.ToString)
        Dim lStem As CIObject = Nothing
        Assert.Equal(0, lSession.GetNewCI("TYP:4", "BKT:1", lStem, lErr))
        lStem.Fields("FLD:A$CINAME").Value = rDocument
        Assert.True(lSession.CreateCI(lStem, Nothing, lErr) = 0, lErr.ToString)
        Dim lVersion As CIVersion = Nothing
        Assert.Equal(0, lSession.GetNewCIVersion(lStem.ObjectID, lVersion, False, Nothing, lErr))
        Dim lKey As New ValidLinkKey("VLK:2", ValidLink.Direction.Forward)
        Dim lLink As CILink = Nothing
        Assert.Equal(0, lSession.GetNewCILink(lKey, "", lServer.ObjectID, lLink, lErr))
        lVersion.LinkSets(lKey).CILinks.Add(lLink)
        Assert.True(lSession.CreateCI(lVersion, Nothing, lErr) = 0, lErr.ToString)
    End Sub

    ''' <summary>Sends an event for the tree node with this key (the last one added): evtData is the node id.</summary>
    Private Shared Sub SendNode(rClient As WaspClient, rKey As String, rEvent As EventType)
        Dim lPattern As String = """id"":""(n\d+)"",""key"":""" & Regex.Escape(rKey) & """"
        Dim lCall As String() = rClient.ComponentCalls.Last(Function(c) c(1) = "addNode" AndAlso Regex.IsMatch(c(2), lPattern))
        Dim lNode As String = Regex.Match(lCall(2), lPattern).Groups(1).Value
        rClient.Send(lCall(0), rEvent, If(rEvent = EventType.Selection_Changed, "[""" & lNode & """]", lNode))
    End Sub

    ''' <summary>Opens a new SQL query tab from the desktop's Query menu, offered as the reporting DB runs.</summary>
    Private Shared Function NewSqlQuery() As WaspClient
        Dim lClient As WaspClient = TestServer.LoggedOn()
        lClient.OpenWindow("")
        lClient.Send(lClient.Find("Button", "text", "Query"), EventType.Before_Dropdown, "")
        Dim lItem As String = lClient.Find("MenuItem", "text", "New SQL Query (Reporting DB)...")
        Assert.Equal(True, lClient.Components(lItem)("enabled"))
        lClient.Send(lItem, EventType.Click, "")
        Return lClient
    End Function

    Private Shared Sub Run(rClient As WaspClient)
        rClient.Send(rClient.Find("SplitButton", "text", "Run"), EventType.Click, "")
    End Sub

    <Fact>
    Public Sub AssistantSqlGetsTheRowsOfNewItems()
        Dim lServer As String = "srv-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim lDocument As String = "doc-" & Guid.NewGuid.ToString("N").Substring(0, 8)
        NewDocumentedServer(lServer, lDocument)

        Dim lClient As WaspClient = NewSqlQuery()
        lClient.Send(lClient.Find("MenuItem", "text", "Show Reporting DB Assistant"), EventType.Click, "")
        ' Server › Documented by › Document [Version]; the server's name, the document's name and version ticked.
        SendNode(lClient, "TYP:2", EventType.Expand)
        SendNode(lClient, "TYP:2|VLK:2:R", EventType.Expand)
        SendNode(lClient, "TYP:2|VLK:2:R|TYP:4V", EventType.Selection_Changed)
        lClient.Send(lClient.Find("Button", "text", "Generate SQL"), EventType.Click, "")
        For Each lField As String In {"Name (Name)", "[Stem] Name (Name)", "[Version] Version (Version)"}
            lClient.Send(lClient.Find("CheckBox", "text", lField), EventType.Check, "true")
        Next
        lClient.Send(lClient.Find("Button", "text", "Replace Query"), EventType.Click, "")
        Run(lClient)

        Dim lText As String = lClient.AllText
        Assert.Contains("""" & lServer & """,""1"",""" & lDocument & """", lText)
    End Sub

    <Fact>
    Public Sub BadSqlGivesCWG077()
        Dim lClient As WaspClient = NewSqlQuery()
        lClient.Send(lClient.Find("Textarea", "spellCheck", "false"), EventType.PropertyChange, "SELECT [Name] FROM vw_NoSuchView")
        Run(lClient)
        Assert.Contains("CWG077E", lClient.AllText)
        Assert.Contains("no such table: vw_NoSuchView", lClient.AllText)
    End Sub

End Class
