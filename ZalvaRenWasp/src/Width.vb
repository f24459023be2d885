''' <summary>
''' A CSS width ("400px", "50%", "" = natural width). A reference type: the instance a control's
''' Width getter returns is bound to that control, so SetPercent changes the control.
''' </summary>
Public Class Width : Inherits CssSize

    ''' <summary>
    ''' Unbound width holding a CSS value.
    ''' </summary>
    Friend Sub New(rCss As String)
        MyBase.New(rCss)
    End Sub

    ''' <summary>
    ''' Width bound to rOwner's property rPropertyName ("width"): changes are sent to the browser.
    ''' </summary>
    Friend Sub New(rOwner As WebControl, rPropertyName As String, rCss As String)
        MyBase.New(rOwner, rPropertyName, rCss)
    End Sub

    ''' <summary>
    ''' A width in pixels.
    ''' </summary>
    Public Shared Function Absolute(rPixels As Integer) As Width
        Return New Width(PixelsCss(rPixels))
    End Function

    ''' <summary>
    ''' A width in percent of the parent.
    ''' </summary>
    Public Shared Function Percentage(rPercent As Integer) As Width
        Return New Width(PercentCss(rPercent))
    End Function

    ''' <summary>
    ''' Changes this width to rPercent percent; a width bound to a control updates the browser.
    ''' </summary>
    Public Sub SetPercent(rPercent As Integer)
        ChangeCss(PercentCss(rPercent))
    End Sub

End Class
