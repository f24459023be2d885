' Shows configuration items of one item type in a browser grid, as a list of items, a list of
' versions, or a fixed-column mix of both. Each loader sets the shared type, field definitions,
' sections, display items, sort settings and column layout. It then builds a DataStore, and
' LoadList fills it with one row per object through BuildRow. Every row keeps its object in Tag,
' which selection events, clipboard copy, delete, export and UpdateHandler read back. Column
' layout changes are saved per type under the same setting keys the loaders read.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class CIListView
Inherits WeltavelListView
Implements IUpdateHandler

Public Sub New(
            ByVal rBrowserWindow As WebBrowserWindow)
    MyBase.New(rBrowserWindow)

End Sub

''' <summary>
''' Sets up the view for non-versionable items, taking the sort from the type's CISortFields and the
''' saved layout from "ItemList_Cols_" plus the type ID (empty when nothing is saved), then builds
''' columns from display items with no filter field.
''' </summary>
Public Sub LoadCIs(
            ByRef rzCIs As Common.LiveObjects,
            ByVal rstrItemTypeID As String)
    mzType = Globals.gzSession.Cache.CITypes(rstrItemTypeID)
    mzSortSettings = GetSortSettings(mzType)
    meCIObjType = Common.CIObject.CIObjectType.NonVersionable
    mzFieldDefs = mzType.CIFields
    mzSections = mzType.CISections
    mzDisplayItems = mzType.CIDisplayItems
    ColsConfig = New Wasp.ColumnsConfig( _
                    Settings_GetString("ItemList_Cols_" & rstrItemTypeID, ""))
    AllowColumnReorder = True
    Load(rzCIs, "")

End Sub

''' <summary>
''' Like LoadCIs but uses the type's version collections; a root-type request is served by the
''' "TYP:$VER" type, so its layout is read under that type's key.
''' </summary>
Public Sub LoadCIVersions(
            ByRef rzCIs As Common.LiveObjects,
            ByVal rstrItemTypeID As String)
    If rstrItemTypeID = "TYP:$ROOT" Then
        mzType = Globals.gzSession.Cache.CITypes("TYP:$VER")
    Else
        mzType = Globals.gzSession.Cache.CITypes(rstrItemTypeID)
    End If
    mzSortSettings = GetSortSettings(mzType, True)
    meCIObjType = Common.CIObject.CIObjectType.CIVersion
    mzFieldDefs = mzType.CIVFields
    mzSections = mzType.CIVSections
    mzDisplayItems = mzType.CIVDisplayItems
    ColsConfig = New Wasp.ColumnsConfig( _
                    Settings_GetString("VersionList_Cols_" & mzType.ObjectID, ""))
    AllowColumnReorder = True
    Load(rzCIs, "")

End Sub

Public Sub LoadCIsAndVersions(
            ByRef rzCIs As Common.LiveObjects,
            ByVal rstrItemTypeID As String)
    ' A blank type only shows a message box and leaves every field of the view as it was.
    If rstrItemTypeID = "" Then
        BrowserWindow.MsgBox("Error", "CIListview::LoadCIObjectSpecs called with blank type - cannot display list")

    Else
        mzType = Globals.gzSession.Cache.CITypes(rstrItemTypeID)
        meCIObjType = Common.CIObject.CIObjectType.CIOBJTYPE_CIAndVersion

        ' Fixed columns replace the display-item columns: ObjectSpec first, Status and Assignee
        ' only for the root type, then ID; each column except ObjectSpec gets a matching FieldDef.
        Dim lzCols As New List(Of DataStoreColumn)
        lzCols.Add(New DataStoreColumn( _
                        "ObjectSpec", Wasp.DataStoreColumnType.String, "Item"))
        mzSortSettings = New SortSettings("ObjectSpec", SortOrder.ASC)
        ColsConfig = New Wasp.ColumnsConfig
        mzFieldDefs = New FieldDefCollection
        If rstrItemTypeID = "TYP:$ROOT" Then
            lzCols.Add(New DataStoreColumn(
                    "FLD:O$CISTATUS", "Status"))
            mzFieldDefs.Add(New FieldDef("FLD:O$CISTATUS", FieldDef.FieldType.Status))
            lzCols.Add(New DataStoreColumn(
                    "FLD:O$CIASSIGNEE", "Assignee"))
            mzFieldDefs.Add(New FieldDef("FLD:O$CIASSIGNEE", FieldDef.FieldType.GroupUser))
        End If
        lzCols.Add(New DataStoreColumn( _
                        "FLD:A$CIOBJID", "ID"))
        mzFieldDefs.Add(New FieldDef("FLD:A$CIOBJID", FieldDef.FieldType.Alphanum))

        ' Clears the filter column so no filter carried over from an earlier load applies here.
        SetFilterColumn("", "")
        ' Rows are keyed by the object ID column, the same key column Load uses.
        LoadList(New Wasp.DataStore(lzCols, "FLD:A$CIOBJID"), rzCIs)
        AllowColumnReorder = False
        Grid.DataStore.Sort(
                mzSortSettings.FieldId, mzSortSettings.SortOrder)
    End If

End Sub

''' <summary>
''' Builds one column per list-visible display item in section order, with an ObjectSpec column
''' first only for types with no category, then loads the rows and applies the sort.
''' </summary>
Private Sub Load(
            ByVal rzCIs As Common.LiveObjects,
            ByVal rstrFilterFieldObjId As String)
    Dim lzCols As New List(Of DataStoreColumn)
    If mzType.Category = ItemType.CategoryType.eCategoryNone Then
        lzCols.Add(New DataStoreColumn( _
                        "ObjectSpec", "Item"))
    End If
    For Each lzSection As FormSection In mzSections.ExcludeHideFromList
        For Each lzDispItm As FormDisplayItem In mzDisplayItems.Find(lzSection.ID).ExcludeHideFromList
            With lzDispItm
                Select Case True
                Case .DisplaysAField
                    Dim lzTmpFieldDef As FieldDef = mzFieldDefs(.ObjectID)
                    Dim lstrLabel As String = lzDispItm.LabelText
                    ' A label shared by items in other sections gets its section name as a prefix,
                    ' e.g. "Owner" in section "Details" becomes "Details-Owner".
                    If mzDisplayItems.IsDisplayItemLabelUnique(lzDispItm) = False Then
                        lstrLabel = lzSection.Name & "-" & lstrLabel
                    End If
                    ' Fields of type ItemType get no column; other fields take their column type
                    ' from GetDataColumnType.
                    Select Case lzTmpFieldDef.Type
                    Case FieldDef.FieldType.ItemType
                        ' not available in list view
                    Case Else
                        lzCols.Add(New DataStoreColumn( _
                                        lzTmpFieldDef.ID, GetDataColumnType(lzTmpFieldDef), lstrLabel))
                    End Select

                ' A valid-link item becomes a column only when the link's source part, in the
                ' direction given by its key, is flagged ListLink.
                Case .DisplaysAValidLink
                    Dim lzTmpValidLinkKey As New ValidLinkKey(.ObjectID)
                    Dim lzTmpValidLink As ValidLink = _
                            Globals.gzSession.Cache.ValidLinks.Item(lzTmpValidLinkKey.Id)
                    If Globals.gzSession.Cache.ValidLinks.Item(lzTmpValidLinkKey.Id) _
                            .SourcePart(lzTmpValidLinkKey.Direction).ListLink Then
                        lzCols.Add(New DataStoreColumn(
                                        .ObjectID, .LabelText))
                    End If

                Case Else
                ' Do nothing

                End Select
            End With
        Next
    Next

    ' The filter key joins the type ID with the enum member name of the object kind, so items and
    ' versions of one type keep separate filters.
    SetFilterColumn(
            rstrFilterFieldObjId, mzType.ObjectID & meCIObjType.ToString)
    LoadList(New DataStore(lzCols, "FLD:A$CIOBJID"), rzCIs)
    ' With no configured sort field, the grid sorts on the first column built above.
    If mzSortSettings.FieldId = "" Then
        Grid.Sort(lzCols(0), mzSortSettings.SortOrder)
    Else
        Grid.Sort(
                mzSortSettings.FieldId, mzSortSettings.SortOrder)
    End If

End Sub

''' <summary>
''' Fills the store with one row per object and then binds it to the grid; a Nothing collection
''' gives an empty grid.
''' </summary>
Private Sub LoadList(
            ByVal rStore As Wasp.DataStore,
            ByVal rzCIs As Common.LiveObjects)
    If rzCIs IsNot Nothing Then
        ' The object collection is read with 1-based indexes, from 1 to Count.
        For i As Integer = 1 To rzCIs.Count
            rStore.AddRow(BuildRow(rStore.GetColumns, _
                                  rzCIs.GetCIObject(i)))
        Next
    End If
    ' The saved layout is completed with any new columns before binding, so every store column has
    ' an entry in the config.
    ColsConfig.EnsureColumnListComplete(rStore.GetColumns)
    Grid.SetStore(rStore, ColsConfig)
    ' The filter box gets focus only on desktop devices and only when there is at least one row.
    If rzCIs IsNot Nothing AndAlso
            rzCIs.Count > 0 AndAlso
            BrowserWindow.WindowInfo.Type = Wasp.DeviceType.Desktop Then
        Filter.Focus()
    End If

End Sub

''' <summary>
''' Created once per view from the session's working calendar and user, and reused by BuildRow for
''' threshold colour rules.
''' </summary>
Dim mzEvaluator As New Common.ExpressionEvaluator(Globals.gzSession.WeltavelDb.WorkingCalendar, Globals.gzSession.User, Nothing)

''' <summary>
''' Produces one string per column, in column order, so the values line up with the store's columns
''' whatever the column types.
''' </summary>
Private Function BuildRow(
            ByVal rCols As IReadOnlyList(Of DataStoreColumn),
            ByVal rzCI As CIObject) As Wasp.DataStoreRow
    Dim lzIAF As IAccessFields = rzCI
    Dim lzIALS As IAccessLinkSets = rzCI

    ' Thresholds come from the row object's own type, evaluated over its item and version fields
    ' together, rather than from the type the list was loaded with.
    Dim lzItemType As Common.ItemType = Globals.gzSession.Cache.CITypes(rzCI.CIType)
    Dim lzVersionFldDefs As New Common.FieldDefCollection(lzItemType.CIFields, lzItemType.CIVFields)
    Dim lzThresholdColours As Common.ThresholdColours = lzItemType.Thresholds.GetColours( _
            mzEvaluator, lzVersionFldDefs, lzIAF.Fields)

    Dim lFieldValues As New List(Of String)

    ' When the export setting asks for unformatted values, formatting is off and the max length
    ' passed to GetValue is 0 instead of 100.
    Dim lblnFormatValues As Boolean = Not Settings_GetBoolean("CIExplorer_LeaveUnformattedForExporting", False)
    Dim lintMaxLength As Integer = 100
    If Not lblnFormatValues Then lintMaxLength = 0

    For Each lzColumn As DataStoreColumn In rCols
        Dim lstrColumnId As String = lzColumn.Name
        Dim lstrColumnValue As String = ""

        Select Case lzColumn.Type
            ' Float columns hold the raw field value, or an empty string when the object has no
            ' such field.
            Case DataStoreColumnType.Float
                If rzCI.Fields.Exists(lstrColumnId) Then
                    lstrColumnValue = rzCI.Fields(lstrColumnId).Value
                Else
                    lstrColumnValue = ""
                End If
            Case DataStoreColumnType.DateTime
                ' Date values get every space replaced by "T" and "+00:00" appended, turning a
                ' stored "date time" pair into ISO-style text with a zero offset.
                If rzCI.Fields.Exists(lstrColumnId) Then
                    lstrColumnValue = _
                            rzCI.Fields(lstrColumnId).Value.Replace(" ", "T") & _
                            "+00:00"
                Else
                    lstrColumnValue = ""
                End If
            ' All other columns, including ObjectSpec and link columns, use the HTML-formatted
            ' value from GetValue.
            Case Else
                lstrColumnValue = _
                        rzCI.GetValue(LiveObject.Format.HtmlFormatted, _
                                Globals.gzSession.Cache, Globals.gzSession.Cache.GetGeneralObjectCache, _
                                lstrColumnId, "", lintMaxLength, lblnFormatValues)
        End Select

        lFieldValues.Add(lstrColumnValue)
    Next

    Dim lzRow As New DataStoreRow(lFieldValues)
    ' The row carries its object so selection, copy, delete, export and updates can recover it
    ' from the grid.
    lzRow.Tag = rzCI

    ' Set row forecolour
    If lzThresholdColours.ForeColour.ToArgb <> System.Drawing.Color.Empty.ToArgb Then
        ' The foreground colour is set only when the threshold colour differs from Color.Empty by
        ' ARGB value.
        lzRow.SetForeColor(lzThresholdColours.ForeColour)
    End If

    ' Return the row
    Return lzRow

End Function

Private mzCIQuery As Common.CIQuery

Private mzType As Common.ItemType
Private meCIObjType As Common.CIObject.CIObjectType

Private mzFieldDefs As Common.FieldDefCollection
Private mzDisplayItems As Common.FormDisplayItemCollection
Private mzSections As Common.FormSectionCollection

''' <summary>
''' Holds the field to sort on and its order; the defaults are an empty field ID and ascending.
''' </summary>
Private Class SortSettings

    Public Sub New()

    End Sub

    Public Sub New(
            ByVal rFieldId As String,
            ByVal rSortOrder As Wasp.SortOrder)
        FieldId = rFieldId
        SortOrder = rSortOrder
    End Sub

    Public FieldId As String = ""
    Public SortOrder As Wasp.SortOrder = Wasp.SortOrder.ASC

End Class

Private mzSortSettings As SortSettings

Public Event CISelected(
            ByRef rzSelectedObject As Common.LiveObject)
Public Event NoCISelected()

''' <summary>
''' Raises NoCISelected for an empty selection and CISelected for exactly one row; a multi-row
''' selection raises neither.
''' </summary>
Private Sub CIListView_SelectedIndexChanged(
            ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid.SelectionChanged
    Try
        Select Case Grid.SelectedKeys.Count
        Case 0
            RaiseEvent NoCISelected()

        Case 1
            RaiseEvent CISelected(DirectCast(Grid.SelectedRows(0).Tag, Common.LiveObject))

        End Select

    Catch lzExcept As Exception
        Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(lzExcept))
    End Try

End Sub

''' <summary>
''' Keeps the grid in step with object changes; new and changed rows are built against the grid's
''' current columns so they match the loaded layout.
''' </summary>
Public Overloads Sub UpdateHandler(
            ByVal reAction As Common.ObjectAction,
            ByVal rstrObjID As String,
            ByVal rzAffectedObject As Common.WeltavelObject) _
        Implements IUpdateHandler.UpdateHandler
    ' Notifications whose object ID does not start with "CI" are ignored.
    If rstrObjID.StartsWith("CI") = False Then Exit Sub
    Select Case reAction
    Case Common.ObjectAction.Create
        With DirectCast(rzAffectedObject, Common.CIObject)
            ' For create and update the affected object must be a CIObject, or the cast throws.
            AddItem(BuildRow(Grid.DataStore.GetColumns, _
                    DirectCast(rzAffectedObject, Common.CIObject)))
        End With
    Case Common.ObjectAction.Update
        With DirectCast(rzAffectedObject, Common.CIObject)
            ' The existing row is found by the object's ObjectID, while a delete uses the ID
            ' passed in.
            UpdateItem(.ObjectID, _
                    BuildRow(Grid.DataStore.GetColumns, _
                    DirectCast(rzAffectedObject, Common.CIObject)))
        End With
    Case Common.ObjectAction.Delete
        RemoveItem(rstrObjID)
    End Select

End Sub

Public Property RowContextMenu As CIListViewContextMenu
    Get
        Return MyBase.RowContextMenu
    End Get
    Set(ByVal value As CIListViewContextMenu)
        MyBase.RowContextMenu = value
    End Set

End Property

''' <summary>
''' Returns an empty string until a loader has set the type.
''' </summary>
Public ReadOnly Property CIType As String
    Get
        If mzType Is Nothing Then Return ""
        Return mzType.ObjectID
    End Get
End Property

Public ReadOnly Property CIObjType As Common.CIObject.CIObjectType
    Get
        Return meCIObjType
    End Get
End Property

''' <summary>
''' Collects the Tag objects of the selected rows in the grid's selection order.
''' </summary>
Public Function GetSelectedItems() As Common.LiveObjects
    Dim rSelectedItems As New Common.LiveObjects
    For Each lzCI In Grid.SelectedRows
        rSelectedItems.Add(lzCI.Tag)
    Next
    Return rSelectedItems

End Function

''' <summary>
''' Ctrl+X is handled exactly like Ctrl+C: the selected items are copied and none are removed here.
''' </summary>
Private Sub Listview_KeyDown_CTRL_C() Handles Grid.KeyUp_Ctrl_C, Grid.KeyUp_Ctrl_X
    Try
        CopyItemsToWeltavelClipboard(BrowserWindow, GetSelectedItems)
    Catch lzExcept As Exception
        Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(lzExcept))
    End Try

End Sub

Public Property AllowDeleteKey As Boolean = True

''' <summary>
''' The Delete key does nothing when AllowDeleteKey is False or the user has read-only access.
''' </summary>
Private Sub CIListView_KeyUp_Delete(
            ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.KeyUp_Delete
    Try
        If AllowDeleteKey = False Then Exit Sub
        If gzSession.User.AccessLevel = Common.User.eAccessLevel.ReadOnly Then Exit Sub

        WeltavelCommonFunctions.DeleteCIs_Prompt(BrowserWindow, GetSelectedItems)

    Catch lzExcept As Exception
        Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(lzExcept))
    End Try

End Sub

''' <summary>
''' Exports every row when fewer than two rows are selected, otherwise only the selected rows, with
''' table columns reordered to match the grid.
''' </summary>
Public Overrides Function ToDataTable() As DataTable
    Dim rzCIs As New LiveObjects
    If Grid.SelectedKeys.Count < 2 Then
        For Each lzRow As DataStoreRow In Grid.DataStore.GetRows
            rzCIs.Add(DirectCast(lzRow.Tag, CIObject))
        Next
    Else
        For Each lzRow As DataStoreRow In Grid.SelectedRows
            rzCIs.Add(DirectCast(lzRow.Tag, CIObject))
        Next
    End If

    Dim lzTable As DataTable = rzCIs.ToDataTableForGrid(Globals.gzSession.Cache, Globals.gzSession.Cache.GetGeneralObjectCache, True)

    Dim lzCols As DataStoreColumn() = _
                New DataStoreColumn(Grid.DataStore.GetColumns.Count - 1) {}
    Dim X As Integer = 0
    For Each lzCol As DataStoreColumn In Grid.DataStore.GetColumns
        lzCols(X) = lzCol
        X = X + 1
    Next
    Dim lintColPos As Integer = 0
    ' Only grid columns present in the table advance the position, e.g. grid columns A, B, C with
    ' B missing put A at 0 and C at 1; extra table columns end up after them.
    For X = 0 To lzCols.GetUpperBound(0)
        Dim lstrColumn As String = lzCols(X).Name
        If lzTable.Columns.Contains(lstrColumn) = True Then
            lzTable.Columns(lstrColumn).SetOrdinal(lintColPos)
            lintColPos = lintColPos + 1
        End If
    Next

    Return lzTable

End Function

''' <summary>
''' Reads a "field,D" style setting: the first entry is the sort field and a second entry of exactly
''' "D" makes it descending, e.g. "FLD:X,D" gives FLD:X descending; an empty setting sorts ascending
''' by item or version name.
''' </summary>
Private Function GetSortSettings(
            ByVal rzItemType As Common.ItemType,
            Optional ByVal rblnVersion As Boolean = False) _
        As SortSettings
    Dim rSortSetting As New SortSettings
    Dim lastrSortFields() As String
    If rblnVersion _
            Then
        If rzItemType.CIVSortFields = "" Then
            rSortSetting.FieldId = "FLD:A$CIVERSIONNAME"
            Return rSortSetting
        End If
        lastrSortFields = rzItemType.CIVSortFields.Split(","c)
        rSortSetting.FieldId = lastrSortFields(0)
    Else
        If rzItemType.CISortFields = "" Then
            rSortSetting.FieldId = "FLD:A$CINAME"
            Return rSortSetting
        End If
        lastrSortFields = rzItemType.CISortFields.Split(","c)
        rSortSetting.FieldId = lastrSortFields(0)
    End If

    If lastrSortFields.Length > 1 AndAlso
            lastrSortFields(1) = "D" _
            Then
        rSortSetting.SortOrder = Wasp.SortOrder.DESC
    End If

    Return rSortSetting

End Function

Private Sub CIListView_ColumnsReconfigured(
            ByVal sender As Object,
            ByVal rColConfig As Wasp.ColumnsConfig) Handles MyBase.ColumnsReconfigured

    Try
        ' Nothing is saved before a loader has set the type.
        If mzType Is Nothing Then Exit Sub
        ' Column changes for the root type and for the combined items-and-versions list are not saved.
        If mzType.ObjectID = "TYP:$ROOT" OrElse
                meCIObjType = Common.CIObject.CIObjectType.CIOBJTYPE_CIAndVersion Then
            ' no op
        ElseIf meCIObjType = Common.CIObject.CIObjectType.CIVersion Then
            ' Saved under the same key LoadCIVersions reads, so the layout is restored on the next
            ' version list of this type.
            Settings_SetString(
                "VersionList_Cols_" & mzType.ObjectID, rColConfig.ToString)
        Else
            ' Saved under the "ItemList_Cols_" prefix that LoadCIs reads when the list is loaded
            ' again.
            Settings_SetString(
                "ItemList_Cols_" & mzType.ObjectID, rColConfig.ToString)
        End If

    Catch lzExcept As Exception
        Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(lzExcept))
    End Try

End Sub

End Class
