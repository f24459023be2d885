Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Text
Imports System.Web

''' <summary>
''' The web service behind WebApplication: static browser files, the logon page and post, the
''' page that loads the browser script, uploads, downloads and the browser's events.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class WebAppServer
    Implements IWebAppServer

    Private ReadOnly mApp As WebApplication

    Friend Sub New(rApp As WebApplication)
        mApp = rApp
    End Sub

    ''' <summary>
    ''' GET /test: answers "OK" while the server runs.
    ''' </summary>
    Public Function Test() As String Implements IWebAppServer.Test
        Return "OK"
    End Function

    ''' <summary>
    ''' GET of any other path: wasp/* and files/* are files under BinDirectory; otherwise the
    ''' logon page while the session is not logged on (and logon is required), else the page that
    ''' loads the browser script.
    ''' </summary>
    Public Function Start(reqdata As String) As Stream Implements IWebAppServer.Start
        Dim strPath As String = If(reqdata, "").TrimStart("/"c)
        If strPath.StartsWith("wasp/", StringComparison.OrdinalIgnoreCase) OrElse strPath.StartsWith("files/", StringComparison.OrdinalIgnoreCase) Then
            Return GetStaticFile(strPath)
        End If

        Dim lSession As WebSession = mApp.SessionManager.GetSession
        UserCallContext.Set(lSession, Nothing, Nothing)
        Try
            WebOperationContext.Current.OutgoingResponse.Headers.Add(HttpResponseHeader.CacheControl, "no-cache, no-store")
            If Not lSession.IsLoggedOn AndAlso mApp.AppManager.IsLogonRequired Then
                Return GetHtmlStream(mApp.AppManager.GetLogonHtml(GetRequestPathAndQuery, ""))
            End If
            Return GetHtmlStream(String.Format(
                "<!DOCTYPE html>{0}<html>{0}<head>{0}<meta charset=""utf-8"">{0}<meta name=""viewport"" content=""width=device-width, initial-scale=1"">{0}" &
                "<title>{1}</title>{0}<link rel=""stylesheet"" href=""/wasp/wasp.css"">{0}</head>{0}<body>{0}<script src=""/wasp/wasp.js""></script>{0}</body>{0}</html>",
                vbCrLf, WebUtility.HtmlEncode(mApp.AppManager.GetWindowTitle)))
        Finally
            UserCallContext.Clear()
        End Try
    End Function

    ''' <summary>
    ''' POST of any other path: the logon form (url-encoded fields user, password, nexturl). On
    ''' success the session is logged on and the browser is sent on (303) to nexturl; otherwise
    ''' the logon page shows again with IWebAppManager.Logon's message.
    ''' </summary>
    Public Function ProcessLogon(reqdata As String, loginDataStream As Stream) As Stream Implements IWebAppServer.ProcessLogon
        Dim strBody As String
        Using lReader As New StreamReader(loginDataStream, Encoding.UTF8)
            strBody = lReader.ReadToEnd
        End Using
        Dim lForm = HttpUtility.ParseQueryString(strBody, Encoding.UTF8)
        Dim strNextUrl As String = If(lForm("nexturl"), "")
        ' Only a path on this server: "/x", not "//host" or "http://...".
        If Not strNextUrl.StartsWith("/") OrElse strNextUrl.StartsWith("//") Then strNextUrl = "/"

        Dim lSession As WebSession = mApp.SessionManager.GetSession
        UserCallContext.Set(lSession, Nothing, Nothing)
        Try
            ' A new logon starts from nothing: the application adds its file stores again.
            lSession.LogOff()
            Dim strMessage As String
            Try
                strMessage = mApp.AppManager.Logon(If(lForm("user"), ""), If(lForm("password"), ""))
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
                strMessage = ex.Message
            End Try
            If String.IsNullOrEmpty(strMessage) Then
                lSession.IsLoggedOn = True
                Dim lResponse = WebOperationContext.Current.OutgoingResponse
                lResponse.StatusCode = HttpStatusCode.SeeOther
                lResponse.Location = strNextUrl
                Return GetHtmlStream(String.Format("<!DOCTYPE html><html><head><meta http-equiv=""refresh"" content=""0; url={0}""></head><body></body></html>", WebUtility.HtmlEncode(strNextUrl)))
            End If
            Return GetHtmlStream(mApp.AppManager.GetLogonHtml(strNextUrl, strMessage))
        Finally
            UserCallContext.Clear()
        End Try
    End Function

    ''' <summary>
    ''' POST /upload?fileref=serverName with the file's raw bytes as the body (Content-Type
    ''' application/octet-stream). The file is written under serverName into the file store that
    ''' WebBrowserWindow.UploadFile named for it (else the session's first store that allows
    ''' uploads). Answers "OK"; 403 when not logged on, 400 for an unknown store or name, 413
    ''' (and nothing kept) above MaxFileUploadSize.
    ''' </summary>
    Public Function Upload(fileref As String, file As Stream) As String Implements IWebAppServer.Upload
        Dim lResponse = WebOperationContext.Current.OutgoingResponse
        Dim lSession As WebSession = mApp.SessionManager.GetSession
        If Not lSession.IsLoggedOn AndAlso mApp.AppManager.IsLogonRequired Then
            lResponse.StatusCode = HttpStatusCode.Forbidden
            Return "Not logged on"
        End If

        Dim strStoreName As String = lSession.TakePendingUpload(fileref)
        Dim lStore As FileStore = Nothing
        If strStoreName IsNot Nothing Then
            lStore = lSession.GetFileStore(strStoreName)
        Else
            lStore = lSession.GetUploadFileStore
        End If
        Dim strFilePath As String = Nothing
        If lStore IsNot Nothing AndAlso lStore.AllowUpload AndAlso Not String.IsNullOrEmpty(fileref) Then strFilePath = lStore.GetFilePath(fileref)
        If strFilePath Is Nothing Then
            lResponse.StatusCode = HttpStatusCode.BadRequest
            Return "No file store for " & fileref
        End If

        Directory.CreateDirectory(Path.GetDirectoryName(strFilePath))
        Dim lngTotal As Long = 0
        Using lOutput As New FileStream(strFilePath, FileMode.Create, FileAccess.Write)
            Dim lBuffer(65535) As Byte
            Do
                Dim intRead As Integer = file.Read(lBuffer, 0, lBuffer.Length)
                If intRead <= 0 Then Exit Do
                lngTotal += intRead
                If lngTotal > mApp.MaxFileUploadSize Then Exit Do
                lOutput.Write(lBuffer, 0, intRead)
            Loop
        End Using
        If lngTotal > mApp.MaxFileUploadSize Then
            IO.File.Delete(strFilePath)
            lResponse.StatusCode = CType(413, HttpStatusCode)
            Return String.Format("The file is larger than the maximum upload size of {0} bytes.", mApp.MaxFileUploadSize)
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' GET /download?filestore=..&amp;filename=..&amp;downloadas=..&amp;open=true|false: the file
    ''' from the session's file store, inline (open) or as an attachment named downloadas (or
    ''' filename). 403 when not logged on, 404 when the store or file is not there.
    ''' </summary>
    Public Function Download(filestore As String, filename As String, downloadFilename As String, open As Boolean) As Stream Implements IWebAppServer.Download
        Dim lResponse = WebOperationContext.Current.OutgoingResponse
        Dim lSession As WebSession = mApp.SessionManager.GetSession
        If Not lSession.IsLoggedOn AndAlso mApp.AppManager.IsLogonRequired Then
            lResponse.StatusCode = HttpStatusCode.Forbidden
            Return GetTextStream("Not logged on")
        End If
        Dim lStore As FileStore = lSession.GetFileStore(filestore)
        Dim strFilePath As String = Nothing
        If lStore IsNot Nothing AndAlso lStore.AllowDownload AndAlso Not String.IsNullOrEmpty(filename) Then strFilePath = lStore.GetFilePath(filename)
        If strFilePath Is Nothing OrElse Not IO.File.Exists(strFilePath) Then
            lResponse.SetStatusAsNotFound()
            Return GetTextStream("File not found")
        End If

        Dim strName As String = If(String.IsNullOrEmpty(downloadFilename), Path.GetFileName(strFilePath), downloadFilename)
        Dim strType As String = Support.MimeTypes.GetContentType(strName)
        If strType = "application/octet-stream" Then strType = Support.MimeTypes.GetContentType(strFilePath)
        lResponse.ContentType = strType
        ' filename= carries an ASCII fallback, filename*= the name itself (RFC 5987).
        Dim lAscii As New StringBuilder
        For Each chrChar As Char In strName
            lAscii.Append(If(AscW(chrChar) < 32 OrElse AscW(chrChar) > 126 OrElse chrChar = """"c OrElse chrChar = "\"c, "_"c, chrChar))
        Next
        lResponse.Headers.Add("Content-Disposition", String.Format("{0}; filename=""{1}""; filename*=UTF-8''{2}", If(open, "inline", "attachment"), lAscii, Uri.EscapeDataString(strName)))
        Return New FileStream(strFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
    End Function

    ''' <summary>
    ''' POST /NotifyEvent: one browser event. winId "" with Start opens a new window (evtData =
    ''' path and query) and calls IWebAppManager.NewWindow; elmId "" is an event of the window
    ''' itself (confirm answers, Closed); otherwise the component elmId handles it. Returns the
    ''' commands queued meanwhile. A session that is not logged on, or a window the server does
    ''' not know, gets logout [] (the browser reloads).
    ''' </summary>
    Public Function NotifyEvent(winId As String, elmId As String, evtId As Integer, evtTimeStamp As DateTime, evtTimeZone As String, evtData As String, masked As String) As List(Of ClientCommand) Implements IWebAppServer.NotifyEvent
        Dim lSession As WebSession = mApp.SessionManager.GetSession
        Dim lEvent As EventType = CType(evtId, EventType)
        Dim lLogout As New List(Of ClientCommand) From {New ClientCommand("call", "", "logout", "[]")}
        If Not lSession.IsLoggedOn AndAlso mApp.AppManager.IsLogonRequired Then Return lLogout

        Dim lTimeZone As TimeZoneInfo = mApp.GetTimeZone(evtTimeZone)
        ' One event of a session at a time: the handlers share the session's data.
        SyncLock lSession
            Dim lWindow As WebBrowserWindow
            If String.IsNullOrEmpty(winId) Then
                If lEvent <> EventType.Start Then Return New List(Of ClientCommand)
                lWindow = New WebBrowserWindow(lSession, Guid.NewGuid.ToString("N"), New WindowInfo(WebOperationContext.Current.IncomingRequest.UserAgent))
                SyncLock lSession.BrowserWindowManager.BrowserWindows
                    lSession.BrowserWindowManager.BrowserWindows.Add(lWindow.Id, lWindow)
                End SyncLock
            Else
                lWindow = lSession.BrowserWindowManager.Find(winId)
                If lWindow Is Nothing Then Return lLogout
            End If
            lWindow.LastCall = Now
            If lTimeZone IsNot Nothing Then lWindow.TimeZone = lTimeZone

            UserCallContext.Set(lSession, lWindow, lWindow.TimeZone)
            Try
                If String.IsNullOrEmpty(winId) Then
                    mApp.AppManager.NewWindow(lWindow, If(evtData, "").TrimStart("/"c))
                ElseIf String.IsNullOrEmpty(elmId) Then
                    lWindow.HandleWindowEvent(lEvent, evtData)
                Else
                    Dim lComponent As WebComponent = lWindow.ComponentManager.Find(elmId)
                    If lComponent IsNot Nothing Then lComponent.HandleEvent(lEvent, evtData)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
                lWindow.MsgBox("Error", ex.Message)
            Finally
                UserCallContext.Clear()
            End Try
            Return lWindow.TakeCommands
        End SyncLock
    End Function

    ''' <summary>
    ''' The file at rPath (wasp/... or files/...) under BinDirectory, or 404.
    ''' </summary>
    Private Function GetStaticFile(rPath As String) As Stream
        Dim lResponse = WebOperationContext.Current.OutgoingResponse
        Dim strRoot As String = Path.GetFullPath(mApp.BinDirectory).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim strFilePath As String = Path.GetFullPath(Path.Combine(strRoot, rPath.Replace("/"c, Path.DirectorySeparatorChar)))
        If Not strFilePath.StartsWith(strRoot, StringComparison.Ordinal) OrElse Not IO.File.Exists(strFilePath) Then
            lResponse.SetStatusAsNotFound()
            Return GetTextStream("Not found: " & rPath)
        End If
        lResponse.ContentType = Support.MimeTypes.GetContentType(strFilePath)
        lResponse.Headers.Add(HttpResponseHeader.CacheControl, "no-cache")
        Return New FileStream(strFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
    End Function

    ''' <summary>
    ''' Path and query of the current request ("/search/x?debug").
    ''' </summary>
    Private Shared Function GetRequestPathAndQuery() As String
        Return WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.PathAndQuery
    End Function

    Private Shared Function GetHtmlStream(rHtml As String) As Stream
        WebOperationContext.Current.OutgoingResponse.ContentType = "text/html; charset=utf-8"
        Return New MemoryStream(Encoding.UTF8.GetBytes(If(rHtml, "")))
    End Function

    Private Shared Function GetTextStream(rText As String) As Stream
        WebOperationContext.Current.OutgoingResponse.ContentType = "text/plain; charset=utf-8"
        Return New MemoryStream(Encoding.UTF8.GetBytes(rText))
    End Function

End Class
