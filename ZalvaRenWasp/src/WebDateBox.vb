''' <summary>
''' Input for a date (no time). Value is Nothing when empty; it is exchanged with the browser as
''' "yyyy-MM-dd" ("" = empty).
''' </summary>
Public Class WebDateBox : Inherits WebDateControl

    ''' <summary>
    ''' The date changed (by the user or by setting Value).
    ''' </summary>
    Public Event DateChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An empty box.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "Datebox", "yyyy-MM-dd")
    End Sub

    ''' <summary>
    ''' Raises DateChanged.
    ''' </summary>
    Protected Overrides Sub OnValueChanged()
        RaiseEvent DateChanged(Me, EventArgs.Empty)
    End Sub

End Class
