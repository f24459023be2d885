Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.Common.FieldDef.FieldType

''' <summary>
''' Time-of-day field with a Now button; field data holds the WeltavelTime string.
''' </summary>
Public Class FieldControl_Time
  Inherits FieldControl_Base

#Region " Windows Form Designer generated code "

  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
    MyBase.New(rBrowserWindow)

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

  End Sub

  'Required by the Windows Form Designer
  Friend WithEvents Timebox As WebTimeBox
  Friend WithEvents cmdNow As WebButton

  Private Sub InitializeComponent()

    MaxHeight = Height.Absolute(25)

    Timebox = New WebTimeBox(BrowserWindow)

    cmdNow = New WebButton(BrowserWindow, Nothing)
    cmdNow.Text = "Now"
    cmdNow.Margins = New Margin(5, 0, 0, 0)

    Controls.Add(Timebox)
    Controls.Add(cmdNow)
    Controls.Add(ErrorIndicator)

  End Sub

#End Region

  Private mstrInitialValue As String
  Private Const DEFAULT_WIDTH As Integer = 100 'If no width is set in DB for the control, this width is used

  'Initialise Control for the dispay item set up by developer in Weltavel
  Protected Overrides Sub InitialiseControl()
    Try
      'Set up the width in the form
      Dim lngPixelWidth As Integer = 0
      If Not mzDisplayItem Is Nothing Then
        lngPixelWidth = mzDisplayItem.ControlWidth
        Timebox.ToolTipText = mzDisplayItem.HelpText
      End If
      If lngPixelWidth <= 0 Then lngPixelWidth = DEFAULT_WIDTH
      Timebox.Width = Width.Absolute(lngPixelWidth * 1.17F)

      'Set to the current value in the fielddata object
      SetDisplayValue()

      'If fielddata has changed between read-only-ness from last form load,
      'Revalidate the form
      If mzFieldData.IsChanged() Then
        ValidateInIsolation()
      End If

    Catch ex As FieldControl_InitializeException
      Throw

    Catch ex As System.Exception
      Throw New FieldControl_InitializeException(MyBase.GetType, "Error Initialising Time Control", ex.ToString)
    End Try
  End Sub

  'Set the control value and display value to information in FieldData
  Protected Overrides Sub SetDisplayValue()
    If mzFieldData.Value = "" Then
      ' Empty data is not parsed; a default WeltavelTime is used.
      TimeBoxValue = New WeltavelTime()
    Else
      Try
        TimeBoxValue = New WeltavelTime(mzFieldData.Value)
      Catch ex As System.Exception
        Throw New FieldControl_InitializeException(Me.GetType, $"Error setting value in Time control. Value: '{mzFieldData.Value}'", ex.ToString)
      End Try
    End If
  End Sub


  'Set control to ReadOnly mode if mblnReadOnly has been set
  Protected Overrides Sub SetReadOnly()

    If IsReadOnly Then
      Timebox.ReadOnly = True
      cmdNow.Visible = False
    Else
      Timebox.ReadOnly = False
      cmdNow.Visible = True
    End If
    ' Read-only hides the Now button and also disables it.
    cmdNow.Enabled = Not IsReadOnly
  End Sub

  Protected Overrides Sub SetMandatory()
    SetMandatoryIndicator(mblnMandatory AndAlso mzFieldData.Value = "")
  End Sub

  Protected Overrides Sub SetThresholdColour(rzThresholdColours As ThresholdColours)
    Timebox.FieldStyle = GetFieldStyle(rzThresholdColours)
  End Sub
  'Occurs when time has been updates
  Private Sub DateTime_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timebox.TimeChanged
    Try
      CheckForChangeAndNotify()
    Catch ex As System.Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
    End Try
  End Sub

  Public Sub CheckForChangeAndNotify()
    If IsReadOnly Then Exit Sub

    ' Compares string forms, so an unchanged time is not revalidated.
    If mzFieldData.Value = TimeBoxValue.ToString() Then Exit Sub

    mzFieldData.Value = TimeBoxValue.ToString

    ValidateInIsolation()
    NotifyFieldChanged()

  End Sub

  Public Property TimeBoxValue As WeltavelTime
    Get
      ' The box value is empty when no time is entered; that gives WeltavelTime("").
      Dim ltmNullable As DateTime? = Timebox.Value

      If ltmNullable.HasValue Then
        Return New WeltavelTime(ltmNullable.Value)
      Else
        Return New WeltavelTime("")
      End If
    End Get
    Set
      If Value.IsNull Then
        Timebox.Value = CType(Nothing, Date?)
      Else
        ' Only hours and minutes are kept, on the date 1/1/0001; for example 14:37:52 becomes
        ' 14:37.
        Timebox.Value = New Date(1, 1, 1, Value.Hours, Value.Minutes, 0)
      End If
    End Set
  End Property

  Private Sub cmdNow_Click(sender As Object, e As EventArgs) Handles cmdNow.Clicked
    Try
      ' Uses the browser window's local time. The box is set first, the change check copies it
      ' to the field data, and then the box is refreshed from it.
      TimeBoxValue = New WeltavelTime(BrowserWindow.LocalDateTime)
      CheckForChangeAndNotify()
      SetDisplayValue()
    Catch ex As System.Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
    End Try
  End Sub
  Public Overrides Sub Focus()
    Timebox.Focus()
  End Sub

End Class
