''' <summary>
''' Any control that holds other controls.
''' </summary>
Public Class WebContainerControl : Inherits WebControl

    ''' <summary>
    ''' Creates the container; rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
    End Sub

End Class
