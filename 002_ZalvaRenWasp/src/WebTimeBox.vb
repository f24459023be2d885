''' <summary>
''' Input for a time of day (on 1970-01-01). Value is Nothing when empty; it is exchanged with
''' the browser as "HH:mm:ss" ("" = empty).
''' </summary>
Public Class WebTimeBox : Inherits WebFormControl

    Private mValue As Date?

    ''' <summary>
    ''' The time changed (by the user or by setting Value).
    ''' </summary>
    Public Event TimeChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An empty box.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "Timebox")
    End Sub

    ''' <summary>
    ''' The time shown, Nothing when empty; setting a different value raises TimeChanged.
    ''' </summary>
    Public Property Value As Date?
        Get
            Return mValue
        End Get
        Set(value As Date?)
            SetProperty("value", DateText.Format(value, "HH:mm:ss"))
            ChangeValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Stores a new value and raises TimeChanged when it differs.
    ''' </summary>
    Private Sub ChangeValue(rValue As Date?)
        If Nullable.Equals(rValue, mValue) Then Exit Sub
        mValue = rValue
        RaiseEvent TimeChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads PropertyChange (evtData = the new value as "HH:mm:ss", "" = empty; raises
    ''' TimeChanged);
    ''' Enter / Leave (evtData ignored) go to WebFormControl.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.PropertyChange
                ChangeValue(DateText.Parse(rData))
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
