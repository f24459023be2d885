Partial Public Class TabPanel_DisplayLink
	Inherits DesktopTabPanel

	Friend WithEvents LinkPanel As UserControl_DisplayLink

	Private Sub InitializeComponent()

		IconCls = "weltavel-icon-link"

		LinkPanel = New UserControl_DisplayLink(BrowserWindow)

		LinkPanel.Height = Wasp.Height.Percentage(100)
		LinkPanel.Width = Wasp.Width.Percentage(100)

		LinkPanel.Toolbar.UI = "toolbar-tabpanels"
		LinkPanel.SaveButton.UI = "toolbar-tabpanels-button"
		LinkPanel.CancelButton.UI = "toolbar-tabpanels-button"
		LinkPanel.ActionsButton.UI = "toolbar-tabpanels-button"

		Controls.Add(LinkPanel)

	End Sub

End Class
