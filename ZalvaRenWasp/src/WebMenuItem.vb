''' <summary>
''' A menu entry (client type MenuItem): clicking it raises Click; with a SubMenu it opens that
''' menu instead.
''' </summary>
Public Class WebMenuItem : Inherits WebMenuComponent

    Private mText As String = ""
    Private mEnabled As Boolean = True
    Private mIconCls As String = ""
    Private mMaskMessage As String = ""
    Private mBold As Boolean
    Private mToolTipText As String = ""
    Private mSubMenu As WebContextMenu

    ''' <summary>
    ''' The user clicked the entry (or PerformClick was called).
    ''' </summary>
    Public Event Click(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Creates a menu entry.
    ''' </summary>
    ''' <param name="rText">Caption.</param>
    ''' <param name="rHasSubMenu">True gives the entry a new empty SubMenu.</param>
    ''' <param name="onClick">Handler added to Click; Nothing for none.</param>
    ''' <param name="rMaskMessage">Busy-mask text the browser shows after a click until the reply; "" = none.</param>
    ''' <param name="rIconCls">CSS class(es) of the icon.</param>
    ''' <param name="rIconUrl">URL of an icon image.</param>
    Public Sub New(rBrowserWindow As WebBrowserWindow, rText As String, Optional rHasSubMenu As Boolean = False, Optional onClick As ClickEventHandler = Nothing, Optional rMaskMessage As String = "", Optional rIconCls As String = "", Optional rIconUrl As String = "")
        Me.New(rBrowserWindow, "MenuItem", rText, rHasSubMenu, onClick, rMaskMessage, rIconCls, rIconUrl)
    End Sub

    ''' <summary>
    ''' Creates a menu entry of client type rClientType (WebMenuCheckItem).
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String, rText As String, rHasSubMenu As Boolean, onClick As ClickEventHandler, rMaskMessage As String, rIconCls As String, rIconUrl As String)
        MyBase.New(rBrowserWindow, rClientType)
        Text = rText
        If Not String.IsNullOrEmpty(rMaskMessage) Then MaskMessage = rMaskMessage
        If Not String.IsNullOrEmpty(rIconCls) Then IconCls = rIconCls
        If Not String.IsNullOrEmpty(rIconUrl) Then SetProperty("iconUrl", rIconUrl)
        If rHasSubMenu Then SubMenu = New WebContextMenu(rBrowserWindow)
        If onClick IsNot Nothing Then AddHandler Click, onClick
    End Sub

    ''' <summary>
    ''' Caption.
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            mText = If(value, "")
            SetProperty("text", mText)
        End Set
    End Property

    ''' <summary>
    ''' False greys the entry out.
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
    ''' CSS class(es) of the icon.
    ''' </summary>
    Public Property IconCls As String
        Get
            Return mIconCls
        End Get
        Set(value As String)
            mIconCls = If(value, "")
            SetProperty("iconCls", mIconCls)
        End Set
    End Property

    ''' <summary>
    ''' Busy-mask text the browser shows after a click until the reply; "" = none.
    ''' </summary>
    Public Property MaskMessage As String
        Get
            Return mMaskMessage
        End Get
        Set(value As String)
            mMaskMessage = If(value, "")
            SetProperty("maskMessage", mMaskMessage)
        End Set
    End Property

    ''' <summary>
    ''' True shows the caption in bold (the default entry).
    ''' </summary>
    Public Property Bold As Boolean
        Get
            Return mBold
        End Get
        Set(value As Boolean)
            mBold = value
            SetProperty("bold", value)
        End Set
    End Property

    ''' <summary>
    ''' Tool tip of the entry.
    ''' </summary>
    Public Property ToolTipText As String
        Get
            Return mToolTipText
        End Get
        Set(value As String)
            mToolTipText = If(value, "")
            SetProperty("toolTipText", mToolTipText)
        End Set
    End Property

    ''' <summary>
    ''' The menu the entry opens (Nothing = a plain entry); its Parent is this entry.
    ''' </summary>
    Public Property SubMenu As WebContextMenu
        Get
            Return mSubMenu
        End Get
        Set(value As WebContextMenu)
            If mSubMenu IsNot Nothing AndAlso mSubMenu IsNot value AndAlso mSubMenu.Parent Is Me Then mSubMenu.SetParent(Nothing)
            mSubMenu = value
            If value IsNot Nothing Then value.SetParent(Me)
            SetProperty("subMenu", value)
        End Set
    End Property

    ''' <summary>
    ''' Raises Click as if the user had clicked the entry.
    ''' </summary>
    Public Sub PerformClick()
        RaiseEvent Click(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The outermost menu of this entry: its menu, or (for an entry of a submenu) the menu of the
    ''' entry that owns the submenu, and so on up; Nothing when the entry is in no menu.
    ''' </summary>
    Public Function FindTopLevelContextMenu() As WebContextMenu
        Dim lzMenu As WebContextMenu = TryCast(Parent, WebContextMenu)
        Do While lzMenu IsNot Nothing AndAlso TypeOf lzMenu.Parent Is WebMenuItem AndAlso TypeOf lzMenu.Parent.Parent Is WebContextMenu
            lzMenu = DirectCast(lzMenu.Parent.Parent, WebContextMenu)
        Loop
        Return lzMenu
    End Function

    ''' <summary>
    ''' Reads Click (evtData "") and raises Click.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Click
                RaiseEvent Click(Me, EventArgs.Empty)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

    ''' <summary>
    ''' Disposes the submenu, then the entry.
    ''' </summary>
    Public Overrides Sub Dispose()
        If mSubMenu IsNot Nothing Then mSubMenu.Dispose()
        MyBase.Dispose()
    End Sub

End Class
