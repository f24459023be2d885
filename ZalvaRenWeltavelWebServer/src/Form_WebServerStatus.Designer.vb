Partial Class Form_WebServerStatus
  Inherits ZalvaRen.Wasp.WebForm

  Friend WithEvents InfoHtml As ZalvaRen.Wasp.WebHtmlArea

  Private Sub InitializeComponent()
    Me.Title = "Web Server Status"
    Me.ResizableEdges = ZalvaRen.Wasp.PanelEdge.All
    Me.IsClosable = True
    Me.Maximizable = True
    Me.IconCls = "x-fa fa-cogs"
    Me.InfoHtml = New ZalvaRen.Wasp.WebHtmlArea(Me.BrowserWindow, False)
    Me.Controls.Add(Me.InfoHtml)
    Me.Height = ZalvaRen.Wasp.Height.Percentage(80)
    Me.Width = ZalvaRen.Wasp.Width.Percentage(80)
  End Sub

End Class
