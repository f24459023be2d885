' Modal dialog for setting a user's password, either the signed-in user's own or, for an
' administrator, another user's. DisplayModal checks authorisation, builds the form, calls
' Initialise, stores the callback and shows the dialog with FormClosed as its close handler, which
' passes the dialog result on to the callback. Each text change recomputes whether the set button
' is enabled. Clicking it checks that the new passwords match, calls the session's SetPassword and
' closes with OK unless the result code is above 4.
Imports Wasp = ZalvaRen.Wasp
Imports WeltavelCommon = ZalvaRen.Weltavel.Common

Public Class Form_SetPassword
	Inherits Wasp.WebForm

	Public Delegate Sub Form_SetPassword_Closed(ByVal rResult As Wasp.DialogResult)

	''' <summary>
	''' The user whose password is set. It is assigned in Initialise and read by SetOKButtonStatus
	''' and the set-button handler.
	''' </summary>
	Private mstrUserObjID As String
	''' <summary>
	''' Called by FormClosed with the dialog result. It may be Nothing.
	''' </summary>
	Private mModalCallback As Form_SetPassword_Closed

#Region "Constructors and initialisation"
	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
		MyBase.New(rBrowserWindow, Wasp.LayoutType.Form)

		InitializeComponent()

	End Sub

#End Region

	Public Overloads Shared Sub DisplayModal(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrUserObjID As String, ByVal rModalCallback As Form_SetPassword_Closed)

		Dim zForm As Form_SetPassword

		' A non-administrator asking for another user's password gets a message and the
		' callback receives Abort. No dialog is created.
		If Not Globals.gzSession.User.ObjectID = rstrUserObjID Then
			If Not Globals.gzSession.User.IsAdministrator Then
				rBrowserWindow.MsgBox("Not Authorised", "Only an administrator can set another user's password")
				If rModalCallback IsNot Nothing Then rModalCallback.Invoke(Wasp.DialogResult.Abort)
				Exit Sub
			End If
		End If

		zForm = New Form_SetPassword(rBrowserWindow)
		zForm.Initialise(rstrUserObjID)
		' The callback is stored before ShowDialog so that FormClosed can forward the result.
		zForm.mModalCallback = rModalCallback
		zForm.ShowDialog(AddressOf zForm.FormClosed)

		' Focus goes to CurrentPassword when that box is enabled and to NewPassword otherwise.
		If zForm.CurrentPassword.Enabled Then
			zForm.CurrentPassword.Focus()
		Else
			zForm.NewPassword.Focus()
		End If

	End Sub

	Private Sub FormClosed(ByVal sender As Object, ByVal result As Wasp.DialogResult)
		If mModalCallback IsNot Nothing Then mModalCallback.Invoke(result)
	End Sub

	''' <summary>
	''' The user is looked up in the session cache. The title changes only when it is another user's
	''' password, and all three boxes are cleared.
	''' </summary>
	Private Sub Initialise(ByRef rstrUserObjID As String)
		Dim zUser As WeltavelCommon.User
		zUser = Globals.gzSession.Cache.Users.Item(rstrUserObjID)
		mstrUserObjID = rstrUserObjID
		If Not (rstrUserObjID = Globals.gzSession.User.ObjectID) Then
			Me.Title = String.Format("Set password for {0}", zUser.FullName)
		End If

		Me.CurrentPassword.Text = ""
		Me.NewPassword.Text = ""
		Me.ConfirmPassword.Text = ""

		If Not zUser.ObjectID = Globals.gzSession.User.ObjectID Then
			Me.NewPassword.Focus()
		Else
			Me.CurrentPassword.Focus()
		End If
	End Sub

	''' <summary>
	''' All three text handlers share SetOKButtonStatus, so the button state follows every box.
	''' </summary>
	Private Sub NewPassword_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles NewPassword.TextChanged
		Try
			Me.SetOKButtonStatus()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelCommon.WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub NewPassword2_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ConfirmPassword.TextChanged
		Try
			Me.SetOKButtonStatus()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelCommon.WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub CurrentPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CurrentPassword.TextChanged
		Try
			Me.SetOKButtonStatus()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelCommon.WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub SetOKButtonStatus()

		' For the user's own password all three boxes must be non-empty, while another user's
		' needs only NewPassword and ConfirmPassword. For example, an administrator typing New="a"
		' and Confirm="b" enables the button, and the mismatch is caught on click.
		Me.SetPasswordButton.Enabled = (Not (Globals.gzSession.User.ObjectID = mstrUserObjID) OrElse Not CurrentPassword.Text = "") AndAlso Not NewPassword.Text = "" AndAlso Not ConfirmPassword.Text = ""

	End Sub

	Private Sub SetPasswordButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles SetPasswordButton.Clicked

		Dim rzErrInfo As WeltavelCommon.ErrorInfo
		Dim rintResult As Integer

		Try

			'First, verify that new password and confirm password agree
			If Not NewPassword.Text = ConfirmPassword.Text Then
				Me.BrowserWindow.MsgBox("Error", "New passwords do not match")
				' The confirm text is selected so the user can retype it directly.
				Me.ConfirmPassword.SetSelection(0, 99)
				Me.ConfirmPassword.Focus()
				Return
			End If


			rzErrInfo = New WeltavelCommon.ErrorInfo
			rintResult = Globals.gzSession.SetPassword(mstrUserObjID, CurrentPassword.Text, NewPassword.Text, rzErrInfo)

			' Any positive result shows the error info. Results 1 to 4 still close the dialog with
			' OK (for example 3), while 5 or more keeps it open.
			If rintResult > 0 Then
				Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, rzErrInfo)
			End If

			If rintResult > 4 Then
				Exit Sub
			Else
				Me.DialogResult = Wasp.DialogResult.OK
			End If

			Me.Close()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelCommon.WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub CancelButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles CancelButton.Clicked
		Try
			' The result is set to Cancel before Close so that the close callback receives Cancel.
			Me.DialogResult = Wasp.DialogResult.Cancel
			Me.Close()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelCommon.WeltavelError.CIM001(ex))
		End Try
	End Sub

End Class
