''' <summary>
''' The entries of a WebContextMenu. Add/Remove/Clear keep each entry's Parent (the menu) and
''' queue the menu's "add" [entryId, index] / "detach" [entryId] calls. Indexes are 0-based.
''' </summary>
Public Class WebMenuComponentList : Inherits List(Of WebMenuComponent)

    Private ReadOnly mOwner As WebContextMenu

    ''' <summary>
    ''' The entries of rOwner.
    ''' </summary>
    Friend Sub New(rOwner As WebContextMenu)
        mOwner = rOwner
    End Sub

    ''' <summary>
    ''' Appends rItems in order, taking each out of any menu it is in first (the browser moves
    ''' the element).
    ''' </summary>
    Public Shadows Sub Add(ParamArray rItems As WebMenuComponent())
        For Each lzItem As WebMenuComponent In rItems
            Dim lzOldMenu As WebContextMenu = TryCast(lzItem.Parent, WebContextMenu)
            If lzOldMenu IsNot Nothing Then lzOldMenu.Items.Forget(lzItem)
            MyBase.Add(lzItem)
            lzItem.SetParent(mOwner)
            mOwner.CallMethod("add", lzItem.Id, Count - 1)
        Next
    End Sub

    ''' <summary>
    ''' Takes rItem out of the menu (it stays alive and may be added again); False when it was
    ''' not in this menu.
    ''' </summary>
    Public Shadows Function Remove(rItem As WebMenuComponent) As Boolean
        If Not MyBase.Remove(rItem) Then Return False
        rItem.SetParent(Nothing)
        mOwner.CallMethod("detach", rItem.Id)
        Return True
    End Function

    ''' <summary>
    ''' Takes every entry out of the menu; rDispose True also disposes each (and its submenu).
    ''' </summary>
    Public Shadows Sub Clear(rDispose As Boolean)
        For Each lzItem As WebMenuComponent In MyBase.ToArray
            If rDispose Then
                lzItem.Dispose()
            Else
                Remove(lzItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops rItem from the list without a browser command (it is being disposed or moved by a
    ''' following add).
    ''' </summary>
    Friend Sub Forget(rItem As WebMenuComponent)
        If MyBase.Remove(rItem) Then rItem.SetParent(Nothing)
    End Sub

End Class
