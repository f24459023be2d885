''' <summary>
''' Input for a date (no time). Value is Nothing when empty; it is exchanged with the browser as
''' "yyyy-MM-dd" ("" = empty).
''' </summary>
Public Class WebDateBox : Inherits WebFormControl

    Private mValue As Date?

    ''' <summary>
    ''' The date changed (by the user or by setting Value).
    ''' </summary>
    Public Event DateChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An empty box.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "Datebox")
    End Sub

    ''' <summary>
    ''' The date shown, Nothing when empty; setting a different value raises DateChanged.
    ''' </summary>
    Public Property Value As Date?
        Get
            Return mValue
        End Get
        Set(value As Date?)
            SetProperty("value", DateText.Format(value, "yyyy-MM-dd"))
            ChangeValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Stores a new value and raises DateChanged when it differs.
    ''' </summary>
    Private Sub ChangeValue(rValue As Date?)
        If Nullable.Equals(rValue, mValue) Then Exit Sub
        mValue = rValue
        RaiseEvent DateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads PropertyChange (evtData = the new value as "yyyy-MM-dd", "" = empty; raises
    ''' DateChanged);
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
