' A grid form that shows tabular data under a title, created and shown in one call to a shared
' Display function. Each Display builds the form for a browser window, runs the matching private
' Initialize to set the title and fill the grid, then shows it. The LiveObjects path first turns
' the objects into a DataTable through the current session's cache, so gzSession must be set
' first.
Imports ZalvaRen.Wasp
Public Class Form_Grid
    Inherits WebForm

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.fit)
        InitializeComponent()
    End Sub

    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, ByVal rDataTable As DataTable, _
                                   Optional ByVal rTitle As String = "Results Grid") As Form_Grid

        Dim zForm As New Form_Grid(rBrowserWindow)
        zForm.Initialize(rDataTable, rTitle)
        ' Show comes after Initialize, so the title and grid rows are already in place when the
        ' form appears.
        zForm.Show()
        Return zForm

    End Function

    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, ByVal rLiveObjects As Common.LiveObjects, _
                                   Optional ByVal rTitle As String = "Item List Grid") As Form_Grid

        Dim zForm As New Form_Grid(rBrowserWindow)
        zForm.Initialize(rLiveObjects, rTitle)
        zForm.Show()
        Return zForm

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
