''' <summary>
''' A group of radio options (WebRadioButtonItem in Controls); the browser shows the option whose
''' key is "value" as selected.
''' </summary>
Public Class WebRadioButtonSet : Inherits WebItemSet

    Private mSelectedItem As WebRadioButtonItem

    ''' <summary>
    ''' Another option was selected (by the user, SelectedItem or Select).
    ''' </summary>
    Public Event SelectionChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An empty set.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "RadioButtonSet")
    End Sub

    ''' <summary>
    ''' The options as WebRadioButtonItem, in display order (a new list each call).
    ''' </summary>
    Public ReadOnly Property Items As List(Of WebRadioButtonItem)
        Get
            Return Controls.OfType(Of WebRadioButtonItem).ToList
        End Get
    End Property

    ''' <summary>
    ''' The selected option, Nothing when none.
    ''' </summary>
    Public Property SelectedItem As WebRadioButtonItem
        Get
            If mSelectedItem IsNot Nothing AndAlso Not Controls.Contains(mSelectedItem) Then mSelectedItem = Nothing
            Return mSelectedItem
        End Get
        Set(value As WebRadioButtonItem)
            SetProperty("value", If(value Is Nothing, Nothing, value.Key))
            ChangeSelection(value)
        End Set
    End Property

    ''' <summary>
    ''' Records the selection and raises SelectionChanged when another option was selected.
    ''' </summary>
    Private Sub ChangeSelection(rItem As WebRadioButtonItem)
        If rItem Is mSelectedItem Then Exit Sub
        mSelectedItem = rItem
        If rItem IsNot Nothing Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Adds an option in radio group rGroupName with key rKey and caption rText; returns it.
    ''' </summary>
    Public Function AddItem(rGroupName As String, rKey As String, rText As String) As WebRadioButtonItem
        Dim lzItem As New WebRadioButtonItem(BrowserWindow, rGroupName, rKey, rText)
        Controls.Add(lzItem)
        Return lzItem
    End Function

    ''' <summary>
    ''' Selects the option at position rIndex (0-based).
    ''' </summary>
    Public Sub [Select](rIndex As Integer)
        SelectedItem = Items()(rIndex)
    End Sub

    ''' <summary>
    ''' Selects the option with key rKey (none when absent).
    ''' </summary>
    Public Sub [Select](rKey As String)
        SelectedItem = FindItem(rKey)
    End Sub

    ''' <summary>
    ''' The option with key rKey, Nothing when absent.
    ''' </summary>
    Private Function FindItem(rKey As String) As WebRadioButtonItem
        For Each lzItem As WebRadioButtonItem In Items
            If lzItem.Key = rKey Then Return lzItem
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads Selection_Changed (evtData = JSON array with the selected option's key); raises
    ''' SelectionChanged.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Selection_Changed
                Dim lzKeys As List(Of Object) = TryCast(Json.Decode(rData), List(Of Object))
                If lzKeys IsNot Nothing AndAlso lzKeys.Count > 0 Then ChangeSelection(FindItem(CStr(lzKeys(0))))
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
