''' <summary>
''' A text box that filters the nodes of the WebTree it is the FilterControl of (client type
''' TreeFilter): the tree shows the nodes whose text contains the typed text, and their
''' ancestors.
''' </summary>
Public Class WebTreeFilter : Inherits WebControl

    Private mText As String = ""

    ''' <summary>
    ''' Creates the filter box.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "TreeFilter")
    End Sub

    ''' <summary>
    ''' The tree filtered (set by WebTree.FilterControl).
    ''' </summary>
    Friend Property Tree As WebTree

    ''' <summary>
    ''' Reads Input / PropertyChange / Enter_Pressed (evtData: the whole filter text) and filters
    ''' the tree with it.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Input, EventType.PropertyChange, EventType.Enter_Pressed
                mText = If(rData, "")
                If Tree IsNot Nothing Then Tree.ApplyFilter(mText)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
