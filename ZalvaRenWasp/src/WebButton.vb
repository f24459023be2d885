''' <summary>
''' Push button; given a WebContextMenu it is a drop-down button whose click opens the menu.
''' </summary>
Public Class WebButton : Inherits WebControl

    Private mText As String = ""
    Private mIconCls As String = ""
    Private mIconUrl As String = ""
    Private mMaskMessage As String = ""
    Private mDropDownMenu As WebContextMenu

    ''' <summary>
    ''' The user clicked the button (a drop-down button opens its menu instead).
    ''' </summary>
    Public Event Clicked(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The drop-down menu is about to open; handlers may rebuild DropDownMenu.Items or set
    ''' e.Cancel = True to keep it closed.
    ''' </summary>
    Public Event Before_Dropdown(sender As Object, e As BeforeDropdownEventArgs)

    ''' <summary>
    ''' A plain button (rDropDownMenu Nothing) or a drop-down button showing rDropDownMenu.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rDropDownMenu As WebContextMenu = Nothing)
        Me.New(rBrowserWindow, "Button", rDropDownMenu)
    End Sub

    ''' <summary>
    ''' For derived buttons: rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String, rDropDownMenu As WebContextMenu)
        MyBase.New(rBrowserWindow, rClientType)
        mDropDownMenu = rDropDownMenu
        If rDropDownMenu IsNot Nothing Then SetProperty("menu", rDropDownMenu.Id)
    End Sub

    ''' <summary>
    ''' Caption of the button.
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            mText = value
            SetProperty("text", value)
        End Set
    End Property

    ''' <summary>
    ''' Icon CSS class shown before the text.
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
    ''' URL of an icon image shown before the text.
    ''' </summary>
    Public Property IconUrl As String
        Get
            Return mIconUrl
        End Get
        Set(value As String)
            mIconUrl = value
            SetProperty("iconUrl", value)
        End Set
    End Property

    ''' <summary>
    ''' Text of the busy mask the browser shows while a click is processed ("" = no mask).
    ''' </summary>
    Public Property MaskMessage As String
        Get
            Return mMaskMessage
        End Get
        Set(value As String)
            mMaskMessage = value
            SetProperty("maskMessage", value)
        End Set
    End Property

    ''' <summary>
    ''' The menu given to the constructor (Nothing for a plain button).
    ''' </summary>
    Public ReadOnly Property DropDownMenu As WebContextMenu
        Get
            Return mDropDownMenu
        End Get
    End Property

    ''' <summary>
    ''' Raises Clicked as if the user had clicked (Enter in a box whose EnterButton this is).
    ''' </summary>
    Friend Sub PerformClick()
        RaiseEvent Clicked(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads Click (evtData "") and raises Clicked; reads Before_Dropdown (evtData "", the menu
    ''' part was clicked), raises Before_Dropdown and, unless cancelled, passes it to the
    ''' DropDownMenu, which raises its own Before_Dropdown and replies call show [""] on the menu.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Click
                RaiseEvent Clicked(Me, EventArgs.Empty)
            Case EventType.Before_Dropdown
                Dim lzArgs As New BeforeDropdownEventArgs("")
                RaiseEvent Before_Dropdown(Me, lzArgs)
                If Not lzArgs.Cancel AndAlso mDropDownMenu IsNot Nothing Then mDropDownMenu.HandleEvent(EventType.Before_Dropdown, "")
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

    ''' <summary>
    ''' Removes the button and its drop-down menu from the window.
    ''' </summary>
    Public Overrides Sub Dispose()
        If mDropDownMenu IsNot Nothing Then mDropDownMenu.Dispose()
        MyBase.Dispose()
    End Sub

End Class
