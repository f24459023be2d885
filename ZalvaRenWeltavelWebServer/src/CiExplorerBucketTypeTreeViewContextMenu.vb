Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Partial Public Class CiExplorerBucketTypeTreeviewContextMenu
	Inherits WeltavelTreeViewContextMenu

	''' <summary>
	''' These indexes follow the order of Items.Add in the constructor, and BuildMenu reaches
	''' items only by index, so both lists must change together.
	''' </summary>
	Public Const ITEM_CREATECI As Integer = 0
	Public Const ITEM_CREATECISUBMENU As Integer = 1
	Public Const ITEM_QUERY As Integer = 2
	Public Const ITEM_FULLTEXTQUERY As Integer = 3
	Public Const ITEM_CUSTOM_SEP As Integer = 4
	Public Const ITEM_CUSTOM As Integer = 5


	' --- Constructor -----------------------------------------------------------------

	Public Sub New(rBrowserWindow As WebBrowserWindow,
								 rCiExplorer As TabPanel_CiExplorer)
		MyBase.New(rBrowserWindow)

		Me.Items.Add(New WebMenuItem(Me.BrowserWindow, "Create new xxx", False, AddressOf Treeview_MenuItem_CreateCI, "", "weltavel-icon-itemNew", ""))
		' Stays without a handler; BuildMenu fills it through LoadCreateSubmenu when a Bucket
		' has several ItemTypes.
		Me.Items.Add(New WebMenuItem(Me.BrowserWindow, "Create new Item", True, Nothing, "", "weltavel-icon-itemNew", ""))	'  we need to be able to replace text of this item
		Me.Items.Add(New MenuItem_QueryType(Me.BrowserWindow, "Simple query", rCiExplorer))
		Me.Items.Add(New MenuItem_QueryTypeFullText(Me.BrowserWindow, "Full text search"))
		Me.Items.Add(New WebMenuSeparator(Me.BrowserWindow))
		Me.Items.Add(New WebMenuItem(Me.BrowserWindow, "Custom", True, Nothing, "", "", ""))
	End Sub


	' --- Public Interface ------------------------------------------------------------

	Public Overrides Sub BuildMenu(ByVal rzSelectedNode As WebTreeNode)
		Dim zItemType As ItemType

		Me.ClearMenu()

		' --- If the currently selected node is  nothing, don't build menu ----------------

		If rzSelectedNode Is Nothing Then Exit Sub

		' --- If the selected node is a Bucket, loop over subordinate ItemTypes and create the "Create New xxx" submenu ---------------

		Select Case True

			Case TypeOf rzSelectedNode.Tag Is Bucket
				Select Case rzSelectedNode.Nodes.Count
					Case 0
						' --- If the Bucket has no subordinate ItemTypes, don't show the menu --------------------
						Exit Sub
					' With one ItemType, the node is swapped for its child, so the stored
					' selection is the ItemType node and not the Bucket. Query items stay
					' hidden here.
					Case 1
						' --- If the Bucket has only one dubordinate ItemType, don't show the "Create new xxx" submenu item --------------------
						mstrBucketObjID = CType(rzSelectedNode.Tag, Bucket).ObjectID
						rzSelectedNode = rzSelectedNode.Nodes(0)
						CType(Me.Items(0), WebMenuItem).Text = "Create new " & CType(rzSelectedNode.Tag, ItemType).Name
						Me.Items(0).Visible = True
					Case Else
						' --- If the Bucket has multiple subordinate ItemTypes, don't show the "Create new xxx" menu item, but show the submenu item --------------------
						Me.LoadCreateSubmenu(CType(rzSelectedNode.Tag, Bucket).ObjectID, CType(Me.Items(1), WebMenuItem))
						Me.Items(1).Visible = True
				End Select

			' Assumes an ItemType node always has a Bucket as parent; the cast below fails
			' otherwise.
			Case TypeOf rzSelectedNode.Tag Is ItemType

				' --- Else if the selected node is an ItemType, show the "Create new xxx" menu item --------------------

				mstrBucketObjID = CType(rzSelectedNode.Parent.Tag, Bucket).ObjectID

				zItemType = CType(rzSelectedNode.Tag, ItemType)
				CType(Me.Items(0), WebMenuItem).Text = "Create new " & zItemType.Name

				Me.Items(0).Visible = True
				Me.Items(2).Visible = True
				With CType(Me.Items(2), MenuItem_QueryType)
					.Bucket = mstrBucketObjID
					.CIType = zItemType.ObjectID
				End With

				' Full-text search is offered only when the database is indexed and an
				' indexing server name is set.
				If Globals.gzSession.WeltavelDb.IsIndexed AndAlso Globals.gzSession.IndexingServerName <> "" Then
					Me.Items(3).Visible = True
					With CType(Me.Items(3), MenuItem_QueryTypeFullText)
						.Bucket = mstrBucketObjID
						.CIType = zItemType.ObjectID
					End With
				End If

			Case Else
				Exit Sub

		End Select

		' Reached only for a Bucket with at least one ItemType or for an ItemType; every early
		' exit leaves the stored node unchanged.
		mzSelectedNode = rzSelectedNode

	End Sub

End Class
