''' <summary>
''' Layout container: its Controls are laid out by the browser with the LayoutType given at
''' construction (vbox/hbox = CSS flex column/row).
''' </summary>
Public Class WebContainer : Inherits WebContainerPanelControl

    Private mControls As WebControlCollection
    Private mLayout As LayoutType
    Private mPack As LayoutPack = LayoutPack.start
    Private mHtml As String = ""
    Private mDisposing As Boolean

    ''' <summary>
    ''' A plain container with layout rLayout.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rLayout As LayoutType = LayoutType.auto)
        Me.New(rBrowserWindow, "Container", rLayout)
    End Sub

    ''' <summary>
    ''' For derived containers: rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String, rLayout As LayoutType)
        MyBase.New(rBrowserWindow, rClientType)
        mControls = New WebControlCollection(Me)
        mLayout = rLayout
        SetProperty("layout", rLayout)
    End Sub

    ''' <summary>
    ''' The children, in layout order (0-based).
    ''' </summary>
    Public ReadOnly Property Controls As WebControlCollection
        Get
            Return mControls
        End Get
    End Property

    ''' <summary>
    ''' Packing of the children along the main axis of a box layout.
    ''' </summary>
    Public Property Pack As LayoutPack
        Get
            Return mPack
        End Get
        Set(value As LayoutPack)
            mPack = value
            SetProperty("pack", value)
        End Set
    End Property

    ''' <summary>
    ''' Raw HTML shown in the container's body (before any child controls).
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
    ''' True while Dispose is removing the children (no per-child reactions then).
    ''' </summary>
    Friend ReadOnly Property IsDisposing As Boolean
        Get
            Return mDisposing
        End Get
    End Property

    ''' <summary>
    ''' Called by Controls after rControl was added.
    ''' </summary>
    Friend Overridable Sub OnControlAdded(rControl As WebControl)
    End Sub

    ''' <summary>
    ''' Called by Controls after rControl, which was at rIndex, was taken out.
    ''' </summary>
    Friend Overridable Sub OnControlRemoved(rControl As WebControl, rIndex As Integer)
    End Sub

    ''' <summary>
    ''' Disposes the children first, then the container itself.
    ''' </summary>
    Public Overrides Sub Dispose()
        mDisposing = True
        For Each lzControl As WebControl In mControls.ToArray
            lzControl.Dispose()
        Next
        MyBase.Dispose()
    End Sub

End Class
