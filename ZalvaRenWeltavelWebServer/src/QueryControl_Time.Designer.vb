Partial Public Class QueryControl_Time
	Inherits QueryControl_Base

	Friend WithEvents TimeEditor As Wasp.WebTimeBox

	Private Sub InitializeComponent()

		TimeEditor = New Wasp.WebTimeBox(MyBase.BrowserWindow)

		MyBase.Controls.Add(TimeEditor)

	End Sub

End Class
