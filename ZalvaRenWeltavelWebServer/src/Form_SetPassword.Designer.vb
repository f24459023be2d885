Imports Wasp = ZalvaRen.Wasp

Partial Public Class Form_SetPassword
	Inherits Wasp.WebForm

	Friend WithEvents CurrentPassword As Wasp.WebTextBox
	Friend WithEvents NewPassword As Wasp.WebTextBox
	Friend WithEvents ConfirmPassword As Wasp.WebTextBox
	Friend WithEvents ButtonsBar As Wasp.WebToolbar
	Friend WithEvents SetPasswordButton As Wasp.WebButton
	Friend WithEvents CancelButton As Wasp.WebButton

	Private Sub InitializeComponent()

		Me.Title = "Change Password"
		Me.ResizableEdges = Wasp.PanelEdge.None
		Me.Maximizable = False
		Me.Modal = True
		Me.IconCls = "x-fa fa-key"

		Me.CurrentPassword = New Wasp.WebTextBox(Me.BrowserWindow, Wasp.WebTextBox.TextboxType.Password)
		Me.CurrentPassword.Label = "Old password"
		Me.CurrentPassword.Width = Wasp.Width.Absolute(300)
		Me.CurrentPassword.InputType = Wasp.InputType.password
		Me.CurrentPassword.ChangeEventEnabled = True
		Me.Controls.Add(Me.CurrentPassword)

		Me.NewPassword = New Wasp.WebTextBox(Me.BrowserWindow, Wasp.WebTextBox.TextboxType.Password)
		Me.NewPassword.Label = "New password"
		Me.NewPassword.Width = Wasp.Width.Absolute(300)
		Me.NewPassword.InputType = Wasp.InputType.password
		Me.NewPassword.ChangeEventEnabled = True
		Me.Controls.Add(Me.NewPassword)

		Me.ConfirmPassword = New Wasp.WebTextBox(Me.BrowserWindow, Wasp.WebTextBox.TextboxType.Password)
		Me.ConfirmPassword.Label = "Confirm password"
		Me.ConfirmPassword.Width = Wasp.Width.Absolute(300)
		Me.ConfirmPassword.InputType = Wasp.InputType.password
		Me.ConfirmPassword.ChangeEventEnabled = True
		Me.Controls.Add(Me.ConfirmPassword)

		Me.ButtonsBar = New Wasp.WebToolbar(Me.BrowserWindow, Wasp.LayoutType.hbox)
		Me.ButtonsBar.Dock = Wasp.DockArea.Bottom
		Me.ButtonsBar.Pack = Wasp.LayoutPack.Center

		Me.SetPasswordButton = New Wasp.WebButton(Me.BrowserWindow, Nothing)
		Me.SetPasswordButton.Text = "Change"
		Me.SetPasswordButton.UI = "button-action"
		Me.SetPasswordButton.Enabled = False
		Me.ButtonsBar.Controls.Add(Me.SetPasswordButton)

		Me.CancelButton = New Wasp.WebButton(Me.BrowserWindow, Nothing)
		Me.CancelButton.Text = "Cancel"
		Me.CancelButton.UI = "button-cancel"
		Me.ButtonsBar.Controls.Add(Me.CancelButton)


		Me.CurrentPassword.EnterButton = Me.SetPasswordButton
		Me.NewPassword.EnterButton = Me.SetPasswordButton
		Me.ConfirmPassword.EnterButton = Me.SetPasswordButton

		Me.Controls.Add(Me.ButtonsBar)

	End Sub

End Class
