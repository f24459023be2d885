' Date-and-time search control: DateTimeEditor holds the value, and Values converts it to and from
' one string through WeltavelDateTime, treating the editor's time as local in both directions.
' Each editor change is reported to the base class.
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' DateTime search criteria control
''' </summary>
Public Class QueryControl_DateTime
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
      If DateTimeEditor.Value Is Nothing Then
        Return New Strings("")
      Else
        ' Local mode here must match the mode used in the setter, or a value written and read back
        ' would shift by the time zone offset.
        Return New Strings(New WeltavelDateTime(DateTimeEditor.Value.Value, WeltavelDateTime.TimeZoneMode.Local).ToString)
      End If
    End Get
    Set(ByVal Value As Strings)
      ' Only Value(0) is used.
      DateTimeEditor.Value = New WeltavelDateTime(Value(0)).ToDateAndTime(WeltavelDateTime.TimeZoneMode.Local)
    End Set
  End Property

  Private Sub DateTimeComponent_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DateTimeEditor.DateTimeChanged
    Try
      NotifyValueChange(Values.ToString)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

End Class
