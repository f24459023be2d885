' A text field for an object reference, paired with a Show button that opens the referenced item.
' InitialiseControl sizes the text box from the display item, or lets it stretch when no width is
' given. It fills the box with the object text resolved through the session cache, not the raw
' stored value. Leaving the box writes the trimmed text into the field data, validates it and
' notifies watchers. The Show button passes the stored value to WeltavelCommonFunctions.DisplayCI.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class FieldControl_CiObject
    Inherits FieldControl_Base

    '=====================================================
    'Text box and an assocaited show-button
    '-----------------------------------------------------

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)

        MyBase.New(rBrowserWindow)

        InitializeComponent()

    End Sub

#Region " Component Designer generated code "

    Private Sub InitializeComponent()

        'NOTE: The following procedure is required by the Web Form Designer
        Me.MaxHeight = Height.Absolute(25)

        '
        'TextBox
        '
        Me.TextEditor = New WebTextBox(Me.BrowserWindow, WebTextBox.TextboxType.TextBox)
        Me.Controls.Add(Me.TextEditor)

        '
        'Show Button
        '
        Me.ShowButton = New WebButton(Me.BrowserWindow, Nothing)
        Me.ShowButton.Margins = New Margin(3, 0, 0, 0)
        Me.ShowButton.Text = "Show"
        Me.ShowButton.Height = Height.Percentage(100)
        Me.ShowButton.MaskMessage = "Fetching item..."
        Me.Controls.Add(Me.ShowButton)

        Me.Controls.Add(Me.ErrorIndicator)

    End Sub
    Friend WithEvents TextEditor As WebTextBox
    Friend WithEvents ShowButton As WebButton
#End Region

    Protected Overrides Sub InitialiseControl()

        Try

            Dim lintCtrlWidth As Integer = 0

            If (Not Me.mzDisplayItem Is Nothing) Then
                lintCtrlWidth = Me.mzDisplayItem.ControlWidth
                Me.TextBox.ToolTipText = Me.mzDisplayItem.HelpText
            End If

            ' A positive width is scaled by 1.17, so 100 becomes 117. Otherwise both the text box
            ' and this control get Flex 1 and fill the available space.
            If lintCtrlWidth > 0 Then
                Me.TextEditor.Width = Width.Absolute(CInt(lintCtrlWidth * 1.17F))
            Else
                Me.TextEditor.Flex = 1
                Me.Flex = 1
            End If
            If Me.mzFieldData.Value <> "" Then
                ' The stored reference is looked up as an object spec, and its text form is
                ' resolved through the cache for display.
                Me.TextBox.Text = Globals.gzSession.Cache.ResolveObjectReferences(Globals.gzSession.Cache.GetObjectSpec(Me.mzFieldData.Value).ToString)
            End If
            ' This flag is set unconditionally, whatever the field value or display item.
            Me.mblnReadOnly_Security = True

            If Me.mzFieldData.IsChanged Then
                Me.ValidateInIsolation()
            End If

        Catch ex As FieldControl_InitializeException
            ' An initialise exception that is already wrapped is passed on unchanged rather than
            ' wrapped a second time.
            Throw
        Catch ex As Exception

            Throw New FieldControl_InitializeException(Me.GetType(),
                                                "Error Initialising CIObject Control",
                                                ex.ToString)

        End Try

    End Sub

    Protected Overrides Sub SetReadOnly()

        If Me.IsReadOnly Then
            Me.TextBox.ReadOnly = True
        Else
            Me.TextBox.ReadOnly = False
        End If

    End Sub

    Protected Overrides Sub SetMandatory()

        Me.SetMandatoryIndicator(Me.mblnMandatory AndAlso (Me.mzFieldData.Value = ""))

    End Sub

    Protected Overrides Sub SetThresholdColour(ByVal rzThresholdColours As ThresholdColours)

        Me.TextBox.FieldStyle = Me.GetFieldStyle(rzThresholdColours)

    End Sub

    Private Sub AlphanumTextBox_Leave(sender As Object, e As EventArgs) Handles TextEditor.Leave

        Try

            If Me.IsReadOnly Then Exit Sub

            ' Surrounding spaces are ignored, so leaving without a real change neither validates
            ' nor notifies.
            If Me.TextBox.Text.Trim() = Me.mzFieldData.Value Then Exit Sub

            Me.mzFieldData.Value = Me.TextBox.Text.Trim()

            'Validate the change
            Me.ValidateInIsolation()

            'Notify any on_change watchers to re-evaluate targets
            Me.NotifyFieldChanged()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG035(ex, Me.mzDisplayItem)) 'Exception interacting with controls on the screen.

        End Try
    End Sub

    ''' <summary>
    ''' Exposes the same WebTextBox as TextEditor. The code in this class uses both names for it.
    ''' </summary>
    Public ReadOnly Property TextBox As WebTextBox
        Get
            Return Me.TextEditor
        End Get
    End Property

    Private Sub cmdShow_Click(sender As Object, e As EventArgs) Handles ShowButton.Clicked

        Try

            ' With no stored reference there is nothing to show, so the click does nothing.
            If Me.mzFieldData.Value = "" Then Exit Sub
            WeltavelCommonFunctions.DisplayCI(BrowserWindow, Me.mzFieldData.Value, False)

        Catch ex As Exception
            ' Failures from opening the item appear as a modal error instead of escaping the click
            ' handler.
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex)) 'Exception encountered during DisplayCI User Operation.

        End Try

    End Sub

End Class
