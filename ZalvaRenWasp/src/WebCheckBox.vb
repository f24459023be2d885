''' <summary>
''' A check box with a caption.
''' </summary>
Public Class WebCheckBox : Inherits WebFormControl

    Private mChecked As Boolean
    Private mText As String = ""

    ''' <summary>
    ''' The user changed the tick (not raised when Checked is set in code).
    ''' </summary>
    Public Event CheckChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An unticked box.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "CheckBox")
    End Sub

    ''' <summary>
    ''' True when ticked; setting it in code raises no CheckChanged (handlers that set it back
    ''' would loop).
    ''' </summary>
    Public Property Checked As Boolean
        Get
            Return mChecked
        End Get
        Set(value As Boolean)
            mChecked = value
            SetProperty("checked", value)
        End Set
    End Property

    ''' <summary>
    ''' Stores the tick and raises CheckChanged when it differs.
    ''' </summary>
    Private Sub ChangeChecked(rChecked As Boolean)
        If rChecked = mChecked Then Exit Sub
        mChecked = rChecked
        RaiseEvent CheckChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Caption next to the box.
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

    ''' <summary>
    ''' Reads Check / Uncheck (evtData "true" / "false"); raises CheckChanged.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Check, EventType.Uncheck
                ChangeChecked(rEvent = EventType.Check AndAlso Not String.Equals(rData, "false", StringComparison.OrdinalIgnoreCase))
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
