' Shows a boolean field as three radio buttons keyed "1", "0" and "-1" (Yes, No, Undecided), whose
' captions can be replaced from the display item's comma-separated control format. SetDisplayValue
' clears unrecognised values, records the current tri-state as the baseline and selects the
' matching button. Leaving the set or changing its selection runs CheckForChangeAndNotify, which
' writes the chosen key into the field data, validates it and raises FieldChanged. When the base
' cross-field checks mark the field mandatory, SetMandatory hides the Undecided button and shows
' the red indicator while the value is still undecided.
Option Explicit On 
Option Strict On

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp


Public Class FieldControl_Boolean
    Inherits FieldControl_Base

    Private mblnInternalChange As Boolean = False

    Private mzInitialValue As ge_TriState

    Private mintWidthOfYesNo As Integer ' width of yes/no
    Private Const DEFAULT_WIDTH As Integer = 80

    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        Me.InitializeComponent()
    End Sub


    Friend WithEvents RadioButtons As Wasp.WebRadioButtonSet

    Private Sub InitializeComponent()
        MaxHeight = Wasp.Height.Absolute(SINGLE_LINE_HEIGHT)

        RadioButtons = New WebRadioButtonSet(BrowserWindow)
        Controls.Add(RadioButtons)
        RadioButtons.AddItem(Id, "1", "Yes")
        RadioButtons.Controls(0).Margins = New Margin(0, 0, 5, 0)
        RadioButtons.AddItem(Id, "0", "No")
        RadioButtons.Controls(1).Margins = New Margin(0, 0, 5, 0)
        RadioButtons.AddItem(Id, "-1", "Undecided")
        RadioButtons.Controls(2).Margins = New Margin(0, 0, 5, 0)

        RadioButtons.FocusEventsEnabled = True
        Controls.Add(Me.ErrorIndicator)
    End Sub

    ' Set layout to display the specified etc
    Protected Overrides Sub InitialiseControl()
        Dim lintControlWidth As Integer
        Try
            ' get the control width
            lintControlWidth = 0
            If Not mzDisplayItem Is Nothing Then
                lintControlWidth = mzDisplayItem.ControlWidth

                If mzDisplayItem.ControlFormat <> "" Then
                    ' The control format is the text for the three choices, yes, no, and no selection.
                    ' The format would be for example. Yes,No,Un-decided
                    Dim lzFormat As New Common.Strings(mzDisplayItem.ControlFormat)

                    ' Change text of yes, no and undecided for Boolean.

                    Dim lintSelIndex As Integer
                    ' Only as many captions as the format supplies are replaced, up to three:
                    ' "Ja,Nein" gives a count of 2, so items 0 and 1 change and Undecided keeps
                    ' its text; an empty list gives an upper bound of -1 and the loop does not
                    ' run.
                    For lintSelIndex = 0 To System.Math.Min(2, lzFormat.Count - 1)
                        RadioButtons.Items()(lintSelIndex).Text = lzFormat(lintSelIndex).Trim()
                    Next lintSelIndex
                End If
                RadioButtons.ToolTipText = mzDisplayItem.HelpText
            End If

            ' if no control width has been specified, use sensible default
            If lintControlWidth <= 0 Then
                lintControlWidth = DEFAULT_WIDTH
            End If

            ' The button set gets about 17% more than the configured width, so the default of 80
            ' becomes CInt(93.6) = 94 pixels.
            RadioButtons.MinWidth = Wasp.Width.Absolute(CInt(lintControlWidth * 1.17F))

            Me.SetDisplayValue()

            If Me.mzFieldData.IsChanged Then
                Me.ValidateInIsolation()
            End If
        Catch ex As FieldControl_InitializeException
            ' Rethrows an exception that is already wrapped, so the general handler below does not
            ' wrap it a second time.
            Throw

        Catch ex As Exception
            Throw New FieldControl_InitializeException(Me.GetType, "Error Initialising Boolean Control", ex.ToString)

        End Try
    End Sub

    Protected Overrides Sub SetDisplayValue()

        Try
            ' No rule checking for this one here, user knows what they have set the value to.
            mblnInternalChange = True

            If (Me.mzFieldData.IsChanged) Then
                ' The check is case-insensitive and covers only changed values; anything else,
                ' including "-1", is replaced by an empty string before conversion.
                Select Case Me.mzFieldData.Value.ToUpper
                    Case "1", "TRUE", "0", "FALSE"
                        ' these are valid values, no further action required

                    Case Else
                        ' Invalid values are cleared
                        mzFieldData.Value = ""

                End Select
            End If

            ' The baseline is reset on every call, including when the base class reverts or
            ' recalculates the value, so IsChanged measures against the last value displayed.
            mzInitialValue = GeneralWeltavelFunctions.CTriState(mzFieldData.Value)

            ' The button is found by the tri-state's integer as text, which must match one of the
            ' keys "1", "0" or "-1" given when the items were added.
            RadioButtons.Select(CInt(mzInitialValue).ToString)
            mblnInternalChange = False

        Catch ex As Exception
            Throw New FieldControl_InitializeException(Me.GetType, "Error Setting Value In Boolean Control. Value being set:""" & Me.mzFieldData.Value & """", ex.ToString)

        End Try

    End Sub

    Public Overrides ReadOnly Property IsChanged As Boolean
        Get
            ' a readonly field is never flagged as "changed"
            If Me.IsReadOnly_Unconditional Then
                Return False
            End If

            ' Compares tri-states instead of raw strings, so "TRUE" and "1" count as the same
            ' value.
            Return mzInitialValue <> GeneralWeltavelFunctions.CTriState(mzFieldData.Value)
        End Get
    End Property

    Protected Overrides Sub SetReadOnly()
        RadioButtons.ReadOnly = Me.IsReadOnly
    End Sub

    Protected Overrides Sub SetMandatory()
        ' show the undecided option if not mandatory
        RadioButtons.Items()(2).Visible = Not mblnMandatory
        ' The red indicator is shown only while a mandatory field is still undecided.
        If mblnMandatory AndAlso CInt(Common.GeneralWeltavelFunctions.CTriState(mzFieldData.Value)) = -1 Then
            ' show error
            SetMandatoryIndicator(True)
        Else
            SetMandatoryIndicator(False)
        End If
    End Sub

    ''' <summary>
    ''' Left empty so the base version, which throws, is never reached; threshold colours have no
    ''' effect on this control.
    ''' </summary>
    Protected Overrides Sub SetThresholdColour(ByVal rzThresholdColours As Common.ThresholdColours)

    End Sub

    Private Sub Boolean_Leave(sender As Object, e As EventArgs) Handles RadioButtons.FocusLeave
        Try
            Me.CheckForChangeAndNotify()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
        End Try
    End Sub

    Private Sub CheckForChangeAndNotify()
        ' Read-only fields never accept a selection back into the field data.
        If Me.IsReadOnly Then Exit Sub

        ' Also prevents a second notification when both FocusLeave and SelectionChanged fire for
        ' the same choice.
        If GeneralWeltavelFunctions.CTriState(RadioButtons.SelectedItem.Key) = GeneralWeltavelFunctions.CTriState(Me.mzFieldData.Value) Then Exit Sub

        Me.mzFieldData.Value = RadioButtons.SelectedItem.Key

        Me.ValidateInIsolation()

        ' let parent know
        NotifyFieldChanged()
    End Sub

    Public Overrides ReadOnly Property IsMandatoryFieldCompleted As Boolean
        Get
            If Me.mblnMandatory = False Then Return True

            ' An empty value or one converting to undecided counts as not completed.
            Return Not (Me.mzFieldData.Value = "" OrElse CInt(Common.GeneralWeltavelFunctions.CTriState(mzFieldData.Value)) = -1)

        End Get
    End Property


    Public Property YesText As String
        Get
            Return RadioButtons.Items()(0).Text
        End Get
        Set(ByVal value As String)
            RadioButtons.Items()(0).Text = value
        End Set
    End Property


    Public Property NoText As String
        Get
            Return RadioButtons.Items()(1).Text
        End Get
        Set(ByVal value As String)
            RadioButtons.Items()(1).Text = value
        End Set
    End Property

    Public Property UndecidedText As String
        Get
            Return RadioButtons.Items()(2).Text
        End Get
        Set(ByVal value As String)
            RadioButtons.Items()(2).Text = value
        End Set
    End Property

    Private Sub RadioButtons_SelectionChanged(sender As Object, e As EventArgs) Handles RadioButtons.SelectionChanged
        Try
            Me.CheckForChangeAndNotify()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Public Overrides Sub Focus()
        ' Focus goes to the Yes button rather than the container.
        RadioButtons.Items()(0).Focus()
    End Sub
End Class
