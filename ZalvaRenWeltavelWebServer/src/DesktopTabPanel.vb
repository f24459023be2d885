' Parses desktop URLs and keeps each desktop tab's URL in step with the browser address.
' UrlRequest removes a trailing "$debug" marker, matched without regard to case, and records that
' debug was asked for. It then splits the rest of the URL on slashes. DesktopTabPanel holds the
' tab's URL and, when the URL changes, pushes it to the browser only while this tab is the one
' selected in a DesktopTabs parent.
Imports ZalvaRen.Wasp

Public Class InvalidUrlException
    Inherits Exception

    Public Sub New()
        MyBase.New
    End Sub

End Class

Public Class UrlRequest

    Private mParts As String()
    Private mDebug As Boolean = False

    Public Const DEBUG_SUFFIX As String = "$debug"

    Public Sub New(ByVal rUrl As String)
        If rUrl.EndsWith(DEBUG_SUFFIX, StringComparison.OrdinalIgnoreCase) Then
            mDebug = True
            rUrl = rUrl.Substring(0, rUrl.Length - DEBUG_SUFFIX.Length)
        End If

        ' A leading slash yields an empty first part: "/a/b" gives "", "a" and "b".
        mParts = rUrl.Split("/"c)
    End Sub

    Public Function GetPart(ByVal i As Integer) As String
        If i > mParts.Length - 1 Then
            Return ""
        Else
            Return mParts(i)
        End If
    End Function


    Public ReadOnly Property DebugRequested As Boolean
        Get
            Return mDebug
        End Get
    End Property

End Class

Public MustInherit Class DesktopTabPanel
    Inherits WebPanel

    Public ReadOnly Property Url As String

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow, Optional rLayout As LayoutType = LayoutType.Auto, Optional rUrl As String = "/")
        MyBase.New(rBrowserWindow, rLayout)
        _Url = rUrl
        Title = "untitled"
        TabUi = "main-tabs"
    End Sub

    Protected Sub SetUrl(rUrl As String)
        _Url = rUrl

        If Not Me.Parent Is Nothing AndAlso TypeOf Me.Parent Is DesktopTabs AndAlso CType(Parent, DesktopTabs).SelectedTab Is Me Then
            BrowserWindow.SetUrl(Url)
        End If
    End Sub

End Class
