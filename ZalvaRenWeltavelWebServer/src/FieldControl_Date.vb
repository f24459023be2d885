' Sizes a date picker from the display item, with a default width of 100 that scales to 117. It
' loads the picker from the field value and writes each date change back. SetDisplayValue converts
' the stored string to a WeltavelDate for the picker. The DateChanged handler goes the other way
' through DateBoxValue, storing ToString of the picked date, then validating and notifying
' watchers. DateBoxValue converts between the picker's nullable value and WeltavelDate.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

''' <summary>
''' Date picker. The field value holds the string form of a WeltavelDate, or "" when no date is set.
''' </summary>
Public Class FieldControl_Date
    Inherits FieldControl_Base

    Private Const DEFAULT_WIDTH As Integer = 100

    Private mstrInitialValue As String

    '=====================================================

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)

        MyBase.New(rBrowserWindow)

        InitializeComponent()

    End Sub

#Region " Component Designer generated code "

    Private Sub InitializeComponent()

        'NOTE: The following procedure is required by the Web Form Designer
        Me.MaxHeight = Height.Absolute(25) 'makes control exact height

        '
        'Datebox
        '
        Me.Datebox = New WebDateBox(Me.BrowserWindow)
        Me.Controls.Add(Me.Datebox)
        Me.Controls.Add(Me.ErrorIndicator)

    End Sub
    Friend WithEvents Datebox As WebDateBox

#End Region

    Protected Overrides Sub InitialiseControl()

        Try

            Dim lintCtrlWidth As Integer = 0

            If (Not Me.mzDisplayItem Is Nothing) Then
                lintCtrlWidth = Me.mzDisplayItem.ControlWidth
                Me.Datebox.ToolTipText = Me.mzDisplayItem.HelpText
            End If

            If lintCtrlWidth <= 0 Then lintCtrlWidth = DEFAULT_WIDTH
            Me.Datebox.Width = Width.Absolute(CInt(lintCtrlWidth * 1.17F))

            ' The picker is filled before validation, so a pending edit shows both its date and
            ' its error state.
            Me.SetDisplayValue()

            If Me.mzFieldData.IsChanged Then
                Me.ValidateInIsolation()
            End If

        Catch ex As FieldControl_InitializeException
            ' Parse failures from SetDisplayValue are already of this type, so they are passed on
            ' without being wrapped again.
            Throw
        Catch ex As Exception

            Throw New FieldControl_InitializeException(Me.GetType(),
                                                       "Error Initialising Date Control",
                                                       ex.ToString)

        End Try

    End Sub

    Protected Overrides Sub SetDisplayValue()

        If Me.mzFieldData.Value = "" Then
            Me.DateBoxValue = Nothing
        Else
            Try
                Me.DateBoxValue = New WeltavelDate(Me.mzFieldData.Value)
            Catch ex As Exception
                ' A stored string that WeltavelDate cannot parse is reported with the offending
                ' value.
                Throw New FieldControl_InitializeException(Me.GetType(),
                                                          $"Error setting value in Date control. Value: ' {Me.mzFieldData.Value}'",
                                                                 ex.ToString)
            End Try
        End If

    End Sub

    Protected Overrides Sub SetReadOnly()

        If Me.IsReadOnly Then
            Me.Datebox.ReadOnly = True
        Else
            Me.Datebox.ReadOnly = False
        End If

    End Sub

    Protected Overrides Sub SetMandatory()

        Me.SetMandatoryIndicator(Me.mblnMandatory AndAlso (Me.mzFieldData.Value = ""))

    End Sub

    Protected Overrides Sub SetThresholdColour(ByVal rzThresholdColours As ThresholdColours)

        Me.Datebox.FieldStyle = Me.GetFieldStyle(rzThresholdColours)

    End Sub

    ''' <summary>
    ''' Despite its name, this handler runs on DateChanged, so each date picked is written through
    ''' at once rather than on leaving the control.
    ''' </summary>
    Private Sub DateTime_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles Datebox.DateChanged

        Try
            CheckForChangeAndNotify()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG035(ex, Me.mzDisplayItem)) 'Exception interacting with controls on the screen.

        End Try
    End Sub

    Public Sub CheckForChangeAndNotify()

        If Me.IsReadOnly Then Exit Sub

        ' The comparison uses the same string form that is stored, so choosing the date that is
        ' already stored does nothing.
        If Me.mzFieldData.Value = Me.DateBoxValue.ToString() Then Exit Sub

        Me.mzFieldData.Value = Me.DateBoxValue.ToString()
        Me.ValidateInIsolation()
        Me.NotifyFieldChanged()

    End Sub

    Public Property DateBoxValue As WeltavelDate
        Get
            ' The picker holds a nullable value. An empty picker gives Nothing here.
            If Me.Datebox.Value.HasValue Then Return New WeltavelDate(Me.Datebox.Value.Value)
            Return Nothing
        End Get
        Set(ByVal value As WeltavelDate)
            ' A date whose IsNull is true clears the picker. Otherwise the picker receives the
            ' date from ToDate.
            If value.IsNull Then
                Me.Datebox.Value = Nothing
            Else
                Me.Datebox.Value = value.ToDate()
            End If
        End Set
    End Property

    Public Overrides Sub Focus()
        Me.Datebox.Focus()
    End Sub

End Class
