''' <summary>
''' Horizontal or vertical strip of controls; with Title (or Html) it is also a message bar.
''' </summary>
Public Class WebToolbar : Inherits WebContainer

    Private mTitle As String = ""

    ''' <summary>
    ''' A toolbar with layout rLayout.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rLayout As LayoutType = LayoutType.auto)
        MyBase.New(rBrowserWindow, "Toolbar", rLayout)
    End Sub

    ''' <summary>
    ''' HTML shown at the start of the toolbar (callers break lines with &lt;br&gt;).
    ''' </summary>
    Public Property Title As String
        Get
            Return mTitle
        End Get
        Set(value As String)
            mTitle = value
            SetProperty("title", value)
        End Set
    End Property

End Class
