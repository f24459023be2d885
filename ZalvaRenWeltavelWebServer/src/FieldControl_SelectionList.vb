Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.Common.FieldDef.FieldType

''' <summary>
''' Combo box whose options are the buckets allowed for the object's type, the allowed status
''' changes, or the field's range list.
''' </summary>
Public Class FieldControl_SelectionList
  Inherits FieldControl_Base

#Region " Windows Form Designer generated code "

  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow, Optional ByVal rRestricted As Boolean = True)
    MyBase.New(rBrowserWindow)

    'This call is required by the Windows Form Designer.
    InitializeComponent(rRestricted)

  End Sub

  Friend WithEvents cboList As WebComboBox
  Friend WithEvents cmdMe As WebButton
  Friend WithEvents cmdDisplayUser As WebButton

  Private Sub InitializeComponent(ByVal rRestricted As Boolean)

    MaxHeight = Height.Absolute(25)

    cboList = New WebComboBox(BrowserWindow, rRestricted)
    cboList.Editable = True
    Controls.Add(cboList)
    Controls.Add(ErrorIndicator)

  End Sub

#End Region

  Private Const DEFAULT_WIDTH As Integer = 300 'If no width is set in DB for the control, this width is used

  'Initialise Control for the dispay item set up by developer in Weltavel
  Protected Overrides Sub InitialiseControl()
    Try
      'Set up the width in the form
      Dim lngPixelWidth As Integer = 0
      If Not mzDisplayItem Is Nothing Then
        lngPixelWidth = mzDisplayItem.ControlWidth
        cboList.ToolTipText = mzDisplayItem.HelpText
      End If
      If lngPixelWidth <= 0 Then lngPixelWidth = DEFAULT_WIDTH
      cboList.Width = Width.Absolute(lngPixelWidth * 1.17F)

      'Add the options to the comboBox
      Select Case mzFieldDef.Type
        Case FieldDef.FieldType.Bucket
          ' mzObject must be a CIObject for Bucket and Status fields, or the cast throws.
          Dim lstrCIType As String = CType(mzObject, CIObject).CIType
          For Each lzBucket As Bucket In Globals.gzSession.Cache.Buckets
            If lzBucket.ValidItemTypes.Contains(lstrCIType) Then cboList.AddItem(lzBucket.ObjectID, lzBucket.Name, Nothing)
          Next
        Case FieldDef.FieldType.Status
          ' OriginalValue is used, so the choices come from the saved status and not from a
          ' pending change.
          Dim lstrCurrentStatus As String = CType(mzObject, CIObject).Fields("FLD:O$CISTATUS").OriginalValue
          ' The current status is listed first so the user can keep it.
          cboList.AddItem(lstrCurrentStatus, Globals.gzSession.Cache.Statuses(lstrCurrentStatus).Name, Nothing)
          Dim lzTransitions As LifeCycleTransitionCollection = Globals.gzSession.Cache.LifeCycles(mzItemType.LifeCycleObjectId).GetValidTransitions(lstrCurrentStatus, Globals.gzSession.IsElevatedAdminMode)
          ' The transition collection is indexed from 1.
          For lintIndex As Integer = 1 To lzTransitions.Count
            Dim lzTransition As LifeCycleTransition = lzTransitions(lintIndex)
            cboList.AddItem(lzTransition.ToStatusObjectID, Globals.gzSession.Cache.Statuses(lzTransition.ToStatusObjectID).Name, Nothing)
          Next
        Case Else
          ' A blank first entry lets the field be cleared; SetMandatory removes it for mandatory
          ' fields.
          cboList.AddItem("", "", Nothing)

          'Add all the items returned by the FieldDef GetSelectionList function 
          For Each lstrItem As String In mzFieldDef.GetRangeSelectionList()
            cboList.AddItem(lstrItem, lstrItem, Nothing)
          Next
      End Select

      'Set to the current value in the fielddata object
      SetDisplayValue()

      'If fielddata has changed between read-only-ness from last form load,
      'Revalidate the form
      If mzFieldData.IsChanged() Then ValidateInIsolation()

    Catch ex As System.Exception
      Throw New FieldControl_InitializeException(MyBase.GetType, "Error Initialising Selection Control", ex.ToString)
    End Try
  End Sub

  'Set the combobox to display the object in the data
  Protected Overrides Sub SetDisplayValue()
    ' Reset first so no earlier selection survives when the value is not found.
    cboList.SelectedItem = Nothing
    cboList.SelectedItem = cboList.FindItem(mzFieldData.Value)

    If cboList.SelectedItem Is Nothing Then
      Select Case mzFieldDef.Type
        Case FieldDef.FieldType.List
          ' A Char value missing from the list is added so it still shows.
          cboList.SelectedItem = cboList.AddItem(mzFieldData.Value, mzFieldData.Value, Nothing)
        Case FieldDef.FieldType.SelectionTypeIn 'Text is set in a drop down list as value
          ' Typed-in values are shown as text without being added to the list.
          cboList.Text = mzFieldData.Value
      End Select
    End If
  End Sub

  'Set control to ReadOnly mode if mblnReadOnly has been set
  Protected Overrides Sub SetReadOnly()
    If IsReadOnly Then
      cboList.ReadOnly = True
    Else 'Editable
      cboList.ReadOnly = False
    End If
  End Sub

  'Mandatory type?  Display indicator if mandatory value is not filled
  Protected Overrides Sub SetMandatory()
    SetMandatoryIndicator(mblnMandatory AndAlso mzFieldData.Value = "")

    If mblnMandatory AndAlso cboList.Exists("") Then
      cboList.RemoveItem("")
    End If
  End Sub

  Protected Overrides Sub SetThresholdColour(rzThresholdColours As ThresholdColours)
    cboList.FieldStyle = GetFieldStyle(rzThresholdColours)
  End Sub

  Private Sub SelectionList_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboList.Leave
    Try
      CheckForChangeAndNotify()
    Catch ex As System.Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
    End Try
  End Sub

  Private Sub CheckForChangeAndNotify()
    If IsReadOnly Then Exit Sub
    Dim lstrNewValue As String = ""

    If cboList.SelectedItem Is Nothing Then
      ' For other types, no selection means the value becomes "".
      If mzFieldDef.Type = FieldDef.FieldType.SelectionTypeIn Then lstrNewValue = cboList.Text.Trim()
    Else
      lstrNewValue = cboList.SelectedItem.Key
    End If

    ' No change means no revalidation and no notification.
    If lstrNewValue = mzFieldData.Value Then Exit Sub

    mzFieldData.Value = lstrNewValue

    ValidateInIsolation()
    NotifyFieldChanged()

  End Sub

  Public Overrides Sub Focus()
    cboList.Focus()
  End Sub

End Class
