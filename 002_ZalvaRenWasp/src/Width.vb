''' <summary>
''' A CSS width ("400px", "50%", "" = natural width). A reference type: the instance a control's
''' Width getter returns is bound to that control, so SetPercent changes the control.
''' </summary>
Public Class Width : Implements IClientValue

    Private mCss As String = ""
    Private mOwner As WebControl
    Private mPropertyName As String = ""

    ''' <summary>
    ''' Unbound width holding a CSS value.
    ''' </summary>
    Friend Sub New(rCss As String)
        mCss = rCss
    End Sub

    ''' <summary>
    ''' Width bound to rOwner's property rPropertyName ("width"): changes are sent to the browser.
    ''' </summary>
    Friend Sub New(rOwner As WebControl, rPropertyName As String, rCss As String)
        mOwner = rOwner
        mPropertyName = rPropertyName
        mCss = rCss
    End Sub

    ''' <summary>
    ''' A width in pixels.
    ''' </summary>
    Public Shared Function Absolute(rPixels As Integer) As Width
        Return New Width(rPixels.ToString(Globalization.CultureInfo.InvariantCulture) & "px")
    End Function

    ''' <summary>
    ''' A width in percent of the parent.
    ''' </summary>
    Public Shared Function Percentage(rPercent As Integer) As Width
        Return New Width(rPercent.ToString(Globalization.CultureInfo.InvariantCulture) & "%")
    End Function

    ''' <summary>
    ''' Changes this width to rPercent percent; a width bound to a control updates the browser.
    ''' </summary>
    Public Sub SetPercent(rPercent As Integer)
        mCss = rPercent.ToString(Globalization.CultureInfo.InvariantCulture) & "%"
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
