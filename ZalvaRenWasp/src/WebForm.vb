''' <summary>
''' Floating window / dialog. Show displays it modeless, ShowDialog modal with a callback that
''' receives DialogResult when the form closes.
''' </summary>
Public Class WebForm : Inherits WebPanel

    ''' <summary>
    ''' Callback of ShowDialog, invoked with the form and its DialogResult after it closed.
    ''' </summary>
    Public Delegate Sub ModalFormClosed(sender As Object, result As DialogResult)

    Private mModal As Boolean
    Private mMaximizable As Boolean
    Private mTopMost As Boolean
    Private mDialogResult As DialogResult = DialogResult.None
    Private mCallback As ModalFormClosed

    ''' <summary>
    ''' The form was brought to the front / given focus in the browser.
    ''' </summary>
    Public Event Activated(sender As Object, e As EventArgs)

    ''' <summary>
    ''' A form with layout rLayout, closable (IsClosable) unless told otherwise; it is not shown until
    ''' Show or ShowDialog.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rLayout As LayoutType = LayoutType.auto)
        MyBase.New(rBrowserWindow, "Form", rLayout)
        IsClosable = True
    End Sub

    ''' <summary>
    ''' True blocks the rest of the window while the form is shown.
    ''' </summary>
    Public Property Modal As Boolean
        Get
            Return mModal
        End Get
        Set(value As Boolean)
            mModal = value
            SetProperty("modal", value)
        End Set
    End Property

    ''' <summary>
    ''' True shows a maximise tool.
    ''' </summary>
    Public Property Maximizable As Boolean
        Get
            Return mMaximizable
        End Get
        Set(value As Boolean)
            mMaximizable = value
            SetProperty("maximizable", value)
        End Set
    End Property

    ''' <summary>
    ''' True keeps the form above other forms.
    ''' </summary>
    Public Property TopMost As Boolean
        Get
            Return mTopMost
        End Get
        Set(value As Boolean)
            mTopMost = value
            SetProperty("topMost", value)
        End Set
    End Property

    ''' <summary>
    ''' Result handed to the ShowDialog callback when the form closes (server-side only).
    ''' </summary>
    Public Property DialogResult As DialogResult
        Get
            Return mDialogResult
        End Get
        Set(value As DialogResult)
            mDialogResult = value
        End Set
    End Property

    ''' <summary>
    ''' Shows the form (modal when Modal is True).
    ''' </summary>
    Public Sub Show()
        CallMethod("show")
    End Sub

    ''' <summary>
    ''' Shows the form modal; rCallback (may be Nothing) gets DialogResult after the form closed.
    ''' </summary>
    Public Sub ShowDialog(rCallback As ModalFormClosed)
        mCallback = rCallback
        Modal = True
        CallMethod("show")
    End Sub

    ''' <summary>
    ''' Delivers DialogResult to the ShowDialog callback.
    ''' </summary>
    Friend Overrides Sub OnClosed()
        Dim lzCallback As ModalFormClosed = mCallback
        mCallback = Nothing
        If lzCallback IsNot Nothing Then lzCallback(Me, mDialogResult)
    End Sub

    ''' <summary>
    ''' Reads Activated (evtData "", the form came to the front, also sent after show); the
    ''' close tool's Close_Requested is WebPanel's (= Close()).
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Activated
                RaiseEvent Activated(Me, EventArgs.Empty)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
