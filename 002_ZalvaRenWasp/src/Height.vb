''' <summary>
''' A CSS height ("25px", "100%", "" = natural height). The instance a control's Height getter
''' returns is bound to that control.
''' </summary>
Public Class Height : Implements IClientValue

    Private mCss As String = ""
    Private mOwner As WebControl
    Private mPropertyName As String = ""

    ''' <summary>
    ''' Unbound height holding a CSS value.
    ''' </summary>
    Friend Sub New(rCss As String)
        mCss = rCss
    End Sub

    ''' <summary>
    ''' Height bound to rOwner's property rPropertyName ("height").
    ''' </summary>
    Friend Sub New(rOwner As WebControl, rPropertyName As String, rCss As String)
        mOwner = rOwner
        mPropertyName = rPropertyName
        mCss = rCss
    End Sub

    ''' <summary>
    ''' A height in pixels.
    ''' </summary>
    Public Shared Function Absolute(rPixels As Integer) As Height
        Return New Height(rPixels.ToString(Globalization.CultureInfo.InvariantCulture) & "px")
    End Function

    ''' <summary>
    ''' A height in percent of the parent.
    ''' </summary>
    Public Shared Function Percentage(rPercent As Integer) As Height
        Return New Height(rPercent.ToString(Globalization.CultureInfo.InvariantCulture) & "%")
    End Function

    ''' <summary>
    ''' The CSS text sent to the browser.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return mCss
    End Function

    ''' <summary>
    ''' The CSS text ("25px", "100%", "").
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mCss
    End Function

End Class
