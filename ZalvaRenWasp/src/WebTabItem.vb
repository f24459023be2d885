''' <summary>
''' One tab of a WebTabStrip; UserData carries the caller's data for the tab.
''' </summary>
Public Class WebTabItem : Inherits WebControl

    Private mText As String = ""

    ''' <summary>
    ''' An empty tab.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "TabItem")
    End Sub

    ''' <summary>
    ''' Caption of the tab.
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

End Class
