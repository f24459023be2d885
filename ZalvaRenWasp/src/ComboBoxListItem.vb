''' <summary>
''' One entry of a WebComboBox: key (sent back by the browser), display text and caller data.
''' </summary>
Public Class ComboBoxListItem

    Private mKey As String
    Private mText As String
    Private mTag As Object

    ''' <summary>
    ''' An entry with key rKey showing rText; rTag is free caller data.
    ''' </summary>
    Public Sub New(rKey As String, rText As String, rTag As Object)
        mKey = If(rKey, "")
        mText = If(rText, "")
        mTag = rTag
    End Sub

    ''' <summary>
    ''' Key of the entry (unique in its list).
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return mKey
        End Get
    End Property

    ''' <summary>
    ''' Text shown for the entry.
    ''' </summary>
    Public ReadOnly Property Text As String
        Get
            Return mText
        End Get
    End Property

    ''' <summary>
    ''' Caller data of the entry.
    ''' </summary>
    Public ReadOnly Property Tag As Object
        Get
            Return mTag
        End Get
    End Property

End Class
