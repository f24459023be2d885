''' <summary>
''' One option of a WebRadioButtonSet (made by its AddItem).
''' </summary>
Public Class WebRadioButtonItem : Inherits WebControl

    Private mKey As String
    Private mText As String

    ''' <summary>
    ''' An option in radio group rGroupName with key rKey and caption rText.
    ''' </summary>
    Friend Sub New(rBrowserWindow As WebBrowserWindow, rGroupName As String, rKey As String, rText As String)
        MyBase.New(rBrowserWindow, "RadioButton")
        mKey = rKey
        mText = rText
        SetProperty("group", rGroupName)
        SetProperty("key", rKey)
        SetProperty("text", rText)
    End Sub

    ''' <summary>
    ''' The option's key (the set's selected key).
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return mKey
        End Get
    End Property

    ''' <summary>
    ''' Caption of the option.
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            mText = value
            SetProperty("text", value)
        End Set
    End Property

End Class
