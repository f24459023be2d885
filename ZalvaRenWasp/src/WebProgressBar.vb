''' <summary>
''' Progress bar; the browser answers each SetProgress with Progress_Set once it shows the value.
''' </summary>
Public Class WebProgressBar : Inherits WebControl

    Private mText As String = ""
    Private mValue As Single

    ''' <summary>
    ''' The browser shows the value of the last SetProgress (callers drive the next step here).
    ''' </summary>
    Public Event ProgressSet(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An empty bar.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "ProgressBar")
    End Sub

    ''' <summary>
    ''' Text shown on the bar.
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
    ''' Shows progress rValue (fraction 0..1); the browser replies with Progress_Set.
    ''' </summary>
    Public Sub SetProgress(rValue As Single)
        mValue = rValue
        CallMethod("setProgress", rValue)
    End Sub

    ''' <summary>
    ''' Reads Progress_Set (evtData ""); raises ProgressSet.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Progress_Set
                RaiseEvent ProgressSet(Me, EventArgs.Empty)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
