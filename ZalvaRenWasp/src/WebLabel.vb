''' <summary>
''' A piece of HTML text.
''' </summary>
Public Class WebLabel : Inherits WebControl

    Private mHtml As String = ""

    ''' <summary>
    ''' An empty label. rOption is accepted for the callers (all pass False) and has no effect.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rOption As Boolean = False)
        MyBase.New(rBrowserWindow, "Label")
    End Sub

    ''' <summary>
    ''' HTML content of the label.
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

End Class
