''' <summary>
''' A pop-up menu (client type ContextMenu): a control's context menu, a drop-down button's menu
''' or a menu item's submenu. Before it opens, the browser sends Before_Dropdown; handlers may
''' rebuild Items or cancel, and unless cancelled the reply opens it (call show [selectedId]).
''' </summary>
Public Class WebContextMenu : Inherits WebComponent

    Private ReadOnly mItems As WebMenuComponentList
    Private mDynamic As Boolean
    Private mScrollable As Boolean
    Private mMaxHeight As Height

    ''' <summary>
    ''' The menu is about to open on e.SelectedId; set e.Cancel to keep it closed.
    ''' </summary>
    Public Event Before_Dropdown(sender As Object, e As BeforeDropdownEventArgs)

    ''' <summary>
    ''' Creates an empty menu.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "ContextMenu")
        mItems = New WebMenuComponentList(Me)
    End Sub

    ''' <summary>
    ''' The entries in order.
    ''' </summary>
    Public ReadOnly Property Items As WebMenuComponentList
        Get
            Return mItems
        End Get
    End Property

    ''' <summary>
    ''' True: the entries are rebuilt by Before_Dropdown handlers on every opening.
    ''' </summary>
    Public Property Dynamic As Boolean
        Get
            Return mDynamic
        End Get
        Set(value As Boolean)
            mDynamic = value
            SetProperty("dynamic", value)
        End Set
    End Property

    ''' <summary>
    ''' True scrolls entries that do not fit (see MaxHeight).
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
    ''' Largest height of the open menu.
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
    ''' Reads Before_Dropdown (evtData: the key of the tree node / grid row or the id of the
    ''' diagram node the menu is opened on, "" when none), raises Before_Dropdown and, unless a
    ''' handler cancelled, replies call show [evtData].
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Before_Dropdown
                Dim lzArgs As New BeforeDropdownEventArgs(If(rData, ""))
                RaiseEvent Before_Dropdown(Me, lzArgs)
                If Not lzArgs.Cancel Then CallMethod("show", If(rData, ""))
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

    ''' <summary>
    ''' Disposes the entries (and their submenus), then removes the menu from the window.
    ''' </summary>
    Public Overrides Sub Dispose()
        For Each lzItem As WebMenuComponent In mItems.ToArray
            lzItem.Dispose()
        Next
        MyBase.Dispose()
    End Sub

End Class
