''' <summary>
''' A diagram of boxes joined by arrows (client type DrawingSurface), such as a version
''' pedigree. Draw lays the nodes out on a grid (NetworkGrid) and sends draw [{boxWidth,
''' boxHeight, boxRadius, width, height, nodes: [node + {x, y, selected}], edges: [{from, to,
''' colour, width}]}]; the server keeps the nodes and the selection.
''' </summary>
Public Class NetworkDiagram : Inherits WebControl

    Private Const BoxWidth As Integer = 180
    Private Const LineHeight As Integer = 16
    Private Const BoxPadding As Integer = 12
    Private Const ColumnGap As Integer = 60
    Private Const RowGap As Integer = 30
    Private Const DiagramMargin As Integer = 20

    Private mNodes As New Dictionary(Of String, NetworkNode)
    Private ReadOnly mSelectedIds As New List(Of String)
    Private mMultiSelect As Boolean
    Private mBoxRadius As Integer
    Private mContextMenu As WebContextMenu

    ''' <summary>
    ''' The user double-clicked rNode.
    ''' </summary>
    Public Event NodeDoubleClicked(rNode As NetworkNode)
    ''' <summary>
    ''' The user changed the selection (SelectedNodes).
    ''' </summary>
    Public Event SelectionChanged()

    ''' <summary>
    ''' Creates an empty diagram.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "DrawingSurface")
    End Sub

    ''' <summary>
    ''' True lets the user select several nodes (Ctrl+click).
    ''' </summary>
    Public Property MultiSelect As Boolean
        Get
            Return mMultiSelect
        End Get
        Set(value As Boolean)
            mMultiSelect = value
            SetProperty("multiSelect", value)
        End Set
    End Property

    ''' <summary>
    ''' Corner radius of the boxes in pixels (takes effect at the next Draw).
    ''' </summary>
    Public Property BoxRadius As Integer
        Get
            Return mBoxRadius
        End Get
        Set(value As Integer)
            mBoxRadius = value
        End Set
    End Property

    ''' <summary>
    ''' The menu opened by right-clicking a node; its Before_Dropdown gets the node's ID.
    ''' </summary>
    Public Property ContextMenu As WebContextMenu
        Get
            Return mContextMenu
        End Get
        Set(value As WebContextMenu)
            mContextMenu = value
            SetProperty("contextMenu", value)
        End Set
    End Property

    ''' <summary>
    ''' The selected nodes in the order selected (a new list).
    ''' </summary>
    Public ReadOnly Property SelectedNodes As List(Of NetworkNode)
        Get
            Return mSelectedIds.Where(Function(id) mNodes.ContainsKey(id)).Select(Function(id) mNodes(id)).ToList
        End Get
    End Property

    ''' <summary>
    ''' Shows rNodes (keyed by ID), the edges given by their Predecessors; selected nodes that
    ''' are drawn again stay selected.
    ''' </summary>
    ''' <exception cref="NetworkGrid.CircularReferenceException">The edges form a cycle; the diagram is unchanged.</exception>
    Public Sub Draw(rNodes As Dictionary(Of String, NetworkNode))
        Dim lzGrid As New NetworkGrid(rNodes)
        mNodes = New Dictionary(Of String, NetworkNode)(rNodes)
        mSelectedIds.RemoveAll(Function(id) Not mNodes.ContainsKey(id))

        Dim intLines As Integer = 1
        For Each lzNode As NetworkNode In mNodes.Values
            intLines = Math.Max(intLines, lzNode.Text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf).Length)
        Next
        Dim intBoxHeight As Integer = intLines * LineHeight + BoxPadding

        Dim lNodes As New List(Of Object)
        Dim lEdges As New List(Of Object)
        For Each lzNode As NetworkNode In mNodes.Values
            Dim lValue As Dictionary(Of String, Object) = DirectCast(lzNode.ToClientValue, Dictionary(Of String, Object))
            lValue("x") = DiagramMargin + lzGrid.Column(lzNode.ID) * (BoxWidth + ColumnGap)
            lValue("y") = DiagramMargin + lzGrid.Row(lzNode.ID) * (intBoxHeight + RowGap)
            lValue("selected") = mSelectedIds.Contains(lzNode.ID)
            lNodes.Add(lValue)
            For Each lzPredecessor As NetworkNodePredecessor In lzNode.Predecessors
                If lzPredecessor.Id IsNot Nothing AndAlso mNodes.ContainsKey(lzPredecessor.Id) Then
                    lEdges.Add(New Dictionary(Of String, Object) From {
                        {"from", lzPredecessor.Id}, {"to", lzNode.ID}, {"colour", lzPredecessor.Colour}, {"width", lzPredecessor.LineWidth}})
                End If
            Next
        Next

        CallMethod("draw", New Dictionary(Of String, Object) From {
            {"boxWidth", BoxWidth}, {"boxHeight", intBoxHeight}, {"boxRadius", mBoxRadius},
            {"width", 2 * DiagramMargin + lzGrid.ColumnCount * (BoxWidth + ColumnGap) - If(lzGrid.ColumnCount > 0, ColumnGap, 0)},
            {"height", 2 * DiagramMargin + lzGrid.RowCount * (intBoxHeight + RowGap) - If(lzGrid.RowCount > 0, RowGap, 0)},
            {"nodes", lNodes}, {"edges", lEdges}})
    End Sub

    ''' <summary>
    ''' Scrolls the diagram so rNode is in the middle of the view.
    ''' </summary>
    Public Sub CentreNode(rNode As NetworkNode)
        CallMethod("centreNode", rNode.ID)
    End Sub

    ''' <summary>
    ''' Clears the selection (SelectionChanged is not raised).
    ''' </summary>
    Public Sub DeselectAllNodes()
        mSelectedIds.Clear()
        CallMethod("deselectAll")
    End Sub

    ''' <summary>
    ''' Reads Selection_Changed (evtData: JSON array of the selected nodes' IDs) and raises
    ''' SelectionChanged; Double_Click (evtData: the node's ID) selects that node if it was not
    ''' selected and raises NodeDoubleClicked.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Selection_Changed
                mSelectedIds.Clear()
                Dim lIds As List(Of Object) = TryCast(Json.Decode(rData), List(Of Object))
                If lIds IsNot Nothing Then
                    For Each lId As Object In lIds
                        If lId IsNot Nothing AndAlso mNodes.ContainsKey(lId.ToString) AndAlso Not mSelectedIds.Contains(lId.ToString) Then mSelectedIds.Add(lId.ToString)
                    Next
                End If
                If Not mMultiSelect AndAlso mSelectedIds.Count > 1 Then mSelectedIds.RemoveRange(1, mSelectedIds.Count - 1)
                RaiseEvent SelectionChanged()
            Case EventType.Double_Click
                Dim lzNode As NetworkNode = Nothing
                If rData Is Nothing OrElse Not mNodes.TryGetValue(rData, lzNode) Then Return
                If Not mSelectedIds.Contains(rData) Then
                    mSelectedIds.Clear()
                    mSelectedIds.Add(rData)
                End If
                RaiseEvent NodeDoubleClicked(lzNode)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
