''' <summary>
''' Multi-line text input. Text uses LF line ends (as the browser does); WindowsFormatText gives
''' CRLF. While a TextChanged handler is attached the browser sends the text as the user types.
''' </summary>
Public Class WebTextArea : Inherits WebFormControl

    Private mText As String = ""
    Private mGrow As Boolean
    Private mSpellCheck As Boolean = True
    Private mSelectionStart As Integer
    Private mSelectionLength As Integer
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
    ''' The text with LF line ends; setting a different text raises TextChanged.
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            value = value.Replace(vbCrLf, vbLf)
            SetProperty("text", value)
            ChangeText(value)
        End Set
    End Property

    ''' <summary>
    ''' The text with CRLF line ends.
    ''' </summary>
    Public Property WindowsFormatText As String
        Get
            Return mText.Replace(vbLf, vbCrLf)
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property

    ''' <summary>
    ''' Stores a new text (LF line ends) and raises TextChanged when it differs.
    ''' </summary>
    Private Sub ChangeText(rText As String)
        If rText Is Nothing Then rText = ""
        rText = rText.Replace(vbCrLf, vbLf)
        If rText = mText Then Exit Sub
        mText = rText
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
    Public ReadOnly Property SelectionStart As Integer
        Get
            Return Math.Min(mSelectionStart, mText.Length)
        End Get
    End Property

    ''' <summary>
    ''' Length of the selection as last reported by the browser.
    ''' </summary>
    Public ReadOnly Property SelectionLength As Integer
        Get
            Return Math.Max(0, Math.Min(mSelectionLength, mText.Length - SelectionStart))
        End Get
    End Property

    ''' <summary>
    ''' The selected part of Text.
    ''' </summary>
    Public ReadOnly Property SelectedText As String
        Get
            Return mText.Substring(SelectionStart, SelectionLength)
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
    ''' (whole text, on change), Leave (whole text; raises Leave) and Selection_Changed (evtData =
    ''' JSON [selectionStart, selectionLength], sent before Input/Leave when the caret moved).
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Input, EventType.PropertyChange
                ChangeText(rData)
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
