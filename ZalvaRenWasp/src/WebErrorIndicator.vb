''' <summary>
''' Field error marker: shown with ErrorMessage as its tooltip while ErrorMessage is not "".
''' </summary>
Public Class WebErrorIndicator : Inherits WebControl

    Private mErrorMessage As String = ""

    ''' <summary>
    ''' A marker with no error.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "ErrorIndicator")
    End Sub

    ''' <summary>
    ''' The error text ("" = no error).
    ''' </summary>
    Public Property ErrorMessage As String
        Get
            Return mErrorMessage
        End Get
        Set(value As String)
            mErrorMessage = value
            SetProperty("errorMessage", value)
        End Set
    End Property

End Class
