''' <summary>
''' Applies one change (bucket, status, owner or assignee) to a batch of items and shows each item's
''' outcome in a list. DisplayModal creates the form, Initialize turns the passed live objects into
''' object specs and sets up the input control for the chosen mode, and BuildItemsList fills the
''' grid. Clicking OK runs ProcessItems, which resets the counters and sets progress to zero. Each
''' ProgressSet event then advances mNextItemIx and handles one item in ProcessNextItem, which sets
''' progress again, so items are processed one per progress event rather than in a loop.
''' AllItemsProcessed ends the run and shows the totals, and Stop sets a flag that ends the run when
''' the next item comes up.
''' </summary>
Public Class Form_BulkUpdater
  Inherits ZalvaRen.Wasp.WebForm

  ''' <summary>
  ''' Set once in Initialize. Decides which input control is shown, which field ProcessNextItem
  ''' compares and writes, and the action word used in success messages.
  ''' </summary>
  Private mMode As Mode
  ''' <summary>
  ''' Only CIObject and ObjectSpec entries from the live objects are kept and others are skipped.
  ''' The list order defines the positions that mNextItemIx walks through.
  ''' </summary>
  Private mItemObjSpecs As List(Of Common.ObjectSpec)
  ''' <summary>
  ''' Key of a placeholder entry added when the combo box has no real choices.
  ''' StatusBucketSelector_SelectionChanged keeps OK disabled while this key is selected.
  ''' </summary>
  Private Const UNSELECTABLE_OPTION As String = "<NULL>"

  Friend WithEvents Instructions As ZalvaRen.Wasp.WebLabel
  Friend WithEvents ProgressBar As ZalvaRen.Wasp.WebProgressBar
  Friend WithEvents ItemsList As WeltavelListView
  Friend WithEvents StatusBucketSelector As ZalvaRen.Wasp.WebComboBox
  Friend WithEvents GroupUserSelector As UserControl_SelectGroupUser
  Friend WithEvents ButtonsPanel As ZalvaRen.Wasp.WebToolbar
  Friend WithEvents CancelButton As ZalvaRen.Wasp.WebButton
  Friend WithEvents OkButton As ZalvaRen.Wasp.WebButton

  Public Enum Mode
    Bucket
    Owner
    Assignee
    Status
  End Enum

  Public Sub New(rBrowserWindow As ZalvaRen.Wasp.WebBrowserWindow)
    MyBase.New(rBrowserWindow, ZalvaRen.Wasp.LayoutType.vbox)

    InitializeComponent()

  End Sub


  Private Sub InitializeComponent()

    'Configuration
    Me.ResizableEdges = ZalvaRen.Wasp.PanelEdge.All

    Me.Maximizable = True
    Me.Modal = True
    Me.IconCls = "weltavel-icon-itemEdit"

    Me.Instructions = New ZalvaRen.Wasp.WebLabel(Me.BrowserWindow)
    Me.Instructions.Padding = New ZalvaRen.Wasp.Padding(10)
    Me.Instructions.Width = ZalvaRen.Wasp.Width.Percentage(100)
    Me.Controls.Add(Me.Instructions)

    Me.StatusBucketSelector = New ZalvaRen.Wasp.WebComboBox(Me.BrowserWindow)
    Me.StatusBucketSelector.Editable = False
    Me.StatusBucketSelector.Margins = New ZalvaRen.Wasp.Margin(5)
    Me.Controls.Add(Me.StatusBucketSelector)

    Me.GroupUserSelector = New UserControl_SelectGroupUser(Me.BrowserWindow)
    Me.GroupUserSelector.Margins = New ZalvaRen.Wasp.Margin(5)
    Me.Controls.Add(Me.GroupUserSelector)

    Me.ItemsList = New WeltavelListView(Me.BrowserWindow)
    Me.ItemsList.Toolbar.Visible = False
    Me.ItemsList.Flex = 1
    Me.ItemsList.Grid.MinHeight = ZalvaRen.Wasp.Height.Absolute(100)
    Me.Controls.Add(ItemsList)

    Me.ButtonsPanel = New ZalvaRen.Wasp.WebToolbar(Me.BrowserWindow, ZalvaRen.Wasp.LayoutType.HBox)
    Me.ButtonsPanel.Dock = Wasp.DockArea.Bottom

    'Configure the progress bar first,
    'so that it appears to the left of the OK/Cancel buttons
    Me.ProgressBar = New ZalvaRen.Wasp.WebProgressBar(Me.BrowserWindow)
    Me.ProgressBar.Flex = 1
    Me.ProgressBar.Margins = New ZalvaRen.Wasp.Margin(5)
    Me.ButtonsPanel.Controls.Add(Me.ProgressBar)

    Me.CancelButton = New ZalvaRen.Wasp.WebButton(Me.BrowserWindow, Nothing)
    Me.CancelButton.Text = "Cancel"
    Me.CancelButton.UI = "button-cancel"
    Me.CancelButton.Dock = ZalvaRen.Wasp.DockArea.Right
    Me.CancelButton.Margins = New ZalvaRen.Wasp.Margin(5)

    Me.ButtonsPanel.Controls.Add(Me.CancelButton)

    Me.OkButton = New ZalvaRen.Wasp.WebButton(Me.BrowserWindow, Nothing)
    Me.OkButton.Text = "Update"
    Me.OkButton.UI = "button-action"
    Me.OkButton.Dock = ZalvaRen.Wasp.DockArea.Right
    Me.OkButton.Margins = New ZalvaRen.Wasp.Margin(5)

    Me.ButtonsPanel.Controls.Add(Me.OkButton)

    Me.Controls.Add(Me.ButtonsPanel)

    Me.MinWidth = ZalvaRen.Wasp.Width.Absolute(300)
    Me.MinHeight = ZalvaRen.Wasp.Height.Absolute(300)

    Me.Width = ZalvaRen.Wasp.Width.Absolute(600)

  End Sub


  ''' <summary>
  ''' Initialize runs before ShowDialog so that the title, selector and item list are filled when
  ''' the form appears. The optional callback is passed straight to ShowDialog.
  ''' </summary>
  Public Shared Function DisplayModal(rBrowserWindow As ZalvaRen.Wasp.WebBrowserWindow, reMode As Mode, rLOs As Common.LiveObjects, Optional rModalCallback As ZalvaRen.Wasp.WebForm.ModalFormClosed = Nothing) As Form_BulkUpdater
    Dim lForm As New Form_BulkUpdater(rBrowserWindow)

    lForm.Initialize(reMode, rLOs)

    lForm.ShowDialog(rModalCallback)

    Return lForm

  End Function

  ''' <summary>
  ''' The choices offered come from the first item's type and current status. For status mode, every
  ''' item is checked again in ProcessNextItem against its own current status.
  ''' </summary>
  Private Sub Initialize(reMode As Mode, rLOs As Common.LiveObjects)

    Me.mMode = reMode

    Me.mItemObjSpecs = New List(Of Common.ObjectSpec)

    For Each lLiveObject As Common.LiveObject In rLOs
      If TypeOf lLiveObject Is Common.CIObject Then
        Me.mItemObjSpecs.Add(CType(lLiveObject, Common.CIObject).ToObjectSpec)
      ElseIf TypeOf lLiveObject Is Common.ObjectSpec Then
        Me.mItemObjSpecs.Add(CType(lLiveObject, Common.ObjectSpec))
      End If
    Next

    ' Stays hidden until ProcessItems starts a run.
    Me.ProgressBar.Visible = False

    Dim lItemType As Common.ItemType

    ' Indexing element 0 means at least one CIObject or ObjectSpec must have been passed, or this
    ' line throws.
    lItemType = Globals.gzSession.Cache.CITypes(Me.mItemObjSpecs(0).CIType)

    Select Case Me.mMode

      Case Mode.Bucket
        Me.Title = "Bulk update Bucket"
        Me.Instructions.Html = "Select a new Bucket for the items"
        ' Removes the unused input control so only the one matching the mode is shown.
        Me.Controls.Remove(Me.GroupUserSelector)

        Dim lBuckets As Common.BucketCollection

        lBuckets = Globals.gzSession.Cache.Buckets.GetAllBucketsForType(lItemType.ObjectID)

        For Each lBucket As Common.Bucket In lBuckets

          Me.StatusBucketSelector.AddItem(lBucket.ObjectID, lBucket.Name, Nothing)

        Next

        ' If the type has no buckets, the placeholder is added so that Select(0) still has an
        ' entry to select.
        If Me.StatusBucketSelector.Items.Count = 0 Then
          Me.StatusBucketSelector.AddItem(UNSELECTABLE_OPTION, "<no further states>", Nothing)
        End If

        Me.StatusBucketSelector.Select(0)

      Case Mode.Status
        Me.Title = "Bulk promote"
        Me.Instructions.Html = "Select a new Status for the items"
        Me.Controls.Remove(Me.GroupUserSelector)

        Dim lLifeCycle As Common.LifeCycle

        lLifeCycle = Globals.gzSession.Cache.LifeCycles.Item(lItemType.LifeCycleObjectId)

        Dim lTargetStatesList As Common.KeyList

        ' Transitions are taken from the first item's status, and the elevated admin mode flag is
        ' passed through to the lifecycle's check.
        lTargetStatesList = lLifeCycle.GetValidTransitions(Me.mItemObjSpecs(0).Status, Globals.gzSession.IsElevatedAdminMode).KeyList
        Dim lTargetState As String

        For Each lTargetState In lTargetStatesList

          ' The key is the status id written to the item later, and the text shown is the status
          ' name from the cache.
          Me.StatusBucketSelector.AddItem(lTargetState, Globals.gzSession.Cache.Statuses.Item(lTargetState).Name, Nothing)

        Next

        If Me.StatusBucketSelector.Items.Count = 0 Then
          Me.StatusBucketSelector.AddItem(UNSELECTABLE_OPTION, "<no further states>", Nothing)
        End If

        Me.StatusBucketSelector.Select(0)

      Case Mode.Owner
        Me.Title = "Bulk update Owner"
        Me.Instructions.Html = "Select a new Owner for the items"
        Me.GroupUserSelector.InitialiseControl()
        Me.Controls.Remove(Me.StatusBucketSelector)
        ' OK starts disabled here and is enabled by GroupUserSelector_SelectionChanged once a
        ' non-empty group/user id is chosen.
        Me.OkButton.Enabled = False

      Case Mode.Assignee
        Me.Title = "Bulk update Assignee"
        Me.Instructions.Html = "Select a new Assignee for the items"
        Me.GroupUserSelector.InitialiseControl()
        Me.Controls.Remove(Me.StatusBucketSelector)
        Me.OkButton.Enabled = False

    End Select

    BuildItemsList()

  End Sub

  ''' <summary>
  ''' Builds a store keyed by the Id column, so that ProcessNextItem can find a row by ObjectID.
  ''' Every row starts with an empty Result.
  ''' </summary>
  Private Sub BuildItemsList()


    Dim lCols As New List(Of Wasp.DataStoreColumn)

    lCols.Add(New Wasp.DataStoreColumn("Item", Wasp.DataStoreColumnType.String))
    lCols.Add(New Wasp.DataStoreColumn("Result", Wasp.DataStoreColumnType.String))
    lCols.Add(New Wasp.DataStoreColumn("Id", Wasp.DataStoreColumnType.String, "", 0, True, True, True, True, False, 0))

    Dim lDataStore As New Wasp.DataStore(lCols, "Id")

    For Each lObjSpec As Common.ObjectSpec In Me.mItemObjSpecs
      lDataStore.AddRow(Me.BuildItemRow(lObjSpec, ""))
    Next


    Me.ItemsList.Grid.SetStore(lDataStore)

    Me.ItemsList.Grid.Sort("Item", Wasp.SortOrder.ASC)

  End Sub

  Private Function BuildItemRow(rObjSpec As Common.ObjectSpec, rResult As String) As Wasp.DataStoreRow

    Dim lNewRow As Wasp.DataStoreRow

    ' Values go in column order Item, Result, Id, and UpdateItemRow relies on indexes 0 and 2.
    lNewRow = New Wasp.DataStoreRow(New String() {Globals.gzSession.Cache.ResolveObjectReferences(rObjSpec.ToString), rResult, rObjSpec.ObjectID})

    Return lNewRow

  End Function

  ''' <summary>
  ''' Replaces the row instead of editing it: it removes the row and re-adds it with the same item
  ''' text and id but a new result. Columns are then resized to fit the longer result text.
  ''' </summary>
  Private Sub UpdateItemRow(rRow As Wasp.DataStoreRow, rResult As String)

    Me.ItemsList.Grid.DataStore.RemoveRow(rRow)
    Me.ItemsList.Grid.DataStore.AddRow(New String() {rRow.GetValue(0), rResult, rRow.GetValue(2)})
    Me.ItemsList.Grid.AutosizeColumns()

  End Sub

  Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Clicked
    Try
      ' For owner and assignee, an empty group/user id stops the run before any item is touched.
      If Me.mMode = Mode.Owner OrElse Me.mMode = Mode.Assignee Then
        If Me.GroupUserSelector.GetSelectedGroupUserId = "" Then
          Me.BrowserWindow.MsgBox("Error", "Please specify a Group and/or User first")
          Me.GroupUserSelector.Focus()
          Exit Sub
        End If
      End If
      Me.ProcessItems()

    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, Common.WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Gates ProgressSet_ProgressSet, so progress events outside a run do nothing. It also decides
  ''' whether the Cancel button stops a run or closes the form.
  ''' </summary>
  Private mProcessingUpdates As Boolean = False
  Private mUpdateCancelled As Boolean = False
  ''' <summary>
  ''' Starts at -1 because the ProgressSet handler increments it before processing, so the first
  ''' item handled has index 0.
  ''' </summary>
  Private mNextItemIx As Integer
  Private mUnchanged As Integer
  Private mFailed As Integer
  Private mWarning As Integer
  Private mSuccessful As Integer

  ''' <summary>
  ''' Does not process items itself. It locks the inputs, resets the counters and sets
  ''' mProcessingUpdates, and only then calls SetProgress(0.0), whose ProgressSet event starts the
  ''' chain. The flag must be set before that call, or the handler would ignore the event.
  ''' </summary>
  Private Sub ProcessItems()

    Me.GroupUserSelector.ReadOnly = True
    Me.StatusBucketSelector.ReadOnly = True
    Me.OkButton.Enabled = False
    Me.CancelButton.Text = "Stop"

    Me.mUnchanged = 0
    Me.mFailed = 0
    Me.mWarning = 0
    Me.mSuccessful = 0

    Me.ProgressBar.Visible = True

    Me.mNextItemIx = -1
    Me.mProcessingUpdates = True

    Me.ProgressBar.Text = "Processing..."
    Me.ProgressBar.SetProgress(0.0)

  End Sub

  Private Sub ProgressBar_ProgressSet(sender As Object, e As EventArgs) Handles ProgressBar.ProgressSet
    Try
      If Not Me.mProcessingUpdates Then Exit Sub
      Me.mNextItemIx += 1
      Me.ProcessNextItem()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, Common.WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Handles the item at mNextItemIx and then sets progress, which raises the event for the next
  ''' item. With 4 items, finishing index 1 sets progress to (1+1)/4 = 0.5. After index 3, progress
  ''' is 1.0, and the next event makes the index 4, which ends the run.
  ''' </summary>
  Public Sub ProcessNextItem()

    If Me.mNextItemIx >= Me.mItemObjSpecs.Count OrElse Me.mUpdateCancelled Then
      Me.AllItemsProcessed()
    Else

      Dim lErrInfo As New Common.ErrorInfo
      Dim lObjectId As String
      Dim lExistingRow As Wasp.DataStoreRow
      Dim lItem As Common.CIObject = Nothing
      Dim lRtn As Integer

      lObjectId = Me.mItemObjSpecs(Me.mNextItemIx).ObjectID
      lExistingRow = Me.ItemsList.Grid.DataStore.GetRow(lObjectId)

      lRtn = Globals.gzSession.GetCIForUpdate(lObjectId, lItem, lErrInfo, Common.ge_CIDetail.allAttributes, False, True, Nothing)

      ' Return codes 5 to 8 count the item as failed and the run continues. Codes above 8 show the
      ' error and abort the whole run.
      If lRtn > 4 Then ' Could not retrieve the item for update.

        UpdateItemRow(lExistingRow, "Failed: " & lErrInfo.Errors(0).MessageText)

        If lRtn > 8 Then ' Severe error occurred.
          Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lErrInfo)
          Me.BrowserWindow.MsgBox("Error", "Bulk update aborted")
          Me.AllItemsProcessed()
          Exit Sub

        Else

          Me.mFailed += 1

        End If

      Else

        Dim lStatusValid As Boolean = True

        If Me.mMode = Mode.Status Then

          'Check that the new status is valid

          Dim lValidStatuses As Common.KeyList

          ' Checked per item, because the choices in the selector came only from the first item's
          ' status.
          lValidStatuses = GetTargetPromoteStatesForItem(lItem)

          If Not lValidStatuses.Contains(Me.StatusBucketSelector.SelectedItem.Key) Then

            UpdateItemRow(lExistingRow, String.Format("Failed: Cannot be promoted to {0}", Me.StatusBucketSelector.SelectedItem.Text))
            Me.mFailed += 1
            lStatusValid = False

          End If

        End If

        If lStatusValid Then

          Dim lChanged As Boolean = False

          Select Case Me.mMode
            Case Mode.Bucket
              ' Comparing first keeps unchanged items from being written, so they are counted as
              ' "No change" instead.
              If lItem.Fields.Item("FLD:O$CIBUCKET").Value <> Me.StatusBucketSelector.SelectedItem.Key Then
                lItem.Fields.Item("FLD:O$CIBUCKET").Value = Me.StatusBucketSelector.SelectedItem.Key
                lChanged = True
              End If

            Case Mode.Status
              If lItem.Fields.Item("FLD:O$CISTATUS").Value <> Me.StatusBucketSelector.SelectedItem.Key Then
                lItem.Fields.Item("FLD:O$CISTATUS").Value = Me.StatusBucketSelector.SelectedItem.Key
                lChanged = True
              End If

            Case Mode.Owner
              If lItem.Fields.Item("FLD:O$CIOWNER").Value <> Me.GroupUserSelector.GetSelectedGroupUserId Then
                lItem.Fields.Item("FLD:O$CIOWNER").Value = Me.GroupUserSelector.GetSelectedGroupUserId
                lChanged = True
              End If

            Case Mode.Assignee
              If lItem.Fields.Item("FLD:O$CIASSIGNEE").Value <> Me.GroupUserSelector.GetSelectedGroupUserId Then
                lItem.Fields.Item("FLD:O$CIASSIGNEE").Value = Me.GroupUserSelector.GetSelectedGroupUserId
                lChanged = True
              End If

          End Select

          If lChanged Then

            lErrInfo = New Common.ErrorInfo

            ' A result of 0 is success. Any other value up to 4 is counted both as a warning and
            ' as a success. Values 5 to 8 are failures, and values above 8 abort the run.
            lRtn = Globals.gzSession.UpdateCI(lItem, Nothing, lErrInfo)

            If lRtn = 0 Then
              Dim lAction As String = "Updated"

              Select Case Me.mMode
                Case Mode.Assignee
                  lAction = "Reassigned"
                Case Mode.Bucket
                  lAction = "Moved"
                Case Mode.Status
                  lAction = "Promoted"
              End Select

              UpdateItemRow(lExistingRow, String.Format("{0} successfully", lAction))
              Me.mSuccessful += 1


            ElseIf lRtn <= 4 Then

              UpdateItemRow(lExistingRow, "Warning: " & lErrInfo.Errors(0).MessageText)
              Me.mWarning += 1
              Me.mSuccessful += 1

            Else

              UpdateItemRow(lExistingRow, "Failed: " & lErrInfo.Errors(0).MessageText)

              If lRtn > 8 Then
                Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lErrInfo)
                Me.BrowserWindow.MsgBox("Error", "Bulk update aborted")
                Me.AllItemsProcessed()
                Exit Sub
              Else
                Me.mFailed = Me.mFailed + 1
              End If

            End If


          Else


            UpdateItemRow(lExistingRow, "No change")
            Me.mUnchanged = Me.mUnchanged + 1


          End If

        End If

      End If

      ' Done for every item that is not aborted, including failed and unchanged ones, so the chain
      ' of ProgressSet events keeps moving.
      Me.ProgressBar.SetProgress((Me.mNextItemIx + 1) / Me.mItemObjSpecs.Count)

    End If

  End Sub

  ''' <summary>
  ''' Returns the keys of the transitions allowed from the item's own current status, using the
  ''' lifecycle of the item's type.
  ''' </summary>
  Public Function GetTargetPromoteStatesForItem(rItem As Common.CIObject) As Common.KeyList

    Dim lItemType As Common.ItemType
    Dim lLifeCycle As Common.LifeCycle

    lItemType = Globals.gzSession.Cache.CITypes(rItem.CIType)
    lLifeCycle = Globals.gzSession.Cache.LifeCycles.Item(lItemType.LifeCycleObjectId)

    Return lLifeCycle.GetValidTransitions(rItem.Fields.Item("FLD:O$CISTATUS").Value, Globals.gzSession.IsElevatedAdminMode).KeyList

  End Function

  ''' <summary>
  ''' Clearing mProcessingUpdates makes later progress events do nothing and turns the Cancel button
  ''' into Close. OK is hidden so that a run cannot be started again.
  ''' </summary>
  Public Sub AllItemsProcessed()

    Me.mProcessingUpdates = False

    Me.CancelButton.Text = "Close"
    Me.OkButton.Visible = False
    Me.ProgressBar.Visible = False

    Dim lMessageText As String

    ' For example, 5 successes, one of them with a warning, gives "5 succeeded (1 with a
    ' warning)", followed by the failed and unchanged lines.
    lMessageText = "Bulk update completed:" & vbCrLf & Me.mSuccessful & " succeeded"

    If Me.mWarning > 0 Then
      If Me.mWarning = 1 Then
        lMessageText = lMessageText & " (" & Me.mWarning & " with a warning)"
      Else
        lMessageText = lMessageText & " (" & Me.mWarning & " with warnings)"
      End If
    End If

    lMessageText = lMessageText & vbCrLf & Me.mFailed & " failed" & vbCrLf & Me.mUnchanged & " unchanged"

    Me.BrowserWindow.MsgBox("Bulk Update", lMessageText)

  End Sub

  Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Clicked
    Try
      ' During a run, setting the flag and calling ProcessNextItem goes straight to
      ' AllItemsProcessed. That clears mProcessingUpdates, so the next click closes the form.
      If Me.mProcessingUpdates Then
        Me.mUpdateCancelled = True
        Me.ProcessNextItem()
      Else
        Me.Close()
      End If
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, Common.WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub StatusBucketSelector_SelectionChanged(sender As Object, e As EventArgs) Handles StatusBucketSelector.SelectionChanged
    Try
      ' Enabled only when a real entry is selected, and not the placeholder added when no bucket
      ' or status was available.
      Me.OkButton.Enabled = Not Me.StatusBucketSelector.SelectedItem Is Nothing AndAlso Me.StatusBucketSelector.SelectedItem.Key <> UNSELECTABLE_OPTION
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, Common.WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub GroupUserSelector_SelectionChanged(sender As Object, e As EventArgs) Handles GroupUserSelector.SelectionChanged
    Try
      ' Enabled whenever the selector reports a non-empty group/user id.
      Me.OkButton.Enabled = Not Me.GroupUserSelector.GetSelectedGroupUserId = ""
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, Common.WeltavelError.CIM001(ex))
    End Try
  End Sub
End Class
