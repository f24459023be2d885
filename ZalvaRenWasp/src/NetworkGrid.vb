''' <summary>
''' The grid positions of the nodes of a NetworkDiagram: each node's column is one more than the
''' furthest column of its predecessors (nodes without predecessors in column 0), so every edge
''' runs left to right. Within a column a node takes the row of its first predecessor when that
''' is free, else the next free row below; nodes without predecessors fill column 0 from the
''' top. Nodes are placed in the order given. Predecessors that are not among the nodes are
''' ignored.
''' </summary>
Public Class NetworkGrid

    ''' <summary>
    ''' The nodes' edges form a cycle, so no left-to-right layout exists.
    ''' </summary>
    Public Class CircularReferenceException : Inherits Exception

        ''' <summary>
        ''' Creates the exception with a message naming the cycle.
        ''' </summary>
        Public Sub New(rMessage As String)
            MyBase.New(rMessage)
        End Sub

    End Class

    Private ReadOnly mNodes As Dictionary(Of String, NetworkNode)
    Private ReadOnly mColumns As New Dictionary(Of String, Integer)
    Private ReadOnly mRows As New Dictionary(Of String, Integer)
    Private mColumnCount As Integer
    Private mRowCount As Integer

    ''' <summary>
    ''' Lays out rNodes (keyed by ID).
    ''' </summary>
    ''' <exception cref="CircularReferenceException">A node is its own (indirect) predecessor.</exception>
    Friend Sub New(rNodes As Dictionary(Of String, NetworkNode))
        mNodes = rNodes
        Dim lVisiting As New List(Of String)
        For Each strId As String In mNodes.Keys
            FindColumn(strId, lVisiting)
        Next
        Dim lOccupied As New HashSet(Of String)
        For Each strId As String In mNodes.Keys.OrderBy(Function(id) mColumns(id))
            Dim intColumn As Integer = mColumns(strId)
            Dim intRow As Integer = 0
            Dim strFirst As String = Predecessors(strId).FirstOrDefault(Function(p) mRows.ContainsKey(p))
            If strFirst IsNot Nothing Then intRow = mRows(strFirst)
            Do While lOccupied.Contains(intColumn & "," & intRow)
                intRow += 1
            Loop
            lOccupied.Add(intColumn & "," & intRow)
            mRows(strId) = intRow
            mColumnCount = Math.Max(mColumnCount, intColumn + 1)
            mRowCount = Math.Max(mRowCount, intRow + 1)
        Next
    End Sub

    ''' <summary>
    ''' Column of node rId (0-based).
    ''' </summary>
    Friend ReadOnly Property Column(rId As String) As Integer
        Get
            Return mColumns(rId)
        End Get
    End Property

    ''' <summary>
    ''' Row of node rId (0-based).
    ''' </summary>
    Friend ReadOnly Property Row(rId As String) As Integer
        Get
            Return mRows(rId)
        End Get
    End Property

    ''' <summary>
    ''' Number of columns used.
    ''' </summary>
    Friend ReadOnly Property ColumnCount As Integer
        Get
            Return mColumnCount
        End Get
    End Property

    ''' <summary>
    ''' Number of rows used.
    ''' </summary>
    Friend ReadOnly Property RowCount As Integer
        Get
            Return mRowCount
        End Get
    End Property

    ''' <summary>
    ''' IDs of rId's predecessors that are among the nodes, each once, in the order given.
    ''' </summary>
    Friend Function Predecessors(rId As String) As List(Of String)
        Return mNodes(rId).Predecessors.Select(Function(p) p.Id).Where(Function(p) p IsNot Nothing AndAlso mNodes.ContainsKey(p)).Distinct.ToList
    End Function

    ''' <summary>
    ''' The column of rId, working out its predecessors' first; rVisiting holds the chain being
    ''' worked out, so meeting one of them again is a cycle.
    ''' </summary>
    Private Function FindColumn(rId As String, rVisiting As List(Of String)) As Integer
        Dim intColumn As Integer
        If mColumns.TryGetValue(rId, intColumn) Then Return intColumn
        Dim intAt As Integer = rVisiting.IndexOf(rId)
        If intAt >= 0 Then
            Throw New CircularReferenceException("Circular reference between nodes " & String.Join(" -> ", rVisiting.Skip(intAt).Concat({rId})))
        End If
        rVisiting.Add(rId)
        intColumn = 0
        For Each strPredecessor As String In Predecessors(rId)
            intColumn = Math.Max(intColumn, FindColumn(strPredecessor, rVisiting) + 1)
        Next
        rVisiting.RemoveAt(rVisiting.Count - 1)
        mColumns(rId) = intColumn
        Return intColumn
    End Function

End Class
