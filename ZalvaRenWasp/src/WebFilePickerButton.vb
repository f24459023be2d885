''' <summary>
''' A button that opens the browser's file dialog (client type FilePickerButton); the chosen
''' files raise FilesSelected.
''' </summary>
Public Class WebFilePickerButton : Inherits WebFileUploadControl

    Private mText As String = ""
    Private mIconCls As String = ""
    Private mMultiSelect As Boolean

    ''' <summary>
    ''' Creates the button.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "FilePickerButton")
    End Sub

    ''' <summary>
    ''' Caption of the button ("" = icon only).
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            mText = If(value, "")
            SetProperty("text", mText)
        End Set
    End Property

    ''' <summary>
    ''' CSS class(es) of the button's icon.
    ''' </summary>
    Public Property IconCls As String
        Get
            Return mIconCls
        End Get
        Set(value As String)
            mIconCls = If(value, "")
            SetProperty("iconCls", mIconCls)
        End Set
    End Property

    ''' <summary>
    ''' True lets the user pick several files at once.
    ''' </summary>
    Public Property MultiSelect As Boolean
        Get
            Return mMultiSelect
        End Get
        Set(value As Boolean)
            mMultiSelect = value
            SetProperty("multiSelect", value)
        End Set
    End Property

End Class
