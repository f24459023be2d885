''' <summary>
''' One row of a DataStore: its values as strings in column order, plus caller data that never
''' goes to the browser (Tag, UserData). A value sent to the browser as part of the store.
''' </summary>
Public Class DataStoreRow : Implements IClientValue

    Private ReadOnly mValues As List(Of String)
    Private mForeColor As Color = Color.Empty
    Private mUserData As UserDataCollection
    Private mStore As DataStore

    ''' <summary>
    ''' Creates a row from its values in column order.
    ''' </summary>
    Public Sub New(rValues As String())
        mValues = New List(Of String)(rValues)
    End Sub

    ''' <summary>
    ''' Creates a row from its values in column order.
    ''' </summary>
    Public Sub New(rValues As List(Of String))
        mValues = New List(Of String)(rValues)
    End Sub

    ''' <summary>
    ''' Free caller data (the object the row shows).
    ''' </summary>
    Public Property Tag As Object

    ''' <summary>
    ''' Keyed caller data; reading a missing key gives Nothing.
    ''' </summary>
    Public ReadOnly Property UserData As UserDataCollection
        Get
            If mUserData Is Nothing Then mUserData = New UserDataCollection
            Return mUserData
        End Get
    End Property

    ''' <summary>
    ''' A copy of the values in column order.
    ''' </summary>
    Public Function GetValues() As List(Of String)
        Return New List(Of String)(mValues)
    End Function

    ''' <summary>
    ''' The value of column rIndex (0-based); "" when the row has fewer values.
    ''' </summary>
    Public Function GetValue(rIndex As Integer) As String
        If rIndex < 0 OrElse rIndex >= mValues.Count Then Return ""
        Return If(mValues(rIndex), "")
    End Function

    ''' <summary>
    ''' Sets the colour of the row's text; a grid showing the row shows the change.
    ''' </summary>
    Public Sub SetForeColor(rColour As Color)
        mForeColor = rColour
        If mStore IsNot Nothing Then mStore.NotifyRowChanged(Me)
    End Sub

    ''' <summary>
    ''' The store the row is in, Nothing while it is in none.
    ''' </summary>
    Friend Property Store As DataStore
        Get
            Return mStore
        End Get
        Set(value As DataStore)
            mStore = value
        End Set
    End Property

    ''' <summary>
    ''' The row's number in its store (given when it was added; 1 for the first).
    ''' </summary>
    Friend Property RowNumber As Integer

    ''' <summary>
    ''' The value of the store's key column ("" outside a store); a store without a key column
    ''' keys its rows "#" and their RowNumber, so a grid can still tell them apart.
    ''' </summary>
    Friend ReadOnly Property Key As String
        Get
            If mStore Is Nothing Then Return ""
            If mStore.KeyColumnIndex < 0 Then Return "#" & RowNumber
            Return GetValue(mStore.KeyColumnIndex)
        End Get
    End Property

    ''' <summary>
    ''' {key, values, color}; color is "" for the default text colour.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return New Dictionary(Of String, Object) From {
            {"key", Key},
            {"values", mValues},
            {"color", If(mForeColor.IsEmpty, "", CObj(mForeColor))}}
    End Function

End Class
