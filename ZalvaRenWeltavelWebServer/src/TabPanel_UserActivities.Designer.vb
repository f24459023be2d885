Partial Public Class TabPanel_UserActivities
    Inherits DesktopTabPanel

	Friend WithEvents Toolbar As ZalvaRen.Wasp.WebToolbar
	Friend WithEvents HeaderLabel As ZalvaRen.Wasp.WebHtmlArea
	Friend WithEvents ActivitiesList As ActivitiesListView
	Friend WithEvents ActivitiesListContextMenu As ActivityContextMenu
	Friend WithEvents ActionsList As ZalvaRen.Wasp.WebPanel
	Friend WithEvents HistoryHtml As ActionsHtmlArea

	Private Sub InitializeComponent()

        Me.IconCls = "weltavel-icon-history"

		'
		'Toolbar
		'
		Me.Toolbar = New ZalvaRen.Wasp.WebToolbar(Me.BrowserWindow, Wasp.LayoutType.hbox)
		Me.Toolbar.UI = "toolbar-tabpanels"
		'
		'HeaderLabel
		'
		Me.HeaderLabel = New ZalvaRen.Wasp.WebHtmlArea(Me.BrowserWindow, False)
		Me.HeaderLabel.UserClass = "weltavel-header-label"
		Me.Toolbar.Controls.Add(Me.HeaderLabel)

		Me.Controls.Add(Me.Toolbar)

		'
		'ActivitiesList
		'
		Me.ActivitiesList = New ActivitiesListView(Me.BrowserWindow)
		Me.ActivitiesList.Flex = 1
		Me.ActivitiesList.Margins = New ZalvaRen.Wasp.Margin(5)

		Me.Controls.Add(Me.ActivitiesList)

		'context menu
		Me.ActivitiesListContextMenu = New ActivityContextMenu(Me.BrowserWindow)
		Me.ActivitiesListContextMenu.Dynamic = True
		Me.ActivitiesList.RowContextMenu = Me.ActivitiesListContextMenu

		'
		'ActionsList
		'
		Me.ActionsList = New ZalvaRen.Wasp.WebPanel(Me.BrowserWindow, Wasp.LayoutType.vbox)
		Me.ActionsList.Flex = 1
		Me.ActionsList.Margins = New ZalvaRen.Wasp.Margin(5)
		Me.ActionsList.Title = "Actions for selected Activity"

		Me.Controls.Add(Me.ActionsList)

		'
		'HistoryHtml
		'
		Me.HistoryHtml = New ActionsHtmlArea(Me.BrowserWindow)
		Me.HistoryHtml.Margins = New ZalvaRen.Wasp.Margin(5, 0)
		Me.HistoryHtml.Height = Wasp.Height.Percentage(100)
		Me.HistoryHtml.Width = Wasp.Width.Percentage(100)
		Me.HistoryHtml.Scrollable = True
        Me.HistoryHtml.TextSelectable = True
        Me.HistoryHtml.AllowBrowserContextMenu = True
		Me.ActionsList.Controls.Add(Me.HistoryHtml)

	End Sub

End Class
