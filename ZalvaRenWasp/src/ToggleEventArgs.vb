''' <summary>
''' A Custom EventArgs Class to Denote a Toggle Control Event
''' </summary>
Public Class ToggleEventArgs : Inherits EventArgs
    ''' <summary>
    ''' Set once at construction; no setter exists, so handlers cannot change the toggle state.
    ''' </summary>
    Private mToggled As Boolean
    ''' <summary>
    ''' Initializes a New Instance of the ToggleEventArgs Class
    ''' </summary>
    Public Sub New(rToggled As Boolean)
        'Associate the Toggle State with the New ToggleEventArgs Class
        mToggled = rToggled
    End Sub

    ''' <summary>
    ''' Denotes whether the Toggle is On
    ''' </summary>
    Public ReadOnly Property IsToggled As Boolean
        Get
            IsToggled = mToggled
        End Get
    End Property
End Class
