''' <summary>
''' One user's browser session, named by the WASPSESSION cookie: logon state, user data, file
''' stores and the open browser windows.
''' </summary>
Public Class WebSession

    Private ReadOnly mId As String
    Private ReadOnly mUserData As New UserDataCollection
    Private ReadOnly mBrowserWindowManager As New BrowserWindowManager
    Private ReadOnly mFilestores As New Dictionary(Of String, FileStore)
    Private ReadOnly mPendingUploads As New Dictionary(Of String, String)

    Friend Sub New(rId As String)
        mId = rId
        LastCall = Now
    End Sub

    ''' <summary>
    ''' The session id (the WASPSESSION cookie value).
    ''' </summary>
    Public ReadOnly Property Id As String
        Get
            Return mId
        End Get
    End Property

    ''' <summary>
    ''' Local time of the session's latest request.
    ''' </summary>
    Public Property LastCall As Date
        Get
            Return mLastCall
        End Get
        Friend Set(value As Date)
            mLastCall = value
        End Set
    End Property
    Private mLastCall As Date

    ''' <summary>
    ''' Keyed application data of the session; reading a missing key gives Nothing.
    ''' </summary>
    Public ReadOnly Property UserData As UserDataCollection
        Get
            Return mUserData
        End Get
    End Property

    ''' <summary>
    ''' True after a successful IWebAppManager.Logon, until WebBrowserWindow.Logout.
    ''' </summary>
    Public Property IsLoggedOn As Boolean
        Get
            Return mIsLoggedOn
        End Get
        Friend Set(value As Boolean)
            mIsLoggedOn = value
        End Set
    End Property
    Private mIsLoggedOn As Boolean

    ''' <summary>
    ''' The session's open browser windows.
    ''' </summary>
    Public ReadOnly Property BrowserWindowManager As BrowserWindowManager
        Get
            Return mBrowserWindowManager
        End Get
    End Property

    ''' <summary>
    ''' The file stores of the current call's session (UserCallContext.WebSession), by name;
    ''' Nothing outside a call. Callers write WebSession.Filestores.Add(name, store).
    ''' </summary>
    Public Shared ReadOnly Property Filestores As Dictionary(Of String, FileStore)
        Get
            Dim lSession As WebSession = UserCallContext.WebSession
            If lSession Is Nothing Then Return Nothing
            Return lSession.mFilestores
        End Get
    End Property

    ''' <summary>
    ''' This session's file store named rName, or Nothing.
    ''' </summary>
    Friend Function GetFileStore(rName As String) As FileStore
        Dim lStore As FileStore = Nothing
        SyncLock mFilestores
            mFilestores.TryGetValue(If(rName, ""), lStore)
        End SyncLock
        Return lStore
    End Function

    ''' <summary>
    ''' The first of this session's file stores that allows uploads, or Nothing.
    ''' </summary>
    Friend Function GetUploadFileStore() As FileStore
        SyncLock mFilestores
            Return mFilestores.Values.FirstOrDefault(Function(s) s.AllowUpload)
        End SyncLock
    End Function

    ''' <summary>
    ''' Ends the logon: the session is logged off, its file stores, pending uploads and windows
    ''' are dropped (the next Logon adds its file stores again).
    ''' </summary>
    Friend Sub LogOff()
        IsLoggedOn = False
        SyncLock mFilestores
            mFilestores.Clear()
        End SyncLock
        SyncLock mPendingUploads
            mPendingUploads.Clear()
        End SyncLock
        SyncLock mBrowserWindowManager.BrowserWindows
            mBrowserWindowManager.BrowserWindows.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Records that the browser will POST /upload?fileref=rServerName into file store rFileStore.
    ''' </summary>
    Friend Sub AddPendingUpload(rServerName As String, rFileStore As String)
        SyncLock mPendingUploads
            mPendingUploads(rServerName) = rFileStore
        End SyncLock
    End Sub

    ''' <summary>
    ''' The file store name that UploadFile recorded for rServerName, removing the record; Nothing
    ''' when no upload was asked for under that name.
    ''' </summary>
    Friend Function TakePendingUpload(rServerName As String) As String
        SyncLock mPendingUploads
            Dim strStore As String = Nothing
            If mPendingUploads.TryGetValue(If(rServerName, ""), strStore) Then mPendingUploads.Remove(rServerName)
            Return strStore
        End SyncLock
    End Function

End Class
