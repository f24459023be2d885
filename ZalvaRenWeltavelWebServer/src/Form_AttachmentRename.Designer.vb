Imports ZalvaRen.Wasp

Partial Class Form_AttachmentRename
    Inherits WebForm

    Friend WithEvents txtFileName As WebTextBox
    Friend WithEvents pnlButtons As WebToolbar
    Friend WithEvents cmdCancel As WebButton
    Friend WithEvents cmdOk As WebButton

    Private Sub InitializeComponent()
        Modal = True
        ResizableEdges = Wasp.PanelEdge.None

        Width = Wasp.Width.Absolute(400)
        IconCls = "weltavel-icon-fileRename"
        txtFileName = New Wasp.WebTextBox(BrowserWindow, Wasp.WebTextBox.TextboxType.SingleLine)
        txtFileName.Margins = New Wasp.Margin(5)
        Me.Controls.Add(txtFileName)

        pnlButtons = New WebToolbar(Me.BrowserWindow, Wasp.LayoutType.hbox)
        pnlButtons.Pack = LayoutPack.Center

        cmdOk = New Wasp.WebButton(Me.BrowserWindow, Nothing)
        cmdOk.Text = "Rename"
        cmdOk.UI = "button-action"
        pnlButtons.Controls.Add(cmdOk)

        cmdCancel = New Wasp.WebButton(Me.BrowserWindow, Nothing)
        cmdCancel.Text = "Cancel"
        cmdCancel.UI = "button-cancel"
        pnlButtons.Controls.Add(cmdCancel)

        Me.txtFileName.EnterButton = cmdOk

        Me.Controls.Add(pnlButtons)
    End Sub


End Class
