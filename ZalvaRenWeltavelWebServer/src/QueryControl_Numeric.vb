' Numeric search control for binary, hex, integer and float fields. Values hands out and accepts
' plain decimal text, while the text box shows the number in the field's own base, and GetValue
' does the conversion back. The value is reported to the base class when the editor loses focus,
' not on each keystroke.
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' Numeric search criteria control
''' </summary>
Partial Public Class QueryControl_Numeric
  Inherits QueryControl_Base

  Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
    MyBase.New(rBrowserWindow)

    'This call is required by the designer.
    Me.InitializeComponent()

    'Add any initialization after the InitializeComponent() call.

  End Sub

  Protected Overrides Sub InitialiseControl(ByVal rFindButton As Wasp.WebButton)
    TextEditor.EnterButton = rFindButton
    ' Clears any earlier text each time the control is set up.
    TextEditor.Text = ""
  End Sub

  Public Overrides Property Values() As Strings
    Get
      Return New Strings(GetValue())
    End Get
    Set(ByVal Value As Strings)

      Select Case FieldType
        Case FieldDef.FieldType.Binary
          ' Decimal text in, binary shown: "5" is displayed as "101".
          TextBox.Text = Convert.ToString(Convert.ToInt64(Value(0)), 2)

        Case FieldDef.FieldType.Hex
          ' Decimal text in, upper-case hex shown: "255" is displayed as "FF".
          TextBox.Text = Convert.ToInt64(Value(0)).ToString("X")

        Case FieldDef.FieldType.Integer
          TextBox.Text = Value(0)

        Case FieldDef.FieldType.Float
          TextBox.Text = Value(0)

      End Select

    End Set
  End Property

  Public ReadOnly Property TextBox() As Wasp.WebTextBox
    Get
      Return TextEditor
    End Get
  End Property

  Private Sub txtValue_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextEditor.Leave
    Try
      NotifyValueChange(GetValue)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Get the value from the textbox in it's native format
  ''' </summary>
  Private Function GetValue() As String

    ' Blank text means no value, returned as an empty string.
    If TextBox.Text.Trim = "" Then
      Return ""
    End If

    Try
      Select Case FieldType
        Case FieldDef.FieldType.Binary
          ' Reverses the setter: "101" in base 2 becomes 5, returned as "5".
          Return Convert.ToInt64(TextBox.Text, 2).ToString()

        Case FieldDef.FieldType.Hex
          Return Convert.ToInt64(TextBox.Text, 16).ToString()

        Case FieldDef.FieldType.Integer
          Return CLng(TextBox.Text).ToString()

        Case FieldDef.FieldType.Float
          Return CDbl(TextBox.Text).ToString()

      End Select
    Catch ex As Exception
      ' Text that fails to parse for the field type is returned as empty instead of raising.
      Return ""
    End Try

    ' Reached only when FieldType matches none of the cases above.
    Throw New UnexpectedEnumValueException(Of FieldDef.FieldType)(FieldType)

  End Function

  Private Function IsDataFormatValid() As Boolean

    If TextBox.Text = "" Then
      Return False
    End If

    Select Case FieldType
      Case FieldDef.FieldType.Binary
        Try
          Convert.ToInt64(TextBox.Text, 2)
        Catch ex As Exception
          Return False
        End Try

      Case FieldDef.FieldType.Hex
        Try
          Convert.ToInt64(TextBox.Text, 16)
        Catch ex As Exception
          Return False
        End Try

      Case FieldDef.FieldType.Integer
        ' IsNumeric runs first, then Long.TryParse also rejects text that is numeric but not a
        ' whole number that fits in a Long.
        If IsNumeric(TextBox.Text) = False Then Return False

        Dim strValue As String = TextBox.Text
        Dim lngValue As Long = 0
        Return Long.TryParse(strValue, lngValue)

      Case FieldDef.FieldType.Float
        If IsNumeric(TextBox.Text) = False Then Return False

    End Select

    Return True
  End Function


End Class
