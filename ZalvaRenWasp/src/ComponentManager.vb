''' <summary>
''' The components of one browser window by Id; NotifyEvent finds an event's component here.
''' </summary>
Public Class ComponentManager

    Private ReadOnly mComponents As New Dictionary(Of String, WebComponent)
    Private mLastId As Integer

    ''' <summary>
    ''' Every live component of the window by Id.
    ''' </summary>
    Public ReadOnly Property Components As Dictionary(Of String, WebComponent)
        Get
            Return mComponents
        End Get
    End Property

    ''' <summary>
    ''' A new Id unique in the window: "c" and a counter.
    ''' </summary>
    Friend Function NewId() As String
        mLastId += 1
        Return "c" & mLastId
    End Function

    Friend Sub Add(rComponent As WebComponent)
        mComponents(rComponent.Id) = rComponent
    End Sub

    Friend Sub Remove(rComponent As WebComponent)
        mComponents.Remove(rComponent.Id)
    End Sub

    ''' <summary>
    ''' The component with rId, or Nothing.
    ''' </summary>
    Friend Function Find(rId As String) As WebComponent
        Dim lComponent As WebComponent = Nothing
        mComponents.TryGetValue(rId, lComponent)
        Return lComponent
    End Function

End Class
