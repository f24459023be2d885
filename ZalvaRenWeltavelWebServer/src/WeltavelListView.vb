Imports ZalvaRen.Wasp

''' <summary>
''' A list of rows: a toolbar (filter box, refresh, show or hide items in final state, new,
''' export to CSV), the grid and a status bar with the number of rows. The filter box keeps only
''' the rows whose filter column contains its text; the other rows are kept aside and put back
''' when the text changes, and a grid given another store starts with none kept aside. A double
''' click runs the row context menu's default entry; when there is none, DoubleClicked is raised.
''' </summary>
Public Class WeltavelListView
    Inherits WebPanel

    Public Event SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DoubleClicked(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' The New button was clicked (shown while AllowNew).
    ''' </summary>
    Public Event AddNew(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' The list must be loaded again: Refresh was clicked, or the show/hide button changed
    ''' HideItemsInFinalState.
    ''' </summary>
    Public Event RebuildRequired(ByVal sender As Object, ByVal e As EventArgs)
    Public Event KeyUp_Delete(ByVal sender As Object, ByVal e As EventArgs)
    Public Event KeyUp_Ctrl_C(ByVal sender As Object, ByVal e As EventArgs)
    Public Event KeyUp_Ctrl_V(ByVal sender As Object, ByVal e As EventArgs)
    Public Event KeyUp_Ctrl_X(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' The user moved, resized or hid columns of a grid given ColsConfig while AllowColumnReorder;
    ''' rColConfig holds the new layout.
    ''' </summary>
    Public Event ColumnsReconfigured(ByVal sender As Object, ByVal rColConfig As ColumnsConfig)

    Public WithEvents Grid As ListViewGrid
    Private WithEvents mFilter As WebTextBox
    Private WithEvents mRefreshButton As WebButton
    Private WithEvents mShowHideButton As WebButton
    Private WithEvents mNewButton As WebButton
    Private WithEvents mExportCsvButton As WebButton
    Private mToolbar As WebToolbar
    Private mStatusbar As WebToolbar
    Private mRowContextMenu As WeltavelListViewContextMenu

    Private mblnHideItemsInFinalState As Boolean
    Private mblnHideToolbarAndStatusBarsWhenEmpty As Boolean
    Private mstrFilterColumn As String = ""
    Private mstrFilterKey As String = ""
    ''' <summary>
    ''' Filter text of each filter key the list has shown (see SetFilterColumn).
    ''' </summary>
    Private ReadOnly mFilterTexts As New Dictionary(Of String, String)
    ''' <summary>
    ''' Rows of mHiddenRowsStore that the filter keeps out of the grid.
    ''' </summary>
    Private ReadOnly mHiddenRows As New List(Of DataStoreRow)
    Private mHiddenRowsStore As DataStore

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        DisplayTitle = False

        mToolbar = New WebToolbar(BrowserWindow, LayoutType.hbox)
        Controls.Add(mToolbar)

        mFilter = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.Search)
        mFilter.Cue = "Filter"
        mFilter.ChangeEventEnabled = True
        mFilter.Width = Width.Absolute(200)
        mFilter.Margins = New Margin(5)
        mToolbar.Controls.Add(mFilter)

        mRefreshButton = New WebButton(BrowserWindow, Nothing)
        mRefreshButton.UI = "icon-button"
        mRefreshButton.IconCls = "x-fa fa-refresh"
        mRefreshButton.ToolTipText = "Refresh"
        mToolbar.Controls.Add(mRefreshButton)

        mShowHideButton = New WebButton(BrowserWindow, Nothing)
        mShowHideButton.UI = "icon-button"
        mShowHideButton.Visible = False
        mToolbar.Controls.Add(mShowHideButton)

        mNewButton = New WebButton(BrowserWindow, Nothing)
        mNewButton.UI = "icon-button"
        mNewButton.IconCls = "weltavel-icon-itemNew"
        mNewButton.Text = "New"
        mNewButton.ToolTipText = "Create a new item"
        mNewButton.Visible = False
        mToolbar.Controls.Add(mNewButton)

        mExportCsvButton = New WebButton(BrowserWindow, Nothing)
        mExportCsvButton.UI = "icon-button"
        mExportCsvButton.IconCls = "weltavel-icon-export2csv"
        mExportCsvButton.ToolTipText = "Export to CSV"
        mExportCsvButton.Dock = DockArea.right
        mExportCsvButton.Margins = New Margin(5)
        mToolbar.Controls.Add(mExportCsvButton)

        Grid = New ListViewGrid(Me)
        Grid.MultiSelect = True
        Grid.Flex = 1
        Controls.Add(Grid)

        mStatusbar = New WebToolbar(BrowserWindow, LayoutType.hbox)
        Controls.Add(mStatusbar)

        UpdateShowHideButton()
        UpdateStatusbar()
    End Sub

#Region " Properties "

    Public ReadOnly Property Toolbar As WebToolbar
        Get
            Return mToolbar
        End Get
    End Property

    Public ReadOnly Property Statusbar As WebToolbar
        Get
            Return mStatusbar
        End Get
    End Property

    Public ReadOnly Property Filter As WebTextBox
        Get
            Return mFilter
        End Get
    End Property

    Public ReadOnly Property ExportCsvButton As WebButton
        Get
            Return mExportCsvButton
        End Get
    End Property

    ''' <summary>
    ''' The menu opened on the grid's rows. It is built from the selected rows each time it opens,
    ''' and a double click runs its DefaultItem.
    ''' </summary>
    Public Property RowContextMenu As WeltavelListViewContextMenu
        Get
            Return mRowContextMenu
        End Get
        Set(ByVal value As WeltavelListViewContextMenu)
            If mRowContextMenu IsNot Nothing Then RemoveHandler mRowContextMenu.Before_Dropdown, AddressOf RowContextMenu_Before_Dropdown
            mRowContextMenu = value
            If mRowContextMenu IsNot Nothing Then AddHandler mRowContextMenu.Before_Dropdown, AddressOf RowContextMenu_Before_Dropdown
            Grid.SetContextMenu(mRowContextMenu)
        End Set
    End Property

    ''' <summary>
    ''' Column layout handed to the grid with the store by the subclasses.
    ''' </summary>
    Public Property ColsConfig As ColumnsConfig

    ''' <summary>
    ''' True keeps the user's column changes: ColumnsReconfigured is raised for them.
    ''' </summary>
    Public Property AllowColumnReorder As Boolean

    Public Property AllowRefresh As Boolean
        Get
            Return mRefreshButton.Visible
        End Get
        Set(ByVal value As Boolean)
            mRefreshButton.Visible = value
        End Set
    End Property

    Public Property AllowShowHide As Boolean
        Get
            Return mShowHideButton.Visible
        End Get
        Set(ByVal value As Boolean)
            mShowHideButton.Visible = value
        End Set
    End Property

    Public Property AllowNew As Boolean
        Get
            Return mNewButton.Visible
        End Get
        Set(ByVal value As Boolean)
            mNewButton.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Whether items in a final state are left out when the list is loaded. Setting it only
    ''' changes the show/hide button; the show/hide button also raises RebuildRequired.
    ''' </summary>
    Public Property HideItemsInFinalState As Boolean
        Get
            Return mblnHideItemsInFinalState
        End Get
        Set(ByVal value As Boolean)
            mblnHideItemsInFinalState = value
            UpdateShowHideButton()
        End Set
    End Property

    ''' <summary>
    ''' True hides the toolbar and the status bar while the list has no rows.
    ''' </summary>
    Public Property HideToolbarAndStatusBarsWhenEmpty As Boolean
        Get
            Return mblnHideToolbarAndStatusBarsWhenEmpty
        End Get
        Set(ByVal value As Boolean)
            mblnHideToolbarAndStatusBarsWhenEmpty = value
            UpdateStatusbar()
        End Set
    End Property

#End Region

#Region " Rows "

    ''' <summary>
    ''' Filters on column rColumn (its name or header text; "" = the first column). rLabel keys
    ''' the filter text: the list keeps the text typed under each key and shows it again when
    ''' SetFilterColumn is called with that key.
    ''' </summary>
    Public Sub SetFilterColumn(ByVal rColumn As String, Optional ByVal rLabel As String = "")
        mstrFilterColumn = If(rColumn, "")
        If rLabel = mstrFilterKey Then Exit Sub

        mFilterTexts(mstrFilterKey) = mFilter.Text
        mstrFilterKey = If(rLabel, "")
        Dim strText As String = ""
        mFilterTexts.TryGetValue(mstrFilterKey, strText)
        mFilter.Text = strText
    End Sub

    ''' <summary>
    ''' Adds rRow to the grid's store in its sort order; it stays out of sight if the filter text
    ''' does not match it.
    ''' </summary>
    Public Sub AddItem(ByVal rRow As DataStoreRow)
        Grid.DataStore.AddRow(rRow)
        ApplyFilter(True)
    End Sub

    ''' <summary>
    ''' Removes the row whose key is rKey, shown or filtered out.
    ''' </summary>
    Public Sub RemoveItem(ByVal rKey As String)
        Dim lblnRestored As Boolean = RestoreHiddenRows()
        Grid.DataStore.RemoveRow(rKey)
        ApplyFilter(lblnRestored)
    End Sub

    ''' <summary>
    ''' Replaces the row whose key is rKey by rRow; nothing when the list has no such row.
    ''' </summary>
    Public Sub UpdateItem(ByVal rKey As String, ByVal rRow As DataStoreRow)
        Dim lblnRestored As Boolean = RestoreHiddenRows()
        Dim lzOldRow As DataStoreRow = Grid.DataStore.GetRow(rKey)
        If lzOldRow IsNot Nothing Then
            Grid.DataStore.RemoveRow(lzOldRow)
            Grid.DataStore.AddRow(rRow)
        End If
        ApplyFilter(lblnRestored OrElse lzOldRow IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Removes every row; the columns stay.
    ''' </summary>
    Public Sub Clear()
        mHiddenRows.Clear()
        For Each lzRow As DataStoreRow In Grid.DataStore.GetRows
            Grid.DataStore.RemoveRow(lzRow)
        Next
        UpdateStatusbar()
    End Sub

    Public Sub AutosizeColumns()
        Grid.AutosizeColumns()
    End Sub

    ''' <summary>
    ''' The rows shown, as text without HTML: columns named as the store's columns, captioned
    ''' with their header text. The CSV export writes this table.
    ''' </summary>
    Public Overridable Function ToDataTable() As DataTable
        Dim lzTable As New DataTable
        Dim lzColumns As IReadOnlyList(Of DataStoreColumn) = Grid.DataStore.GetColumns
        For Each lzColumn As DataStoreColumn In lzColumns
            lzTable.Columns.Add(lzColumn.Name, GetType(String)).Caption = lzColumn.HeaderText
        Next
        For Each lzRow As DataStoreRow In Grid.DataStore.GetRows
            Dim lzValues(lzColumns.Count - 1) As Object
            For intColumn As Integer = 0 To lzColumns.Count - 1
                lzValues(intColumn) = GetPlainText(lzRow.GetValue(intColumn))
            Next
            lzTable.Rows.Add(lzValues)
        Next
        Return lzTable
    End Function

    ''' <summary>
    ''' Numeric fields (integer or decimal) give Float columns, whose values the lists write
    ''' unformatted, and date-time fields DateTime columns; every other field is shown as
    ''' formatted text (String).
    ''' </summary>
    Protected Function GetDataColumnType(ByVal rFieldDef As Common.FieldDef) As DataStoreColumnType
        Select Case rFieldDef.Type
            Case Common.FieldDef.FieldType.Integer, Common.FieldDef.FieldType.Float
                Return DataStoreColumnType.Float
            Case Common.FieldDef.FieldType.DateTime
                Return DataStoreColumnType.DateTime
            Case Else
                Return DataStoreColumnType.String
        End Select
    End Function

    ''' <summary>
    ''' Puts the filtered-out rows back, then keeps aside the rows whose filter column does not
    ''' contain the filter text (ignoring case and HTML). Rows put back or added are ordered by
    ''' the store's last sort; rblnSort sorts even when no row is put back here (the caller put
    ''' rows back or added one).
    ''' </summary>
    Private Sub ApplyFilter(ByVal rblnSort As Boolean)
        Dim lzStore As DataStore = Grid.DataStore
        Dim lblnMoved As Boolean = RestoreHiddenRows()

        Dim strText As String = mFilter.Text.Trim
        If strText <> "" AndAlso lzStore.GetColumns.Count > 0 Then
            Dim intColumn As Integer = GetFilterColumnIndex(lzStore.GetColumns)
            For Each lzRow As DataStoreRow In lzStore.GetRows
                If GetPlainText(lzRow.GetValue(intColumn)).IndexOf(strText, StringComparison.CurrentCultureIgnoreCase) < 0 Then mHiddenRows.Add(lzRow)
            Next
            For Each lzRow As DataStoreRow In mHiddenRows
                lzStore.RemoveRow(lzRow)
            Next
        End If

        If lblnMoved OrElse rblnSort Then Grid.Sort()
        UpdateStatusbar()
    End Sub

    ''' <summary>
    ''' Adds the rows kept aside back to the grid's store; True when there were any. Rows kept
    ''' aside from a store the grid no longer shows are dropped.
    ''' </summary>
    Private Function RestoreHiddenRows() As Boolean
        Dim lzStore As DataStore = Grid.DataStore
        If lzStore IsNot mHiddenRowsStore Then
            mHiddenRows.Clear()
            mHiddenRowsStore = lzStore
        End If
        If mHiddenRows.Count = 0 Then Return False

        For Each lzRow As DataStoreRow In mHiddenRows
            lzStore.AddRow(lzRow)
        Next
        mHiddenRows.Clear()
        Return True
    End Function

    Private Function GetFilterColumnIndex(ByVal rColumns As IReadOnlyList(Of DataStoreColumn)) As Integer
        If mstrFilterColumn = "" Then Return 0
        For intColumn As Integer = 0 To rColumns.Count - 1
            If rColumns(intColumn).Name = mstrFilterColumn OrElse rColumns(intColumn).HeaderText = mstrFilterColumn Then Return intColumn
        Next
        Return 0
    End Function

    Private Shared Function GetPlainText(ByVal rValue As String) As String
        Return System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(If(rValue, ""), "<[^>]*>", "")).Trim
    End Function

    ''' <summary>
    ''' "n items", or "n of m items" while the filter keeps rows aside.
    ''' </summary>
    Private Sub UpdateStatusbar()
        Dim intShown As Integer = Grid.DataStore.RowCount
        Dim intTotal As Integer = intShown + mHiddenRows.Count
        Dim strItems As String = If(intTotal = 1, "item", "items")
        If mHiddenRows.Count > 0 Then
            mStatusbar.Html = String.Format("{0} of {1} {2}", intShown, intTotal, strItems)
        Else
            mStatusbar.Html = String.Format("{0} {1}", intTotal, strItems)
        End If

        If mblnHideToolbarAndStatusBarsWhenEmpty Then
            mToolbar.Visible = intTotal > 0
            mStatusbar.Visible = intTotal > 0
        End If
    End Sub

    Private Sub UpdateShowHideButton()
        If mblnHideItemsInFinalState Then
            mShowHideButton.Text = "Show items in final state"
            mShowHideButton.IconCls = "x-fa fa-eye"
        Else
            mShowHideButton.Text = "Hide items in final state"
            mShowHideButton.IconCls = "x-fa fa-eye-slash"
        End If
    End Sub

#End Region

#Region " Event handlers "

    Private Sub Grid_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Grid.SelectionChanged
        UpdateStatusbar()
        RaiseEvent SelectionChanged(Me, e)
    End Sub

    Private Sub Grid_KeyUp_Ctrl_C(ByVal sender As Object, ByVal e As EventArgs) Handles Grid.KeyUp_Ctrl_C
        RaiseEvent KeyUp_Ctrl_C(Me, e)
    End Sub

    Private Sub Grid_KeyUp_Ctrl_X(ByVal sender As Object, ByVal e As EventArgs) Handles Grid.KeyUp_Ctrl_X
        RaiseEvent KeyUp_Ctrl_X(Me, e)
    End Sub

    Private Sub mFilter_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mFilter.TextChanged
        Try
            ApplyFilter(False)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub mRefreshButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles mRefreshButton.Clicked
        RaiseEvent RebuildRequired(Me, EventArgs.Empty)
    End Sub

    Private Sub mShowHideButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles mShowHideButton.Clicked
        HideItemsInFinalState = Not HideItemsInFinalState
        RaiseEvent RebuildRequired(Me, EventArgs.Empty)
    End Sub

    Private Sub mNewButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles mNewButton.Clicked
        RaiseEvent AddNew(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Writes ToDataTable to a CSV file in the TEMP file store (UTF-8, every value quoted) and
    ''' sends it to the browser.
    ''' </summary>
    Private Sub mExportCsvButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles mExportCsvButton.Clicked
        Try
            Dim lzTable As DataTable = ToDataTable()
            Dim lzCsv As New System.Text.StringBuilder
            lzCsv.AppendLine(String.Join(",", lzTable.Columns.Cast(Of DataColumn).Select(Function(c) ToCsvField(c.Caption))))
            For Each lzRow As DataRow In lzTable.Rows
                lzCsv.AppendLine(String.Join(",", lzRow.ItemArray.Select(Function(v) ToCsvField(If(IsDBNull(v), "", Convert.ToString(v))))))
            Next

            Dim strFilename As String = WeltavelCommonFunctions.GetWeltavelTempFileName("Export", "csv")
            IO.File.WriteAllText(IO.Path.Combine(WeltavelAppManager.GetTempFilesFilepath(), strFilename), lzCsv.ToString, System.Text.Encoding.UTF8)
            BrowserWindow.DownloadFile(WeltavelAppManager.FILESTORE_TEMP, strFilename, "", False)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Shared Function ToCsvField(ByVal rValue As String) As String
        Return """" & If(rValue, "").Replace("""", """""") & """"
    End Function

    Private Sub RowContextMenu_Before_Dropdown(ByVal sender As Object, ByVal e As BeforeDropdownEventArgs)
        Try
            mRowContextMenu.BuildMenu(Grid.SelectedRows)
            e.Cancel = Not mRowContextMenu.HasVisibleItems
        Catch ex As Exception
            e.Cancel = True
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' A double click on a row runs the row menu's default entry on the selected rows; when the
    ''' menu has none (DefaultItem -1) or there is no menu, DoubleClicked is raised instead.
    ''' </summary>
    Private Sub OnGridDoubleClicked()
        Try
            Dim lblnHandled As Boolean = False
            If mRowContextMenu IsNot Nothing AndAlso Grid.SelectedRows.Count > 0 Then
                mRowContextMenu.BuildMenu(Grid.SelectedRows)
                mRowContextMenu.DefaultAction(Grid.SelectedRows, lblnHandled)
            End If
            If Not lblnHandled Then RaiseEvent DoubleClicked(Me, EventArgs.Empty)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub OnGridKeyUp(ByVal rEvent As EventType)
        Select Case rEvent
            Case EventType.KeyUp_Delete
                RaiseEvent KeyUp_Delete(Me, EventArgs.Empty)
            Case EventType.KeyUp_Ctrl_V
                RaiseEvent KeyUp_Ctrl_V(Me, EventArgs.Empty)
        End Select
    End Sub

    Private Sub OnGridColumnsChanged(ByVal rColumnsConfig As ColumnsConfig)
        ColsConfig = rColumnsConfig
        If AllowColumnReorder Then RaiseEvent ColumnsReconfigured(Me, rColumnsConfig)
    End Sub

#End Region

    ''' <summary>
    ''' The list's grid: a WebGrid that tells its list when it is given a store or its columns
    ''' are sized (so the filter and the status bar follow), shows the list's row menu, and reads
    ''' the double click, Delete, Ctrl+V and column changes for the list.
    ''' </summary>
    Public Class ListViewGrid
        Inherits WebGrid

        Private ReadOnly mOwner As WeltavelListView
        Private mColumnsConfig As ColumnsConfig

        Friend Sub New(ByVal rOwner As WeltavelListView)
            MyBase.New(rOwner.BrowserWindow)
            mOwner = rOwner
        End Sub

        ''' <summary>
        ''' WebGrid.SetStore, then the list's filter text is applied to rStore.
        ''' </summary>
        Public Shadows Sub SetStore(ByVal rStore As DataStore, Optional ByVal rColumnsConfig As ColumnsConfig = Nothing)
            MyBase.SetStore(rStore, rColumnsConfig)
            mColumnsConfig = rColumnsConfig
            mOwner.ApplyFilter(False)
        End Sub

        ''' <summary>
        ''' WebGrid.AutosizeColumns; callers size the columns after changing the store's rows, so
        ''' the status bar is brought up to date too.
        ''' </summary>
        Public Shadows Sub AutosizeColumns()
            MyBase.AutosizeColumns()
            mOwner.UpdateStatusbar()
        End Sub

        ''' <summary>
        ''' The browser opens rMenu on a right click on a row (the menu's Before_Dropdown).
        ''' </summary>
        Friend Sub SetContextMenu(ByVal rMenu As WebContextMenu)
            SetProperty("contextMenu", If(rMenu Is Nothing, Nothing, rMenu.Id))
        End Sub

        ''' <summary>
        ''' Reads Double_Click, KeyUp_Delete and KeyUp_Ctrl_V (evtData "") for the list; after
        ''' WebGrid has recorded a Grid_Columns_Changed in the ColumnsConfig given with the store,
        ''' the list is told.
        ''' </summary>
        Protected Overrides Sub HandleEvent(ByVal rEvent As EventType, ByVal rData As String)
            Select Case rEvent
                Case EventType.Double_Click
                    mOwner.OnGridDoubleClicked()
                Case EventType.KeyUp_Delete, EventType.KeyUp_Ctrl_V
                    mOwner.OnGridKeyUp(rEvent)
                Case Else
                    MyBase.HandleEvent(rEvent, rData)
                    If rEvent = EventType.Grid_Columns_Changed AndAlso mColumnsConfig IsNot Nothing Then mOwner.OnGridColumnsChanged(mColumnsConfig)
            End Select
        End Sub

    End Class

End Class
