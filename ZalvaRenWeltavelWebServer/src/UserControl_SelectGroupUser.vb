' Fills a combo box with workflow groups and their members and offers a shortcut button for
' selecting the current user. InitialiseControl first adds one entry per workflow group, keyed
' "groupID/", and then one entry per member of each workflow group, keyed "groupID/userID". While
' doing so it collects the keys of the session user's own memberships. With no such memberships no
' button appears, with one it adds MeButton, and with more it adds a dropdown that has a menu item
' for each membership. Both shortcuts select through SelectItem, and combo selection changes are
' raised again as this control's SelectionChanged.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Partial Public Class UserControl_SelectGroupUser


    Public Sub InitialiseControl()
        Dim zGroupList As GroupMemberListCollection = Nothing
        Dim zErrorInfo As ErrorInfo
        Dim mlErrorCode As Integer

        For Each zGroup As ZalvaRen.Weltavel.Common.Group In gzSession.Cache.Groups
            If zGroup.IsWorkflow Then
                ' Group-only keys end in a slash with an empty user part, so every key in the
                ' combo has the same "group/user" shape.
                Me.GroupUserCombo.AddItem($"{zGroup.ObjectID}/", zGroup.Name, Nothing)
            End If
        Next

        zErrorInfo = New ErrorInfo
        ' Codes from 1 to 4 show the error but loading continues; only codes above 4 stop before
        ' the member lists are read.
        mlErrorCode = gzSession.GetGroupsAndUserMembers(zGroupList, zErrorInfo)
        If mlErrorCode > 0 Then
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, zErrorInfo)
        End If

        If mlErrorCode > 4 Then
            Exit Sub
        End If

        'Add groups and users to combo box
        Dim zMeGroups As New KeyList

        For Each rzGroupMemberList As Common.GroupMemberList In zGroupList
            ' The group is looked up in the session cache by the list's group ID, and member lists
            ' of non-workflow groups are skipped.
            Dim rzGroup As Weltavel.Common.Group = gzSession.Cache.Groups(rzGroupMemberList.GroupID)

            If rzGroup.IsWorkflow Then
                For Each lstrUserId As String In rzGroupMemberList.MemberIDs
                    Dim rzUser As Weltavel.Common.User = gzSession.Cache.Users(lstrUserId)
                    Me.GroupUserCombo.AddItem(rzGroup.ObjectID & "/" & rzUser.ObjectID, rzGroup.Name & " / " & rzUser.FullName, Nothing)

                    ' Each of the session user's memberships is recorded under the same key as its
                    ' combo entry, so SelectItem can find it later.
                    If lstrUserId = gzSession.User.ObjectID Then
                        zMeGroups.Add($"{rzGroup.ObjectID}/{lstrUserId}")
                    End If
                Next
            End If

        Next

        ' The shortcut buttons are added to the control only here, so with zero memberships
        ' neither button is shown.
        Select Case zMeGroups.Count
            Case 0
                'Do nothing
            Case 1
                'Add the Me button to the screen
                MyBase.Controls.Add(Me.MeButton)
            Case Else
                'Add a menu item for each group and add the dropdown button
                For Each lstrGroupUserId As String In zMeGroups
                    Dim zItem As WebMenuItem
                    ' The menu text comes from the cache's ToString of the key, and the Tag keeps
                    ' the raw key for GroupUserClicked.
                    zItem = New WebMenuItem(MyBase.BrowserWindow, gzSession.Cache.ToString(lstrGroupUserId), False, AddressOf GroupUserClicked, "", "", "")
                    zItem.Tag = lstrGroupUserId
                    Me.MeDropdownButton.DropDownMenu.Items.Add(zItem)
                Next

                MyBase.Controls.Add(Me.MeDropdownButton)
        End Select
    End Sub

    ''' <summary>
    ''' This handles both buttons and always selects the key built from HomeGroupId and the session
    ''' user, not the membership picked from the dropdown; any exception is shown in a modal error
    ''' form.
    ''' </summary>
    Private Sub MeButton_Click(sender As Object, e As EventArgs) Handles MeButton.Clicked, MeDropdownButton.Clicked

        Try
            Me.SelectItem($"{HomeGroupId}/{gzSession.User.ObjectID}")
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub GroupUserClicked(sender As Object, e As EventArgs)

        Try
            ' The sender is the menu item whose Tag was set to a group/user key in
            ' InitialiseControl.
            Dim zItem As WebMenuItem = sender

            Me.SelectItem(DirectCast(zItem.Tag, String))
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub SelectItem(rstrDataValue As String)
        Me.GroupUserCombo.Select(rstrDataValue)
        Me.GroupUserCombo.Focus()
    End Sub

    Public Property [ReadOnly] As Boolean
        Get
            Return Me.GroupUserCombo.ReadOnly
        End Get
        Set(value As Boolean)
            Me.GroupUserCombo.ReadOnly = value
            ' The buttons are enabled inversely, so read-only mode also blocks the shortcut
            ' selection.
            Me.MeButton.Enabled = Not value
            Me.MeDropdownButton.Enabled = Not value
        End Set
    End Property

    Public Function GetSelectedGroupUserId() As String
        ' Returns "groupID/" for a group-only entry or "groupID/userID" for a member entry.
        Return CType(Me.GroupUserCombo.SelectedItem.Key, String)
    End Function

    Public Event SelectionChanged(sender As Object, e As EventArgs)

    Private Sub GroupUserCombo_SelectionChanged(sender As Object, e As EventArgs) Handles GroupUserCombo.SelectionChanged
        Try
            ' The event is raised again with this control as the sender, and exceptions thrown by
            ' handlers are shown in a modal error form instead of propagating.
            RaiseEvent SelectionChanged(Me, New EventArgs)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

End Class
