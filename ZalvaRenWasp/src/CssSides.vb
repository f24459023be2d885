''' <summary>
''' Common base of Margin and Padding: a size in pixels for each side, sent in CSS shorthand
''' order top right bottom left ("5px 0px 0px 5px").
''' </summary>
Public MustInherit Class CssSides : Implements IClientValue

    Private mTop As Integer
    Private mRight As Integer
    Private mBottom As Integer
    Private mLeft As Integer

    ''' <summary>
    ''' Each side, left first and then clockwise (the callers' order); the CSS text still goes
    ''' top right bottom left.
    ''' </summary>
    Friend Sub New(rLeft As Integer, rTop As Integer, rRight As Integer, rBottom As Integer)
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
