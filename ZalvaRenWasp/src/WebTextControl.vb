''' <summary>
''' Common base of WebTextBox and WebTextArea: the server keeps Text and the selection as the
''' browser last reported them. A change of Text raises the derived box's TextChanged.
''' </summary>
Public MustInherit Class WebTextControl : Inherits WebFormControl

    Private mText As String = ""
    Private mSelectionStart As Integer
    Private mSelectionLength As Integer

    ''' <summary>
    ''' An empty box; rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
    End Sub

    ''' <summary>
    ''' The box's text; setting a different text raises TextChanged.
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            value = CleanText(value)
            SetProperty("text", value)
            ChangeText(value)
        End Set
    End Property

    ''' <summary>
    ''' rText as the box keeps it ("" for Nothing).
    ''' </summary>
    Protected Overridable Function CleanText(rText As String) As String
        Return If(rText, "")
    End Function

    ''' <summary>
    ''' Stores a new text and raises TextChanged when it differs.
    ''' </summary>
    Protected Sub ChangeText(rText As String)
        rText = CleanText(rText)
        If rText = mText Then Exit Sub
        mText = rText
        OnTextChanged()
    End Sub

    ''' <summary>
    ''' Raises the derived box's TextChanged.
    ''' </summary>
    Protected MustOverride Sub OnTextChanged()

    ''' <summary>
    ''' Caret position (start of the selection) as last reported by the browser.
    ''' </summary>
    Public Overridable ReadOnly Property SelectionStart As Integer
        Get
            Return mSelectionStart
        End Get
    End Property

    ''' <summary>
    ''' Length of the selection as last reported by the browser.
    ''' </summary>
    Protected ReadOnly Property ReportedSelectionLength As Integer
        Get
            Return mSelectionLength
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
