' Builds a lazily loaded web tree for exploring how configuration items relate, hosted in a
' desktop tab panel. Each node starts with a placeholder child so it shows an expand sign. When
' the tree raises NodeBeforeExpand, the node swaps that placeholder for real children produced by
' its ExpandNode override. Item nodes expand into version and link-type nodes, link nodes expand
' into the items at the far end, and version nodes expand back into items, so the tree can be
' walked indefinitely. The tab panel sets the final-state filter before calling Explore, learns
' the explored item through the Exploring event, and passes update notifications to the tree,
' which prunes deleted items.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.Common.StringExtensions
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp
Imports ZalvaRen.Wasp.ImageManager

''' <summary>
''' Base for every explorer node; subclasses supply only ExpandNode, while this class owns the
''' placeholder, the expanded flag and the shared tree reference used for filters, sorting and error
''' display.
''' </summary>
Public MustInherit Class ConfigExplorerNode
	Inherits WebTreeNode

	Public Sub New(ByVal rstrKey As String, ByVal rstrText As String, ByVal rzTreeview As ConfigExplorerTreeView, Optional ByVal rIconCls As String = "")
		MyBase.New(rstrKey, rstrText, False, False, "", rIconCls)

		Treeview = rzTreeview

		' The dummy is itself a ConfigExplorerNode, so without this check constructing it would
		' create another dummy inside it, recursing without end.
		If Not TypeOf Me Is ConfigExplorerNode_Dummy Then
			'Create a dummy node so a plus sign appears beside the node, ready for the user to open the node. When the user clicks open the node, the real child(ren) will replace the dummy
			MyBase.AddChild(New ConfigExplorerNode_Dummy(rstrKey, Treeview))
		End If

	End Sub

	''' <summary>
	''' Set only after ExpandNode succeeds, so a failed expansion is tried again on the next expand
	''' attempt.
	''' </summary>
	Protected NodeExpanded As Boolean = False

	Public Sub Expand()

		Dim ai_ReturnVal As Integer

		' Once expanded, further expand events keep the existing children instead of fetching them
		' again; Refresh is the way to reload.
		If NodeExpanded = True Then Exit Sub

		' Removes the Loading placeholder, and on a retry any children left by an earlier failed
		' attempt, before real children are added.
		MyBase.RemoveAllChildNodes()


		ai_ReturnVal = ExpandNode()
		' ExpandNode returns 0 on success, or the failing lookup's code when that code is above 4;
		' in that case the flag stays false.
		If ai_ReturnVal > 4 Then
			Exit Sub
		End If

		NodeExpanded = True

	End Sub

	Protected MustOverride Function ExpandNode() As Integer

	''' <summary>
	''' Forces a reload: clearing the flag lets Expand pass its early exit and call ExpandNode
	''' again.
	''' </summary>
	Public Sub Refresh()
		MyBase.RemoveAllChildNodes()
		NodeExpanded = False
		Expand()
	End Sub

	''' <summary>
	''' Shared tree, giving nodes the final-state filter, the browser window for error dialogs, and
	''' Sort.
	''' </summary>
	Protected Treeview As ConfigExplorerTreeView
End Class

''' <summary>
''' Placeholder child keyed as the parent key plus /DUMMY; it has nothing to expand, since the base
''' constructor skips adding a dummy to it.
''' </summary>
Public Class ConfigExplorerNode_Dummy
	Inherits ConfigExplorerNode

	Public Sub New(ByVal rstrKey As String, ByVal rzTreeview As ConfigExplorerTreeView)
		MyBase.New(rstrKey & "/DUMMY", "Loading...", rzTreeview)

	End Sub

	Protected Overrides Function ExpandNode() As Integer
		Return 0
	End Function
End Class

''' <summary>
''' Node for one configuration item, keyed as parent key, slash, object ID, so the same item reached
''' by two paths gets distinct keys.
''' </summary>
Public Class ConfigExplorerNode_Item
	Inherits ConfigExplorerNode

	Public ItemObjSpec As ObjectSpec

	Public Sub New(ByVal rstrParentKey As String, ByVal rzItemObjSpec As ObjectSpec, ByVal rzTreeview As ConfigExplorerTreeView)
		' With no display text given, the text is the item's object spec with its references
		' resolved from the session cache, and no link ID.
		Me.New(rstrParentKey, rzItemObjSpec, gzSession.Cache.ResolveObjectReferences(rzItemObjSpec.ToString), rzTreeview)
	End Sub
	Public Sub New(ByVal rstrParentKey As String, ByVal rzItemObjSpec As ObjectSpec, ByVal rstrTextToDisplay As String, ByVal rzTreeview As ConfigExplorerTreeView, Optional ByVal rstrLinkObjId As String = "")
		MyBase.New(rstrParentKey & "/" & rzItemObjSpec.ObjectID, rstrTextToDisplay, rzTreeview, If(rzItemObjSpec.ObjectID.IsWeltavelObjectType(WeltavelObjectType.CIVersion), "weltavel-icon-itemVersion", "weltavel-icon-item"))
		ItemObjSpec = rzItemObjSpec

		LinkId = rstrLinkObjId
	End Sub

	''' <summary>
	''' Object ID of the link through which a link node reached this item; empty for the root item
	''' and for items under version nodes.
	''' </summary>
	Public LinkId As String

	Protected Overrides Function ExpandNode() As Integer

		Dim ai_ReturnVal As Integer
		Dim as_LinkTypes As Strings = Nothing
		Dim ao_ErrorInfo As New ErrorInfo

		' Stems get a Has Versions child and versions get an Is a version of child; other object
		' types get only link-type children.
		Select Case ItemObjSpec.ObjectID.GetWeltavelObjectTypeFromObjectId()
			Case WeltavelObjectType.CIStem
				MyBase.AddChild(New ConfigExplorerNode_Versions(Key, ItemObjSpec.ObjectID, Treeview))
			Case WeltavelObjectType.CIVersion
				MyBase.AddChild(New ConfigExplorerNode_VersionOf(Key, ItemObjSpec.ObjectID, Treeview))
		End Select

		' Errors are shown whenever the code is above 0, but only codes above 4 abort; a version
		' child already added stays until the next attempt clears it.
		ai_ReturnVal = gzSession.GetCILinkTypes(ItemObjSpec.ObjectID, as_LinkTypes, ao_ErrorInfo)
		If ai_ReturnVal > 0 Then
			Form_ErrorDisplay.DisplayModal(Treeview.BrowserWindow, ao_ErrorInfo)
		End If
		If ai_ReturnVal > 4 Then Return ai_ReturnVal


		Dim ao_ValidLink As ValidLinkKey

		For Each obj As Object In as_LinkTypes
			Dim ls_LinkType As String = CStr(obj)

			ao_ValidLink = New ValidLinkKey(ls_LinkType)


			' Link types missing from the cached ValidLinks set are left out of the tree.
			If gzSession.Cache.ValidLinks.Exists(ao_ValidLink.Id) Then
				'the link is valid for the currently logged on user, so create a child node
				MyBase.AddChild(New ConfigExplorerNode_Link(Key, ItemObjSpec.ObjectID, ao_ValidLink, Treeview))
			End If

		Next

		' Children are added unordered, then the tree is asked to sort ascending.
		Treeview.Sort(SortOrder.ASC)

		Return 0
	End Function
End Class

''' <summary>
''' Node for one link type in one direction from an item. Its text comes from the cached link
''' definition, found by looking up the valid link by ID and then its link object, for the direction
''' held in the ValidLinkKey.
''' </summary>
Public Class ConfigExplorerNode_Link
	Inherits ConfigExplorerNode

	Public ItemObjId As String
	Public ValidLinkKey As ValidLinkKey

	Public Sub New(ByVal rstrParentKey As String, ByVal rstrItemObjId As String, ByVal rzValidLinkKey As ValidLinkKey, ByVal rzTreeview As ConfigExplorerTreeView)

		MyBase.New(	rstrParentKey & "/" & rzValidLinkKey.ToString, _
					gzSession.Cache.Links(gzSession.Cache.ValidLinks(rzValidLinkKey.Id).LinkObjectID).GetLinkText(rzValidLinkKey.Direction), _
					rzTreeview, _
					"weltavel-icon-link")

		ItemObjId = rstrItemObjId
		ValidLinkKey = rzValidLinkKey
	End Sub

	Protected Overrides Function ExpandNode() As Integer

		Dim ao_ErrorInfo As ErrorInfo
		Dim ai_ReturnVal As Integer
		Dim ao_CILinkDataCollection As CILinkDataCollection = Nothing

		ao_ErrorInfo = New ErrorInfo
		' Fetches this item's links for the valid link, using the tree's final-state filter as it
		' stands when the node expands.
		ai_ReturnVal = WeltavelCommonFunctions.Get_CILinksForObjectIDAndValidLink(ItemObjId, ValidLinkKey, Treeview.HideItemsInFinalState, ao_CILinkDataCollection, ao_ErrorInfo)
		If ai_ReturnVal > 0 Then
			Form_ErrorDisplay.DisplayModal(Treeview.BrowserWindow, ao_ErrorInfo)
		End If
		If ai_ReturnVal > 4 Then Return ai_ReturnVal


		Dim ao_Link As Link = gzSession.Cache.Links(gzSession.Cache.ValidLinks(ValidLinkKey.Id).LinkObjectID)

		For Each ao_LinkData As CILinkData In ao_CILinkDataCollection

			'get the name of the CI at the other end of the relationship
			Dim ao_CILink As CILink = ao_LinkData.CILink
			Dim ao_ItemObjSpec As ObjectSpec = gzSession.Cache.GetObjectSpec(ao_CILink.TargetObjectID)
			Dim ls_TextForDisplay As String = gzSession.Cache.ResolveObjectReferences(ao_ItemObjSpec.ToString)

			' Only fields from position 8 onward are appended to the text; for a link with 10
			' fields, positions 8, 9 and 10 are checked, and each must also be defined on the
			' link.
			If ao_CILink.Fields.Count > 7 Then
				For li_FieldCount As Integer = 8 To ao_CILink.Fields.Count
					Dim ao_Field As FieldData = ao_CILink.Fields(li_FieldCount)

					If ao_Link.Fields.Exists(ao_Field.FieldObjectID) Then
						Dim ao_FieldDef As FieldDef = ao_Link.Fields(ao_Field.FieldObjectID)

						' Empty values, and password fields below, add nothing to the node text.
						If ao_Field.Value = "" Then Continue For

						Dim ls_FormattedLine As String = ""

						Select Case ao_FieldDef.Type
							Case FieldDef.FieldType.Password
								Continue For

							Case FieldDef.FieldType.CIReference
								' A reference field shows the referenced object's text, resolved
								' the same way as item names.
								ls_FormattedLine = gzSession.Cache.ResolveObjectReferences(gzSession.Cache.GetWeltavelObject(ao_Field.Value).ToString)

							Case Else
								If ao_Link.DisplayItems.Exists(ao_Field.FieldObjectID) Then
									Dim ao_FormDisplayitem As FormDisplayItem = ao_Link.DisplayItems(ao_Field.FieldObjectID)
									ls_FormattedLine = ao_FormDisplayitem.GetFormattedString(ao_FieldDef.Type, ao_Field.Value, "", gzSession.Cache, 50, True)
								End If
						End Select

						' A line is appended only when it has text and a display item supplies its
						' label, giving text like Name [Label] value; a reference field with no
						' display item is dropped.
						If ls_FormattedLine <> "" AndAlso ao_Link.DisplayItems.Exists(ao_Field.FieldObjectID) Then
							ls_TextForDisplay &= " [" & ao_Link.DisplayItems(ao_Field.FieldObjectID).LabelText & "] " & ls_FormattedLine
						End If

					End If
				Next
			End If

			' Passing the link's object ID lets the item node record which link led to it.
			MyBase.AddChild(New ConfigExplorerNode_Item(Key, ao_ItemObjSpec, ls_TextForDisplay, Treeview, ao_CILink.ObjectID))

		Next

		Treeview.Sort(SortOrder.ASC)

		Return 0

	End Function
End Class

''' <summary>
''' Child of a version item that leads back to its stem item.
''' </summary>
Public Class ConfigExplorerNode_VersionOf
	Inherits ConfigExplorerNode

	Public ItemObjId As String

	Public Sub New(ByVal rstrParentKey As String, ByVal rstrItemObjId As String, ByVal rzTreeview As ConfigExplorerTreeView)
		MyBase.New(rstrParentKey & "/VERSIONOF", "Is a version of", rzTreeview)

		ItemObjId = rstrItemObjId
	End Sub

	Protected Overrides Function ExpandNode() As Integer

		Dim ai_ReturnVal As Integer
		Dim ao_ErrorInfo As New ErrorInfo
		Dim ao_StemObjectSpec As ObjectSpec = Nothing

		' The stem's spec is looked up by the version's ID; on a code above 4 no child is added.
		ai_ReturnVal = WeltavelCommonFunctions.Get_StemObjectSpec_ForVersion(ItemObjId, ao_StemObjectSpec, ao_ErrorInfo)
		If ai_ReturnVal > 0 Then
			Form_ErrorDisplay.DisplayModal(Treeview.BrowserWindow, ao_ErrorInfo)
		End If
		If ai_ReturnVal > 4 Then Return ai_ReturnVal

		MyBase.AddChild(New ConfigExplorerNode_Item(Key, ao_StemObjectSpec, Treeview))

		Return 0
	End Function
End Class

''' <summary>
''' Child of a stem item that lists its versions, filtered by the tree's final-state setting.
''' </summary>
Public Class ConfigExplorerNode_Versions
	Inherits ConfigExplorerNode

	Public ItemObjId As String

	Public Sub New(ByVal rstrParentKey As String, ByVal rstrItemObjId As String, ByVal rzTreeview As ConfigExplorerTreeView)
		MyBase.New(rstrParentKey & "/VERSIONS", "Has Versions", rzTreeview)

		ItemObjId = rstrItemObjId
	End Sub

	Protected Overrides Function ExpandNode() As Integer

		Dim ai_ReturnVal As Integer
		Dim ao_VersionsList As LiveObjects = Nothing
		Dim ao_ErrorInfo As New ErrorInfo

		'get the versions of this stem
		ai_ReturnVal = WeltavelCommonFunctions.Get_VersionsObjectSpecs_ForStem(ItemObjId, Treeview.HideItemsInFinalState, ao_VersionsList, ao_ErrorInfo)
		If ai_ReturnVal > 0 Then
			Form_ErrorDisplay.DisplayModal(Treeview.BrowserWindow, ao_ErrorInfo)
		End If
		If ai_ReturnVal > 4 Then Return ai_ReturnVal

		' The versions list is indexed from 1; an empty list leaves this node with no children.
		For li_Ver As Integer = 1 To ao_VersionsList.Count
			MyBase.AddChild(New ConfigExplorerNode_Item(Key, ao_VersionsList.GetObjectSpec(li_Ver), Treeview))
		Next

		Treeview.Sort(SortOrder.ASC)

		Return 0
	End Function
End Class

''' <summary>
''' Web tree that owns the explorer nodes, routes expand events to them, builds the per-node context
''' menu, and prunes nodes when items are deleted.
''' </summary>
Public Class ConfigExplorerTreeView
	Inherits WebTree
	Implements IUpdateHandler

	''' <summary>
	''' Raised by Explore after the new root is added and before it expands, so handlers can record
	''' the spec being explored.
	''' </summary>
	Public Event Exploring(ByRef rzCIObjSpec As ObjectSpec)

	''' <summary>
	''' Read by link and version nodes whenever they expand, so a change affects only nodes expanded
	''' afterwards.
	''' </summary>
	Public HideItemsInFinalState As Boolean

	Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, "")

		' Assigned through the ContextMenu property so the popup handler is attached.
		Me.ContextMenu = New ConfigExplorerContextMenu(Me.BrowserWindow)
	End Sub

	Public Sub Explore(ByVal rzCISpec As ObjectSpec)
		' Each Explore replaces the whole tree with a single root item node, which UpdateHandler
		' later reads as the first child of RootNode.
		MyBase.Clear()
		Dim lzNewRoot As ConfigExplorerNode = New ConfigExplorerNode_Item("", rzCISpec, Me)
		RootNode.AddChild(lzNewRoot)

		RaiseEvent Exploring(rzCISpec)

		' Expanding the root directly loads its first level without waiting for a user click.
		lzNewRoot.Expand()
		lzNewRoot.IsExpanded = True

		'When we explore a page, show it in the recent items list too
		gzSession.RecentItemsList.Add(rzCISpec.ObjectID)
	End Sub

	Private Sub ConfigExplorerTreeView_BeforeExpand(ByVal sender As Object, ByVal e As TreeNodeEventArgs) Handles MyBase.NodeBeforeExpand
		Try
			If TypeOf e.Node Is ConfigExplorerNode Then
				' Exceptions from any node's expansion are caught here and shown in a dialog
				' instead of escaping the event handler.
				CType(e.Node, ConfigExplorerNode).Expand()
			End If
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	Friend Sub RefreshNode(ByRef rzNodeToRefresh As ConfigExplorerNode)
		rzNodeToRefresh.Refresh()
	End Sub

	Public Property ContextMenu As ConfigExplorerContextMenu
		Get
			Return CType(MyBase.NodeContextMenu, ConfigExplorerContextMenu)
		End Get
		Set(value As ConfigExplorerContextMenu)
			' Assigning Nothing detaches the popup handler from the current menu; assigning a new
			' menu attaches it.
			If value Is Nothing Then
				If MyBase.NodeContextMenu IsNot Nothing Then
					RemoveHandler MyBase.NodeContextMenu.Before_Dropdown, AddressOf ContextMenuPopup
				End If
			Else
				AddHandler value.Before_Dropdown, AddressOf ContextMenuPopup
			End If
			MyBase.NodeContextMenu = value
		End Set
	End Property

	Private Sub ContextMenuPopup(sender As Object, e As BeforeDropdownEventArgs)
		' The menu is rebuilt for whichever node was right-clicked; the popup is cancelled when
		' that node is unknown or no menu item is visible.
		Dim loNode As WebTreeNode = Me.FindNode(e.SelectedId)
		If loNode Is Nothing Then
			e.Cancel = True
			Return
		End If

		Me.ContextMenu.BuildMenu(loNode)
		e.Cancel = Not Me.ContextMenu.HasVisibleItems()
	End Sub

	Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
		Dim leObjectType As WeltavelObjectType = rstrObjID.GetWeltavelObjectTypeFromObjectId
		' Object types outside the range 0 to CIVersion are ignored.
		If leObjectType < 0 OrElse leObjectType > WeltavelObjectType.CIVersion Then Exit Sub

		' Requires Explore to have run, so that the root item is the first child of RootNode.
		Dim loRootNode As ConfigExplorerNode_Item = CType(MyBase.RootNode.Nodes(0), ConfigExplorerNode_Item)

		Select Case reAction
			Case ObjectAction.Update
			' Only deletions change the tree: removing the root item clears everything, otherwise
			' every matching item node is cut out.
			Case ObjectAction.Delete
				If reAction <> ObjectAction.Delete Then Exit Sub
				If loRootNode.ItemObjSpec.ObjectID = rstrObjID Then
					'the root item is being deleted. Kill the treeview
					MyBase.Clear()
				Else
					TraverseTreeLookingForItemsToDelete(loRootNode, rstrObjID)
				End If
		End Select
	End Sub

	Private Sub TraverseTreeLookingForItemsToDelete(rNode As WebTreeNode, rstrObjID As String)

		' ToList takes a snapshot, so removing nodes during the loop does not disturb the
		' enumeration.
		For Each loNode As WebTreeNode In rNode.Nodes.ToList

			' The search goes down through every node that is not removed. When an item node matches, it is
			' removed together with everything beneath it.
			If TypeOf loNode Is ConfigExplorerNode_Item Then
				If CType(loNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID = rstrObjID Then
					loNode.RemoveFromTree()
				Else
					TraverseTreeLookingForItemsToDelete(loNode, rstrObjID)
				End If
			Else
				TraverseTreeLookingForItemsToDelete(loNode, rstrObjID)
			End If
		Next
	End Sub

	Private Sub ConfigExplorerTreeView_NodeSelected(sender As Object, e As EventArgs) Handles MyBase.NodeSelected
		Try

			' Selecting an item node previews it on the desktop; other node kinds are ignored.
			If TryCast(SelectedNode, ConfigExplorerNode_Item) Is Nothing Then Exit Sub
			Globals.GetDesktop(MyBase.BrowserWindow).PreviewItem(CType(SelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID)

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try

	End Sub

End Class

''' <summary>
''' Tab panel that hosts the explorer tree below a toolbar holding a header and the final-state
''' checkbox.
''' </summary>
Public Class TabPanel_ConfigExplorer
	Inherits DesktopTabPanel
	Implements IUpdateHandler

	Private mzCurrentObjectSpec As ObjectSpec

	Friend WithEvents ConfigExplorerTree As ConfigExplorerTreeView
	Friend WithEvents Toolbar As WebToolbar
	Friend WithEvents HeaderLabel As WebHtmlArea
	Friend WithEvents ShowFinalStateCheckbox As WebCheckBox

	Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, LayoutType.vbox, "/")

		InitializeComponent()
	End Sub

	Private Sub InitializeComponent()

		MyBase.IconCls = "weltavel-icon-exploreLinks"

		Toolbar = New WebToolbar(MyBase.BrowserWindow, LayoutType.hbox)
		Toolbar.UI = "toolbar-tabpanels"

		HeaderLabel = New WebHtmlArea(MyBase.BrowserWindow, False)
		HeaderLabel.UserClass = "weltavel-header-label"
		Toolbar.Controls.Add(HeaderLabel)

		ShowFinalStateCheckbox = New WebCheckBox(MyBase.BrowserWindow)
		ShowFinalStateCheckbox.Text = "Show items in final state"
		ShowFinalStateCheckbox.Dock = DockArea.right
		ShowFinalStateCheckbox.Margins = New Margin(5)
		Toolbar.Controls.Add(ShowFinalStateCheckbox)

		Controls.Add(Toolbar)

		ConfigExplorerTree = New ConfigExplorerTreeView(MyBase.BrowserWindow)
		ConfigExplorerTree.Width = Width.Percentage(100)
		ConfigExplorerTree.Flex = 1

		Controls.Add(ConfigExplorerTree)

		MyBase.Title = "Explore Relationships"
	End Sub

	''' <summary>
	''' Returns Nothing when loading the item gives a code above 4, so callers must check before
	''' showing the panel.
	''' </summary>
	Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As WebBrowserWindow, ByVal rObjectId As String) As TabPanel_ConfigExplorer

		Dim ai_ReturnVal As Integer
		Dim loTabPanel As New TabPanel_ConfigExplorer(rBrowserWindow)

		ai_ReturnVal = loTabPanel.Initialise(rObjectId)
		If ai_ReturnVal > 4 Then
			Return Nothing
		End If

		Return loTabPanel
	End Function

	Private Function Initialise(ByVal rObjectId As String) As Integer
		Dim ao_CI As CIObject = Nothing
		Dim ao_ErrorInfo As New ErrorInfo
		Dim ao_LiveObjects As LiveObjects = Nothing

		' Fetches the item by ID only to obtain its object spec; the overload taking a spec does
		' the rest.
		Dim ai_ReturnVal As Integer = gzSession.GetCI(rObjectId, ao_CI, ao_ErrorInfo, ge_CIDetail.basicAttributes, False, True, ao_LiveObjects)

		If ai_ReturnVal > 0 Then
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, ao_ErrorInfo)
		End If

		If ai_ReturnVal > 4 Then Return ai_ReturnVal
		Initialise(ao_CI.ToObjectSpec)

		Return 0
	End Function

	Private Sub Initialise(ByRef rzCISpec As ObjectSpec)

		' The filter is set before Explore so the first expansion already honours it; the checkbox
		' shows the opposite sense.
		ConfigExplorerTree.HideItemsInFinalState = IsHideItemsInFinalState

		ShowFinalStateCheckbox.Checked = Not IsHideItemsInFinalState

		HeaderLabel.Html = "Exploring " & GetColouredObjectSpec(rzCISpec, DisplayMode.Display)

		ConfigExplorerTree.Explore(rzCISpec)

	End Sub

	Private Sub ExploringCI(ByRef rzCIObjSpec As ObjectSpec) Handles ConfigExplorerTree.Exploring

		Try
			' Keeps the explored spec for UpdateHandler and sets the tab title and URL from it;
			' for example, an ID ABC gives /item/explore/abc.
			mzCurrentObjectSpec = rzCIObjSpec
			MyBase.TitleHtml = GetColouredObjectSpec(rzCIObjSpec, DisplayMode.Display)
			SetUrl(String.Format("/item/explore/{0}", mzCurrentObjectSpec.ObjectID.ToLower))

			MyBase.TabTooltip = MyBase.Title

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
			Exit Sub
		End Try
	End Sub

	Private Sub ShowFinalState_CheckChanged(sender As Object, e As EventArgs) Handles ShowFinalStateCheckbox.CheckChanged
		Try

			' Only the flag changes; nodes already expanded keep their children until refreshed or
			' explored again.
			ConfigExplorerTree.HideItemsInFinalState = Not ShowFinalStateCheckbox.Checked

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
			Exit Sub
		End Try
	End Sub

	Public ReadOnly Property HideItemsInFinalState As Boolean
		Get
			Return ConfigExplorerTree.HideItemsInFinalState
		End Get
	End Property

	Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
		' Deleting the explored item closes the tab; every other change is passed to the tree.
		If Not rstrObjID.StartsWith("CI") Then Exit Sub 'we are only interested in items
		If reAction = ObjectAction.Delete AndAlso rstrObjID = mzCurrentObjectSpec.ObjectID Then
			MyBase.Close()

		Else
			ConfigExplorerTree.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
		End If
	End Sub

End Class
