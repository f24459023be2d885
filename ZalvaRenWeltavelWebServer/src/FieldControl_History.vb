' Shows a field's history: earlier entries are parsed from the field's original value into a
' scrollable list, and an editable entry for new text sits above them. InitialiseControl sizes the
' panels from the display item. It then builds mHistory and the list display, and creates
' mHistoryChanges, whose one new entry is bound to NewEntry. Each Changed event from NewEntry
' serializes mHistoryChanges into the field value, then validates and notifies listeners.
' Read-only mode hides NewEntry and leaves the past entries showing.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Utilities
Imports ZalvaRen.Wasp

Public Class FieldControl_History
    Inherits FieldControl_Base

    Private mstrLastValue As String
    Private mHistory As HistoryEntryList
    Private mHistoryChanges As HistoryEntryListChanges
    Private mNewEntry As HistoryEntry

    Public Const MINIMUM_MAXROWS As Integer = 10
    Public Const DEFAULT_MAXROWS As Integer = 20

    Friend WithEvents pnlHistory As WebContainer
    Friend WithEvents pnlHistoryEntries As WebContainer
    Friend WithEvents NewEntry As HistoryControl_EditableEntry

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        InitializeComponent()
    End Sub

    Public Sub InitializeComponent()
        pnlHistory = New WebContainer(Me.BrowserWindow, LayoutType.vbox)
        Me.Controls.Add(pnlHistory)

        NewEntry = New HistoryControl_EditableEntry(Me.BrowserWindow)
        NewEntry.Padding = New Padding(0, 5, 0, 0)
        pnlHistory.Controls.Add(NewEntry)

        pnlHistoryEntries = New WebContainer(Me.BrowserWindow, LayoutType.vbox)
        pnlHistoryEntries.Scrollable = True
        pnlHistory.Controls.Add(pnlHistoryEntries)
        Me.Controls.Add(ErrorIndicator)

    End Sub

    Protected Overrides Sub InitialiseControl()
        Try

            Dim iControlWidth As Integer = 0

            If Me.mzDisplayItem IsNot Nothing Then

                iControlWidth = Me.mzDisplayItem.ControlWidth

                ' ControlHeight is read as a row count: Default gives 20 rows, any other value is
                ' raised to at least 10, and each row is 17 pixels, so 12 rows give a maximum
                ' height of 204.
                Dim nControlRows As Integer = mzDisplayItem.ControlHeight
                If nControlRows = ControlSizes.Default Then
                    nControlRows = DEFAULT_MAXROWS
                Else
                    nControlRows = Math.Max(nControlRows, MINIMUM_MAXROWS)
                End If
                Me.pnlHistoryEntries.MaxHeight = Height.Absolute(nControlRows * 17)

                Me.pnlHistoryEntries.ToolTipText = mzDisplayItem.HelpText
                Me.NewEntry.ToolTipText = mzDisplayItem.HelpText
            End If
            If iControlWidth > 0 Then
                ' The configured width is scaled by 1.17 and rounded by CInt, so 300 becomes 351.
                pnlHistory.Width = Wasp.Width.Absolute(CInt(mzDisplayItem.ControlWidth * 1.17F))
            Else
                pnlHistory.Flex = 1
                Me.Flex = 1
            End If


            ' mHistory holds only the original entries; edits go to mHistoryChanges, never to this
            ' list.
            mHistory = New HistoryEntryList(mzFieldData.OriginalValue)

            BuildHistoryDisplay()


            mHistoryChanges = New HistoryEntryListChanges()
            ' The same HistoryEntry object is held by mHistoryChanges and bound to NewEntry, so
            ' typed text is included when the change list is serialized.
            mNewEntry = New HistoryEntry(ZalvaRen.Utilities.Globals.GetUsersTimeZone.StandardName)
            mHistoryChanges.Add(mNewEntry)
            NewEntry.Initialize(mNewEntry)


            ' A field that already carries a changed value is validated straight away instead of
            ' waiting for the next edit.
            If mzFieldData.IsChanged() Then
                ValidateInIsolation()
            End If

        Catch exInit As FieldControl_InitializeException
            ' Rethrown as is so an initialisation error is not wrapped twice by the handler below.
            Throw
        Catch ex As Exception


            Throw New FieldControl_InitializeException(MyBase.GetType(), "Error Initialising History Control", ex.ToString)

        End Try

    End Sub


    Protected Overrides Sub SetDisplayValue()
        If mzFieldData.IsChanged() Then
        Else
        End If

    End Sub

    Protected Overrides Sub SetReadOnly()
        If IsReadOnly Then
            Me.NewEntry.Visible = False
        Else
            ' With an empty original value there are no past entries, so only the editable entry
            ' is shown.
            If mzFieldData.OriginalValue = "" Then
                pnlHistoryEntries.Visible = False
                Me.NewEntry.Visible = True
            Else
                pnlHistoryEntries.Visible = True
                Me.NewEntry.Visible = True
            End If
        End If
    End Sub

    Protected Overrides Sub SetMandatory()
        If (IsReadOnly) Then
        Else
            ' The indicator shows only while the field is mandatory and the new entry is still
            ' empty.
            SetMandatoryIndicator(mblnMandatory AndAlso NewEntry.HistoryEntry.IsEmpty)
        End If
    End Sub

    Protected Overrides Sub SetThresholdColour(ByVal rzThresholdColours As ThresholdColours)
        NewEntry.TextArea.FieldStyle = GetFieldStyle(rzThresholdColours)
    End Sub

    Private Sub NewEntry_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles NewEntry.Changed
        Try
            If IsReadOnly Then

                Exit Sub
            End If

            Dim Value As String = ""

            If Not mHistoryChanges.IsEmpty Then
                Value = mHistoryChanges.SerializeData().ToString
            End If

            ' VB string comparison treats Nothing as equal to "", so an empty change list on the
            ' first event raises no change.
            If Value <> mstrLastValue Then
                mstrLastValue = Value
                mzFieldData.Value = Value
                ValidateInIsolation()
                NotifyFieldChanged()

            End If
        Catch ex As Exception

            ' Errors are shown to the user in a modal dialog instead of propagating out of the
            ' event.
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
        End Try


    End Sub

    Public Sub BuildHistoryDisplay()

        ' ToList takes a snapshot so controls can be removed and disposed while looping.
        For Each parent As WebControl In Me.pnlHistoryEntries.Controls.ToList
            Me.pnlHistoryEntries.Controls.Remove(parent)
            parent.Dispose()
        Next


        ' Entries are added in reverse list order, so the last item in mHistory appears at the
        ' top.
        For iHistoryCount As Integer = mHistory.Count - 1 To 0 Step -1
            Dim zHistory As HistoryEntry = mHistory.Item(iHistoryCount)
            Dim rzHistoryControl As New HistoryControl_Entry(Me.BrowserWindow)
            rzHistoryControl.Initialize(zHistory)
            Me.pnlHistoryEntries.Controls.Add(rzHistoryControl)
        Next
    End Sub

    Public Overrides Sub Focus()
        NewEntry.Focus()
    End Sub

End Class
