Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' A control for 'Alphanumeric Multi-Line' (or Text Blob) Fields.
''' </summary>
''' <remarks>The Processing of the Fields of data this Control represents is  
''' catered for in the base class, FieldControl_Base.
''' This Control deals with displaying the data to the user and receiving changes to
''' that data, to then be fed back into the base classes.
''' </remarks>
Partial Public Class FieldControl_AlphanumMultiLine
    Inherits FieldControl_Base

#Region "Field Control Initialisation"

    ''' <summary>
    ''' This function is called by the Framework during construction of the Parent Form.
    ''' </summary>
    ''' <remarks>It is called, after setting Form Level Variables in order to give the Form
    ''' Controls the opportunity to set-up their own functionality.</remarks>
    Protected Overrides Sub InitialiseControl()

        Try

            Dim mnWidthInPixels As Integer = 0


            If Not mzDisplayItem Is Nothing Then
                mnWidthInPixels = mzDisplayItem.ControlWidth
                Me.TextEditor.ToolTipText = mzDisplayItem.HelpText
            End If

            If mnWidthInPixels > 0 Then
                ' The configured width is scaled by 1.17, e.g. 200 pixels becomes CInt(234.0)
                ' = 234.
                TextEditor.Width = Width.Absolute(CInt(mnWidthInPixels * 1.17F))
            Else
                ' With no display item or a width of zero or less, the control and editor flex
                ' to fill the space.
                Flex = 1
                TextEditor.Flex = 1
            End If


            ' ALPHANUM always gets a limit, 255 when none is defined; TEXT is limited only by
            ' a positive TextLength.
            Select Case mzFieldDef.Type
                Case FieldDef.FieldType.ALPHANUM
                    If mzFieldDef.TextLength > 0 Then
                        Me.TextEditor.MaxLength = mzFieldDef.TextLength
                    Else
                        'Enforce a Max Length on Ungrouped Fields
                        Me.TextEditor.MaxLength = 255
                    End If
                Case FieldDef.FieldType.AlphanumML
                    If mzFieldDef.TextLength > 0 Then
                        'Enforce a Max Length on Ungrouped Fields, only if the length was defined in the softtrack
                        Me.TextEditor.MaxLength = mzFieldDef.TextLength
                    Else
                        'Otherwise default should be unlimited
                    End If
            End Select

            'Set the Display Value of the Control 
            SetDisplayValue()

            ' These types are displayed converted from the stored value (see SetDisplayValue),
            ' so editing them is blocked.
            If mzFieldDef.Type = FieldDef.FieldType.CIReference _
                Or mzFieldDef.Type = FieldDef.FieldType.DATETIME _
                Or mzFieldDef.Type = FieldDef.FieldType.TIME Then

                mblnReadOnly_Security = True

            End If

            'If the data is changed, revalidate it
            If mzFieldData.IsChanged Then

                ' A value already flagged as changed is validated now, not only after the user
                ' next leaves the field.
                ValidateInIsolation()

            End If

        Catch rIFCException As FieldControl_InitializeException

            ' Rethrown unchanged so the handler below does not wrap it a second time.
            Throw

        Catch rException As Exception

            Throw New FieldControl_InitializeException(Me.GetType(), _
                                                      "Error Initialising Alpha Numeric Control", _
                                                      rException.ToString)
        End Try
    End Sub

#End Region

#Region "Displaying the Data"

    ''' <summary>
    ''' Sets the Value Displayed in the Control. May 'rename' as for display.
    ''' </summary>
    Protected Overrides Sub SetDisplayValue()

        ' An empty value is shown as empty for every type, so the conversions below never
        ' receive an empty string.
        If mzFieldData.Value = "" Then

            Me.TextEditor.WindowsFormatText = ""

        Else

            'Set the Display Value, by type, based on the 'Value' from FieldData
            Select Case mzFieldDef.Type

                Case FieldDef.FieldType.CIReference
                    Me.TextEditor.WindowsFormatText = gzSession.Cache.ResolveObjectReferences(gzSession.Cache.GetObjectSpec(mzFieldData.Value).ToString)
                Case FieldDef.FieldType.DATETIME, FieldDef.FieldType.TIME
                    Me.TextEditor.WindowsFormatText = gzSession.Cache.ToString(mzFieldData.Value)
                Case Else

                    Me.TextEditor.WindowsFormatText = mzFieldData.Value
            End Select

        End If
    End Sub

    '''<summary>
    ''' Sets the 'Input' Control or Controls ReadOnly Status
    '''</summary>
    Protected Overrides Sub SetReadOnly()

        If IsReadOnly Then
            Me.TextEditor.ReadOnly = True
        Else
            Me.TextEditor.ReadOnly = False
        End If

    End Sub

    '''<summary>
    ''' Sets the Mandatory Status by showing appropriate symbol or text next to 
    ''' the Control.
    '''</summary>
    Protected Overrides Sub SetMandatory()

        ' The indicator shows only while the field is mandatory and still empty.
        SetMandatoryIndicator(mblnMandatory AndAlso mzFieldData.Value = "")

    End Sub

    '''<summary>
    ''' Sets the Colour status of the control to indicate thresholds have been breached 
    ''' or that some item of significance has been highlighted.
    '''</summary>
    Protected Overrides Sub SetThresholdColour(ByVal rzThresholdColours As ThresholdColours)

        Me.TextEditor.FieldStyle = Me.GetFieldStyle(rzThresholdColours)

    End Sub

#End Region 'Displaying the Data

#Region "Saving/Updating/Removing Data"

    Private Sub AlphanumTextEditor_Leave(sender As Object, e As EventArgs) Handles TextEditor.Leave

        ' The new value is saved, then validated, then reported, so the form hears of a change
        ' only after validation. Any failure shows a modal error dialog rather than escaping
        ' the event handler.
        Try

            ' Read-only fields never write back, so converted display text cannot replace the
            ' stored value.
            If IsReadOnly Then
                Exit Sub
            End If

            ' Leading and trailing whitespace is trimmed before comparing and saving, so
            ' whitespace-only input is saved as an empty value.
            Dim mstrTextEditor_Value As String = Me.TextEditor.WindowsFormatText.Trim

            ' An unchanged value returns early, so validation does not rerun and the form is
            ' not notified.
            If mzFieldData.Value = mstrTextEditor_Value Then
                Exit Sub
            End If

            'Save the Data in the Field Data
            mzFieldData.Value = mstrTextEditor_Value

            'Perform Validation
            ValidateInIsolation()

            'Tell the Form a value has changed.
            NotifyFieldChanged()

        Catch rException As Exception

            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG035(rException, mzDisplayItem))

        End Try

    End Sub

#End Region 'Saving/Updating/Removing/Validating Data

#Region "User Experience"

    ''' <summary>
    ''' Focuses the control.
    ''' </summary>
    Public Overrides Sub Focus()

        Me.TextEditor.Focus()

    End Sub

#End Region 'User Experience

End Class
