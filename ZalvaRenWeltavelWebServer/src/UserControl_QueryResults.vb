Imports System.Data.SqlClient

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

''' <summary>
''' Shows query results in one of two forms: live objects from a query, or a DataTable from SQL. It
''' switches between a "no items" banner and a tab panel holding list, grid and chart views, and
''' applies object change notifications through IUpdateHandler while live objects are shown.
''' </summary>
Public Class UserControl_QueryResults
	Inherits WebContainer
	Implements IUpdateHandler

	''' <summary>
	''' Set only by Display(LiveObjects). It is Nothing while a DataTable or an empty result is
	''' shown, and UpdateHandler ignores every notification in that state.
	''' </summary>
	Private mzLiveObjects As LiveObjects
	Private mzDataTable As DataTable

	Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, LayoutType.vbox)
		InitializeComponent()
		Call Initialise()
	End Sub
	Friend WithEvents ResultsTab As WebTabPanel
	Friend WithEvents ResultsList As UserControl_CisTabbedByType
	Friend WithEvents ResultsGrid As UserControl_Grid
	Friend WithEvents ResultsChart As UserControl_ChartManager
	Friend WithEvents NoItemsLabel As WebToolbar
	Friend WithEvents WarningLabel As WebToolbar

#Region " Windows Form Designer generated code "
	Private Sub InitializeComponent()

		Me.NoItemsLabel = New WebToolbar(BrowserWindow, LayoutType.hbox)
		With Me.NoItemsLabel
			.UI = "toolbar-info"
			.Title = "No matching items found"
			.Flex = 1
			.Width.SetPercent(100)
		End With
		Me.Controls.Add(Me.NoItemsLabel)

		Me.ResultsTab = New WebTabPanel(Me.BrowserWindow)
		With Me.ResultsTab
			.Width.SetPercent(100)
			.Flex = 1
		End With
		Me.Controls.Add(Me.ResultsTab)

		Me.ResultsList = New UserControl_CisTabbedByType(Me.BrowserWindow)
		With Me.ResultsList
			.Title = "List"
			.Flex = 1
			.Width.SetPercent(100)
		End With
		Me.ResultsTab.Controls.Add(Me.ResultsList)

		Me.ResultsGrid = New UserControl_Grid(Me.BrowserWindow)
		With Me.ResultsGrid
			.Title = "Grid"
			.Flex = 1
			.Width.SetPercent(100)
		End With
		Me.ResultsTab.Controls.Add(Me.ResultsGrid)

		Me.ResultsChart = New UserControl_ChartManager(Me.BrowserWindow)
		With Me.ResultsChart
			.Title = "Chart"
			.Flex = 1
			.Width.SetPercent(100)
		End With
		Me.ResultsTab.Controls.Add(Me.ResultsChart)

		Me.WarningLabel = New WebToolbar(BrowserWindow, LayoutType.hbox)
		With Me.WarningLabel
			.UI = "toolbar-error"
		End With
		Me.Controls.Add(Me.WarningLabel)

		With Me.ResultsChart
			.ChartType = ChartUserConfig.ChartType.RadarPlot
			.CIQuery = Nothing
			.DataFormat = ChartUserConfig.ChartDataFormat.Unsummarised
			.DataTable_Base = Nothing
			.GroupBy_Field1 = ""
			.GroupBy_Field2 = ""
			.GroupingPeriod = ChartUserConfig.DateGroupingPeriod.ByMonth
			.LiveObjects = Nothing
			.Location = New System.Drawing.Point(0, 0)
			.Name = "ResultsChart"
			.Options_Visible = True
		End With

	End Sub
#End Region

	''' <summary>
	''' Runs after InitializeComponent because it uses the controls created there; the control
	''' starts hidden behind the "no items" banner with no warning.
	''' </summary>
	Private Sub Initialise()
		Me.WarningLabel.Visible = False
		Call ShowNoResults()
		Me.ResultsChart.Options_Visible = True
	End Sub

	Public Sub Display(ByVal rzResults As LiveObjects)

		' Clears any warning left over from a DataTable display. ShowResults and ShowNoResults set
		' the warning label's visibility from its Title, so the title must be cleared first.
		Me.WarningLabel.Title = ""

		If rzResults Is Nothing OrElse rzResults.Count = 0 Then

			mzLiveObjects = Nothing
			Call ShowNoResults()

		Else

			mzLiveObjects = rzResults
			mzDataTable = Nothing

			Call ShowResults()

			Me.ResultsList.Visible = True
			Me.ResultsList.Initialise(rzResults)

			' The grid needs a DataTable built from the objects using the session caches, while
			' the list and the chart take the LiveObjects directly.
			Me.ResultsGrid.Initialize(rzResults.ToDataTableForGrid(gzSession.Cache, gzSession.Cache.GetGeneralObjectCache, True))
			Me.ResultsChart.LoadData(rzResults)
			' The List tab is chosen only if no visible tab is already selected, so a view the
			' user picked survives a re-run.
			Call EnsureTabDisplayed(Me.ResultsList)

		End If

	End Sub

	''' <summary>
	''' The warning title is set before ShowResults or ShowNoResults runs, because both of them
	''' derive the label's visibility from that title.
	''' </summary>
	Public Sub Display(ByVal rzResults As DataTable, ByVal rstrWarning As String)

		If rstrWarning = "" Then
			Me.WarningLabel.Title = ""
			Me.WarningLabel.Visible = False
		Else
			Me.WarningLabel.Title = $"WARNING: {rstrWarning}"
			Me.WarningLabel.Visible = True
		End If

		If rzResults Is Nothing OrElse rzResults.Rows.Count = 0 Then

			mzLiveObjects = Nothing
			Call ShowNoResults()

		Else

			mzDataTable = rzResults
			mzLiveObjects = Nothing

			Call ShowResults()

			' The list view works only with LiveObjects, so it is hidden here. If the List tab was
			' selected, EnsureTabDisplayed then finds it invisible and switches to the grid.
			Me.ResultsList.Visible = False

			Me.ResultsGrid.Initialize(rzResults)
			Me.ResultsChart.LoadData(rzResults)
			Call EnsureTabDisplayed(Me.ResultsGrid)

		End If

	End Sub

	''' <summary>
	''' Keeps the current tab if one is selected and visible, and otherwise selects rDefaultTab. For
	''' example, after a list view, a SQL query hides the List tab, so the Grid tab is selected.
	''' </summary>
	Public Sub EnsureTabDisplayed(ByVal rDefaultTab As WebPanel)

		If Not Me.ResultsTab.SelectedTab Is Nothing AndAlso Me.ResultsTab.SelectedTab.Visible Then Exit Sub
		Me.ResultsTab.Select(rDefaultTab)

	End Sub

	''' <summary>
	''' Dropping the live objects also makes UpdateHandler ignore later notifications; the warning
	''' title is left unchanged.
	''' </summary>
	Public Sub Clear()
		mzLiveObjects = Nothing
		Call ShowNoResults()
	End Sub

	Private Sub ShowResults()
		Me.NoItemsLabel.Visible = False
		Me.ResultsTab.Visible = True
		' The warning is visible exactly when it has a non-empty title.
		Me.WarningLabel.Visible = Me.WarningLabel.Title <> ""
	End Sub
	Private Sub ShowNoResults()
		Me.NoItemsLabel.Visible = True
		Me.ResultsTab.Visible = False
		Me.WarningLabel.Visible = Me.WarningLabel.Title <> ""
	End Sub

	Public Property ChartConfig As ChartUserConfig
		Get
			Return ResultsChart.UserConfig
		End Get
		Set(value As ChartUserConfig)
			' The setter stores a clone, so later changes to the caller's object do not reach the
			' chart. The getter returns the chart's own instance.
			ResultsChart.UserConfig = value.Clone
		End Set
	End Property

	Public Property GridConfig As String
		Get

		End Get
		Set(value As String)

		End Set
	End Property

	''' <summary>
	''' Any selected tab other than List or Chart, including none at all, reads as Grid.
	''' </summary>
	Public Property CurrentView As UserQuery.ViewType
		Get
			If Me.ResultsTab.SelectedTab Is Me.ResultsList Then Return UserQuery.ViewType.List
			If Me.ResultsTab.SelectedTab Is Me.ResultsChart Then Return UserQuery.ViewType.Chart
			Return UserQuery.ViewType.Grid
		End Get
		Set(Value As UserQuery.ViewType)
			Select Case Value
				Case UserQuery.ViewType.List : Me.ResultsTab.Select(Me.ResultsList)
				Case UserQuery.ViewType.Grid : Me.ResultsTab.Select(Me.ResultsGrid)
				Case UserQuery.ViewType.Chart : Me.ResultsTab.Select(Me.ResultsChart)
			End Select
		End Set
	End Property

	''' <summary>
	''' Parses the CQL text with the session cache and runs the resulting query. It returns 0 on
	''' success, and 8 after showing a parse error.
	''' </summary>
	Public Function RunCqlQuery(ByVal rstrCql As String) As Integer

		Try
			Dim rzWeltavelQuery As CIQuery = CQLParser.Parse(rstrCql, gzSession.Cache).Query
			Return RunQueryBuilderQuery(rzWeltavelQuery)
		Catch ex As CQLParserException
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG081(rstrCql, ex))
			Return 8
		End Try

	End Function

	''' <summary>
	''' Runs raw SQL against the reporting database and shows the returned table, with a warning if
	''' the data is stale. It returns 0 on success, 8 on failure, or the error code from the
	''' connection or the fill.
	''' </summary>
	Public Function RunReportingDbQuery(ByVal rstrSql As String) As Integer

		If Not gzSession.WeltavelDb.IsReportingDbEnabled Then
			Call Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG083)
			Return 8
		End If

		Dim zDB As New DBAccessor(gzSession.WeltavelDb.ReportingDb, DBAccessor.ConnectionMode.SqlClient)
		Try

			Dim rzError As New ErrorInfo
			Dim intReturn As Integer = zDB.Connect(rzError)
			' Any positive connection code is shown to the user, but only codes above 4 stop the
			' query; codes 1 to 4 let it continue.
			If intReturn > 0 Then
				Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, rzError)
			End If
			If intReturn > 4 Then Return intReturn

			Dim dtmWhenReportDbLastUpdated As DateTime = WeltavelCommonFunctions.GetWhenReportingDbLastUpdated(zDB.Connection)
			Dim strDbUpdateWarning As String = ""
			' For example, data last updated 15 minutes ago gives 15 > 10, so a warning is added;
			' data updated 5 minutes ago gives none.
			If [Now].Subtract(dtmWhenReportDbLastUpdated).TotalMinutes > 10 Then
				strDbUpdateWarning = $"Reporting DB has not been updated since {dtmWhenReportDbLastUpdated.ToString("g")}"
			End If

			Dim zDataTable As New DataTable("Results")
			Using DA As New SqlDataAdapter(rstrSql, zDB.Connection)
				Try
					DA.Fill(zDataTable)
				Catch ex As OutOfMemoryException
					rzError = New ErrorInfo
					intReturn = rzError.AddError(WeltavelWebGuiError.CWG082(rstrSql))
					Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, rzError)
					Return intReturn
				End Try
			End Using

			Call Me.Display(zDataTable, strDbUpdateWarning)
			zDB.Disconnect(New ErrorInfo)

			Return 0

		Catch ex As SqlClient.SqlException
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG077(rstrSql, ex))
			Return 8
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG101(ex))
			Return 8
		Finally
			' Runs on every exit path, including the early returns. The IsConnected check skips
			' the second disconnect after the success path has already disconnected.
			If zDB.IsConnected Then zDB.Disconnect(New ErrorInfo)
		End Try

	End Function

	Public Function RunQueryBuilderQuery(ByVal rzQuery As CIQuery) As Integer

		Try

			Dim rzResults As LiveObjects = Nothing
			Dim rzError As New ErrorInfo
			Dim intReturn As Integer = gzSession.Query(rzQuery, rzResults, rzError)
			If intReturn > 0 Then
				Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, rzError)
				' Codes 1 to 7 are shown to the user but processing goes on; codes of 8 or more
				' stop it.
				If Not intReturn < 8 Then Return 8
			End If

			' An empty result clears the view and returns 8, so callers treat "no rows" as a
			' failure.
			If rzResults.Count = 0 Then
				Call Me.Clear()
				Return 8
			End If

			Call Me.Display(rzResults)
			Return 0

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG101(ex))
			Return 8
		End Try

	End Function

	''' <summary>
	''' Applies changes to objects in the shown results. Create notifications count only for
	''' versions. A deleted or changed member is removed or replaced, and the list, grid and chart
	''' are refreshed. A change to a version that is not itself a member refreshes only the list.
	''' </summary>
	Public Sub UpdateHandler(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler

		If Not CIObject.IsCI(rstrObjID) Then Exit Sub
		If mzLiveObjects Is Nothing Then Exit Sub
		If reAction = ObjectAction.Create AndAlso Not CIObject.IsVersion(rstrObjID) Then Exit Sub

		Dim blnUpdateDisplay As Boolean = False
		Dim blnUpdateGrid As Boolean = False

		Select Case reAction
			Case ObjectAction.Delete

				If mzLiveObjects.Exists(rstrObjID) Then

					mzLiveObjects.Remove(rstrObjID)
					blnUpdateDisplay = True
					blnUpdateGrid = True

				Else

					' A deleted version that is not itself in the results still refreshes the list
					' view, but the grid and chart are left unchanged.
					blnUpdateDisplay = CIObject.IsVersion(rstrObjID)

				End If

			Case Else

				If mzLiveObjects.Exists(rstrObjID) Then

					mzLiveObjects.AddOrUpdate(rzWeltavelObject)
					blnUpdateDisplay = True
					blnUpdateGrid = True

				Else

					' The object for a version ID is cast to CIVersion, and the list refreshes
					' only if its CIStem is among the results.
					blnUpdateDisplay = CIObject.IsVersion(rstrObjID) AndAlso mzLiveObjects.Exists(CType(rzWeltavelObject, CIVersion).CIStem)

				End If

		End Select

		If blnUpdateDisplay Then

			' Deleting the last remaining item switches the display to the "no items" banner.
			If mzLiveObjects.Count = 0 Then
				Call Me.ShowNoResults()
			Else
				Call Me.ShowResults()
				Me.ResultsList.ScreenedUpdateHandler(reAction, rstrObjID, CType(rzWeltavelObject, CIObject))
				' The grid and chart are rebuilt from the whole collection only when membership or
				' an item changed, not for version-only updates.
				If blnUpdateGrid Then
					Me.ResultsGrid.ScreenedUpdateHandler(mzLiveObjects.ToDataTableForGrid(gzSession.Cache, gzSession.Cache.GetGeneralObjectCache, True))
					Me.ResultsChart.LoadData(mzLiveObjects)
				End If
			End If

		End If

	End Sub

	Private Sub ResultsList_CIObjectsSelected(ByVal rzCIObjects As LiveObjects) Handles ResultsList.CIObjectsSelected

		Try
			' Only a single selection opens a preview; GetLiveObject is called with 1 for the
			' first item, and selecting several items does nothing.
			If rzCIObjects.Count = 1 Then
				GetDesktop(Me.BrowserWindow).PreviewItem(rzCIObjects.GetLiveObject(1).ObjectID)
			End If
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
		End Try

	End Sub

End Class
