Imports System.IO
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.WebServer

''' <summary>
''' Test helper: starts the web application once for the whole run, as Global_asax does, on a local port,
''' with the test output as its bin folder and a fresh data folder.
''' </summary>
Public Module TestServer
    Public Const BASEURL As String = "http://localhost:8097"
    Private mApp As WebApplication

    Public Sub EnsureStarted()
        SyncLock GetType(TestServer)
            If mApp IsNot Nothing Then Return
            Dim lRoot As String = Path.Combine(Path.GetTempPath, "weltavel-tests-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(lRoot)
            mApp = New WebApplication("localhost:8097", False, New WeltavelAppManager("WELTAVEL", False),
                                      Path.Combine(lRoot, "library"), AppDomain.CurrentDomain.BaseDirectory, Path.Combine(lRoot, "data"), 25000000)
            mApp.Start()
        End SyncLock
    End Sub

    ''' <summary>A client logged on over HTTP with the seed's user and password.</summary>
    Public Function LoggedOn(Optional rUser As String = "admin", Optional rPassword As String = "admin") As WaspClient
        EnsureStarted()
        Dim lClient As New WaspClient(BASEURL)
        Dim lBody As String = Nothing
        Dim lStatus As Integer = lClient.Logon(rUser, rPassword, lBody)
        If lStatus <> 303 Then Throw New InvalidOperationException("logon failed: " & lStatus & " " & lBody)
        Return lClient
    End Function
End Module
