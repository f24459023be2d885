''' <summary>
''' A strip of WebTabItem (in Controls) without pages; the caller reacts to TabSelected.
''' </summary>
Public Class WebTabStrip : Inherits WebContainer

    Private mSelectedTab As WebTabItem

    ''' <summary>
    ''' The user selected another tab (Select does not raise it; callers act after Select).
    ''' </summary>
    Public Event TabSelected(sender As Object, selectedTab As WebTabItem)

    ''' <summary>
    ''' An empty tab strip.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, Optional rLayout As LayoutType = LayoutType.auto)
        MyBase.New(rBrowserWindow, "TabStrip", rLayout)
    End Sub

    ''' <summary>
    ''' The selected tab; Nothing when none is selected or it was removed.
    ''' </summary>
    Public ReadOnly Property SelectedTab As WebTabItem
        Get
            If mSelectedTab IsNot Nothing AndAlso Not Controls.Contains(mSelectedTab) Then mSelectedTab = Nothing
            Return mSelectedTab
        End Get
    End Property

    ''' <summary>
    ''' Marks rTab as the selected tab.
    ''' </summary>
    Public Sub [Select](rTab As WebTabItem)
        mSelectedTab = rTab
        SetProperty("selectedTab", If(rTab Is Nothing, Nothing, rTab.Id))
    End Sub

    ''' <summary>
    ''' Marks the tab at position rIndex (0-based) of Controls as selected.
    ''' </summary>
    Public Sub [Select](rIndex As Integer)
        [Select](DirectCast(Controls(rIndex), WebTabItem))
    End Sub

    ''' <summary>
    ''' Reads Tab_Selected with evtData = the Id of the WebTabItem the user clicked; raises
    ''' TabSelected.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Tab_Selected
                For Each lzControl As WebControl In Controls
                    If lzControl.Id = rData AndAlso TypeOf lzControl Is WebTabItem Then
                        mSelectedTab = DirectCast(lzControl, WebTabItem)
                        RaiseEvent TabSelected(Me, mSelectedTab)
                        Exit For
                    End If
                Next
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
