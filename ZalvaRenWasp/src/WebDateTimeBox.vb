''' <summary>
''' Input for a date and time. Value is Nothing when empty; it is exchanged with the browser
''' as "yyyy-MM-ddTHH:mm:ss" ("" = empty).
''' </summary>
Public Class WebDateTimeBox : Inherits WebDateControl

    ''' <summary>
    ''' The date and time changed (by the user or by setting Value).
    ''' </summary>
    Public Event DateTimeChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An empty box.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "DateTimeBox", "yyyy-MM-ddTHH:mm:ss")
    End Sub

    ''' <summary>
    ''' Raises DateTimeChanged.
    ''' </summary>
    Protected Overrides Sub OnValueChanged()
        RaiseEvent DateTimeChanged(Me, EventArgs.Empty)
    End Sub

End Class
