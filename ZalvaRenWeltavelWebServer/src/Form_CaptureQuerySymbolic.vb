' Shows a modal dialog that asks the user for the value of a query symbolic and returns it through
' a callback. DisplayModal builds the form and calls Initialise, which picks an input control by
' the symbolic's type and adds it as the first child of pnlQueryControl. It then stores the
' callback and shows the dialog. OK runs IsValueValid before closing. On close, FormClosed calls
' GetValue only when the result is OK. GetValue and IsValueValid both read the input control at
' index zero of pnlQueryControl.
Option Explicit On
Option Strict On

Imports ZalvaRen.Wasp

Public Class Form_CaptureQuerySymbolic
  Inherits WebForm

#Region " Windows Form Designer generated code "

  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)

    MyBase.New(rBrowserWindow, LayoutType.VBox)

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

  End Sub

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  Friend WithEvents pnlDetails As WebContainer
  Friend WithEvents lblPrompt As WebLabel
  Friend WithEvents pnlButtons As WebToolbar
  Friend WithEvents cmdCancel As WebButton
  Friend WithEvents cmdOK As WebButton
  Friend WithEvents pnlQueryControl As WebContainer
  Private Sub InitializeComponent()

    Me.Modal = True
    Me.Maximizable = False
    Me.ResizableEdges = PanelEdge.None
    Me.IconCls = "weltavel-icon-querySymbolic"
    Me.pnlDetails = New WebContainer(Me.BrowserWindow, LayoutType.Auto)
    Me.lblPrompt = New WebLabel(Me.BrowserWindow, False)
    Me.lblPrompt.Margins = New Margin(10, 5)
    Me.lblPrompt.Width = Width.Percentage(100)
    Me.pnlDetails.Controls.Add(Me.lblPrompt)
    Me.pnlQueryControl = New WebContainer(Me.BrowserWindow, LayoutType.VBox)
    Me.pnlDetails.Controls.Add(Me.pnlQueryControl)
    Me.pnlButtons = New WebToolbar(Me.BrowserWindow, LayoutType.HBox)
    Me.pnlButtons.Width = Width.Percentage(100)
    Me.pnlButtons.Pack = LayoutPack.End
    Me.cmdOK = New WebButton(Me.BrowserWindow, Nothing)
    Me.cmdOK.UI = "button-action"
    Me.cmdOK.Text = "Ok"
    Me.pnlButtons.Controls.Add(Me.cmdOK)
    Me.cmdCancel = New WebButton(Me.BrowserWindow, Nothing)
    Me.cmdCancel.Text = "Cancel"
    Me.cmdCancel.UI = "button-cancel"
    Me.pnlButtons.Controls.Add(Me.cmdCancel)
    Me.pnlDetails.Controls.Add(Me.pnlButtons)
    Me.Controls.Add(Me.pnlDetails)

  End Sub

#End Region

  ''' <summary>
  ''' Callback signature: the caller gets the dialog result and the entered value as a string, which
  ''' is empty unless the result is OK.
  ''' </summary>
  Public Delegate Sub Form_CaptureQuerySymbolic_Closed(ByVal rResult As DialogResult, ByVal rSymbolicValue As String)
  Private mModalCallback As Form_CaptureQuerySymbolic_Closed

  ''' <summary>
  ''' Set by Initialise; GetValue and IsValueValid switch on its Type, so Initialise must run before
  ''' the user can press OK.
  ''' </summary>
  Private mzSymbolic As Common.QuerySymbolic

  Public Shared Sub DisplayModal(rBrowserWindow As WebBrowserWindow, ByVal rzSymbolic As Common.QuerySymbolic, rSymbolicValue As String, ByVal rModalCallback As Form_CaptureQuerySymbolic_Closed)

  Dim lForm As Form_CaptureQuerySymbolic

    lForm = New Form_CaptureQuerySymbolic(rBrowserWindow)

    ' Initialise has to run before the focus call below, because that call reads the control
    ' Initialise adds at index zero.
    lForm.Initialise(rzSymbolic, rSymbolicValue)

    lForm.mModalCallback = rModalCallback

    ' FormClosed is the close handler, so the stored callback is invoked from there rather than
    ' here.
    lForm.ShowDialog(AddressOf lForm.FormClosed)

    'Focus on the first control if there is one
    lForm.pnlQueryControl.Controls(0).Focus()

  End Sub


  Private Sub FormClosed(ByVal sender As Object, ByVal result As DialogResult)

    ' The value is read only on OK, after validation; on any other result the callback receives
    ' an empty string.
    If mModalCallback IsNot Nothing Then mModalCallback.Invoke(result, If(result = DialogResult.OK, GetValue(), ""))

  End Sub


  Public Sub Initialise(ByVal rzSymbolic As Common.QuerySymbolic, ByVal rstrValue As String)

    mzSymbolic = rzSymbolic

    Me.Title = "Enter symbolic '" & rzSymbolic.Name & "'"

    ' An empty prompt falls back to a generated message built from the symbolic's name.
    If rzSymbolic.UserPrompt <> "" Then
      Me.lblPrompt.Html = rzSymbolic.UserPrompt
    Else
      Me.lblPrompt.Html = "Enter a value for '" & rzSymbolic.Name & "'"
    End If

    Select Case rzSymbolic.Type

      ' Flag and Decimal share a plain text box; their numeric form is checked only in
      ' IsValueValid.
      Case Common.QuerySymbolic.SymbolicType.Text,
           Common.QuerySymbolic.SymbolicType.Flag,
           Common.QuerySymbolic.SymbolicType.Decimal

      Dim lTextBox As WebTextBox

        lTextBox = New WebTextBox(Me.BrowserWindow, WebTextBox.TextboxType.Normal)
        lTextBox.Margins = New Margin(10, 5)
        lTextBox.Text = rstrValue
        ' Pressing Enter triggers cmdOK, so it goes through the same validation as a click.
        lTextBox.EnterButton = Me.cmdOK
        Me.pnlQueryControl.Controls.Add(lTextBox)

      Case Common.QuerySymbolic.SymbolicType.Date,
           Common.QuerySymbolic.SymbolicType.kDateTime

      Dim lQueryControl_DateTime As QueryControl_DateTime

        lQueryControl_DateTime = New QueryControl_DateTime(Me.BrowserWindow)
        lQueryControl_DateTime.Margins = New Margin(10, 5)

        If rzSymbolic.Type = Common.QuerySymbolic.SymbolicType.Date Then
          lQueryControl_DateTime.Initialise("", "", Common.FieldDef.FieldType.Date, Nothing)
          ' There is no Try here, so a non-empty value that CDate cannot parse throws out of
          ' Initialise.
          If rstrValue <> "" Then lQueryControl_DateTime.Values = New Common.Strings(New Common.WeltavelDate(CDate(rstrValue)).ToString)
        Else
          lQueryControl_DateTime.Initialise("", "", Common.FieldDef.FieldType.DateTime, Nothing)
          If rstrValue <> "" Then
            Try
              ' Parse failures are swallowed and leave the control with no value, which
              ' IsValueValid then reports as "No date selected".
              lQueryControl_DateTime.Values = New Common.Strings(New Common.WeltavelDateTime(CDate(rstrValue)).ToString(Common.WeltavelDateTime.TimeZoneMode.Universal))
            Catch ex As Exception
              'Do nowt
            End Try
          End If
        End If

        Me.pnlQueryControl.Controls.Add(lQueryControl_DateTime)

    End Select

  End Sub


  Private Function GetValue() As String

  Dim lTextBox As WebTextBox
  Dim lQueryControl_DateTime As QueryControl_DateTime

    Select Case mzSymbolic.Type

      Case Common.QuerySymbolic.SymbolicType.Text
        lTextBox = DirectCast(Me.pnlQueryControl.Controls(0), WebTextBox)
        Return lTextBox.Text.Trim

      Case Common.QuerySymbolic.SymbolicType.Flag
        lTextBox = DirectCast(Me.pnlQueryControl.Controls(0), WebTextBox)
        ' The text is normalised through Long, so " 42 " comes back as "42". Fractional text is
        ' rounded by CLng, so "2.5" becomes "2".
        Return CStr(CLng(lTextBox.Text))

      Case Common.QuerySymbolic.SymbolicType.Decimal
        lTextBox = DirectCast(Me.pnlQueryControl.Controls(0), WebTextBox)
        ' The text is normalised through Double, so "1.50" comes back as "1.5".
        Return CStr(CDbl(lTextBox.Text))

      Case Common.QuerySymbolic.SymbolicType.Date
        lQueryControl_DateTime = DirectCast(Me.pnlQueryControl.Controls(0), QueryControl_DateTime)
        Return CStr(CDate(lQueryControl_DateTime.Values(0)))

      Case Common.QuerySymbolic.SymbolicType.kDateTime
        lQueryControl_DateTime = DirectCast(Me.pnlQueryControl.Controls(0), QueryControl_DateTime)
        ' The stored value is converted back to local time, reversing the universal form set in
        ' Initialise.
        Return CStr(CDate(lQueryControl_DateTime.Values(0)).ToLocalTime)

      Case Else
        Throw New Common.UnexpectedEnumValueException(Of Common.QuerySymbolic.SymbolicType)(mzSymbolic.Type)

    End Select

  End Function


  ''' <summary>
  ''' On bad input it shows a message, refocuses the offending control and returns False, so
  ''' cmdOK_Clicked leaves the dialog open. Text input is never rejected.
  ''' </summary>
  Private Function IsValueValid() As Boolean

  Dim lTextBox As WebTextBox
  Dim llngValue As Long
  Dim ldblValue As Double
  Dim lQueryControl_DateTime As QueryControl_DateTime

    Select Case mzSymbolic.Type

      Case Common.QuerySymbolic.SymbolicType.Text
        'All strings are valid

      Case Common.QuerySymbolic.SymbolicType.Flag
        lTextBox = DirectCast(Me.pnlQueryControl.Controls(0), WebTextBox)
        Try
          llngValue = CLng(lTextBox.Text)
        Catch ex As Exception
          Me.BrowserWindow.MsgBox("Invalid symbolic value", "Invalid value - must be an integer")
          lTextBox.Focus()
          Return False
        End Try

      Case Common.QuerySymbolic.SymbolicType.Decimal
        lTextBox = DirectCast(Me.pnlQueryControl.Controls(0), WebTextBox)
        Try
          ldblValue = CDbl(lTextBox.Text)
        Catch ex As Exception
          Me.BrowserWindow.MsgBox("Invalid symbolic value", "Invalid value - must be a floating point number")
          lTextBox.Focus()
          Return False
        End Try

      Case Common.QuerySymbolic.SymbolicType.Date,
           Common.QuerySymbolic.SymbolicType.kDateTime
        lQueryControl_DateTime = DirectCast(Me.pnlQueryControl.Controls(0), QueryControl_DateTime)
        ' An empty Values list means nothing was chosen; this check guards the Values(0) read in
        ' GetValue.
        If lQueryControl_DateTime.Values.Count = 0 Then
          Me.BrowserWindow.MsgBox("Invalid symbolic value", "No date selected")
          lQueryControl_DateTime.Focus()
          Return False
        End If

    End Select
    Return True

  End Function


  Private Sub cmdOK_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Clicked

    Try

      ' Validation comes before setting DialogResult, so invalid input never closes the form or
      ' reaches the callback.
      If Not IsValueValid() Then Exit Sub

      'All ok, so close the form saying OK
      Me.DialogResult = DialogResult.OK
      Me.Close()

    Catch ex As Exception

      ' Any exception is shown in the error dialog and the form stays open.
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, Common.WeltavelError.CIM001(ex))

    End Try

  End Sub

  Private Sub cmdCancel_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Clicked

    Try

      ' With Cancel as the result, FormClosed skips GetValue and passes an empty string to the
      ' callback.
      Me.DialogResult = DialogResult.Cancel
      Me.Close()

    Catch ex As Exception

      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, Common.WeltavelError.CIM001(ex))

    End Try

  End Sub

End Class
