''' <summary>
''' Implemented by the application; the server calls these members for startup, window title,
''' logon checks, the logon page, credential logon and each new browser window.
''' </summary>
Public Interface IWebAppManager

    Sub [Startup]() ' Called at application startup
    Function GetWindowTitle() As String
    Function IsLogonRequired() As Boolean
    Function GetLogonHtml(rNextUrl As String, rMsg As String) As String
    Function Logon(rUser As String, rPassword As String) As String
    ''' <summary>
    ''' Notifies the application a new browser window has opened.
    ''' </summary>
    ''' <param name="rBrowserWindow">Browser window.</param>
    ''' <param name="rRequestData">String value specifying the requested type for the new window plus any data sent with the request.</param>
    Sub [NewWindow]( rBrowserWindow As WebBrowserWindow, rRequestData As String)

End Interface
