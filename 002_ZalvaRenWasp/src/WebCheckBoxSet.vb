''' <summary>
''' A list of WebCheckBoxItem, added through Controls.
''' </summary>
Public Class WebCheckBoxSet : Inherits WebFormControl

    Private mControls As WebControlCollection

    ''' <summary>
    ''' One of the items' tick changed; e.Item is that item.
    ''' </summary>
    Public Event ItemCheckChanged(sender As Object, e As CheckBoxSetEventArgs)

    ''' <summary>
    ''' An empty set.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "CheckBoxSet")
        mControls = New WebControlCollection(Me)
    End Sub

    ''' <summary>
    ''' The items (WebCheckBoxItem), in display order.
    ''' </summary>
    Public ReadOnly Property Controls As WebControlCollection
        Get
            Return mControls
        End Get
    End Property

    ''' <summary>
    ''' The item with key rKey, Nothing when absent.
    ''' </summary>
    Public Function FindItem(rKey As String) As WebCheckBoxItem
        For Each lzControl As WebControl In mControls
            If TypeOf lzControl Is WebCheckBoxItem AndAlso DirectCast(lzControl, WebCheckBoxItem).Key = rKey Then Return DirectCast(lzControl, WebCheckBoxItem)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The ticked items, in display order.
    ''' </summary>
    Public ReadOnly Property CheckedItems As List(Of WebCheckBoxItem)
        Get
            Return mControls.OfType(Of WebCheckBoxItem).Where(Function(i) i.Checked).ToList
        End Get
    End Property

    ''' <summary>
    ''' Called by an item whose tick changed.
    ''' </summary>
    Friend Sub OnItemCheckChanged(rItem As WebCheckBoxItem)
        RaiseEvent ItemCheckChanged(Me, New CheckBoxSetEventArgs(rItem))
    End Sub

    ''' <summary>
    ''' Disposes the items first, then the set.
    ''' </summary>
    Public Overrides Sub Dispose()
        For Each lzControl As WebControl In mControls.ToArray
            lzControl.Dispose()
        Next
        MyBase.Dispose()
    End Sub

End Class
