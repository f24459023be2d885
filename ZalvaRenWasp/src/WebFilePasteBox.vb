''' <summary>
''' A box onto which the user drops or pastes files (client type FilePasteBox); they raise
''' FilesSelected.
''' </summary>
Public Class WebFilePasteBox : Inherits WebFileUploadControl

    Private mAllowBrowserContextMenu As Boolean

    ''' <summary>
    ''' Creates the box.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "FilePasteBox")
    End Sub

    ''' <summary>
    ''' True leaves the browser's own context menu (with its Paste entry) on the box.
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

End Class
