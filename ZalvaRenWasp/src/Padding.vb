''' <summary>
''' CSS padding in pixels, sent in shorthand order top right bottom left ("5px 0px 0px 5px").
''' </summary>
Public Class Padding : Inherits CssSides

    ''' <summary>
    ''' The same padding on all four sides.
    ''' </summary>
    Public Sub New(rAll As Integer)
        Me.New(rAll, rAll, rAll, rAll)
    End Sub

    ''' <summary>
    ''' Each side, left first and then clockwise (the callers' order: New Padding(0, 5, 0, 0) puts
    ''' 5 on top); the CSS text still goes top right bottom left.
    ''' </summary>
    Public Sub New(rLeft As Integer, rTop As Integer, rRight As Integer, rBottom As Integer)
        MyBase.New(rLeft, rTop, rRight, rBottom)
    End Sub

End Class
