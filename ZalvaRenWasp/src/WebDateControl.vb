''' <summary>
''' Common base of WebDateBox, WebTimeBox and WebDateTimeBox: a Date? Value (Nothing when empty)
''' exchanged with the browser as text in the box's format ("" = empty). A change raises the
''' box's own changed event.
''' </summary>
Public MustInherit Class WebDateControl : Inherits WebFormControl

    Private ReadOnly mFormat As String
    Private mValue As Date?

    ''' <summary>
    ''' An empty box; rClientType is the ComponentType name the browser builds, rFormat the
    ''' format of the value sent to it ("yyyy-MM-dd", "HH:mm:ss", ...).
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String, rFormat As String)
        MyBase.New(rBrowserWindow, rClientType)
        mFormat = rFormat
    End Sub

    ''' <summary>
    ''' The value shown, Nothing when empty; setting a different value raises the box's changed
    ''' event.
    ''' </summary>
    Public Property Value As Date?
        Get
            Return mValue
        End Get
        Set(value As Date?)
            SetProperty("value", DateText.Format(value, mFormat))
            ChangeValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Stores a new value and raises the changed event when it differs.
    ''' </summary>
    Private Sub ChangeValue(rValue As Date?)
        If Nullable.Equals(rValue, mValue) Then Exit Sub
        mValue = rValue
        OnValueChanged()
    End Sub

    ''' <summary>
    ''' Raises the box's changed event (DateChanged, TimeChanged, DateTimeChanged).
    ''' </summary>
    Protected MustOverride Sub OnValueChanged()

    ''' <summary>
    ''' Reads PropertyChange (evtData = the new value in the box's format, "" = empty; raises the
    ''' changed event);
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
