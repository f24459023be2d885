' Shows every version of one item as a network diagram inside a desktop tab panel, optionally
' highlighting one chosen version. Initialise finds the item from either its own ID or a version
' ID, adds it to the recent items list, calls Draw and then sets the panel URL. Draw queries the
' versions, sorts them by version name into mzCIVs, builds one node per version coloured by its
' status, joins nodes through history links and passes them to the diagram. UpdateHandler redraws
' when a shown version changes or is deleted, and the context menu class below acts on the
' selected nodes. Return codes above 4 count as failure; 4 or less lets the caller carry on.
Imports System.Drawing
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp

Public Class TabPanel_VersionPedigree
    Inherits DesktopTabPanel
    Implements IUpdateHandler
    ''' <summary>
    ''' Upper-cased ID of the item whose versions are drawn; used by the query, the update filter
    ''' and the URL.
    ''' </summary>
    Private mObjectId As String = ""
    ''' <summary>
    ''' Upper-cased ID of the version to highlight, or empty when none is chosen.
    ''' </summary>
    Private mSelectedVersionId As String = ""
    ''' <summary>
    ''' Versions from the last successful Draw, in version name order; UpdateHandler checks
    ''' deletions against it and Draw uses it to filter predecessor links.
    ''' </summary>
    Private mzCIVs As New LiveObjects
    Private PedigreeContextMenu As VersionPedigreeContextMenu

    Friend WithEvents Toolbar As WebToolbar
    Friend WithEvents HeaderLabel As WebHtmlArea
    Friend WithEvents Diagram As NetworkDiagram

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.auto, "/")
        Me.InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Scrollable = True
        IconCls = "weltavel-icon-versionPedigree"
        ClickEventEnabled = True
        Toolbar = New WebToolbar(BrowserWindow, LayoutType.hbox)
        Toolbar.UI = "toolbar-tabpanels"
        Controls.Add(Toolbar)
        HeaderLabel = New WebHtmlArea(BrowserWindow, False)
        HeaderLabel.UserClass = "weltavel-header-label"
        Toolbar.Controls.Add(HeaderLabel)

        PedigreeContextMenu = New VersionPedigreeContextMenu(BrowserWindow)

        AddHandler PedigreeContextMenu.Before_Dropdown, AddressOf VersionPedigreeContextMenuPopup
        Diagram = New NetworkDiagram(BrowserWindow)
        Diagram.MultiSelect = True ' It is possible to have multiple versions selected
        Diagram.BoxRadius = 4
        Diagram.ContextMenu = PedigreeContextMenu
        Controls.Add(Diagram)
    End Sub

    ''' <summary>
    ''' A CIStem ID is taken as the item itself; any other ID is taken as a version to select, and
    ''' Initialise then looks up its item.
    ''' </summary>
    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rCIStemID_or_VersionID As String) As TabPanel_VersionPedigree
        If rCIStemID_or_VersionID.GetWeltavelObjectTypeFromObjectId = WeltavelObjectType.CIStem Then
            Return GetInitialisedControl(rBrowserWindow, rCIStemID:=rCIStemID_or_VersionID, rSelectedVersionID:="")
        Else
            Return GetInitialisedControl(rBrowserWindow, rCIStemID:="", rSelectedVersionID:=rCIStemID_or_VersionID)
        End If
    End Function

    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rCIStemID As String, rSelectedVersionID As String) As TabPanel_VersionPedigree
        Dim lintResponse As Integer
        Dim lnew As New TabPanel_VersionPedigree(rBrowserWindow)
        lintResponse = lnew.Initialise(rCIStemID, rSelectedVersionID)
        ' Only results above 4 discard the panel, so a result of 4 from Draw (no versions to draw)
        ' still returns a usable panel.
        If lintResponse > 4 Then
            Return Nothing
        Else
            Return lnew
        End If
    End Function

    ''' <summary>
    ''' Must be called when the control is first instantiated
    ''' </summary>
    ''' <param name="rCIStemID">THe ID of the item for which all versions are displayed</param>
    ''' <param name="rSelectedVersionID">ID of the selected version - if any</param>
    ''' <returns>Standard control return value - 0 for OK</returns>
    Private Function Initialise(rCIStemID As String, rSelectedVersionID As String) As Integer
        Dim lintResponse As Integer

        ' Both IDs are upper-cased so that later comparisons with query results and node IDs share
        ' one case; the URL lower-cases them again.
        mObjectId = rCIStemID.ToUpper
        mSelectedVersionId = rSelectedVersionID.ToUpper
        If mObjectId = "" Then
            ' With both IDs empty there is nothing to resolve, so 12 is returned without showing
            ' any message.
            If rSelectedVersionID = "" Then Return 12 ' Object ID not specified
            ' We are resurrecting this VersionPedigree view using a specific version ID
            Dim lzErrInfo As New ErrorInfo
            Dim lzCIObject As CIObject = Nothing
            ' The version is fetched only to learn which item it belongs to; a result from 1 to 4
            ' is shown to the user but does not stop the lookup.
            lintResponse = Globals.gzSession.GetCI(rSelectedVersionID, lzCIObject, lzErrInfo, ge_CIDetail.allAttributes, False, True, Nothing)
            If lintResponse > 0 Then
                Call Form_ErrorDisplay.DisplayModal(BrowserWindow, lzErrInfo)
                If lintResponse > 4 Then Return lintResponse
            End If
            mObjectId = CType(lzCIObject, CIVersion).CIStem
        End If
        ' The recent items entry is the selected version when there is one, otherwise the item.
        If mSelectedVersionId <> "" Then
            Globals.gzSession.RecentItemsList.Add(mSelectedVersionId)
        Else
            Globals.gzSession.RecentItemsList.Add(mObjectId)
        End If
        ' True asks Draw to centre the highlighted node; a result of 4 still lets the URL be set
        ' below.
        lintResponse = Draw(True)
        If lintResponse > 4 Then Return lintResponse

        ' For item ID "ABC" and no selected version this gives "/item/pedigree/abc/".
        SetUrl(String.Format("/item/pedigree/{0}/{1}", mObjectId.ToLower, mSelectedVersionId.ToLower))
        Return 0
    End Function

    Public Function Draw(rblnScrollHighlitNodeIntoView As Boolean) As Integer
        Dim lintResponse As Integer
        Dim lzCIStem As Common.CIStem
        Dim lcolCIStems As KeyedCollection
        Dim lzGridNodes As Dictionary(Of String, NetworkNode)
        Dim lzTargetNode As NetworkNode = Nothing

        ' Selects the versions whose item field equals mObjectId.
        Dim lzCond As New QueryCondition("FLD:A$CIVCIID", QueryCondition.QueryOperator.eqEqualTo, mObjectId)
        Dim lzQuery As New Common.CIQuery(CIObject.CIObjectType.CIVersion, ge_CIDetail.allAttributes, ge_CIDetail.basicAttributes, ge_CIDetail.None, lzCond, False, False, Nothing, False)
        Dim lzCIVs As LiveObjects = Nothing
        Dim lzErrInfo As New ErrorInfo
        lintResponse = Globals.gzSession.Query(lzQuery, lzCIVs, lzErrInfo)
        If lintResponse > 0 Then Call Form_ErrorDisplay.DisplayModal(BrowserWindow, lzErrInfo)
        If lintResponse > 4 Then Return lintResponse

        ' The result set must also hold the item object under mObjectId; without it the item is
        ' reported as missing and 8 is returned.
        If Not lzCIVs.Exists(mObjectId) Then
            Call Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG131(mObjectId))
            Return 8
        End If
        lzCIStem = lzCIVs.GetCIStem(mObjectId)
        ' The item is removed so that only versions remain; if none remain, or the item could not
        ' be read, 4 is returned after a "nothing to draw" message.
        lzCIVs.Remove(mObjectId)
        If lzCIStem Is Nothing OrElse lzCIVs.Count = 0 Then
            Call Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG027(If(lzCIStem IsNot Nothing, lzCIStem.CIName, mObjectId))) ' Nothing to draw
            Return 4
        End If

        Dim lstrItemSpec As String = Globals.GetColouredObjectSpec(lzCIStem.ToString, DisplayMode.Display)

        TitleHtml = lstrItemSpec & " Version Pedigree"
        TabTooltip = Title
        HeaderLabel.Html = "Version Pedigree for " & lstrItemSpec

        ' Versions are keyed by version name and sorted by that key, then copied into mzCIVs so
        ' the diagram gets them in name order.
        lcolCIStems = New KeyedCollection
        For lintIndex As Integer = 1 To lzCIVs.Count
            lcolCIStems.Add(lzCIVs.GetLiveObject(lintIndex), CType(lzCIVs.GetLiveObject(lintIndex), CIVersion).CIVersionName)
        Next
        lcolCIStems.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseSensitive, False)
        mzCIVs = New LiveObjects
        For lintIndex As Integer = 1 To lcolCIStems.Count
            mzCIVs.Add(CType(lcolCIStems(lintIndex), CIVersion))
        Next

        lzGridNodes = New Dictionary(Of String, NetworkNode)
        For Each lzCIVersion As CIVersion In mzCIVs
            ' The status comes from the session cache and sets both the node colour and the last
            ' line of its text.
            Dim lzStatus As Common.Status = Globals.gzSession.Cache.Statuses(lzCIVersion.CIStatus)
            ' Node text has three lines, for example "Server", "WEB-2" and "Live": type name, item
            ' name joined to version name with a hyphen, and status name.
            Dim lstrSecondLine As String = Globals.gzSession.Cache.CITypes(lzCIVersion.CIType).Name & vbNewLine &
                                            lzCIStem.CIName & "-" & lzCIVersion.CIVersionName & vbNewLine &
                                            lzStatus.Name
            Dim lzGridNode As New NetworkNode(lzCIVersion.ObjectID, lstrSecondLine)
            lzGridNode.DblClickMaskMessage = "Fetching item..."
            ' The CIVersion is kept on the node so the context menu and DefaultAction can read it
            ' back from the selection.
            lzGridNode.Tag = lzCIVersion
            ' A workflow status gives green whatever its final flag; otherwise a final status
            ' gives gray and any other status gives blue.
            Select Case lzStatus.IsWorkFlow
                Case True : lzGridNode.FillColour = Color.LightGreen
                Case Else
                    Select Case lzStatus.IsFinal
                        Case True : lzGridNode.FillColour = Color.LightGray
                        Case Else : lzGridNode.FillColour = Color.LightBlue
                    End Select
            End Select

            ' Only history targets that are among the drawn versions become predecessors, so no
            ' edge points at a node the diagram lacks.
            Dim lzLinks = lzCIVersion.LinkSets.GetLinkTargets("VLK:$HISTORY:F")
            For Each lstrCIVersionId As String In lzLinks
                If mzCIVs.Exists(lstrCIVersionId) Then
                    lzGridNode.Predecessors.Add(New NetworkNodePredecessor(lstrCIVersionId, Color.DarkGray, 1))
                End If
            Next
            lzGridNodes.Add(lzGridNode.ID, lzGridNode)
        Next

        lzTargetNode = Nothing
        ' A selected version that is not among the nodes leaves nothing highlighted and nothing to
        ' centre.
        If lzGridNodes.Keys.Contains(mSelectedVersionId) Then
            lzTargetNode = lzGridNodes.Item(mSelectedVersionId)
            lzTargetNode.Highlight = True
        End If

        Try
            Me.Diagram.Draw(lzGridNodes)
        Catch lexGrid As NetworkGrid.CircularReferenceException
            BrowserWindow.MsgBox("Circular Reference Error", "Unable to draw network diagram:" & vbNewLine & lexGrid.Message)
            Return 8
        End Try
        ' Redraws from UpdateHandler pass False so the view is not moved.
        If rblnScrollHighlitNodeIntoView AndAlso lzTargetNode IsNot Nothing Then Me.Diagram.CentreNode(lzTargetNode)

        Return 0 ' return success
    End Function

    Private Sub VersionPedigreeContextMenuPopup(sender As Object, e As BeforeDropdownEventArgs)
        ' The menu is rebuilt from the current selection each time it opens and cancelled when no
        ' item ends up visible.
        Me.PedigreeContextMenu.BuildMenu(Me.Diagram.SelectedNodes)
        e.Cancel = Not Me.PedigreeContextMenu.HasVisibleItems
    End Sub

    ''' <summary>
    ''' The clicked node is not used; the default action runs on every selected node.
    ''' </summary>
    Private Sub Diagram_DoubleClicked(rNode As NetworkNode) Handles Diagram.NodeDoubleClicked
        Try
            Me.PedigreeContextMenu.DefaultAction(Me.Diagram.SelectedNodes, True)
        Catch ex As Exception
            Call Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        ' Only IDs starting with "CIV:" are handled; others are ignored.
        If rstrObjID.StartsWith("CIV:") Then
            ' For a delete, the redraw happens only when the deleted version is among those
            ' currently drawn.
            If reAction = ObjectAction.Delete Then
                For Each lzCIVersion As Common.LiveObject In mzCIVs
                    If lzCIVersion.ObjectID = rstrObjID Then
                        Call Me.Draw(False)
                        Exit Sub
                    End If
                Next
            Else
                ' For any other action the affected object is cast to a version and redrawn only
                ' if it belongs to the shown item.
                Dim lzCIVersion As CIVersion = CType(rzAffectedObject, CIVersion)
                If lzCIVersion.CIStem = mObjectId Then ' Only update (draw) if this version belongs to the stem being displayed
                    Call Me.Draw(False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The user has clicked on one of the diagram nodes 
    ''' </summary>
    Private Sub Diagram_SelectionChanged() Handles Diagram.SelectionChanged
        Try
            ' A preview is opened only when exactly one node is selected.
            If Me.Diagram.SelectedNodes.Count = 1 Then Call Globals.GetDesktop(Me.BrowserWindow).PreviewItem(Me.Diagram.SelectedNodes(0).ID)
        Catch ex As Exception
            Call Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub TabPanel_VersionPedigree_Clicked(sender As Object, e As ClickEventArgs) Handles Me.Clicked
        ' A click on the panel clears the node selection.
        Me.Diagram.DeselectAllNodes()
    End Sub

End Class

''' <summary>
''' The context menu for the Version Pedigree network diagram.
''' </summary>
Public Class VersionPedigreeContextMenu
    Inherits WeltavelContextMenu

    ''' <summary>
    ''' Definitive list of ToolBar Items.. MUST match the order in which the toolbar entries are created (in Class Initialisation).
    ''' </summary>
    Public Enum MenuItemEntry
        ''' <summary>
        ''' Each value is the index of the item added in the same position in the constructor, so
        ''' adding or moving an item means changing both together.
        ''' </summary>
        ITEM_DISPLAY
        ITEM_CONFIGEXPLORE
        ITEM_UPDATE
        ITEM_DELETE
        ITEM_PROMOTE_SINGLE
        ITEM_PROMOTE_MULTIPLE
        ITEM_HISTORY
        ITEM_RELATED_SEP
        ITEM_LIST_RELATED
        ITEM_CREATE_SEP
        ITEM_CREATEVERSION
        ITEM_CLIPBOARD_SEP
        ITEM_COPYTOCLIPBOARD
        ITEM_CUSTOM_SEP
    End Enum

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        Me.Dynamic = True

        Me.Items.Add(New MenuItem_DisplayItem(BrowserWindow))
        Me.Items.Add(New MenuItem_ExploreCI(BrowserWindow))
        Me.Items.Add(New MenuItem_UpdateItem(BrowserWindow))
        Me.Items.Add(New MenuItem_DeleteCI(BrowserWindow))
        ' A plain Promote entry whose submenu BuildMenu fills for a single selection.
        Me.Items.Add(New WebMenuItem(BrowserWindow, "Promote", True, Nothing, "", "", ""))
        Me.Items.Add(New MenuItem_PromoteMultipleCIs(BrowserWindow))
        Me.Items.Add(New MenuItem_DisplayHistory(BrowserWindow))

        Me.Items.Add(New WebMenuSeparator(BrowserWindow))
        Me.Items.Add(New MenuItem_ListRelatedCIs(BrowserWindow))

        Me.Items.Add(New WebMenuSeparator(BrowserWindow))
        Me.Items.Add(New MenuItem_CreateCIVersion(BrowserWindow))

        Me.Items.Add(New WebMenuSeparator(BrowserWindow))
        Me.Items.Add(New MenuItem_CopyToWeltavelClipboard(BrowserWindow))

        Me.Items.Add(New WebMenuSeparator(BrowserWindow))
        ' DefaultAction runs this entry, the display item.
        Me.DefaultItem = MenuItemEntry.ITEM_DISPLAY
    End Sub

    ''' <summary>
    ''' Turns the nodes into their tagged versions and passes that list to the base DefaultAction.
    ''' </summary>
    Public Overloads Sub DefaultAction(rSelectedNodes As List(Of NetworkNode), ByRef rblnHandled As Boolean)
        Dim lzItemList As New ArrayList

        For Each lzNode In rSelectedNodes
            lzItemList.Add(lzNode.Tag)
        Next
        Me.DefaultAction(lzItemList, rblnHandled)
    End Sub

    Public Sub BuildMenu(ByRef rSelectedNodes As List(Of NetworkNode))
        Me.ClearMenu()
        ' With no selection the method stops after clearing the menu.
        If rSelectedNodes.Count = 0 Then Exit Sub

        Me.Items(MenuItemEntry.ITEM_DISPLAY).Visible = True
        Me.Items(MenuItemEntry.ITEM_CONFIGEXPLORE).Visible = True
        Me.Items(MenuItemEntry.ITEM_UPDATE).Visible = True
        Me.Items(MenuItemEntry.ITEM_DELETE).Visible = True
        Me.Items(MenuItemEntry.ITEM_HISTORY).Visible = True
        Me.Items(MenuItemEntry.ITEM_RELATED_SEP).Visible = True
        Me.Items(MenuItemEntry.ITEM_LIST_RELATED).Visible = True
        Me.Items(MenuItemEntry.ITEM_CREATE_SEP).Visible = True
        Me.Items(MenuItemEntry.ITEM_CREATEVERSION).Visible = True
        Me.Items(MenuItemEntry.ITEM_CLIPBOARD_SEP).Visible = True
        Me.Items(MenuItemEntry.ITEM_COPYTOCLIPBOARD).Visible = True

        SelectedItems = New ArrayList
        For Each lzNode As NetworkNode In rSelectedNodes
            SelectedItems.Add(CType(lzNode.Tag, WeltavelObject))
        Next

        ' The first selected object's type is the reference for the type check below.
        Dim lzCIObject As Common.CIObject = CType(SelectedItems.Item(0), Common.CIObject)
        Dim lstrCIType As String = lzCIObject.CIType

        ' Any differing type blanks lstrCIType; for example two type A objects and one type B
        ' leave it empty.
        If SelectedItems.Count > 1 Then
            For Each lzItem As Common.CIObject In SelectedItems
                If lzItem.CIType <> lstrCIType Then lstrCIType = ""
            Next
        End If

        ' One selection shows Promote with a submenu built for that object; several show the
        ' multiple promote item only when all share one type.
        If SelectedItems.Count = 1 Then
            Me.Items(MenuItemEntry.ITEM_PROMOTE_SINGLE).Visible = True
            WeltavelCommonFunctions.LoadPromoteSubmenu(BrowserWindow, CType(Me.Items(MenuItemEntry.ITEM_PROMOTE_SINGLE), WebMenuItem), lzCIObject.ToObjectSpec)
        Else
            If lstrCIType <> "" Then
                Me.Items(MenuItemEntry.ITEM_PROMOTE_MULTIPLE).Visible = True
            End If
        End If

        ' The custom separator shows only when AddCustomItemsToMenu returns True.
        Me.Items(MenuItemEntry.ITEM_CUSTOM_SEP).Visible = AddCustomItemsToMenu()

    End Sub


End Class
