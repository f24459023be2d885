Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' A node of a WebTree, identified by its Key. A node not in a tree may be built up with
''' children; once it is in a tree, each change is sent to the browser through the tree
''' (addNode, removeNode, removeChildren, updateNode, expandNode, collapseNode, orderChildren),
''' the node addressed by an id the tree gives it. A value sent to the browser as {id, key, text,
''' leaf, expanded, iconCls, maskMessage, children}.
''' </summary>
Public Class WebTreeNode : Implements IClientValue

    Private ReadOnly mKey As String
    Private mText As String
    Private ReadOnly mIsLeaf As Boolean
    Private mIsExpanded As Boolean
    Private mMaskMessage As String
    Private mIconCls As String
    Private mParent As WebTreeNode
    Private ReadOnly mNodes As New List(Of WebTreeNode)
    Private mTree As WebTree
    Private mClientId As String = ""

    ''' <summary>
    ''' Creates a node.
    ''' </summary>
    ''' <param name="rKey">Key (FindNode, context-menu SelectedId).</param>
    ''' <param name="rText">Text shown (may be HTML).</param>
    ''' <param name="rIsLeaf">True: the node never has children (no expander).</param>
    ''' <param name="rIsExpanded">True shows the children open.</param>
    ''' <param name="rMaskMessage">Busy-mask text the browser shows while the node loads children; "" = none.</param>
    ''' <param name="rIconCls">CSS class(es) of the icon.</param>
    Public Sub New(rKey As String, rText As String, rIsLeaf As Boolean, rIsExpanded As Boolean, rMaskMessage As String, rIconCls As String)
        mKey = If(rKey, "")
        mText = If(rText, "")
        mIsLeaf = rIsLeaf
        mIsExpanded = rIsExpanded
        mMaskMessage = If(rMaskMessage, "")
        mIconCls = If(rIconCls, "")
    End Sub

    ''' <summary>
    ''' The node's key.
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return mKey
        End Get
    End Property

    ''' <summary>
    ''' Text shown.
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            mText = If(value, "")
            SendUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Free caller data.
    ''' </summary>
    Public Property Tag As Object

    ''' <summary>
    ''' CSS class(es) of the icon.
    ''' </summary>
    Public Property IconCls As String
        Get
            Return mIconCls
        End Get
        Set(value As String)
            mIconCls = If(value, "")
            SendUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Busy-mask text the browser shows while the node loads its children; "" = none.
    ''' </summary>
    Public Property MaskMessage As String
        Get
            Return mMaskMessage
        End Get
        Set(value As String)
            mMaskMessage = If(value, "")
            SendUpdate()
        End Set
    End Property

    ''' <summary>
    ''' Whether the children show open; setting it opens or closes the node in the browser.
    ''' </summary>
    Public Property IsExpanded As Boolean
        Get
            Return mIsExpanded
        End Get
        Set(value As Boolean)
            mIsExpanded = value
            If IsShown Then mTree.CallMethod(If(value, "expandNode", "collapseNode"), mClientId)
        End Set
    End Property

    ''' <summary>
    ''' The parent node (the tree's RootNode for top-level nodes); Nothing for a root or a node
    ''' not added anywhere.
    ''' </summary>
    Public ReadOnly Property Parent As WebTreeNode
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' The child nodes in order (use ToList to change the tree while looping).
    ''' </summary>
    Public ReadOnly Property Nodes As List(Of WebTreeNode)
        Get
            Return mNodes
        End Get
    End Property

    ''' <summary>
    ''' Appends rNode (with its children) as the last child, taking it from its old parent first.
    ''' </summary>
    Public Sub AddChild(rNode As WebTreeNode)
        If rNode.mParent IsNot Nothing Then rNode.mParent.RemoveChild(rNode)
        mNodes.Add(rNode)
        rNode.mParent = Me
        If mTree IsNot Nothing Then
            rNode.Attach(mTree)
            mTree.CallMethod("addNode", mClientId, rNode, mNodes.Count - 1)
        End If
    End Sub

    ''' <summary>
    ''' Removes all children (and their subtrees).
    ''' </summary>
    Public Sub RemoveAllChildNodes()
        If mNodes.Count = 0 Then Return
        For Each lzNode As WebTreeNode In mNodes
            lzNode.Detach()
            lzNode.mParent = Nothing
        Next
        mNodes.Clear()
        If mTree IsNot Nothing Then mTree.CallMethod("removeChildren", mClientId)
    End Sub

    ''' <summary>
    ''' Removes this node (and its subtree) from its parent.
    ''' </summary>
    Public Sub RemoveFromTree()
        If mParent IsNot Nothing Then mParent.RemoveChild(Me)
    End Sub

    ''' <summary>
    ''' Opens the node (IsExpanded = True).
    ''' </summary>
    Public Sub Expand()
        IsExpanded = True
    End Sub

    ''' <summary>
    ''' Closes the node (IsExpanded = False).
    ''' </summary>
    Public Sub Collapse()
        IsExpanded = False
    End Sub

    ''' <summary>
    ''' The tree the node is in; Nothing while it is in none.
    ''' </summary>
    Public Function GetWebTree() As WebTree
        Return mTree
    End Function

    ''' <summary>
    ''' The id the browser knows the node by ("" for a root or a node not in a tree).
    ''' </summary>
    Friend ReadOnly Property ClientId As String
        Get
            Return mClientId
        End Get
    End Property

    ''' <summary>
    ''' True when the node is a shown node of a tree (not the invisible root).
    ''' </summary>
    Private ReadOnly Property IsShown As Boolean
        Get
            Return mTree IsNot Nothing AndAlso mClientId <> ""
        End Get
    End Property

    ''' <summary>
    ''' The text without HTML tags or entities, as filters and sorting read it.
    ''' </summary>
    Friend ReadOnly Property PlainText As String
        Get
            Return WebUtility.HtmlDecode(Regex.Replace(mText, "<[^>]*>", "")).Trim
        End Get
    End Property

    ''' <summary>
    ''' Makes this node the (invisible) root of rTree.
    ''' </summary>
    Friend Sub AttachAsRoot(rTree As WebTree)
        mTree = rTree
        mClientId = ""
    End Sub

    ''' <summary>
    ''' Records the state the browser already shows after the user opened or closed the node.
    ''' </summary>
    Friend Sub SetExpandedState(rExpanded As Boolean)
        mIsExpanded = rExpanded
    End Sub

    ''' <summary>
    ''' Sorts the children and, recursively, theirs by plain text ignoring case; a shown parent
    ''' whose order changed sends orderChildren [parentId, [childIds]].
    ''' </summary>
    Friend Sub SortChildren(rOrder As SortOrder)
        If mNodes.Count > 1 Then
            Dim lSorted As List(Of WebTreeNode)
            If rOrder = SortOrder.DESC Then
                lSorted = mNodes.OrderByDescending(Function(n) n.PlainText, StringComparer.CurrentCultureIgnoreCase).ToList
            Else
                lSorted = mNodes.OrderBy(Function(n) n.PlainText, StringComparer.CurrentCultureIgnoreCase).ToList
            End If
            If Not lSorted.SequenceEqual(mNodes) Then
                mNodes.Clear()
                mNodes.AddRange(lSorted)
                If mTree IsNot Nothing Then mTree.CallMethod("orderChildren", mClientId, mNodes.Select(Function(n) n.mClientId).ToList)
            End If
        End If
        For Each lzNode As WebTreeNode In mNodes
            lzNode.SortChildren(rOrder)
        Next
    End Sub

    ''' <summary>
    ''' Takes child rNode (and its subtree) out of this node.
    ''' </summary>
    Private Sub RemoveChild(rNode As WebTreeNode)
        If Not mNodes.Remove(rNode) Then Return
        If mTree IsNot Nothing Then mTree.CallMethod("removeNode", rNode.mClientId)
        rNode.Detach()
        rNode.mParent = Nothing
    End Sub

    ''' <summary>
    ''' Puts this node and its subtree into rTree, each node getting a browser id.
    ''' </summary>
    Private Sub Attach(rTree As WebTree)
        mTree = rTree
        mClientId = rTree.RegisterNode(Me)
        For Each lzNode As WebTreeNode In mNodes
            lzNode.Attach(rTree)
        Next
    End Sub

    ''' <summary>
    ''' Takes this node and its subtree out of their tree.
    ''' </summary>
    Private Sub Detach()
        For Each lzNode As WebTreeNode In mNodes
            lzNode.Detach()
        Next
        If mTree IsNot Nothing Then mTree.UnregisterNode(Me)
        mTree = Nothing
        mClientId = ""
    End Sub

    ''' <summary>
    ''' Sends the node's text, icon and mask to the browser when it shows the node.
    ''' </summary>
    Private Sub SendUpdate()
        If IsShown Then
            mTree.CallMethod("updateNode", mClientId, New Dictionary(Of String, Object) From {
                {"text", mText}, {"iconCls", mIconCls}, {"maskMessage", mMaskMessage}})
        End If
    End Sub

    ''' <summary>
    ''' {id, key, text, leaf, expanded, iconCls, maskMessage, children}.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return New Dictionary(Of String, Object) From {
            {"id", mClientId}, {"key", mKey}, {"text", mText}, {"leaf", mIsLeaf},
            {"expanded", mIsExpanded}, {"iconCls", mIconCls}, {"maskMessage", mMaskMessage},
            {"children", mNodes}}
    End Function

End Class
