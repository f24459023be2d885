Partial Public Class TabPanel_AuditHistory
    Inherits DesktopTabPanel

	Friend WithEvents Toolbar As ZalvaRen.Wasp.WebToolbar
	Friend WithEvents HeaderLabel As ZalvaRen.Wasp.WebHtmlArea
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
		'HistoryHtml
		'
		Me.HistoryHtml = New ActionsHtmlArea(Me.BrowserWindow)
        Me.HistoryHtml.TextSelectable = True
        Me.HistoryHtml.AllowBrowserContextMenu = True
		Me.HistoryHtml.Scrollable = True
		Me.HistoryHtml.Flex = 1

		Me.Controls.Add(Me.HistoryHtml)

	End Sub

End Class
