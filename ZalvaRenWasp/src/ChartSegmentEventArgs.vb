''' <summary>
''' Data of a chart segment event: the segment the user double-clicked.
''' </summary>
Public Class ChartSegmentEventArgs : Inherits EventArgs

    Private ReadOnly mSegmentId As String

    ''' <summary>
    ''' Creates the event data for the segment's label or key.
    ''' </summary>
    Public Sub New(rSegmentId As String)
        mSegmentId = rSegmentId
    End Sub

    ''' <summary>
    ''' Label or key of the segment.
    ''' </summary>
    Public ReadOnly Property SegmentId As String
        Get
            Return mSegmentId
        End Get
    End Property

End Class
