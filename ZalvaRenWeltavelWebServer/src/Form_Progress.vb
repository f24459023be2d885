' A modal progress dialog with a message label, a progress bar and an optional Cancel button.
' Display builds and shows it, then returns the form so the caller can keep pushing values through
' SetProgress and subscribe to its two events. Progress_Set is re-raised whenever the bar reports
' a change, and Cancelled is raised after a Cancel click has closed the dialog. Exceptions in
' either handler are shown through Form_ErrorDisplay instead of reaching the caller.
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class Form_Progress
  Inherits WebForm

  Public Event Progress_Set(ByVal sender As Object, ByVal e As EventArgs)
  Public Event Cancelled(ByVal sender As Object, ByVal e As EventArgs)

  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)

    ' This call is required by the Web Form Designer.
    MyBase.New(rBrowserWindow, LayoutType.vbox)
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
  End Sub

  Friend WithEvents Message As WebLabel
  Friend WithEvents ProgressBar As WebProgressBar
    Friend WithEvents ButtonsPanel As WebToolbar
    Friend WithEvents CancelButton As WebButton

    Private Sub InitializeComponent()

        ' Declare window properties
        Me.Modal = True

        ' Message
        Me.Message = New WebLabel(MyBase.BrowserWindow, False)
        Me.Message.Margins = New Margin(5)
        Me.Message.Width = Width.Percentage(100)
        Me.Controls.Add(Me.Message)

        ' Progress bar
        Me.ProgressBar = New WebProgressBar(MyBase.BrowserWindow)
        Me.ProgressBar.Width = Width.Percentage(100)
        Me.ProgressBar.Height = Height.Absolute(22)
        Me.Controls.Add(Me.ProgressBar)

        ' Buttons panel
        Me.ButtonsPanel = New WebToolbar(MyBase.BrowserWindow, LayoutType.hbox)
        Me.Controls.Add(Me.ButtonsPanel)

        ' Cancel button
        Me.CancelButton = New WebButton(MyBase.BrowserWindow, Nothing)
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UI = "button-cancel"
        Me.CancelButton.Margins = New Margin(5)
        Me.CancelButton.Dock = DockArea.Right
        Me.ButtonsPanel.Controls.Add(Me.CancelButton)

    End Sub

    ''' <summary>
    ''' ShowDialog gets no close callback, so the returned form is the caller's only handle for
    ''' SetProgress and the events.
    ''' </summary>
    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, ByVal rMsg As String, Optional ByVal rAllowCancel As Boolean = True) As Form_Progress

        Dim zWebForm As New Form_Progress(rBrowserWindow)
        zWebForm.Initialise(rMsg, rAllowCancel)
        zWebForm.ShowDialog(Nothing)
        Return zWebForm

    End Function

    Private Sub Initialise(ByVal rMsg As String, ByVal rAllowCancel As Boolean)

        Me.Message.Html = rMsg
        Me.CancelButton.Visible = rAllowCancel

    End Sub

    Public Sub SetProgress(ByVal rValue As Single, ByVal rProgressBarText As String)
        ' The bar's text is set before its value.
        Me.ProgressBar.Text = rProgressBarText
        Me.ProgressBar.SetProgress(rValue)
    End Sub

    Private Sub Cancel_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Clicked
        Try
            ' Close runs before Cancelled is raised, so listeners see the dialog already closed.
            Me.Close()
            RaiseEvent Cancelled(Me, New EventArgs())
        Catch zexception As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(zexception))
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the bar's ProgressSet as this form's Progress_Set, with the form rather than the
    ''' bar as sender.
    ''' </summary>
    Private Sub ProgressBar_ProgressSet(ByVal sender As Object, ByVal e As System.EventArgs) Handles ProgressBar.ProgressSet
        Try
            RaiseEvent Progress_Set(Me, New EventArgs())
        Catch zException As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(zException))
        End Try
    End Sub

End Class
