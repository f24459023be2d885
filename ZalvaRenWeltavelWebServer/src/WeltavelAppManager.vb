' Manages the Weltavel web application: it prepares the temp folder and loads plugins at startup,
' builds the login page, and logs users on. Logon first calls Connect, which creates the shared
' gzSession on demand and connects it to servers named in the app settings. Only after that does
' it authenticate, either through the domain or with a user name and password. Several calls
' return a numeric result where values above 4 mean failure and values from 1 to 4 are only
' logged. On success, Logon registers the item-library and temp filestores and loads user
' settings.
Imports System.Configuration
Imports System.IO
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp

Public Class WeltavelAppManager

    Implements IWebAppManager

    ''' <summary>
    ''' Each of these is both the filestore name and its key in WebSession.Filestores.
    ''' </summary>
    Public Const FILESTORE_ITEMLIBRARY As String = "IL"
    Public Const FILESTORE_TEMP As String = "TEMP"

    Public ReadOnly Property DbId As String
    Public ReadOnly Property UseWindowsAuth As Boolean

    Public Sub New(rDbid As String, rUseWindowsAuth As Boolean)
        DbId = rDbid
        UseWindowsAuth = rUseWindowsAuth
    End Sub

    ''' <summary>
    ''' Clears only top-level files in the temp folder, so subfolders survive a restart. A plugin
    ''' load result of 1 to 4 prints the error details and carries on, while one above 4 also prints
    ''' that plugins are unavailable.
    ''' </summary>
    Public Sub Startup() Implements IWebAppManager.Startup

        If Directory.Exists(GetTempFilesFilepath()) Then
            For Each lFilepath In Directory.GetFiles(GetTempFilesFilepath(), "*.*", SearchOption.TopDirectoryOnly)
                File.Delete(lFilepath)
            Next
        Else
            Directory.CreateDirectory(GetTempFilesFilepath())
        End If

        Dim lErrorInfo As New ErrorInfo
        Dim lResult = gzPlugInManager.LoadPlugIns(lErrorInfo)
        If lResult > 0 Then Console.WriteLine(lErrorInfo.ToString)
        If lResult > 4 Then Console.WriteLine("ERROR: Weltavel will operate without plugins available")
        Console.WriteLine($"{gzPlugInManager.PlugIns.Count} plugins loaded")
        Console.WriteLine($"{gzPlugInManager.Templates.Count} templates loaded")

    End Sub

    Public Function IsLogonRequired() As Boolean Implements IWebAppManager.IsLogonRequired
        Return True
    End Function

    ''' <summary>
    ''' A login.html in the data directory overrides the one shipped in the bin directory. The
    ''' message and next URL are HTML-encoded before substitution.
    ''' </summary>
    Public Function GetLogonHtml(rNextUrl As String, rMsg As String) As String Implements IWebAppManager.GetLogonHtml
        Dim lLoginHtmlFilepath = Path.Combine(WebApp.DataDirectory, "html\login.html")
        If Not File.Exists(lLoginHtmlFilepath) Then
            lLoginHtmlFilepath = Path.Combine(WebApp.BinDirectory, "login\login.html")
        End If
        Dim lHtml As New Text.StringBuilder(File.ReadAllText(lLoginHtmlFilepath))
        lHtml = lHtml.Replace("$$TITLE$$", $"{DbId} - Weltavel")
        lHtml = lHtml.Replace("$$MSG$$", Net.WebUtility.HtmlEncode(rMsg))
        lHtml = lHtml.Replace("$$NEXTURL$$", Net.WebUtility.HtmlEncode(rNextUrl))
        Return lHtml.ToString
    End Function

    ''' <summary>
    ''' Returns an empty string on success, otherwise the first error message, which the caller can
    ''' show on the login page.
    ''' </summary>
    Public Function Logon(rUser As String, rPassword As String) As String Implements IWebAppManager.Logon

        Dim lNotLoggedIn As String = Connect()
        If lNotLoggedIn <> "" Then Return lNotLoggedIn

        ' Windows authentication takes two calls: the domain check first, then a logon of the
        ' already authenticated user to DbId.
        If UseWindowsAuth Then
            Dim lErrorInfo As New ErrorInfo
            Dim lResult = gzSession.LogonDomain(rUser, rPassword, lErrorInfo)
            If lResult > 4 Then
                Console.WriteLine(lErrorInfo.ToString)
                Return lErrorInfo.Errors(0).MessageText
            End If

            lErrorInfo = New ErrorInfo
            lResult = gzSession.LogonAuthenticatedUser(DbId, "INMEMORY", lErrorInfo)
            If lResult > 4 Then
                Console.WriteLine(lErrorInfo.ToString)
                Return lErrorInfo.Errors(0).MessageText
            End If
        Else
            Dim lErrorInfo As New ErrorInfo
            Dim lResult = gzSession.Logon(DbId, rUser, rPassword, "INMEMORY", lErrorInfo)
            If lResult > 4 Then
                Console.WriteLine(lErrorInfo.ToString)
                Return lErrorInfo.Errors(0).MessageText
            End If
        End If

        ' Filestores are added only after authentication succeeds, because the item-library path
        ' comes from the connected database.
        WebSession.Filestores.Add(FILESTORE_ITEMLIBRARY, New FileStore(FILESTORE_ITEMLIBRARY, gzSession.WeltavelDb.GetItemLibrary, True, True))
        WebSession.Filestores.Add(FILESTORE_TEMP, New FileStore(FILESTORE_TEMP, GetTempFilesFilepath, False, True))

        gzSettings = New WeltavelWebUserSettings(gzSession.User, True)

        Return ""

    End Function

    ''' <summary>
    ''' Shared, so Startup, before any session exists, and Logon both resolve the same folder under
    ''' the data directory.
    ''' </summary>
    Public Shared Function GetTempFilesFilepath() As String
        Return $"{WebApp.DataDirectory}\TEMP"
    End Function

    Public Sub NewWindow(rBrowserWindow As WebBrowserWindow, rRequestData As String) Implements IWebAppManager.NewWindow

        Dim lDesktop As New UserControl_WeltavelDesktop(rBrowserWindow)
        SetDesktop(rBrowserWindow, lDesktop)

        lDesktop.Initialise(rRequestData)
        rBrowserWindow.Controls.Add(lDesktop)

    End Sub

    ''' <summary>
    ''' Returns an empty string when connected, otherwise the first error message.
    ''' </summary>
    Private Function Connect() As String

        ' The session is created on first use and stored in the browser session's user data.
        If gzSession Is Nothing Then
            gzSession = New UI.Session
            BrowserSession.UserData.Item("CIMERASESSION") = gzSession
        End If
        ' An already connected session is reused, so repeated logon attempts do not reconnect.
        If gzSession.IsConnected Then Return ""

        Dim lErrorInfo As New ErrorInfo
        ' Reads four host and port pairs from the app settings, converting each port with CInt.
        Dim lResult = gzSession.Connect(ConfigurationManager.AppSettings("UpdateServer"), CInt(ConfigurationManager.AppSettings("UpdateServerPort")),
                              ConfigurationManager.AppSettings("QueryServer"), CInt(ConfigurationManager.AppSettings("QueryServerPort")),
                              ConfigurationManager.AppSettings("IndexingServer"), CInt(ConfigurationManager.AppSettings("IndexingServerPort")),
                              ConfigurationManager.AppSettings("ReportingServer"), CInt(ConfigurationManager.AppSettings("ReportingServerPort")), lErrorInfo)
        If lResult > 4 Then
            Console.WriteLine(lErrorInfo.ToString)
            Return lErrorInfo.Errors(0).MessageText
        End If

        Return ""

    End Function

    Public Function GetWindowTitle() As String Implements IWebAppManager.GetWindowTitle
        Return $"{DbId} - Weltavel"
    End Function

End Class
