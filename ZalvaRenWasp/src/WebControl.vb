''' <summary>
''' A visual element of a browser window: everything that is placed in a Controls collection.
''' Its state is kept on the server (the getters return it); each setter queues a "set" of the
''' lowerCamel property name so the browser shows the change.
''' </summary>
Public Class WebControl : Inherits WebComponent

    Private mVisible As Boolean = True
    Private mEnabled As Boolean = True
    Private mWidth As Width
    Private mHeight As Height
    Private mMinWidth As Width
    Private mMaxWidth As Width
    Private mMinHeight As Height
    Private mMaxHeight As Height
    Private mMargins As Margin
    Private mPadding As Padding
    Private mFlex As Integer
    Private mDock As DockArea = DockArea.none
    Private mAlign As LayoutAlign = LayoutAlign.stretch
    Private mUI As String = ""
    Private mUserClass As String = ""
    Private mToolTipText As String = ""
    Private mBorder As Boolean
    Private mBackColour As Color = Color.Empty
    Private mScrollable As Boolean
    Private mLocation As Point
    Private mName As String = ""
    Private mStyle As String = ""
    Private mFocusEventsEnabled As Boolean

    ''' <summary>
    ''' Focus entered the control or one of its children (only while FocusEventsEnabled).
    ''' </summary>
    Public Event FocusEnter(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Focus left the control and all of its children (only while FocusEventsEnabled).
    ''' </summary>
    Public Event FocusLeave(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Creates the control in rBrowserWindow; rClientType is the ComponentType name the browser
    ''' builds ("Button", "Panel", ...).
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
    End Sub

    ''' <summary>
    ''' False hides the element (it keeps its place in the parent's Controls).
    ''' </summary>
    Public Property Visible As Boolean
        Get
            Return mVisible
        End Get
        Set(value As Boolean)
            mVisible = value
            SetProperty("visible", value)
        End Set
    End Property

    ''' <summary>
    ''' False greys the element out and stops user input.
    ''' </summary>
    Public Property Enabled As Boolean
        Get
            Return mEnabled
        End Get
        Set(value As Boolean)
            mEnabled = value
            SetProperty("enabled", value)
        End Set
    End Property

    ''' <summary>
    ''' CSS width. The getter always returns this control's own instance, so .Width.SetPercent(n)
    ''' changes the control; an assigned value is copied.
    ''' </summary>
    Public Property Width As Width
        Get
            If mWidth Is Nothing Then mWidth = New Width(Me, "width", "")
            Return mWidth
        End Get
        Set(value As Width)
            mWidth = New Width(Me, "width", If(value Is Nothing, "", value.ToString))
            SetProperty("width", mWidth)
        End Set
    End Property

    ''' <summary>
    ''' CSS height; as Width, the getter returns this control's own instance.
    ''' </summary>
    Public Property Height As Height
        Get
            If mHeight Is Nothing Then mHeight = New Height(Me, "height", "")
            Return mHeight
        End Get
        Set(value As Height)
            mHeight = New Height(Me, "height", If(value Is Nothing, "", value.ToString))
            SetProperty("height", mHeight)
        End Set
    End Property

    ''' <summary>
    ''' CSS min-width.
    ''' </summary>
    Public Property MinWidth As Width
        Get
            Return mMinWidth
        End Get
        Set(value As Width)
            mMinWidth = value
            SetProperty("minWidth", value)
        End Set
    End Property

    ''' <summary>
    ''' CSS max-width.
    ''' </summary>
    Public Property MaxWidth As Width
        Get
            Return mMaxWidth
        End Get
        Set(value As Width)
            mMaxWidth = value
            SetProperty("maxWidth", value)
        End Set
    End Property

    ''' <summary>
    ''' CSS min-height.
    ''' </summary>
    Public Property MinHeight As Height
        Get
            Return mMinHeight
        End Get
        Set(value As Height)
            mMinHeight = value
            SetProperty("minHeight", value)
        End Set
    End Property

    ''' <summary>
    ''' CSS max-height.
    ''' </summary>
    Public Property MaxHeight As Height
        Get
            Return mMaxHeight
        End Get
        Set(value As Height)
            mMaxHeight = value
            SetProperty("maxHeight", value)
        End Set
    End Property

    ''' <summary>
    ''' CSS margin around the element.
    ''' </summary>
    Public Property Margins As Margin
        Get
            Return mMargins
        End Get
        Set(value As Margin)
            mMargins = value
            SetProperty("margin", value)
        End Set
    End Property

    ''' <summary>
    ''' CSS padding inside the element.
    ''' </summary>
    Public Property Padding As Padding
        Get
            Return mPadding
        End Get
        Set(value As Padding)
            mPadding = value
            SetProperty("padding", value)
        End Set
    End Property

    ''' <summary>
    ''' Flex weight in a box layout (0 = natural size).
    ''' </summary>
    Public Overridable Property Flex As Integer
        Get
            Return mFlex
        End Get
        Set(value As Integer)
            mFlex = value
            SetProperty("flex", value)
        End Set
    End Property

    ''' <summary>
    ''' Docking edge inside the parent (toolbars: right docks to the far end).
    ''' </summary>
    Public Property Dock As DockArea
        Get
            Return mDock
        End Get
        Set(value As DockArea)
            mDock = value
            SetProperty("dock", value)
        End Set
    End Property

    ''' <summary>
    ''' Cross-axis alignment of this element in its parent's box layout.
    ''' </summary>
    Public Property Align As LayoutAlign
        Get
            Return mAlign
        End Get
        Set(value As LayoutAlign)
            mAlign = value
            SetProperty("align", value)
        End Set
    End Property

    ''' <summary>
    ''' Theme variant ("button-action", "toolbar-main", ...); the browser adds it as a CSS class.
    ''' </summary>
    Public Property UI As String
        Get
            Return mUI
        End Get
        Set(value As String)
            mUI = value
            SetProperty("ui", value)
        End Set
    End Property

    ''' <summary>
    ''' Extra CSS class(es) on the element, space separated.
    ''' </summary>
    Public Property UserClass As String
        Get
            Return mUserClass
        End Get
        Set(value As String)
            mUserClass = value
            SetProperty("userClass", value)
        End Set
    End Property

    ''' <summary>
    ''' Tooltip text (the element's title).
    ''' </summary>
    Public Property ToolTipText As String
        Get
            Return mToolTipText
        End Get
        Set(value As String)
            mToolTipText = value
            SetProperty("toolTipText", value)
        End Set
    End Property

    ''' <summary>
    ''' True draws a border round the element.
    ''' </summary>
    Public Property Border As Boolean
        Get
            Return mBorder
        End Get
        Set(value As Boolean)
            mBorder = value
            SetProperty("border", value)
        End Set
    End Property

    ''' <summary>
    ''' Background colour; sent as "#RRGGBB" ("" for Color.Empty).
    ''' </summary>
    Public Property BackColour As Color
        Get
            Return mBackColour
        End Get
        Set(value As Color)
            mBackColour = value
            If value.IsEmpty Then
                SetProperty("backColour", "")
            Else
                SetProperty("backColour", String.Format("#{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True shows scroll bars when the content overflows.
    ''' </summary>
    Public Property Scrollable As Boolean
        Get
            Return mScrollable
        End Get
        Set(value As Boolean)
            mScrollable = value
            SetProperty("scrollable", value)
        End Set
    End Property

    ''' <summary>
    ''' Position in pixels, sent as {"x":.., "y":..}; used by absolutely placed elements.
    ''' </summary>
    Public Property Location As Point
        Get
            Return mLocation
        End Get
        Set(value As Point)
            mLocation = value
            SetProperty("location", New Dictionary(Of String, Object) From {{"x", value.X}, {"y", value.Y}})
        End Set
    End Property

    ''' <summary>
    ''' Caller's name for the control (the element's name attribute).
    ''' </summary>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            mName = value
            SetProperty("name", value)
        End Set
    End Property

    ''' <summary>
    ''' True makes the browser report FocusEnter/FocusLeave for this element and its children.
    ''' </summary>
    Public Property FocusEventsEnabled As Boolean
        Get
            Return mFocusEventsEnabled
        End Get
        Set(value As Boolean)
            mFocusEventsEnabled = value
            SetProperty("focusEventsEnabled", value)
        End Set
    End Property

    ''' <summary>
    ''' Moves the browser's focus to this element.
    ''' </summary>
    Public Overridable Sub Focus()
        CallMethod("focus")
    End Sub

    ''' <summary>
    ''' Adds a CSS class to the element.
    ''' </summary>
    Public Sub AddClass(rCssClass As String)
        CallMethod("addClass", rCssClass)
    End Sub

    ''' <summary>
    ''' Removes a CSS class from the element.
    ''' </summary>
    Public Sub RemoveClass(rCssClass As String)
        CallMethod("removeClass", rCssClass)
    End Sub

    ''' <summary>
    ''' Sets the element's inline CSS (replaces the previous SetStyle text).
    ''' </summary>
    Public Sub SetStyle(rCss As String)
        mStyle = rCss
        SetProperty("style", rCss)
    End Sub

    ''' <summary>
    ''' Reads EventType.FocusEnter / FocusLeave (evtData ""), raises FocusEnter / FocusLeave.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.FocusEnter
                RaiseEvent FocusEnter(Me, EventArgs.Empty)
            Case EventType.FocusLeave
                RaiseEvent FocusLeave(Me, EventArgs.Empty)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

    ''' <summary>
    ''' Takes the control out of its parent's (or the window's) Controls without a detach command,
    ''' then removes it from the window.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim lzCollection As WebControlCollection = WebControlCollection.CollectionOf(Me)
        If lzCollection IsNot Nothing Then lzCollection.Forget(Me)
        MyBase.Dispose()
    End Sub

End Class
