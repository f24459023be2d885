''' <summary>
''' CSS padding in pixels, sent in shorthand order top right bottom left ("5px 0px 0px 5px").
''' </summary>
Public Class Padding : Implements IClientValue

    Private mTop As Integer
    Private mRight As Integer
    Private mBottom As Integer
    Private mLeft As Integer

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
        mTop = rTop
        mRight = rRight
        mBottom = rBottom
        mLeft = rLeft
    End Sub

    ''' <summary>
    ''' The CSS text sent to the browser.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return ToString()
    End Function

    ''' <summary>
    ''' "Tpx Rpx Bpx Lpx".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}px {1}px {2}px {3}px", mTop, mRight, mBottom, mLeft)
    End Function

End Class
