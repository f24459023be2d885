Partial Public Class FieldControl_AlphanumSingleLine
  Inherits FieldControl_Base

  Friend WithEvents TextEditor As ZalvaRen.Wasp.WebTextBox

  Private Sub InitializeComponent()
    Me.MaxHeight = ZalvaRen.Wasp.Height.Absolute(25)
    Me.TextEditor = New ZalvaRen.Wasp.WebTextBox(Me.BrowserWindow, ZalvaRen.Wasp.WebTextBox.TextboxType.SingleLine)
    Me.Controls.Add(Me.TextEditor)
    Me.Controls.Add(Me.ErrorIndicator)
  End Sub

End Class
