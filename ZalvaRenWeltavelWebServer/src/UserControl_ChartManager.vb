' Builds an interactive chart panel from a query, a set of live objects or a plain DataTable, and
' lets the user choose the data format, grouping fields, date period and chart type. Every
' LoadData overload ends in LoadData(LiveObjects) or LoadData(DataTable). Those two store the base
' table, fill the option combos under the mblnInternalChange_NoEvent guard, and then call
' SummarizeDataAndDrawChart once. That method turns the base table into a count table (plus a keys
' table for unsummarised data) and replaces the WebChart with one drawn from it. The combo
' handlers write choices into the shared ChartUserConfig and redraw unless the guard is set, and
' double-clicking a segment lists the objects behind it.
Imports System.Collections.Generic
Imports System.Linq
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Utilities
Imports ZalvaRen.Wasp

Public Class UserControl_ChartManager
    Inherits WebPanel

#Region "Properties"

    Private mblnOptionsVisible As Boolean = True
    Private mblnPinnedInCode As Boolean = False

    ''' <summary>
    ''' Table every summary starts from. LoadData(DataTable) guarantees an ObjectIDKey column at
    ''' position 0, and each summary format removes that column before use.
    ''' </summary>
    Private mdtDataTable_Base As DataTable
    ''' <summary>
    ''' Rebuilt on each draw, with one row per chart category and the category in its first column.
    ''' The chart is always drawn from this table.
    ''' </summary>
    Private mdtDataTable_Count As DataTable
    ''' <summary>
    ''' Built only on the unsummarised path. Its first column holds the category and its second the
    ''' object ID key list that Chart_SegmentDoubleClicked turns into a subset.
    ''' </summary>
    Private mdtDataTable_Keys As DataTable
    ''' <summary>
    ''' Optional display order for first-field categories. It is honoured only while GroupBy_Field1
    ''' equals mstrGroupBy_Field1Values_ApplyForField, and all three fields are set together by
    ''' GroupBy_Field1Values_Set.
    ''' </summary>
    Private mstrGroupBy_Field1Values() As String = Nothing
    Private mblnGroupBy_Field1Values_IncludeZeroRows As Boolean = False
    Private mstrGroupBy_Field1Values_ApplyForField As String
    ''' <summary>
    ''' Holds the chart choices. The GroupingPeriod, GroupBy_Field1, GroupBy_Field2, ChartType and
    ''' DataFormat properties read and write it directly, so assigning UserConfig replaces all of
    ''' them at once.
    ''' </summary>
    Private mzUserConfig As ChartUserConfig
    Private mzLiveObjects As LiveObjects
    Private mzCIQuery As CIQuery
    ''' <summary>
    ''' The four data-format items are fixed instances so PopulateGroupFieldCombos can test the
    ''' selection with Is. Each key is the enum's integer as text, converted back to the enum when
    ''' the selection changes.
    ''' </summary>
    Private ReadOnly mzValueUnsummarizedData As New ComboBoxListItem(CInt(ChartUserConfig.ChartDataFormat.Unsummarised).ToString, "Unsummarised data", Nothing)
    Private ReadOnly mzValueGroupedByFirstCol As New ComboBoxListItem(CInt(ChartUserConfig.ChartDataFormat.SummaryByCol1).ToString, "Summary by col 1", Nothing)
    Private ReadOnly mzValueGroupedByFirstTwoCols As New ComboBoxListItem(CInt(ChartUserConfig.ChartDataFormat.SummaryByCols1And2).ToString, "Summary by cols 1 & 2", Nothing)
    Private ReadOnly mzValueSingleResultsRow As New ComboBoxListItem(CInt(ChartUserConfig.ChartDataFormat.SummarySingleRow).ToString, "Summary single row", Nothing)
    ''' <summary>
    ''' Set while code changes combo selections itself. The handlers then skip redrawing, so a load
    ''' fills every combo and draws once at the end.
    ''' </summary>
    Private mblnInternalChange_NoEvent As Boolean = False
    ''' <summary>
    ''' Copy of the chart type, taken when unsummarised data is drawn or the chart type changes.
    ''' SortBaseTable reads it to pick the sort direction.
    ''' </summary>
    Private mChartType As ChartUserConfig.ChartType
    Private mFooter As String

#End Region

#Region "Constructor"

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        ' The designer controls must exist before Initialize fills the chart type and date period
        ' combos.
        MyBase.New(rBrowserWindow, LayoutType.hbox)
        InitializeComponent()
        Me.Initialize()
    End Sub

#End Region

#Region "Initialization"

    Private Sub Initialize()

        ' Default configuration until a caller supplies one through UserConfig or a LoadData
        ' overload that takes a config: 3D pie, unsummarised data, weekly date grouping.
        mzUserConfig = New ChartUserConfig("", "", ChartUserConfig.ChartType.PieChart3D, ChartUserConfig.ChartDataFormat.Unsummarised, ChartUserConfig.DateGroupingPeriod.ByWeek, 0, 0, 0, 0)

        ' Each chart type item uses the enum's integer as key and the enum itself as tag.
        ' PopulatChartTypeCombo and cboChartType_ValueChanged match on the tag.
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.BarChart).ToString, "Bar Chart", ChartUserConfig.ChartType.BarChart)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.BarStackedChart).ToString, "Bar Chart Stacked", ChartUserConfig.ChartType.BarStackedChart)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.ColumnChart).ToString, "Column Chart", ChartUserConfig.ChartType.ColumnChart)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.ColumnStackedChart).ToString, "Column Chart Stacked", ChartUserConfig.ChartType.ColumnStackedChart)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.PieChart).ToString, "Pie Chart", ChartUserConfig.ChartType.PieChart)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.lineChart).ToString, "Line Chart", ChartUserConfig.ChartType.lineChart)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.DoughnutChart).ToString, "Doughnut Chart", ChartUserConfig.ChartType.DoughnutChart)

        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.BarChart3D).ToString, "3D Bar Chart", ChartUserConfig.ChartType.BarChart3D)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.BarStackedChart3D).ToString, "3D Bar Chart Stacked", ChartUserConfig.ChartType.BarStackedChart3D)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.ColumnChart3D).ToString, "3D Column Chart", ChartUserConfig.ChartType.ColumnChart3D)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.ColumnStackedChart3D).ToString, "3D Column Chart Stacked", ChartUserConfig.ChartType.ColumnStackedChart3D)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.PieChart3D).ToString, "3D Pie Chart", ChartUserConfig.ChartType.PieChart3D)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.lineChart3D).ToString, "3D Line Chart", ChartUserConfig.ChartType.lineChart3D)
        cboChartType.AddItem(CInt(ChartUserConfig.ChartType.DoughnutChart3D).ToString, "3D Doughnut Chart", ChartUserConfig.ChartType.DoughnutChart3D)

        ' Date period items carry ChartDateGroupingPeriod tags. PopulateDateGroupingPeriodCombo
        ' compares these with GroupingPeriod, and cboDatePeriod_ValueChanged casts them back to
        ' the config enum.
        cboDatePeriod.AddItem(CInt(ChartUserConfig.DateGroupingPeriod.ByDay).ToString, "Group by day", ChartDateGroupingPeriod.Day)

        cboDatePeriod.AddItem(CInt(ChartUserConfig.DateGroupingPeriod.ByWeek).ToString, "Group by week", ChartDateGroupingPeriod.Week)
        cboDatePeriod.AddItem(CInt(ChartUserConfig.DateGroupingPeriod.ByMonth).ToString, "Group by month", ChartDateGroupingPeriod.Month)
        cboDatePeriod.AddItem(CInt(ChartUserConfig.DateGroupingPeriod.ByYear).ToString, "Group by year", ChartDateGroupingPeriod.Year)

    End Sub

    ''' <summary>
    ''' Reruns the stored query through LoadData, which rebuilds the base table and redraws. It does
    ''' nothing when no query is stored, and the returned code is not used because the called
    ''' methods show their own errors.
    ''' </summary>
    Private Sub Refresh_Data()
        If Me.CIQuery Is Nothing Then Return
        Dim ai As Integer = LoadData(Me.CIQuery)
    End Sub

#End Region

#Region "Load"

    ''' <summary>
    ''' Overloads that take a config install it first, so the combos are filled from that config
    ''' rather than the previous one.
    ''' </summary>
    Public Function LoadData(rzQuery As CIQuery, rzConfig As ChartUserConfig) As Integer

        UserConfig = rzConfig
        Return LoadData(rzQuery)

    End Function

    ''' <summary>
    ''' Stores the query so a refresh can rerun it, then executes it and charts the resulting
    ''' objects. A query code above 4 is returned as is and nothing is redrawn.
    ''' </summary>
    Public Function LoadData(rzCIQuery As CIQuery) As Integer

        CIQuery = rzCIQuery
        Dim ai As Integer = ExecuteChartQuery_GetLiveObjects(rzCIQuery)
        If ai > 0 Then Return ai

        ' Passes the LiveObjects property, which ExecuteChartQuery_GetLiveObjects has just set.
        Return LoadData(LiveObjects)

    End Function

    Public Function LoadData(rzCILiveObjects As LiveObjects, rzConfig As ChartUserConfig) As Integer

        UserConfig = rzConfig
        Return LoadData(rzCILiveObjects)

    End Function

    Public Function LoadData(rzCILiveObjects As LiveObjects) As Integer

        ' The refresh button is offered only when a query is stored to rerun. The objects are
        ' converted to the base table before the combos are prepared from it.
        RefreshButton.Visible = (Me.CIQuery IsNot Nothing)

        LiveObjects = rzCILiveObjects

        DataTable_Base = LiveObjects.ToDataTableForChart(gzSession.Cache, gzSession.Cache.GetGeneralObjectCache, True)

        'Initial States
        If GroupBy_Field1 = "" Then GroupBy_Field1 = "FLD:O$CISTATUS"
        ' When no first grouping field is configured, a fixed default field name is chosen just
        ' above. The guard then keeps each combo fill from triggering a redraw, which leaves the
        ' single SummarizeDataAndDrawChart call below to draw.
        mblnInternalChange_NoEvent = True
        ' Order matters here. The format combo is filled first because PopulateGroupFieldCombos
        ' branches on its selection, and SetControlStates reads the item counts of the filled
        ' combos.
        PopulateDataFormatCombo()
        PopulateGroupFieldCombos()
        PopulatChartTypeCombo()
        PopulateDateGroupingPeriodCombo()
        SetControlStates()
        mblnInternalChange_NoEvent = False

        Dim ai As Integer = SummarizeDataAndDrawChart()

        Return ai

    End Function

    Public Function LoadData(rzDataTable As DataTable, rzConfig As ChartUserConfig) As Integer

        UserConfig = rzConfig
        Return LoadData(rzDataTable)

    End Function

    Public Function LoadData(rdtDataTable As DataTable) As Integer

        ' A plain table has no query to rerun. The summary formats are offered later only if
        ' LiveObjects is Nothing and the table's shape qualifies.
        RefreshButton.Visible = False

        DataTable_Base = rdtDataTable


        ' Rows need an ObjectIDKey in column 0. When it is missing, a copy gets the column, which
        ' leaves the caller's table unchanged, and rows are numbered in order, so three rows get
        ' "0", "1" and "2".
        If Not DataTable_Base.Columns.Contains("ObjectIDKey") Then
            DataTable_Base = rdtDataTable.Copy

            Dim azDataColumn As New DataColumn("ObjectIDKey")
            DataTable_Base.Columns.Add(azDataColumn)
            azDataColumn.SetOrdinal(0)
            For ai As Integer = 0 To DataTable_Base.Rows.Count - 1
                DataTable_Base.Rows(ai).Item(azDataColumn) = ai.ToString
            Next
        End If

        'Initial States
        mblnInternalChange_NoEvent = True
        ' Same guarded combo setup, in the same order, as the live-objects overload.
        PopulateDataFormatCombo()
        PopulateGroupFieldCombos()
        PopulatChartTypeCombo()
        PopulateDateGroupingPeriodCombo()
        SetControlStates()
        mblnInternalChange_NoEvent = False

        Return SummarizeDataAndDrawChart()

    End Function

#End Region

#Region "SummarizeDataAndDrawChart"

    ''' <summary>
    ''' Summary by column 1 fits exactly ObjectIDKey, a label column and a value column. Columns(2)
    ''' is that value column, and it qualifies only as Int32 or Double; for example, ObjectIDKey,
    ''' Status, Count with Count as Int32.
    ''' </summary>
    Private Function CouldDataBeSummarizedByFirstCol() As Boolean

        If mdtDataTable_Base.Columns.Count <> 3 Then Return False

        Dim azJustTheFirstCol As DataColumn = mdtDataTable_Base.Columns(2)
        Dim azColType As Type = azJustTheFirstCol.DataType
        If azColType Is GetType(System.Int32) OrElse azColType Is GetType(System.Double) Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Same test for a pivot layout: ObjectIDKey, two label columns, and an Int32 or Double value
    ''' in Columns(3).
    ''' </summary>
    Private Function CouldDataBeSummarizedByFirstTwoCols() As Boolean

        If mdtDataTable_Base.Columns.Count <> 4 Then Return False

        Dim azJustTheFirstCol As DataColumn = mdtDataTable_Base.Columns(3)
        Dim azColType As Type = azJustTheFirstCol.DataType
        If azColType Is GetType(System.Int32) OrElse azColType Is GetType(System.Double) Then Return True
        Return False

    End Function

    Private Function CouldDataBeASingleSummarizedRow() As Boolean

        ' Offered only for exactly one row in which every column but ObjectIDKey is Int32 or
        ' Double. Each such column then becomes one chart segment.
        If mdtDataTable_Base.Rows.Count <> 1 Then Return False

        For Each colDC As DataColumn In mdtDataTable_Base.Columns
            If colDC.ColumnName <> "ObjectIDKey" AndAlso colDC.DataType IsNot GetType(System.Int32) AndAlso colDC.DataType IsNot GetType(System.Double) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Rebuilds the count table for the current data format and redraws. Returns 0 on success or
    ''' when no chart type is selected. Returns 8 when the configuration or data cannot be charted,
    ''' after showing a message or an error box.
    ''' </summary>
    Private Function SummarizeDataAndDrawChart() As Integer

        Dim ai As Double

        Try

            'Remove any previous chart
            If Chart IsNot Nothing Then
                ' The old chart is removed before any check, so every early return below leaves
                ' the panel without a chart.
                Me.Controls.Remove(Chart)
                Chart.Dispose()
                Chart = Nothing
            End If

            If cboChartType.SelectedItem Is Nothing Then Return 0

            '1. Make all checks
            Select Case Me.DataFormat

                Case ChartUserConfig.ChartDataFormat.Unsummarised

                    ' Unsummarised data is counted per distinct value of the chosen grouping
                    ' fields, so a first field must be selected.
                    If cboGroupByField1.SelectedItem Is Nothing Then
                        Me.ShowMessage("Please configure the chart using the options")
                        Return 8
                    End If

                    Dim lstrGroupBy_Field1 As String = GroupBy_Field1
                    Dim lstrGroupBy_Field2 As String = GroupBy_Field2

                    mChartType = mzUserConfig.Type

                    Select Case mChartType

                        ' Pie and doughnut charts show a single series, so the second field is
                        ' dropped for this draw only. The configured GroupBy_Field2 is kept.
                        Case ChartUserConfig.ChartType.PieChart, ChartUserConfig.ChartType.PieChart3D, ChartUserConfig.ChartType.DoughnutChart, ChartUserConfig.ChartType.DoughnutChart3D
                            lstrGroupBy_Field2 = ""

                    End Select

                    ' ValidateColumnsSelected returns 8 when field 1 is missing from the base
                    ' table and 4 when only field 2 is missing. In the 4 case it has cleared the
                    ' local field 2 through ByRef, so charting continues with field 1 alone.
                    Dim aiRetVal As Integer = ValidateColumnsSelected(lstrGroupBy_Field1, lstrGroupBy_Field2)
                    If aiRetVal > 4 Then
                        Me.ShowMessage("Please check the selected Group By fields")
                        Return 8
                    End If
                    SortBaseTable(lstrGroupBy_Field1, lstrGroupBy_Field2)

                    Dim dtDataSource = mdtDataTable_Base

                    ' Dates are bucketed into a converted table, not into the base table.
                    ' mdtDataTable_Base therefore keeps its DateTime values for later redraws with
                    ' another period.
                    If Me.GroupingPeriod <> ChartUserConfig.DateGroupingPeriod.ByDay Then
                        dtDataSource = ConvertDatesToGroupingPeriod(mdtDataTable_Base, Me.GroupingPeriod)
                    End If

                    ' Fills both mdtDataTable_Count and mdtDataTable_Keys through the ByRef
                    ' parameters.
                    CreateCountTable(lstrGroupBy_Field1, lstrGroupBy_Field2, dtDataSource, mdtDataTable_Count, mdtDataTable_Keys)

                    'Check if there are too many items to display the chart
                    If IsTooManyDistinctValuesToDisplay() Then
                        Me.ShowMessage("Columns being grouped by have too many distinct values to display")
                        Return 8
                    End If

                    Dim dtExtract As DataTable

                    ' sort using the values array in GroupBy_Field1Values
                    Dim rstrValues() As String = GroupBy_Field1Values_GetValues()
                    ' A stored value order applies only when it was set for the current first
                    ' field. Both tables are reordered with the same values so count rows and key
                    ' rows stay aligned. For unsummarised data the footer total is then the base
                    ' row count.
                    If rstrValues IsNot Nothing Then

                        dtExtract = New DataTable

                        dtExtract = DataSetHelper.Copy_SortRowsSpecifiedOrder("TabName", mdtDataTable_Count, rstrValues, lstrGroupBy_Field1, GroupBy_Field1Values_GetIncludeZeroRows)

                        mdtDataTable_Count = dtExtract

                        dtExtract = New DataTable

                        dtExtract = DataSetHelper.Copy_SortRowsSpecifiedOrder("TabName", mdtDataTable_Keys, rstrValues, lstrGroupBy_Field1, GroupBy_Field1Values_GetIncludeZeroRows)

                        mdtDataTable_Keys = dtExtract

                    End If

                    'Calculate the total
                    ai = mdtDataTable_Base.Rows.Count

                Case ChartUserConfig.ChartDataFormat.SummaryByCol1

                    ' The table already holds label and value pairs, so it is charted without
                    ' ObjectIDKey. The total sums the value column, so rows (Open, 3) and (Closed,
                    ' 5) give 8.
                    mdtDataTable_Count = mdtDataTable_Base.Copy
                    mdtDataTable_Count.Columns.Remove("ObjectIDKey")

                    'Check if there are too many items to display the chart
                    If IsTooManyDistinctValuesToDisplay() Then
                        Me.ShowMessage("Columns being grouped by have too many distinct values to display")
                        Return 8
                    End If

                    'Calculate the total
                    ai = mdtDataTable_Count.Compute("sum([" & mdtDataTable_Count.Columns(1).ColumnName & "])", "")


                Case ChartUserConfig.ChartDataFormat.SummaryByCols1And2

                    Dim azTempDT As DataTable

                    ' Pivots the table. Distinct column-2 values become rows, distinct column-1
                    ' values become Int32 columns defaulting to 0, and the total sums column 2 of
                    ' the source.
                    azTempDT = mdtDataTable_Base.Copy
                    azTempDT.Columns.Remove("ObjectIDKey")

                    Dim pvotX As New ZalvaRen.Weltavel.Common.Strings
                    Dim pvotY As New ZalvaRen.Weltavel.Common.Strings

                    For Each col_dr As DataRow In azTempDT.Rows
                        ' Null labels on either axis become "<blank>", both here and in the fill
                        ' loop below, so the two passes produce matching names.
                        Dim vendor As String = "<blank>"
                        If (TypeOf col_dr.Item(0) IsNot DBNull) Then vendor = CStr(col_dr.Item(0))
                        pvotX.AddIfNotPresent(vendor)
                        Dim group As String = "<blank>"
                        If (TypeOf col_dr.Item(1) IsNot DBNull) Then group = CStr(col_dr.Item(1))
                        pvotY.AddIfNotPresent(group)
                    Next

                    ' Both label lists are sorted before the table is built, so rows and columns
                    ' follow that order.
                    pvotX.Sort()
                    pvotY.Sort()


                    mdtDataTable_Count = New DataTable("count")
                    mdtDataTable_Count.Columns.Add("pivot")
                    For Each Name As String In pvotX
                        Dim column As New DataColumn(Name)
                        With column
                            .DataType = GetType(System.Int32)
                            .DefaultValue = 0
                        End With
                        mdtDataTable_Count.Columns.Add(column)
                    Next

                    ' groupRows is used to look up each row label's index in the count table, so
                    ' the fill loop can find a row by name.
                    Dim groupRows As New KeyedCollection
                    For pivotY As Integer = 0 To pvotY.Count - 1
                        Dim pivotRow As DataRow = mdtDataTable_Count.NewRow()
                        ' the first column of the count table is the key
                        Dim pivotName As String = CStr(pvotY.Item(pivotY))
                        pivotRow.Item(0) = pivotName
                        mdtDataTable_Count.Rows.Add(pivotRow)
                        groupRows.Add(pivotY, pivotName)
                    Next
                    ' Each source value lands at the row of its column-2 label and the column of
                    ' its column-1 label. A repeated pair overwrites the earlier value. For
                    ' example, (A, X, 2) and (B, X, 7) give row X with A = 2 and B = 7, and other
                    ' cells stay 0.
                    For Each col_dr As DataRow In azTempDT.Rows
                        Dim pivotName As String = "<blank>"
                        If (TypeOf col_dr.Item(0) IsNot DBNull) Then pivotName = CStr(col_dr.Item(0))
                        Dim groupName As String = "<blank>"
                        If (TypeOf col_dr.Item(1) IsNot DBNull) Then groupName = CStr(col_dr.Item(1))
                        Dim pivotIndex As Integer = CType(groupRows.Item(groupName), Integer)
                        mdtDataTable_Count.Rows(pivotIndex).Item(pivotName) = CInt(col_dr.Item(2))
                    Next

                    'Check if there are too many items to display the chart
                    If IsTooManyDistinctValuesToDisplay() Then
                        Me.ShowMessage("Columns being grouped by have too many distinct values to display")
                        Return 8
                    End If

                    'Calculate the total
                    ai = azTempDT.Compute("sum([" & azTempDT.Columns(2).ColumnName & "])", "")

                Case ChartUserConfig.ChartDataFormat.SummarySingleRow

                    ' Each remaining column becomes one (caption, value) row. For example, Open =
                    ' 3 and Closed = 5 give rows (Open, 3) and (Closed, 5) and a total of 8.
                    Dim azSingleRowDT As DataTable = mdtDataTable_Base.Copy
                    azSingleRowDT.Columns.Remove("ObjectIDKey")

                    mdtDataTable_Count = New DataTable("Count")
                    mdtDataTable_Count.Columns.Add("item", GetType(String))
                    mdtDataTable_Count.Columns.Add("value", GetType(Double))
                    For Each azDC As DataColumn In azSingleRowDT.Columns
                        mdtDataTable_Count.Rows.Add(New Object() {azDC.Caption, azSingleRowDT.Rows(0).Item(azDC.ColumnName)})
                    Next

                    'Check if there are too many items to display the chart
                    If IsTooManyDistinctValuesToDisplay() Then
                        Me.ShowMessage("Columns being grouped by have too many distinct values to display")
                        Return 8
                    End If

                    'Calculate the total
                    ai = mdtDataTable_Count.Compute("sum(value)", "")

            End Select

            ' hide message
            HideMessage()

            ' Whatever the format, the chart reads the count table, keyed by the name of its first
            ' column.
            Dim zDataStore As DataStore = New DataStore(Me.DataTable_Count, DataTable_Count.Columns(0).ColumnName)

            'Create Chart
            Select Case Me.ChartType

                ' Stacked and plain bar or column types share a WebChart type. Within this class
                ' the stacked distinction only changes the limit in
                ' IsTooManyDistinctValuesToDisplay. Chart is a WithEvents field, so assigning it
                ' attaches Chart_SegmentDoubleClicked to each new chart.
                Case ChartUserConfig.ChartType.BarChart, ChartUserConfig.ChartType.BarStackedChart
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Bar)

                Case ChartUserConfig.ChartType.BarChart3D, ChartUserConfig.ChartType.BarStackedChart3D
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Bar3D)

                Case ChartUserConfig.ChartType.ColumnChart, ChartUserConfig.ChartType.ColumnStackedChart
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Column)

                Case ChartUserConfig.ChartType.ColumnChart3D, ChartUserConfig.ChartType.ColumnStackedChart3D
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Column3d)

                Case ChartUserConfig.ChartType.DoughnutChart
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Donut)

                Case ChartUserConfig.ChartType.DoughnutChart3D
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Donut3d)

                Case ChartUserConfig.ChartType.PieChart
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Pie)

                Case ChartUserConfig.ChartType.PieChart3D
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Pie3D)

                Case ChartUserConfig.ChartType.lineChart
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Line)

                Case ChartUserConfig.ChartType.lineChart3D
                    Chart = New WebChart(Me.BrowserWindow, WebChartType.Line3d)

            End Select

            Chart.Height = Height.Percentage(100)
            Chart.Width = Width.Percentage(100)

            Chart.SetStore(zDataStore)

            ' With no footer text the footer reads "Total: 8". With FooterText "Open items" it
            ' reads "Open items (8)".
            If mFooter = "" Then

                Footer.Html = String.Format("Total: {0}", ai.ToString)

            Else

                Footer.Html = String.Format("{0} ({1})", mFooter, ai.ToString)


            End If


            Me.Controls.Add(Chart)

            Return 0

        Catch ex As Exception

            ' Any exception while summarising or drawing is shown in a message box and reported as
            ' 8.
            Me.BrowserWindow.MsgBox("Chart Error", "Error in ChartControl:SummarizeData" & vbCrLf & ex.ToString)

            Return 8

        End Try

    End Function

    ''' <summary>
    ''' Messages appear in lblMessage as HTML. They stay visible until a draw passes all of its
    ''' checks and calls HideMessage.
    ''' </summary>
    Private Sub ShowMessage(rstrMsg As String)
        lblMessage.Html = rstrMsg
        lblMessage.Visible = True
    End Sub

    Private Sub HideMessage()
        lblMessage.Visible = False
    End Sub

    ''' <summary>
    ''' More than 50 count rows is always too many. The second-field checks run only when the
    ''' configured GroupBy_Field2 is set: its distinct values are taken as the count table's columns
    ''' minus two and are also capped at 50. Stacked bar and column types stop there; other types
    ''' also fail when rows times values exceeds 50, so 10 rows and 6 values give 60.
    ''' </summary>
    Private Function IsTooManyDistinctValuesToDisplay() As Boolean

        'Column 1: not more than 50 values
        If mdtDataTable_Count.Rows.Count > 50 Then Return True

        If GroupBy_Field2 = "" Then Return False

        Dim aiDistinctGroupField2Values As Integer = mdtDataTable_Count.Columns.Count - 2

        'Column 2: not more than 50 values
        If aiDistinctGroupField2Values > 50 Then Return True

        'Total:
        Select Case ChartType
            Case ChartUserConfig.ChartType.BarStackedChart, ChartUserConfig.ChartType.ColumnStackedChart, ChartUserConfig.ChartType.BarStackedChart3D, ChartUserConfig.ChartType.ColumnStackedChart3D
                Return False
        End Select

        If mdtDataTable_Count.Rows.Count * aiDistinctGroupField2Values > 50 Then Return True

        Return False

    End Function


#End Region

#Region "ExecuteChartQuery"

    ''' <summary>
    ''' Runs the query through the session. Any nonzero result shows the error details modally, but
    ''' only results above 4 abort; for 1 to 4 the returned objects are still stored and 0 is
    ''' returned, so loading continues.
    ''' </summary>
    Private Function ExecuteChartQuery_GetLiveObjects(rzCIQuery As CIQuery) As Integer

        Dim azError As New ErrorInfo
        Dim zLiveObjects As LiveObjects = Nothing

        Dim ai As Integer = gzSession.Query(rzCIQuery, zLiveObjects, azError)
        If ai > 0 Then
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, azError)
            If ai > 4 Then
                Return ai
            End If
        End If

        LiveObjects = zLiveObjects

        Return 0

    End Function

#End Region

#Region "Validate Column Selected"

    ''' <summary>
    ''' Checks the chosen field names against the base table's columns and shows the matching error.
    ''' An empty field 2 counts as valid.
    ''' </summary>
    Private Function ValidateColumnsSelected(ByRef rstrGroupBy_Field1 As String, ByRef rstrGroupBy_Field2 As String) As Integer

        If Not mdtDataTable_Base.Columns.Contains(rstrGroupBy_Field1) Then
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG020(rstrGroupBy_Field1))
            Return 8
        End If

        If rstrGroupBy_Field2 <> "" Then
            If Not mdtDataTable_Base.Columns.Contains(rstrGroupBy_Field2) Then
                Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG020(rstrGroupBy_Field2))
                rstrGroupBy_Field2 = ""
                Return 4
            End If
        End If

        Return 0

    End Function
#End Region

#Region "Sort"

    ''' <summary>
    ''' Builds a sort expression with bracketed names, such as "[Status] DESC , [Owner] DESC " for a
    ''' plain bar chart; every other type sorts ascending. The sorted table replaces DataTable_Base.
    ''' </summary>
    Private Sub SortBaseTable(rstrGroupBy_Field1 As String, rstrGroupBy_Field2 As String)
        Dim lstrDirection As String = ""
        If mChartType = ChartUserConfig.ChartType.BarChart OrElse mChartType = ChartUserConfig.ChartType.BarChart3D Then
            lstrDirection = " DESC "
        Else
            lstrDirection = " ASC "
        End If
        Dim lstrSort As String = "[" & rstrGroupBy_Field1 & "]" & lstrDirection
        If rstrGroupBy_Field2 <> "" Then
            lstrSort &= " , [" & rstrGroupBy_Field2 & "]" & lstrDirection
        End If
        DataTable_Base = DataSetHelper.SortTable(DataTable_Base, lstrSort)
    End Sub

#End Region

#Region "CountTable"


    ''' <summary>
    ''' Thin wrapper over DataSetHelper.CreateSummaryCountTable. The count and keys tables come back
    ''' through the ByRef parameters and replace what the caller passed in.
    ''' </summary>
    Private Sub CreateCountTable(rstrGroupBy_Field1 As String, rstrGroupBy_Field2 As String, ByRef rdtDataTable_Base As DataTable, ByRef rdtDataTable_Count As DataTable, ByRef rdtDataTable_Keys As DataTable)

        'Build Count and Keys Datatables
        ZalvaRen.Utilities.DataSetHelper.CreateSummaryCountTable(rdtDataTable_Base, rstrGroupBy_Field1, rstrGroupBy_Field2, "", 0, rdtDataTable_Count, rdtDataTable_Keys)

    End Sub

#End Region

#Region "Combo Setup"

    ''' <summary>
    ''' Saves and restores the guard instead of clearing it. When called from LoadData, the guard
    ''' therefore stays set until LoadData clears it.
    ''' </summary>
    Private Sub PopulateDataFormatCombo()

        Dim EventState As Boolean = mblnInternalChange_NoEvent
        mblnInternalChange_NoEvent = True

        'Empty the combo
        cboDataFormat.ClearItems()

        'Add the options that are always available
        cboDataFormat.AddItem(mzValueUnsummarizedData)

        'Add the options that are only available for tables without objects
        If LiveObjects Is Nothing Then
            If CouldDataBeSummarizedByFirstCol() Then cboDataFormat.AddItem(mzValueGroupedByFirstCol)
            If CouldDataBeSummarizedByFirstTwoCols() Then cboDataFormat.AddItem(mzValueGroupedByFirstTwoCols)
            If CouldDataBeASingleSummarizedRow() Then cboDataFormat.AddItem(mzValueSingleResultsRow)
        End If

        'Select the configured option if it is on the list
        If mzUserConfig.DataFormat = ChartUserConfig.ChartDataFormat.SummaryByCol1 AndAlso cboDataFormat.Items.Contains(mzValueGroupedByFirstCol) Then
            cboDataFormat.SelectedItem = mzValueGroupedByFirstCol
        ElseIf mzUserConfig.DataFormat = ChartUserConfig.ChartDataFormat.SummaryByCols1And2 AndAlso cboDataFormat.Items.Contains(mzValueGroupedByFirstTwoCols) Then
            cboDataFormat.SelectedItem = mzValueGroupedByFirstTwoCols
        ElseIf mzUserConfig.DataFormat = ChartUserConfig.ChartDataFormat.SummarySingleRow AndAlso cboDataFormat.Items.Contains(mzValueSingleResultsRow) Then
            cboDataFormat.SelectedItem = mzValueSingleResultsRow
        Else
            cboDataFormat.SelectedItem = mzValueUnsummarizedData
        End If

        mblnInternalChange_NoEvent = EventState

    End Sub

    Private Sub PopulateGroupFieldCombos()

        Dim EventState As Boolean = mblnInternalChange_NoEvent
        mblnInternalChange_NoEvent = True

        'Empty the combo
        cboGroupByField1.ClearItems()
        cboGroupByField2.ClearItems()

        Select Case True

            Case cboDataFormat.SelectedItem Is mzValueUnsummarizedData

                cboGroupByField2.AddItem("NONE", "<none>", Nothing)
                cboGroupByField2.SelectedItem = cboGroupByField2.Items(0)

                For Each azDC As DataColumn In mdtDataTable_Base.Columns
                    If azDC.ColumnName <> "ObjectIDKey" Then
                        cboGroupByField1.AddItem(azDC.ColumnName, azDC.Caption, Nothing)
                        If azDC.ColumnName = mzUserConfig.GroupByField1 Then cboGroupByField1.Select(azDC.ColumnName)

                        cboGroupByField2.AddItem(azDC.ColumnName, azDC.Caption, Nothing)
                        If azDC.ColumnName = mzUserConfig.GroupByField2 Then cboGroupByField2.Select(azDC.ColumnName)
                    End If
                Next

            Case cboDataFormat.SelectedItem Is mzValueGroupedByFirstCol

                ' Columns(1) is the first label column because column 0 is ObjectIDKey.
                cboGroupByField1.AddItem(mdtDataTable_Base.Columns(1).ColumnName, mdtDataTable_Base.Columns(1).Caption, Nothing)

            Case cboDataFormat.SelectedItem Is mzValueGroupedByFirstTwoCols

                cboGroupByField1.AddItem(mdtDataTable_Base.Columns(1).ColumnName, mdtDataTable_Base.Columns(1).Caption, Nothing)
                cboGroupByField2.AddItem(mdtDataTable_Base.Columns(2).ColumnName, mdtDataTable_Base.Columns(2).Caption, Nothing)

            Case cboDataFormat.SelectedItem Is mzValueSingleResultsRow

        End Select

        cboGroupByField1.Sort(SortOrder.ASC)
        cboGroupByField2.Sort(SortOrder.ASC)

        mblnInternalChange_NoEvent = EventState

    End Sub

    ''' <summary>
    ''' Selects the first chart type whose tag equals the configured type. If none matches, the
    ''' selection stays as it was.
    ''' </summary>
    Private Sub PopulatChartTypeCombo()

        Dim EventState As Boolean = mblnInternalChange_NoEvent
        mblnInternalChange_NoEvent = True

        For ai As Integer = 0 To cboChartType.Items.Count - 1

            If CType(cboChartType.Items(ai).Tag, ChartUserConfig.ChartType) = mzUserConfig.Type Then
                cboChartType.Select(ai)
                Exit For
            End If

        Next

        mblnInternalChange_NoEvent = EventState

    End Sub

    ''' <summary>
    ''' Same tag match as the chart type combo, against the configured grouping period.
    ''' </summary>
    Private Sub PopulateDateGroupingPeriodCombo()

        Dim EventState As Boolean = mblnInternalChange_NoEvent
        mblnInternalChange_NoEvent = True

        For ai As Integer = 0 To cboDatePeriod.Items.Count - 1

            If cboDatePeriod.Items(ai).Tag = Me.GroupingPeriod Then
                cboDatePeriod.Select(ai)
                Exit For
            End If

        Next

        mblnInternalChange_NoEvent = EventState

    End Sub

#End Region

#Region "Set State"

    Private Sub SetControlStates()

        cboDataFormat.Visible = (cboDataFormat.Items.Count > 1)
        lblDataFormat.Visible = (cboDataFormat.Items.Count > 1)

        lblGroupOn.Visible = True
        cboGroupByField1.Visible = True
        cboGroupByField1.ReadOnly = False

        Select Case ChartType
            Case ChartUserConfig.ChartType.PieChart, ChartUserConfig.ChartType.PieChart3D, ChartUserConfig.ChartType.DoughnutChart, ChartUserConfig.ChartType.DoughnutChart3D
                cboGroupByField2.Visible = False

            Case Else
                cboGroupByField2.Visible = (cboGroupByField2.Items.Count > 1)

        End Select
        cboGroupByField2.ReadOnly = False

        lblChartType.Visible = True
        cboChartType.Visible = True

        lblDatePeriod.Visible = True
        cboDatePeriod.Visible = True

        Select Case DataFormat
            Case ChartUserConfig.ChartDataFormat.Unsummarised
                lblDatePeriod.Visible = True
                cboDatePeriod.Visible = True

            Case ChartUserConfig.ChartDataFormat.SummaryByCol1
                cboGroupByField1.ReadOnly = True
                cboGroupByField2.Visible = False
                lblDatePeriod.Visible = False
                cboDatePeriod.Visible = False

            Case ChartUserConfig.ChartDataFormat.SummaryByCols1And2
                cboGroupByField1.ReadOnly = True
                cboGroupByField2.ReadOnly = True
                lblDatePeriod.Visible = False
                cboDatePeriod.Visible = False

            Case ChartUserConfig.ChartDataFormat.SummarySingleRow
                lblGroupOn.Visible = False
                cboGroupByField1.Visible = False
                cboGroupByField2.Visible = False

                lblDatePeriod.Visible = False
                cboDatePeriod.Visible = False

        End Select

    End Sub


#End Region

#Region "Combos"

    ''' <summary>
    ''' Runs even under the guard, so DataFormat, the field combos and the control states stay in
    ''' step with the selection. Only the redraw is skipped.
    ''' </summary>
    Private Sub cboDataFormat_ValueChanged(sender As Object, e As EventArgs) Handles cboDataFormat.SelectionChanged

        Try

            DataFormat = CType(cboDataFormat.SelectedItem.Key, ChartUserConfig.ChartDataFormat)

            PopulateGroupFieldCombos()
            SetControlStates()

            If mblnInternalChange_NoEvent Then Return

            SummarizeDataAndDrawChart()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub


    Private Sub cboGroupByField1_ValueChanged(sender As Object, e As EventArgs) Handles cboGroupByField1.SelectionChanged

        Try
            ' Checked first, so code-driven selections during a fill cannot overwrite
            ' GroupBy_Field1.
            If mblnInternalChange_NoEvent Then Return

            SetSwapButtonStatus()

            If cboGroupByField1.SelectedItem IsNot Nothing Then
                GroupBy_Field1 = cboGroupByField1.SelectedItem.Key
            End If
            SetControlStates()
            SummarizeDataAndDrawChart()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub


    Private Sub cboGroupByField2_ValueChanged(sender As Object, e As EventArgs) Handles cboGroupByField2.SelectionChanged

        Try

            If mblnInternalChange_NoEvent Then Return

            SetSwapButtonStatus()

            If cboGroupByField2.SelectedItem IsNot Nothing Then
                GroupBy_Field2 = If(cboGroupByField2.SelectedItem.Key = "NONE", "", cboGroupByField2.SelectedItem.Key)
            End If

            SetControlStates()
            SummarizeDataAndDrawChart()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub cboDatePeriod_ValueChanged(sender As Object, e As EventArgs) Handles cboDatePeriod.SelectionChanged
        Try

            If mblnInternalChange_NoEvent Then Return

            ' The tag is cast to the config's enum and stored before the redraw, so
            ' ConvertDatesToGroupingPeriod sees the new period.
            Me.GroupingPeriod = CType(cboDatePeriod.SelectedItem.Tag, ChartUserConfig.DateGroupingPeriod)

            SetControlStates()
            SummarizeDataAndDrawChart()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

#End Region

#Region "Swap"

    Private Sub SetSwapButtonStatus()
        ' Shown only when the second-field combo is visible and holds a real field.
        cmdSwap.Visible = cboGroupByField2.Visible AndAlso cboGroupByField2.SelectedItem.Key <> "NONE"
    End Sub

    Private Sub SwapGroupBy()

        If cboGroupByField2.SelectedItem.Key = "NONE" Then Exit Sub

        Dim EventState As Boolean = mblnInternalChange_NoEvent
        mblnInternalChange_NoEvent = True

        GroupBy_Field2 = cboGroupByField1.SelectedItem.Key
        GroupBy_Field1 = cboGroupByField2.SelectedItem.Key

        cboGroupByField1.Select(GroupBy_Field1)
        cboGroupByField2.Select(GroupBy_Field2)

        mblnInternalChange_NoEvent = EventState

        SummarizeDataAndDrawChart()

    End Sub

    Private Sub cboChartType_ValueChanged(sender As Object, e As EventArgs) Handles cboChartType.SelectionChanged

        Try

            ' Updates the configured type and field-2 visibility even under the guard. The swap
            ' button is first shown for non-pie types, and SetSwapButtonStatus then limits it to a
            ' real second field.
            mzUserConfig.Type = CType(cboChartType.SelectedItem.Tag, ChartUserConfig.ChartType)
            mChartType = mzUserConfig.Type
            If DataFormat = ChartUserConfig.ChartDataFormat.SummaryByCols1And2 OrElse DataFormat = ChartUserConfig.ChartDataFormat.Unsummarised Then
                Select Case ChartType
                    Case ChartUserConfig.ChartType.PieChart, ChartUserConfig.ChartType.PieChart3D, ChartUserConfig.ChartType.DoughnutChart, ChartUserConfig.ChartType.DoughnutChart3D
                        cboGroupByField2.Visible = False

                    Case Else
                        cmdSwap.Visible = True
                        cboGroupByField2.Visible = True

                End Select

            End If

            SetSwapButtonStatus()

            If mblnInternalChange_NoEvent Then Return

            SummarizeDataAndDrawChart()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

#End Region

#Region "Data"

    Public Property CIQuery As CIQuery
        Get
            Return mzCIQuery
        End Get
        Set(value As CIQuery)
            mzCIQuery = value
        End Set
    End Property

    ''' <summary>
    ''' Replaced by each LoadData and by SortBaseTable.
    ''' </summary>
    Public Property DataTable_Base As DataTable
        Get
            Return mdtDataTable_Base
        End Get
        Set(value As DataTable)
            mdtDataTable_Base = value
        End Set
    End Property

    Public ReadOnly Property DataTable_Count As DataTable
        Get
            Return mdtDataTable_Count
        End Get
    End Property

    Public ReadOnly Property DataTable_Keys As DataTable
        Get
            Return mdtDataTable_Keys
        End Get
    End Property

    ''' <summary>
    ''' Being Nothing decides whether summary formats are offered and whether a segment double-click
    ''' lists everything.
    ''' </summary>
    Public Property LiveObjects As LiveObjects
        Get
            Return mzLiveObjects
        End Get
        Set(value As LiveObjects)
            mzLiveObjects = value
        End Set
    End Property
#End Region

#Region "UI Setup"

    Public Property Options_Visible As Boolean
        Get
            Return mblnOptionsVisible
        End Get
        Set(value As Boolean)
            mblnOptionsVisible = value
        End Set
    End Property


    ''' <summary>
    ''' Like the other grouping and type properties below, this stores nothing itself and reads or
    ''' writes mzUserConfig.
    ''' </summary>
    Public Property GroupingPeriod As ChartUserConfig.DateGroupingPeriod
        Get
            Return mzUserConfig.GroupingPeriod
        End Get
        Set(value As ChartUserConfig.DateGroupingPeriod)
            mzUserConfig.GroupingPeriod = value
        End Set
    End Property

    Public Property GroupBy_Field1 As String
        Get
            Return mzUserConfig.GroupByField1
        End Get
        Set(value As String)
            mzUserConfig.GroupByField1 = value
        End Set
    End Property

    Public Property GroupBy_Field2 As String
        Get
            Return mzUserConfig.GroupByField2
        End Get
        Set(value As String)
            mzUserConfig.GroupByField2 = value
        End Set
    End Property

    Public Property ChartType As ChartUserConfig.ChartType
        Get
            Return mzUserConfig.Type
        End Get
        Set(value As ChartUserConfig.ChartType)
            mzUserConfig.Type = value
        End Set
    End Property

    Public Property DataFormat As ChartUserConfig.ChartDataFormat
        Get
            Return mzUserConfig.DataFormat
        End Get
        Set(value As ChartUserConfig.ChartDataFormat)
            mzUserConfig.DataFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Stores a display order for first-field categories, the field it belongs to, and whether
    ''' zero-count categories are kept. It takes effect on the next draw.
    ''' </summary>
    Public Sub GroupBy_Field1Values_Set(rstrApplyForGroupField As String, rstrGroupBy_Field1Values() As String, rblnGroupBy_Field1Values_IncludeZeroRows As Boolean)
        Me.mstrGroupBy_Field1Values_ApplyForField = rstrApplyForGroupField
        Me.mstrGroupBy_Field1Values = rstrGroupBy_Field1Values
        Me.mblnGroupBy_Field1Values_IncludeZeroRows = rblnGroupBy_Field1Values_IncludeZeroRows
    End Sub

    ''' <summary>
    ''' Returns Nothing whenever the current first field differs from the one the order was set for,
    ''' which switches the reordering step off.
    ''' </summary>
    Public Function GroupBy_Field1Values_GetValues() As String()
        If GroupBy_Field1 = Me.mstrGroupBy_Field1Values_ApplyForField Then
            Return mstrGroupBy_Field1Values
        Else
            Return Nothing
        End If
    End Function

    Private Function GroupBy_Field1Values_GetIncludeZeroRows() As Boolean
        Return mblnGroupBy_Field1Values_IncludeZeroRows
    End Function

    Public Property UserConfig As ChartUserConfig
        Get
            Return mzUserConfig
        End Get
        Set(value As ChartUserConfig)
            mzUserConfig = value
        End Set
    End Property


#End Region

#Region "Group By Time Period"

    ''' <summary>
    ''' Turns DateTime columns into text buckets for the period and copies other columns unchanged,
    ''' returning a new table. Null dates become empty strings. Month keys use "yyyy MM" and year
    ''' keys "yyyy", so text order matches time order.
    ''' </summary>
    Private Function ConvertDatesToGroupingPeriod(rdtSource As DataTable, reGroupingPeriod As ChartUserConfig.DateGroupingPeriod) As DataTable

        If reGroupingPeriod = ChartUserConfig.DateGroupingPeriod.ByDay Then
            Return rdtSource.Copy
        End If

        Dim udtResults As New DataTable("Results")
        For Each udcDataColumn As DataColumn In rdtSource.Columns
            ' DateTime columns become String columns because the buckets are text.
            If udcDataColumn.DataType Is GetType(DateTime) Then
                udtResults.Columns.Add(udcDataColumn.ColumnName, GetType(String)).Caption = udcDataColumn.Caption
            Else
                udtResults.Columns.Add(udcDataColumn.ColumnName, udcDataColumn.DataType).Caption = udcDataColumn.Caption
            End If
        Next

        For Each udrDataRow As DataRow In rdtSource.Rows
            Dim udrResultDataRow As DataRow = udtResults.NewRow

            For Each udcDataColumn As DataColumn In rdtSource.Columns
                If udcDataColumn.DataType Is GetType(DateTime) Then
                    If udrDataRow(udcDataColumn) Is DBNull.Value Then
                        udrResultDataRow(udcDataColumn.ColumnName) = ""
                    Else
                        Dim udtDateTime As DateTime = CDate(udrDataRow(udcDataColumn))
                        Select Case reGroupingPeriod
                            Case ChartUserConfig.DateGroupingPeriod.ByMonth
                                udrResultDataRow(udcDataColumn.ColumnName) = udtDateTime.ToString("yyyy MM")

                            Case ChartUserConfig.DateGroupingPeriod.ByWeek
                                ' Unary minus binds tighter than Mod, and Mod keeps the dividend's
                                ' sign. The offset is therefore 0 for Monday, -2 for Wednesday
                                ' (DayOfWeek 3, -9 Mod 7) and -6 for Sunday (DayOfWeek 0, -6 Mod
                                ' 7), so every date maps to its week's Monday.
                                udrResultDataRow(udcDataColumn.ColumnName) = udtDateTime.AddDays(-(udtDateTime.DayOfWeek + 6) Mod 7).ToString("yyyy MM dd") ' get monday of week

                            Case ChartUserConfig.DateGroupingPeriod.ByYear
                                udrResultDataRow(udcDataColumn.ColumnName) = udtDateTime.ToString("yyyy")

                        End Select
                    End If
                Else
                    udrResultDataRow(udcDataColumn.ColumnName) = udrDataRow(udcDataColumn)
                End If

            Next


            udtResults.Rows.Add(udrResultDataRow)
        Next

        Return udtResults

    End Function

#End Region

#Region "Command Buttons Clicked"

    ''' <summary>
    ''' Handler exceptions here and below are shown through Form_ErrorDisplay and are not rethrown.
    ''' </summary>
    Private Sub cmdSwap_Click(sender As Object, e As EventArgs) Handles cmdSwap.Clicked
        Try
            SwapGroupBy()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As EventArgs) Handles RefreshButton.Clicked
        Try
            Refresh_Data()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub PrintButton_Click(sender As Object, e As EventArgs) Handles PrintButton.Clicked
        Try


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    ''' <summary>
    ''' When set, the footer shows this text followed by the total in parentheses instead of
    ''' "Total:".
    ''' </summary>
    Public Property FooterText As String
        Get
            Return mFooter
        End Get
        Set(value As String)
            mFooter = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Expands or collapses the options panel.
    ''' </summary>
    Public Sub ShowOptions()
        pnlChartOptions.IsCollapsed = False
    End Sub

    Public Sub HideOptions()
        pnlChartOptions.IsCollapsed = True
    End Sub

    ''' <summary>
    ''' With keys and live objects, the segment id is looked up in the keys table's first column,
    ''' with single quotes doubled for the filter so O'Neil becomes O''Neil. The second column's key
    ''' list then selects the subset of objects to show. Otherwise the whole object set is listed.
    ''' </summary>
    Private Sub Chart_SegmentDoubleClicked(sender As Object, e As ChartSegmentEventArgs) Handles Chart.SegmentDoubleClicked
        Try

            If mdtDataTable_Keys Is Nothing OrElse mzLiveObjects Is Nothing Then

                ShowCIList()

            Else

                Dim lstrObjectIDKeys As String = CStr(mdtDataTable_Keys.Select(String.Format("[{0}]='{1}'", mdtDataTable_Keys.Columns(0).ColumnName, Replace(CStr(e.SegmentId), "'", "''")))(0).Item(1))
                Dim LO As LiveObjects = mzLiveObjects.GetSubset(New KeyList(lstrObjectIDKeys))
                ShowCIList(LO)

            End If

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Public Sub ShowCIList()

        ShowCIList(mzLiveObjects)

    End Sub

    ''' <summary>
    ''' Does nothing without objects, so a panel loaded only from a table opens no list.
    ''' </summary>
    Public Sub ShowCIList(rzSelectedItems As LiveObjects)

        If rzSelectedItems Is Nothing Then Exit Sub
        Globals.GetDesktop(Me.BrowserWindow).DisplayItemList(rzSelectedItems, "List generated from Chart")

    End Sub


End Class
