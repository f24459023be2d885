''' <summary>
''' An entry of a WebContextMenu's Items: a menu item or a separator.
''' </summary>
Public Class WebMenuComponent : Inherits WebComponent

    Private mVisible As Boolean = True

    ''' <summary>
    ''' Creates the entry; rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
    End Sub

    ''' <summary>
    ''' False hides the entry (it keeps its place in Items).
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
    ''' Takes the entry out of its menu's Items without a detach command, then removes it from
    ''' the window.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim lzMenu As WebContextMenu = TryCast(Parent, WebContextMenu)
        If lzMenu IsNot Nothing Then lzMenu.Items.Forget(Me)
        MyBase.Dispose()
    End Sub

End Class
