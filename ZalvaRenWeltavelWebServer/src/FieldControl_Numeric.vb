Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.Common.FieldDef.FieldType

''' <summary>
''' Text box for Binary, Hex, Integer and Float fields. Field data always holds the decimal form,
''' the box shows the raw form while editing, and shows the qualifier-formatted form otherwise.
''' </summary>
Public Class FieldControl_Numeric
  Inherits FieldControl_Base
#Region " Windows Form Designer generated code "

  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
    MyBase.New(rBrowserWindow)

    'This call is required by the Windows.Forms Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

  End Sub

  'Required by the Windows.Forms Form Designer
  Friend WithEvents TextEditor As WebTextBox

  Private Sub InitializeComponent()
    MaxHeight = Height.Absolute(25)

    TextEditor = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.NumericField)
    Controls.Add(TextEditor)
    Controls.Add(ErrorIndicator)

  End Sub

#End Region

  ''' <summary>
  ''' For Binary and Hex this is in that base; for example a stored "255" is held here as "FF".
  ''' </summary>
  Private mstrRawValue As String 'The unformatted string navigated directly from field data
  ''' <summary>
  ''' Holds the raw text, not the formatted text, so it matches what Enter puts into the box.
  ''' </summary>
  Private mstrLastValue As String '(Stored so focus leave event doesn't pick up if field value hasn't changed)
  Private Const DEFAULT_WIDTH As Integer = 100 'If no width is set in DB for the control, this width is used

  'Initialise Control for the dispay item set up by developer in Weltavel
  Protected Overrides Sub InitialiseControl()
    Try
      'Set up the width in the form
      Dim lngPixelWidth As Integer = 0
      If Not mzDisplayItem Is Nothing Then
        lngPixelWidth = mzDisplayItem.ControlWidth
        TextEditor.ToolTipText = mzDisplayItem.HelpText
      End If
      If lngPixelWidth <= 0 Then lngPixelWidth = DEFAULT_WIDTH
      ' The width is scaled by 1.17, so the default 100 becomes 117.
      TextEditor.Width = Width.Absolute(lngPixelWidth * 1.17F)

      'Set to the current value in the fielddata object
      SetDisplayValue()

      'If fielddata has changed between read-only-ness from last form load,
      'Revalidate the form
      If mzFieldData.IsChanged() Then
        ValidateInIsolation()
      End If

    Catch ex As FieldControl_InitializeException
      ' Rethrown as is so the exception is not wrapped a second time below.
      Throw

    Catch ex As System.Exception
      Throw New FieldControl_InitializeException(MyBase.GetType, "Error Initialising Numeric Control", ex.ToString)
    End Try
  End Sub

  'Set the control value and display value to information in FieldData
  Protected Overrides Sub SetDisplayValue()
    Try
      'Get the raw stirng value in raw format
      If mzFieldData.Value = "" Then
        mstrRawValue = ""
      Else
        Select Case mzFieldDef.Type
          Case FieldDef.FieldType.Binary
            ' Stored decimal is shown in base 2; for example "10" becomes "1010".
            mstrRawValue = Convert.ToString(Convert.ToInt64(mzFieldData.Value), 2)
          Case FieldDef.FieldType.Hex
            mstrRawValue = Convert.ToInt64(mzFieldData.Value).ToString("X") 'Hex Digits should always be uppercase
          Case FieldDef.FieldType.Integer
            mstrRawValue = mzFieldData.Value
          Case FieldDef.FieldType.Float
            mstrRawValue = mzFieldData.Value
        End Select
      End If

      ' Baseline for the first Leave, so leaving without typing makes no change.
      mstrLastValue = mstrRawValue

      'If value in FieldData is valid for type of field, then set display to user formatted (qualifier) value
      If IsDataFormatValid() Then DisplayFormattedValue()

    Catch ex As System.Exception
      Throw New FieldControl_InitializeException(MyBase.GetType, "Error Setting Value In Numeric Control. Value being set:'" & mzFieldData.Value & "'", ex.ToString)

    End Try
  End Sub

  'Is raw data displayed into textbox correct for Raw format type?  (ie will it convert without errors?)
  Private Function IsDataFormatValid() As Boolean
    ' Empty counts as valid; a blank mandatory field is flagged by SetMandatory instead.
    If mstrRawValue = "" Then Return True
    'Get raw string from value
    Select Case mzFieldDef.Type
      Case FieldDef.FieldType.Binary
        Try
          Convert.ToInt64(mstrRawValue, 2)
        Catch ex As System.Exception
          Return False
        End Try
      Case FieldDef.FieldType.Hex
        Try
          Convert.ToInt64(mstrRawValue, 16)
        Catch ex As System.Exception ' Throws Conversion error if invalid string is sent
          Return False
        End Try
      Case FieldDef.FieldType.Integer
        If Not IsNumeric(mstrRawValue) Then
          Return False
        End If
        Dim llngValue As Long = 0
        ' IsNumeric alone would pass "1.5" or values beyond the Long range; TryParse rejects both.
        Return Long.TryParse(mstrRawValue, llngValue)
      Case FieldDef.FieldType.Float
        If Not IsNumeric(mstrRawValue) Then
          Return False
        End If
    End Select
    Return True
  End Function
  'Return a value formatted according to the qualifier value for the field.
  Private Function GetFormattedValue() As String
    If mstrRawValue = "" Then Return ""

    Select Case mzFieldDef.Type
      Case FieldDef.FieldType.Binary
        ' Base-2 text is turned back into decimal before formatting, so the formatter always
        ' receives decimal.
        Return FormDisplayItem.GetFieldValueFormatted_Binary(Convert.ToInt64(mstrRawValue, 2).ToString)
      Case FieldDef.FieldType.Hex
        Return mzDisplayItem.GetFieldValueFormatted_Hex(Convert.ToInt64(mstrRawValue, 16).ToString, "")
      Case FieldDef.FieldType.Integer
        Return mzDisplayItem.GetFieldValueFormatted_Integer(mstrRawValue, "")
      Case FieldDef.FieldType.Float
        Return mzDisplayItem.GetFieldValueFormatted_Float(mstrRawValue, "")
      Case Else
        ' Any type other than the four numeric ones is an error here.
        Throw New UnexpectedEnumValueException(Of FieldDef.FieldType)(mzFieldDef.Type)
    End Select
  End Function

  'Display the formatted value in the textbox
  Private Sub DisplayFormattedValue()
    TextEditor.TextAlign = TextAlignment.Right
    TextEditor.Text = GetFormattedValue()
  End Sub

  'Set control to ReadOnly mode if mblnReadOnly has been set
  Protected Overrides Sub SetReadOnly()

    If IsReadOnly Then
      TextEditor.ReadOnly = True
    Else 'Editable
      TextEditor.ReadOnly = False
    End If
  End Sub

  Protected Overrides Sub SetMandatory()
    SetMandatoryIndicator(mblnMandatory AndAlso mzFieldData.Value = "")
  End Sub

  Protected Overrides Sub SetThresholdColour(rzThresholdColours As ThresholdColours)
    TextEditor.FieldStyle = GetFieldStyle(rzThresholdColours)
  End Sub

  'Numeric has lost focus. Set raw value from the text, and then display the formatted value.
  'If the qualifier value has been changed, and the Textbox leaves focus, the change will be lost
  'but the Textbox will display the value formatted according to the current qualifier.
  Private Sub NumericBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextEditor.Leave

    Try
      ' Read-only fields only redisplay; field data is never changed.
      If IsReadOnly Then
        TextEditor.TextAlign = TextAlignment.Right
        DisplayFormattedValue()
      Else
        mstrRawValue = TextEditor.Text.Trim 'Get the current value from the textbox
        ' Invalid text stays as typed so the user can correct it.
        If IsDataFormatValid() Then DisplayFormattedValue() 'If data is valid then redisplay it formatted. If invalid then leave as is
        ' Compares trimmed raw text, so added spaces alone count as no change.
        If mstrRawValue = mstrLastValue Then Exit Sub 'Field has not been changed since last leave event
        mstrLastValue = mstrRawValue
        mblnIsValidInIsolation = True
        ValidationText = ""

        'Convert the current raw value to lower possible value (eg: hex to decimal, binary to decimal) as need be to store in the form data.
        'Note: data is NOT stored in formatted value. It is ALWAYS stored in value specified in DB (as eg: decimal for integer and hex fields)
        'It is the fieldcontrol's responsibility to convert back to the original format.
        Dim lzNewFieldData As New FieldData(mzFieldData.SerializeObject)
        If mstrRawValue = "" Then
          lzNewFieldData.Value = ""
        Else
          If IsDataFormatValid() Then

            Select Case mzFieldDef.Type
              Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hex, FieldDef.FieldType.Binary
                Dim llngLowerRepresentation As Long
                Select Case mzFieldDef.Type
                  Case FieldDef.FieldType.Integer
                    ' CLng cannot fail here because Long.TryParse already accepted the text.
                    llngLowerRepresentation = CLng(mstrRawValue)
                  Case FieldDef.FieldType.Binary
                    llngLowerRepresentation = Convert.ToInt64(mstrRawValue, 2)
                  Case FieldDef.FieldType.Hex
                    llngLowerRepresentation = Convert.ToInt64(mstrRawValue, 16)
                End Select
                lzNewFieldData.Value = llngLowerRepresentation.ToString
                ValidateInIsolation(lzNewFieldData)
              Case FieldDef.FieldType.Float
                ' Stored through Double.ToString, so "1.50" is saved as "1.5".
                lzNewFieldData.Value = (Convert.ToDouble(mstrRawValue)).ToString
                ValidateInIsolation(lzNewFieldData)
            End Select
          Else
            lzNewFieldData.Value = mstrRawValue ' Must set the form data so it can be error checked.
            Select Case mzFieldDef.Type
              Case FieldDef.FieldType.Binary
                ValidationText = mstrRawValue & " is not a valid binary number"
              Case FieldDef.FieldType.Hex
                ValidationText = mstrRawValue & " is not a valid hexadecimal number"
              Case FieldDef.FieldType.Integer
                ValidationText = mstrRawValue & " is not a valid integer"
              Case FieldDef.FieldType.Float
                ValidationText = mstrRawValue & " is not a valid floating point number"
            End Select
            mblnIsValidInIsolation = False
          End If
        End If
        'Set the FieldData value. Field has been validated.
        If mblnIsValidInIsolation Then
          mzFieldData.Value = lzNewFieldData.Value
        End If

        ' Runs even for invalid input so the form can show ValidationText.
        NotifyFieldChanged()
      End If
    Catch ex As System.Exception
      ' Errors are shown to the user instead of leaving the event handler.
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
    End Try


  End Sub

  Private Sub TextEditor_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextEditor.Enter
    Try
      'Switch to raw data numeric entry when the text field gets focus in edit mode
      'If it is simply display of numeric, format as per qualifier.
      TextEditor.TextAlign = TextAlignment.Left
      ' Editing is done in the raw form, left-aligned, and Leave compares against this text.
      TextEditor.Text = mstrRawValue
    Catch ex As System.Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub
  Public Overrides Sub Focus()
    TextEditor.Focus()
  End Sub


End Class
