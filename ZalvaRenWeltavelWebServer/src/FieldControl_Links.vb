' Shows a form item's links in a grid, loaded and sorted by ObjectSpec, and lets the user copy,
' cut, paste, delete, display, view the history of, and edit the selected links. Editing runs as a
' queue: UpdateLink fills a list, UpdateNextLink opens one modal form at a time, and that form's
' close callback merges the edited fields and calls UpdateNextLink again until the list is empty.
' A final-state change reloads the grid, either dropping unchanged links whose targets are final
' or fetching the final-state links once and merging them in. UpdateHandler keeps the grid in step
' with objects created, deleted or updated elsewhere. Each grid row keeps its link in UserData
' "CILINK" and its ObjectSpec in Tag.
#Region " Imports "

Option Strict On

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

#End Region


Public Class FieldControl_Links
	Inherits FieldControl_LinkBase
	Private mzSavedUnchangedFinalStateItemLinks As Dictionary(Of String, CILink)

	Public Sub New(rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow)

		'This call is required by the Web Forms Designer.
		InitializeComponent()

	End Sub

	''' <summary>
	''' Declared WithEvents so that the Handles clauses below can bind to its key and selection
	''' events; it is created in InitializeComponent and placed in pnlLinks.
	''' </summary>
	Friend WithEvents LinksGrid As CILinkListView
	''' <summary>
	''' Records the button that was last clicked; PerformAction reads it to choose the action.
	''' </summary>
	Private mActionButton As WebButton
	''' <summary>
	''' Links still waiting to be edited; UpdateNextLink takes them from the front.
	''' </summary>
	Private mLinksToUpdate As List(Of CILink)
	''' <summary>
	''' Set once any edit form returns Ok; AllLinkUpdatesProcessed reloads the grid only when it is
	''' set.
	''' </summary>
	Private mOneOrMoreLinksUpdated As Boolean
	''' <summary>
	''' The link whose edit form is open; LinkformClosed copies that form's field values into this
	''' object.
	''' </summary>
	Private mLinkBeingUpdated As CILink


	'*** Web Form Designer requires this
	Private Sub InitializeComponent()

		LinksGrid = New CILinkListView(BrowserWindow)

		LinksGrid.Grid.MinHeight = Height.Absolute(60)
		LinksGrid.Grid.MaxHeight = Height.Absolute(500)
		LinksGrid.Width = Width.Percentage(100)
		LinksGrid.Toolbar.BackColour = Drawing.Color.Transparent

		pnlLinks.Controls.Add(LinksGrid)

	End Sub
	''' <summary>
	''' Runs the base initialisation first, because the link set, display item and read-only flag
	''' used below come from it.
	''' </summary>
	Public Overloads Sub Initialise(rzDisplayItem As FormDisplayItem, reDisplayMode As DisplayMode, rzHostFormSection As FormSection, rzValidLinkKey As ValidLinkKey, rzCI As CIObject,
																	reFieldControlMode As FieldControl_Base.FieldControlMode)

		Try

			MyBase.Initialise(rzDisplayItem, reDisplayMode, rzHostFormSection, rzValidLinkKey, rzCI, reFieldControlMode)

			LinksGrid.RowContextMenu = New ObjectSpecContextMenu(BrowserWindow)

			Call LoadLinkset(mzLinkset)

			' The buttons are configured read-only when the control is read-only or when the link
			' set's access level is below DataUpdate.
			Call ConfigureMenuButtons(mblnReadOnly OrElse mzLinkset.AccessLevel < CIAttributes.DataAccessLevels.DataUpdate)

			Dim intWidth As Integer = 0

			If mzDisplayItem IsNot Nothing Then
				intWidth = mzDisplayItem.ControlWidth
				LinksGrid.ToolTipText = mzDisplayItem.HelpText
			End If

			' A ControlWidth of 200 gives CInt(200 * 1.17) = 234 pixels; a width of zero, or no
			' display item, makes the panel and the control flex to fill the space.
			If intWidth > 0 Then
				pnlLinks.Width = Width.Absolute(CInt(intWidth * 1.17F))
			Else
				pnlLinks.Flex = 1
				Me.Flex = 1
			End If
			' HACK - We don't want it to be saying that data is required so always set ValidationText to an empty string.
			ValidationText = ""

		Catch ex As FieldControl_InitializeException
			' Initialise exceptions are rethrown unchanged so that they are not wrapped twice; any
			' other exception is wrapped with its full text.
			Throw
		Catch ex As Exception
			Throw New FieldControl_InitializeException(Me.GetType, "Error Initialising Link Control", ex.ToString)
		End Try

	End Sub

	''' <summary>
	''' Reloads the grid from the given link set, then sorts by ObjectSpec: descending when the
	''' display item has the IsYYYYMMDDItemList option, ascending otherwise.
	''' </summary>
	Protected Sub LoadLinkset(rzLinkset As LinkSet)
		LinksGrid.Load(rzLinkset, Nothing)
		If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.IsYYYYMMDDItemList) Then
			LinksGrid.Grid.Sort("ObjectSpec", SortOrder.DESC)
		Else
			LinksGrid.Grid.Sort("ObjectSpec", SortOrder.ASC)
		End If
	End Sub

	Protected Overrides Sub ProcessFinalStateChange()
		If mzLinkset Is Nothing Then Exit Sub

		Dim lNewLinkset As New LinkSet(mzLinkset.ValidLinkKey, mzLinkset.AccessLevel, False)

		' When hiding is on, a fresh link set is filled only with the links that are kept, so
		' final-state links drop out of the grid without being deleted from the link set itself.
		If HideItemsInFinalState Then
			For Each lLinkData As CILinkData In mzLinkset.CILinks
				' A link stays if it has been changed or if the status of its target, looked up
				' through the session cache, is not final.
				If lLinkData.CILink.IsChanged OrElse gzSession.Cache.Statuses(gzSession.Cache.GetObjectSpec(lLinkData.CILink.TargetObjectID).Status).IsFinal = False Then
					lNewLinkset.CILinks.AddOriginal(lLinkData.CILink)
				Else
					' Leave out original unchanged links that now have Final status.
				End If
			Next
		Else
			' The final-state links are fetched only once; the flag stops a second fetch when the
			' state is toggled again.
			If mblnHaveFinalStateItems = False Then
				Dim lzError As New ErrorInfo
				Dim lzFinalStateItemList As CILinkDataCollection = Nothing
				Dim lintReturn As Integer = WeltavelCommonFunctions.Get_CILinksForObjectIDAndValidLink(mzCI.ObjectID, mzLinkset.ValidLinkKey, False, lzFinalStateItemList, lzError)
				' Any positive return code shows the error, but only codes above
				' Ok_WithMinorErrors stop the method, so minor errors are shown and the merge
				' still goes ahead.
				If lintReturn > 0 Then
					Form_ErrorDisplay.DisplayModal(BrowserWindow, lzError)
				End If
				If lintReturn > ErrorCodes.Ok_WithMinorErrors Then Exit Sub	  ' Unrecoverable or Access denied.

				For Each lzLink As CILinkData In lzFinalStateItemList
					' Check that lzLinkset doesn't include the Click To Load item before adding this Final State Item.
					If mzLinkset.CILinks.Exists(lzLink.ObjectID) = False Then
						mzLinkset.CILinks.AddOriginal(lzLink.CILink)
					End If
				Next
				mblnHaveFinalStateItems = True
			End If

			' In this branch the grid is loaded from the merged link set itself, and the empty
			' link set created above is not used.
			lNewLinkset = mzLinkset
		End If

		Call LoadLinkset(lNewLinkset)
	End Sub
	''' <summary>
	''' Each keyboard handler runs the same operation as the matching button and shows any exception
	''' in a modal error form instead of passing it on.
	''' </summary>
	Private Sub lvwLinks_KeyDown_CTRL_C() Handles LinksGrid.KeyUp_Ctrl_C
		Try

			Call CopyLinkedItemsToWeltavelClipboard()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	Private Sub lvwLinks_KeyDown_CTRL_X() Handles LinksGrid.KeyUp_Ctrl_X
		Try

			Call ProcessCut()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	Private Sub lvwLinks_KeyDown_CTRL_V() Handles LinksGrid.KeyUp_Ctrl_V
		Try

			Call ProcessPaste()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	Private Sub lvwLinks_KeyDown_DEL() Handles LinksGrid.KeyUp_Delete
		Try

			Call ProcessDelete()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	Private Sub DeleteLink_Click(sender As Object, e As EventArgs) Handles DeleteLinkButton.Clicked
		Try

			Call ProcessDelete()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	''' <summary>
	''' Each selected link is deleted from the link set by its link ObjectID and its row is removed
	''' from the grid, so the two stay in step.
	''' </summary>
	Protected Overrides Sub RemoveSelectedLinks()
		For Each lzRow As DataStoreRow In LinksGrid.Grid.SelectedRows
			mzLinkset.CILinks.Delete(DirectCast(lzRow.UserData.Item("CILINK"), CILink).ObjectID)
			LinksGrid.Grid.DataStore.RemoveRow(lzRow)
		Next

		LinksGrid.Grid.AutosizeColumns()
	End Sub
	Private Sub SortAndSize()
		LinksGrid.Grid.Sort()
		LinksGrid.Grid.AutosizeColumns()
	End Sub

	''' <summary>
	''' Collects the ObjectSpec held in each selected row's Tag and returns the result of the
	''' clipboard copy.
	''' </summary>
	Protected Overrides Function CopyLinkedItemsToWeltavelClipboard() As Integer

		Dim lList As New LiveObjects
		For Each lzRow As DataStoreRow In LinksGrid.Grid.SelectedRows
			lList.Add(DirectCast(lzRow.Tag, ObjectSpec))
		Next

		Return WeltavelCommonFunctions.CopyItemsToWeltavelClipboard(BrowserWindow, lList)

	End Function
	Private Sub lvwLinks_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LinksGrid.SelectionChanged
		Try

			Call SetActionsButtons()

			' The preview is shown only when exactly one row is selected.
			If LinksGrid.Grid.SelectedKeys.Count = 1 Then
				Call Globals.GetDesktop(BrowserWindow).PreviewItem(DirectCast(LinksGrid.Grid.SelectedRows(0).Tag, ObjectSpec).ObjectID)
			End If
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	''' <summary>
	''' Matching is done on target IDs, but deletion is by link ID, and only for links whose change
	''' type is Added. For example, an Added link to target T5 is removed when T5 is in the list,
	''' while an original link to T5 stays. The IDs are collected first and deleted afterwards, so
	''' the 1-based index loop is not disturbed by the deletions.
	''' </summary>
	Private Sub RemoveAddedAndThenDeletedItems(rzDeletedItemIDs As KeyList)
		Dim lzItemsToRemove As New KeyList
		For lintLoop As Integer = 1 To mzLinkset.CILinks.Count
			If rzDeletedItemIDs.Contains(mzLinkset.CILinks(lintLoop).CILink.TargetObjectID) Then
				If mzLinkset.CILinks(lintLoop).ChangeType = CILinkData.LinkChange.Added Then
					lzItemsToRemove.Add(mzLinkset.CILinks(lintLoop).CILink.ObjectID)
				End If
			End If
		Next

		For Each lstrObjectID As String In lzItemsToRemove
			mzLinkset.CILinks.Delete(lstrObjectID)
		Next
	End Sub
	Private Sub SetActionsButtons()

		Dim lintSelectedRowCount As Integer = LinksGrid.Grid.SelectedRows.Count
		' Display and Edit are enabled for 1 to 5 selected rows; Delete is enabled for any nonzero
		' count.
		DisplayLinkButton.Enabled = (lintSelectedRowCount > 0) AndAlso lintSelectedRowCount <= 5
		EditLinkButton.Enabled = (lintSelectedRowCount > 0) AndAlso lintSelectedRowCount <= 5
		DeleteLinkButton.Enabled = (lintSelectedRowCount > 0)

		If lintSelectedRowCount > 0 Then

			Dim lblnExcludeOLK As Boolean = False

			' History needs every selected link ObjectID to start with "OLK:". One row without it
			' disables the button, as does a selection of more than 5 rows, so 3 OLK rows enable
			' it and 6 do not.
			For Each lzRow As DataStoreRow In LinksGrid.Grid.SelectedRows
				If Not DirectCast(lzRow.UserData.Item("CILINK"), CILink).ObjectID.StartsWith("OLK:") Then
					lblnExcludeOLK = True
					Exit For
				End If
			Next

			HistoryLinkButton.Enabled = (lintSelectedRowCount <= 5) AndAlso ((lblnExcludeOLK = False))
		Else
			HistoryLinkButton.Enabled = False
		End If
	End Sub
	Private Sub LinkButtonClicked(sender As Object, e As EventArgs) Handles DisplayLinkButton.Clicked, HistoryLinkButton.Clicked, EditLinkButton.Clicked
		Try

			' Which button was clicked?
			mActionButton = DirectCast(sender, WebButton)

			Call PerformAction()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	Private Sub PerformAction()

		' Select Case True with Is compares object references, so only the three known button
		' instances trigger an action.
		Select Case True
			Case mActionButton Is DisplayLinkButton
				Call DisplayLink()

			Case mActionButton Is HistoryLinkButton
				Call HistoryLink()

			Case mActionButton Is EditLinkButton
				Call UpdateLink()

		End Select

	End Sub
	Private Sub DisplayLink()

		For Each lzRow As DataStoreRow In LinksGrid.Grid.SelectedRows

			Call Globals.GetDesktop(BrowserWindow).DisplayLink(DirectCast(lzRow.UserData.Item("CILINK"), CILink))

		Next

	End Sub
	Private Sub HistoryLink()

		For Each lzRow As DataStoreRow In LinksGrid.Grid.SelectedRows

			Call WeltavelCommonFunctions.DisplayActionHistory(BrowserWindow, DirectCast(lzRow.UserData.Item("CILINK"), CILink).ObjectID)

		Next

	End Sub

	''' <summary>
	''' Takes a snapshot of the selection and resets the flag before the chain of edit forms starts.
	''' </summary>
	Private Sub UpdateLink()

		mLinksToUpdate = New List(Of CILink)
		For Each lzRow As DataStoreRow In LinksGrid.Grid.SelectedRows

			mLinksToUpdate.Add(DirectCast(lzRow.UserData.Item("CILINK"), CILink))

		Next
		mOneOrMoreLinksUpdated = False

		Call UpdateNextLink()

	End Sub
	Private Sub UpdateNextLink()
		If mLinksToUpdate.Count = 0 Then
			Call AllLinkUpdatesProcessed()

		Else
			' The link is taken off the queue before its form opens, so the close callback sees
			' only the links that remain; the next form opens only from that callback, one at a
			' time.
			mLinkBeingUpdated = mLinksToUpdate(0)
			mLinksToUpdate.RemoveAt(0)
			Dim lform_link As Form_DisplayLink = Form_DisplayLink.DisplayModal(BrowserWindow, mLinkBeingUpdated, DisplayMode.Update, AddressOf LinkformClosed)

		End If
	End Sub
	Private Sub LinkformClosed(sender As Object, result As DialogResult)

		Try

			' Any result other than Ok ends the whole sequence and the remaining queued links are
			' not edited; edits already accepted still cause a reload through the flag.
			If result <> DialogResult.Ok Then
				Call AllLinkUpdatesProcessed()
				Exit Sub

			End If

			Dim lzForm As Form_DisplayLink = DirectCast(sender, Form_DisplayLink)
			Dim lzLink As CILink = lzForm.Link

			' Fields with a matching FieldObjectID take the form's value and new fields are added;
			' fields the form does not return are left unchanged.
			For Each lzField As FieldData In lzLink.Fields

				If mLinkBeingUpdated.Fields.Exists(lzField.FieldObjectID) Then
					mLinkBeingUpdated.Fields(lzField.FieldObjectID).Value = lzField.Value
				Else
					mLinkBeingUpdated.Fields.Add(lzField)
				End If

			Next

			mOneOrMoreLinksUpdated = True
			Call UpdateNextLink()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	''' <summary>
	''' Reloads only when at least one form returned Ok.
	''' </summary>
	Private Sub AllLinkUpdatesProcessed()
		' At the moment, we are just reloading the links grid.  This may not always be the best way of doing this.
		If mOneOrMoreLinksUpdated Then
			LinksGrid.Load(mzLinkset, Nothing)
		End If
	End Sub

	Private Sub ContextMenuPopup(sender As Object, e As EventArgs)
		Try
			LinksGrid.RowContextMenu.BuildMenu(LinksGrid.Grid.SelectedRows)
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	Protected Overrides Sub UpdateHandlerAddedLink(reAction As ObjectAction, rstrObjID As String, rzAffectedCI As CIObject)
		' When a link is added or broadcast, refresh the Link Grid by reloading the LinkSet into it.
		Call LoadLinkset(mzLinkset)
	End Sub
	''' <summary>
	''' A Create event is handled through the reverse link key: if the new object links back to this
	''' item, a mirrored link is added. Delete and Update events apply only to objects whose target
	''' is already in the grid.
	''' </summary>
	Public Overrides Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzAffectedObject As WeltavelObject)

		Select Case reAction
			Case ObjectAction.Create
				' With an empty ObjectID for this item there is nothing for a reverse link's
				' target to match.
				If mzCI.ObjectID = "" Then Exit Sub
				If Not TypeOf rzAffectedObject Is CIObject Then Exit Sub
				Dim lzCI As CIObject = DirectCast(rzAffectedObject, CIObject)
				Dim lzReverseKey As ValidLinkKey = mzValidLinkKey.ToReverseKey
				If lzCI.LinkSets.Exists(lzReverseKey) Then
					For Each lzLinkData As CILinkData In lzCI.LinkSets(lzReverseKey).CILinks
						If lzLinkData.CILink.TargetObjectID = mzCI.ObjectID Then
							' The mirrored link keeps the link ID and detail, uses this side's
							' key, swaps the target and source IDs, and copies the created and
							' updated field values; only the first match is added.
							Dim lzNewLink As New CILink(lzLinkData.CILink.ObjectID, lzLinkData.CILink.CILinkDetail, mzValidLinkKey, lzLinkData.CILink.TargetObjectID, lzLinkData.CILink.SourceObjectID, lzLinkData.CILink.Fields("FLD:A$LKCREATED").Value, lzLinkData.CILink.Fields("FLD:A$LKUPDATED").Value)
							mzLinkset.CILinks.AddOriginal(lzNewLink)
							Call UpdateHandlerAddedLink(reAction, rstrObjID, lzCI)
							Exit For
						End If
					Next
				End If
				Exit Sub
		End Select

		If Not LinksGrid.GetAllTargetIDs.Exists(rstrObjID) Then Exit Sub
		Dim lzTargetRow As DataStoreRow = LinksGrid.GetItemWithTargetIDIfExists(rstrObjID)

		Select Case reAction
			Case ObjectAction.Delete
				LinksGrid.Grid.DataStore.RemoveRow(lzTargetRow)
				LinksGrid.Grid.AutosizeColumns()

			Case ObjectAction.Update
				' Replace the grid row with a new one as the Hint may have changed or potentially be a reserved CIName.
				Dim lzCIObject As CIObject = DirectCast(rzAffectedObject, CIObject)
				Dim lzValues As New List(Of String)
				' The first column is rebuilt from the resolved ObjectSpec text, and columns from
				' index 1 on are copied from the old row along with its CILINK user data; the grid
				' is then sorted again because the new text can change the order.
				lzValues.Add(gzSession.Cache.ResolveObjectReferences(lzCIObject.ToObjectSpec.ToString))
				For lintLoop As Integer = 1 To lzTargetRow.GetValues.Count - 1
					lzValues.Add(lzTargetRow.GetValues(lintLoop))
				Next
				Dim lzNewGridRow As New DataStoreRow(lzValues)
				lzNewGridRow.Tag = lzCIObject.ToObjectSpec
				lzNewGridRow.UserData.Item("CILINK") = lzTargetRow.UserData.Item("CILINK")
				LinksGrid.Grid.DataStore.RemoveRow(lzTargetRow)
				LinksGrid.Grid.DataStore.AddRow(lzNewGridRow)
				Call SortAndSize()
		End Select

	End Sub

	''' <summary>
	''' Only calls SetReadOnly, whose override in this class does nothing.
	''' </summary>
	Public Sub DoCrossFieldChecks()
		Call SetReadOnly()
	End Sub

	Protected Overrides Sub SetReadOnly()
	End Sub
	''' <summary>
	''' The indicator shows only while the field is mandatory and not yet completed.
	''' </summary>
	Protected Overrides Sub SetMandatory()
		SetMandatoryIndicator(mblnMandatory AndAlso (Not IsMandatoryFieldCompleted))
	End Sub
End Class
