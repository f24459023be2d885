''' <summary>
''' Single-line text input. The server keeps Text, SelectionStart and SelectionLength as the
''' browser last reported them.
''' </summary>
Public Class WebTextBox : Inherits WebFormControl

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

    Private mText As String = ""
    Private mEnterButton As WebButton
    Private mChangeEventEnabled As Boolean
    Private mInputType As InputType = InputType.text
    Private mTextAlign As TextAlignment = TextAlignment.left
    Private mSelectionStart As Integer
    Private mSelectionLength As Integer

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
    ''' The box's text; setting a different text raises TextChanged.
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            SetProperty("text", value)
            ChangeText(value)
        End Set
    End Property

    ''' <summary>
    ''' Stores a new text and raises TextChanged when it differs.
    ''' </summary>
    Private Sub ChangeText(rText As String)
        If rText Is Nothing Then rText = ""
        If rText = mText Then Exit Sub
        mText = rText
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
    ''' Caret position (start of the selection) as last reported by the browser.
    ''' </summary>
    Public ReadOnly Property SelectionStart As Integer
        Get
            Return mSelectionStart
        End Get
    End Property

    ''' <summary>
    ''' Selects rLength characters from rStart (0 = just place the caret).
    ''' </summary>
    Public Sub SetSelection(rStart As Integer, rLength As Integer)
        mSelectionStart = rStart
        mSelectionLength = rLength
        CallMethod("setSelection", rStart, rLength)
    End Sub

    ''' <summary>
    ''' Reads Input (evtData = whole text, while typing when changeEventEnabled), PropertyChange
    ''' (whole text, on change), Enter_Pressed (whole text; raises EnterPressed then the
    ''' EnterButton's Clicked), Leave (whole text; raises Leave) and Selection_Changed (evtData =
    ''' JSON [selectionStart, selectionLength], sent before Input/Leave when the caret moved).
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Input, EventType.PropertyChange
                ChangeText(rData)
            Case EventType.Enter_Pressed
                ChangeText(rData)
                RaiseEvent EnterPressed(Me, EventArgs.Empty)
                If mEnterButton IsNot Nothing Then mEnterButton.PerformClick()
            Case EventType.Leave
                ChangeText(rData)
                MyBase.HandleEvent(rEvent, rData)
            Case EventType.Selection_Changed
                Dim lzRange As List(Of Object) = TryCast(Json.Decode(rData), List(Of Object))
                If lzRange IsNot Nothing AndAlso lzRange.Count >= 2 Then
                    mSelectionStart = CInt(lzRange(0))
                    mSelectionLength = CInt(lzRange(1))
                End If
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
