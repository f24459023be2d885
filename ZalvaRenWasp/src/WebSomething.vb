''' <summary>
''' Common WebControl-level base of WebGrid and WebRadioButtonItem (callers cast either to it).
''' </summary>
Public Class WebSomething : Inherits WebControl

    ''' <summary>
    ''' Creates the control; rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
    End Sub

End Class
