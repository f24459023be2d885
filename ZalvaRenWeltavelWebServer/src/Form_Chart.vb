' Opens a chart form in a browser window and loads it from a CI query, a set of live objects, a
' data table or a fixed query text. Each shared Display overload builds the form, calls the
' matching private Initialise, then calls Show and returns the form. The data-loading Initialise
' overloads first set the title and footer through Initialise(title), then hand the data and a
' ChartUserConfig to Chart.LoadData. The two shortest Display overloads supply a default
' doughnut-chart config grouped by DEFAULT_GROUPFIELD.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Partial Public Class Form_Chart

    ''' <summary>
    ''' Group field used in the default config built by the two short Display overloads.
    ''' </summary>
    Private Const DEFAULT_GROUPFIELD = "FLD:O$CISTATUS"

    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, rzCIQuery As CIQuery,
                                    rstrFormTitle As String) As Form_Chart

        ' Passing Nothing for the live objects makes Initialise take its query branch.
        Return Display(rBrowserWindow, Nothing, rzCIQuery, rstrFormTitle, New ChartUserConfig(DEFAULT_GROUPFIELD, "", ChartUserConfig.ChartType.DoughnutChart, ChartUserConfig.ChartDataFormat.Unsummarised, ChartUserConfig.DateGroupingPeriod.ByYear, 0, 0, 0, 0))

    End Function

    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, rzCIs As LiveObjects,
                                    rstrFormTitle As String) As Form_Chart

        ' Passing Nothing for the query makes Initialise load from rzCIs instead.
        Return Display(rBrowserWindow, rzCIs, Nothing, rstrFormTitle, New ChartUserConfig(DEFAULT_GROUPFIELD, "", ChartUserConfig.ChartType.DoughnutChart, ChartUserConfig.ChartDataFormat.Unsummarised, ChartUserConfig.DateGroupingPeriod.ByYear, 0, 0, 0, 0))

    End Function

    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, rzCIs As LiveObjects, rzCIQuery As CIQuery,
                                    rstrFormTitle As String, rzConfig As ChartUserConfig) As Form_Chart

        Dim lzNewForm As Form_Chart

        lzNewForm = New Form_Chart(rBrowserWindow)
        ' Data and title are loaded before Show; the integer returned by LoadData is discarded
        ' here.
        lzNewForm.Initialise(rzCIs, rzCIQuery, rstrFormTitle, rzConfig)
        lzNewForm.Show()

        Return lzNewForm
    End Function
    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, rzDataTable As DataTable,
                                    rstrFormTitle As String, rzConfig As ChartUserConfig) As Form_Chart

        Dim lzNewForm As Form_Chart
        lzNewForm = New Form_Chart(rBrowserWindow)
        lzNewForm.Initialise(rzDataTable, rstrFormTitle, rzConfig)
        lzNewForm.Show()

        Return lzNewForm
    End Function

    Private Sub Initialise(rstrFormTitle As String)
        ' An empty title falls back to "Chart"; in VB a Nothing string also compares equal to "",
        ' so Nothing takes this branch too.
        If rstrFormTitle = "" Then
            Me.Title = "Chart"
        Else
            Me.Title = rstrFormTitle
        End If

        Me.Chart.ShowOptions()
        ' The footer is copied from the base title after the assignment above.
        Me.Chart.FooterText = MyBase.Title

    End Sub

    Private Function Initialise(ByRef rzCIs As LiveObjects, rzCIQuery As CIQuery, rstrFormTitle As String, rzConfig As ChartUserConfig) As Integer

        Me.Initialise(rstrFormTitle)
        ' The query takes priority, so when both a query and live objects are passed, the objects
        ' are ignored.
        If rzCIQuery IsNot Nothing Then
            Return Me.Chart.LoadData(rzCIQuery, rzConfig)
        Else
            Return Me.Chart.LoadData(rzCIs, rzConfig)
        End If

    End Function
    Private Function Initialise(rzDataTable As DataTable, rstrFormTitle As String, rzConfig As ChartUserConfig) As Integer

        Me.Initialise(rstrFormTitle)
        Return Me.Chart.LoadData(rzDataTable, rzConfig)

    End Function
    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow) As Form_Chart

        Dim lzChart As Form_Chart

        lzChart = New Form_Chart(rBrowserWindow)
        lzChart.Initialise()
        lzChart.Show()


        Return lzChart
    End Function

    ''' <summary>
    ''' The parameterless setup sets no title and does not call ShowOptions; it only loads the fixed
    ''' query text parsed against the session cache.
    ''' </summary>
    Private Sub Initialise()

        Dim lstrParse As String
        Dim lzParseResult As CQLParser.ParseResult

        lstrParse = "find defect"

        lzParseResult = CQLParser.Parse(lstrParse, gzSession.Cache)

        ' LoadData is called here without a ChartUserConfig, unlike the other load paths.
        Me.Chart.LoadData(lzParseResult.Query)
    End Sub

End Class
