''' <summary>
''' The open browser windows of one session by window Id.
''' </summary>
Public Class BrowserWindowManager

    Private ReadOnly mBrowserWindows As New Dictionary(Of String, WebBrowserWindow)

    ''' <summary>
    ''' The session's windows by Id.
    ''' </summary>
    Public ReadOnly Property BrowserWindows As Dictionary(Of String, WebBrowserWindow)
        Get
            Return mBrowserWindows
        End Get
    End Property

    ''' <summary>
    ''' The window with rId, or Nothing.
    ''' </summary>
    Friend Function Find(rId As String) As WebBrowserWindow
        Dim lWindow As WebBrowserWindow = Nothing
        mBrowserWindows.TryGetValue(If(rId, ""), lWindow)
        Return lWindow
    End Function

End Class
