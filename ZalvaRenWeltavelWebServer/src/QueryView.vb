' Shows user queries in a grid, offers a context menu over them, and hosts a modal dialog for
' managing query symbolics. QueryListView builds a nine-column store with one row per query, sorts
' it by Name and binds it to the grid. It then keeps the rows in step through UpdateHandler and
' raises QuerySelected or NoQuerySelected as the selection changes. UserQueryContextMenu reads
' back the query objects stored in each row's Tag. Form_QuerySymbolics is opened through
' DisplayModal, which stores a callback that receives the dialog result and the symbolics when the
' form closes; a close with unsaved changes is held back until the user confirms.
#Region " Imports "

Imports System.Collections.Generic
Imports System.ComponentModel
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

#End Region

Public Class QueryListView
	Inherits WeltavelListView
	Implements IUpdateHandler

	''' <summary>
	''' Delegate for the QuerySelected event.
	''' </summary>
	Public Delegate Sub QuerySelectedEventHandler()

	''' <summary>
	''' Raised when a Query is selected.
	''' </summary>
	Public Event QuerySelected As QuerySelectedEventHandler

	''' <summary>
	''' Delegate for the NoQuerySelected event.
	''' </summary>
	Public Delegate Sub NoQuerySelectedEventHandler()

	''' <summary>
	''' Raised when a Query is de-selected.
	''' </summary>
	Public Event NoQuerySelected As NoQuerySelectedEventHandler

	''' <summary>
	''' Default Constructor
	''' </summary>
	''' <param name="rBrowserWindow"></param>
	''' <remarks></remarks>
	Public Sub New(rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow)
		' Single selection means the selection handler only has to tell "none" from "one".
		Grid.MultiSelect = False
	End Sub

	''' <summary>
	''' Loads the QueryListView.
	''' </summary>
	''' <param name="rzQueries">The collection of Queries to load.</param>
	''' <remarks></remarks>
	Public Sub Load(ByRef rzQueries As PublishableItemCollection)

		' The column order here must match the order in which BuildRow appends values: nine
		' columns, nine values.
		Dim lCols As New List(Of DataStoreColumn)
		lCols.Add(New DataStoreColumn("Name", DataStoreColumnType.String))
		lCols.Add(New DataStoreColumn("Type", DataStoreColumnType.String))
		lCols.Add(New DataStoreColumn("Visibility", DataStoreColumnType.String))
		lCols.Add(New DataStoreColumn("Owner", DataStoreColumnType.String))
		lCols.Add(New DataStoreColumn("Shortcut Category", DataStoreColumnType.String))
		lCols.Add(New DataStoreColumn("Description", DataStoreColumnType.String))
		lCols.Add(New DataStoreColumn("Restrict To", DataStoreColumnType.String))
		lCols.Add(New DataStoreColumn("Default view", DataStoreColumnType.String))
		lCols.Add(New DataStoreColumn("ID", DataStoreColumnType.String))

		SetFilterColumn("Name", "Query")

		' The store is keyed on the ID column, which BuildRow fills with the query's ObjectID.
		LoadList(New DataStore(lCols, "ID"), rzQueries)


		' On phones the filter box gets focus once the list is loaded.
		If BrowserWindow.WindowInfo.Type = DeviceType.Phone Then
			Filter.Focus()
		End If

	End Sub

	''' <summary>
	''' Loads a list of Queries.
	''' </summary>
	''' <param name="rStore">The Store that is to display the collection of Queries.</param>
	''' <param name="rzQueries">The collection of Queries to load.</param>
	''' <remarks></remarks>
	Private Sub LoadList(ByVal rStore As DataStore, rzQueries As PublishableItemCollection)

		' A Nothing collection still yields an empty, sorted store bound to the grid.
		If rzQueries IsNot Nothing Then
			' The For Each casts each item to UserQuery, so any other item type throws here.
			For Each lzQuery As UserQuery In rzQueries

				rStore.AddRow(BuildRow(rStore.GetColumns, lzQuery))

			Next
		End If

		rStore.Sort("Name", SortOrder.ASC)

		Grid.SetStore(rStore)

	End Sub

	''' <summary>
	''' Builds a Row for QueryListView.
	''' </summary>
	''' <param name="rCols"></param>
	''' <param name="rzQuery">The Query to build the Row for.</param>
	''' <returns>DataStoreRow.</returns>
	''' <remarks></remarks>
	Private Function BuildRow(ByVal rCols As IReadOnlyList(Of DataStoreColumn), ByVal rzQuery As UserQuery) As DataStoreRow

		Dim lRowData As New List(Of String)

		' Values are appended in the same order as the columns declared in Load.
		lRowData.Add(rzQuery.PublishingOptions.Name) 'Name
		lRowData.Add(rzQuery.Type.ToString)
		If (rzQuery.PublishingOptions.IsPublic()) Then  ' Visibility
			lRowData.Add("Public")
		Else
			lRowData.Add("Private")
		End If

		Dim strOwner As String = rzQuery.PublishingOptions.Owner
		' The owner's cached display text replaces the raw owner value when the session cache
		' knows it; otherwise the raw value is shown.
		If Globals.gzSession.Cache.Exists(strOwner) Then
			strOwner = Globals.gzSession.Cache.ToString(strOwner)
		End If

		lRowData.Add(strOwner)  ' Owner
		lRowData.Add(rzQuery.PublishingOptions.ShortcutCategory)  ' ShortcutCategory
		lRowData.Add(rzQuery.PublishingOptions.Description)  ' Description

		Dim lzSBGroups As New Strings
		' PermittedGroups must be an ArrayList at run time or DirectCast throws; a group ID the
		' cache doesn't know is shown as is.
		For Each lstrGroupID As String In DirectCast(rzQuery.PublishingOptions.PermittedGroups, System.Collections.ArrayList)
			If Globals.gzSession.Cache.Groups.Exists(lstrGroupID) Then
				lzSBGroups.Add(Globals.gzSession.Cache.ToString(lstrGroupID))
			Else
				lzSBGroups.Add(lstrGroupID)
			End If
		Next
		lRowData.Add(lzSBGroups.ToString)  'Restrict To


		lRowData.Add(rzQuery.DefaultView.ToString())  ' Default view
		lRowData.Add(rzQuery.ObjectID)  'ID

		Dim lRow As New DataStoreRow(lRowData)
		' The Tag carries the query itself, so UserQueryContextMenu.BuildMenu can cast each
		' selected row back to a WeltavelObject.
		lRow.Tag = rzQuery

		Return lRow

	End Function

	''' <summary>
	''' Processes a change in Queries selected on the QueryListView.
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub UserListView_SelectedIndexChanged(ByVal sender As Object, e As System.EventArgs) Handles Grid.SelectionChanged

		Try

			' With zero rows selected, Exit Try skips QuerySelected; any other count raises
			' QuerySelected instead.
			Select Case Grid.SelectedRows.Count
				Case 0
					RaiseEvent NoQuerySelected()
					Exit Try
			End Select

			RaiseEvent QuerySelected()

		Catch ex As Exception

			' An exception thrown by a handler of either event is caught here and shown in a modal
			' error dialog.
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))

		End Try

	End Sub

	''' <summary>
	''' Implementation of the UpdateHandler(ObjectActions, String, WeltavelObject) function
	''' </summary>
	''' <param name="reAction"></param>
	''' <param name="rstrObjID"></param>
	''' <param name="rzAffectedObject"></param>
	''' <remarks></remarks>
	Public Overloads Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler

		' Notifications whose ID is not a UserQuery ID are ignored.
		If Not rstrObjID.IsWeltavelObjectType(WeltavelObjectType.UserQuery) Then
			Return

		Else
			Select Case reAction
				Case ObjectAction.Create
					' The assignment converts the affected object at run time, so for Create and
					' Update it must be a UserQuery.
					Dim lzTarget As UserQuery = rzAffectedObject
					AddItem(BuildRow(Grid.DataStore.GetColumns, lzTarget))
				Case ObjectAction.Update
					Dim lzAffected As UserQuery = rzAffectedObject
					' The row is rebuilt from scratch and located by the query's ObjectID, the
					' store's key column.
					UpdateItem(lzAffected.ObjectID, BuildRow(Grid.DataStore.GetColumns, lzAffected))
				Case ObjectAction.Delete
					' Delete uses only the ID and never reads rzAffectedObject.
					RemoveItem(rstrObjID)
			End Select
		End If

	End Sub

End Class


Public Class UserQueryContextMenu
	Inherits WeltavelObjectListViewContextMenu

	''' <summary>
	''' Each value is the position of its item in Items, which matches the add order in the
	''' constructor; reordering either one breaks BuildMenu.
	''' </summary>
	Public Enum MenuItemEntry
		ITEM_RUN = 0
		ITEM_EDIT = 1
		ITEM_DELETE = 2
		ITEM_HISTORY = 3
		ITEM_NEW_SEP = 4
		ITEM_NEWCQL = 5
		ITEM_NEWREPORTINGDB = 6
	End Enum


	Public Sub New(rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow)

		Items.Add(New MenuItem_RunQuery(rBrowserWindow))
		Items.Add(New MenuItem_EditQuery(rBrowserWindow))
		Items.Add(New MenuItem_DeleteQuery(rBrowserWindow))
		Items.Add(New MenuItem_DisplayHistory(rBrowserWindow))
		Items.Add(New WebMenuSeparator(MyBase.BrowserWindow))
		Items.Add(New MenuItem_CreateCQLQuery(rBrowserWindow))
		Items.Add(New MenuItem_CreateReportingDbQuery(rBrowserWindow))

		' Index 6 is the reporting database query item, enabled only when the reporting database
		' is enabled.
		DirectCast(Items.ElementAtOrDefault(6), WebMenuItem).Enabled = gzSession.WeltavelDb.IsReportingDbEnabled

		' Run is the default action.
		DefaultItem = MenuItemEntry.ITEM_RUN

	End Sub

	Public Overrides Sub BuildMenu(rzSelectedItems As List(Of DataStoreRow))

		ClearMenu()

		' The two "new query" items are shown whatever the selection; the per-query items and the
		' separator are shown only when at least one row is selected.
		Items(MenuItemEntry.ITEM_NEWCQL).Visible = True
		Items(MenuItemEntry.ITEM_NEWREPORTINGDB).Visible = True


		If rzSelectedItems.Count > 0 Then
			Items(MenuItemEntry.ITEM_RUN).Visible = True
			Items(MenuItemEntry.ITEM_EDIT).Visible = True
			Items(MenuItemEntry.ITEM_DELETE).Visible = True
			Items(MenuItemEntry.ITEM_HISTORY).Visible = True
			Items(MenuItemEntry.ITEM_NEW_SEP).Visible = True
		End If

		' Rebuilt on every menu build. Each row's Tag must be a WeltavelObject, which BuildRow
		' ensures by tagging the UserQuery. Any other Tag makes DirectCast throw.
		SelectedItems = New ArrayList
		For Each lRow As DataStoreRow In rzSelectedItems
			SelectedItems.Add(DirectCast(lRow.Tag, WeltavelObject))
		Next

	End Sub

End Class


Public Class Form_QuerySymbolics
	Inherits WebForm

	''' <summary>
	''' The callback receives the close result together with the list view's current symbolics.
	''' </summary>
	Public Delegate Sub Form_QuerySymbolics_Closed(ByVal rResult As DialogResult, ByVal rzSymbolics As QuerySymbolicCollection)

	Friend WithEvents pnlButtons As WebToolbar
	Friend WithEvents cmdCancel As WebButton
	Friend WithEvents cmdApply As WebButton
	Friend WithEvents cmdNew As WebButton
	Friend WithEvents lvwSymbolics As QuerySymbolicListView

	Private mModalCallback As Form_QuerySymbolics_Closed

	''' <summary>
	''' Set just before each deliberate Close, so the Closing handler lets the close through without
	''' prompting.
	''' </summary>
	Private mblnOkToClose As Boolean = False

	Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, LayoutType.vbox)

		InitializeComponent()

	End Sub

	Private Sub InitializeComponent()

		Modal = True ' Tell the browser this is a modal dialog/form/whatever.
		ResizableEdges = PanelEdge.North Or PanelEdge.East Or PanelEdge.South Or PanelEdge.West
		Maximizable = True

		Title = "Manage Symbolics"
		IconCls = "weltavel-icon-querySymbolic"

		lvwSymbolics = New QuerySymbolicListView(BrowserWindow)
		lvwSymbolics.RowContextMenu = New QuerySymbolicContextMenu(BrowserWindow, lvwSymbolics)
		lvwSymbolics.Grid.MultiSelect = True
		lvwSymbolics.Width = Width.Percentage(100)
		lvwSymbolics.Flex = 1
		lvwSymbolics.Grid.Flex = 1
		Controls.Add(lvwSymbolics)

		pnlButtons = New WebToolbar(BrowserWindow, LayoutType.Hbox)
		pnlButtons.Width = Width.Percentage(100)

		cmdNew = New WebButton(BrowserWindow)
		cmdNew.Text = "New"
		cmdNew.UI = "button-action"
		cmdNew.Dock = DockArea.Right
		cmdNew.Margins = New Margin(5)
		pnlButtons.Controls.Add(cmdNew)

		cmdCancel = New WebButton(BrowserWindow)
		cmdCancel.Text = "Cancel"
		cmdCancel.UI = "button-cancel"
		cmdCancel.Dock = DockArea.Left
		cmdCancel.Margins = New Margin(5)
		pnlButtons.Controls.Add(cmdCancel)

		cmdApply = New WebButton(BrowserWindow)
		cmdApply.Text = "Apply"
		cmdApply.UI = "button-action"
		cmdApply.Dock = DockArea.Left
		cmdApply.Margins = New Margin(5)
		pnlButtons.Controls.Add(cmdApply)

		Controls.Add(pnlButtons)

		MinHeight = Height.Absolute(200)
		MinWidth = Width.Absolute(300)
		Height = Height.Percentage(50)
		Width = Width.Percentage(50)

	End Sub

	''' <summary>
	''' Construction, then Initialize (size, callback, data), then ShowDialog: the list is loaded
	''' and the callback stored before the form is shown.
	''' </summary>
	Public Shared Sub DisplayModal(ByVal rBrowserWindow As WebBrowserWindow, ByVal rzSymbolics As QuerySymbolicCollection, ByVal rModalCallback As Form_QuerySymbolics_Closed)

		Dim lForm As New Form_QuerySymbolics(rBrowserWindow)
		lForm.Initialize(rzSymbolics, rModalCallback)
		lForm.ShowDialog(AddressOf lForm.FormClosed)

	End Sub

	''' <summary>
	''' Raised when the form closes.
	''' </summary>
	''' <param name="sender">The object that triggered the event.</param>
	''' <param name="result">The result of closing the form. <see cref="DialogResult" /></param>
	''' <remarks></remarks>
	Private Sub FormClosed(sender As Object, result As DialogResult)

		' Run the callback associated with this modal form.
		If mModalCallback IsNot Nothing Then
			' Symbolics are passed whatever the result; the callback must check the result to
			' decide whether to keep them.
			mModalCallback(result, Me.lvwSymbolics.Symbolics)
		End If


	End Sub


	Private Sub Initialize()

		' These absolute sizes replace the 50% sizes set in InitializeComponent.
		Height = Height.Absolute(300)
		Width = Width.Absolute(500)

	End Sub

	''' <summary>
	''' Loads stuff into the form.
	''' </summary>
	''' <param name="rzSymbolics">The currently apply SymbolicCollection.</param>
	''' <remarks></remarks>
	Private Sub Initialize(ByVal rzSymbolics As QuerySymbolicCollection, ByVal rModalCallback As Form_QuerySymbolics_Closed)

		Initialize()
		mModalCallback = rModalCallback
		' The list view's IsSymbolicsChanged, checked on close, is measured against what is loaded
		' here.
		lvwSymbolics.Load(rzSymbolics)

	End Sub


	Private Sub Form_QuerySymbolics_FormClosing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
		Try

			' If nothing changed, the result becomes Cancel and the close goes ahead. If something
			' changed, the close is cancelled and ConfirmClose re-closes the form once the user
			' has answered.
			If Not mblnOkToClose Then
				If Not lvwSymbolics.IsSymbolicsChanged Then
					Me.DialogResult = DialogResult.Cancel
				Else
					Me.BrowserWindow.ConfirmBox("Unsaved Changes", "Symbolics have been changed, do you want to keep the changes?", WebBrowserWindow.ConfirmButtons.YesNoCancel, AddressOf ConfirmClose)
					e.Cancel = True
				End If
			End If

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub ConfirmClose(rButton As WebBrowserWindow.ConfirmButton)
		Try

			' Yes keeps the changes (OK), No discards them (Cancel), and Cancel returns with the
			' flag still false, leaving the form open so a later close prompts again.
			Select Case rButton
				Case WebBrowserWindow.ConfirmButton.Yes
					Me.DialogResult = DialogResult.OK
				Case WebBrowserWindow.ConfirmButton.No
					Me.DialogResult = DialogResult.Cancel
				Case WebBrowserWindow.ConfirmButton.Cancel
					Return
			End Select

			' The flag must be set before Close, or the Closing handler would cancel the close and
			' prompt a second time.
			mblnOkToClose = True
			Close()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Clicked
		Try
			' Cancel closes without the unsaved-changes prompt, so any edits are discarded as a
			' Cancel result.
			Me.DialogResult = DialogResult.Cancel
			mblnOkToClose = True
			Me.Close()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub cmdApply_Click(sender As Object, e As EventArgs) Handles cmdApply.Clicked
		Try
			' Apply closes with OK without prompting, which hands the edited symbolics to the
			' callback.
			Me.DialogResult = DialogResult.OK
			mblnOkToClose = True
			Me.Close()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub cmdNew_Clicked(sender As Object, e As EventArgs) Handles cmdNew.Clicked
		Try
			Me.lvwSymbolics.CreateSymbolic()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

End Class
