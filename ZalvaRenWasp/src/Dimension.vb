''' <summary>
''' A size that is not yet a width or a height: the result of the unqualified Absolute(n) and
''' Percentage(n) (module Dimensions); it converts to either.
''' </summary>
Public Class Dimension

    Private mCss As String

    ''' <summary>
    ''' A dimension holding a CSS value ("25px", "100%").
    ''' </summary>
    Friend Sub New(rCss As String)
        mCss = rCss
    End Sub

    ''' <summary>
    ''' The same size as a Width.
    ''' </summary>
    Public Shared Widening Operator CType(rDimension As Dimension) As Width
        If rDimension Is Nothing Then Return Nothing
        Return New Width(rDimension.mCss)
    End Operator

    ''' <summary>
    ''' The same size as a Height.
    ''' </summary>
    Public Shared Widening Operator CType(rDimension As Dimension) As Height
        If rDimension Is Nothing Then Return Nothing
        Return New Height(rDimension.mCss)
    End Operator

    ''' <summary>
    ''' The CSS text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mCss
    End Function

End Class
