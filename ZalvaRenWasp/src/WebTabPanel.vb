''' <summary>
''' Tab container: each panel in Controls is a page, its Title the tab caption. The first page
''' added is selected; when the selected page is removed its neighbour is selected.
''' </summary>
Public Class WebTabPanel : Inherits WebPanel

    Private mSelectedTab As WebContainerPanelControl

    ''' <summary>
    ''' A different page became the selected one (by the user, Select or SelectedTab).
    ''' </summary>
    Public Event TabSelected(sender As Object, tab As WebContainerPanelControl)

    ''' <summary>
    ''' An empty tab panel.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "TabPanel", LayoutType.card)
    End Sub

    ''' <summary>
    ''' The page shown; Nothing when there is none.
    ''' </summary>
    Public Property SelectedTab As WebContainerPanelControl
        Get
            If mSelectedTab IsNot Nothing AndAlso Not Controls.Contains(mSelectedTab) Then mSelectedTab = Nothing
            Return mSelectedTab
        End Get
        Set(value As WebContainerPanelControl)
            [Select](value)
        End Set
    End Property

    ''' <summary>
    ''' Shows page rTab; raises TabSelected when the selection changed.
    ''' </summary>
    Public Sub [Select](rTab As WebContainerPanelControl)
        If rTab Is SelectedTab Then Exit Sub
        mSelectedTab = rTab
        SetProperty("selectedTab", If(rTab Is Nothing, Nothing, rTab.Id))
        RaiseEvent TabSelected(Me, rTab)
    End Sub

    ''' <summary>
    ''' Shows the page at position rIndex (0-based) of Controls.
    ''' </summary>
    Public Sub [Select](rIndex As Integer)
        [Select](DirectCast(Controls(rIndex), WebContainerPanelControl))
    End Sub

    ''' <summary>
    ''' The first page added becomes the selected one.
    ''' </summary>
    Friend Overrides Sub OnControlAdded(rControl As WebControl)
        If SelectedTab Is Nothing AndAlso TypeOf rControl Is WebContainerPanelControl Then
            [Select](DirectCast(rControl, WebContainerPanelControl))
        End If
    End Sub

    ''' <summary>
    ''' Removing the selected page selects the page now at its position (or the last page).
    ''' </summary>
    Friend Overrides Sub OnControlRemoved(rControl As WebControl, rIndex As Integer)
        If IsDisposing OrElse rControl IsNot mSelectedTab Then Exit Sub
        mSelectedTab = Nothing
        If Controls.Count = 0 Then
            SetProperty("selectedTab", Nothing)
            Exit Sub
        End If
        Dim lzNext As WebControl = Controls(Math.Min(rIndex, Controls.Count - 1))
        If TypeOf lzNext Is WebContainerPanelControl Then [Select](DirectCast(lzNext, WebContainerPanelControl))
    End Sub

    ''' <summary>
    ''' Reads Tab_Selected with evtData = the Id of the page the user selected; raises TabSelected.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Tab_Selected
                For Each lzControl As WebControl In Controls
                    If lzControl.Id = rData AndAlso TypeOf lzControl Is WebContainerPanelControl Then
                        If lzControl IsNot mSelectedTab Then
                            mSelectedTab = DirectCast(lzControl, WebContainerPanelControl)
                            RaiseEvent TabSelected(Me, mSelectedTab)
                        End If
                        Exit For
                    End If
                Next
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
