Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class FieldControl_GroupUser
    Inherits FieldControl_Base

    Const DEFAULT_WIDTH = 300

    Friend WithEvents cboGroupUserList As WebComboBox
    Friend WithEvents cmdMe As WebButton
    Friend WithEvents cmdMeDropDown As WebSplitButton
    Friend WithEvents cmdDisplayUser As WebButton

#Region " Constructor "

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)

        ' This call is required by the WebGUI Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region "Initialisation"

    Private Sub InitializeComponent()

        '  
        ' FieldControl_GroupUser
        '  
        MaxHeight = Absolute(25)

        cboGroupUserList = New WebComboBox(BrowserWindow, True)
        cboGroupUserList.Editable = True
        cboGroupUserList.Sort(SortOrder.ASC)

        cmdDisplayUser = New WebButton(Me.BrowserWindow, Nothing)
        cmdDisplayUser.UI = "toolbar-grey-button"
        cmdDisplayUser.IconCls = "x-fa fa-user"
        cmdDisplayUser.ToolTipText = "Display user details"
        cmdDisplayUser.Margins = New Margin(5, 0, 0, 0)
        cmdDisplayUser.Height = Percentage(100)

        cmdMeDropDown = New WebSplitButton(BrowserWindow, Nothing)
        cmdMeDropDown.Text = "Me"
        cmdMeDropDown.Margins = New Margin(5, 0, 0, 0)
        cmdMeDropDown.Height = Percentage(100)

        cmdMe = New WebButton(BrowserWindow, Nothing)
        cmdMe.Text = "Me"
        cmdMe.Margins = New Margin(5, 0, 0, 0)
        cmdMe.Height = Percentage(100)

        Controls.Add(cboGroupUserList)
        Controls.Add(cmdDisplayUser)
        Controls.Add(cmdMe)
        Controls.Add(cmdMeDropDown)
        Controls.Add(ErrorIndicator)

    End Sub

#End Region

#Region "Field Control Overrides"

    Protected Overrides Sub InitialiseControl()

        Try
            cmdDisplayUser.ToolTipText = "Show user details"

            'Set the width of the combo box based on the display item's control width
            Dim controlWidth = 0
            If mzDisplayItem IsNot Nothing Then
                controlWidth = mzDisplayItem.ControlWidth
                cboGroupUserList.ToolTipText = mzDisplayItem.HelpText
            End If
            If controlWidth <= 0 Then 'Couldn't get a width - set to a default
                controlWidth = DEFAULT_WIDTH
            End If
            ' Widens the combo by 17% over the configured width, so the default of 300 becomes
            ' 351.
            cboGroupUserList.Width = Absolute(CInt(controlWidth * 1.17F))

            If meFieldControlMode = FieldControlMode.Display Then
                'Ensure the selected item is the one in the DB - if not, production issues!
                cboGroupUserList.SelectedItem = cboGroupUserList.AddItem(mzFieldData.Value, gzSession.Cache.ToString(mzFieldData.Value))
                Return

            Else
                ' The blank entry is added first and selected, so an empty value always has an
                ' item to match.
                cboGroupUserList.SelectedItem = cboGroupUserList.AddItem("", "")

                If (mzFieldDef.Type = FieldDef.FieldType.User) Then
                    For Each objUser As User In gzSession.Cache.Users
                        ' Disabled users are not listed, so a stored disabled user ID finds no
                        ' item in SetDisplayValue and is reported and cleared.
                        If objUser.IsEnabled Then
                            cboGroupUserList.AddItem(objUser.ObjectID, objUser.DisplayName)
                        End If
                    Next
                    ' A user field keeps only the plain Me button.
                    Controls.Remove(cmdMeDropDown)
                Else
                    For Each objGroup As Group In gzSession.Cache.Groups
                        If (objGroup.IsWorkflow) Then
                            Dim strGroupSelectionValue = objGroup.ObjectID
                            If (mzFieldDef.Type = FieldDef.FieldType.GroupUser) Then
                                'Append a slash to the Group ID if we're selecting a member because
                                'the member value is a Group ID and User ID combination, e.g.:
                                ' GROUP:9001/USER:100
                                strGroupSelectionValue &= "/"
                            End If
                            ' In member mode a group entry's key ends in "/", so it never equals a
                            ' group/user key built below.
                            cboGroupUserList.AddItem(strGroupSelectionValue, objGroup.Name)
                        End If
                    Next

                    If (mzFieldDef.Type = FieldDef.FieldType.Group) Then
                        'If we're a Group only field, then only display the groups
                        'of which the current user is a member, removing the cmd Me's
                        Dim colGroupsOfWhichUserMember As New KeyList

                        'OK, work out which workflow groups we're a member of
                        For Each objGroupMemberList As GroupMemberList In mzGroupsAndUserMembers
                            Dim objGroup = gzSession.Cache.Groups(objGroupMemberList.GroupID)

                            ' Only workflow groups that list the current user as a member count as
                            ' home groups.
                            If objGroup.IsWorkflow AndAlso objGroupMemberList.MemberIDs.Contains(gzSession.User.ObjectID) Then
                                'We have a assignment being a workflow group and this user is a member
                                'of that group
                                colGroupsOfWhichUserMember.Add(objGroup.ObjectID)
                            End If
                        Next

                        'Either remove the dropdowns if there are too many, or change the tooltip if
                        'we just have the one.
                        cmdMe.Text = "Home Group"

                        ' None hides both buttons, one keeps the plain button, and two or more
                        ' keep the split button with one menu entry per group.
                        Select Case colGroupsOfWhichUserMember.Count
                            Case 0
                                Controls.Remove(cmdMe)
                                Controls.Remove(cmdMeDropDown)

                            Case 1
                                Controls.Remove(cmdMeDropDown)

                            Case Else
                                Controls.Remove(cmdMe)
                                For Each strGroupId As String In colGroupsOfWhichUserMember
                                    'Add a drop-down for the home group
                                    Dim mnuGroup = New WebMenuItem(BrowserWindow, gzSession.Cache.ToString(strGroupId))
                                    ' GroupUserClicked reads this "ID" entry back as the key to
                                    ' select, so it must hold an exact list key.
                                    mnuGroup.UserData.Add("ID", strGroupId)
                                    AddHandler mnuGroup.Click, AddressOf GroupUserClicked
                                    cmdMeDropDown.DropDownMenu.Items.Add(mnuGroup)
                                Next
                        End Select

                    Else
                        'We are a Member field, so we want to get the home group and Me combination,
                        'then allow an option to select ANY UserMember, depending on the
                        'correct role capability

                        Dim colGroupUserMemberCombinationHomeGroup As New KeyList

                        'OK, work out which workflow groups we're a member of
                        For Each objGroupMemberList As GroupMemberList In mzGroupsAndUserMembers
                            Dim objGroup = gzSession.Cache.Groups(objGroupMemberList.GroupID)

                            If objGroup.IsWorkflow Then
                                For Each strUserID As String In objGroupMemberList.MemberIDs
                                    Dim objUser = gzSession.Cache.Users.Item(strUserID)
                                    ' Keys take the form "group/user", the same form that
                                    ' cmdMe_Click and the [ME] substitution build, so those
                                    ' selections can find these items.
                                    cboGroupUserList.AddItem(objGroup.ObjectID & "/" & objUser.ObjectID, objGroup.Name & " / " & objUser.FullName)
                                    If strUserID = gzSession.User.ObjectID Then
                                        'We have a assignment being a workflow group and this user is a member
                                        'of that group
                                        colGroupUserMemberCombinationHomeGroup.Add(objGroup.ObjectID & "/" & strUserID)
                                    End If
                                Next strUserID
                            End If
                        Next

                        'Either remove the dropdowns if there are too many, or change the tooltip if
                        'we just have the one.
                        Select Case colGroupUserMemberCombinationHomeGroup.Count
                            Case 0
                                Controls.Remove(cmdMe)
                                Controls.Remove(cmdMeDropDown)

                            Case 1
                                Controls.Remove(cmdMeDropDown)

                            Case Else
                                Controls.Remove(cmdMe)
                                For Each strGroupUserMemberComnbi As String In colGroupUserMemberCombinationHomeGroup
                                    'Add a drop-down for the home group
                                    Dim mnuGroup = New WebMenuItem(BrowserWindow, gzSession.Cache.ToString(strGroupUserMemberComnbi))
                                    mnuGroup.UserData.Add("ID", strGroupUserMemberComnbi)
                                    AddHandler mnuGroup.Click, AddressOf GroupUserClicked
                                    cmdMeDropDown.DropDownMenu.Items.Add(mnuGroup)
                                Next
                        End Select

                    End If
                End If
            End If

            'Strip out all occurrences of [ME]
            Select Case mzFieldDef.Type
                Case FieldDef.FieldType.User
                    ' Value must not be Nothing here. Calling Equals on it would throw and be
                    ' wrapped as an initialise exception.
                    If mzFieldData.Value.Equals("[ME]", StringComparison.OrdinalIgnoreCase) Then
                        mzFieldData.Value = gzSession.User.ObjectID
                    End If

                Case FieldDef.FieldType.Group
                    If mzFieldData.Value.Equals("[HOMEGROUP]", StringComparison.OrdinalIgnoreCase) Then
                        mzFieldData.Value = HomeGroupId
                    End If

                Case Else
                    If mzFieldData.Value.Equals("[ME]", StringComparison.OrdinalIgnoreCase) Then
                        ' Without a home group, [ME] clears the value instead of producing a key
                        ' that starts with "/".
                        If (HomeGroupId = "") Then
                            mzFieldData.Value = ""
                        Else
                            mzFieldData.Value = String.Format("{0}/{1}", HomeGroupId, gzSession.User.ObjectID)
                        End If
                    ElseIf mzFieldData.Value.Contains("[HOMEGROUP]", StringComparison.OrdinalIgnoreCase) Then
                        If (HomeGroupId = "") Then
                            mzFieldData.Value = ""
                        Else
                            ' String.Replace is case sensitive, so the whole value is upper-cased
                            ' first to match any casing of the token. Every other character in the
                            ' value is upper-cased too.
                            mzFieldData.Value = mzFieldData.Value.ToUpper.Replace("[HOMEGROUP]", HomeGroupId)
                        End If
                    End If
            End Select

            ' Must run after the substitution so the resolved ID, not the token, is selected.
            ' Through SelectItem it may also store the key and raise validation and change
            ' notification.
            SetDisplayValue()

            ' A blank or missing selection always leaves the field empty, whatever value came in.
            If cboGroupUserList.SelectedItem Is Nothing OrElse cboGroupUserList.SelectedItem.Key = "" Then
                mzFieldData.Value = ""
            End If

            'Validate all group user fields in isolation
            '(if the mzFieldData value is different to its database value
            If mzFieldData.IsChanged Then ValidateInIsolation()

        Catch ex As Exception

            ' Every failure is rethrown as one initialise exception carrying the full text of the
            ' inner exception.
            Throw New FieldControl_InitializeException(Me.GetType, "Error initialising GroupUser control", ex.ToString)

        End Try

    End Sub

    Protected Overrides Sub SetDisplayValue()

        'Select the correct item in the combo box
        Dim strValue = mzFieldData.Value
        SelectItem(strValue)

        ' A value with no matching list item is shown to the user as an error and then dropped.
        If Not strValue = "" AndAlso _
           (cboGroupUserList.SelectedItem Is Nothing OrElse cboGroupUserList.SelectedItem.Key <> strValue) Then
            'If there was a value but no matching selected item, display an error
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG028(mzDisplayItem.DisplayItemLabelTextOrLabelText, mzFieldData.FieldObjectID, strValue))
            'Also remove the erroneous value from the data object
            mzFieldData.Value = ""
        End If

    End Sub

    Protected Overrides Sub SetReadOnly()

        If IsReadOnly Then
            'The DropdownCombo has it's own read only method 
            cboGroupUserList.ReadOnly = True
            cmdMe.Visible = False
            cmdMeDropDown.Visible = False

        Else
            cboGroupUserList.ReadOnly = False
            cmdMe.Visible = True
            cmdMeDropDown.Visible = True

        End If

    End Sub

    Protected Overrides Sub SetMandatory()

        'Set the mandatory indicator if we're mandatory and no value is chosen
        SetMandatoryIndicator(mblnMandatory AndAlso mzFieldData.Value = "")

    End Sub

    Protected Overrides Sub SetThresholdColour(rzThresholdColours As ThresholdColours)

        cboGroupUserList.FieldStyle = GetFieldStyle(rzThresholdColours)

    End Sub

#End Region

#Region " cboGroupUser "

    Private Sub GroupUser_Leave(sender As Object, e As EventArgs) Handles cboGroupUserList.Leave

        Try
            'Always check if the value has changed
            CheckForChangeAndNotify()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
        End Try

    End Sub

    Private Sub CheckForChangeAndNotify()
        ' A read-only field never writes the selection back to the data.
        If IsReadOnly Then Return

        ' Assumes an item is selected. If none is, this throws, and the caller's handler reports
        ' the error. An unchanged key returns early, so repeated Leave events do not validate or
        ' notify again.
        If cboGroupUserList.SelectedItem.Key = mzFieldData.Value Then
            Return
        End If

        ' The value is stored before validating and notifying so that both see the new key.
        mzFieldData.Value = cboGroupUserList.SelectedItem.Key

        'Validate the field in isolation
        ValidateInIsolation()

        'Notify that a conditional field has changed
        NotifyFieldChanged()
    End Sub

    ''' <summary>
    ''' Both buttons share this handler. For a member field the key is built as home group and
    ''' current user, to match the keys added in InitialiseControl.
    ''' </summary>
    Private Sub cmdMe_Click(sender As Object, e As EventArgs) Handles cmdMe.Clicked, cmdMeDropDown.Clicked
        Try
            Select Case mzFieldDef.Type
                Case FieldDef.FieldType.User
                    SelectItem(gzSession.User.ObjectID)
                Case FieldDef.FieldType.Group
                    SelectItem(HomeGroupId)
                Case Else
                    SelectItem(String.Format("{0}/{1}", HomeGroupId, gzSession.User.ObjectID))
            End Select

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub GroupUserClicked(sender As Object, e As EventArgs)

        Try
            ' The menu item's "ID" entry holds a key set when the drop-down was built.
            SelectItem(DirectCast(DirectCast(sender, WebMenuItem).UserData("ID"), String))

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub SelectItem(rstrDataValue As String)

        ' If the key is not in the list, the change check works on whatever item stays selected.
        cboGroupUserList.Select(rstrDataValue)

        CheckForChangeAndNotify()

    End Sub

    Private Sub cmdDisplayUser_Click(sender As Object, e As EventArgs) Handles cmdDisplayUser.Clicked
        Try
            If cboGroupUserList.SelectedItem Is Nothing Then Return

            Dim gui = Globals.GetDesktop(Me.BrowserWindow)
            Dim Key = cboGroupUserList.SelectedItem.Key
            ' Passes everything from "USR:" onward. If the key lacks it, IndexOf returns -1 and
            ' Substring throws, which is reported below. The visibility rule in SelectionChanged
            ' keeps the button hidden for such keys.
            gui.DisplayUser(Key.Substring(Key.IndexOf("USR:")))
        Catch ex As Exception

            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))

        End Try
    End Sub

    Private Sub cboGroupUserList_SelectionChanged(sender As Object, e As EventArgs) Handles cboGroupUserList.SelectionChanged

        Try

            If cboGroupUserList.SelectedItem Is Nothing Then Return

            ' The button shows only for keys that contain a user part.
            cmdDisplayUser.Visible = cboGroupUserList.SelectedItem.Key.Contains("USR:")

        Catch ex As Exception

            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))

        End Try

    End Sub

#End Region

    Public Overrides Sub Focus()

        cboGroupUserList.Focus()

    End Sub

End Class
