''' <summary>
''' Data of a Click event on a panel; it carries nothing beyond the event itself.
''' </summary>
Public Class ClickEventArgs : Inherits EventArgs

    ''' <summary>
    ''' Creates the event data.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
