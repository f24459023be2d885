' Single-line text field bound to a field definition and its data. InitialiseControl sizes the
' editor, sets the length limit from the field type and shows the current value. It also marks
' reference, bucket and status fields read-only. SetDisplayValue turns the stored IDs of those
' types into readable text. When focus leaves the editor, the trimmed text is written back to the
' field data, validated and announced as a change.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI

Partial Public Class FieldControl_AlphanumSingleLine
    Inherits FieldControl_Base

    Public Const MINIMUM_ROWS As Integer = 1
    Public Const DEFAULT_HEIGHT_ALPHANUM As Integer = 1 ' Minimum length
    Public Const DEFAULT_HEIGHT_TEXT As Integer = 6 ' Default mulitline text field length

    ' *****************************************************************************
    ' Name:         New
    ' Purpose:      Creates an entry textbox form control
    ' Date changed: 16 May 2007
    ' *****************************************************************************
    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        InitializeComponent()
    End Sub

    '**************************************************************************
    '*
    '* Name:     InitialiseControl
    '*
    '* Purpose:  Set up the textbox from the field definition
    '**************************************************************************
    Protected Overrides Sub InitialiseControl()

        Try
            Dim intWidth As Integer = 0

            If Not mzDisplayItem Is Nothing Then
                intWidth = mzDisplayItem.ControlWidth
                TextBox.ToolTipText = mzDisplayItem.HelpText
            End If

            ' Listings control rows are different sizes
            If intWidth > 0 Then
                ' Width is scaled by 1.17, so a control width of 100 gives an absolute width of
                ' 117.
                TextEditor.Width = Width.Absolute(CInt(intWidth * 1.17F))
            Else
                ' With no positive width, the editor and the control both stretch to fill the
                ' available space.
                TextEditor.Flex = 1
                Me.Flex = 1
            End If

            Select Case mzFieldDef.Type
                Case ZalvaRen.Weltavel.Common.FieldDef.FieldType.Alphanum
                    ' Alphanum fields fall back to a 255-character limit. AlphanumFixed fields
                    ' without a length keep the text box's existing limit.
                    If mzFieldDef.TextLength > 0 Then
                        TextBox.MaxLength = mzFieldDef.TextLength
                    Else
                        TextBox.MaxLength = 255
                    End If

                Case ZalvaRen.Weltavel.Common.FieldDef.FieldType.AlphanumFixed
                    If mzFieldDef.TextLength > 0 Then
                        TextBox.MaxLength = mzFieldDef.TextLength
                    End If
            End Select

            SetDisplayValue()

            ' Ensure Authorisation and readonly is set
            If mzFieldDef.Type = FieldDef.FieldType.CIReference _
                OrElse mzFieldDef.Type = FieldDef.FieldType.Bucket _
                OrElse mzFieldDef.Type = FieldDef.FieldType.Status _
                Then
                mblnReadOnly_Security = True
            End If

            ' Ensure if Field Data IsChanged (set from DL) Field validates
            If mzFieldData.IsChanged Then ValidateInIsolation()

        Catch eCIWebContextGUI As FieldControl_InitializeException
            ' Initialisation errors that are already the control's own exception type pass through
            ' unwrapped. Any other error is wrapped once, with its full text.
            Throw

        Catch ex As Exception
            Throw New FieldControl_InitializeException(Me.GetType, "Error Initialising Alpha Numeric Control", ex.ToString)

        End Try

    End Sub

    '**************************************************************************
    '*
    '* Name:     SetDisplayValue 
    '*
    '* Purpose:  Display String on WebForm
    '*
    '**************************************************************************
    Protected Overrides Sub SetDisplayValue()

        ' An empty value is shown as empty for every type, so no cache lookup is made for it.
        If mzFieldData.Value = "" Then
            TextBox.Text = ""
        Else
            Select Case mzFieldDef.Type
                Case ZalvaRen.Weltavel.Common.FieldDef.FieldType.CIReference
                    ' Reference values are object IDs. The cache looks up the object spec for the
                    ' ID and resolves it to display text.
                    TextBox.Text = gzSession.Cache.ResolveObjectReferences(gzSession.Cache.GetObjectSpec(mzFieldData.Value).ToString)

                Case ZalvaRen.Weltavel.Common.FieldDef.FieldType.Bucket, ZalvaRen.Weltavel.Common.FieldDef.FieldType.Status
                    ' Bucket and status values are IDs that the cache converts to text. Other
                    ' types show the stored string as it is.
                    TextBox.Text = gzSession.Cache.ToString(mzFieldData.Value)

                Case Else
                    TextBox.Text = mzFieldData.Value
            End Select
        End If

    End Sub

    '**************************************************************************
    '*
    '* Name:     SetReadOnly 
    '*
    '* Purpose:  Set the textbox read-only state
    '*
    '**************************************************************************
    Protected Overrides Sub SetReadOnly()

        If IsReadOnly Then
            TextBox.ReadOnly = True
        Else
            TextBox.ReadOnly = False
        End If

    End Sub

    Protected Overrides Sub SetMandatory()
        ' The indicator shows only while the field is mandatory and its value is empty, so it is
        ' hidden as soon as any text is stored.
        SetMandatoryIndicator(mblnMandatory AndAlso mzFieldData.Value = "")
    End Sub

    Protected Overrides Sub SetThresholdColour(ByVal rzThresholdColours As ThresholdColours)
        TextBox.FieldStyle = Me.GetFieldStyle(rzThresholdColours)
    End Sub

    Private Sub AlphanumTextBox_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles TextEditor.Leave
        Try
            If IsReadOnly Then Exit Sub
            ' The comparison uses the trimmed text. Adding only surrounding spaces, such as "abc "
            ' against a stored "abc", counts as no change and skips validation and notification.
            If TextBox.Text.Trim = mzFieldData.Value Then Exit Sub

            ' Leading and trailing spaces are dropped before the value is stored.
            mzFieldData.Value = TextBox.Text.Trim
            ValidateInIsolation()

            ' Tell CI FieldGroup Field has changed
            NotifyFieldChanged()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
        End Try
    End Sub

    Public ReadOnly Property TextBox As WebTextBox
        Get
            Return TextEditor
        End Get
    End Property

    Public Overrides Sub Focus()
        TextEditor.Focus()
    End Sub

End Class
