''' <summary>
''' Data of a Before_Dropdown event of a context menu: handlers set Cancel to keep it closed.
''' </summary>
Public Class BeforeDropdownEventArgs : Inherits EventArgs

    Private ReadOnly mSelectedId As String

    ''' <summary>
    ''' Creates the event data for the menu opened on rSelectedId ("" when on no item).
    ''' </summary>
    Public Sub New(rSelectedId As String)
        mSelectedId = rSelectedId
    End Sub

    ''' <summary>
    ''' True = do not open the menu.
    ''' </summary>
    Public Property Cancel As Boolean

    ''' <summary>
    ''' Key of the item (e.g. tree node) the menu was opened on.
    ''' </summary>
    Public ReadOnly Property SelectedId As String
        Get
            Return mSelectedId
        End Get
    End Property

End Class
