Partial Class QueryControl_GroupUser
	Inherits QueryControl_Base

	Friend WithEvents TextEditor As Wasp.WebTextBox

	Private Sub InitializeComponent()

		TextEditor = New Wasp.WebTextBox(MyBase.BrowserWindow, Wasp.WebTextBox.TextboxType.SingleLine)
		TextEditor.ChangeEventEnabled = True

		MyBase.Width = Wasp.Width.Absolute(200)

		MyBase.Controls.Add(TextEditor)

	End Sub
End Class
