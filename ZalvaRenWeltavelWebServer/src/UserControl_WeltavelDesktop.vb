' Builds and drives the main desktop of the web client. Initialise loads the user's publishable
' items and fills the home group, Create and plug-in menus. It then adds a Home tab when a home
' group is set, always adds an Item Explorer tab, and maps the leading parts of the start URL onto
' one of the tab-opening methods. Each tab-opening method asks a panel type's
' GetInitialisedControl factory for a panel and does nothing when it returns Nothing; otherwise it
' adds the panel to MainTabs as a closable tab and selects it. PublishableItems is loaded by
' GetAndLoadPublishableItems, turned into Query menu entries each time that menu drops down, and
' patched by UpdateHandler from server pushes. CreateCreateMenu keeps snapshots of bucket and item
' type details, and UpdateHandler compares pushed changes against them to decide whether to
' rebuild the Create menu.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.WebServer.MenuItem_PublishableItemCategory
Imports ZalvaRen.Weltavel.WebServer.MenuItem_UserQuery


Partial Public Class UserControl_WeltavelDesktop

    ''' <summary>
    ''' Sets up the desktop for a session and opens whatever the start URL asks for. The menu set-up
    ''' calls run inside the same Try, so a failure there skips tab creation and is shown as a
    ''' CIM001 error. An unknown leading URL part raises InvalidUrlException, which shows CWG129 and
    ''' falls back to the first tab. In every case the Finally block pushes the selected tab's Url
    ''' back into the browser.
    ''' </summary>
    Public Sub Initialise(rInitialUrl As String)
        Try
            GetAndLoadPublishableItems()
            ConfigureHomegroupMenu()
            CreateCreateMenu()
            CreatePluginMenu()
            ' The preview pane starts collapsed unless the ItemPreview_Show setting is true. With
            ' the default of False, a user with no saved setting sees it collapsed. The Collapsed
            ' and Expanded handlers further down write the same setting.
            ItemPreview.IsCollapsed = Not WeltavelCommonFunctions.Settings_GetBoolean("ItemPreview_Show", False)
            mnuSettings_ShowHideItems.Checked = IsHideItemsInFinalState
            ' Elevated mode, its separator and the web server status entry are shown only to
            ' administrators, so other users cannot reach Menu_Settings_Elevated_Click or
            ' Menu_Settings_WebServerInfo_Click from this menu.
            mnuSettings_Elevated.Visible = gzSession.User.IsAdministrator
            mnuSettings_AdminSeparator.Visible = gzSession.User.IsAdministrator
            mnuSettings_WebServerStatus.Visible = gzSession.User.IsAdministrator
            ' Password changes are offered only when the session does not use Windows
            ' authentication.
            mnuSettings_ChangePassword.Visible = Not gzSession.UseWindowsAuthentication

            Dim lzExplorerTab As TabPanel_CiExplorer
            Dim lzUrl As UrlRequest
            Dim lzHomeTab As TabPanel_WorkflowQueues

            ' ConfigureHomegroupMenu, called above, may already have set HomeGroupId to the user's
            ' first workflow group, so it must run before this check. When the user has no
            ' workflow group, the id is left as it was.
            If HomeGroupId <> "" Then
                lzHomeTab = New TabPanel_WorkflowQueues(BrowserWindow)
                lzHomeTab.Title = "Home"
                lzHomeTab.Height = Height.Percentage(100)
                lzHomeTab.Width = Width.Percentage(100)
                Me.MainTabs.Controls.Add(lzHomeTab)
            End If

            ' The explorer tab is always added after the optional Home tab. Index 0 is therefore
            ' the Home tab when one exists and the explorer tab otherwise, and the error fallback
            ' below relies on that when it selects index 0.
            lzExplorerTab = New TabPanel_CiExplorer(BrowserWindow)
            lzExplorerTab.Title = "Item Explorer"
            lzExplorerTab.Height = Height.Percentage(100)
            lzExplorerTab.Width = Width.Percentage(100)
            Me.MainTabs.Controls.Add(lzExplorerTab)

            ' Parts are compared after ToUpper, so routing ignores case. For example, parts ITEM,
            ' history and an object id open DisplayHistory for that id. A debug request also
            ' switches the browser window into debug mode.
            lzUrl = New UrlRequest(rInitialUrl)
            If lzUrl.DebugRequested Then BrowserWindow.Debug = True

            Select Case lzUrl.GetPart(0).ToUpper
                ' An empty first part opens nothing extra; the tabs stay as added above.
                Case ""
                Case "ITEMEXPLORER"
                    Me.MainTabs.Select(lzExplorerTab)
                Case "ITEM"
                    Select Case lzUrl.GetPart(1).ToUpper
                        Case "CREATE"
                            WeltavelCommonFunctions.CreateCI(BrowserWindow, lzUrl.GetPart(2), lzUrl.GetPart(3))
                        Case "CREATEVERSION"
                            WeltavelCommonFunctions.CreateCIVersion(BrowserWindow, lzUrl.GetPart(2))
                        Case "DISPLAY"
                            DisplayItem(lzUrl.GetPart(2))
                        Case "EDIT"
                            UpdateItem(lzUrl.GetPart(2))
                        Case "HISTORY"
                            DisplayHistory(lzUrl.GetPart(2))
                        Case "EXPLORE"
                            ExploreItem(lzUrl.GetPart(2))
                        Case "PEDIGREE"
                            ' PEDIGREE passes parts 2 and 3 to the two-argument DisplayPedigree,
                            ' so this URL carries both a stem id and a version id.
                            DisplayPedigree(lzUrl.GetPart(2), lzUrl.GetPart(3))
                        Case Else
                            Throw New InvalidUrlException
                    End Select
                ' Only DISPLAY is handled under LINK, and only ACTIVITIES under AUDIT. Any other
                ' sub-action there opens nothing and raises no InvalidUrlException, unlike the
                ' ITEM branch.
                Case "LINK"
                    Select Case lzUrl.GetPart(1).ToUpper
                        Case "DISPLAY"
                            DisplayLink(lzUrl.GetPart(2))
                    End Select
                Case "SEARCH"
                    Search(lzUrl)
                Case "USER"
                    DisplayUser(lzUrl.GetPart(1))
                Case "QUERY"
                    DisplayQuery(lzUrl)
                Case "QUERIES"
                    ManageQueries()
                Case "AUDIT"
                    Select Case lzUrl.GetPart(1).ToUpper
                        Case "ACTIVITIES"
                            Dim leActivitiesQuery As ActivitiesQuery
                            ' The ActivitiesQuery members used by the Audit menu are lower case,
                            ' so the part is lowered before the case-sensitive TryParse. For
                            ' example, ThisSession becomes thissession and matches, while a name
                            ' that fails to parse is treated as a bad URL.
                            If [Enum].TryParse(Of ActivitiesQuery)(lzUrl.GetPart(2).ToLower, leActivitiesQuery) Then
                                DisplayActivities(leActivitiesQuery)
                            Else
                                Throw New InvalidUrlException
                            End If
                    End Select
                Case Else
                    Throw New InvalidUrlException
            End Select
        Catch ex As InvalidUrlException
            ' The error carries the untouched rInitialUrl, so the message shows exactly what was
            ' requested.
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG129(rInitialUrl))
            Me.MainTabs.Select(0)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        Finally
            ' This runs after success and after either error. Every panel placed in MainTabs must
            ' therefore be a DesktopTabPanel, or this cast throws from the Finally block. When no
            ' tab is selected, the browser URL is left alone.
            If Me.MainTabs.SelectedTab IsNot Nothing Then BrowserWindow.SetUrl(CType(Me.MainTabs.SelectedTab, DesktopTabPanel).Url)
        End Try
    End Sub

    ''' <summary>
    ''' Handles Enter in the search box. Text beginning CI:, CIS: or CIV:, in any case, is treated
    ''' as an object id and opened unchanged. Other text is matched by name or UID. One match opens
    ''' that item, several (or an empty collection) open a Matching Items list, and Nothing from the
    ''' lookup opens a full-text search tab with the text.
    ''' </summary>
    Private Sub Search_Requested(sender As Object, e As EventArgs) Handles SearchText.EnterPressed
        Dim lstrSearchText As String

        lstrSearchText = SearchText.Text.Trim
        ' Blank or whitespace-only input returns before the Try, so the box is not cleared in that
        ' case.
        If lstrSearchText = "" Then Exit Sub
        Try
            If lstrSearchText.StartsWith("CI:", StringComparison.OrdinalIgnoreCase) OrElse lstrSearchText.StartsWith("CIS:", StringComparison.OrdinalIgnoreCase) OrElse lstrSearchText.StartsWith("CIV:", StringComparison.OrdinalIgnoreCase) Then
                DisplayItem(lstrSearchText)
                Exit Sub
            Else
                Dim rzItems As LiveObjects
                rzItems = WeltavelCommonFunctions.FindItemsByNameOrUid(BrowserWindow, lstrSearchText)
                If rzItems IsNot Nothing Then
                    If rzItems.Count = 1 Then
                        ' A single match is taken from position 1 of the collection and opened in
                        ' this control directly, not through GetDesktop.
                        DisplayItem(rzItems.GetLiveObject(1))
                    Else
                        GetDesktop(BrowserWindow).DisplayItemList(rzItems, "Matching Items")
                    End If
                Else
                    GetDesktop(BrowserWindow).Search(SearchText.Text.Trim)
                End If
            End If
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        Finally
            ' Runs even after the Exit Sub in the id branch and after errors, so the box is
            ' emptied once any non-blank search has been attempted.
            SearchText.Text = ""
        End Try
    End Sub

    Private Sub RecentItemsButton_Clicked(sender As Object, e As EventArgs) Handles RecentItemsButton.Clicked
        Try
            Form_RecentItems.Display(BrowserWindow)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Callback for the sign-out confirmation raised in Menu_Settings_Logout_Click; any answer
    ''' other than No proceeds. The steps run in order: settings are saved, the session logs out and
    ''' then disconnects, and finally the browser window logs out. An exception at any step stops
    ''' the later ones and is shown as CIM001.
    ''' </summary>
    Private Sub ConfirmClose(rButton As WebBrowserWindow.ConfirmButton)
        Try
            If rButton = WebBrowserWindow.ConfirmButton.No Then Exit Sub
            gzSettings.Save()
            gzSession.Logout()
            gzSession.Disconnect()
            BrowserWindow.Logout()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Builds the Home group settings entry from the user's memberships, keeping only workflow
    ''' groups present in the session cache. With no such group the entry reads None and is
    ''' disabled. Otherwise the stored HomeGroupId is kept when it is one of those groups and
    ''' replaced by the first one when not, so a stale id from a group the user has left becomes the
    ''' first remaining workflow group.
    ''' </summary>
    Private Sub ConfigureHomegroupMenu()
        Dim rzGroups As New GroupCollection
        For Each lzOneMembership As GroupMembership In gzSession.MemberPrivileges.GroupMemberships
            ' Memberships whose group is missing from the cache are skipped rather than looked up
            ' with the indexer below.
            If gzSession.Cache.Groups.Exists(lzOneMembership.GroupObjectID) Then
                Dim lzGroup As Group = gzSession.Cache.Groups(lzOneMembership.GroupObjectID)
                If lzGroup.IsWorkflow Then rzGroups.Add(lzGroup)
            End If
        Next

        If rzGroups.Count = 0 Then
            Me.mnuSettings_Homegroup.Text = "Home group: None"
            Me.mnuSettings_Homegroup.Enabled = False
        Else
            Dim lzGroup As Group = Nothing
            If rzGroups.Exists(HomeGroupId) Then
                lzGroup = rzGroups(HomeGroupId)
            Else
                lzGroup = rzGroups.Item(1)
                HomeGroupId = lzGroup.ObjectID
            End If
            Me.mnuSettings_Homegroup.Text = $"Home group: {gzSession.Cache.Groups(Globals.HomeGroupId).Name}"

            ' The switching submenu appears only with two or more workflow groups; with exactly
            ' one there is nothing to choose.
            If rzGroups.Count > 1 Then
                Me.mnuSettings_Homegroup.SubMenu = New WebContextMenu(BrowserWindow)
                For Each lzOneGroup As Group In rzGroups
                    Dim lzMenuItem As New WebMenuItem(BrowserWindow, lzOneGroup.Name, False, AddressOf HomeGroupMenuItem_Click, "", "", "")
                    ' The group's ObjectID travels in Tag and is read back by
                    ' HomeGroupMenuItem_Click.
                    lzMenuItem.Tag = lzOneGroup.ObjectID
                    Me.mnuSettings_Homegroup.SubMenu.Items.Add(lzMenuItem)
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Switches the home group from the submenu built in ConfigureHomegroupMenu. Choosing the
    ''' current group does nothing, and an id no longer in the session cache is ignored. Only the
    ''' stored id and the menu label change here; a Home tab already open is not replaced.
    ''' </summary>
    Public Sub HomeGroupMenuItem_Click(sender As Object, e As System.EventArgs)
        Try
            Dim lzMenuItem As WebMenuItem = CType(sender, WebMenuItem)
            Dim lstrGroupObjId As String = CType(lzMenuItem.Tag, String)
            If Globals.HomeGroupId = lstrGroupObjId Then Exit Sub
            If gzSession.Cache.Groups.Exists(lstrGroupObjId) Then
                Globals.HomeGroupId = lstrGroupObjId
                Me.mnuSettings_Homegroup.Text = $"Home group: {gzSession.Cache.Groups(Globals.HomeGroupId).Name}"

            End If
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Opens a closable tab in Create mode for a new item together with the items to link to it. As
    ''' with every tab-opening method below, a Nothing result from the factory means no tab is
    ''' added. Nothing here looks for an already open tab before adding a new one.
    ''' </summary>
    Public Sub CreateItem(rItem As CIObject,
                          rzLinkedItems As LiveObjects)

        Dim lzNewItemTab As TabPanel_DisplayItem

        lzNewItemTab = TabPanel_DisplayItem.GetInitialisedControl(BrowserWindow, rItem, rzLinkedItems, DisplayMode.Create)
        If lzNewItemTab Is Nothing Then Exit Sub

        lzNewItemTab.IsClosable = True
        MainTabs.Controls.Add(lzNewItemTab)
        MainTabs.Select(lzNewItemTab)
    End Sub

    ''' <summary>
    ''' Opens an item by object id in Display mode. The URL routing uses this overload, as does the
    ''' search box for CI:, CIS: and CIV: ids.
    ''' </summary>
    Public Sub DisplayItem(rObjectId As String)
        Dim lzNewItemTab As TabPanel_DisplayItem

        lzNewItemTab = TabPanel_DisplayItem.GetInitialisedControl(BrowserWindow, rObjectId, DisplayMode.Display)

        If lzNewItemTab Is Nothing Then Exit Sub

        lzNewItemTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewItemTab)
        Me.MainTabs.Select(lzNewItemTab)
    End Sub

    ''' <summary>
    ''' Opens an already loaded item in Display mode, passing Nothing for linked items where
    ''' CreateItem passes a collection.
    ''' </summary>
    Public Sub DisplayItem(rItem As CIObject)
        Dim lzNewItemTab As TabPanel_DisplayItem

        lzNewItemTab = TabPanel_DisplayItem.GetInitialisedControl(BrowserWindow, rItem, Nothing, DisplayMode.Display)

        If lzNewItemTab Is Nothing Then Exit Sub

        lzNewItemTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewItemTab)
        Me.MainTabs.Select(lzNewItemTab)
    End Sub

    ''' <summary>
    ''' Same as DisplayItem by id but in Update mode; used by the ITEM/EDIT URL.
    ''' </summary>
    Public Sub UpdateItem(rObjectId As String)
        Dim lzNewItemTab As TabPanel_DisplayItem

        lzNewItemTab = TabPanel_DisplayItem.GetInitialisedControl(BrowserWindow, rObjectId, DisplayMode.Update)

        If lzNewItemTab Is Nothing Then Exit Sub

        lzNewItemTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewItemTab)
        Me.MainTabs.Select(lzNewItemTab)
    End Sub

    ''' <summary>
    ''' Opens the audit history panel for one object id; reached from the ITEM/HISTORY URL.
    ''' </summary>
    Public Sub DisplayHistory(rObjectId As String)

        Dim lzNewHistoryTab As TabPanel_AuditHistory

        lzNewHistoryTab = TabPanel_AuditHistory.GetInitialisedControl(BrowserWindow, rObjectId)

        If lzNewHistoryTab Is Nothing Then Exit Sub

        lzNewHistoryTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewHistoryTab)
        Me.MainTabs.Select(lzNewHistoryTab)
    End Sub

    ''' <summary>
    ''' Opens the version pedigree for an explicit stem id and version id, as given by the
    ''' ITEM/PEDIGREE URL.
    ''' </summary>
    Public Sub DisplayPedigree(rStemId As String, rVersionId As String)

        Dim lzNewItemTab As TabPanel_VersionPedigree

        lzNewItemTab = TabPanel_VersionPedigree.GetInitialisedControl(BrowserWindow, rStemId, rVersionId)

        If lzNewItemTab Is Nothing Then Exit Sub

        lzNewItemTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewItemTab)
        Me.MainTabs.Select(lzNewItemTab)

    End Sub

    ''' <summary>
    ''' Pedigree overload taking one id; how that id is interpreted is left to
    ''' TabPanel_VersionPedigree.
    ''' </summary>
    Public Sub DisplayPedigree(rStemOrVersiondId As String)

        Dim lzNewItemTab As TabPanel_VersionPedigree

        lzNewItemTab = TabPanel_VersionPedigree.GetInitialisedControl(BrowserWindow, rStemOrVersiondId)

        If lzNewItemTab Is Nothing Then Exit Sub

        lzNewItemTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewItemTab)
        Me.MainTabs.Select(lzNewItemTab)

    End Sub

    ''' <summary>
    ''' Opens a TabPanel_ConfigExplorer for one object. This is a different panel from the
    ''' TabPanel_CiExplorer added at start-up, and it is reached from ITEM/EXPLORE.
    ''' </summary>
    Public Sub ExploreItem(rObjectId As String)

        Dim lzNewExploreTab As TabPanel_ConfigExplorer

        lzNewExploreTab = TabPanel_ConfigExplorer.GetInitialisedControl(BrowserWindow, rObjectId)

        If lzNewExploreTab Is Nothing Then Exit Sub

        lzNewExploreTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewExploreTab)
        Me.MainTabs.Select(lzNewExploreTab)

    End Sub

    ''' <summary>
    ''' Opens a link by object id; this is the LINK/DISPLAY URL route.
    ''' </summary>
    Public Sub DisplayLink(rObjectId As String)
        Dim lzNewTab As TabPanel_DisplayLink

        lzNewTab = TabPanel_DisplayLink.GetInitialisedControl(BrowserWindow, rObjectId)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a link from a CILink object already in hand rather than from an id.
    ''' </summary>
    Public Sub DisplayLink(rLink As CILink)
        Dim lzNewTab As TabPanel_DisplayLink

        lzNewTab = TabPanel_DisplayLink.GetInitialisedControl(BrowserWindow, rLink)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens the user details panel. The settings menu also uses it with the signed-in user's own
    ''' ObjectID.
    ''' </summary>
    Public Sub DisplayUser(rUserObjId As String)

        Dim lzNewTab As TabPanel_UserDetails

        lzNewTab = TabPanel_UserDetails.GetInitialisedControl(BrowserWindow, rUserObjId)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a full-text search whose parameters come from the SEARCH URL.
    ''' </summary>
    Public Sub Search(rUrl As UrlRequest)

        Dim lzNewTab As TabPanel_FullTextSearch

        lzNewTab = TabPanel_FullTextSearch.GetInitialisedControl(BrowserWindow, rUrl)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a full-text search from text and an optional scope. With both defaults empty it opens
    ''' a blank search, as the Full Text Query menu entry does, while the search box passes the
    ''' typed text.
    ''' </summary>
    Public Sub Search(Optional rSearchText As String = "",
                                       Optional rSearchWithin As String = "")

        Dim lzNewTab As TabPanel_FullTextSearch

        lzNewTab = TabPanel_FullTextSearch.GetInitialisedControl(BrowserWindow, rSearchText, rSearchWithin)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens the query management panel; used by the QUERIES URL and the Manage Queries menu entry.
    ''' </summary>
    Public Sub ManageQueries()

        Dim lzNewTab As TabPanel_ManageQueries

        lzNewTab = TabPanel_ManageQueries.GetInitialisedControl(BrowserWindow)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a query panel described by the QUERY URL.
    ''' </summary>
    Public Sub DisplayQuery(rUrl As UrlRequest)

        Dim lzNewTab As TabPanel_Query

        lzNewTab = TabPanel_Query.GetInitialisedControl(BrowserWindow, rUrl)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a new query of the given type, as the CQL and reporting database menu entries do.
    ''' </summary>
    Public Sub DisplayQuery(reQueryType As UserQuery.QueryType)

        Dim lzNewTab As TabPanel_Query

        lzNewTab = TabPanel_Query.GetInitialisedControl(BrowserWindow, reQueryType)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a given UserQuery in the requested display mode.
    ''' </summary>
    Public Sub DisplayQuery(rzQuery As UserQuery, reMode As PublishableItemDisplayMode)

        Dim lzNewTab As TabPanel_Query

        lzNewTab = TabPanel_Query.GetInitialisedControl(BrowserWindow, rzQuery, reMode)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a UserQuery together with a QuerySymbolicBag, both passed straight to the panel.
    ''' </summary>
    Public Sub DisplayQuery(rzQuery As UserQuery, rzSymbolicBag As QuerySymbolicBag)

        Dim lzNewTab As TabPanel_Query

        lzNewTab = TabPanel_Query.GetInitialisedControl(BrowserWindow, rzQuery, rzSymbolicBag)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a query by object id in the requested display mode.
    ''' </summary>
    Public Sub DisplayQuery(rstrQueryObjId As String, reMode As PublishableItemDisplayMode)

        Dim lzNewTab As TabPanel_Query

        lzNewTab = TabPanel_Query.GetInitialisedControl(BrowserWindow, rstrQueryObjId, reMode)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens one of the built-in StandardQuery queries, such as the owned-by-me and assigned-to-me
    ''' menu entries.
    ''' </summary>
    Public Sub DisplayQuery(reStandardQuery As TabPanel_Query.StandardQuery)

        Dim lzNewTab As TabPanel_Query

        lzNewTab = TabPanel_Query.GetInitialisedControl(BrowserWindow, reStandardQuery)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens the user activities panel for a period chosen by the Audit menu or the
    ''' AUDIT/ACTIVITIES URL.
    ''' </summary>
    Public Sub DisplayActivities(rStandardQuery As ActivitiesQuery)

        Dim lzNewTab As TabPanel_UserActivities

        lzNewTab = TabPanel_UserActivities.GetInitialisedControl(BrowserWindow, rStandardQuery)

        If lzNewTab Is Nothing Then Exit Sub

        lzNewTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewTab)
        Me.MainTabs.Select(lzNewTab)
    End Sub

    ''' <summary>
    ''' Opens a grid for a DataTable; the title defaults to Results Grid.
    ''' </summary>
    Public Sub DisplayGrid(rDataTable As DataTable, Optional rTitle As String = "Results Grid")

        Dim lzNewGridTab As TabPanel_Grid

        lzNewGridTab = TabPanel_Grid.GetInitialisedControl(BrowserWindow, rDataTable, rTitle)

        If lzNewGridTab Is Nothing Then Exit Sub

        lzNewGridTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewGridTab)
        Me.MainTabs.Select(lzNewGridTab)
    End Sub

    ''' <summary>
    ''' Opens a grid for a LiveObjects collection, titled Item List Grid unless told otherwise.
    ''' </summary>
    Public Sub DisplayGrid(rLiveObjects As LiveObjects, Optional rTitle As String = "Item List Grid")

        Dim lzNewGridTab As TabPanel_Grid

        lzNewGridTab = TabPanel_Grid.GetInitialisedControl(BrowserWindow, rLiveObjects, rTitle)

        If lzNewGridTab Is Nothing Then Exit Sub

        lzNewGridTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewGridTab)
        Me.MainTabs.Select(lzNewGridTab)
    End Sub

    ''' <summary>
    ''' Opens an item list from a KeyList of ids.
    ''' </summary>
    Public Sub DisplayItemList(rzCIandVersionIDs As KeyList,
                               Optional rTitle As String = "Item List")

        Dim lzNewCIListTab As TabPanel_CiList

        lzNewCIListTab = TabPanel_CiList.GetInitialisedControl(BrowserWindow, rzCIandVersionIDs, rTitle)

        If lzNewCIListTab Is Nothing Then Exit Sub

        lzNewCIListTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewCIListTab)
        Me.MainTabs.Select(lzNewCIListTab)
    End Sub

    ''' <summary>
    ''' Opens an item list from a CIQuery.
    ''' </summary>
    Public Sub DisplayItemList(rzCIQuery As CIQuery,
                               Optional rTitle As String = "Item List")

        Dim lzNewCIListTab As TabPanel_CiList

        lzNewCIListTab = TabPanel_CiList.GetInitialisedControl(BrowserWindow, rzCIQuery, rTitle)

        If lzNewCIListTab Is Nothing Then Exit Sub

        lzNewCIListTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewCIListTab)
        Me.MainTabs.Select(lzNewCIListTab)
    End Sub

    ''' <summary>
    ''' Opens an item list from LiveObjects. The search box uses this overload, titled Matching
    ''' Items, when the lookup does not give exactly one item.
    ''' </summary>
    Public Sub DisplayItemList(rzCIs As LiveObjects,
                               Optional rTitle As String = "Item List")

        Dim lzNewCIListTab As TabPanel_CiList

        lzNewCIListTab = TabPanel_CiList.GetInitialisedControl(BrowserWindow, rzCIs, rTitle)

        If lzNewCIListTab Is Nothing Then Exit Sub

        lzNewCIListTab.IsClosable = True
        Me.MainTabs.Controls.Add(lzNewCIListTab)
        Me.MainTabs.Select(lzNewCIListTab)
    End Sub

    ''' <summary>
    ''' The guard skips the assignment when the pane is already expanded.
    ''' </summary>
    Public Sub ShowPreview()
        If Me.ItemPreview.IsCollapsed = False Then Exit Sub
        Me.ItemPreview.IsCollapsed = False
    End Sub

    ''' <summary>
    ''' Mirror of ShowPreview: the assignment is skipped when the pane is already collapsed.
    ''' </summary>
    Public Sub HidePreview()
        If Me.ItemPreview.IsCollapsed = True Then Exit Sub
        Me.ItemPreview.IsCollapsed = True
    End Sub

    ''' <summary>
    ''' Loads the publishable items the user can see, limited to the Against and UserQuery type
    ''' flags, for the user's ObjectID and the keys of the workflow groups the user belongs to. The
    ''' _PublishableItems field is passed as the target. A result above zero is taken as a failure,
    ''' and the collected ErrorInfo is shown. This runs at start-up and from Refresh; the Query menu
    ''' picks up the new list only when it next drops down.
    ''' </summary>
    Private Sub GetAndLoadPublishableItems()
        Dim lzErrorInfo As New ErrorInfo
        Dim lzHomegroups As New KeyList(gzSession.GetWorkflowGroupsIBelongTo.Keys)

        If gzSession.GetVisiblePublishableItems(PublishableItemTypeFlags.Against Or
                                                PublishableItemTypeFlags.UserQuery,
                                                gzSession.User.ObjectID,
                                                lzHomegroups,
                                                _PublishableItems,
                                                lzErrorInfo) > 0 Then
            Form_ErrorDisplay.DisplayModal(BrowserWindow, lzErrorInfo)
        End If
    End Sub

#Region "Menu Query"
    ''' <summary>
    ''' Rebuilds the dynamic part of the Query menu each time it opens, so it follows the current
    ''' PublishableItems. Only MenuItem_UserQuery and MenuItem_PublishableItemCategory entries are
    ''' removed; the fixed entries stay.
    ''' </summary>
    Private Sub Menu_Query_Popup(sender As Object, e As EventArgs) Handles QueryButton.Before_Dropdown
        Dim lzUserQueries As KeyedCollection
        Dim lzQueryCategory As KeyedCollection

        Try
            ' Enable and disable the necessary options
            mnuQuery_FullTextQuery.Enabled = gzSession.WeltavelDb.IsIndexed AndAlso gzSession.IndexingServerName <> ""
            mnuQuery_NewQueryReporting.Enabled = gzSession.WeltavelDb.IsReportingDbEnabled

            ' Remove all the Query menus to reset the list
            For lnCount As Integer = QueryMenu.Items.Count - 1 To 0 Step -1
                If TypeOf QueryMenu.Items(lnCount) Is MenuItem_UserQuery OrElse TypeOf QueryMenu.Items(lnCount) Is MenuItem_PublishableItemCategory Then
                    Dim lzMenuItem As WebMenuItem
                    lzMenuItem = QueryMenu.Items(lnCount)
                    If lzMenuItem.SubMenu IsNot Nothing Then lzMenuItem.SubMenu.Items.Clear(True)
                    QueryMenu.Items.Remove(lzMenuItem)
                    lzMenuItem.Dispose()
                End If
            Next

            ' Add the list of user queries
            lzUserQueries = New KeyedCollection
            For Each lzPublishableItem As PublishableItem In PublishableItems
                If TypeOf lzPublishableItem Is UserQuery Then
                    If lzPublishableItem.PublishingOptions.IsPrivate Then
                        ' The sort key is the category and the name, both in upper case, joined by
                        ' Chr(255), with Chr(1) appended for private queries. A private and a
                        ' public query both named Daily in category Ops therefore get two distinct
                        ' keys, one with Chr(1) and one without. Uncategorised queries get keys
                        ' that start with Chr(255).
                        lzUserQueries.Add(lzPublishableItem, lzPublishableItem.PublishingOptions.ShortcutCategory.ToUpper & Chr(255) & lzPublishableItem.PublishingOptions.Name.ToUpper & Chr(1))
                    Else
                        lzUserQueries.Add(lzPublishableItem, lzPublishableItem.PublishingOptions.ShortcutCategory.ToUpper & Chr(255) & lzPublishableItem.PublishingOptions.Name.ToUpper)
                    End If
                End If
            Next
            ' Sorting by key groups queries by category and orders names within each category
            ' before any menu entry is created.
            lzUserQueries.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseInsensitive, False)
            lzQueryCategory = New KeyedCollection
            For Each lstrQuery As String In lzUserQueries.Keys
                Dim lzUserQuery As UserQuery = lzUserQueries(lstrQuery)
                ' Queries without a category go straight to the menu root, after the fixed
                ' entries.
                If lzUserQuery.PublishingOptions.ShortcutCategory = "" Then
                    ' Add it to the menu root
                    QueryMenu.Items.Add(New MenuItem_UserQuery(BrowserWindow, lzUserQuery))
                Else
                    ' Check if the category exists
                    Dim lzMenu As MenuItem_PublishableItemCategory = Nothing
                    ' Categories are matched by upper-case name, so Ops and OPS share one submenu.
                    ' Its label is the spelling of the first query seen in sorted order.
                    If lzQueryCategory.Exists(lzUserQuery.PublishingOptions.ShortcutCategory.ToUpper) Then
                        lzMenu = lzQueryCategory(lzUserQuery.PublishingOptions.ShortcutCategory.ToUpper)
                    Else
                        lzMenu = New MenuItem_PublishableItemCategory(BrowserWindow, lzUserQuery.PublishingOptions.ShortcutCategory)
                        QueryMenu.Items.Add(lzMenu)
                        lzQueryCategory.Add(lzMenu, lzUserQuery.PublishingOptions.ShortcutCategory.ToUpper)
                    End If
                    lzMenu.SubMenu.Items.Add(New MenuItem_UserQuery(BrowserWindow, lzUserQuery))
                End If
            Next
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' This and the following menu handlers route through GetDesktop(BrowserWindow) and show any
    ''' exception as CIM001.
    ''' </summary>
    Private Sub Menu_Query_ManageQueries(sender As Object, e As EventArgs) Handles mnuQuery_ManageQueries.Click
        Try
            GetDesktop(BrowserWindow).ManageQueries()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub Menu_Query_FullTextQuery(sender As Object, e As EventArgs) Handles mnuQuery_FullTextQuery.Click
        Try
            GetDesktop(BrowserWindow).Search()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub
    Private Sub Menu_Query_NewQuery(sender As Object, e As EventArgs) Handles mnuQuery_NewQuery.Click
        Try
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' The reporting database entry below is enabled only when the reporting database is, as set
    ''' each time the menu opens.
    ''' </summary>
    Private Sub Menu_Query_NewQueryCQL(sender As Object, e As EventArgs) Handles mnuQuery_NewQueryCQL.Click
        Try
            GetDesktop(BrowserWindow).DisplayQuery(UserQuery.QueryType.CQL)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub Menu_Query_NewQueryReporting(sender As Object, e As EventArgs) Handles mnuQuery_NewQueryReporting.Click
        Try
            GetDesktop(BrowserWindow).DisplayQuery(UserQuery.QueryType.ReportingDbSql)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub Menu_Query_Owned_Click(sender As Object, e As EventArgs) Handles mnuQuery_Owned.Click
        Try
            GetDesktop(BrowserWindow).DisplayQuery(TabPanel_Query.StandardQuery.EverythingOwnedByMe)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub Menu_Query_Assigned_Click(sender As Object, e As EventArgs) Handles mnuQuery_Assigned.Click

        Try
            GetDesktop(BrowserWindow).DisplayQuery(TabPanel_Query.StandardQuery.EverythingAssignedToMe)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the items only; Menu_Query_Popup rebuilds the visible Query menu on its next
    ''' drop-down.
    ''' </summary>
    Private Sub Menu_Query_Refresh_Click(sender As Object, e As EventArgs) Handles mnuQuery_Refresh.Click
        Try
            GetAndLoadPublishableItems()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Finds a submenu entry whose text equals the category, ignoring case. Returns Nothing when no
    ''' entry matches or the submenu is empty.
    ''' </summary>
    Private Function GetCategoryMenuItem(rzBaseMenuItem As WebMenuItem, rstrCategory As String) As WebMenuItem
        For Each lzOneItem As WebMenuItem In rzBaseMenuItem.SubMenu.Items
            If lzOneItem.Text.ToUpper = rstrCategory.ToUpper Then Return lzOneItem
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a plain menu entry labelled with the query's published name. The UserQuery itself goes
    ''' in Tag for Menu_Query_UserQueryClick.
    ''' </summary>
    Private Sub AddQueryMenuItem(rzBaseMenuItem As WebMenuItem, rzUserQuery As UserQuery)
        Dim lzQueryMenuItem As WebMenuItem

        lzQueryMenuItem = New WebMenuItem(BrowserWindow, rzUserQuery.PublishingOptions.Name, False, AddressOf Menu_Query_UserQueryClick, "", "", "")
        lzQueryMenuItem.Tag = rzUserQuery
        rzBaseMenuItem.SubMenu.Items.Add(lzQueryMenuItem)
    End Sub

    ''' <summary>
    ''' Reads the UserQuery back from the sender's Tag and runs it by ObjectID through
    ''' DisplayPublishableItem in Run mode. A Tag that is not a UserQuery fails the cast and is
    ''' shown as CIM001.
    ''' </summary>
    Private Sub Menu_Query_UserQueryClick(sender As Object, e As EventArgs)
        Try
            Dim lzUserQuery As UserQuery
            lzUserQuery = CType(CType(sender, WebMenuItem).Tag, UserQuery)

            WeltavelCommonFunctions.DisplayPublishableItem(BrowserWindow, lzUserQuery.ObjectID, PublishableItemDisplayMode.Run)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub
#End Region
#Region "Menu Audit"

    ''' <summary>
    ''' Each Audit entry maps to one ActivitiesQuery period; the same periods can be reached through
    ''' the AUDIT/ACTIVITIES URL.
    ''' </summary>
    Private Sub mnuAudit_ActivitiesSession_Click(sender As Object, e As EventArgs) Handles mnuAudit_ActivitiesSession.Click
        Try
            GetDesktop(BrowserWindow).DisplayActivities(ActivitiesQuery.thissession)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub


    Private Sub mnuAudit_ActivitiesToday_Click(sender As Object, e As EventArgs) Handles mnuAudit_ActivitiesToday.Click
        Try
            GetDesktop(BrowserWindow).DisplayActivities(ActivitiesQuery.today)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub
    Private Sub mnuAudit_ActivitiesWeek_Click(sender As Object, e As EventArgs) Handles mnuAudit_ActivitiesWeek.Click
        Try
            GetDesktop(BrowserWindow).DisplayActivities(ActivitiesQuery.lastweek)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub
    Private Sub mnuAudit_Activities60_Click(sender As Object, e As EventArgs) Handles mnuAudit_Activities60.Click
        Try
            GetDesktop(BrowserWindow).DisplayActivities(ActivitiesQuery.last60days)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub mnuAudit_ActivitiesYear_Click(sender As Object, e As EventArgs) Handles mnuAudit_ActivitiesYear.Click
        Try
            GetDesktop(BrowserWindow).DisplayActivities(ActivitiesQuery.lastyear)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Fills the plug-in menu with standard plug-ins that support the current user and privileges
    ''' and have a category, one submenu per category. Plug-ins without a category, or of other
    ''' plug-in types, are left out. A plug-in that throws while being checked is reported with
    ''' CWG075 and its class name, and the loop carries on with the next one. With no category at
    ''' all, the plug-in button is hidden.
    ''' </summary>
    Private Sub CreatePluginMenu()
        PlugInMenu.ClearMenu()

        Dim lzItems As New KeyedCollection

        For Each lzOnePlugIn As WeltavelWebPlugIn In gzPlugInManager.PlugIns.Values
            Try
                If TypeOf lzOnePlugIn Is WeltavelWebPlugInStandard Then
                    Dim lzPlugIn As WeltavelWebPlugInStandard = CType(lzOnePlugIn, WeltavelWebPlugInStandard)
                    If lzPlugIn.IsSupporting(gzSession.User, gzSession.MemberPrivileges) Then
                        If lzPlugIn.Category <> "" Then
                            ' Categories are keyed in upper case, so Tools and TOOLS share one
                            ' list.
                            Dim lstrCategory As String = lzPlugIn.Category.ToUpper
                            Dim lzCategory As PlugInList
                            If lzItems.Exists(lstrCategory) Then
                                lzCategory = CType(lzItems(lstrCategory), PlugInList)
                            Else
                                lzCategory = New PlugInList
                                lzItems.Add(lzCategory, lstrCategory)
                            End If
                            lzCategory.Add(lzOnePlugIn)
                        End If
                    End If
                End If
            Catch ex As Exception
                Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG075(lzOnePlugIn.Classname, ex))
            End Try
        Next

        ' Sorting by key puts the category submenus in name order.
        lzItems.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseInsensitive, False)

        If lzItems.Count = 0 Then
            ' There are no Plug-Ins available, so just hide the button
            Me.PlugInButton.Visible = False
        Else
            For Each lzCategory As PlugInList In lzItems
                ' The submenu label takes the first plug-in's own Category spelling. Each list has
                ' at least one entry, because a list is created only as a plug-in is added to it.
                Dim lstrCategory As String = CType(lzCategory(0), WeltavelWebPlugInStandard).Category
                Dim lzNewMenuItem As New WebMenuItem(BrowserWindow, lstrCategory, True, Nothing, "", "", "")
                Me.PlugInMenu.Items.Add(lzNewMenuItem)

                For Each lzOnePlugIn As WeltavelWebPlugInStandard In lzCategory
                    lzNewMenuItem.SubMenu.Items.Add(New MenuItem_PlugIn(BrowserWindow, lzOnePlugIn, lzOnePlugIn.GetMaskMessage, lzOnePlugIn.ToolTipText))
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores the check state as IsHideItemsInFinalState; Initialise sets the check box from the
    ''' same value.
    ''' </summary>
    Private Sub Menu_Settings_ShowHide_Click(sender As Object, e As EventArgs) Handles mnuSettings_ShowHideItems.CheckChanged
        Try
            IsHideItemsInFinalState = Me.mnuSettings_ShowHideItems.Checked
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Toggles elevated admin mode on the session; the entry is visible only to administrators.
    ''' </summary>
    Private Sub Menu_Settings_Elevated_Click(sender As Object, e As EventArgs) Handles mnuSettings_Elevated.CheckChanged
        Try
            gzSession.IsElevatedAdminMode = Me.mnuSettings_Elevated.Checked
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Menu_Settings_UserDetails_Click(sender As Object, e As EventArgs) Handles mnuSettings_UserDetails.Click
        Try
            DisplayUser(gzSession.User.ObjectID)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Opens the password dialog for the signed-in user; the entry is hidden under Windows
    ''' authentication.
    ''' </summary>
    Private Sub Menu_Settings_ChangePassword_Click(sender As Object, e As EventArgs) Handles mnuSettings_ChangePassword.Click
        Try
            Form_SetPassword.DisplayModal(BrowserWindow, gzSession.User.ObjectID, Nothing)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation first; the sign-out itself happens in ConfirmClose when the answer is
    ''' not No.
    ''' </summary>
    Private Sub Menu_Settings_Logout_Click(sender As Object, e As EventArgs) Handles mnuSettings_Logout.Click
        Try
            BrowserWindow.ConfirmBox("Confirm Exit", "Are you sure you want to sign out?", WebBrowserWindow.ConfirmButtons.YesNo, AddressOf ConfirmClose)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub


    Private Sub Menu_Settings_WebServerInfo_Click(sender As Object, e As EventArgs) Handles mnuSettings_WebServerStatus.Click
        Try
            Form_WebServerStatus.Display(BrowserWindow)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub
#Region "CREATE Menu"
    ''' <summary>
    ''' Snapshot of the parts of a bucket the Create menu depends on, its name and valid item types,
    ''' taken when the menu is built.
    ''' </summary>
    Private Class BucketInfo
        Public Name As String
        Public ValidItemTypes As KeyList
    End Class
    ''' <summary>
    ''' Holds a BucketInfo for each bucket the user may view, keyed by bucket ObjectID;
    ''' UpdateHandler compares pushed buckets against it.
    ''' </summary>
    Private mSavedBucketInfo As Dictionary(Of String, BucketInfo)
    ''' <summary>
    ''' Maps each viewable item type's ObjectID to the name shown in the Create menu; GetSortedTypes
    ''' fills it.
    ''' </summary>
    Private mSavedItemTypeNames As Dictionary(Of String, String)

    ''' <summary>
    ''' Rebuilds the Create menu from scratch. Each viewable item type gets an entry according to
    ''' how many viewable buckets accept it: none gives no entry, one gives a direct create entry,
    ''' and more give a submenu with one entry per bucket. For example, a type Server allowed in
    ''' buckets Prod and Test appears as Server with sub-entries in Prod and in Test.
    ''' </summary>
    Private Sub CreateCreateMenu()
        CreateMenu.ClearMenu()
        mSavedBucketInfo = New Dictionary(Of String, BucketInfo)
        For Each lzBucket As Bucket In gzSession.Cache.Buckets
            If gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(lzBucket.ObjectID) Then
                mSavedBucketInfo.Add(lzBucket.ObjectID, New BucketInfo With {.Name = lzBucket.Name, .ValidItemTypes = lzBucket.ValidItemTypes})
            End If
        Next

        ' A fresh dictionary is needed before GetSortedTypes fills it. Dictionary.Add throws on a
        ' key already present, and UpdateHandler can rebuild this menu repeatedly.
        mSavedItemTypeNames = New Dictionary(Of String, String)
        Dim lzTypes As List(Of ItemType) = GetSortedTypes()

        For Each lzType As ItemType In lzTypes
            Dim lzBuckets As List(Of Bucket) = GetSortedBucketsForTypes(lzType.ObjectID)
            Select Case lzBuckets.Count
                Case 0
                Case 1
                    Dim lzMenu As New MenuItem_CreateCI(BrowserWindow, lzType.Name, lzBuckets.Item(0).ObjectID, lzType.ObjectID)
                    CreateMenu.Items.Add(lzMenu)
                Case Else
                    Dim lzMenu As New WebMenuItem(BrowserWindow, lzType.Name, True, Nothing, "", "", "")
                    lzMenu.IconCls = "weltavel-icon-item"
                    CreateMenu.Items.Add(lzMenu)
                    For Each lzBucket As Bucket In lzBuckets
                        Dim lzSubMenu As New MenuItem_CreateCI(BrowserWindow, $"in {lzBucket.Name}", lzBucket.ObjectID, lzType.ObjectID)
                        lzMenu.SubMenu.Items.Add(lzSubMenu)
                    Next
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Returns the built item types the user may view, sorted by name. As a side effect it records
    ''' each name in mSavedItemTypeNames, so it must run after that dictionary is reset.
    ''' </summary>
    Private Function GetSortedTypes() As List(Of ItemType)
        Dim lzReturnValue As New List(Of ItemType)

        For Each lzItemType As ItemType In gzSession.Cache.CITypes.BuiltItemTypes
            If gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(lzItemType.ObjectID) Then
                lzReturnValue.Add(lzItemType)
                mSavedItemTypeNames.Add(lzItemType.ObjectID, lzItemType.Name)
            End If
        Next
        Return lzReturnValue.OrderBy(Function(x) x.Name).ToList
    End Function
    ''' <summary>
    ''' Returns the buckets that accept the given item type and that the user may view, sorted by
    ''' name.
    ''' </summary>
    Private Function GetSortedBucketsForTypes(rItemTypeId As String) As List(Of Bucket)
        Dim lzReturnValue As New List(Of Bucket)

        For Each lzBucket As Bucket In gzSession.Cache.Buckets.GetAllBucketsForType(rItemTypeId)
            If gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(lzBucket.ObjectID) Then
                lzReturnValue.Add(lzBucket)
            End If
        Next
        Return lzReturnValue.OrderBy(Function(x) x.Name).ToList
    End Function

#End Region
#Region "Update Handler"
    ''' <summary>
    ''' Applies changes pushed from the server. For item and item version ids it keeps
    ''' PublishableItems in step. An update is a removal followed by a re-add only when the new
    ''' object is still visible to the user, so an item that loses visibility drops out. Any
    ''' exception in that branch is swallowed, leaving the list as it stands. For other objects it
    ''' rebuilds the Create menu only when the change can affect it.
    ''' </summary>
    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        ' Handles the changes to this form that can be pushed in as updates from the server
        If rstrObjID.IsWeltavelObjectType(WeltavelObjectType.CI) OrElse rstrObjID.IsWeltavelObjectType(WeltavelObjectType.CIVersion) Then
            ' This is an item
            Try
                If reAction = ObjectAction.Delete OrElse reAction = ObjectAction.Update Then
                    If PublishableItems.Exists(rstrObjID) Then
                        PublishableItems.Remove(rstrObjID)
                    End If
                End If
                If reAction = ObjectAction.Create OrElse reAction = ObjectAction.Update Then
                    Dim lzPublishableItem As PublishableItem = rzWeltavelObject
                    If lzPublishableItem.IsVisibleToUser(gzSession.User.ObjectID, gzSession.GetWorkflowGroupsIBelongTo.KeyList) Then
                        PublishableItems.Add(lzPublishableItem)
                    End If
                End If
            Catch ex As Exception

            End Try
        Else
            Select Case reAction
                Case ObjectAction.Create
                    ' A new bucket or item type rebuilds the menu only when the user may view it.
                    ' Otherwise it is not recorded in the snapshots, and later updates to it are
                    ' ignored below.
                    If TypeOf rzWeltavelObject Is Bucket Then
                        If gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(rstrObjID) Then
                            CreateCreateMenu()
                        Else
                            ' The new bucket is not readable by this user; ignore this action (it might become readable in future)
                            Exit Select
                        End If
                    ElseIf TypeOf rzWeltavelObject Is ItemType Then
                        If gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(rstrObjID) Then
                            CreateCreateMenu()
                        Else
                            ' The new itemtype is not readable by this user; ignore this action (it might become readable in future)
                            Exit Select
                        End If
                    End If
                Case ObjectAction.Update
                    If TypeOf rzWeltavelObject Is Bucket Then
                        ' Only redraw the menu if the change in the bucket affects the menu
                        Dim lzBucket As Bucket = rzWeltavelObject
                        If mSavedBucketInfo.ContainsKey(lzBucket.ObjectID) Then
                            ' The bucket already existed; If the name or valid item types has changed then redraw the menu, otherwise, ignore
                            Dim lzStoredBucketInfo As BucketInfo = mSavedBucketInfo(lzBucket.ObjectID)
                            ' Rebuilds only when the name or the set of valid item types differs
                            ' from the snapshot. For example, renaming bucket Test to QA changes
                            ' the sub-entry from in Test to in QA; any other change leaves the
                            ' menu alone.
                            If lzStoredBucketInfo.Name <> lzBucket.Name OrElse Not lzStoredBucketInfo.ValidItemTypes.Compare(lzBucket.ValidItemTypes).IsSame Then
                                CreateCreateMenu()
                            Else
                                ' Bucket is unchanged as far as the menu is concerned; ignore
                            End If
                        End If
                    ElseIf TypeOf rzWeltavelObject Is ItemType Then
                        Dim lzItemType As ItemType = rzWeltavelObject
                        ' Item types are compared on name only, which is all the Create menu shows
                        ' of them.
                        If mSavedItemTypeNames.ContainsKey(lzItemType.ObjectID) Then
                            If mSavedItemTypeNames(lzItemType.ObjectID) <> lzItemType.Name Then
                                CreateCreateMenu()
                            Else
                                ' Itemtype is unchanged as far as the menu is concerned; ignore
                            End If
                        End If
                    End If

                Case Else
                    ' Any other action, such as a deletion, rebuilds only when the id belongs to a
                    ' bucket or item type in the current snapshots.
                    If mSavedItemTypeNames.ContainsKey(rstrObjID) OrElse mSavedBucketInfo.ContainsKey(rstrObjID) Then
                        CreateCreateMenu()
                    End If
            End Select
        End If
    End Sub

#End Region
#Region "Item Preview"
    ''' <summary>
    ''' The collapsed and expanded states are saved under ItemPreview_Show, which Initialise reads
    ''' to restore the pane.
    ''' </summary>
    Private Sub ItemPreview_Collapsed(sender As Object, e As EventArgs) Handles ItemPreview.Collapsed
        Try
            WeltavelCommonFunctions.Settings_SetBoolean("ItemPreview_Show", False)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub ItemPreview_Expanded(sender As Object, e As EventArgs) Handles ItemPreview.Expanded
        Try
            WeltavelCommonFunctions.Settings_SetBoolean("ItemPreview_Show", True)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Shows an item, or raw HTML in the method below, in the preview pane without opening a tab.
    ''' </summary>
    Public Sub PreviewItem(rObjectId As String)
        ItemPreview.DisplayItem(rObjectId)
    End Sub

    Public Sub PreviewHtml(rHtml As String)
        ItemPreview.DisplayHtml(rHtml)
    End Sub

#End Region
End Class
