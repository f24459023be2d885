''' <summary>
''' Multi-line text input. Text uses LF line ends (as the browser does); WindowsFormatText gives
''' CRLF. While a TextChanged handler is attached the browser sends the text as the user types.
''' </summary>
Public Class WebTextArea : Inherits WebTextControl

    Private mGrow As Boolean
    Private mSpellCheck As Boolean = True
    Private mTextChangedHandlers As EventHandler

    ''' <summary>
    ''' The text changed (typed by the user or set by the server).
    ''' </summary>
    Public Custom Event TextChanged As EventHandler
        AddHandler(value As EventHandler)
            mTextChangedHandlers = CType([Delegate].Combine(mTextChangedHandlers, value), EventHandler)
            SetProperty("changeEventEnabled", True)
        End AddHandler
        RemoveHandler(value As EventHandler)
            mTextChangedHandlers = CType([Delegate].Remove(mTextChangedHandlers, value), EventHandler)
            If mTextChangedHandlers Is Nothing Then SetProperty("changeEventEnabled", False)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            If mTextChangedHandlers IsNot Nothing Then mTextChangedHandlers.Invoke(sender, e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' An empty text area.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "Textarea")
    End Sub

    ''' <summary>
    ''' The text with CRLF line ends.
    ''' </summary>
    Public Property WindowsFormatText As String
        Get
            Return Text.Replace(vbLf, vbCrLf)
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property

    ''' <summary>
    ''' Text keeps LF line ends.
    ''' </summary>
    Protected Overrides Function CleanText(rText As String) As String
        Return MyBase.CleanText(rText).Replace(vbCrLf, vbLf)
    End Function

    ''' <summary>
    ''' Raises TextChanged.
    ''' </summary>
    Protected Overrides Sub OnTextChanged()
        RaiseEvent TextChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' True grows the height with the text.
    ''' </summary>
    Public Property Grow As Boolean
        Get
            Return mGrow
        End Get
        Set(value As Boolean)
            mGrow = value
            SetProperty("grow", value)
        End Set
    End Property

    ''' <summary>
    ''' False turns the browser's spell checking off.
    ''' </summary>
    Public Property SpellCheck As Boolean
        Get
            Return mSpellCheck
        End Get
        Set(value As Boolean)
            mSpellCheck = value
            SetProperty("spellCheck", value)
        End Set
    End Property

    ''' <summary>
    ''' Start of the selection (caret position) as last reported by the browser.
    ''' </summary>
    Public Overrides ReadOnly Property SelectionStart As Integer
        Get
            Return Math.Min(MyBase.SelectionStart, Text.Length)
        End Get
    End Property

    ''' <summary>
    ''' Length of the selection as last reported by the browser.
    ''' </summary>
    Public ReadOnly Property SelectionLength As Integer
        Get
            Return Math.Max(0, Math.Min(ReportedSelectionLength, Text.Length - SelectionStart))
        End Get
    End Property

    ''' <summary>
    ''' The selected part of Text.
    ''' </summary>
    Public ReadOnly Property SelectedText As String
        Get
            Return Text.Substring(SelectionStart, SelectionLength)
        End Get
    End Property

End Class
