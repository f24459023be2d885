Partial Class TabPanel_Grid
    Inherits DesktopTabPanel

    Friend WithEvents Grid As UserControl_Grid


    Private Sub InitializeComponent()
        IconCls = "x-fa fa-th"

        Grid = New UserControl_Grid(BrowserWindow)
        Grid.Flex = 1
        Controls.Add(Grid)

        Grid.Toolbar.UI = "toolbar-tabpanels"
        Grid.ShowColumnsButton.UI = "toolbar-tabpanels-button"
        Grid.PinColumnsButton.UI = "toolbar-tabpanels-button"
        Grid.ResizeColsButton.UI = "toolbar-tabpanels-button"
        Grid.ExportXlsButton.UI = "toolbar-tabpanels-button"
        Grid.ExportCsvButton.UI = "toolbar-tabpanels-button"

    End Sub
End Class
