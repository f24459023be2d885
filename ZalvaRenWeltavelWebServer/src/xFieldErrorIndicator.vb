''' <summary>
''' Shows a 20-pixel side error icon whose tooltip lists one or more messages, each as a list item.
''' Passing a single empty message clears it through UnsetActiveError, which empties the HTML. The
''' list markup sits inside an attribute, so its quotes are written as entities.
''' </summary>
Public Class xFieldErrorIndicator
    Inherits Wasp.WebHtmlArea

    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow, False)

        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Width = Wasp.Width.Absolute(20)
        Height = Wasp.Height.Absolute(20)
        Margins = New Wasp.Margin(0, 5, 0, 0)
        UserClass = "x-form-error-wrap x-form-error-wrap-default x-form-error-wrap-side"
    End Sub

    Public Overloads Sub SetActiveError(rError As String)
        If rError = "" Then
            UnsetActiveError()
        Else
            SetActiveError({rError})
        End If
    End Sub

    Public Overloads Sub SetActiveError(rErrors As String())
        Dim html As String = ""
        For Each s As String In rErrors
            html &= "<li>" & s & "</li>"
        Next
        Me.Html = $"<div role=""presentation"" data-ref=""errorEl"" Class=""x-form-error-msg x-form-invalid-icon x-form-invalid-icon-default"" data-errorqtip=""<ul Class=&quot;x-list-plain&quot;>{html}</ul>""></div>"
    End Sub

    Public Sub UnsetActiveError()
        Me.Html = ""
    End Sub

End Class
