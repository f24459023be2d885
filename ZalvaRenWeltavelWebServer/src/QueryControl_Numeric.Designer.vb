Partial Public Class QueryControl_Numeric
	Inherits QueryControl_Base

	Friend WithEvents TextEditor As Wasp.WebTextBox

	Private Sub InitializeComponent()

		TextEditor = New Wasp.WebTextBox(MyBase.BrowserWindow, Wasp.WebTextBox.TextboxType.SingleLine)

		MyBase.Controls.Add(TextEditor)

	End Sub

End Class
