Imports Wasp = ZalvaRen.Wasp
Partial Public Class Form_RecentItems
	Inherits Wasp.WebForm

	Friend WithEvents TopToolbar As Wasp.WebToolbar
	Friend WithEvents ListLengthCombo As Wasp.WebComboBox
	Friend WithEvents TabbedCIDisplay As UserControl_CisTabbedByType
	Friend WithEvents ButtonsToolbar As Wasp.WebToolbar
	Friend WithEvents CloseButton As Wasp.WebButton

	Private Sub InitializeComponent()
		Me.ResizableEdges = Wasp.PanelEdge.All
		Me.Maximizable = True
		Me.IsClosable = True
		Me.Title = "Recent Items"
		Me.IconCls = "weltavel-icon-recentActions"


		Me.TopToolbar = New Wasp.WebToolbar(Me.BrowserWindow, Wasp.LayoutType.hbox)
		Me.TopToolbar.Dock = Wasp.DockArea.Top

		Me.ListLengthCombo = New Wasp.WebComboBox(Me.BrowserWindow, True)
		Me.ListLengthCombo.Width = Wasp.Width.Absolute(200)
		Me.ListLengthCombo.Label = "Number of items to list"

		Me.ListLengthCombo.AddItem(New Wasp.ComboBoxListItem("10", "10", Nothing))
		Me.ListLengthCombo.AddItem(New Wasp.ComboBoxListItem("25", "25", Nothing))
		Me.ListLengthCombo.AddItem(New Wasp.ComboBoxListItem("50", "50", Nothing))
		Me.ListLengthCombo.AddItem(New Wasp.ComboBoxListItem("100", "100", Nothing))

		Me.TopToolbar.Controls.Add(Me.ListLengthCombo)

		Me.Controls.Add(Me.TopToolbar)

		Me.TabbedCIDisplay = New UserControl_CisTabbedByType(Me.BrowserWindow)
		Me.TabbedCIDisplay.Flex = 1
		Me.Controls.Add(Me.TabbedCIDisplay)

		Me.ButtonsToolbar = New Wasp.WebToolbar(Me.BrowserWindow, Wasp.LayoutType.hbox)
		Me.ButtonsToolbar.Dock = Wasp.DockArea.Bottom
		Me.ButtonsToolbar.Pack = Wasp.LayoutPack.Center
		Me.CloseButton = New Wasp.WebButton(Me.BrowserWindow, Nothing)
		Me.CloseButton.Text = "Close"
		Me.CloseButton.UI = "button-cancel"
		Me.ButtonsToolbar.Controls.Add(Me.CloseButton)

		Me.Controls.Add(Me.ButtonsToolbar)

		Me.MinWidth = Wasp.Width.Absolute(400)
		Me.MinHeight = Wasp.Height.Absolute(300)

		Me.Width = Wasp.Width.Percentage(50)
		Me.Height = Wasp.Height.Percentage(50)
	End Sub

End Class
