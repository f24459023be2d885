' Builds the right-click menu for the configuration explorer tree and runs the action picked from
' it. The constructor adds every entry once, in the exact order of MenuItemEntry, so each enum
' value doubles as an index into Items. Before the menu is shown, BuildMenu calls ClearMenu,
' switches on the entries that suit the clicked node's type, and stores that node in
' mzSelectedNode. Each click handler then reads mzSelectedNode back, casts it to the node type it
' expects, and hands the object or link id to a shared function or form. BuildMenu must therefore
' run before any handler fires.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common


''' <summary>
''' Entries are never added or removed after construction. BuildMenu only toggles their Visible
''' flag, so the same instance can be reused for every node.
''' </summary>
Public Class ConfigExplorerContextMenu
    Inherits WeltavelTreeViewContextMenu

    ''' <summary>
    ''' Each value is the zero-based position of an entry added in New, counting separators: 0 to 7
    ''' are the item actions, 8 is a separator, 23 is Custom. If an entry is inserted in New without
    ''' a matching change here, every later index points at the wrong entry. An index past the end
    ''' makes ElementAtOrDefault return Nothing, and setting Visible on it then throws.
    ''' </summary>
    Public Enum MenuItemEntry
        ITEM_DISPLAY_CI
        ITEM_UPDATE_CI
        ITEM_DELETE_CI
        ITEM_PROMOTE_CI
        ITEM_PEDIGREE
        ITEM_HISTORY_CI
        ITEM_PRINT_CI
        ITEM_REPORT_CI
        ITEM_RELATED_SEPARATOR
        ITEM_LIST_RELATED
        ITEM_LIST_LINKED
        ITEM_CREATE_SEPARATOR
        ITEM_CREATECIV
        ITEM_LINKSEPARATOR
        ITEM_DISPLAY_LINK
        ITEM_HISTORY_LINK
        ITEM_OPTIONSSEPARATOR
        ITEM_SETROOT
        ITEM_OPENNEWEXPLORER
        ITEM_REFRESH
        ITEM_CLIPBOARD_SEP
        ITEM_COPYTOCLIPBOARD
        ITEM_CUSTOM_SEP
        ITEM_CUSTOM
    End Enum

    ''' <summary>
    ''' The order of Items.Add calls below is the contract with MenuItemEntry. Each WebMenuItem
    ''' binds its click to a private handler through AddressOf.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)

        ' Item Display CI
        Items.Add(New WebMenuItem(BrowserWindow, "Display", False, New WebMenuItem.ClickEventHandler(AddressOf Explorer_Menuitem_DisplayCI), "", "weltavel-icon-item", ""))

        ' Item Update CI
        Items.Add(New WebMenuItem(BrowserWindow, "Edit", False, AddressOf Explorer_MenuItem_Update, "", "weltavel-icon-actionEdit", ""))

        ' Item Delete CI
        Items.Add(New WebMenuItem(BrowserWindow, "Delete", False, AddressOf Explorer_MenuItem_Delete, "", "weltavel-icon-itemDelete", ""))

        ' Promote CI
        Items.Add(New WebMenuItem(BrowserWindow, "Promote", False, AddressOf Explorer_MenuItem_Promote, "", "weltavel-icon-itemPromote", ""))

        ' Pedigree CI
        Items.Add(New WebMenuItem(BrowserWindow, "Version Pedigree", False, AddressOf Explorer_MenuItem_Pedigree, "", "weltavel-icon-versionPedigree", ""))

        ' List CI history
        Items.Add(New WebMenuItem(BrowserWindow, "History", False, AddressOf Explorer_MenuItem_HistoryCI, "", "weltavel-icon-history", ""))

        ' Print Object Specification
        Items.Add(New WebMenuItem(BrowserWindow, "Print", False, AddressOf Explorer_MenuItem_PrintCI, "", "weltavel-icon-actionPrint", ""))

        ' Report Object Specification
        Items.Add(New WebMenuItem(BrowserWindow, "Report", False, AddressOf Explorer_MenuItem_ReportCI, "", "", ""))

        '-------------
        Items.Add(New WebMenuSeparator(BrowserWindow))

        ' List related CIs
        Items.Add(New WebMenuItem(BrowserWindow, "List related Items", False, AddressOf Explorer_MenuItem_ListRelated, "", "x-fa fa-bars", ""))

        ' List linked CIs
        Items.Add(New WebMenuItem(BrowserWindow, "List linked Items", False, AddressOf Explorer_MenuItem_ListLinkedItems, "", "x-fa fa-bars", ""))
        '---------------- 

        ' Create new CI Version
        Items.Add(New WebMenuSeparator(BrowserWindow))
        ' Index 12, ITEM_CREATECIV. The separator just above it is index 11,
        ' ITEM_CREATE_SEPARATOR.
        Items.Add(New WebMenuItem(BrowserWindow, "Create new Version", False, AddressOf Explorer_MenuItem_NewVersion, "", "weltavel-icon-itemNew", ""))

        ' Display link
        Items.Add(New WebMenuSeparator(BrowserWindow))
        ' Index 14, directly after ITEM_LINKSEPARATOR at 13. BuildMenu shows this entry, its
        ' separator and Link History together, and only for an item node with a non-empty LinkId.
        Items.Add(New WebMenuItem(BrowserWindow, "Display Link", False, AddressOf Explorer_Menuitem_DisplayLink, "", "weltavel-icon-link", ""))
        Items.Add(New WebMenuItem(BrowserWindow, "Link History", False, AddressOf Explorer_MenuItem_HistoryLink, "", "weltavel-icon-history", ""))

        ' Index 16, ITEM_OPTIONSSEPARATOR, which groups Set Root, Open in a new tab and Refresh
        ' (17 to 19).
        Items.Add(New WebMenuSeparator(BrowserWindow))
        ' Set root
        Items.Add(New WebMenuItem(BrowserWindow, "Set Root", False, AddressOf Explorer_MenuItem_SetRoot, "", "x-fa fa-circle-thin", ""))

        ' Open in a new tab
        Items.Add(New WebMenuItem(BrowserWindow, "Open in a new tab", False, AddressOf Explorer_MenuItem_NewWindow, "", "x-fa fa-external-link", ""))

        ' Refresh
        Items.Add(New WebMenuItem(BrowserWindow, "Refresh", False, AddressOf Explorer_MenuItem_Refresh, "", "weltavel-icon-actionRefresh", ""))

        ' Copy to clipboard
        Items.Add(New WebMenuSeparator(BrowserWindow))
        ' Index 21. Its separator at 20 is ITEM_CLIPBOARD_SEP, hidden for read-only users together
        ' with this entry.
        Items.Add(New WebMenuItem(BrowserWindow, "Copy to Clipboard", False, AddressOf Explorer_CopyToWeltavelClipboard, "", "x-fa fa-clipboard", ""))


        ' Custom submenu
        Items.Add(New WebMenuSeparator(BrowserWindow))
        ' Index 23 has no click handler (Nothing). BuildMenu always hides it for item nodes, while
        ' LoadCustomSubmenu receives the whole Items collection to fill.
        Items.Add(New WebMenuItem(BrowserWindow, "Custom", False, Nothing, "", "", ""))

    End Sub

    ''' <summary>
    ''' Runs each time the menu opens for a node. It shows entries by node type, then records the
    ''' node so that the click handlers know their target.
    ''' </summary>
    Public Overrides Sub BuildMenu(rzSelectedNode As WebTreeNode)

        ' With Option Strict Off this is an implicit narrowing cast. A node that is not a
        ' ConfigExplorerNode throws InvalidCastException here, before anything is shown.
        Dim rzExplorerNode As ConfigExplorerNode = rzSelectedNode
        ' The code that follows only sets Visible to True for most entries, so any entry not named
        ' in the matching branch keeps whatever state ClearMenu leaves it in.
        ClearMenu()

        ' Select Case True runs the first Case whose TypeOf test is true, so the order of these
        ' branches decides which one handles a node.
        Select Case True
            Case TypeOf rzExplorerNode Is ConfigExplorerNode_Item
                Dim rzItemNode As ConfigExplorerNode_Item = rzExplorerNode

                ' Display, Edit and Delete are switched on for every item node. Edit and Delete
                ' may be switched off again by the read-only check further down.
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_DISPLAY_CI).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_UPDATE_CI).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_DELETE_CI).Visible = True

                ' Promote is offered for any object whose type, derived from its ObjectID, is not
                ' Model.
                If rzItemNode.ItemObjSpec.ObjectID.GetWeltavelObjectTypeFromObjectId <> WeltavelObjectType.Model Then
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_PROMOTE_CI).Visible = True
                End If

                ' Version Pedigree and Create new Version appear only when the type derived from
                ' the ObjectID is non-zero.
                If rzItemNode.ItemObjSpec.ObjectID.GetWeltavelObjectTypeFromObjectId <> 0 Then
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_PEDIGREE).Visible = True
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_CREATECIV).Visible = True
                End If

                Items.ElementAtOrDefault(MenuItemEntry.ITEM_HISTORY_CI).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_PRINT_CI).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_REPORT_CI).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_LIST_RELATED).Visible = True

                ' An item reached through a relationship carries the id of that link. In Visual
                ' Basic a Nothing string compares equal to "", so a missing LinkId also keeps the
                ' three link entries hidden.
                If rzItemNode.LinkId <> "" Then
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_LINKSEPARATOR).Visible = True
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_DISPLAY_LINK).Visible = True
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_HISTORY_LINK).Visible = True
                End If

                Items.ElementAtOrDefault(MenuItemEntry.ITEM_OPTIONSSEPARATOR).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_SETROOT).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_OPENNEWEXPLORER).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_REFRESH).Visible = True

                ' Copy to Clipboard
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_CLIPBOARD_SEP).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_COPYTOCLIPBOARD).Visible = True

                ' Load custom elements
                Dim rzCIObjs As WeltavelObjects = New WeltavelObjects

                ' Hide the custom entry; the separator is shown only if LoadCustomSubmenu loads items.
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_CUSTOM).Visible = False
                ' The Boolean that LoadCustomSubmenu returns becomes the separator's visibility.
                ' With no custom items, the menu therefore ends at the clipboard group with no
                ' trailing separator.
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_CUSTOM_SEP).Visible = LoadCustomSubmenu(Items, rzItemNode.ItemObjSpec)

                ' Access Level Permissions are for Item Owners only so set to false for Non Owners
                If gzSession.User.AccessLevel = User.eAccessLevel.ReadOnly Then
                    ' This check comes after every step that shows entries, so for a read-only
                    ' user it wins over them. Edit, Delete, Promote, Create new Version and the
                    ' clipboard pair end up hidden even where an earlier test showed them.
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_UPDATE_CI).Visible = False
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_DELETE_CI).Visible = False
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_PROMOTE_CI).Visible = False
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_CREATECIV).Visible = False
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_CLIPBOARD_SEP).Visible = False
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_COPYTOCLIPBOARD).Visible = False
                End If

            Case TypeOf rzExplorerNode Is ConfigExplorerNode_Link

                ' List linked Items is offered only once the link node is expanded and has
                ' children, because its handler builds its list from the node's child nodes.
                If rzExplorerNode.IsExpanded = True AndAlso rzExplorerNode.Nodes.Count > 0 Then
                    ' List items linked by this relationship i.e. children of this node
                    Items.ElementAtOrDefault(MenuItemEntry.ITEM_LIST_LINKED).Visible = True
                End If

                Items.ElementAtOrDefault(MenuItemEntry.ITEM_REFRESH).Visible = True

            Case TypeOf rzExplorerNode Is ConfigExplorerNode_VersionOf

                ' VersionOf and Versions nodes get only List related Items and Refresh.
                ' Explorer_MenuItem_ListRelated reads their ItemObjId instead of an ItemObjSpec.
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_LIST_RELATED).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_REFRESH).Visible = True


            Case TypeOf rzExplorerNode Is ConfigExplorerNode_Versions

                Items.ElementAtOrDefault(MenuItemEntry.ITEM_LIST_RELATED).Visible = True
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_REFRESH).Visible = True

            Case Else
                ' Refresh is switched on in every branch, which matches its handler: it casts only
                ' to the base ConfigExplorerNode.
                Items.ElementAtOrDefault(MenuItemEntry.ITEM_REFRESH).Visible = True
        End Select

        ' Stored last. Every handler below depends on this field still holding the node this menu
        ' was built for.
        mzSelectedNode = rzSelectedNode

    End Sub

    ''' <summary>
    ''' Like every handler here, it wraps its work in Try so that any failure, including an invalid
    ''' cast of mzSelectedNode, shows as a modal error built from WeltavelError.CIM001 instead of
    ''' escaping the click event.
    ''' </summary>
    Private Sub Explorer_Menuitem_DisplayCI(sender As Object, e As System.EventArgs)
        Try

            ' Display Item
            Call DisplayCI(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID, False)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub Explorer_MenuItem_Update(sender As Object, e As EventArgs)
        Try
            ' Display Update Form for Selected CI
            Call WeltavelCommonFunctions.UpdateCI(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Explorer_MenuItem_Delete(sender As Object, e As EventArgs)
        Try
            Dim rzReason As ReasonInfo = Nothing
            ' The third argument is passed as Nothing. Any confirmation or reason prompt is left
            ' to Form_Delete.
            Form_Delete.DisplayModal(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID, Nothing)


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Explorer_MenuItem_Pedigree(sender As Object, e As EventArgs)
        Try
            ' Display CI Pedigree for Selected CI
            Dim sItemObjId As String = CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID
            ' Uses the desktop that GetDesktop returns for this browser window, so the pedigree
            ' opens in the same session's desktop.
            GetDesktop(BrowserWindow).DisplayPedigree(sItemObjId)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Explorer_MenuItem_NewVersion(sender As Object, e As EventArgs)
        Try
            ' Display Create Version Form for Selected CI
            Call WeltavelCommonFunctions.CreateCIVersion(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub


    Private Sub Explorer_MenuItem_HistoryCI(sender As Object, e As EventArgs)
        Try
            ' Display Action History for Selected CI
            Call DisplayActionHistory(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Explorer_MenuItem_PrintCI(sender As Object, e As EventArgs)
        Try
            ' Page Setup and Print Item
            Dim rzItemPrinter As New ItemPrinter(CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec)
            ' Print and Report each build their own ItemPrinter from the node's ItemObjSpec. They
            ' differ only in the method called on it.
            rzItemPrinter.Print(BrowserWindow)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Explorer_MenuItem_ReportCI(sender As Object, e As EventArgs)
        Try
            ' Page Setup and Report Item
            Dim rzItemPrinter As New ItemPrinter(CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec)
            rzItemPrinter.Report(BrowserWindow)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Explorer_CopyToWeltavelClipboard(sender As Object, e As EventArgs)
        Try
            ' The clipboard call takes a LiveObjects collection, so the single selected spec is
            ' wrapped in a one-element collection.
            Dim rzItems As New LiveObjects
            rzItems.Add(CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec)
            WeltavelCommonFunctions.CopyItemsToWeltavelClipboard(BrowserWindow, rzItems)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Explorer_MenuItem_ListLinkedItems(sender As Object, e As EventArgs)
        Try
            ' List Items Linked by Selected Link Type

            ' List all Items Linked to mrzSelectedNode
            Dim rzItemIds As New KeyList
            Dim rzLinkNode As ConfigExplorerNode_Link = CType(mzSelectedNode, ConfigExplorerNode_Link)
            ' The typed loop variable casts each child to ConfigExplorerNode_Item. A child of any
            ' other type throws InvalidCastException, which the Catch turns into the error dialog.
            For Each rzChildNode As ConfigExplorerNode_Item In rzLinkNode.Nodes
                rzItemIds.Add(rzChildNode.ItemObjSpec.ObjectID)
            Next

            ' Display Item ID List with Comment based on Link Type
            Dim sComment As String = String.Format("Items related to {0} with relationship {1}", GetColouredObjectSpec(CType(rzLinkNode.Parent, ConfigExplorerNode_Item).ItemObjSpec, DisplayMode.Display), rzLinkNode.Text)
            GetDesktop(BrowserWindow).DisplayItemList(rzItemIds, sComment)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub


    Private Sub Explorer_MenuItem_ListRelated(sender As Object, e As EventArgs)
        Try
            ' List Items Related to Selected CI in new Tab named "Item ID"
            '     may repeat many times

            ' Get ItemObjId
            Dim rzExplorerNode As ConfigExplorerNode = mzSelectedNode

            ' Stays "" only if the node matches none of the three cases. BuildMenu switches this
            ' entry on only in the Item, VersionOf and Versions branches.
            Dim sItemObjId As String = ""

            Select Case True
                Case TypeOf rzExplorerNode Is ConfigExplorerNode_Versions
                    sItemObjId = CType(rzExplorerNode, ConfigExplorerNode_Versions).ItemObjId
                Case TypeOf rzExplorerNode Is ConfigExplorerNode_VersionOf
                    sItemObjId = CType(rzExplorerNode, ConfigExplorerNode_VersionOf).ItemObjId
                Case TypeOf rzExplorerNode Is ConfigExplorerNode_Item
                    sItemObjId = CType(rzExplorerNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID
            End Select

            ' The id is wrapped in a one-element KeyList. The list heading is the coloured spec
            ' looked up from the session cache for that same id.
            Call ListItemsRelatedTo(BrowserWindow, New KeyList(sItemObjId), GetColouredObjectSpec(gzSession.Cache.GetObjectSpec(sItemObjId), DisplayMode.Display))

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Explorer_MenuItem_Promote(sender As Object, e As EventArgs)
        Try
            ' Display Promote Form for Selected CI
            Form_Promote.DisplayModal(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID, Nothing, Nothing)


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub Explorer_Menuitem_DisplayLink(sender As Object, e As System.EventArgs)
        Try
            ' Display Link
            Call DisplayLink(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).LinkId)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub Explorer_MenuItem_HistoryLink(sender As Object, e As System.EventArgs)
        Try
            ' Display Action History for Selected LiveObjectLink
            Call WeltavelCommonFunctions.DisplayActionHistory(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).LinkId)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Re-runs Explore on the tree that owns the node, with this item's spec as the new root, so
    ''' the current tree is rebuilt in place rather than opened in a new tab.
    ''' </summary>
    Private Sub Explorer_MenuItem_SetRoot(sender As Object, e As EventArgs)
        Try
            ' Reset the Explorer using the Selected CI as the Root

            CType(mzSelectedNode.GetWebTree, ConfigExplorerTreeView).Explore(CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub


    Private Sub Explorer_MenuItem_NewWindow(sender As Object, e As EventArgs)
        Try

            ' Opens the selected objectId in a new explorer
            WeltavelCommonFunctions.ExploreCI(BrowserWindow, CType(mzSelectedNode, ConfigExplorerNode_Item).ItemObjSpec.ObjectID)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub Explorer_MenuItem_Refresh(sender As Object, e As EventArgs)
        Try

            ' Refresh the selected node and expand
            Dim mrzExplorerTreeView As ConfigExplorerTreeView = CType(mzSelectedNode.GetWebTree, ConfigExplorerTreeView)
            ' The cast goes only to the base ConfigExplorerNode, so Refresh works for item, link,
            ' version and any other explorer node that BuildMenu handles.
            Dim rzExplorerNode As ConfigExplorerNode = CType(mzSelectedNode, ConfigExplorerNode)
            mrzExplorerTreeView.RefreshNode(rzExplorerNode)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

End Class
