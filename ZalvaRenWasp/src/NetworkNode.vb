''' <summary>
''' A box of a NetworkDiagram: its ID, text (lines separated by line breaks), fill colour and
''' the edges coming into it (Predecessors). A value sent to the browser as {id, text, fill,
''' highlight, dblClickMaskMessage, predecessors}.
''' </summary>
Public Class NetworkNode : Implements IClientValue

    Private ReadOnly mId As String
    Private ReadOnly mText As String
    Private mDblClickMaskMessage As String = ""
    Private mHighlight As Boolean
    Private mFillColour As Color = Color.White
    Private ReadOnly mPredecessors As New List(Of NetworkNodePredecessor)

    ''' <summary>
    ''' A node with ID rId showing rText (which may hold line breaks).
    ''' </summary>
    Public Sub New(rId As String, rText As String)
        mId = rId
        mText = If(rText, "")
    End Sub

    ''' <summary>
    ''' The node's ID (its key in the dictionary given to NetworkDiagram.Draw).
    ''' </summary>
    Public ReadOnly Property ID As String
        Get
            Return mId
        End Get
    End Property

    ''' <summary>
    ''' Free caller data.
    ''' </summary>
    Public Property Tag As Object

    ''' <summary>
    ''' Busy-mask text the browser shows after a double click on the node until the reply.
    ''' </summary>
    Public Property DblClickMaskMessage As String
        Get
            Return mDblClickMaskMessage
        End Get
        Set(value As String)
            mDblClickMaskMessage = If(value, "")
        End Set
    End Property

    ''' <summary>
    ''' True draws the node emphasised (e.g. the version asked for).
    ''' </summary>
    Public Property Highlight As Boolean
        Get
            Return mHighlight
        End Get
        Set(value As Boolean)
            mHighlight = value
        End Set
    End Property

    ''' <summary>
    ''' Background colour of the box.
    ''' </summary>
    Public Property FillColour As Color
        Get
            Return mFillColour
        End Get
        Set(value As Color)
            mFillColour = value
        End Set
    End Property

    ''' <summary>
    ''' The edges coming into this node.
    ''' </summary>
    Public ReadOnly Property Predecessors As List(Of NetworkNodePredecessor)
        Get
            Return mPredecessors
        End Get
    End Property

    ''' <summary>
    ''' The text shown.
    ''' </summary>
    Friend ReadOnly Property Text As String
        Get
            Return mText
        End Get
    End Property

    ''' <summary>
    ''' {id, text, fill, highlight, dblClickMaskMessage, predecessors}; a new dictionary each
    ''' call (NetworkDiagram adds the position).
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return New Dictionary(Of String, Object) From {
            {"id", mId}, {"text", mText}, {"fill", mFillColour}, {"highlight", mHighlight},
            {"dblClickMaskMessage", mDblClickMaskMessage}, {"predecessors", mPredecessors}}
    End Function

End Class
