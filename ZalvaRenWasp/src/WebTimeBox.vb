''' <summary>
''' Input for a time of day (on 1970-01-01). Value is Nothing when empty; it is exchanged with
''' the browser as "HH:mm:ss" ("" = empty).
''' </summary>
Public Class WebTimeBox : Inherits WebDateControl

    ''' <summary>
    ''' The time changed (by the user or by setting Value).
    ''' </summary>
    Public Event TimeChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An empty box.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "Timebox", "HH:mm:ss")
    End Sub

    ''' <summary>
    ''' Raises TimeChanged.
    ''' </summary>
    Protected Overrides Sub OnValueChanged()
        RaiseEvent TimeChanged(Me, EventArgs.Empty)
    End Sub

End Class
