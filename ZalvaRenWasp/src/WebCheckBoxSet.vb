''' <summary>
''' A list of WebCheckBoxItem, added through Controls.
''' </summary>
Public Class WebCheckBoxSet : Inherits WebItemSet

    ''' <summary>
    ''' One of the items' tick changed; e.Item is that item.
    ''' </summary>
    Public Event ItemCheckChanged(sender As Object, e As CheckBoxSetEventArgs)

    ''' <summary>
    ''' An empty set.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "CheckBoxSet")
    End Sub

    ''' <summary>
    ''' The item with key rKey, Nothing when absent.
    ''' </summary>
    Public Function FindItem(rKey As String) As WebCheckBoxItem
        For Each lzControl As WebControl In Controls
            If TypeOf lzControl Is WebCheckBoxItem AndAlso DirectCast(lzControl, WebCheckBoxItem).Key = rKey Then Return DirectCast(lzControl, WebCheckBoxItem)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The ticked items, in display order.
    ''' </summary>
    Public ReadOnly Property CheckedItems As List(Of WebCheckBoxItem)
        Get
            Return Controls.OfType(Of WebCheckBoxItem).Where(Function(i) i.Checked).ToList
        End Get
    End Property

    ''' <summary>
    ''' Called by an item whose tick changed.
    ''' </summary>
    Friend Sub OnItemCheckChanged(rItem As WebCheckBoxItem)
        RaiseEvent ItemCheckChanged(Me, New CheckBoxSetEventArgs(rItem))
    End Sub

End Class
