Imports System.IO
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.WebServer

''' <summary>
''' Test helper: starts the web application once for the whole run, as Global_asax does, on a local port,
''' with the test output as its bin folder and a fresh data folder, and logs on the seed users.
''' </summary>
Public Module TestServer
    Public ReadOnly PORT As String = If(Environment.GetEnvironmentVariable("WELTAVEL_TEST_PORT"), "8097")
    Public ReadOnly BASEURL As String = "http://localhost:" & PORT
    Private mApp As WebApplication
    Private ReadOnly mClients As New Dictionary(Of String, WaspClient)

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
            ' Under Mono the first use of System.Web's encoders switches ConfigurationManager to web.config
            ' reading, which a test process lacks, so every session connects (reads the settings) first.
            Dim lBody As String = Nothing
            Dim lClient As New WaspClient(BASEURL)
            If lClient.Logon("admin", "wrong", lBody) = 200 Then WrongPasswordPage = lBody
            For Each strUser As String In {"admin", "user"}
                lClient = New WaspClient(BASEURL)
                If lClient.Logon(strUser, strUser, lBody) <> 303 Then Throw New InvalidOperationException("logon failed: " & lBody)
                mClients(strUser) = lClient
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
End Module
