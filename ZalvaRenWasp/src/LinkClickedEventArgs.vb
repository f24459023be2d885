''' <summary>
''' Data of a Link_Click event: the link data of the anchor the user clicked.
''' </summary>
Public Class LinkClickedEventArgs : Inherits EventArgs

    Private ReadOnly mLink As String

    ''' <summary>
    ''' Creates the event data for the clicked link.
    ''' </summary>
    Public Sub New(rLink As String)
        mLink = rLink
    End Sub

    ''' <summary>
    ''' The link data of the clicked anchor.
    ''' </summary>
    Public ReadOnly Property Link As String
        Get
            Return mLink
        End Get
    End Property

End Class
