' Date search control: it shows one date in DateEditor and converts it to and from the single
' string held in Values, through WeltavelDate. Editor changes are passed on to the base class as
' the new value string.
Imports ZalvaRen.Weltavel.Common

Public Class QueryControl_Date
  Inherits QueryControl_Base

  Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
    MyBase.New(rBrowserWindow)

    'This call is required by the designer.
    Me.InitializeComponent()

    'Add any initialization after the InitializeComponent() call.

  End Sub

  Protected Overrides Sub InitialiseControl(ByVal rFindButton As Wasp.WebButton)

  End Sub

  Public Overrides Property Values() As Strings
    Get
      ' An empty editor yields a single empty string rather than an empty list.
      If DateEditor.Value Is Nothing Then
        Return New Strings("")
      Else
        Return New Strings(New WeltavelDate(DateEditor.Value.Value).ToString)
      End If
    End Get
    Set(ByVal Value As Strings)
      ' Only the first string is read; any further entries are ignored.
      DateEditor.Value = New WeltavelDate(Value(0)).ToDate()
    End Set
  End Property

  Private Sub DateTimeComponent_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DateEditor.DateChanged
    Try
      NotifyValueChange(Values.ToString)
    Catch ex As Exception
      ' Errors are shown to the user instead of escaping the event handler.
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

End Class
