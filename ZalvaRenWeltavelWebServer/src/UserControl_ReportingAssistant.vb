' Lets the user pick a path through item types, item versions and valid links, then builds a SQL
' query over the reporting database views along that path. Initialise fills the top level of the
' tree and caches the object-id column names that the joins use, so it has to run before any SQL
' is generated. Child nodes start as a single Dummy placeholder, and PopulateNode fills them in on
' first expand. Generate turns the selected node's ancestry into mPathNodes, then builds one field
' checkbox set per path node and a FROM clause of chained joins. GenerateSql joins the chosen
' fields to that FROM clause, and Replace Query hands the resulting text to listeners of
' SqlReplaceRequested.
Imports System.Text
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class UserControl_ReportingAssistant
	Inherits WebPanel

	''' <summary>
	''' Carries the generated SQL text. It is raised only when Replace Query is clicked, and what
	''' happens next is up to the handler.
	''' </summary>
	Public Event SqlReplaceRequested(sender As Object, rSql As String)

	''' <summary>
	''' Column name for an item's object id. It is set in Initialise and used on one side of each
	''' type join in AddSqlForNode.
	''' </summary>
	Private mstrObjIdColName As String					' Cache as these never change and avoids repeated look-ups
	''' <summary>
	''' Column name for the object a version belongs to. It is used only in the joins between a type
	''' and its version view.
	''' </summary>
	Private mstrObjParentObjIdColName As String			' Ditto
	''' <summary>
	''' Set True each time GenerateSql writes new text.
	''' </summary>
	Private mblnSqlUncopied As Boolean
	''' <summary>
	''' Path from the top-level node down to the selected node, with index 0 as the top level. It is
	''' rebuilt on each Generate click and read by BuildFieldsets and AddSqlForNode.
	''' </summary>
	Private mPathNodes As List(Of ReportingTreeNode)	' Cache for speed in code
	''' <summary>
	''' FROM clause built once per Generate click and appended again on every field change, so
	''' ticking a field does not rebuild the joins.
	''' </summary>
	Private mFromStatement As StringBuilder

	Friend WithEvents PathTree As WebTree
	Friend WithEvents PathBreadcrumbPanel As WebContainer
	Friend WithEvents PathBreadcrumb As WebLabel
	Friend WithEvents ButtonToolbar As WebToolbar
	Friend WithEvents GenerateButton As WebButton
	Friend WithEvents ReplaceQueryButton As WebButton
	Friend WithEvents FieldSelectionPanel As WebContainer
	Friend WithEvents GeneratedSql As WebTextArea

	Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)

		' The vbox layout stacks the child controls in the order InitializeComponent adds them:
		' tree, breadcrumb, toolbar, SQL text, then field sets.
		MyBase.New(rBrowserWindow, LayoutType.vbox)

		InitializeComponent()

	End Sub

	Private Sub InitializeComponent()

		IconCls = "weltavel-icon-dbAssistant_white"
		Title = "Reporting DB Assistant"

		PathTree = New WebTree(BrowserWindow, "")
		PathTree.Flex = 1
		Controls.Add(PathTree)

		PathBreadcrumbPanel = New WebContainer(BrowserWindow, LayoutType.auto)
		PathBreadcrumbPanel.BackColour = Theme.GetThemeColor(Theme.ThemeElement.AlternateHeader)
		PathBreadcrumbPanel.Visible = False
		Controls.Add(PathBreadcrumbPanel)

		PathBreadcrumb = New WebLabel(BrowserWindow, False)
		PathBreadcrumb.Margins = New Margin(5)
		PathBreadcrumbPanel.Controls.Add(PathBreadcrumb)

		ButtonToolbar = New WebToolbar(BrowserWindow, LayoutType.VBox)
		Controls.Add(ButtonToolbar)

		GenerateButton = New WebButton(BrowserWindow, Nothing)
		GenerateButton.Dock = DockArea.Right
		GenerateButton.Margins = New Margin(5)
		GenerateButton.Text = "Generate SQL"
		GenerateButton.Enabled = False
		ButtonToolbar.Controls.Add(GenerateButton)

		ReplaceQueryButton = New WebButton(BrowserWindow, Nothing)
		ReplaceQueryButton.Dock = DockArea.Right
		ReplaceQueryButton.Margins = New Margin(5)
		ReplaceQueryButton.Text = "Replace Query"
		ReplaceQueryButton.ToolTipText = "Use this to replace your entire SQL query. Alternatively use copy and paste if you want to add to an existing query"
		ReplaceQueryButton.Enabled = False
		ButtonToolbar.Controls.Add(ReplaceQueryButton)

		GeneratedSql = New WebTextArea(BrowserWindow)
		GeneratedSql.Height = Height.Absolute(150)
		GeneratedSql.ReadOnly = True
		Controls.Add(GeneratedSql)

		FieldSelectionPanel = New WebContainer(BrowserWindow, LayoutType.VBox)
		FieldSelectionPanel.Flex = 1
		FieldSelectionPanel.Scrollable = True
		Controls.Add(FieldSelectionPanel)

	End Sub

	''' <summary>
	''' Rebuilds the tree from scratch, so it can be called again to reset the panel. It also hides
	''' the SQL and field panels until the next Generate click.
	''' </summary>
	Public Sub Initialise()

		PathTree.Clear()
		GeneratedSql.Visible = False
		FieldSelectionPanel.Visible = False

		mstrObjIdColName = gzSession.Cache.CITypes("TYP:$ROOT").CIFields("FLD:A$CIOBJID").Name
		mstrObjParentObjIdColName = gzSession.Cache.CITypes("TYP:$VER").CIVFields("FLD:A$CIVCIID").Name

		' Root and link types get no top-level node. Versionable types get two nodes, an item node
		' and a version node, and AddTypeNode gives each one a dummy child so it shows as
		' expandable.
		For Each rzCIType As ItemType In gzSession.Cache.CITypes.BuiltItemTypes
			If Not rzCIType.IsRoot AndAlso rzCIType.Category <> ItemType.CategoryType.Link Then
				AddTypeNode(rzCIType, False, Nothing)

				If rzCIType.IsVersionable Then
					AddTypeNode(rzCIType, True, Nothing)
				End If
			End If
		Next

		' Sorts the new top-level nodes in ascending order.
		PathTree.Sort(SortOrder.ASC)

	End Sub

	Private Sub PathTree_BeforeExpand(sender As Object, e As TreeNodeEventArgs) Handles PathTree.NodeBeforeExpand

		' Check if we need to add any child nodes
		'-----=========================================-----

		If HasNodeBeenExpanded(CType(e.Node, ReportingTreeNode)) Then Return

		' A node whose single child is the Dummy placeholder is treated as unpopulated. Its children are built
		' only on first expand, which keeps the tree from loading every link up front.
		PopulateNode(CType(e.Node, ReportingTreeNode))

	End Sub

	''' <summary>
	''' Discards whatever children the node has, usually just the dummy, and rebuilds them according
	''' to the node's own type. It finishes by re-sorting the tree.
	''' </summary>
	Private Sub PopulateNode(rzNode As ReportingTreeNode)

		Dim rzItemType As ItemType
		Dim rstrLink As String
		Dim rzLink As ItemType
		Dim rstrValidLinkKey As String
		Dim rzValidLinkAndDirection As ValidLinkAndDirection
		Dim rzRelevantLink As Link
		Dim rzRelevantLinkPart As ValidLinkPart
		Dim rzValidLinkTypes As KeyedCollection

		rzNode.RemoveAllChildNodes()

		' What kind of node is this?
		'-----=========================================-----

		Select Case rzNode.Type

			' A type node offers its version node, when the type is versionable, plus one node for
			' each valid link that references the type as an item.
			Case ReportingTreeNodeType.Type

				rzItemType = gzSession.Cache.CITypes.Item(rzNode.ObjectId)
				If rzItemType.IsVersionable Then
					AddTypeNode(rzItemType, True, rzNode)
				End If

				' User can click on links to instances of this type, or anything higher on the tree
				For Each rstrLink In gzSession.Cache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(New KeyList(rzItemType.ObjectID), ge_BasicObjectType.Item, gzSession.Cache, True)
					AddValidLinkNode(rstrLink, rzNode)
				Next

			' A version node offers the plain item node for the same type, plus the links that
			' reference the type as a version.
			Case ReportingTreeNodeType.TypeVersion

				rzItemType = gzSession.Cache.CITypes.Item(rzNode.ObjectId)

				' User can click on links to instances of this type, or anything higher on the tree ( but just not versions)
				AddTypeNode(rzItemType, False, rzNode)

				For Each rstrLink In gzSession.Cache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(New KeyList(rzItemType.ObjectID), ge_BasicObjectType.Version, gzSession.Cache, True)
					AddValidLinkNode(rstrLink, rzNode)
				Next

			' A link node offers type nodes for the types allowed at the end selected below.
			Case ReportingTreeNodeType.ValidLink

				rzValidLinkAndDirection = gzSession.Cache.ValidLinks.GetValidLinkFromKey(rzNode.ValidLinkKey)
				rzLink = gzSession.Cache.Links.Item(rzValidLinkAndDirection.ValidLink.LinkObjectID)

				' Always add the outbound part
				rzRelevantLinkPart = rzValidLinkAndDirection.ValidLink.Part1
				' Part1 is used unless the direction is Forward, in which case Part2 is used.
				If rzValidLinkAndDirection.Direction = ValidLink.Direction.Forward Then rzRelevantLinkPart = rzValidLinkAndDirection.ValidLink.Part2

				' Get all Relevant Valid Link Types for the Source in the ValidLink.
				rzValidLinkTypes = New KeyedCollection

				' Add all valid link types affected from ValidLink
				For Each rzValidLinkType As ValidTypeCriteria In rzRelevantLinkPart.ValidLinkTypes
					' Each descendant of an allowed type gets its own node, so a link to a general
					' type lists every specialised type it can reach.
					For Each rstrRelevantDescendent As String In gzSession.Cache.CITypes.GetDescendents(rzValidLinkType.CITypeID)
						Dim rzRelevantCIType As ItemType
						rzRelevantCIType = gzSession.Cache.CITypes.Item(rstrRelevantDescendent)

						Dim rblnIsObjectItem As Boolean
						Dim rblnIsObjectVersion As Boolean

						' CIObjType is a bit mask: value 1 or 2 gives an item node and value 4
						' gives a version node. For example, 5 adds both nodes for each descendant
						' and 4 adds only the version node.
						rblnIsObjectItem = (rzValidLinkType.CIObjType And 3) > 0
						rblnIsObjectVersion = (rzValidLinkType.CIObjType And 4) > 0

						' Do not add links for Hidden or Link types. Hiding does NOT cascade down the tree.
						If Not rzRelevantCIType.IsRoot AndAlso rzRelevantCIType.Category <> ItemType.CategoryType.Link Then
							If rblnIsObjectItem Then AddTypeNode(rzRelevantCIType, False, rzNode)
							If rblnIsObjectVersion Then AddTypeNode(rzRelevantCIType, True, rzNode)
						End If
					Next
				Next

			' Dummy and unknown nodes get no children after the clear above.
			Case ReportingTreeNodeType.Dummy

			Case Else

		End Select

		PathTree.Sort(SortOrder.ASC)

	End Sub

	''' <summary>
	''' The child makes its parent show as expandable, and HasNodeBeenExpanded uses it to mark the
	''' parent as not yet populated. Its key is the parent key plus "|DUMMY".
	''' </summary>
	Private Function AddDummyNode(rzToNode As ReportingTreeNode) As ReportingTreeNode

		Dim rzChildNode As ReportingTreeNode

		rzChildNode = New ReportingTreeNode(rzToNode.Key & "|DUMMY", "...", False, False, "", "")
		rzChildNode.Type = ReportingTreeNodeType.Dummy
		rzToNode.AddChild(rzChildNode)
		Return rzChildNode

	End Function

	''' <summary>
	''' Returns False only when the node has exactly one child and that child is a Dummy. A node
	''' left with no children after population counts as expanded, so it is not populated again.
	''' </summary>
	Private Function HasNodeBeenExpanded(rzNode As ReportingTreeNode) As Boolean

		' Most nodes will always have two children, the other will appear whether live or dummy,
		' as the tree component doesn't allow us to know whether a node is automatically expandable.

		If rzNode.Nodes.Count <> 1 Then
			Return True
		ElseIf DirectCast(rzNode.Nodes.Item(0), ReportingTreeNode).Type = ReportingTreeNodeType.Dummy Then
			Return False
		Else
			Return True
		End If

	End Function

	''' <summary>
	''' Builds the node key from the type id, adds "V" for a version, and prefixes the parent key
	''' with "|". For example, a version of type X under a parent keyed P gets the key "P|XV", so
	''' the same type can appear on many paths without a key clash.
	''' </summary>
	Private Function AddTypeNode(rzType As ItemType, rblnVersion As Boolean, rzToNode As ReportingTreeNode) As ReportingTreeNode

		Dim rzChildNode As ReportingTreeNode
		Dim rstrTypeKey As String
		Dim rstrTypeFullName As String
		Dim rstrReportingDbName As String
		Dim rstrNodeText As String

		rstrTypeKey = rzType.ObjectID
		rstrTypeFullName = rzType.Name
		rstrReportingDbName = rzType.ReportingDbViewName

		If rblnVersion Then
			rstrTypeKey = rstrTypeKey & "V"
			rstrTypeFullName = rstrTypeFullName & " [Version]"
			rstrReportingDbName = rzType.ReportingDbViewNameVersionable
		End If

		If rzToNode IsNot Nothing Then rstrTypeKey = rzToNode.Key & "|" & rstrTypeKey

		' For a non-creatable type, the node text adds the sorted names of its descendants in
		' parentheses, so the user sees which specialisations it covers.
		If rzType.IsCreatable Then
			rzChildNode = New ReportingTreeNode(rstrTypeKey, rstrTypeFullName, False, False, "", "")
		Else

			Dim rstrSpecialisations As New Strings
			Dim rstrDescendent As String
			Dim rstrNodeName As String

			For Each rstrDescendent In gzSession.Cache.CITypes.GetDescendentsExclusive(rzType.ObjectID)
				rstrSpecialisations.Add(gzSession.Cache.CITypes(rstrDescendent).Name())
			Next
			rstrSpecialisations.Sort()

			rstrNodeName = rstrTypeFullName
			If rstrSpecialisations.Count > 0 Then
				rstrNodeName = rstrNodeName & " (" & rstrSpecialisations.ToString(" ", ",") & ")"
			End If

			rzChildNode = New ReportingTreeNode(rstrTypeKey, rstrNodeName, False, False, "", "")
		End If

		If rblnVersion Then
			rzChildNode.IconCls = "weltavel-icon-itemVersion"
		Else
			rzChildNode.IconCls = "weltavel-icon-item"
		End If

		' The breadcrumb uses the plain name, without the specialisation list.
		rzChildNode.BreadcrumbText = rstrTypeFullName

		If rblnVersion Then
			rzChildNode.Type = ReportingTreeNodeType.TypeVersion
		Else
			rzChildNode.Type = ReportingTreeNodeType.Type
		End If
		rzChildNode.ObjectId = rzType.ObjectID
		' The name of the view that AddSqlForNode joins for this node; version nodes use the
		' versionable view.
		rzChildNode.ReportingDbName = rstrReportingDbName

		If rzToNode Is Nothing Then
			PathTree.RootNode.AddChild(rzChildNode)
		Else
			rzToNode.AddChild(rzChildNode)
		End If

		AddDummyNode(rzChildNode)

		Return rzChildNode

	End Function

	''' <summary>
	''' Labels the node with the link's forward text, or its backward text when the direction is
	''' Backward. The link's own view becomes the junction table in the join.
	''' </summary>
	Private Function AddValidLinkNode(rstrValidLinkKey As String, rzToNode As ReportingTreeNode) As ReportingTreeNode

		Dim rzChildNode As ReportingTreeNode
		Dim rzValidLinkAndDirection As ValidLinkAndDirection
		Dim rzRelevantLink As Link
		Dim rstrNodeText As String

		rzValidLinkAndDirection = gzSession.Cache.ValidLinks.GetValidLinkFromKey(rstrValidLinkKey)
		rzRelevantLink = gzSession.Cache.Links.Item(rzValidLinkAndDirection.ValidLink.LinkObjectID)
		rstrNodeText = rzRelevantLink.ForwardText
		If rzValidLinkAndDirection.Direction = ValidLink.Direction.Backward Then rstrNodeText = rzRelevantLink.BackwardText

		' The key keeps the full valid link key, whose last character AddSqlForNode later reads to
		' choose the join columns.
		rzChildNode = New ReportingTreeNode(rzToNode.Key & "|" & rstrValidLinkKey, rstrNodeText, False, False, "", "")
		rzChildNode.Type = ReportingTreeNodeType.ValidLink
		rzChildNode.IconCls = "weltavel-icon-link"
		rzChildNode.ObjectId = rzValidLinkAndDirection.ValidLink.ObjectID
		rzChildNode.ValidLinkKey = rstrValidLinkKey
		rzChildNode.ReportingDbName = rzValidLinkAndDirection.ValidLink.ReportingDbViewName
		rzChildNode.BreadcrumbText = rstrNodeText

		rzToNode.AddChild(rzChildNode)

		AddDummyNode(rzChildNode)

		Return rzChildNode

	End Function

	''' <summary>
	''' A selection enables Generate, and any failure is shown in a modal error form instead of
	''' escaping the handler.
	''' </summary>
	Private Sub PathTree_NodeSelected(sender As Object, e As EventArgs) Handles PathTree.NodeSelected
		Try
			BuildBreadcrumbs(PathTree.SelectedNode)
			GenerateButton.Enabled = True
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' Walks from the node up to the root, inserting each text at the front so the list reads
	''' top-down. For example, type A, then link L, then type B gives "A &gt; L &gt; B".
	''' </summary>
	Private Sub BuildBreadcrumbs(rToNode As WebTreeNode)
		Dim mstrBreadcrumbHTML As New Strings
		Dim mzCurNode As WebTreeNode = rToNode
		While mzCurNode IsNot PathTree.RootNode
			mstrBreadcrumbHTML.Insert(0, CType(mzCurNode, ReportingTreeNode).BreadcrumbText)
			mzCurNode = mzCurNode.Parent
		End While

		PathBreadcrumb.Html = String.Format("<label Class='x-label-el' style='width:auto;'><span class='x-label-text-el' style='font-size:115%; color:white;'>{0}</span></label>", mstrBreadcrumbHTML.ToString(" > "))
		PathBreadcrumbPanel.Visible = True
	End Sub

	''' <summary>
	''' The order of these calls matters. BuildPathNodes must run first because the next two read
	''' mPathNodes, and GenerateSql appends the FROM clause, so it must come after
	''' BuildSqlFromStatement. Generate stays disabled until another node is selected.
	''' </summary>
	Private Sub GenerateButton_Click(sender As Object, e As EventArgs) Handles GenerateButton.Clicked
		Try
			BuildPathNodes()
			BuildFieldsets()
			BuildSqlFromStatement()
			GenerateSql()
			GeneratedSql.Visible = True
			FieldSelectionPanel.Visible = True
			ReplaceQueryButton.Enabled = True
			GenerateButton.Enabled = False
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' Called on every Generate click and on every field change. If no field is ticked, the text is
	''' just SELECT followed by the FROM clause.
	''' </summary>
	Private Sub GenerateSql()

		Dim currentSQL As New StringBuilder
		Dim currentFieldSet As FieldCheckBoxSet
		Dim fieldsSelected As New Strings

		currentSQL.Append("SELECT")
		currentSQL.Append(vbCrLf)

		' This assumes every control in the panel is a field set, which holds because
		' BuildFieldsets clears the panel and AddFieldset is the only place that adds to it.
		For Each currentFieldSet In FieldSelectionPanel.Controls
			If currentFieldSet.SelectedFieldList.Length = 0 Then	' Ignore field sets as the user has not selected any fields when the fieldtype is query-only
				Continue For
			Else
				fieldsSelected.Add(currentFieldSet.SelectedFieldList)
			End If
		Next

		' Puts each set's field list on its own line, separated by a comma.
		currentSQL.Append(fieldsSelected.ToString(String.Format(",{0}", vbCrLf)))

		currentSQL.Append(vbCrLf)
		currentSQL.Append(mFromStatement)

		GeneratedSql.Text = currentSQL.ToString()

		mblnSqlUncopied = True

	End Sub

	''' <summary>
	''' The walk starts at SelectedNode, so a node must be selected first; Generate is enabled only
	''' after a selection. Inserting at index 0 puts the top-level node first.
	''' </summary>
	Private Sub BuildPathNodes()

		mPathNodes = New List(Of ReportingTreeNode)

		Dim currentNode As WebTreeNode
		currentNode = PathTree.SelectedNode
		While Not currentNode Is PathTree.RootNode
			mPathNodes.Insert(0, DirectCast(currentNode, ReportingTreeNode))
			currentNode = currentNode.Parent
		End While
	End Sub

	''' <summary>
	''' Adds one field set per path node, in path order, after removing the previous sets. Dummy
	''' nodes get no set.
	''' </summary>
	Private Sub BuildFieldsets()
		If mPathNodes Is Nothing Then Exit Sub
		FieldSelectionPanel.Controls.Clear(True)
		For Each rzNode As ReportingTreeNode In mPathNodes
			Select Case rzNode.Type
				Case ReportingTreeNodeType.Type
					AddFieldsForItemType(rzNode.ObjectId, False)
				Case ReportingTreeNodeType.TypeVersion
					AddFieldsForItemType(rzNode.ObjectId, True)
				Case ReportingTreeNodeType.ValidLink
					AddFieldsForValidLink(New ValidLinkKey(rzNode.ValidLinkKey))
			End Select
		Next
	End Sub

	Private Function AddFieldset() As FieldCheckBoxSet
		Dim currentSet As New FieldCheckBoxSet(BrowserWindow)
		currentSet.UI = "panel-orange"
		currentSet.Border = True
		currentSet.Margins = New Margin(3, 0)

		' Any change of ticked fields regenerates the SQL text against the stored FROM clause.
		AddHandler currentSet.FieldSelectionChanged, AddressOf FieldSetChanged

		FieldSelectionPanel.Controls.Add(currentSet)

		Return currentSet
	End Function

	Private Sub AddFieldsForItemType(rItemTypeId As String, rForVersion As Boolean)
		Dim rzItemType As ItemType = gzSession.Cache.CITypes(rItemTypeId)
		AddFieldset().Initialize(rzItemType, rForVersion)
	End Sub

	Private Sub AddFieldsForValidLink(rValidLinkKey As ValidLinkKey)
		AddFieldset().Initialize(rValidLinkKey)
	End Sub

	Private Sub FieldSetChanged(sender As Object, e As EventArgs)
		GenerateSql()
	End Sub

	''' <summary>
	''' Starts the clause with "FROM " and lets AddSqlForNode recurse from the top-level node down.
	''' </summary>
	Private Sub BuildSqlFromStatement()
		If mPathNodes Is Nothing Then Exit Sub
		mFromStatement = New StringBuilder("FROM ")
		Dim rzRootNodeIx As Integer = 0
		AddSqlForNode(rzRootNodeIx)
	End Sub

	''' <summary>
	''' Appends this node's part of the FROM clause, then recurses to the next path index. The first
	''' node adds only its view name, and each later node adds an INNER JOIN to the node before it.
	''' </summary>
	Private Sub AddSqlForNode(rNodeIx As Integer)

		Dim rzNode As ReportingTreeNode = mPathNodes(rNodeIx)
		Select Case rzNode.Type

			Case ReportingTreeNodeType.Type, ReportingTreeNodeType.TypeVersion

				' If the node above us in the tree is a valid link then the join is determined by that link
				If TypeOf rzNode.Parent Is ReportingTreeNode AndAlso DirectCast(rzNode.Parent, ReportingTreeNode).Type = ReportingTreeNodeType.ValidLink Then
					Dim rzValidLinkNode As ReportingTreeNode = DirectCast(rzNode.Parent, ReportingTreeNode)
					' The last character of the parent link's key picks the link-view column that
					' points at this type. For example, a key ending "F" gives " INNER JOIN
					' TypeView ON LinkView.ChildId=TypeView.<object id column>". Any other
					' character leaves the column out.
					Dim rstrLinkType As String = rzValidLinkNode.ValidLinkKey(rzValidLinkNode.ValidLinkKey.Length - 1)
					mFromStatement.Append(" INNER JOIN ")
					mFromStatement.Append(rzNode.ReportingDbName)
					mFromStatement.Append(" ON ")
					mFromStatement.Append(rzValidLinkNode.ReportingDbName)
					mFromStatement.Append(".")
					Select Case rstrLinkType
						Case "F"	' Forwards
							mFromStatement.Append("ChildId")
						Case "R"	' Reversed
							mFromStatement.Append("ParentId")
						Case "N"	' Non-directional (circular)
							mFromStatement.Append("TargetId")
					End Select
					mFromStatement.Append("=")
					mFromStatement.Append(rzNode.ReportingDbName)
					mFromStatement.Append(".")
					mFromStatement.Append(mstrObjIdColName)
					mFromStatement.Append(vbCrLf)

					' Follow the junction, populating it if needed
					If Not HasNodeBeenExpanded(rzNode) Then
						PopulateNode(rzNode)
					End If

					' If the node above us in the tree is the node that we are immediately expanding then join is already with its parent
					' through the object parent column
				ElseIf TypeOf rzNode.Parent Is ReportingTreeNode AndAlso
				 DirectCast(rzNode.Parent, ReportingTreeNode).ObjectId = rzNode.ObjectId Then
					' A type reached from its own version node joins on the version view's
					' parent-object column equal to the type view's object id.
					If rzNode.Type = ReportingTreeNodeType.Type Then
						Dim rzTypeNode As ReportingTreeNode
						rzTypeNode = DirectCast(rzNode.Parent, ReportingTreeNode)
						mFromStatement.Append(" INNER JOIN ")
						mFromStatement.Append(rzNode.ReportingDbName)
						mFromStatement.Append(" ON ")
						mFromStatement.Append(rzTypeNode.ReportingDbName)
						mFromStatement.Append(".")
						mFromStatement.Append(mstrObjParentObjIdColName)
						mFromStatement.Append("=")
						mFromStatement.Append(rzNode.ReportingDbName)
						mFromStatement.Append(".")
						mFromStatement.Append(mstrObjIdColName)
						mFromStatement.Append(vbCrLf)
					Else
						' If we are a version then the join is through the objectid column
						Dim rzVersionNode As ReportingTreeNode
						rzVersionNode = DirectCast(rzNode.Parent, ReportingTreeNode)
						mFromStatement.Append(" INNER JOIN ")
						mFromStatement.Append(rzNode.ReportingDbName)
						mFromStatement.Append(" ON ")
						mFromStatement.Append(rzVersionNode.ReportingDbName)
						mFromStatement.Append(".")
						mFromStatement.Append(mstrObjIdColName)
						mFromStatement.Append("=")
						mFromStatement.Append(rzNode.ReportingDbName)
						mFromStatement.Append(".")
						mFromStatement.Append(mstrObjParentObjIdColName)
						mFromStatement.Append(vbCrLf)
					End If

					' This must be the root-level type
				Else
					mFromStatement.Append(rzNode.ReportingDbName)
					mFromStatement.Append(vbCrLf)

				End If

			' A link node joins its parent type's object id to the link view's ParentId for "F",
			' ChildId for "R" or SourceId for "N". These are the opposite ends from the columns
			' used when a type is joined below a link.
			Case ReportingTreeNodeType.ValidLink
				Dim rzTypeNode As ReportingTreeNode
				rzTypeNode = DirectCast(rzNode.Parent, ReportingTreeNode)

				Dim rstrLinkType As String
				rstrLinkType = rzNode.ValidLinkKey(rzNode.ValidLinkKey.Length - 1)

				mFromStatement.Append(" INNER JOIN ")
				mFromStatement.Append(rzNode.ReportingDbName)
				mFromStatement.Append(" ON ")
				mFromStatement.Append(rzTypeNode.ReportingDbName)
				mFromStatement.Append(".")
				mFromStatement.Append(mstrObjIdColName)
				mFromStatement.Append("=")
				mFromStatement.Append(rzNode.ReportingDbName)
				mFromStatement.Append(".")
				Select Case rstrLinkType
					Case "F"	' Forwards
						mFromStatement.Append("ParentId")
					Case "R"	' Reversed
						mFromStatement.Append("ChildId")
					Case "N"	' Non-directional (circular)
						mFromStatement.Append("SourceId")
				End Select
				mFromStatement.Append(vbCrLf)

		End Select

		' The recursion goes one level deeper per path node and stops after the last index.
		Dim rNextNodeIx As Integer
		rNextNodeIx = rNodeIx + 1
		If Not rNextNodeIx < mPathNodes.Count Then Exit Sub
		AddSqlForNode(rNextNodeIx)

	End Sub

	''' <summary>
	''' Sends the current SQL text as shown, even if the user has since changed field selections
	''' that were already applied to it.
	''' </summary>
	Private Sub ReplaceQueryButton_Clicked(sender As Object, e As EventArgs) Handles ReplaceQueryButton.Clicked
		Try
			RaiseEvent SqlReplaceRequested(Me, GeneratedSql.Text)
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

End Class
