' Sets up and tears down the application host. On start it sends console output to a log file
' under the app's logs folder. It then reads the URL, port, upload limit, HTTPS flag and folder
' paths from appSettings, using defaults where they are missing, and starts one
' ZalvaRen.Wasp.WebApplication built around a WeltavelAppManager. Errors are written to the same
' log. On end the web application is stopped and the log writer is closed; this depends on
' Application_Start having set both fields.
Option Strict On
Option Explicit On

Imports System.Configuration

Public Class Global_asax
    Inherits System.Web.HttpApplication
    
    ''' <summary>
    ''' Created and started in Application_Start and stopped in Application_End; it stays Nothing
    ''' until start has run.
    ''' </summary>
    Dim mWebApp As ZalvaRen.Wasp.WebApplication    
    ''' <summary>
    ''' Owned by this class and used as the console's output; it is disposed only after the console
    ''' has been pointed elsewhere.
    ''' </summary>
    Dim mLog As System.IO.StreamWriter
    
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        
        ' Set the console to redirect with an autoflush
        Dim lLogDir As String = String.Format("{0}\logs",System.AppDomain.CurrentDomain.BaseDirectory)
        Dim lLogPath as String = String.Format("{0}\log.txt",lLogDir)
        ' The folder must exist before the StreamWriter opens the file, or the constructor throws.
        If Not (System.IO.Directory.Exists(lLogDir))
            Call System.IO.Directory.CreateDirectory(lLogDir)
        End If
        ' This still goes to the original console, because the redirect has not happened yet.
        Console.WriteLine(String.Format("Redirecting console to: {0}",lLogPath))
        mLog = New System.IO.StreamWriter(lLogPath)
        ' Each line is written straight to disk, so the log is readable while the writer is still
        ' open.
        mLog.AutoFlush = True
        ' From here on, every Console.WriteLine in the process, including those in the web
        ' application, lands in log.txt.
        Console.SetOut(mLog)
        Console.WriteLine(String.Format("Running as {0}",Environment.UserName))
        
        dim lURL As string = ConfigurationManager.AppSettings("Url")
        ' A missing key returns Nothing, and VB treats Nothing = "" as True, so an absent Url also
        ' falls back to localhost.
        if (lURL = "") then lURL = "localhost"
        
        dim lPort As string = ConfigurationManager.AppSettings("Port")
        ' IsNumeric is False for Nothing or text, so a missing or bad Port becomes 80.
        if (Not IsNumeric(lPort)) then lPort = "80"
        
        ' For example, Url "example.test" and Port "8080" give "example.test:8080"; with neither
        ' set the result is "localhost:80".
        lURL = String.Format("{0}:{1}",lURL,lPort)
        
        dim lMaxFileUploadSizeString As string = ConfigurationManager.AppSettings("MaxFileUploadSize")
        dim lMaxFileUploadSize As Long = 25000000
        ' A non-numeric or missing value keeps the 25,000,000 default.
        if (IsNumeric(lMaxFileUploadSizeString)) then lMaxFileUploadSize = CLng(lMaxFileUploadSizeString)
		
		dim lUseHttps As Boolean = CBool(ConfigurationManager.AppSettings("UseHttps"))
		dim lBinPath As String = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory,"bin")
        dim lDataPath As String = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory,"data")
		dim lLibraryPath As String = ConfigurationManager.AppSettings("LibraryDirectory")
		' Only LibraryDirectory can be overridden; the bin and data paths are always fixed under
		' the application base folder.
		if (lLibraryPath = "") then lLibraryPath = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory,"library")
		
        Console.WriteLine(String.Format("Starting WebApplication for Weltavel database {0}, use Windows Auth: {1}",ConfigurationManager.AppSettings("Database"),ConfigurationManager.AppSettings("UseWindowsAuthentication")))
        Console.WriteLine(String.Format("Binaries Path: {0}",lBinPath))
        Console.WriteLine(String.Format("Data Path: {0}",lDataPath))
        Console.WriteLine(String.Format("Library Path: {0}",lLibraryPath))
        mWebApp = New ZalvaRen.Wasp.WebApplication(
            lURL,
            lUseHttps,
            New ZalvaRen.Weltavel.WebServer.WeltavelAppManager(ConfigurationManager.AppSettings("Database"),CBool(ConfigurationManager.AppSettings("UseWindowsAuthentication"))),
            lLibraryPath,
            lBinPath,
			lDataPath,
            lMaxFileUploadSize)
        mWebApp.Start()
    End Sub
 
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
    End Sub
 
    Sub Application_BeginRequest(ByVal sender As Object,ByVal e As EventArgs)
    End Sub
        
    Sub Application_AuthenticateRequest(ByVal sender As Object,ByVal e As EventArgs)
    
    End Sub
 
    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
        dim lEx As Exception = Server.GetLastError()
        Console.WriteLine(string.format("Application Error{0}{1}",Chr(13) & Chr(10), lEx.ToString()))
    End Sub
 
    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends 
    End Sub
 
    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends 
        Console.WriteLine("Stopping WebApplication")
        ' Stops the web application first, so its last console messages still reach the log.
        mWebApp.Stop()
        Console.WriteLine("WebApplication stopped")
        ' The console is pointed at the null writer before the log is disposed, so any later
        ' Console.WriteLine does not write to a closed stream.
        Console.SetOut(System.IO.TextWriter.Null)
        mLog.Dispose()
    End Sub
End Class
