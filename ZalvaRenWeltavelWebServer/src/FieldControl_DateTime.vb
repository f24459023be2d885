Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp
Imports ZalvaRen.Utilities

Public Class FieldControl_DateTime
	Inherits FieldControl_Base

	Private mstrInitialValue As String

	Private Const DEFAULT_WIDTH As Integer = 205

#Region "Component Designer"

	Friend WithEvents DateTimebox As ZalvaRen.Wasp.WebDateTimeBox
	Friend WithEvents cmdNow As WebButton

	Public Sub New(rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow)

		' This call is required by the Component Designer.
		InitializeComponent()

	End Sub

	Private Sub InitializeComponent()

		'WARNING: Do not alter.
		'Do not remove or modify.

		Me.MaxHeight = ZalvaRen.Wasp.Height.Absolute(25)
		Me.DateTimebox = New ZalvaRen.Wasp.WebDateTimeBox(Me.BrowserWindow)
		cmdNow = New WebButton(BrowserWindow, CType(Nothing, WebContextMenu))
		With cmdNow
			.Margins = New Margin(5, 0, 0, 0)
			.Text = "Now"
		End With
		Me.Controls.Add(Me.DateTimebox)
		Me.Controls.Add(Me.cmdNow)
		Me.Controls.Add(Me.ErrorIndicator)


	End Sub

#End Region

	Protected Overrides Sub InitialiseControl()

		Try

			Dim wControlWidth As Integer = 0

			' Get display info if it exists (can also more virtual fields)
			If mzDisplayItem IsNot Nothing Then
				wControlWidth = mzDisplayItem.ControlWidth
				DateTimebox.ToolTipText = mzDisplayItem.HelpText
			End If

			' A missing, zero or negative configured width falls back to the default.
			If wControlWidth <= 0 Then wControlWidth = DEFAULT_WIDTH

			'size up by 17%
			DateTimebox.Width = Width.Absolute(CInt(wControlWidth * 1.17F))

			'copy value into textbox
			SetDisplayValue()

			' Only data already marked as changed is validated when the control is built.
			If mzFieldData.IsChanged Then
				'do this once per object creation
				ValidateInIsolation()
			End If

		Catch cfex As FieldControl_InitializeException
			' Rethrown as is so an already wrapped initialisation error is not wrapped a
			' second time.
			Throw
		Catch ex As Exception
			Throw New FieldControl_InitializeException(Me.GetType(), "Error Initialising DateTime Control", ex.ToString)
		End Try

	End Sub

	Protected Overrides Sub SetDisplayValue()

		' An empty stored value becomes an empty box instead of being parsed.
		If mzFieldData.Value = "" Then
			DateTimeBoxValue = New WeltavelDateTime("")
		Else
			Try
				DateTimeBoxValue = New WeltavelDateTime(mzFieldData.Value)
			Catch ex As Exception
				Throw New FieldControl_InitializeException(Me.GetType(), String.Format("Error setting value in DateTime control. Value: '{0}", mzFieldData.Value), ex.ToString)
			End Try
		End If

	End Sub

	Protected Overrides Sub SetReadOnly()

		If IsReadOnly Then
			DateTimebox.ReadOnly = True
			cmdNow.Visible = False
		Else
			DateTimebox.ReadOnly = False
			cmdNow.Visible = True
		End If

		cmdNow.Enabled = Not IsReadOnly

	End Sub

	Protected Overrides Sub SetMandatory()
		' The indicator shows only while the field is mandatory and still empty.
		SetMandatoryIndicator(mblnMandatory AndAlso mzFieldData.Value = "")
	End Sub

	Protected Overrides Sub SetThresholdColour(rzThresholdColours As ThresholdColours)
		DateTimebox.FieldStyle = GetFieldStyle(rzThresholdColours)
	End Sub

	''' <summary>
	''' Handles the date/time value changing and checks if we have undergone any changes.
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub DateTime_Leave(sender As Object, e As EventArgs) Handles DateTimebox.DateTimeChanged
		Try
			CheckForChangeAndNotify()
		Catch ex As Exception
			' Errors are shown to the user here and not passed on from the event handler.
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
		End Try
	End Sub

	''' <summary>
	''' This is the routine that actaully checks for data change and shouts about it if neccesary
	''' </summary>
	''' <remarks>Called from form when closing for isDirty checks</remarks>
	Public Sub CheckForChangeAndNotify()

		' A read-only field never writes back or reports a change, even if the box value
		' differs.
		If IsReadOnly Then Exit Sub

		' Compares string forms, so the field is written, validated and reported only when the
		' box holds a different value.
		If mzFieldData.Value = DateTimeBoxValue.ToString Then
			Exit Sub
		Else
			mzFieldData.Value = DateTimeBoxValue.ToString
			ValidateInIsolation()
			NotifyFieldChanged()
		End If

	End Sub

	Public Property DateTimeBoxValue() As WeltavelDateTime
		Get
			' An empty box maps to a null value built from an empty string; the setter maps it
			' back.
			If DateTimebox.Value.HasValue Then
				Return New WeltavelDateTime(DateTimebox.Value.Value, WeltavelDateTime.TimeZoneMode.ForceUTC)
			Else
				Return New WeltavelDateTime("")
			End If
		End Get

		Set(value As WeltavelDateTime)
			If value.IsNull Then
				DateTimebox.Value = Nothing
			Else
				DateTimebox.Value = value.ToDateAndTime(WeltavelDateTime.TimeZoneMode.ForceUTC)
			End If
		End Set

	End Property

	''' <summary>
	''' Handles the Now button being clicked. Sets the current time and passes data back to the Map.
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub cmdNow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNow.Clicked

		Try
			DateTimeBoxValue = New WeltavelDateTime(Now.ToUniversalTime, WeltavelDateTime.TimeZoneMode.ForceUTC)
			CheckForChangeAndNotify()
			SetDisplayValue()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
		End Try

	End Sub

	Public Overrides Sub Focus()
		DateTimebox.Focus()
	End Sub

End Class
