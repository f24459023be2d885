' Time search control: TimeEditor holds a time of day, and Values converts it to and from one
' string through WeltavelTime. Each change in the editor is reported to the base class.
Imports ZalvaRen.Weltavel.Common

Public Class QueryControl_Time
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
      If TimeEditor.Value Is Nothing Then
        Return New Strings("")
      Else
        ' The editor's DateTime is passed whole; WeltavelTime supplies the string form.
        Return New Strings(New WeltavelTime(TimeEditor.Value.Value).ToString)
      End If
    End Get
    Set(ByVal Value As Strings)
      Dim ciTime As New WeltavelTime(Value(0))

      ' Only hours, minutes and seconds are carried over; the date part is a fixed day, so it
      ' plays no role in the value.
      TimeEditor.Value = New DateTime(1970, 1, 1, ciTime.Hours, ciTime.Minutes, ciTime.Seconds)
    End Set
  End Property

  Private Sub DateTimeComponent_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimeEditor.TimeChanged
    Try
      NotifyValueChange(Values.ToString)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub
End Class
