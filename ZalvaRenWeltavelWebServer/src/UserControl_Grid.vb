' Shows a DataTable in a super grid under a toolbar. The toolbar has menus to show, hide and pin
' columns, plus buttons to autosize columns and export to CSV or Excel. Initialize and
' ScreenedUpdateHandler store the table in mDataTable, convert its columns and rows to grid form
' and load the grid. Row actions then map the grid's selected index back to the stored DataRow.
' Opening a row as a single item depends on the FLD:A$CIOBJID column, whose presence is kept in
' GridMenu_Display.Visible and read by the selection and double-click handlers. Each event handler
' shows any exception in a modal error form rather than letting it escape.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class UserControl_Grid
	Inherits WebPanel

	''' <summary>
	''' Holds the table last passed to Initialize or ScreenedUpdateHandler. Selection, double-click
	''' and menu handlers read rows from it, so one of those methods must run first.
	''' </summary>
	Private mDataTable As DataTable

	Sub New(rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, LayoutType.vbox)

		'This call is required by the designer.
		InitializeComponent()

	End Sub

	Friend WithEvents Toolbar As WebToolbar
	Friend WithEvents Grid As WebSuperGrid
	Friend WithEvents ShowColumnsButton As WebButton
	Friend WithEvents ShowColumnsMenu As WebContextMenu
	Friend WithEvents PinColumnsButton As WebButton
	Friend WithEvents PinColumnsMenu As WebContextMenu
	Friend WithEvents ExportCsvButton As WebButton
	Friend WithEvents ExportXlsButton As WebButton
	Friend WithEvents GridRowMenu As WebContextMenu
	Friend WithEvents GridMenu_Display As WebMenuItem
	Friend WithEvents GridMenu_ListItems As WebMenuItem
	Friend WithEvents ResizeColsButton As WebButton

	Private Sub InitializeComponent()

		Toolbar = New WebToolbar(BrowserWindow, LayoutType.hbox)
		Toolbar.Dock = DockArea.Top
		Controls.Add(Toolbar)

		Grid = New WebSuperGrid(BrowserWindow)
		Grid.Flex = 1
		Controls.Add(Grid)

		'Grid right-click context menu
		GridRowMenu = New WebContextMenu(BrowserWindow)

		GridMenu_Display = New WebMenuItem(BrowserWindow, "Display", False, Nothing, "Fetching item...", "", "")
		GridMenu_Display.Bold = True
		GridRowMenu.Items.Add(GridMenu_Display)

		GridMenu_ListItems = New WebMenuItem(BrowserWindow, "List all items in row", False, Nothing, "", "", "")
		GridRowMenu.Items.Add(GridMenu_ListItems)
		Grid.ContextMenu = GridRowMenu

		'Column visibility buttons
		ShowColumnsMenu = New WebContextMenu(BrowserWindow)
		ShowColumnsMenu.MaxHeight = Height.Percentage(80)
		ShowColumnsMenu.Scrollable = True
		ShowColumnsButton = New WebButton(BrowserWindow, ShowColumnsMenu)
		ShowColumnsButton.IconCls = "x-fa fa-columns"
		ShowColumnsButton.UI = "icon-button"
		ShowColumnsButton.Text = "Select Columns"
		Toolbar.Controls.Add(ShowColumnsButton)

		'Column pinning buttons
		PinColumnsMenu = New WebContextMenu(BrowserWindow)
		PinColumnsMenu.MaxHeight = Height.Percentage(80)
		PinColumnsMenu.Scrollable = True
		PinColumnsButton = New WebButton(BrowserWindow, PinColumnsMenu)
		PinColumnsButton.IconCls = "weltavel-icon-pin"
		PinColumnsButton.UI = "icon-button"
		PinColumnsButton.Text = "Pin Columns"
		Toolbar.Controls.Add(PinColumnsButton)

		'Fit the grid on screen
		ResizeColsButton = New WebButton(BrowserWindow, Nothing)
		ResizeColsButton.IconCls = "x-fa fa-arrows-h"
		ResizeColsButton.UI = "icon-button"
		ResizeColsButton.Text = "Size to fit"
		Toolbar.Controls.Add(ResizeColsButton)

		'Export csv
		ExportCsvButton = New WebButton(BrowserWindow, Nothing)
		ExportCsvButton.UI = "icon-button"
		ExportCsvButton.IconCls = "weltavel-icon-export2csv"
		ExportCsvButton.ToolTipText = "Export to CSV"
		ExportCsvButton.Dock = DockArea.Right
		ExportCsvButton.Margins = New Margin(5)
		Toolbar.Controls.Add(ExportCsvButton)

		'Export xls
		ExportXlsButton = New WebButton(BrowserWindow, Nothing)
		ExportXlsButton.UI = "icon-button"
		ExportXlsButton.IconCls = "weltavel-icon-export2xls"
		ExportXlsButton.ToolTipText = "Export to Excel"
		ExportXlsButton.Dock = DockArea.Right
		ExportXlsButton.Margins = New Margin(5)
		Toolbar.Controls.Add(ExportXlsButton)

	End Sub

	''' <summary>
	''' Loads a table into the grid and rebuilds both column menus from scratch. Calling it again
	''' replaces the earlier menu items instead of appending to them. Every column starts shown and
	''' unpinned, which matches the check states given below.
	''' </summary>
	Public Sub Initialize(rdtSourceDataTable As DataTable)

		mDataTable = rdtSourceDataTable

		' Get columns and rows from Datatable
		Dim laColumns As List(Of DataStoreColumn) = GetColumnsFromDataTable(mDataTable)
		Dim laRows As List(Of DataStoreRow) = GetRowsFromDataTable(mDataTable)

		' Set the display and listitems buttons enabled if we have a CimObjId column
		GridMenu_Display.Visible = mDataTable.Columns.Contains("FLD:A$CIOBJID")
		' The loading mask appears on double-click only when a double-click will actually open an
		' item.
		Grid.DblClickMaskMessage = If(GridMenu_Display.Visible, "Fetching item...", "")

		' Initialize the super grid with the columns and rows
		Grid.Load(laColumns, laRows)
		' Sizes the columns to their content after loading. The Size to fit button repeats this on
		' demand.
		Grid.AutosizeColumns()

		' Load column visibility menu
		ShowColumnsMenu.Items.Clear(True)

		Dim lbAddAllCols As New WebMenuItem(BrowserWindow, "Show All", False, Nothing, "", "", "")
		lbAddAllCols.IconCls = "x-fa fa-plus-square"
		AddHandler lbAddAllCols.Click, AddressOf ShowAllCols_Clicked
		ShowColumnsMenu.Items.Add(lbAddAllCols)

		Dim lbHideAllCols As New WebMenuItem(BrowserWindow, "Hide All", False, Nothing, "", "", "")
		lbHideAllCols.IconCls = "x-fa fa-minus-square"
		AddHandler lbHideAllCols.Click, AddressOf HideAllCols_Clicked
		ShowColumnsMenu.Items.Add(lbHideAllCols)

		ShowColumnsMenu.Items.Add(New WebMenuSeparator(BrowserWindow))

		' Each check item keeps its DataStoreColumn in Tag. ColumnShow_CheckChanged reads the
		' column name back from there to show or hide the matching grid column.
		For Each lrColumn As DataStoreColumn In laColumns
			Dim lbMenuItem As New WebMenuCheckItem(BrowserWindow, lrColumn.HeaderText, False, Nothing, "")
			AddHandler lbMenuItem.CheckChanged, AddressOf ColumnShow_CheckChanged
			lbMenuItem.Tag = lrColumn
			lbMenuItem.Checked = True
			ShowColumnsMenu.Items.Add(lbMenuItem)
		Next

		' Load column pin menu
		PinColumnsMenu.Items.Clear(True)

		' Built the same way as the visibility menu but unchecked. ColumnPin_CheckChanged pins or
		' unpins by the column name stored in Tag.
		For Each lrColumn As DataStoreColumn In laColumns
			Dim lbMenuItem As New WebMenuCheckItem(BrowserWindow, lrColumn.HeaderText, False, Nothing, "")
			AddHandler lbMenuItem.CheckChanged, AddressOf ColumnPin_CheckChanged
			lbMenuItem.Tag = lrColumn
			lbMenuItem.Checked = False
			PinColumnsMenu.Items.Add(lbMenuItem)
		Next

	End Sub

	''' <summary>
	''' Produces one DataStoreColumn per DataColumn in table order, so grid columns and menu items
	''' follow the table's column order.
	''' </summary>
	Public Shared Function GetColumnsFromDataTable(rDataTable As DataTable) As List(Of DataStoreColumn)

		' Create the list of columns
		Dim laColumns As New List(Of DataStoreColumn)
		For Each lrColumn As DataColumn In rDataTable.Columns
			laColumns.Add(New DataStoreColumn(lrColumn))
		Next

		Return laColumns

	End Function

	''' <summary>
	''' Flattens each DataRow into strings in column order. DBNull becomes an empty string, dates
	''' use the yyyy-MM-dd HH:mm:ss pattern with a 24-hour clock, and everything else goes through
	''' CStr. Rows keep table order, which GetSelectedRow relies on.
	''' </summary>
	Private Shared Function GetRowsFromDataTable(rDataTable As DataTable) As List(Of DataStoreRow)

		' Create the list of rows
		Dim laRows As New List(Of DataStoreRow)
		For Each lrRow As DataRow In rDataTable.Rows
			' Add rows
			Dim laRowValues As Object() = lrRow.ItemArray
			Dim laStringedValues As New List(Of String)
			For liIndex As Integer = 0 To laRowValues.Length - 1
				If IsDBNull(laRowValues(liIndex)) Then
					laStringedValues.Add("")
				ElseIf TypeOf laRowValues(liIndex) Is Date Then
					laStringedValues.Add(CType(laRowValues(liIndex), Date).ToString("yyyy-MM-dd HH:mm:ss"))
				Else
					laStringedValues.Add(CStr(laRowValues(liIndex)))
				End If
			Next

			laRows.Add(New DataStoreRow(laStringedValues))
		Next

		Return laRows

	End Function

	'Column choose buttons
	Private Sub ShowAllCols_Clicked(sender As Object, e As EventArgs)
		Try
			SetAllColsVisibility(True)
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	Private Sub HideAllCols_Clicked(sender As Object, e As EventArgs)
		Try
			SetAllColsVisibility(False)
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' Sets the check state of every check item, skipping the Show All, Hide All and separator
	''' entries because they are not WebMenuCheckItem. It then changes the grid with one call rather
	''' than column by column.
	''' </summary>
	Private Sub SetAllColsVisibility(rVisible As Boolean)
		For Each lbItem As WebMenuComponent In ShowColumnsMenu.Items
			If TypeOf lbItem Is WebMenuCheckItem = False Then
				' Do nothing
			Else
				Dim lbMenuCheckItem As WebMenuCheckItem = CType(lbItem, WebMenuCheckItem)
				lbMenuCheckItem.Checked = rVisible
				Dim lrSuperGridColumn As DataStoreColumn = CType(lbMenuCheckItem.Tag, DataStoreColumn)
			End If
		Next
		If rVisible Then Grid.ShowAllColumns() Else Grid.HideAllColumns()
	End Sub

	''' <summary>
	''' One handler serves all visibility check items. The sender identifies which item changed, and
	''' its Tag supplies the column name.
	''' </summary>
	Private Sub ColumnShow_CheckChanged(sender As Object, e As EventArgs)
		Try
			Dim lbMenuCheckItem As WebMenuCheckItem = CType(sender, WebMenuCheckItem)
			Dim lrColumn As DataStoreColumn = CType(lbMenuCheckItem.Tag, DataStoreColumn)
			If lbMenuCheckItem.Checked Then
				Grid.ShowColumn(lrColumn.Name)
			Else
				Grid.HideColumn(lrColumn.Name)
			End If
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	'Column pin buttons
	Private Sub ColumnPin_CheckChanged(sender As Object, e As EventArgs)
		Try
			Dim lbMenuCheckItem As WebMenuCheckItem = CType(sender, WebMenuCheckItem)
			Dim lrColumn As DataStoreColumn = CType(lbMenuCheckItem.Tag, DataStoreColumn)
			If lbMenuCheckItem.Checked Then
				Grid.PinColumn(lrColumn.Name)
			Else
				Grid.UnpinColumn(lrColumn.Name)
			End If
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	'Export Button Click Events
	Private Sub ExportCsvClicked(sender As Object, e As EventArgs) Handles ExportCsvButton.Clicked
		Try
			Grid.ExportData(WebSuperGrid.ExportFormat.Csv)
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub
	Private Sub ExportXlsClicked(sender As Object, e As EventArgs) Handles ExportXlsButton.Clicked
		Try
			Grid.ExportData(WebSuperGrid.ExportFormat.Xls)
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub ResizeColsButton_Clicked(sender As Object, e As EventArgs) Handles ResizeColsButton.Clicked
		Try
			Grid.AutosizeColumns()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub GridMenu_Display_Click(sender As Object, e As EventArgs) Handles GridMenu_Display.Click
		Try
			DisplaySelectedItem()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' A double-click opens an item only when the table has the object id column; otherwise it does
	''' nothing.
	''' </summary>
	Private Sub Grid_DoubleClicked(sender As Object, e As EventArgs) Handles Grid.DoubleClicked
		Try
			If Not GridMenu_Display.Visible Then Exit Sub
			DisplaySelectedItem()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' Reads the object id from the row at the selected index and asks the desktop to display it.
	''' With no selection it returns without doing anything.
	''' </summary>
	Private Sub DisplaySelectedItem()
		If Grid.SelectedRowIndex < 0 Then Exit Sub
		Dim lsObjId As String = CStr(GetSelectedRow()(mDataTable.Columns("FLD:A$CIOBJID")))
		GetDesktop(BrowserWindow).DisplayItem(lsObjId)
	End Sub

	Private Sub Grid_SelectionChanged(sender As Object, e As EventArgs) Handles Grid.SelectionChanged

		Try

			' With no selection there is nothing to preview.
			If Grid.SelectedRowIndex < 0 Then Exit Sub
			' With an object id column, that column names the single item to preview. Otherwise
			' the row's values are scanned for item ids, and a preview happens only when exactly
			' one is found, so zero or several ids leave the preview unchanged.
			If GridMenu_Display.Visible Then
				' We should have query results, need to preview the item
				GetDesktop(BrowserWindow).PreviewItem(CStr(GetSelectedRow()(mDataTable.Columns("FLD:A$CIOBJID"))))
			Else
				' Preview the only item in this row
				Dim laItems As KeyList = GetItemIdsInRow(GetSelectedRow())
				If laItems.Count = 1 Then
					GetDesktop(BrowserWindow).PreviewItem(laItems(0))
				End If
			End If

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try

	End Sub

	Private Sub GridMenu_ListItems_Click(sender As Object, e As EventArgs) Handles GridMenu_ListItems.Click
		Try
			GetDesktop(BrowserWindow).DisplayItemList(GetItemIdsInRow(GetSelectedRow), "Item List")
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' Returns Nothing when no row is selected. The grid index is used directly on mDataTable.Rows,
	''' which lines up because grid rows were built from the table in its own order.
	''' </summary>
	Private Function GetSelectedRow() As DataRow
		If Grid.SelectedRowIndex < 0 Then Return Nothing
		Return mDataTable.Rows(Grid.SelectedRowIndex)
	End Function

	''' <summary>
	''' Keeps each value of the row whose string form gives an object type from zero up to
	''' CIVersion, in column order. Values outside that range are left out.
	''' </summary>
	Private Function GetItemIdsInRow(rRow As DataRow) As KeyList
		Dim laItems As New KeyList
		For Each lXo As Object In rRow.ItemArray
			Dim lsStringedXo As String = lXo.ToString
			Dim leType As WeltavelObjectType = lsStringedXo.GetWeltavelObjectTypeFromObjectId
			If leType >= 0 AndAlso leType <= WeltavelObjectType.CIVersion Then
				laItems.Add(lsStringedXo)
			End If
		Next
		Return laItems
	End Function

	''' <summary>
	''' Reloads the grid from a new table and refreshes the object id check. It leaves the column
	''' menus and the double-click mask as Initialize last built them, so menu items keep the column
	''' objects from the earlier table.
	''' </summary>
	Public Sub ScreenedUpdateHandler(rdtSourceDataTable As DataTable)
		mDataTable = rdtSourceDataTable

		' Get columns and rows from Datatable
		Dim laColumns As List(Of DataStoreColumn) = GetColumnsFromDataTable(mDataTable)
		Dim laRows As List(Of DataStoreRow) = GetRowsFromDataTable(mDataTable)

		' Set the display button enabled if we have a CimObjId column
		GridMenu_Display.Visible = mDataTable.Columns.Contains("FLD:A$CIOBJID")

		' Initialize the super grid with the columns and rows
		Grid.Load(laColumns, laRows)
		Grid.AutosizeColumns()
	End Sub

End Class
