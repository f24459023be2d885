''' <summary>
''' A tree view (client type FilterTree) under an invisible RootNode. The server keeps the nodes,
''' which node is selected and which are open; node changes are sent as calls (see WebTreeNode),
''' the tree's own as orderChildren [parentId, [ids]], filter [text, ids]. Children
''' can be loaded when a node is first opened (NodeBeforeExpand).
''' </summary>
Public Class WebTree : Inherits WebControl

    Private ReadOnly mRootNode As WebTreeNode
    Private ReadOnly mNodesById As New Dictionary(Of String, WebTreeNode)
    Private mLastNodeId As Integer
    Private mSelectedNode As WebTreeNode
    Private mNodeContextMenu As WebContextMenu
    Private mFilterControl As WebTreeFilter
    Private mFilterText As String = ""

    ''' <summary>
    ''' The user selected a node (SelectedNode).
    ''' </summary>
    Public Event NodeSelected(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The user is opening e.Node; handlers may replace its children (lazy loading).
    ''' </summary>
    Public Event NodeBeforeExpand(sender As Object, e As TreeNodeEventArgs)

    ''' <summary>
    ''' Creates an empty tree; rRootText is the text of the invisible root.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, rRootText As String)
        MyBase.New(rBrowserWindow, "FilterTree")
        mRootNode = New WebTreeNode("", rRootText, False, True, "", "")
        mRootNode.AttachAsRoot(Me)
    End Sub

    ''' <summary>
    ''' The invisible root; its children are the top-level nodes.
    ''' </summary>
    Public ReadOnly Property RootNode As WebTreeNode
        Get
            Return mRootNode
        End Get
    End Property

    ''' <summary>
    ''' The node the user selected; Nothing when none (or it was removed).
    ''' </summary>
    Public ReadOnly Property SelectedNode As WebTreeNode
        Get
            Return mSelectedNode
        End Get
    End Property

    ''' <summary>
    ''' The menu opened by right-clicking a node; its Before_Dropdown gets the node's Key as
    ''' SelectedId.
    ''' </summary>
    Public Property NodeContextMenu As WebContextMenu
        Get
            Return mNodeContextMenu
        End Get
        Set(value As WebContextMenu)
            mNodeContextMenu = value
            SetProperty("nodeContextMenu", value)
        End Set
    End Property

    ''' <summary>
    ''' The filter box whose text limits the nodes shown.
    ''' </summary>
    Public Property FilterControl As WebTreeFilter
        Get
            Return mFilterControl
        End Get
        Set(value As WebTreeFilter)
            If mFilterControl IsNot Nothing AndAlso mFilterControl.Tree Is Me Then mFilterControl.Tree = Nothing
            mFilterControl = value
            If value IsNot Nothing Then value.Tree = Me
            SetProperty("filterControl", value)
        End Set
    End Property

    ''' <summary>
    ''' Sorts every level of the tree by node text (ignoring case and HTML).
    ''' </summary>
    Public Sub Sort(rOrder As SortOrder)
        mRootNode.SortChildren(rOrder)
    End Sub

    ''' <summary>
    ''' Removes every node.
    ''' </summary>
    Public Sub Clear()
        mRootNode.RemoveAllChildNodes()
        mSelectedNode = Nothing
    End Sub

    ''' <summary>
    ''' The first node (depth first) whose Key is rKey; Nothing when there is none.
    ''' </summary>
    Public Function FindNode(rKey As String) As WebTreeNode
        Return FindNode(mRootNode, rKey)
    End Function

    Private Shared Function FindNode(rParent As WebTreeNode, rKey As String) As WebTreeNode
        For Each lzNode As WebTreeNode In rParent.Nodes
            If lzNode.Key = rKey Then Return lzNode
            Dim lzFound As WebTreeNode = FindNode(lzNode, rKey)
            If lzFound IsNot Nothing Then Return lzFound
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives rNode, just put into the tree, its browser id ("n" and a counter).
    ''' </summary>
    Friend Function RegisterNode(rNode As WebTreeNode) As String
        mLastNodeId += 1
        Dim strId As String = "n" & mLastNodeId
        mNodesById(strId) = rNode
        Return strId
    End Function

    ''' <summary>
    ''' rNode left the tree; it is no longer the selected node.
    ''' </summary>
    Friend Sub UnregisterNode(rNode As WebTreeNode)
        mNodesById.Remove(rNode.ClientId)
        If mSelectedNode Is rNode Then mSelectedNode = Nothing
    End Sub

    ''' <summary>
    ''' Shows only the nodes whose text contains rText (ignoring case) and their ancestors:
    ''' filter [rText, [ids]]; "" shows all again: filter ["", null].
    ''' </summary>
    Friend Sub ApplyFilter(rText As String)
        mFilterText = If(rText, "").Trim
        If mFilterText = "" Then
            CallMethod("filter", "", Nothing)
            Return
        End If
        Dim lIds As New List(Of String)
        AddFilterMatches(mRootNode, lIds)
        CallMethod("filter", mFilterText, lIds)
    End Sub

    ''' <summary>
    ''' Adds to rIds the ids of rParent's descendants that match the filter or have a matching
    ''' descendant; True when any did.
    ''' </summary>
    Private Function AddFilterMatches(rParent As WebTreeNode, rIds As List(Of String)) As Boolean
        Dim blnAny As Boolean = False
        For Each lzNode As WebTreeNode In rParent.Nodes
            Dim intAt As Integer = rIds.Count
            Dim blnBelow As Boolean = AddFilterMatches(lzNode, rIds)
            If blnBelow OrElse lzNode.PlainText.IndexOf(mFilterText, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                rIds.Insert(intAt, lzNode.ClientId)
                blnAny = True
            End If
        Next
        Return blnAny
    End Function

    ''' <summary>
    ''' Reads Selection_Changed (evtData: JSON array of the selected nodes' ids) and raises
    ''' NodeSelected; Expand (evtData: the node id) raises NodeBeforeExpand for that node and
    ''' replies expandNode [id] after the handlers' changes; Collapse (evtData: the node id)
    ''' records the closed node.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Selection_Changed
                mSelectedNode = Nothing
                Dim lIds As List(Of Object) = TryCast(Json.Decode(rData), List(Of Object))
                If lIds IsNot Nothing AndAlso lIds.Count > 0 AndAlso lIds(0) IsNot Nothing Then
                    mNodesById.TryGetValue(lIds(0).ToString, mSelectedNode)
                End If
                RaiseEvent NodeSelected(Me, EventArgs.Empty)
            Case EventType.Expand
                Dim lzNode As WebTreeNode = Nothing
                If rData Is Nothing OrElse Not mNodesById.TryGetValue(rData, lzNode) Then Return
                RaiseEvent NodeBeforeExpand(Me, New TreeNodeEventArgs(lzNode))
                If lzNode.GetWebTree Is Me Then lzNode.IsExpanded = True
            Case EventType.Collapse
                Dim lzNode As WebTreeNode = Nothing
                If rData IsNot Nothing AndAlso mNodesById.TryGetValue(rData, lzNode) Then lzNode.SetExpandedState(False)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
