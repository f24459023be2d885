''' <summary>
''' Unqualified Absolute(n) / Percentage(n): the result converts to both Width and Height.
''' </summary>
Public Module Dimensions

    ''' <summary>
    ''' A size in pixels, assignable to a Width or a Height property.
    ''' </summary>
    Public Function Absolute(rPixels As Integer) As Dimension
        Return New Dimension(CssSize.PixelsCss(rPixels))
    End Function

    ''' <summary>
    ''' A size in percent, assignable to a Width or a Height property.
    ''' </summary>
    Public Function Percentage(rPercent As Integer) As Dimension
        Return New Dimension(CssSize.PercentCss(rPercent))
    End Function

End Module
