' A Yes/No drop-down whose field value is "1" for yes, "0" for no and "" when unset.
' InitialiseControl takes the width, the two labels and the help text from the display item. It
' then adds the blank, yes and no items in that order, and SetDisplayValue selects by position, so
' the two must stay in step. When the combo loses focus, CheckForChangeAndNotify writes the
' selected key back to the field data, validates it and notifies watchers. SetMandatory removes
' the blank item so a mandatory field can only hold yes or no.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class FieldControl_BooleanCombo
    Inherits FieldControl_Base

    Private Const DEFAULT_WIDTH As Integer = 80

    '=====================================================

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)

        MyBase.New(rBrowserWindow)

        InitializeComponent()

    End Sub

#Region " Component Designer generated code "

    Private Sub InitializeComponent()

        'NOTE: The following procedure is required by the Web Form Designer
        'Do not modify it using the code editor.
        Me.MaxHeight = Height.Absolute(25)

        '
        'BooleanCombo
        '
        Me.BooleanCombo = New WebComboBox(Me.BrowserWindow, True)
        Me.Controls.Add(Me.BooleanCombo)
        Me.Controls.Add(Me.ErrorIndicator)

    End Sub
    Friend WithEvents BooleanCombo As WebComboBox
    Friend WithEvents cmddisplayuser As ZalvaRen.Wasp.WebButton
#End Region

    Protected Overrides Sub InitialiseControl()

        Try

            ' Default labels. ControlFormat can override them with comma-separated text, for
            ' example "Y,N".
            Dim lstrBooleanFormat() As String = {"Yes", "No"}
            Dim lintCtrlWidth As Integer = 0

            If (Not Me.mzDisplayItem Is Nothing) Then
                lintCtrlWidth = Me.mzDisplayItem.ControlWidth
                If Me.mzDisplayItem.ControlFormat <> "" Then
                    Dim lzStrings As New Strings(Me.mzDisplayItem.ControlFormat, New Char() {","c}, True, False)
                    ' Only the first two entries are used. An empty entry keeps its default, so
                    ' "Si," gives the labels "Si" and "No".
                    For lintLoop As Integer = 0 To Math.Min(lzStrings.Count - 1, 1)
                        If lzStrings(lintLoop) <> "" Then lstrBooleanFormat(lintLoop) = lzStrings(lintLoop)
                    Next
                End If
                Me.ToolTipText = Me.mzDisplayItem.HelpText
            End If

            If lintCtrlWidth <= 0 Then lintCtrlWidth = DEFAULT_WIDTH
            ' The configured width is scaled by 1.17. For the default 80 this gives CInt(93.6) =
            ' 94.
            Me.BooleanCombo.Width = Width.Absolute(CInt(lintCtrlWidth * 1.17F))

            ' The item keys are the stored values, so selecting an item yields "", "1" or "0"
            ' directly.
            Me.BooleanCombo.AddItem("", "", Nothing)
            Me.BooleanCombo.AddItem("1", lstrBooleanFormat(0), Nothing)
            Me.BooleanCombo.AddItem("0", lstrBooleanFormat(1), Nothing)

            Me.SetDisplayValue()

            ' Edits made before the control was built are validated straight away, so their error
            ' state shows on first display.
            If Me.mzFieldData.IsChanged Then
                Me.ValidateInIsolation()
            End If

        Catch ex As Exception

            ' Any failure is wrapped with the control type and the full exception text.
            Throw New FieldControl_InitializeException(Me.GetType(),
                                                "Error Initialising Boolean Control",
                                                ex.ToString)

        End Try

    End Sub

    Public Overrides ReadOnly Property IsMandatoryFieldCompleted As Boolean
        Get
            'Mandatory Normal
            If Not Me.mblnMandatory Then
                ' A non-mandatory field is always complete. A mandatory one is complete only once
                ' yes or no is stored.
                Return True
            End If

            'Mandatory Satisfied
            Return (Me.mzFieldData.Value <> "")

        End Get
    End Property

    Protected Overrides Sub SetDisplayValue()

        If Me.mzFieldData.Value = "" Then
            Me.BooleanCombo.Select(0)
        ElseIf CType(Me.mzFieldData.Value, Boolean) Then
            Me.BooleanCombo.Select(1)
        Else
            Me.BooleanCombo.Select(2)
        End If

    End Sub

    Protected Overrides Sub SetReadOnly()

        Me.BooleanCombo.ReadOnly = Me.IsReadOnly

    End Sub

    Protected Overrides Sub SetMandatory()

        Me.SetMandatoryIndicator(Me.mblnMandatory AndAlso (Me.mzFieldData.Value = ""))

        ' The Exists check lets this run more than once without trying to remove the blank item
        ' twice.
        If Me.mblnMandatory AndAlso Me.BooleanCombo.Exists("") Then
            Me.BooleanCombo.RemoveItem("")
        End If

    End Sub

    Protected Overrides Sub SetThresholdColour(ByVal rzThresholdColours As ThresholdColours)

        Me.BooleanCombo.FieldStyle = Me.GetFieldStyle(rzThresholdColours)

    End Sub

    Private Sub SelectionList_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles BooleanCombo.Leave
        Try
            CheckForChangeAndNotify()

        Catch ex As Exception
            ' Errors are shown in a modal dialog rather than passed to the caller of the event.
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem)) 'Exception interacting with controls on the screen.

        End Try
    End Sub
    Private Sub CheckForChangeAndNotify()

        If Me.IsReadOnly Then Exit Sub

        Dim lstrNewValue As String = ""
        ' With nothing selected, the new value is taken as "".
        If Me.BooleanCombo.SelectedItem IsNot Nothing Then
            lstrNewValue = Me.BooleanCombo.SelectedItem.Key
        End If
        ' An unchanged value returns early, which avoids needless validation and change
        ' notifications.
        If lstrNewValue = Me.mzFieldData.Value Then Exit Sub
        Me.mzFieldData.Value = lstrNewValue

        ' The value is stored before validating so that validation sees it. Watchers are notified
        ' last.
        Me.ValidateInIsolation()
        Me.NotifyFieldChanged()

    End Sub

    Public Overrides Sub Focus()
        Me.BooleanCombo.Focus()
    End Sub

End Class
