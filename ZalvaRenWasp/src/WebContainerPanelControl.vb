''' <summary>
''' A container that can be a page of a WebTabPanel (WebPanel derives from it).
''' </summary>
Public Class WebContainerPanelControl : Inherits WebContainerControl

    ''' <summary>
    ''' Creates the container; rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
    End Sub

End Class
