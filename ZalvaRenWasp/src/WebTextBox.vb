''' <summary>
''' Single-line text input. The server keeps Text, SelectionStart and SelectionLength as the
''' browser last reported them.
''' </summary>
Public Class WebTextBox : Inherits WebTextControl

    ''' <summary>
    ''' Kind of box. Password hides the characters, Search is a search box; all other values are
    ''' a plain single-line text box.
    ''' </summary>
    Public Enum TextboxType
        SingleLine
        Text
        Password
        Search
        NumericField
        PlainFormControl
        Standard
        TextBox
        Normal
    End Enum

    Private mEnterButton As WebButton
    Private mChangeEventEnabled As Boolean
    Private mInputType As InputType = InputType.text
    Private mTextAlign As TextAlignment = TextAlignment.left

    ''' <summary>
    ''' The text changed (typed by the user while ChangeEventEnabled, on leaving the box, or set
    ''' by the server).
    ''' </summary>
    Public Event TextChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The user pressed Enter in the box.
    ''' </summary>
    Public Event EnterPressed(sender As Object, e As EventArgs)

    ''' <summary>
    ''' A text box of kind rType.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rType As TextboxType = TextboxType.SingleLine)
        MyBase.New(rBrowserWindow, "Textbox")
        Select Case rType
            Case TextboxType.Password
                SetProperty("inputType", "password")
            Case TextboxType.Search
                SetProperty("inputType", "search")
        End Select
    End Sub

    ''' <summary>
    ''' Raises TextChanged.
    ''' </summary>
    Protected Overrides Sub OnTextChanged()
        RaiseEvent TextChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Button whose Clicked is raised when Enter is pressed in the box (after EnterPressed).
    ''' </summary>
    Public Property EnterButton As WebButton
        Get
            Return mEnterButton
        End Get
        Set(value As WebButton)
            mEnterButton = value
        End Set
    End Property

    ''' <summary>
    ''' True makes the browser send the text while the user types (TextChanged per change).
    ''' </summary>
    Public Property ChangeEventEnabled As Boolean
        Get
            Return mChangeEventEnabled
        End Get
        Set(value As Boolean)
            mChangeEventEnabled = value
            SetProperty("changeEventEnabled", value)
        End Set
    End Property

    ''' <summary>
    ''' HTML input type of the box (text, password, ...).
    ''' </summary>
    Public Property InputType As InputType
        Get
            Return mInputType
        End Get
        Set(value As InputType)
            mInputType = value
            SetProperty("inputType", value)
        End Set
    End Property

    ''' <summary>
    ''' Alignment of the text in the box.
    ''' </summary>
    Public Property TextAlign As TextAlignment
        Get
            Return mTextAlign
        End Get
        Set(value As TextAlignment)
            mTextAlign = value
            SetProperty("textAlign", value)
        End Set
    End Property

    ''' <summary>
    ''' Reads Enter_Pressed (whole text; raises EnterPressed then the EnterButton's Clicked);
    ''' Input, PropertyChange, Leave and Selection_Changed go to WebTextControl.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Enter_Pressed
                ChangeText(rData)
                RaiseEvent EnterPressed(Me, EventArgs.Empty)
                If mEnterButton IsNot Nothing Then mEnterButton.PerformClick()
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
