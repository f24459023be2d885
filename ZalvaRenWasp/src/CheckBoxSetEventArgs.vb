''' <summary>
''' Data of a check box set event: the item that was checked or unchecked.
''' </summary>
Public Class CheckBoxSetEventArgs : Inherits EventArgs

    Private ReadOnly mItem As WebCheckBoxItem

    ''' <summary>
    ''' Creates the event data for the changed item.
    ''' </summary>
    Public Sub New(rItem As WebCheckBoxItem)
        mItem = rItem
    End Sub

    ''' <summary>
    ''' The changed check box item.
    ''' </summary>
    Public ReadOnly Property Item As WebCheckBoxItem
        Get
            Return mItem
        End Get
    End Property

End Class
