''' <summary>
''' The session, window and time zone of the browser call being handled on this thread; set by
''' the server for each request and cleared afterwards.
''' </summary>
Public Class UserCallContext

    <ThreadStatic> Private Shared mWebSession As WebSession
    <ThreadStatic> Private Shared mBrowserWindow As WebBrowserWindow
    <ThreadStatic> Private Shared mTimeZone As TimeZoneInfo

    ''' <summary>
    ''' The session of the current call, Nothing outside a call.
    ''' </summary>
    Public Shared ReadOnly Property WebSession As WebSession
        Get
            Return mWebSession
        End Get
    End Property

    ''' <summary>
    ''' The window of the current call, Nothing outside a window event.
    ''' </summary>
    Public Shared ReadOnly Property BrowserWindow As WebBrowserWindow
        Get
            Return mBrowserWindow
        End Get
    End Property

    ''' <summary>
    ''' The browser's time zone for the current call, Nothing when unknown.
    ''' </summary>
    Public Shared ReadOnly Property TimeZone As TimeZoneInfo
        Get
            Return mTimeZone
        End Get
    End Property

    Friend Shared Sub [Set](rSession As WebSession, rWindow As WebBrowserWindow, rTimeZone As TimeZoneInfo)
        mWebSession = rSession
        mBrowserWindow = rWindow
        mTimeZone = rTimeZone
    End Sub

    Friend Shared Sub Clear()
        [Set](Nothing, Nothing, Nothing)
    End Sub

End Class
