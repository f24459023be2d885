Partial Public Class QueryControl_Date
	Inherits QueryControl_Base

	Friend WithEvents DateEditor As Wasp.WebDateBox

	Private Sub InitializeComponent()

		DateEditor = New Wasp.WebDateBox(MyBase.BrowserWindow)

		MyBase.Width = Wasp.Width.Absolute(180)

		MyBase.Controls.Add(DateEditor)

	End Sub

End Class
