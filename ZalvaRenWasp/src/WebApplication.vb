Imports System.ServiceModel
Imports System.ServiceModel.Web

''' <summary>
''' The Wasp server: hosts WebAppServer (IWebAppServer) with a WebServiceHost at
''' http(s)://Url/ and keeps the sessions. Constructing one makes it Globals.WebApp.
''' </summary>
Public Class WebApplication

    Private ReadOnly mUrl As String
    Private ReadOnly mUseHttps As Boolean
    Private ReadOnly mAppManager As IWebAppManager
    Private ReadOnly mLibraryDirectory As String
    Private ReadOnly mBinDirectory As String
    Private ReadOnly mDataDirectory As String
    Private ReadOnly mMaxFileUploadSize As Long
    Private ReadOnly mSessionManager As New SessionManager
    Private ReadOnly mTimeZones As New Dictionary(Of String, TimeZoneInfo)(StringComparer.OrdinalIgnoreCase)
    Private mTimezoneManager As TimezoneManager
    Private mTimezoneManagerFailed As Boolean
    Private mHost As WebServiceHost

    ''' <summary>
    ''' Creates the application; Start opens it.
    ''' </summary>
    ''' <param name="rUrl">"host:port" to listen on.</param>
    ''' <param name="rUseHttps">Listen with https (the port needs a certificate bound to it).</param>
    ''' <param name="rAppManager">The application's callbacks (startup, logon, new windows).</param>
    ''' <param name="rLibraryDirectory">Library root.</param>
    ''' <param name="rBinDirectory">Binaries root: wasp\ (browser script), files\ (icons), Timezone\.</param>
    ''' <param name="rDataDirectory">Data root.</param>
    ''' <param name="rMaxFileUploadSize">Largest file the browser may upload, in bytes.</param>
    Public Sub New(rUrl As String, rUseHttps As Boolean, rAppManager As IWebAppManager, rLibraryDirectory As String, rBinDirectory As String, rDataDirectory As String, rMaxFileUploadSize As Long)
        mUrl = rUrl
        mUseHttps = rUseHttps
        mAppManager = rAppManager
        mLibraryDirectory = rLibraryDirectory
        mBinDirectory = rBinDirectory
        mDataDirectory = rDataDirectory
        mMaxFileUploadSize = rMaxFileUploadSize
        Globals.SetWebApp(Me)
    End Sub

    ''' <summary>
    ''' "host:port" the server listens on.
    ''' </summary>
    Public ReadOnly Property Url As String
        Get
            Return mUrl
        End Get
    End Property

    Public ReadOnly Property UseHttps As Boolean
        Get
            Return mUseHttps
        End Get
    End Property

    Public ReadOnly Property AppManager As IWebAppManager
        Get
            Return mAppManager
        End Get
    End Property

    Public ReadOnly Property LibraryDirectory As String
        Get
            Return mLibraryDirectory
        End Get
    End Property

    ''' <summary>
    ''' Binaries root (wasp\, files\, login\, Timezone\).
    ''' </summary>
    Public ReadOnly Property BinDirectory As String
        Get
            Return mBinDirectory
        End Get
    End Property

    ''' <summary>
    ''' Data root (html\, Settings\, TEMP\).
    ''' </summary>
    Public ReadOnly Property DataDirectory As String
        Get
            Return mDataDirectory
        End Get
    End Property

    ''' <summary>
    ''' Largest upload in bytes.
    ''' </summary>
    Public ReadOnly Property MaxFileUploadSize As Long
        Get
            Return mMaxFileUploadSize
        End Get
    End Property

    Public ReadOnly Property SessionManager As SessionManager
        Get
            Return mSessionManager
        End Get
    End Property

    ''' <summary>
    ''' Calls IWebAppManager.Startup, then opens the web service host at http(s)://Url/.
    ''' </summary>
    Public Sub Start()
        mAppManager.Startup()

        Dim lBinding As New WebHttpBinding(If(mUseHttps, WebHttpSecurityMode.Transport, WebHttpSecurityMode.None))
        ' Uploads arrive as one message: allow the largest file plus room for the headers.
        lBinding.MaxReceivedMessageSize = Math.Max(mMaxFileUploadSize + 1048576L, 1048576L)
        lBinding.TransferMode = TransferMode.Streamed
        lBinding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
        lBinding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
        lBinding.ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
        lBinding.ReaderQuotas.MaxDepth = 64
        lBinding.SendTimeout = TimeSpan.FromMinutes(10)
        lBinding.ReceiveTimeout = TimeSpan.FromMinutes(10)

        mHost = New WebServiceHost(New WebAppServer(Me), New Uri(String.Format("{0}://{1}/", If(mUseHttps, "https", "http"), mUrl)))
        Dim lEndpoint = mHost.AddServiceEndpoint(GetType(IWebAppServer), lBinding, "")
        lEndpoint.Behaviors.Add(New WaspHttpBehavior)
        mHost.Open()
        Console.WriteLine(String.Format("Wasp listening on {0}", mHost.BaseAddresses(0)))
    End Sub

    ''' <summary>
    ''' Closes the web service host.
    ''' </summary>
    Public Sub [Stop]()
        If mHost Is Nothing Then Return
        Try
            mHost.Close()
        Catch ex As CommunicationException
            mHost.Abort()
        End Try
        mHost = Nothing
    End Sub

    ''' <summary>
    ''' The TimeZoneInfo for the browser's Olson zone: the Windows zone that TimezoneManager maps
    ''' it to, or, where that is unknown (Mono on Linux knows only Olson ids), the Olson zone
    ''' itself; Nothing when neither is found or rOlson is empty.
    ''' </summary>
    Friend Function GetTimeZone(rOlson As String) As TimeZoneInfo
        If String.IsNullOrEmpty(rOlson) Then Return Nothing
        SyncLock mTimeZones
            Dim lZone As TimeZoneInfo = Nothing
            If mTimeZones.TryGetValue(rOlson, lZone) Then Return lZone
            If mTimezoneManager Is Nothing AndAlso Not mTimezoneManagerFailed Then
                Try
                    mTimezoneManager = New TimezoneManager
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is UnauthorizedAccessException
                    Console.WriteLine("Timezone map not loaded: " & ex.Message)
                    mTimezoneManagerFailed = True
                End Try
            End If
            If mTimezoneManager IsNot Nothing Then
                Try
                    lZone = mTimezoneManager.GetWindowsTimezone(rOlson)
                Catch ex As TimeZoneNotFoundException
                    lZone = Nothing
                End Try
            End If
            If lZone Is Nothing Then
                Try
                    lZone = TimeZoneInfo.FindSystemTimeZoneById(rOlson)
                Catch ex As Exception When TypeOf ex Is TimeZoneNotFoundException OrElse TypeOf ex Is InvalidTimeZoneException
                    lZone = Nothing
                End Try
            End If
            mTimeZones(rOlson) = lZone
            Return lZone
        End SyncLock
    End Function

End Class
