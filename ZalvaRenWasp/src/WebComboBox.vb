''' <summary>
''' Drop-down list. Items are sent to the browser as "items" [{key, text}, ...]; the selection as
''' "value" (the selected key, or null).
''' </summary>
Public Class WebComboBox : Inherits WebFormControl

    Private mItems As New List(Of ComboBoxListItem)
    Private mSelectedItem As ComboBoxListItem
    Private mText As String = ""
    Private mEditable As Boolean = True
    Private mRestricted As Boolean

    ''' <summary>
    ''' Another item was selected (by the user, SelectedItem or Select); not raised when the
    ''' selection is cleared.
    ''' </summary>
    Public Event SelectionChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' An empty list; rRestricted True limits the value to the list's items.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rRestricted As Boolean = True)
        MyBase.New(rBrowserWindow, "ComboBox")
        mRestricted = rRestricted
        SetProperty("restricted", rRestricted)
    End Sub

    ''' <summary>
    ''' The selected item (one of Items) or Nothing.
    ''' </summary>
    Public Property SelectedItem As ComboBoxListItem
        Get
            Return mSelectedItem
        End Get
        Set(value As ComboBoxListItem)
            SetProperty("value", If(value Is Nothing, Nothing, value.Key))
            ChangeSelection(value)
        End Set
    End Property

    ''' <summary>
    ''' Records the selection (its text becomes Text) and raises SelectionChanged when another
    ''' item was selected.
    ''' </summary>
    Private Sub ChangeSelection(rItem As ComboBoxListItem)
        If rItem IsNot Nothing Then mText = rItem.Text
        If rItem Is mSelectedItem Then Exit Sub
        mSelectedItem = rItem
        If rItem IsNot Nothing Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The entries in display order.
    ''' </summary>
    Public ReadOnly Property Items As List(Of ComboBoxListItem)
        Get
            Return mItems
        End Get
    End Property

    ''' <summary>
    ''' Text in the box: the selected item's text, or what the user typed.
    ''' </summary>
    Public Property Text As String
        Get
            Return mText
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mText = value
            If mSelectedItem IsNot Nothing AndAlso mSelectedItem.Text <> value Then mSelectedItem = Nothing
            SetProperty("text", value)
        End Set
    End Property

    ''' <summary>
    ''' False stops typing in the box (choose from the list only).
    ''' </summary>
    Public Property Editable As Boolean
        Get
            Return mEditable
        End Get
        Set(value As Boolean)
            mEditable = value
            SetProperty("editable", value)
        End Set
    End Property

    ''' <summary>
    ''' Adds an entry and returns it.
    ''' </summary>
    Public Function AddItem(rKey As String, rText As String, Optional rTag As Object = Nothing) As ComboBoxListItem
        Dim lzItem As New ComboBoxListItem(rKey, rText, rTag)
        AddItem(lzItem)
        Return lzItem
    End Function

    ''' <summary>
    ''' Adds rItem.
    ''' </summary>
    Public Sub AddItem(rItem As ComboBoxListItem)
        mItems.Add(rItem)
        SendItems()
    End Sub

    ''' <summary>
    ''' Removes the entry with key rKey (clearing the selection if it was selected).
    ''' </summary>
    Public Sub RemoveItem(rKey As String)
        Dim lzItem As ComboBoxListItem = FindItem(rKey)
        If lzItem Is Nothing Then Exit Sub
        mItems.Remove(lzItem)
        If lzItem Is mSelectedItem Then
            mSelectedItem = Nothing
            mText = ""
        End If
        SendItems()
    End Sub

    ''' <summary>
    ''' Removes all entries and the selection.
    ''' </summary>
    Public Sub ClearItems()
        mItems.Clear()
        mSelectedItem = Nothing
        mText = ""
        SendItems()
    End Sub

    ''' <summary>
    ''' The entry with key rKey, Nothing when absent.
    ''' </summary>
    Public Function FindItem(rKey As String) As ComboBoxListItem
        For Each lzItem As ComboBoxListItem In mItems
            If lzItem.Key = rKey Then Return lzItem
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The entry with key rKey, Nothing when absent.
    ''' </summary>
    Public Function GetItem(rKey As String) As ComboBoxListItem
        Return FindItem(rKey)
    End Function

    ''' <summary>
    ''' True when an entry has key rKey.
    ''' </summary>
    Public Function Exists(rKey As String) As Boolean
        Return FindItem(rKey) IsNot Nothing
    End Function

    ''' <summary>
    ''' Selects the entry at position rIndex (0-based).
    ''' </summary>
    Public Sub [Select](rIndex As Integer)
        SelectedItem = mItems(rIndex)
    End Sub

    ''' <summary>
    ''' Selects the entry with key rKey; an absent key leaves the selection as it is.
    ''' </summary>
    Public Sub [Select](rKey As String)
        Dim lzItem As ComboBoxListItem = FindItem(rKey)
        If lzItem IsNot Nothing Then SelectedItem = lzItem
    End Sub

    ''' <summary>
    ''' Orders the entries by text (case-insensitive).
    ''' </summary>
    Public Sub Sort(Optional rOrder As SortOrder = SortOrder.ASC)
        Dim lzSorted As List(Of ComboBoxListItem)
        If rOrder = SortOrder.DESC Then
            lzSorted = mItems.OrderByDescending(Function(i) i.Text, StringComparer.CurrentCultureIgnoreCase).ToList
        Else
            lzSorted = mItems.OrderBy(Function(i) i.Text, StringComparer.CurrentCultureIgnoreCase).ToList
        End If
        mItems.Clear()
        mItems.AddRange(lzSorted)
        SendItems()
    End Sub

    ''' <summary>
    ''' Sends the entries as "items" [{key, text}, ...] and the selected key as "value".
    ''' </summary>
    Private Sub SendItems()
        Dim lzList As New List(Of Object)
        For Each lzItem As ComboBoxListItem In mItems
            lzList.Add(New Dictionary(Of String, Object) From {{"key", lzItem.Key}, {"text", lzItem.Text}})
        Next
        SetProperty("items", lzList)
        SetProperty("value", If(mSelectedItem Is Nothing, Nothing, mSelectedItem.Key))
    End Sub

    ''' <summary>
    ''' Reads Selection_Changed (evtData = JSON array with the selected key, [] for none; raises
    ''' SelectionChanged) and Input / PropertyChange (evtData = the text typed in an editable box);
    ''' Enter / Leave (evtData ignored) go to WebFormControl.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Selection_Changed
                Dim lzKeys As List(Of Object) = TryCast(Json.Decode(rData), List(Of Object))
                If lzKeys Is Nothing OrElse lzKeys.Count = 0 Then
                    mSelectedItem = Nothing
                Else
                    ChangeSelection(FindItem(CStr(lzKeys(0))))
                End If
            Case EventType.Input, EventType.PropertyChange
                TypedText(rData)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

    ''' <summary>
    ''' Text reported by the browser: a text differing from the selected item's clears the
    ''' selection (a typed-in value).
    ''' </summary>
    Private Sub TypedText(rText As String)
        mText = If(rText, "")
        If mSelectedItem IsNot Nothing AndAlso mSelectedItem.Text <> mText Then mSelectedItem = Nothing
    End Sub

End Class
