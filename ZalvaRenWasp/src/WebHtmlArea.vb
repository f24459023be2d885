''' <summary>
''' HTML display whose CreateLink anchors report clicks: the browser sends Link_Click with the
''' anchor's data-link value, raised as LinkClick.
''' </summary>
Public Class WebHtmlArea : Inherits WebControl

    Private mHtml As String = ""
    Private mTextSelectable As Boolean
    Private mAllowBrowserContextMenu As Boolean

    ''' <summary>
    ''' The user clicked a CreateLink anchor; e.Link is its rLinkData.
    ''' </summary>
    Public Event LinkClick(sender As Object, e As LinkClickedEventArgs)

    ''' <summary>
    ''' An empty area. rOption is accepted for the callers (all pass False) and has no effect.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rOption As Boolean = False)
        MyBase.New(rBrowserWindow, "HtmlArea")
    End Sub

    ''' <summary>
    ''' HTML content of the area.
    ''' </summary>
    Public Property Html As String
        Get
            Return mHtml
        End Get
        Set(value As String)
            mHtml = value
            SetProperty("html", value)
        End Set
    End Property

    ''' <summary>
    ''' True lets the user select the text.
    ''' </summary>
    Public Property TextSelectable As Boolean
        Get
            Return mTextSelectable
        End Get
        Set(value As Boolean)
            mTextSelectable = value
            SetProperty("textSelectable", value)
        End Set
    End Property

    ''' <summary>
    ''' True leaves the browser's own right-click menu on the area.
    ''' </summary>
    Public Property AllowBrowserContextMenu As Boolean
        Get
            Return mAllowBrowserContextMenu
        End Get
        Set(value As Boolean)
            mAllowBrowserContextMenu = value
            SetProperty("allowBrowserContextMenu", value)
        End Set
    End Property

    ''' <summary>
    ''' Anchor HTML to embed in Html: rText (HTML) shown as a link; a click sends Link_Click with
    ''' rLinkData (attribute data-link), after showing rMaskMessage (data-mask) when not "".
    ''' </summary>
    Public Function CreateLink(rText As String, rLinkData As String, Optional rCssClass As String = "", Optional rToolTip As String = "", Optional rMaskMessage As String = "") As String
        Dim lzHtml As New System.Text.StringBuilder
        lzHtml.Append("<a href=""#"" class=""wasp-link")
        If Not String.IsNullOrEmpty(rCssClass) Then lzHtml.Append(" ").Append(Net.WebUtility.HtmlEncode(rCssClass))
        lzHtml.Append(""" data-link=""").Append(Net.WebUtility.HtmlEncode(If(rLinkData, ""))).Append("""")
        If Not String.IsNullOrEmpty(rToolTip) Then lzHtml.Append(" title=""").Append(Net.WebUtility.HtmlEncode(rToolTip)).Append("""")
        If Not String.IsNullOrEmpty(rMaskMessage) Then lzHtml.Append(" data-mask=""").Append(Net.WebUtility.HtmlEncode(rMaskMessage)).Append("""")
        lzHtml.Append(">").Append(rText).Append("</a>")
        Return lzHtml.ToString
    End Function

    ''' <summary>
    ''' Scrolls the area to rPoint (pixels; (0,0) = top left).
    ''' </summary>
    Public Sub ScrollTo(rPoint As Point)
        CallMethod("scrollTo", rPoint.X, rPoint.Y)
    End Sub

    ''' <summary>
    ''' Reads Link_Click (evtData = the clicked anchor's data-link value); raises LinkClick.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Link_Click
                RaiseEvent LinkClick(Me, New LinkClickedEventArgs(rData))
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
