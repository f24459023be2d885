''' <summary>
''' Shows activities in a single-select grid with time, user, description and id columns, and
''' reports selection changes through two events. Load defines the columns and filters on
''' Description. LoadList then adds one row per activity, with the activity kept as the row's Tag,
''' binds the store to the grid and sorts it by timestamp descending. The selection handler reads
''' that Tag back to raise ActivitySelected, or raises NoActivitySelected when nothing is selected.
''' </summary>
Public Class ActivitiesListView
    Inherits WeltavelListView

    Public Event ActivitySelected(ByVal rzSelectedActivity As Common.Activity)
    Public Event NoActivitySelected()

    Public Sub New(rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        Call InitializeComponent()
    End Sub
    Private Sub InitializeComponent()
        AllowRefresh = False
        Grid.MultiSelect = False
    End Sub

    Public Sub Load(ByVal rzActivities As Common.ActivityCollection)

        Dim _lstCols As New Generic.List(Of Wasp.DataStoreColumn)
        _lstCols.Add(New Wasp.DataStoreColumn("Timestamp", Wasp.DataStoreColumnType.DateTime, "Date & Time", 0, True, True, True, False, False, 0))
        _lstCols.Add(New Wasp.DataStoreColumn("User", Wasp.DataStoreColumnType.String))
        _lstCols.Add(New Wasp.DataStoreColumn("Description", Wasp.DataStoreColumnType.String))
        _lstCols.Add(New Wasp.DataStoreColumn("Id", Wasp.DataStoreColumnType.String, "", 0, True, True, True, True, False))
        Call SetFilterColumn("Description")

        ' The Id column is named as the store's key column.
        Call LoadList(New Wasp.DataStore(_lstCols, "Id"), rzActivities)

    End Sub

    Private Sub LoadList(rStore As Wasp.DataStore, ByVal rzActivities As Common.ActivityCollection)

        ' A Nothing collection still binds an empty store, so the grid is cleared.
        If rzActivities IsNot Nothing Then
            With rzActivities
                For _intIndex = 1 To .Count
                    Dim _zActivity As Common.Activity = rzActivities(_intIndex)
                    rStore.AddRow(BuildRow(rStore.GetColumns, _zActivity))
                Next
            End With
        End If

        Grid.SetStore(rStore)

        rStore.Sort("Timestamp", Wasp.SortOrder.DESC)

    End Sub

    Private Function BuildRow(rCols As IReadOnlyList(Of Wasp.DataStoreColumn), ByVal rzActivity As Common.Activity) As Wasp.DataStoreRow

        Dim _lstText As New List(Of String)
        ' The year-first, fixed-width text keeps string order equal to time order in the user's
        ' zone.
        _lstText.Add(TimeZoneInfo.ConvertTime(rzActivity.DateTime, ZalvaRen.Utilities.Globals.GetUsersTimeZone()).ToString("yyyy-MM-dd HH:mm:ss"))
        _lstText.Add(gzSession.Cache.Users.Item(rzActivity.UserObjectID).FullName)
        Dim _strDescription As String = Common.Activity.ToString(rzActivity.Type)
        If rzActivity.PrimaryObjectID <> "" Then
            _strDescription &= " " & gzSession.Cache.ResolveObjectReferences(rzActivity.PrimaryObjectSpec.ToString)
        End If
        ' ResolveObjectReferences runs again over the whole description, including the type name.
        _lstText.Add(gzSession.Cache.ResolveObjectReferences(_strDescription))
        _lstText.Add(rzActivity.ID)

        Dim _Row As New Wasp.DataStoreRow(_lstText.ToArray)
        _Row.Tag = rzActivity

        Return _Row

    End Function

    Private Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.SelectionChanged

        Try
            Select Case Grid.SelectedRows.Count
                Case 0 : RaiseEvent NoActivitySelected()
                ' Selecting one row passes its Tag, the Activity stored by BuildRow.
                Case 1 : RaiseEvent ActivitySelected(Grid.SelectedRows(0).Tag)
            End Select
        Catch ex As Exception

            Call Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, Common.WeltavelError.CIM001(ex))

        End Try

    End Sub

End Class
