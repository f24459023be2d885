''' <summary>
''' An incoming edge of a NetworkNode: the node it comes from, drawn as a line of a colour and
''' width. A value sent to the browser as {id, colour, width}.
''' </summary>
Public Class NetworkNodePredecessor : Implements IClientValue

    Private ReadOnly mId As String
    Private ReadOnly mColour As Color
    Private ReadOnly mLineWidth As Integer

    ''' <summary>
    ''' An edge from node rId, drawn in rColour, rLineWidth pixels wide.
    ''' </summary>
    Public Sub New(rId As String, rColour As Color, rLineWidth As Integer)
        mId = rId
        mColour = rColour
        mLineWidth = rLineWidth
    End Sub

    ''' <summary>
    ''' ID of the node the edge comes from.
    ''' </summary>
    Friend ReadOnly Property Id As String
        Get
            Return mId
        End Get
    End Property

    ''' <summary>
    ''' Colour of the line.
    ''' </summary>
    Friend ReadOnly Property Colour As Color
        Get
            Return mColour
        End Get
    End Property

    ''' <summary>
    ''' Width of the line in pixels.
    ''' </summary>
    Friend ReadOnly Property LineWidth As Integer
        Get
            Return mLineWidth
        End Get
    End Property

    ''' <summary>
    ''' {id, colour, width}.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return New Dictionary(Of String, Object) From {{"id", mId}, {"colour", mColour}, {"width", mLineWidth}}
    End Function

End Class
