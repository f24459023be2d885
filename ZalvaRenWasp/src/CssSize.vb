''' <summary>
''' Common base of Width and Height: a CSS size ("400px", "50%", "" = natural size), optionally
''' bound to a control's property so that changes are sent to the browser.
''' </summary>
Public MustInherit Class CssSize : Implements IClientValue

    Private mCss As String = ""
    Private mOwner As WebControl
    Private mPropertyName As String = ""

    ''' <summary>
    ''' Unbound size holding a CSS value.
    ''' </summary>
    Friend Sub New(rCss As String)
        mCss = rCss
    End Sub

    ''' <summary>
    ''' Size bound to rOwner's property rPropertyName ("width", "height"): changes are sent to
    ''' the browser.
    ''' </summary>
    Friend Sub New(rOwner As WebControl, rPropertyName As String, rCss As String)
        mOwner = rOwner
        mPropertyName = rPropertyName
        mCss = rCss
    End Sub

    ''' <summary>
    ''' CSS text of rPixels pixels ("400px").
    ''' </summary>
    Friend Shared Function PixelsCss(rPixels As Integer) As String
        Return rPixels.ToString(Globalization.CultureInfo.InvariantCulture) & "px"
    End Function

    ''' <summary>
    ''' CSS text of rPercent percent of the parent ("50%").
    ''' </summary>
    Friend Shared Function PercentCss(rPercent As Integer) As String
        Return rPercent.ToString(Globalization.CultureInfo.InvariantCulture) & "%"
    End Function

    ''' <summary>
    ''' Changes the CSS text; a size bound to a control updates the browser.
    ''' </summary>
    Protected Sub ChangeCss(rCss As String)
        mCss = rCss
        If mOwner IsNot Nothing Then mOwner.SetProperty(mPropertyName, Me)
    End Sub

    ''' <summary>
    ''' The CSS text sent to the browser.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return mCss
    End Function

    ''' <summary>
    ''' The CSS text ("400px", "50%", "").
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mCss
    End Function

End Class
