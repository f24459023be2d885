' Shows a set of CIs as a titled toolbar with a show-final-state checkbox above a
' UserControl_CisTabbedByType display. Items come from a session query, a key list or live
' objects; only the query route keeps the checkbox working. The control holds the full query
' results, the subset on display, and flags for whether final-state items are hidden and already
' fetched. Toggling the checkbox therefore re-queries once, reuses the stored results or filters
' them locally. Update notifications patch both collections and the tabbed display.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class UserControl_CiList
    Inherits WebContainer
    Implements IUpdateHandler

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)
        InitializeComponent()
    End Sub

    Private mzCiQuery As CIQuery
    Private mzQueryResults As LiveObjects
    Private mzDisplayedResults As LiveObjects
    ''' <summary>
    ''' True once the stored query results include final-state items, so showing them again needs no
    ''' new query.
    ''' </summary>
    Private mblnAlreadyHaveFinalStateItems As Boolean
    ''' <summary>
    ''' Records what is on screen before each toggle, and is flipped at the end of each toggle that
    ''' completes.
    ''' </summary>
    Private mblnHideItemsInFinalState As Boolean

    Friend WithEvents Toolbar As WebToolbar
    Friend WithEvents HeaderLabel As WebHtmlArea
    Friend WithEvents ShowFinalStateCheckbox As WebCheckBox
    Friend WithEvents TabbedCIDisplay As UserControl_CisTabbedByType

    Private Sub InitializeComponent()
        TabbedCIDisplay = New UserControl_CisTabbedByType(BrowserWindow)
        TabbedCIDisplay.Width = Width.Percentage(100)
        TabbedCIDisplay.Flex = 1

        Toolbar = New WebToolbar(BrowserWindow, LayoutType.hbox)
        Toolbar.Border = True

        HeaderLabel = New WebHtmlArea(BrowserWindow, False)
        HeaderLabel.UserClass = "weltavel-header-label"
        Toolbar.Controls.Add(HeaderLabel)

        ShowFinalStateCheckbox = New WebCheckBox(BrowserWindow)
        ShowFinalStateCheckbox.Text = "Show items in final state"
        ShowFinalStateCheckbox.Dock = DockArea.Right
        ShowFinalStateCheckbox.Margins = New Margin(5)
        Toolbar.Controls.Add(ShowFinalStateCheckbox)

        Controls.Add(Toolbar)
        Controls.Add(TabbedCIDisplay)
    End Sub

    Public Function Initialize(rzCiQuery As CIQuery, Optional rTitle As String = "") As Integer
        HeaderLabel.Html = rTitle

        mzCiQuery = rzCiQuery

        ' Both flags start from the query: a query that ignores final-state items starts with them
        ' hidden and not yet fetched, and the checkbox starts unchecked.
        mblnHideItemsInFinalState = mzCiQuery.IgnoreItemsInFinalState
        ShowFinalStateCheckbox.Checked = Not mblnHideItemsInFinalState
        mblnAlreadyHaveFinalStateItems = Not mzCiQuery.IgnoreItemsInFinalState

        Dim lrError As New ErrorInfo
        Dim lrc As Integer
        lrc = gzSession.Query(mzCiQuery, mzQueryResults, lrError)
        If (lrError.RC > RCEnum.Success) Then Form_ErrorDisplay.DisplayModal(BrowserWindow, lrError)
        If (lrc > RCEnum.WARNING) Then
            Return lrc
        End If

        'Hide this button if (1) we are already showing final state items, and (2) there are
        'no final state items in this query.
        ShowFinalStateCheckbox.Visible = mblnHideItemsInFinalState OrElse DoesItemListContainAnyFinalStateItems(mzQueryResults)

        ' Displayed and query results start as one object; UpdateHandler relies on this to avoid
        ' patching it twice.
        mzDisplayedResults = mzQueryResults
        TabbedCIDisplay.Initialise(mzDisplayedResults)
        Return lrc
    End Function

    Public Sub Initialize(rzCIandVersionIDs As KeyList, Optional rTitle As String = "")
        ' With no title the whole toolbar is hidden; with a title the checkbox is still hidden,
        ' since no query is stored to re-run.
        If rTitle = "" Then
            Me.Toolbar.Visible = False
        Else
            HeaderLabel.Html = rTitle

            Me.ShowFinalStateCheckbox.Visible = False ' PropertyGrid does not have caching that can handle it.
        End If
        TabbedCIDisplay.Initialise(rzCIandVersionIDs)
    End Sub

    Public Sub Initialize(rzCIs As LiveObjects, Optional rTitle As String = "")
        If rTitle = "" Then
            Me.Toolbar.Visible = False
        Else
            HeaderLabel.Html = rTitle

            Me.ShowFinalStateCheckbox.Visible = False    ' PropertyGrid does not have caching that can handle it.
        End If
        TabbedCIDisplay.Initialise(rzCIs)
    End Sub

    Private Sub ShowHideFinalStateButton_Click(sender As Object, e As EventArgs) Handles ShowFinalStateCheckbox.CheckChanged
        Try
            ' Trace from a query that ignores final items: the first check re-queries with them
            ' included and sets the fetched flag. Unchecking then filters the stored results
            ' locally, and checking again reuses the stored results without a query.
            If mblnHideItemsInFinalState Then
                If mblnAlreadyHaveFinalStateItems Then
                    mzDisplayedResults = mzQueryResults
                Else
                    Dim lrError As ErrorInfo
                    Dim lrc As Integer

                    ' The hide flag is True in this branch, so this sets the query to include
                    ' final-state items before it is re-run.
                    mzCiQuery.IgnoreItemsInFinalState = Not mblnHideItemsInFinalState
                    lrError = New ErrorInfo()
                    lrc = gzSession.Query(mzCiQuery, mzQueryResults, lrError)
                    If lrc > RCEnum.Success Then Form_ErrorDisplay.DisplayModal(BrowserWindow, lrError)
                    ' If the query fails here, the hide flag is not flipped, so the next change
                    ' retries from the same state.
                    If (lrc > RCEnum.WARNING) Then Exit Sub

                    mzDisplayedResults = mzQueryResults
                    mblnAlreadyHaveFinalStateItems = True

                    'Hide this button if (1) we are already hiding final state items, and (2) there are
                    'no final state items in this query.
                    ShowFinalStateCheckbox.Visible = DoesItemListContainAnyFinalStateItems(mzQueryResults)
                End If
            Else
                ' Hiding builds a new collection, so the stored query results keep every item for
                ' later reuse.
                mzDisplayedResults = New LiveObjects
                For Each lzCIObject As CIObject In mzQueryResults
                    Dim lstrStatus As String = lzCIObject.ToObjectSpec.Status

                    ' Items with no status are treated as not final and stay visible; only
                    ' non-empty statuses are looked up in the status cache.
                    If (lstrStatus = "") OrElse Not gzSession.Cache.Statuses(lstrStatus).IsFinal Then
                        mzDisplayedResults.Add(lzCIObject)
                    End If
                Next
            End If

            TabbedCIDisplay.Initialise(mzDisplayedResults)
            mblnHideItemsInFinalState = Not mblnHideItemsInFinalState

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Walks the stored query results and stops at the first item whose non-empty status is final
    ''' in the status cache; an empty list gives False.
    ''' </summary>
    Private Function DoesItemListContainAnyFinalStateItems(mzItems As LiveObjects) As Boolean
        Dim blnDoesContainFinalStateItems As Boolean = False
        For Each lzCIObject As CIObject In mzQueryResults
            Dim lstrStatus As String = lzCIObject.ToObjectSpec.Status

            If (lstrStatus <> "") AndAlso gzSession.Cache.Statuses(lstrStatus).IsFinal Then
                blnDoesContainFinalStateItems = True
                Exit For
            End If
        Next
        Return blnDoesContainFinalStateItems
    End Function

    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        If Not rstrObjID.StartsWith("CI") Then Exit Sub
        If (reAction = ObjectAction.Undefined) Then Exit Sub

        'Call update handlers for the TabbedCIDisplay component
        If TabbedCIDisplay.LiveObjects IsNot Nothing AndAlso TabbedCIDisplay.LiveObjects.Exists(rstrObjID) Then TabbedCIDisplay.ScreenedUpdateHandler(reAction, rstrObjID, DirectCast(rzAffectedObject, CIObject))

        'Behavior is the same for the QueryResults and DisplayedResults
        If (mzQueryResults IsNot Nothing AndAlso mzQueryResults.Exists(rstrObjID)) Then
            ' An existing entry is removed for every action and added back for Create and Update.
            ' IDs not already present are never added.
            mzQueryResults.Remove(rstrObjID)
            ' For example, an Update to a listed CI replaces its entry with the new object, while
            ' any other action only removes it.
            If (reAction = ObjectAction.Create OrElse reAction = ObjectAction.Update) Then mzQueryResults.Add(DirectCast(rzAffectedObject, CIObject))
        End If

        ' The identity check skips this step when both fields refer to one collection, which would
        ' otherwise be patched twice.
        If (mzDisplayedResults IsNot Nothing AndAlso mzDisplayedResults IsNot mzQueryResults AndAlso mzDisplayedResults.Exists(rstrObjID)) Then
            mzDisplayedResults.Remove(rstrObjID)
            If (reAction = ObjectAction.Create OrElse reAction = ObjectAction.Update) Then mzDisplayedResults.Add(DirectCast(rzAffectedObject, CIObject))
        End If
    End Sub

    Private Sub TabbedCIDisplay_CIObjectsSelected(rzCIObjects As LiveObjects) Handles TabbedCIDisplay.CIObjectsSelected
        Try
            ' Only a single selection opens a preview; multiple or empty selections do nothing
            ' here.
            If rzCIObjects.Count = 1 Then
                GetDesktop(BrowserWindow).PreviewItem(rzCIObjects.GetLiveObject(1).ObjectID)
            End If
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
End Class
