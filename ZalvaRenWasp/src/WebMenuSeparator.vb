''' <summary>
''' A dividing line between menu entries (client type MenuSeparator).
''' </summary>
Public Class WebMenuSeparator : Inherits WebMenuComponent

    ''' <summary>
    ''' Creates the separator.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "MenuSeparator")
    End Sub

End Class
