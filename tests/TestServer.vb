Imports System.IO
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.WebServer

''' <summary>
''' Test helper: starts the web application once for the whole run, as Global_asax does, on a local port,
''' with the test output as its bin folder and a fresh data folder, and logs on the seed users; gives the tests
''' browser windows of those users and stand-in sessions on the store the application uses, to make and read items.
''' </summary>
Public Module TestServer
    Public ReadOnly PORT As String = If(Environment.GetEnvironmentVariable("WELTAVEL_TEST_PORT"), "8097")
    Public ReadOnly BASEURL As String = "http://localhost:" & PORT
    Private mApp As WebApplication
    Private ReadOnly mClients As New Dictionary(Of String, WaspClient)
    Private mStore As ZalvaRen.Weltavel.UI.Session

    ''' <summary>The page a wrong password brings back.</summary>
    Public Property WrongPasswordPage As String

    Public Sub EnsureStarted()
        SyncLock mClients
            If mApp IsNot Nothing Then Return
            KeepClientConfiguration()
            Dim lRoot As String = Path.Combine(Path.GetTempPath, "weltavel-tests-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(lRoot)
            mApp = New WebApplication("localhost:" & PORT, False, New WeltavelAppManager("WELTAVEL", False),
                                      Path.Combine(lRoot, "library"), AppDomain.CurrentDomain.BaseDirectory, Path.Combine(lRoot, "data"), 25000000)
            mApp.Start()
            Dim lBody As String = Nothing
            If New WaspClient(BASEURL).Logon("admin", "wrong", lBody) = 200 Then WrongPasswordPage = lBody
            For Each strUser As String In {"admin", "user"}
                mClients(strUser) = NewSession(strUser)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Under Mono the first use of System.Web's encoders replaces ConfigurationManager's reader by a web one that
    ''' reads the runner's .config, not this test's, so later logons find no server settings: the switch is made
    ''' here and the client reader put back, so that every logon (also in tests) reads the settings.
    ''' </summary>
    Private Sub KeepClientConfiguration()
        Dim lField = GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        If lField Is Nothing OrElse Configuration.ConfigurationManager.AppSettings Is Nothing Then Return
        Dim lClientSystem As Object = lField.GetValue(Nothing)
        System.Web.HttpUtility.HtmlEncode("")
        lField.SetValue(Nothing, lClientSystem)
    End Sub

    ''' <summary>The client logged on over HTTP as a seed user ("admin" or "user").</summary>
    Public Function LoggedOn(Optional rUser As String = "admin") As WaspClient
        EnsureStarted()
        Return mClients(rUser)
    End Function

    ''' <summary>A new client logged on over HTTP as a seed user, its password its name (for jobs that change the session).</summary>
    Public Function NewSession(rUser As String) As WaspClient
        EnsureStarted()
        Dim lClient As New WaspClient(BASEURL)
        Dim strBody As String = Nothing
        If lClient.Logon(rUser, rUser, strBody) <> 303 Then Throw New InvalidOperationException("logon failed: " & strBody)
        Return lClient
    End Function

    ''' <summary>Opens a new window of a seed user's session on a route (what the earlier window was told is forgotten).</summary>
    Public Function Open(rPath As String, Optional rUser As String = "admin") As WaspClient
        Dim lClient As WaspClient = LoggedOn(rUser)
        lClient.OpenWindow(rPath)
        Return lClient
    End Function

    ''' <summary>Opens the Item Explorer (as admin) with a bucket's item type ("BKT:1/TYP:2") selected in its tree.</summary>
    Public Function OpenExplorer(rBucketType As String) As WaspClient
        Dim lClient As WaspClient = Open("itemexplorer")
        lClient.SendNode(rBucketType, EventType.Selection_Changed)
        Return lClient
    End Function

    ''' <summary>A new session of the stand-in logged on as a user (password: the user's name unless given).</summary>
    Public Function StandIn(Optional rUser As String = "admin", Optional rPassword As String = Nothing) As ZalvaRen.Weltavel.UI.Session
        EnsureStarted()
        Dim lErr As New ErrorInfo
        Dim lSession As New ZalvaRen.Weltavel.UI.Session
        lSession.Connect("localhost", 1, "localhost", 1, "localhost", 1, "", 0, lErr)
        lSession.Logon("WELTAVEL", rUser, If(rPassword, rUser), "INMEMORY", lErr)
        Return lSession
    End Function

    ''' <summary>The stand-in session (admin) the tests make and read items with.</summary>
    Public ReadOnly Property Store As ZalvaRen.Weltavel.UI.Session
        Get
            SyncLock mClients
                If mStore Is Nothing Then mStore = StandIn()
                Return mStore
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Stores a new item in the Data Centre; a server gets the host name "name.example.org" and 4 CPUs. Optionally
    ''' an owner and a "Runs on" link to another server. Returns its ID.
    ''' </summary>
    Public Function NewItem(rTypeId As String, rName As String, Optional rOwner As String = "", Optional rRunsOn As String = "") As String
        Dim lItem As CIObject = Nothing
        Dim lErr As New ErrorInfo
        Assert.Equal(0, Store.GetNewCI(rTypeId, "BKT:1", lItem, lErr))
        lItem.Fields("FLD:A$CINAME").Value = rName
        If rTypeId = "TYP:2" Then
            lItem.Fields("FLD:U$HOSTNAME").Value = rName & ".example.org"
            lItem.Fields("FLD:U$CPUS").Value = "4"
        End If
        If rOwner <> "" Then lItem.Fields("FLD:O$CIOWNER").Value = rOwner
        If rRunsOn <> "" Then
            Dim lLink As CILink = Nothing
            Dim lKey As New ValidLinkKey("VLK:1:F")
            Assert.Equal(0, Store.GetNewCILink(lKey, "", rRunsOn, lLink, lErr))
            lItem.LinkSets(lKey).CILinks.Add(lLink)
        End If
        Assert.True(Store.CreateCI(lItem, Nothing, lErr) <= 4, lErr.ToString)
        Return lItem.ObjectID
    End Function

    ''' <summary>The stored item with its fields and links, Nothing when there is none.</summary>
    Public Function ReadItem(rObjectId As String) As CIObject
        Dim lItem As CIObject = Nothing
        Store.GetCI(rObjectId, lItem, New ErrorInfo, ge_CIDetail.AttributesAndLinks, False, False, Nothing)
        Return lItem
    End Function

    ''' <summary>Sets a field of a stored item.</summary>
    Public Sub UpdateItem(rObjectId As String, rFieldId As String, rValue As String)
        Dim lItem As CIObject = Nothing
        Dim lErr As New ErrorInfo
        Assert.Equal(0, Store.GetCIForUpdate(rObjectId, lItem, lErr, ge_CIDetail.allAttributes, False, True, Nothing))
        lItem.Fields(rFieldId).Value = rValue
        Assert.True(Store.UpdateCI(lItem, Nothing, lErr) = 0, lErr.ToString)
    End Sub

    ''' <summary>The stored items whose field equals the value.</summary>
    Public Function FindItems(rFieldId As String, rValue As String) As List(Of CIObject)
        Dim lResults As LiveObjects = Nothing
        Dim lQuery As New CIQuery(CIObject.CIObjectType.anyCIType, ge_CIDetail.allAttributes, ge_CIDetail.allAttributes, ge_CIDetail.allAttributes,
                                  New QueryCondition(rFieldId, QueryCondition.QueryOperator.eqEqualTo, rValue), False, False, Nothing, False)
        Store.Query(lQuery, lResults, New ErrorInfo)
        Dim lItems As New List(Of CIObject)
        For i As Integer = 1 To lResults.Count
            lItems.Add(lResults.GetCIObject(i))
        Next
        Return lItems
    End Function
End Module
