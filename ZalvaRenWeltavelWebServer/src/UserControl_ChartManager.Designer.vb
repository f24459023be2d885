Imports ZalvaRen.Wasp

Partial Class UserControl_ChartManager
    Inherits WebPanel

    Friend WithEvents Chart As WebChart
    Friend WithEvents lblDataFormat As WebLabel
    Friend WithEvents cmdSwap As WebButton
    Friend WithEvents cboDataFormat As WebComboBox
    Friend WithEvents ChartTools As WebToolbar
    Friend WithEvents RefreshButton As WebButton
    Friend WithEvents PrintButton As WebButton
    Friend WithEvents cboGroupByField1 As WebComboBox
    Friend WithEvents cboGroupByField2 As WebComboBox
    Friend WithEvents cboChartType As WebComboBox
    Friend WithEvents pnlChartOptions As WebPanel
    Friend WithEvents lblGroupOn As WebLabel
    Friend WithEvents lblChartType As WebLabel
    Friend WithEvents lblMessage As WebLabel
    Friend WithEvents lblDatePeriod As WebLabel
    Friend WithEvents cboDatePeriod As WebComboBox
    Friend WithEvents Footer As WebLabel

    Private Sub InitializeComponent()
        '
        'pnlChartOptions
        '
        pnlChartOptions = New WebPanel(Me.BrowserWindow, LayoutType.hbox)
        pnlChartOptions.UI = "panel-red"
        pnlChartOptions.Title = "Options"
        pnlChartOptions.IsCollapsible = CollapsibleDirection.top
        pnlChartOptions.Dock = DockArea.Top
        pnlChartOptions.IsCollapsed = False
        '
        'ChartTools 
        '
        ChartTools = New WebToolbar(Me.BrowserWindow, LayoutType.vbox)
        ChartTools.UI = "toolbar-grey"
        '
        'RefreshButton
        '
        RefreshButton = New WebButton(Me.BrowserWindow, Nothing)
        RefreshButton.Text = "Refresh"
        ChartTools.Controls.Add(RefreshButton)
        '
        'PrintButton 
        '
        PrintButton = New WebButton(Me.BrowserWindow, Nothing)
        PrintButton.ToolTipText = "Print"
        PrintButton.UI = "toolbar-grey-button"
        PrintButton.IconCls = "weltavel-icon-actionPrint"
        ChartTools.Controls.Add(PrintButton)
        PrintButton.Visible = False
        pnlChartOptions.Controls.Add(ChartTools)
        '
        'lblDataFormat
        '
        lblDataFormat = New WebLabel(Me.BrowserWindow, False)
        lblDataFormat.Html = "Source Data Format"
        lblDataFormat.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(lblDataFormat)
        '
        'cboDataFormat
        '
        cboDataFormat = New WebComboBox(Me.BrowserWindow, True)
        cboDataFormat.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(cboDataFormat)
        '
        'lblChartType 
        '
        lblChartType = New WebLabel(Me.BrowserWindow, False)
        lblChartType.Html = "Chart Type"
        lblChartType.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(lblChartType)
        '
        'cboChartType 
        '
        cboChartType = New WebComboBox(Me.BrowserWindow, True)
        cboChartType.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(cboChartType)
        '
        'lblGroupOn 
        '
        lblGroupOn = New WebLabel(Me.BrowserWindow, False)
        lblGroupOn.Html = "Fields to Group on"
        lblGroupOn.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(lblGroupOn)
        '
        'cboGroupByField1
        '
        cboGroupByField1 = New WebComboBox(Me.BrowserWindow, True)
        cboGroupByField1.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(cboGroupByField1)
        '
        'cmdSwap
        '
        cmdSwap = New WebButton(Me.BrowserWindow, Nothing)
        cmdSwap.Text = "Swap"
        cmdSwap.Margins = New Margin(5)
        cmdSwap.IconCls = "x-fa fa-arrows-v"
        cmdSwap.UI = "toolbar-grey-button"
        pnlChartOptions.Controls.Add(cmdSwap)
        '
        'cboGroupByField2
        '
        cboGroupByField2 = New WebComboBox(Me.BrowserWindow, True)
        cboGroupByField2.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(cboGroupByField2)
        '
        'lblDatePeriod
        '
        lblDatePeriod = New WebLabel(Me.BrowserWindow, False)
        lblDatePeriod.Html = "Period for dates"
        lblDatePeriod.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(lblDatePeriod)
        '
        'cboDatePeriod
        '
        cboDatePeriod = New WebComboBox(Me.BrowserWindow, True)
        cboDatePeriod.Margins = New Margin(5)
        pnlChartOptions.Controls.Add(cboDatePeriod)
        Me.Controls.Add(pnlChartOptions)
        '
        'lblMessage
        '
        lblMessage = New WebLabel(Me.BrowserWindow, False)
        lblMessage.Dock = DockArea.none
        Me.Controls.Add(lblMessage)
        ShowMessage("Please configure the chart using the options")
        '
        'Footer
        '
        Footer = New WebLabel(Me.BrowserWindow, False)
        Footer.Dock = DockArea.Bottom
        Footer.Margins = New Margin(5)
        Me.Controls.Add(Footer)
    End Sub
End Class
