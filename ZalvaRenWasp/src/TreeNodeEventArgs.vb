''' <summary>
''' Data of a tree node event (expand, collapse, double click).
''' </summary>
Public Class TreeNodeEventArgs : Inherits EventArgs

    Private ReadOnly mNode As WebTreeNode

    ''' <summary>
    ''' Creates the event data for rNode.
    ''' </summary>
    Public Sub New(rNode As WebTreeNode)
        mNode = rNode
    End Sub

    ''' <summary>
    ''' The tree node concerned.
    ''' </summary>
    Public ReadOnly Property Node As WebTreeNode
        Get
            Return mNode
        End Get
    End Property

End Class
