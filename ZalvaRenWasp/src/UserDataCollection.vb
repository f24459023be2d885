''' <summary>
''' Free keyed data that callers keep on a session, window or component. Reading a key that is
''' not there gives Nothing instead of throwing.
''' </summary>
Public Class UserDataCollection : Inherits Dictionary(Of String, Object)

    ''' <summary>
    ''' The value stored under rKey, or Nothing when there is none; setting adds or replaces it.
    ''' </summary>
    Default Public Shadows Property Item(rKey As String) As Object
        Get
            Dim lValue As Object = Nothing
            If MyBase.TryGetValue(rKey, lValue) Then Return lValue
            Return Nothing
        End Get
        Set(value As Object)
            MyBase.Item(rKey) = value
        End Set
    End Property

    ''' <summary>
    ''' The value stored under rKey, or Nothing when there is none.
    ''' </summary>
    Public Function [Get](rKey As String) As Object
        Return Me.Item(rKey)
    End Function

End Class
