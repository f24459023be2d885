' A desktop tab panel that shows tabular data in a grid under a title. Each shared
' GetInitialisedControl builds the panel for a browser window, runs the matching private
' Initialize to set the title and fill the grid, and returns the panel without showing it. The
' LiveObjects overload first turns the objects into a DataTable through the current session's
' cache, so gzSession must be set.
Imports ZalvaRen.Wasp
Public Class TabPanel_Grid
    Inherits DesktopTabPanel

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.fit, "/")
        InitializeComponent()
    End Sub

    Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As WebBrowserWindow, ByVal rDataTable As DataTable, _
                                   Optional ByVal rTitle As String = "Results Grid") As TabPanel_Grid

        Dim zControl As New TabPanel_Grid(rBrowserWindow)
        zControl.Initialize(rDataTable, rTitle)
        ' Unlike Form_Grid.Display, nothing is shown here; the caller decides where the returned
        ' panel is placed.
        Return zControl

    End Function

    Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As WebBrowserWindow, ByVal rLiveObjects As Common.LiveObjects, _
                                   Optional ByVal rTitle As String = "Item List Grid") As TabPanel_Grid

        Dim zControl As New TabPanel_Grid(rBrowserWindow)
        zControl.Initialize(rLiveObjects, rTitle)
        Return zControl

    End Function

    Private Sub Initialize(ByVal rTitle As String)
        Title = rTitle
    End Sub

    Private Sub Initialize(ByVal rDataTable As DataTable, ByVal rTitle As String)
        Initialize(rTitle)
        Grid.Initialize(rDataTable)
    End Sub

    Private Sub Initialize(ByVal rLiveObjects As Common.LiveObjects, ByVal rTitle As String)
        Initialize(rTitle)
        Grid.Initialize(rLiveObjects.ToDataTableForGrid(gzSession.Cache, gzSession.Cache.GetGeneralObjectCache, True))
    End Sub


End Class
