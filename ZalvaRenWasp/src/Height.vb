''' <summary>
''' A CSS height ("25px", "100%", "" = natural height). The instance a control's Height getter
''' returns is bound to that control.
''' </summary>
Public Class Height : Inherits CssSize

    ''' <summary>
    ''' Unbound height holding a CSS value.
    ''' </summary>
    Friend Sub New(rCss As String)
        MyBase.New(rCss)
    End Sub

    ''' <summary>
    ''' Height bound to rOwner's property rPropertyName ("height").
    ''' </summary>
    Friend Sub New(rOwner As WebControl, rPropertyName As String, rCss As String)
        MyBase.New(rOwner, rPropertyName, rCss)
    End Sub

    ''' <summary>
    ''' A height in pixels.
    ''' </summary>
    Public Shared Function Absolute(rPixels As Integer) As Height
        Return New Height(PixelsCss(rPixels))
    End Function

    ''' <summary>
    ''' A height in percent of the parent.
    ''' </summary>
    Public Shared Function Percentage(rPercent As Integer) As Height
        Return New Height(PercentCss(rPercent))
    End Function

End Class
