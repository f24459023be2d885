''' <summary>
''' A menu entry with a check mark the user toggles (client type CheckedMenuItem).
''' </summary>
Public Class WebMenuCheckItem : Inherits WebMenuItem

    Private mChecked As Boolean

    ''' <summary>
    ''' The user toggled the check mark (not raised when Checked is set in code).
    ''' </summary>
    Public Event CheckChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Creates a checkable entry.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, rText As String, rChecked As Boolean, onClick As ClickEventHandler, rIconCls As String)
        MyBase.New(rBrowserWindow, "CheckedMenuItem", rText, False, onClick, "", rIconCls, "")
        If rChecked Then Checked = True
    End Sub

    ''' <summary>
    ''' Whether the check mark shows.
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
    ''' Reads Check / Uncheck (evtData "true" / "false") and raises CheckChanged; Click as a
    ''' WebMenuItem.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Check, EventType.Uncheck
                mChecked = (rEvent = EventType.Check)
                RaiseEvent CheckChanged(Me, EventArgs.Empty)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
