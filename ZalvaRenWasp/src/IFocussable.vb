''' <summary>
''' Declares only two events, Enter and Leave, each using the sender and EventArgs signature.
''' </summary>
Public Interface IFocussable
    Event Enter(sender As Object, e As EventArgs)
    Event Leave(sender As Object, e As EventArgs)
End Interface
