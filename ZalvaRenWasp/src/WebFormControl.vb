''' <summary>
''' Labelled input field base. The browser sends Enter when the field gets focus and Leave when
''' it loses it (text fields send their text with Leave).
''' </summary>
Public Class WebFormControl : Inherits WebControl : Implements IFocussable

    Private mReadOnly As Boolean
    Private mLabel As String = ""
    Private mLabelWidth As Width
    Private mFieldStyle As String = ""
    Private mCue As String = ""
    Private mMaxLength As Integer

    ''' <summary>
    ''' The field got the focus.
    ''' </summary>
    Public Event Enter(sender As Object, e As EventArgs) Implements IFocussable.Enter
    ''' <summary>
    ''' The field lost the focus (its value is up to date on the server).
    ''' </summary>
    Public Event Leave(sender As Object, e As EventArgs) Implements IFocussable.Leave

    ''' <summary>
    ''' Creates the field; rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
    End Sub

    ''' <summary>
    ''' True shows the value but stops the user changing it.
    ''' </summary>
    Public Property [ReadOnly] As Boolean
        Get
            Return mReadOnly
        End Get
        Set(value As Boolean)
            mReadOnly = value
            SetProperty("readOnly", value)
        End Set
    End Property

    ''' <summary>
    ''' Label text shown before the field ("" = no label).
    ''' </summary>
    Public Property Label As String
        Get
            Return mLabel
        End Get
        Set(value As String)
            mLabel = value
            SetProperty("label", value)
        End Set
    End Property

    ''' <summary>
    ''' Width of the label.
    ''' </summary>
    Public Property LabelWidth As Width
        Get
            Return mLabelWidth
        End Get
        Set(value As Width)
            mLabelWidth = value
            SetProperty("labelWidth", value)
        End Set
    End Property

    ''' <summary>
    ''' Inline CSS of the input element itself (colours).
    ''' </summary>
    Public Property FieldStyle As String
        Get
            Return mFieldStyle
        End Get
        Set(value As String)
            mFieldStyle = value
            SetProperty("fieldStyle", value)
        End Set
    End Property

    ''' <summary>
    ''' Placeholder text shown while the field is empty.
    ''' </summary>
    Public Property Cue As String
        Get
            Return mCue
        End Get
        Set(value As String)
            mCue = value
            SetProperty("cue", value)
        End Set
    End Property

    ''' <summary>
    ''' Maximum number of characters (0 = no limit); used by text fields.
    ''' </summary>
    Public Property MaxLength As Integer
        Get
            Return mMaxLength
        End Get
        Set(value As Integer)
            mMaxLength = value
            SetProperty("maxLength", value)
        End Set
    End Property

    ''' <summary>
    ''' Reads Enter and Leave (evtData: the field's value, read by the derived field before this
    ''' runs) and raises Enter / Leave.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Enter
                RaiseEvent Enter(Me, EventArgs.Empty)
            Case EventType.Leave
                RaiseEvent Leave(Me, EventArgs.Empty)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
