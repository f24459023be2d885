''' <summary>
''' Context menu for a selected activity row. It offers Display, Explore and History for the
''' activity's primary object, or a disabled placeholder when that object type is unsupported.
''' BuildMenu runs first: it calls ClearMenu, stores the row's activity in mSelectedActivity, and
''' shows and relabels only the items that suit the object id prefix and the activity type. The item
''' handlers later act on that stored activity, so they rely on BuildMenu having run with exactly
''' one row.
''' </summary>
Public Class ActivityContextMenu
    Inherits WeltavelListViewContextMenu

    Private mSelectedActivity As Common.Activity

    Private mDisplayItem As Wasp.WebMenuItem
    Private mExploreItem As Wasp.WebMenuItem
    Private mHistoryItem As Wasp.WebMenuItem
    Private mUnavailableItem As Wasp.WebMenuItem

    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow)

        'Display item
        mDisplayItem = New Wasp.WebMenuItem(BrowserWindow, "Display", False, AddressOf MenuItem_DisplayActivityObject, "Fetching item...")
        Items.Add(mDisplayItem)

        'Explore item
        mExploreItem = New Wasp.WebMenuItem(BrowserWindow, "Explore", False, AddressOf MenuItem_ExploreActivityCI)
        Items.Add(mExploreItem)

        'History item
        mHistoryItem = New Wasp.WebMenuItem(BrowserWindow, "History", False, AddressOf MenuItem_HistoryActivityObject)
        Items.Add(mHistoryItem)

        'Unavailable item (used to substitute for above items if the underlying item is not available on the client)
        mUnavailableItem = New Wasp.WebMenuItem(BrowserWindow, "No actions available for this item", False, Nothing)
        mUnavailableItem.Enabled = False
        Items.Add(mUnavailableItem)

        DefaultItem = -1

    End Sub

    Public Overrides Sub BuildMenu(ByVal rSelectedRows As List(Of Wasp.DataStoreRow))

        Call ClearMenu()

        ' Any selection other than exactly one row leaves the menu cleared and mSelectedActivity
        ' as it was from the previous build.
        If rSelectedRows.Count <> 1 Then Exit Sub
        mSelectedActivity = CType(rSelectedRows(0).Tag, Common.Activity)

        'Configure menu items
        Dim _strTargetObjectID As String = mSelectedActivity.PrimaryObjectID

        ' Only Group, User, CI, Link and CIVersion objects get past this check; every other type
        ' shows only the placeholder.
        Select Case Common.StringExtensions.GetWeltavelObjectTypeFromObjectId(_strTargetObjectID)
            Case Common.WeltavelObjectType.Group, Common.WeltavelObjectType.User, Common.WeltavelObjectType.CI, Common.WeltavelObjectType.Link, Common.WeltavelObjectType.CIVersion
                'No action here
            Case Else
                'Object type not supported
                mUnavailableItem.Visible = True
                Exit Sub
        End Select

        ' Only the first word of the activity type name matters. A name starting "Delete" becomes
        ' "DELETE", which suppresses Display and Explore but still allows History.
        Dim _strActivityType As String = Common.Activity.ToString(mSelectedActivity.Type).Split(" "c)(0).ToUpper
        Select Case _strActivityType
            Case "DELETE"
                'Don't display for deleted item/object

            Case Else

                ' The id prefix chooses the Display label, and ids matching none of these prefixes
                ' get no Display entry.
                If _strTargetObjectID.StartsWith("OLK:") Then
                    mDisplayItem.Text = "Display link details"
                    mDisplayItem.Visible = True
                ElseIf _strTargetObjectID.StartsWith("USR:") Then
                    mDisplayItem.Text = "Display user details"
                    mDisplayItem.Visible = True
                ElseIf _strTargetObjectID.StartsWith("CI") Then
                    mDisplayItem.Text = "Display " & gzSession.Cache.ResolveObjectReferences(mSelectedActivity.PrimaryObjectSpec)
                    mDisplayItem.Visible = True
                End If

                If _strTargetObjectID.StartsWith("CI") Then
                    mExploreItem.Text = "Explore " & gzSession.Cache.ResolveObjectReferences(mSelectedActivity.PrimaryObjectSpec)
                    mExploreItem.Visible = True
                End If
        End Select

        ' History is offered only for link and CI ids, whatever the activity type.
        If _strTargetObjectID.StartsWith("OLK:") Then
            mHistoryItem.Text = "History of link"
            mHistoryItem.Visible = True
        ElseIf _strTargetObjectID.StartsWith("CI") Then
            mHistoryItem.Text = "History of " & gzSession.Cache.ResolveObjectReferences(mSelectedActivity.PrimaryObjectSpec)
            mHistoryItem.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Dispatches on the id prefix. Here the link test is "OLK" without a colon, and anything that
    ''' is neither CI nor OLK is shown as a user.
    ''' </summary>
    Public Sub MenuItem_DisplayActivityObject(sender As Object, e As EventArgs)
        If mSelectedActivity.PrimaryObjectID.StartsWith("CI") Then
            Call GetDesktop(BrowserWindow).DisplayItem(mSelectedActivity.PrimaryObjectID)
        ElseIf mSelectedActivity.PrimaryObjectID.StartsWith("OLK") Then
            Call Form_DisplayLink.Display(BrowserWindow, mSelectedActivity.PrimaryObjectID, DisplayMode.Display)
        Else
            Call GetDesktop(BrowserWindow).DisplayUser(mSelectedActivity.PrimaryObjectID)
        End If
    End Sub

    Public Sub MenuItem_ExploreActivityCI(sender As Object, e As EventArgs)
        Call GetDesktop(BrowserWindow).ExploreItem(mSelectedActivity.PrimaryObjectID)
    End Sub

    Public Sub MenuItem_HistoryActivityObject(sender As Object, e As EventArgs)
        Call GetDesktop(BrowserWindow).DisplayHistory(mSelectedActivity.PrimaryObjectID)
    End Sub

End Class
