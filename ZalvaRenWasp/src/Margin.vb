''' <summary>
''' CSS margin in pixels, sent in shorthand order top right bottom left ("5px 0px 0px 5px").
''' </summary>
Public Class Margin : Inherits CssSides

    ''' <summary>
    ''' The same margin on all four sides.
    ''' </summary>
    Public Sub New(rAll As Integer)
        Me.New(rAll, rAll, rAll, rAll)
    End Sub

    ''' <summary>
    ''' CSS two-value shorthand: rVertical for top and bottom, rHorizontal for right and left.
    ''' </summary>
    Public Sub New(rVertical As Integer, rHorizontal As Integer)
        Me.New(rHorizontal, rVertical, rHorizontal, rVertical)
    End Sub

    ''' <summary>
    ''' Each side, left first and then clockwise (the callers' order: New Margin(80, 3, 3, 3) puts
    ''' 80 on the left); the CSS text still goes top right bottom left.
    ''' </summary>
    Public Sub New(rLeft As Integer, rTop As Integer, rRight As Integer, rBottom As Integer)
        MyBase.New(rLeft, rTop, rRight, rBottom)
    End Sub

End Class
