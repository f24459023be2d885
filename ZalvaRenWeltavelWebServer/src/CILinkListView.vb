' Shows the links of one link set as grid rows, one row per link, and reports selection changes
' through two events. Load builds the columns from the link definition's display items and stores
' that definition in mzLink. LoadList then fills the store with rows from BuildRow and gives it to
' the grid. BuildRow reads mzLink, so Load must run first. Each row keeps its link under the
' "CILINK" user data key, which the lookup methods and the selection handler read back.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common


Public Class CILinkListView
	Inherits WeltavelListView


	' --- Class variables -------------------------------------------------------------

	Private mzLink As ZalvaRen.Weltavel.Common.Link		' --- Store Link for the LinkSet


	' --- Events ----------------------------------------------------------------------

	Public Event CILinkSelected(ByRef rzSelectedCILink As ZalvaRen.Weltavel.Common.CILink)
	Public Event NoCILinkSelected()


	' --- Constructors ---------------------------------------------------------------

	Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow)
		Me.InitializeComponent()
	End Sub

	Private Sub InitializeComponent()
		MyBase.AllowRefresh = False
		MyBase.HideToolbarAndStatusBarsWhenEmpty = True
	End Sub


	' --- Public Interface ------------------------------------------------------------

	Public Overloads Sub Load(ByVal rzCILinkSet As ZalvaRen.Weltavel.Common.LinkSet, ByVal rzTargetObjectIDsToIgnore As ZalvaRen.Weltavel.Common.KeyList)
		Dim zCols As New Generic.List(Of ZalvaRen.Wasp.DataStoreColumn)
		Dim zValidLink As ZalvaRen.Weltavel.Common.ValidLink
		Dim zFieldDef As FieldDef

		' --- Create Columns -----------------------------------------------------

		zCols.Add(New DataStoreColumn("ObjectSpec", DataStoreColumnType.String, "Related Item", 0, True, True, True, False, False, 0))
		' This column's name is also passed as the store's key column when the DataStore is
		' created below.
		zCols.Add(New DataStoreColumn("FLD:A$OLKID", DataStoreColumnType.String, "Id", 0, True, True, True, True, False, 0))

		' --- Add columns for each field marked to display in the link -----------

		If Not rzCILinkSet Is Nothing Then

			' An empty list stands in for Nothing, so LoadList can call Contains without a null
			' check. When the link set itself is Nothing the list is never read.
			If rzTargetObjectIDsToIgnore Is Nothing Then rzTargetObjectIDsToIgnore = New KeyList

			' The link definition is reached in two steps: the set's valid link key gives a
			' ValidLink, whose LinkObjectID gives the Link.
			zValidLink = gzSession.Cache.ValidLinks.Item(rzCILinkSet.ValidLinkKey.Id)
			mzLink = gzSession.Cache.Links.Item(zValidLink.LinkObjectID)

			For Each zFmtDisplayItem As Common.FormDisplayItem In mzLink.DisplayItems
				' Display items for system fields, or for fields the link does not define, get no
				' column.
				If FieldDef.IsSystemField(zFmtDisplayItem.ObjectID) Then Continue For
				If Not mzLink.Fields.Exists(zFmtDisplayItem.ObjectID) Then Continue For
				zFieldDef = mzLink.Fields(zFmtDisplayItem.ObjectID)
				Select Case zFieldDef.Type
					Case FieldDef.FieldType.CIReference, FieldDef.FieldType.FileAttachments		' 	External Files are excluded because of problems with Displaying in a List and because of the risk of deleting the physical file by accident (just like with UserLinks).
						Continue For
				End Select
				' The column name is the field ID, and BuildRow uses it to find the link's field
				' data for each cell.
				zCols.Add(New DataStoreColumn(zFieldDef.ID, GetDataColumnType(zFieldDef), zFmtDisplayItem.LabelText, 0, True, True, True, False, False, 0))	'  For Excel export, the columns need to be set as 'visible' so they are included.
			Next
		End If

		Me.SetFilterColumn("Related Item", "")
		Me.LoadList(New ZalvaRen.Wasp.DataStore(zCols, "FLD:A$OLKID"), rzCILinkSet, rzTargetObjectIDsToIgnore)

	End Sub

	Private Overloads Sub LoadList(ByVal rStore As DataStore, ByVal rzCILinkSet As ZalvaRen.Weltavel.Common.LinkSet, ByVal rzTargetObjectIDsToIgnore As ZalvaRen.Weltavel.Common.KeyList)
		Dim zCILink As ZalvaRen.Weltavel.Common.CILink
		Dim oRow As ZalvaRen.Wasp.DataStoreRow

		' --- Create Rows from CILinks -------------------------------------------

		If Not rzCILinkSet Is Nothing Then
			' The collection is indexed from 1 to Count here.
			For X As Integer = 1 To rzCILinkSet.CILinks.Count
				' Links marked for deletion are hidden from the list. So are links whose target is
				' in the ignore list.
				If rzCILinkSet.CILinks.Item(X).ChangeType = CILinkData.LinkChange.MarkedForDeletion Then Continue For
				zCILink = rzCILinkSet.CILinks.Item(X).CILink

				If rzTargetObjectIDsToIgnore.Contains(zCILink.TargetObjectID) Then Continue For

				oRow = BuildRow(rStore.GetColumns, zCILink)
				rStore.AddRow(oRow)
			Next
		End If

		Grid.SetStore(rStore)

	End Sub

	Private Overloads Function BuildRow(ByVal rCols As IReadOnlyList(Of DataStoreColumn), ByVal rzCILink As ZalvaRen.Weltavel.Common.CILink) As DataStoreRow

		' --- Get LinkSpec and targetObjectSpec for getting the 1st two columns --------------

		Dim zTargetObjectSpec As ObjectSpec = gzSession.Cache.GetObjectSpec(rzCILink.TargetObjectID)	'  short name for line later

		Dim oDSR As New Generic.List(Of String)
		oDSR.Add(gzSession.Cache.ResolveObjectReferences(zTargetObjectSpec.ToString))
		oDSR.Add(gzSession.Cache.ResolveObjectReferences(rzCILink.ObjectID))	'  Could be replaced by a Link Name if provided


		' --- Loop over the FormDisplayItems and build the DSR --------------------------

		For X As Integer = 2 To rCols.Count - 1
			' Columns 0 and 1 are filled above, so this loop starts at 2. A cell stays empty when
			' the link has no value for that field, so each row has one value per column.
			Dim zColumn = rCols.Item(X)
			Dim strColName As String = zColumn.Name
			Dim strText As String = ""
			If rzCILink.Fields.Exists(strColName) Then
				If mzLink.DisplayItems.Exists(strColName) Then
					Dim zFieldData = rzCILink.Fields.Item(strColName)
					Dim zFieldDef = mzLink.Fields(strColName)
					Select Case zFieldDef.Type
						Case FieldDef.FieldType.CIReference
							strText = gzSession.Cache.ResolveObjectReferences(gzSession.Cache.GetWeltavelObject(zFieldData.Value).ToString)
						Case FieldDef.FieldType.Alphanum
							strText = zFieldData.Value
						Case FieldDef.FieldType.DateTime
							' Turns a stored "date time" value into "dateTtime+00:00", which marks
							' the value as UTC.
							strText = zFieldData.Value.Replace(" ", "T") & "+00:00"
						Case Else
							Dim zFmtDisplayItem = mzLink.DisplayItems.Item(strColName)
							' Other field types are formatted by the display item, with long
							' values cut to 50 characters.
							strText = zFmtDisplayItem.GetFormattedString(zFieldDef.Type, zFieldData.Value, "", gzSession.Cache, 50, True)	'  lngMaxBlobLength = 50, blnTruncate = True
					End Select
				End If
			End If
			oDSR.Add(strText)
		Next
		Dim oRow As New DataStoreRow(oDSR)
		' Tag keeps the target's spec, and UserData keeps the link itself for the lookup and
		' selection code.
		oRow.Tag = zTargetObjectSpec
		oRow.UserData("CILINK") = rzCILink
		Return oRow

	End Function

	Public Function GetAllTargetIDs() As ZalvaRen.Weltavel.Common.KeyList
		Dim oTargetIDs As New ZalvaRen.Weltavel.Common.KeyList

		For Each oRow As DataStoreRow In Me.Grid.DataStore.GetRows
			' Every row comes from BuildRow, so each one holds a CILink under this key.
			Dim zCILink As ZalvaRen.Weltavel.Common.CILink = CType(oRow.UserData("CILINK"), ZalvaRen.Weltavel.Common.CILink)

			' Several links to the same target add that ID only once.
			oTargetIDs.AddIfNotPresent(zCILink.TargetObjectID)
		Next
		Return oTargetIDs

	End Function

	Public Function GetItemWithTargetIDIfExists(ByVal rstrTargetID As String) As ZalvaRen.Wasp.DataStoreRow


		' --- Return the row if exists ---------------------------------------------

		For Each zRow As DataStoreRow In Me.Grid.DataStore.GetRows
			' Returns the first row whose link points to the given target.
			If CType(zRow.UserData("CILINK"), ZalvaRen.Weltavel.Common.CILink).TargetObjectID = rstrTargetID Then Return zRow
		Next

		' --- Return nothing if it doesn't exist -----------------------------------

		Return Nothing

	End Function

	Private Sub CIListView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MyBase.SelectionChanged
		Try
			' A selection of two or more rows raises neither event.
			Select Case Me.Grid.SelectedRows.Count
				Case 0
					RaiseEvent NoCILinkSelected()
				Case 1
					RaiseEvent CILinkSelected(CType(Me.Grid.SelectedRows.Item(0).UserData("CILINK"), ZalvaRen.Weltavel.Common.CILink))
			End Select
		Catch ex As Exception
			' Any exception, including one from an event handler, is shown in a modal error form
			' instead of being passed up.
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

End Class
