Partial Class QueryControl_AlphaNum
    Inherits QueryControl_Base

    Friend WithEvents TextEditor As Wasp.WebTextBox
    Private Sub InitializeComponent()

        '
        'TextEditor
        '
        TextEditor = New Wasp.WebTextBox(MyBase.BrowserWindow, Wasp.WebTextBox.TextboxType.SingleLine)
        TextEditor.ChangeEventEnabled = True
        '
        'QueryControl_AlphaNum
        '
        MyBase.Width = Wasp.Width.Absolute(200)
        MyBase.Controls.Add(TextEditor)

    End Sub

End Class
