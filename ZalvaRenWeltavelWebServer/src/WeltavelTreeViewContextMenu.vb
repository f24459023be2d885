' Context-menu actions for the Weltavel tree view, plus a base menu that assembles them. Each menu
' item overrides Click_Handler and works on the menu's SelectedItems, running queries, executing a
' template, opening update forms or displaying a published query. Subclasses of
' WeltavelTreeViewContextMenu build their menu for each node. They use helpers here to fill a
' Create submenu from the bucket's valid item types and a submenu of plug-in actions. The Create
' handler reads the bucket ID that LoadCreateSubmenu stores, so that helper must run before the
' handler fires.
Imports System.Web

Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_RunQuery
    Inherits WeltavelMenuItem

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "Run", False, Nothing, "", "weltavel-icon-actionRun", "")
    End Sub

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrText As String)
        ' This overload takes caller-supplied text and shows no icon.
        MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "", "")
    End Sub

    Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
        ' Every selected item is treated as a UserQuery, and each one opens in run mode on the
        ' desktop.
        For Each zQuery As UserQuery In rzContextMenu.SelectedItems
            Globals.GetDesktop(BrowserWindow).DisplayQuery(zQuery, PublishableItemDisplayMode.Run)
        Next
    End Sub

End Class

Public Class MenuItem_Template
    Inherits WeltavelMenuItem

    Private mzTemplate As WeltavelWebTemplate

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow, ByVal rzTemplate As WeltavelWebTemplate)
        MyBase.New(rBrowserWindow, rzTemplate.Description, False, Nothing, "", "", "")
        Me.mzTemplate = rzTemplate
    End Sub

    Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
        ' Selected items are copied into a WeltavelObjects collection, which is the form that the
        ' template's Execute takes.
        Dim colWeltavelObjects As New WeltavelObjects
        For Each zItem As WeltavelObject In rzContextMenu.SelectedItems
            colWeltavelObjects.Add(zItem)
        Next

        Dim zErr As New ErrorInfo
        ' The ErrorInfo is shown modally only when Execute returns more than zero. A result of
        ' zero or less shows nothing.
        If mzTemplate.Execute(colWeltavelObjects, zErr) > 0 Then Form_ErrorDisplay.DisplayModal(BrowserWindow, zErr)
    End Sub

End Class

''' <summary>
''' Edit action. Only config items, stems, versions, persons and locations open an update form.
''' Incidents, change requests, known errors and any other type get no action.
''' </summary>
Public Class MenuItem_UpdateItem
    Inherits WeltavelMenuItem

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "Edit", False, Nothing, "Fetching item...", "weltavel-icon-itemEdit", "")
    End Sub

    Protected Overrides Sub Click_Handler(ByVal rContextMenu As WeltavelContextMenu)
        For Each zWeltavelObject As WeltavelObject In rContextMenu.SelectedItems
            Dim objectID As String = zWeltavelObject.ObjectID
            Dim typ As WeltavelObjectType = zWeltavelObject.WeltavelObjectType

            Select Case typ
                Case WeltavelObjectType.Incidents,
                     WeltavelObjectType.ChangeRequests,
                     WeltavelObjectType.KnownError

                Case WeltavelObjectType.CI, WeltavelObjectType.CIStem, WeltavelObjectType.CIVersion,
                     WeltavelObjectType.Person,
                     WeltavelObjectType.Location
                    ' UpdateCI is called once for each matching item, with that item's object ID.
                    WeltavelCommonFunctions.UpdateCI(BrowserWindow, objectID)
            End Select
        Next
    End Sub
End Class

Public Class MenuItem_UserQuery
    Inherits WeltavelMenuItem

    Public Query As UserQuery

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow, ByVal rUserQuery As UserQuery)
        ' The menu text is the query's published display name, and the icon comes from the query's
        ' type and privacy.
        MyBase.New(rBrowserWindow, rUserQuery.PublishingOptions.DisplayName, False, Nothing, "Running query...", GetIconCls(rUserQuery), "")
        Query = rUserQuery
    End Sub

    Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
        ' Nothing happens when no query is set, because Query is a public field that can be
        ' cleared after construction.
        If Query Is Nothing Then Return
        WeltavelCommonFunctions.DisplayPublishableItem(BrowserWindow, Query.ObjectID, PublishableItemDisplayMode.Run)
    End Sub

    ''' <summary>
    ''' Maps query type and privacy to an icon class. A private CQL query gives
    ''' "weltavel-icon-cqlPrivate" and a public reporting SQL query gives "weltavel-icon-sqlPublic".
    ''' Find, or any other type, gives an empty string.
    ''' </summary>
    Private Shared Function GetIconCls(ByVal rQuery As UserQuery) As String
        Select Case rQuery.Type
            Case Common.UserQuery.QueryType.CQL
                If rQuery.PublishingOptions.IsPrivate Then
                    Return "weltavel-icon-cqlPrivate"
                Else
                    Return "weltavel-icon-cqlPublic"
                End If
            Case Common.UserQuery.QueryType.ReportingDbSql
                If rQuery.PublishingOptions.IsPrivate Then
                    Return "weltavel-icon-sqlPrivate"
                Else
                    Return "weltavel-icon-sqlPublic"
                End If
            Case Common.UserQuery.QueryType.Find
        End Select

        Return ""
    End Function

End Class

Public MustInherit Class WeltavelTreeViewContextMenu
    Inherits WeltavelContextMenu

    Protected mzSelectedNode As WebTreeNode     ' the node highlighted when the user right-clicks
    Protected mstrBucketObjID As String          ' Used by the "Create" action

    Public MustOverride Sub BuildMenu(ByVal rzSelectedNode As WebTreeNode)

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        Dynamic = True
    End Sub

    ''' <summary>
    ''' Rebuilds the Create submenu for one bucket, offering each creatable item type that the
    ''' bucket accepts. With three types where only the second is both creatable and valid in the
    ''' bucket, the submenu ends up with a single item.
    ''' </summary>
    Protected Sub LoadCreateSubmenu(ByRef rstrBucketObjID As String, ByRef rzMenuItemToAddTo As WebMenuItem)
        mstrBucketObjID = rstrBucketObjID

        ' Old entries are cleared first, so repeated right-clicks do not pile up items.
        rzMenuItemToAddTo.SubMenu.Items.Clear(True)
        Dim zItemList As New Generic.List(Of WebMenuItem)

        Dim zBucket As Bucket = gzSession.Cache.Buckets(mstrBucketObjID)
        Dim intCITypeCount As Integer = gzSession.Cache.CITypes.Count
        ' The cache's item-type collection is walked by index, from 1 to its count.
        For lngIndex As Integer = 1 To intCITypeCount
            Dim zCIType As ItemType = gzSession.Cache.CITypes.Item(lngIndex)
            If zCIType.IsCreatable Then
                If zBucket.ValidItemTypes.Contains(zCIType.ObjectID) Then
                    zItemList.Add(New MenuItem_CreateCI(BrowserWindow, zCIType.ToString, zBucket.ObjectID, zCIType.ObjectID))
                End If
            End If
        Next

        rzMenuItemToAddTo.SubMenu.Items.Add(zItemList.ToArray)
    End Sub

    ''' <summary>
    ''' Adds an entry for every object-action plug-in that supports the selected object for the
    ''' current user and privileges. Returns True if at least one entry was added. A plug-in that
    ''' throws while being checked is reported and skipped, and the remaining plug-ins are still
    ''' checked.
    ''' </summary>
    Protected Function LoadCustomSubmenu(ByVal rzCustomItems As WebMenuComponentList, ByVal rzSelectedObject As WeltavelObject) As Boolean
        Dim blnFound As Boolean = False
        Dim colWeltavelObjects As New WeltavelObjects
        colWeltavelObjects.Add(rzSelectedObject)
        ' MenuItem_PlugIn hands the plug-in the menu's SelectedItems when clicked.
        SelectedItems = New ArrayList From {rzSelectedObject}
        For Each zPlugInObjectAction As WeltavelWebPlugIn In Globals.gzPlugInManager.PlugIns.Values
            If TypeOf zPlugInObjectAction Is WeltavelWebPlugInObjectAction Then
                Dim zPlugIn As WeltavelWebPlugInObjectAction = zPlugInObjectAction
                Try
                    If zPlugIn.IsSupporting(gzSession.User, gzSession.MemberPrivileges, colWeltavelObjects) Then
                        rzCustomItems.Add(New MenuItem_PlugIn(Me.BrowserWindow, zPlugIn, zPlugIn.GetMaskMessage, ""))
                        blnFound = True
                    End If
                Catch ex As Exception
                    Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG001(zPlugIn, ex))
                End Try
            End If
        Next

        Return blnFound
    End Function

    Protected Sub Treeview_MenuItem_CreateCIFromList(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The sender is expected to be the clicked MenuItem_CreateCI, which carries the bucket
            ' and the item type.
            Dim zMenuItem As MenuItem_CreateCI = sender
            WeltavelCommonFunctions.CreateCI(BrowserWindow, zMenuItem.Bucket, zMenuItem.CIType)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Protected Sub Treeview_MenuItem_CreateCI(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The selected node's Tag must hold an ItemType, and the bucket comes from the last
            ' LoadCreateSubmenu call.
            Dim zCIType As ItemType = mzSelectedNode.Tag
            WeltavelCommonFunctions.CreateCI(BrowserWindow, mstrBucketObjID, zCIType.ObjectID)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

End Class
