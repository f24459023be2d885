''' <summary>
''' The children of a container (or the root controls of a window). Add/Insert/Remove/Clear keep
''' each child's Parent and queue the owner's "add" [childId, index] / "detach" [childId] calls
''' (window owner: "addRoot" [childId] / "detachRoot" [childId] on id ""). Indexes are 0-based.
''' </summary>
Public Class WebControlCollection : Inherits List(Of WebControl)

    Private mOwner As Object

    ''' <summary>
    ''' rOwner is the WebComponent (container, check box set, radio button set) or the
    ''' WebBrowserWindow whose children this collection holds.
    ''' </summary>
    Friend Sub New(rOwner As Object)
        mOwner = rOwner
    End Sub

    ''' <summary>
    ''' Appends rControl (taking it out of any collection it is in) and shows it in the owner.
    ''' </summary>
    Public Shadows Sub Add(rControl As WebControl)
        Insert(Count, rControl)
    End Sub

    ''' <summary>
    ''' Inserts rControl at rIndex (taking it out of any collection it is in first; the browser
    ''' moves the element).
    ''' </summary>
    Public Shadows Sub Insert(rIndex As Integer, rControl As WebControl)
        Dim lzOld As WebControlCollection = CollectionOf(rControl)
        If lzOld IsNot Nothing Then
            Dim intOld As Integer = lzOld.IndexOf(rControl)
            lzOld.Forget(rControl)
            If lzOld Is Me AndAlso intOld < rIndex Then rIndex -= 1
        End If
        MyBase.Insert(rIndex, rControl)
        If TypeOf mOwner Is WebBrowserWindow Then
            rControl.SetParent(Nothing)
            DirectCast(mOwner, WebBrowserWindow).QueueCommand(New ClientCommand("call", "", "addRoot", Json.Encode(New Object() {rControl.Id})))
        Else
            rControl.SetParent(DirectCast(mOwner, WebComponent))
            DirectCast(mOwner, WebComponent).CallMethod("add", rControl.Id, rIndex)
            If TypeOf mOwner Is WebContainer Then DirectCast(mOwner, WebContainer).OnControlAdded(rControl)
        End If
    End Sub

    ''' <summary>
    ''' Takes rControl out of the owner (it stays alive and may be added again); False when it
    ''' was not in this collection.
    ''' </summary>
    Public Shadows Function Remove(rControl As WebControl) As Boolean
        If Not Contains(rControl) Then Return False
        Dim intIndex As Integer = IndexOf(rControl)
        MyBase.Remove(rControl)
        rControl.SetParent(Nothing)
        If TypeOf mOwner Is WebBrowserWindow Then
            DirectCast(mOwner, WebBrowserWindow).QueueCommand(New ClientCommand("call", "", "detachRoot", Json.Encode(New Object() {rControl.Id})))
        Else
            DirectCast(mOwner, WebComponent).CallMethod("detach", rControl.Id)
            If TypeOf mOwner Is WebContainer Then DirectCast(mOwner, WebContainer).OnControlRemoved(rControl, intIndex)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Takes every child out of the owner without disposing it.
    ''' </summary>
    Public Shadows Sub Clear()
        Clear(False)
    End Sub

    ''' <summary>
    ''' Takes every child out of the owner; rDispose True also disposes each child (removes it
    ''' and its own children from the window).
    ''' </summary>
    Public Shadows Sub Clear(rDispose As Boolean)
        For Each lzControl As WebControl In MyBase.ToArray
            If rDispose Then
                lzControl.Dispose()
            Else
                Remove(lzControl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops rControl from the list without a browser command (the control is being disposed or
    ''' moved by a following add).
    ''' </summary>
    Friend Sub Forget(rControl As WebControl)
        Dim intIndex As Integer = IndexOf(rControl)
        If intIndex < 0 Then Exit Sub
        MyBase.RemoveAt(intIndex)
        rControl.SetParent(Nothing)
        If TypeOf mOwner Is WebContainer Then DirectCast(mOwner, WebContainer).OnControlRemoved(rControl, intIndex)
    End Sub

    ''' <summary>
    ''' The collection rControl is in now (its parent's Controls, or its window's root Controls);
    ''' Nothing when it is in none.
    ''' </summary>
    Friend Shared Function CollectionOf(rControl As WebControl) As WebControlCollection
        Dim lzParent As WebComponent = rControl.Parent
        If TypeOf lzParent Is WebContainer Then Return DirectCast(lzParent, WebContainer).Controls
        If TypeOf lzParent Is WebItemSet Then Return DirectCast(lzParent, WebItemSet).Controls
        If lzParent Is Nothing AndAlso rControl.BrowserWindow IsNot Nothing AndAlso rControl.BrowserWindow.Controls.Contains(rControl) Then
            Return rControl.BrowserWindow.Controls
        End If
        Return Nothing
    End Function

End Class
