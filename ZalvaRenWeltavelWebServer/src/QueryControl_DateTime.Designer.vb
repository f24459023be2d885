Partial Public Class QueryControl_DateTime
	Inherits QueryControl_Base

	Friend WithEvents DateTimeEditor As Wasp.WebDateTimeBox

	Private Sub InitializeComponent()

		DateTimeEditor = New Wasp.WebDateTimeBox(MyBase.BrowserWindow)

		MyBase.Controls.Add(DateTimeEditor)

	End Sub

End Class
