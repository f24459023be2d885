Imports System.ComponentModel
Imports System.Text.RegularExpressions

''' <summary>
''' Titled panel (header with title, icon, collapse and close tools; body laid out as a
''' WebContainer). Also the page type of a WebTabPanel, where the title is the tab caption.
''' </summary>
Public Class WebPanel : Inherits WebContainer

    Private mTitle As String = ""
    Private mTitleHtml As String = ""
    Private mDisplayTitle As Boolean = True
    Private mIconCls As String = ""
    Private mIsClosable As Boolean
    Private mIsCollapsed As Boolean
    Private mIsCollapsible As CollapsibleDirection = CollapsibleDirection.none
    Private mResizableEdges As PanelEdge = PanelEdge.None
    Private mTabTooltip As String = ""
    Private mTabUi As String = ""
    Private mClickEventEnabled As Boolean
    Private mClosed As Boolean

    ''' <summary>
    ''' The title (plain or HTML) changed.
    ''' </summary>
    Public Event TitleChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Close() was called or the user pressed the close tool; set e.Cancel = True to keep it open.
    ''' </summary>
    Public Event Closing(sender As Object, e As CancelEventArgs)
    ''' <summary>
    ''' The panel was closed and removed from the window.
    ''' </summary>
    Public Event Closed(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The panel was collapsed (by the user or by IsCollapsed = True).
    ''' </summary>
    Public Event Collapsed(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The panel was expanded (by the user or by IsCollapsed = False).
    ''' </summary>
    Public Event Expanded(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The user clicked the panel (only while ClickEventEnabled).
    ''' </summary>
    Public Event Clicked(sender As Object, e As ClickEventArgs)

    ''' <summary>
    ''' A panel with layout rLayout.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rLayout As LayoutType = LayoutType.auto)
        Me.New(rBrowserWindow, "Panel", rLayout)
    End Sub

    ''' <summary>
    ''' For derived panels: rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String, rLayout As LayoutType)
        MyBase.New(rBrowserWindow, rClientType, rLayout)
    End Sub

    ''' <summary>
    ''' Plain-text title (also the tab caption). Sent HTML-encoded as "titleHtml".
    ''' </summary>
    Public Property Title As String
        Get
            Return mTitle
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ChangeTitle(value, Net.WebUtility.HtmlEncode(value))
        End Set
    End Property

    ''' <summary>
    ''' HTML title; Title then reads its text without tags.
    ''' </summary>
    Public Property TitleHtml As String
        Get
            Return mTitleHtml
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            ChangeTitle(Net.WebUtility.HtmlDecode(Regex.Replace(value, "<[^>]*>", "")), value)
        End Set
    End Property

    ''' <summary>
    ''' Stores both title forms, updates the browser and raises TitleChanged when it changed.
    ''' </summary>
    Private Sub ChangeTitle(rTitle As String, rTitleHtml As String)
        Dim blnChanged As Boolean = (rTitleHtml <> mTitleHtml)
        mTitle = rTitle
        mTitleHtml = rTitleHtml
        SetProperty("titleHtml", rTitleHtml)
        If blnChanged Then RaiseEvent TitleChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' False hides the header.
    ''' </summary>
    Public Property DisplayTitle As Boolean
        Get
            Return mDisplayTitle
        End Get
        Set(value As Boolean)
            mDisplayTitle = value
            SetProperty("displayTitle", value)
        End Set
    End Property

    ''' <summary>
    ''' Icon CSS class of the header (and of the tab).
    ''' </summary>
    Public Property IconCls As String
        Get
            Return mIconCls
        End Get
        Set(value As String)
            mIconCls = value
            SetProperty("iconCls", value)
        End Set
    End Property

    ''' <summary>
    ''' True shows a close tool (on the header, or on the tab); it sends Close_Requested.
    ''' </summary>
    Public Property IsClosable As Boolean
        Get
            Return mIsClosable
        End Get
        Set(value As Boolean)
            mIsClosable = value
            SetProperty("closable", value)
        End Set
    End Property

    ''' <summary>
    ''' Collapsed state; a change raises Collapsed, or OnExpand and Expanded.
    ''' </summary>
    Public Property IsCollapsed As Boolean
        Get
            Return mIsCollapsed
        End Get
        Set(value As Boolean)
            SetProperty("collapsed", value)
            ChangeCollapsed(value)
        End Set
    End Property

    ''' <summary>
    ''' Records a new collapsed state and raises the events when it changed.
    ''' </summary>
    Private Sub ChangeCollapsed(rCollapsed As Boolean)
        If rCollapsed = mIsCollapsed Then Exit Sub
        mIsCollapsed = rCollapsed
        If rCollapsed Then
            RaiseEvent Collapsed(Me, EventArgs.Empty)
        Else
            OnExpand()
            RaiseEvent Expanded(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Direction the panel collapses to (none = no collapse tool).
    ''' </summary>
    Public Property IsCollapsible As CollapsibleDirection
        Get
            Return mIsCollapsible
        End Get
        Set(value As CollapsibleDirection)
            mIsCollapsible = value
            SetProperty("collapsible", value)
        End Set
    End Property

    ''' <summary>
    ''' Edges the user can drag to resize; sent as the flag number (1 N, 2 E, 4 S, 8 W).
    ''' </summary>
    Public Property ResizableEdges As PanelEdge
        Get
            Return mResizableEdges
        End Get
        Set(value As PanelEdge)
            mResizableEdges = value
            SetProperty("resizableEdges", CInt(value))
        End Set
    End Property

    ''' <summary>
    ''' Tooltip of the tab when the panel is a WebTabPanel page.
    ''' </summary>
    Public Property TabTooltip As String
        Get
            Return mTabTooltip
        End Get
        Set(value As String)
            mTabTooltip = value
            SetProperty("tabTooltip", value)
        End Set
    End Property

    ''' <summary>
    ''' UI variant of the tab when the panel is a WebTabPanel page.
    ''' </summary>
    Public Property TabUi As String
        Get
            Return mTabUi
        End Get
        Set(value As String)
            mTabUi = value
            SetProperty("tabUi", value)
        End Set
    End Property

    ''' <summary>
    ''' True makes the browser send Click for clicks on the panel (raised as Clicked).
    ''' </summary>
    Public Property ClickEventEnabled As Boolean
        Get
            Return mClickEventEnabled
        End Get
        Set(value As Boolean)
            mClickEventEnabled = value
            SetProperty("clickEventEnabled", value)
        End Set
    End Property

    ''' <summary>
    ''' Raises Closing; unless a handler cancels, raises Closed and removes the panel (tab, form).
    ''' </summary>
    Public Sub Close()
        Close(False)
    End Sub

    ''' <summary>
    ''' Close(True) closes without raising Closing (no handler can cancel).
    ''' </summary>
    Public Sub Close(rForce As Boolean)
        If mClosed Then Exit Sub
        If Not rForce Then
            Dim lzArgs As New CancelEventArgs
            RaiseEvent Closing(Me, lzArgs)
            If lzArgs.Cancel Then Exit Sub
        End If
        mClosed = True
        ' Closed handlers and the dialog callback still read the panel's controls (a dialog's
        ' entered values), so they run before the panel and its children are disposed.
        RaiseEvent Closed(Me, EventArgs.Empty)
        OnClosed()
        Dispose()
    End Sub

    ''' <summary>
    ''' Called after Closed was raised (WebForm delivers its dialog result here).
    ''' </summary>
    Friend Overridable Sub OnClosed()
    End Sub

    ''' <summary>
    ''' Adds a CSS class to the panel body.
    ''' </summary>
    Public Sub AddBodyClass(rCssClass As String)
        CallMethod("addBodyClass", rCssClass)
    End Sub

    ''' <summary>
    ''' Removes a CSS class from the panel body.
    ''' </summary>
    Public Sub RemoveBodyClass(rCssClass As String)
        CallMethod("removeBodyClass", rCssClass)
    End Sub

    ''' <summary>
    ''' Called when the panel expands, before Expanded is raised; derived panels override it.
    ''' </summary>
    Protected Overridable Sub OnExpand()
    End Sub

    ''' <summary>
    ''' Reads Collapse / Expand (evtData ""), Close_Requested (evtData "", the close tool) and
    ''' Click (evtData "", only sent while clickEventEnabled).
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Collapse
                ChangeCollapsed(True)
            Case EventType.Expand
                ChangeCollapsed(False)
            Case EventType.Close_Requested
                Close()
            Case EventType.Click
                If mClickEventEnabled Then RaiseEvent Clicked(Me, New ClickEventArgs())
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
