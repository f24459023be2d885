''' <summary>
''' A keyed check box, usually one of a WebCheckBoxSet's Controls (a change is then also reported
''' by the set's ItemCheckChanged).
''' </summary>
Public Class WebCheckBoxItem : Inherits WebFormControl

    Private mChecked As Boolean
    Private mKey As String

    ''' <summary>
    ''' The tick changed (by the user or by setting Checked).
    ''' </summary>
    Public Event CheckChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An unticked box in group rGroupName with key rKey and caption rText.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, rGroupName As String, rKey As String, rText As String)
        MyBase.New(rBrowserWindow, "CheckBox")
        mKey = rKey
        SetProperty("group", rGroupName)
        SetProperty("key", rKey)
        SetProperty("text", rText)
    End Sub

    ''' <summary>
    ''' True when ticked; setting a different value raises CheckChanged.
    ''' </summary>
    Public Property Checked As Boolean
        Get
            Return mChecked
        End Get
        Set(value As Boolean)
            SetProperty("checked", value)
            ChangeChecked(value)
        End Set
    End Property

    ''' <summary>
    ''' The item's key.
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return mKey
        End Get
    End Property

    ''' <summary>
    ''' Stores the tick; when it differs raises CheckChanged and the parent set's ItemCheckChanged.
    ''' </summary>
    Private Sub ChangeChecked(rChecked As Boolean)
        If rChecked = mChecked Then Exit Sub
        mChecked = rChecked
        RaiseEvent CheckChanged(Me, EventArgs.Empty)
        If TypeOf Parent Is WebCheckBoxSet Then DirectCast(Parent, WebCheckBoxSet).OnItemCheckChanged(Me)
    End Sub

    ''' <summary>
    ''' Reads Check / Uncheck (evtData "true" / "false"); raises CheckChanged (and the set's
    ''' ItemCheckChanged).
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
