Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI


''' <summary>
''' A desktop tab shows one user's record in collapsible sections and lets the signed-in user edit
''' the contact, organisation and notes fields of their own record. The public GetInitialisedControl
''' resolves a cache key or Userid to a User, builds the control and runs Initialise. Initialise
''' loads privileges, fills the identity fields and the group/role grid, sets title and URL, then
''' enters Display mode. SetMode switches between Display and Update, reloading the editable fields
''' from mzUser and toggling read-only flags and toolbar buttons. Apply, Save and the Yes answer of
''' the close prompt all save through SaveUser, and a return code above 4 counts as failure
''' throughout.
''' </summary>
Public Class TabPanel_UserDetails
    Inherits DesktopTabPanel

    ''' <summary>
    ''' The record being shown. It is the baseline for PopulateEditableFields, GetUserFromScreen and
    ''' the unsaved-changes check, and SaveUser replaces it with the cached copy after each
    ''' successful save.
    ''' </summary>
    Private mzUser As User
    ''' <summary>
    ''' Set once in Initialise; in this class it is read only to build the tab URL.
    ''' </summary>
    Private mstrUserObjectID As String
    ''' <summary>
    ''' Privileges fetched in Initialise and passed unchanged to UpdateUser on every save.
    ''' </summary>
    Private mzUserPrivileges As MemberPrivileges
    ''' <summary>
    ''' Display or Update; the Closing handler reads it to decide whether to look for unsaved edits.
    ''' </summary>
    Private mMode As DisplayMode
    ''' <summary>
    ''' Shared label width so the labels line up across all the sections.
    ''' </summary>
    Public Const LABEL_WIDTH As Integer = 120
#Region "Form Designer"

    ''' <summary>
    ''' Every control is created and parented in InitializeComponent; WithEvents lets the Handles
    ''' clauses below bind the button clicks.
    ''' </summary>
    Friend WithEvents Toolbar As WebToolbar
    Friend WithEvents HeaderLabel As WebHtmlArea
    Friend WithEvents SaveButton As WebButton
    Friend WithEvents ApplyButton As WebButton
    Friend WithEvents EditButton As WebButton
    Friend WithEvents CancelButton As WebButton
    ''' <summary>
    ''' The identity fields never become editable: SetMode toggles only the contact, organisation
    ''' and notes fields.
    ''' </summary>
    Friend WithEvents grpIdentity As WebPanel
    Friend WithEvents txtUserid As WebTextBox
    Friend WithEvents txtFirstName As WebTextBox
    Friend WithEvents txtSurname As WebTextBox
    Friend WithEvents txtCompany As WebTextBox
    Friend WithEvents txtCanLogon As WebTextBox
    Friend WithEvents txtReadOnly As WebTextBox
    Friend WithEvents txtAdmin As WebTextBox
    Friend WithEvents txtUserObjID As WebTextBox
    Friend WithEvents grpContact As WebPanel
    Friend WithEvents grpEmail As WebPanel
    Friend WithEvents txtEmail As WebTextBox
    Friend WithEvents cmdSendEmail As WebButton
    Friend WithEvents txtPhone1 As WebTextBox
    Friend WithEvents txtPhone2 As WebTextBox
    Friend WithEvents txtPhone3 As WebTextBox
    Friend WithEvents txtAddress As WebTextArea
    Friend WithEvents grpOrganisation As WebPanel
    Friend WithEvents txtDepartment As WebTextBox
    Friend WithEvents txtJobTitle As WebTextBox
    Friend WithEvents grpNotes As WebPanel
    Friend WithEvents txtNotes As WebTextArea
    Friend WithEvents grpGroupMembership As WebPanel
    Friend WithEvents GroupMembershipList As WebGrid

#End Region

    ''' <summary>
    ''' Builds the whole control tree at once; no user data is loaded until Initialise runs.
    ''' </summary>
    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox, "/")
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()

        Me.Scrollable = True
        Me.BackColour = Theme.GetThemeColor(Theme.ThemeElement.LightBackground)
        Me.IconCls = "x-fa fa-user"

        Toolbar = New WebToolbar(BrowserWindow, LayoutType.hbox)
        Toolbar.UI = "toolbar-tabpanels"
        Me.Controls.Add(Toolbar)

        HeaderLabel = New WebHtmlArea(BrowserWindow, False)
        HeaderLabel.UserClass = "weltavel-header-label"
        Toolbar.Controls.Add(HeaderLabel)

        CancelButton = New WebButton(BrowserWindow, Nothing)
        CancelButton.Text = "Cancel"
        CancelButton.UI = "toolbar-tabpanels-button"
        CancelButton.ToolTipText = "Cancel"
        CancelButton.IconCls = "x-fa fa-times"
        CancelButton.Dock = DockArea.Right
        CancelButton.Margins = New Margin(5)
        Toolbar.Controls.Add(CancelButton)

        EditButton = New WebButton(BrowserWindow, Nothing)
        EditButton.Text = "Edit"
        EditButton.UI = "toolbar-tabpanels-button"
        EditButton.ToolTipText = "Edit"
        EditButton.MaskMessage = "Fetching item for edit..."
        EditButton.Dock = DockArea.Right
        EditButton.Margins = New Margin(5)
        EditButton.IconCls = "weltavel-icon-actionEdit"
        Toolbar.Controls.Add(EditButton)

        ApplyButton = New WebButton(BrowserWindow, Nothing)
        ApplyButton.Text = "Apply"
        ApplyButton.UI = "toolbar-tabpanels-button"
        ApplyButton.MaskMessage = "Saving..."
        ApplyButton.Dock = DockArea.Right
        ApplyButton.Margins = New Margin(5)
        ApplyButton.ToolTipText = "Save & keep open"
        ApplyButton.IconCls = "weltavel-icon-actionApply"
        Toolbar.Controls.Add(ApplyButton)

        SaveButton = New WebButton(BrowserWindow, Nothing)
        SaveButton.Text = "Save"
        SaveButton.UI = "toolbar-tabpanels-button"
        SaveButton.MaskMessage = "Saving..."
        SaveButton.Dock = DockArea.Right
        SaveButton.Margins = New Margin(5)
        SaveButton.ToolTipText = "Save & close"
        SaveButton.IconCls = "weltavel-icon-actionSave"
        Toolbar.Controls.Add(SaveButton)

        grpIdentity = New WebPanel(BrowserWindow, LayoutType.vbox)
        grpIdentity.UI = "panel-section"
        grpIdentity.Title = "Identity"
        grpIdentity.Border = True
        grpIdentity.Margins = New Margin(5)
        grpIdentity.IsCollapsible = CollapsibleDirection.top
        Me.Controls.Add(grpIdentity)

        txtUserid = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtUserid.Label = "Userid"
        txtUserid.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtUserid.Width = Width.Absolute(400)
        txtUserid.ReadOnly = True
        txtUserid.Margins = New Margin(5)
        grpIdentity.Controls.Add(txtUserid)

        txtFirstName = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtFirstName.Label = "First Name"
        txtFirstName.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtFirstName.Width = Width.Absolute(400)
        txtFirstName.ReadOnly = True
        txtFirstName.Margins = New Margin(5, 0, 5, 5)
        grpIdentity.Controls.Add(txtFirstName)

        txtSurname = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtSurname.Label = "Surname"
        txtSurname.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtSurname.Width = Width.Absolute(400)
        txtSurname.ReadOnly = True
        txtSurname.Margins = New Margin(5, 0, 5, 5)
        grpIdentity.Controls.Add(txtSurname)

        txtCompany = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtCompany.Label = "Company"
        txtCompany.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtCompany.Width = Width.Absolute(400)
        txtCompany.ReadOnly = True
        txtCompany.Margins = New Margin(5, 0, 5, 5)
        grpIdentity.Controls.Add(txtCompany)

        txtCanLogon = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtCanLogon.Label = "Logon allowed"
        txtCanLogon.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtCanLogon.Width = Width.Absolute(220)
        txtCanLogon.ReadOnly = True
        txtCanLogon.Margins = New Margin(5, 0, 5, 5)
        grpIdentity.Controls.Add(txtCanLogon)

        txtReadOnly = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtReadOnly.Label = "Read only user"
        txtReadOnly.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtReadOnly.Width = Width.Absolute(220)
        txtReadOnly.ReadOnly = True
        txtReadOnly.Margins = New Margin(5, 0, 5, 5)
        grpIdentity.Controls.Add(txtReadOnly)

        txtAdmin = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtAdmin.Label = "Administrator"
        txtAdmin.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtAdmin.Width = Width.Absolute(220)
        txtAdmin.ReadOnly = True
        txtAdmin.Margins = New Margin(5, 0, 5, 5)
        grpIdentity.Controls.Add(txtAdmin)

        txtUserObjID = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtUserObjID.Label = "User Object Id"
        txtUserObjID.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtUserObjID.Width = Width.Absolute(400)
        txtUserObjID.ReadOnly = True
        txtUserObjID.Margins = New Margin(5, 0, 5, 5)
        grpIdentity.Controls.Add(txtUserObjID)

        grpContact = New WebPanel(BrowserWindow, LayoutType.vbox)
        grpContact.UI = "panel-section"
        grpContact.Title = "Contact Details"
        grpContact.Border = True
        grpContact.Margins = New Margin(5)
        grpContact.IsCollapsible = CollapsibleDirection.top
        Me.Controls.Add(grpContact)

        grpEmail = New WebPanel(BrowserWindow, LayoutType.hbox)
        grpEmail.BackColour = Theme.GetThemeColor(Theme.ThemeElement.LightBackground)
        grpContact.Controls.Add(grpEmail)

        txtEmail = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtEmail.Label = "Email"
        txtEmail.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtEmail.Width = Width.Absolute(400)
        txtEmail.ReadOnly = True
        txtEmail.Margins = New Margin(5)
        grpEmail.Controls.Add(txtEmail)

        cmdSendEmail = New WebButton(BrowserWindow, Nothing)
        cmdSendEmail.UI = "toolbar-grey-button"
        cmdSendEmail.IconCls = "x-fa fa-envelope-o"
        cmdSendEmail.ToolTipText = "Send Email"
        cmdSendEmail.Margins = New Margin(5)
        grpEmail.Controls.Add(cmdSendEmail)

        txtPhone1 = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtPhone1.Label = "Phone 1"
        txtPhone1.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtPhone1.Width = Width.Absolute(400)
        txtPhone1.ReadOnly = True
        txtPhone1.Margins = New Margin(5)
        grpContact.Controls.Add(txtPhone1)

        txtPhone2 = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtPhone2.Label = "Phone 2"
        txtPhone2.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtPhone2.Width = Width.Absolute(400)
        txtPhone2.ReadOnly = True
        txtPhone2.Margins = New Margin(5, 0, 5, 5)
        grpContact.Controls.Add(txtPhone2)

        txtPhone3 = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtPhone3.Label = "Phone 3"
        txtPhone3.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtPhone3.Width = Width.Absolute(400)
        txtPhone3.ReadOnly = True
        txtPhone3.Margins = New Margin(5, 0, 5, 5)
        grpContact.Controls.Add(txtPhone3)

        txtAddress = New WebTextArea(BrowserWindow)
        txtAddress.Label = "Address"
        txtAddress.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtAddress.Grow = True
        txtAddress.MinHeight = Height.Absolute(50)
        txtAddress.Width = Width.Absolute(400)
        txtAddress.Scrollable = True
        txtAddress.ReadOnly = True
        txtAddress.Margins = New Margin(5, 0, 5, 5)
        txtAddress.MaxLength = 255
        grpContact.Controls.Add(txtAddress)

        grpOrganisation = New WebPanel(BrowserWindow, LayoutType.vbox)
        grpOrganisation.Title = "Organisation"
        grpOrganisation.UI = "panel-section"
        grpOrganisation.Border = True
        grpOrganisation.Margins = New Margin(5)
        grpOrganisation.IsCollapsible = CollapsibleDirection.top
        Me.Controls.Add(grpOrganisation)

        txtDepartment = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtDepartment.Label = "Department"
        txtDepartment.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtDepartment.Width = Width.Absolute(400)
        txtDepartment.ReadOnly = True
        txtDepartment.Margins = New Margin(5)
        grpOrganisation.Controls.Add(txtDepartment)

        txtJobTitle = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.text)
        txtJobTitle.Label = "Job Title"
        txtJobTitle.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtJobTitle.Width = Width.Absolute(400)
        txtJobTitle.ReadOnly = True
        txtJobTitle.Margins = New Margin(5, 0, 5, 5)
        grpOrganisation.Controls.Add(txtJobTitle)

        grpNotes = New WebPanel(BrowserWindow, LayoutType.vbox)
        grpNotes.UI = "panel-section"
        grpNotes.Title = "Additional Information"
        grpNotes.Border = True
        grpNotes.Margins = New Margin(5)
        grpNotes.IsCollapsible = CollapsibleDirection.top
        Me.Controls.Add(grpNotes)

        txtNotes = New WebTextArea(BrowserWindow)
        txtNotes.Label = "Notes"
        txtNotes.LabelWidth = Width.Absolute(LABEL_WIDTH)
        txtNotes.Grow = True
        txtNotes.MinHeight = Height.Absolute(50)
        txtNotes.Width = Width.Absolute(400)
        txtNotes.Scrollable = True
        txtNotes.ReadOnly = True
        txtNotes.Margins = New Margin(5)
        txtNotes.MaxLength = 4096
        grpNotes.Controls.Add(txtNotes)

        grpGroupMembership = New WebPanel(BrowserWindow, LayoutType.vbox)
        grpGroupMembership.UI = "panel-section"
        grpGroupMembership.Title = "Groups user has roles on"
        grpGroupMembership.Border = True
        grpGroupMembership.Margins = New Margin(5)
        grpGroupMembership.IsCollapsible = CollapsibleDirection.top
        Me.Controls.Add(grpGroupMembership)

        GroupMembershipList = New WebGrid(BrowserWindow)
        GroupMembershipList.MaxHeight = Height.Absolute(500)
        GroupMembershipList.Border = True
        GroupMembershipList.Margins = New Margin(10)
        grpGroupMembership.Controls.Add(GroupMembershipList)

    End Sub

    ''' <summary>
    ''' Tries rUserRef as a cache key first, then as a Userid. If neither matches, it shows an
    ''' error and returns Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As WebBrowserWindow, ByVal rUserRef As String) As TabPanel_UserDetails
        If gzSession.Cache.Users.Exists(rUserRef) Then
            Return TabPanel_UserDetails.GetInitialisedControl(rBrowserWindow, gzSession.Cache.Users.Item(rUserRef))
        Else
            Dim zUser As User
            ' A Nothing result here is what routes to the CWG130 error below.
            zUser = gzSession.Cache.Users.GetUserFromUserID(rUserRef)
            If Not zUser Is Nothing Then
                Return TabPanel_UserDetails.GetInitialisedControl(rBrowserWindow, zUser)
            Else
                ' The error is shown modally before returning, so the caller does not need to
                ' report the failed lookup itself.
                Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG130(rUserRef))
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when Initialise reports a code above 4. Codes 1 to 4 still give a usable
    ''' control.
    ''' </summary>
    Private Shared Function GetInitialisedControl(ByVal rBrowserWindow As WebBrowserWindow, ByVal rzUser As User) As TabPanel_UserDetails
        Dim zControl As New TabPanel_UserDetails(rBrowserWindow)
        Dim iReturn As Integer
        iReturn = zControl.Initialise(rzUser)
        ' Same threshold as in Initialise: code 3 returns the control after its error box, while
        ' code 5 returns Nothing.
        If iReturn > 4 Then
            Return Nothing
        Else
            Return zControl
        End If
    End Function

    Private Function Initialise(ByVal rzUser As User) As Integer
        mzUser = rzUser

        Dim zPrivs As MemberPrivileges = Nothing
        Dim zErrorInfo As New ErrorInfo
        ' zPrivs starts as Nothing and is usable below only once this call has filled it in.
        Dim iReturn As Integer = gzSession.GetMemberPrivileges(rzUser.ObjectID, zPrivs, zErrorInfo)
        ' Codes above 0 show the error info. Codes 1 to 4 still load the tab.
        If iReturn > 0 Then Form_ErrorDisplay.DisplayModal(BrowserWindow, zErrorInfo)

        ' At this point mzUser is already set but nothing else is. The caller then drops the
        ' control.
        If iReturn > 4 Then
            Return iReturn
        End If
        ' The identity fields are filled only here; they are not refreshed after a save.
        mstrUserObjectID = mzUser.ObjectID
        mzUserPrivileges = zPrivs
        txtUserObjID.Text = rzUser.ObjectID
        txtUserid.Text = rzUser.Userid
        txtFirstName.Text = rzUser.FirstName
        txtSurname.Text = rzUser.Surname
        txtCompany.Text = rzUser.Company
        txtAdmin.Text = If(rzUser.IsAdministrator, "Yes", "No")
        ' An AccessLevel outside these three cases leaves both boxes unset.
        Select Case rzUser.AccessLevel
            Case User.eAccessLevel.none
                txtCanLogon.Text = "No"
                txtReadOnly.Text = "No"
            Case User.eAccessLevel.readonly
                txtCanLogon.Text = "Yes"
                txtReadOnly.Text = "Yes"
            Case User.eAccessLevel.full
                txtCanLogon.Text = "Yes"
                txtReadOnly.Text = "No"
        End Select

        Dim zDataColumns As New List(Of DataStoreColumn)
        zDataColumns.Add(New DataStoreColumn("Group", DataStoreColumnType.String))
        zDataColumns.Add(New DataStoreColumn("Role", DataStoreColumnType.String))
        ' ID is the key column named in the DataStore constructor below; Group and Role carry the
        ' display names.
        zDataColumns.Add(New DataStoreColumn("ID", DataStoreColumnType.String, "", 0, True, True, True, True, False, 0))
        Dim zDataStore As New DataStore(zDataColumns, "ID")
        ' Each group and role pair becomes one row, so a group with three roles gives three
        ' rows.
        For Each zMembership As GroupMembership In zPrivs.GroupMemberships
            ' The group name is looked up once per membership and reused for each of its roles.
            Dim strGroup As String = gzSession.Cache.Groups.Item(zMembership.GroupObjectID).Name
            For Each strRoleObjectID As String In zMembership.Roles
                ' Role names are resolved from the session cache by object ID.
                Dim strRole As String = gzSession.Cache.Roles.Item(strRoleObjectID).Name
                ' The row key joins both object IDs, for example group "G1" and role "R2" give
                ' "G1/R2". This keeps rows unique when a group repeats across roles.
                zDataStore.AddRow(New DataStoreRow({strGroup, strRole, String.Format("{0}/{1}", zMembership.GroupObjectID, strRoleObjectID)}))
            Next
        Next
        ' The grid gets its store only here, so it is not rebuilt after a save.
        GroupMembershipList.SetStore(zDataStore)

        ' Title, tab tooltip and header all come from the user's ToString.
        Me.Title = rzUser.ToString
        ' The URL uses the lower-cased object ID, so the same user always maps to one path.
        SetUrl(String.Format("/user/{0}", mstrUserObjectID.ToLower))
        TabTooltip = Me.Title
        HeaderLabel.Html = $"User details for {rzUser.ToString}"

        ' Every tab opens in Display mode; the Edit button is the only route into Update.
        SetMode(DisplayMode.Display)

        ' Returns 0 even when privileges came back with code 1 to 4, so the caller sees success
        ' after the warning box.
        Return 0
    End Function

    Private Sub SetMode(ByVal rMode As DisplayMode)
        mMode = rMode
        ' Reloads the fields from mzUser on every mode change, so Cancel throws away typed
        ' edits.
        PopulateEditableFields()
        ' Each editable field is read-only exactly in Display mode; any other mode counts as
        ' editing.
        txtEmail.ReadOnly = (mMode = DisplayMode.Display)
        txtPhone1.ReadOnly = (mMode = DisplayMode.Display)
        txtPhone2.ReadOnly = (mMode = DisplayMode.Display)
        txtPhone3.ReadOnly = (mMode = DisplayMode.Display)
        txtAddress.ReadOnly = (mMode = DisplayMode.Display)
        txtDepartment.ReadOnly = (mMode = DisplayMode.Display)
        txtJobTitle.ReadOnly = (mMode = DisplayMode.Display)
        txtNotes.ReadOnly = (mMode = DisplayMode.Display)
        ' Edit is offered only when the record shown is the signed-in user's own.
        EditButton.Visible = (mMode = DisplayMode.Display AndAlso mzUser.ObjectID = gzSession.User.ObjectID)
        ' Save, Apply and Cancel appear only outside Display, so in Display the toolbar holds at
        ' most the Edit button.
        SaveButton.Visible = (mMode <> DisplayMode.Display)
        ApplyButton.Visible = (mMode <> DisplayMode.Display)
        CancelButton.Visible = (mMode <> DisplayMode.Display)
        If mMode <> DisplayMode.Display Then
            ' Entering edit mode puts the cursor in the first editable field.
            txtEmail.Focus()
        End If
    End Sub

    Private Sub cmdSendEmail_Click(sender As Object, e As EventArgs) Handles cmdSendEmail.Clicked
        Try
            Dim strEmailAddress As String = txtEmail.Text.Trim
            ' A blank or whitespace-only address sends nothing and shows no error.
            If strEmailAddress = "" Then Exit Sub
            ' Any exception from sending is shown as a CIM001 error box instead of propagating.
            BrowserWindow.SendEmail(strEmailAddress)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' On success, returning to Display reloads the fields from the user SaveUser just re-read; on
    ''' failure the tab stays in Update with the edits intact.
    ''' </summary>
    Private Sub ApplyButton_Clicked(sender As Object, e As EventArgs) Handles ApplyButton.Clicked
        Dim iReturn As Integer = SaveUser()
        If iReturn > 4 Then Exit Sub
        SetMode(DisplayMode.Display)
    End Sub

    ''' <summary>
    ''' Close runs while the tab is still in Update mode, so the Closing handler compares the screen
    ''' against the user just re-read by SaveUser.
    ''' </summary>
    Private Sub SaveButton_Clicked(sender As Object, e As EventArgs) Handles SaveButton.Clicked
        Dim iReturn As Integer = SaveUser()
        If iReturn > 4 Then Exit Sub
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sends nothing to the session; SetMode's reload is what discards the edits.
    ''' </summary>
    Private Sub CancelButton_Clicked(sender As Object, e As EventArgs) Handles CancelButton.Clicked
        SetMode(DisplayMode.Display)
    End Sub

    ''' <summary>
    ''' The button is visible only for the signed-in user's own record, so only that record can
    ''' reach Update mode.
    ''' </summary>
    Private Sub EditButton_Clicked(sender As Object, e As EventArgs) Handles EditButton.Clicked
        SetMode(DisplayMode.Update)
    End Sub

    ''' <summary>
    ''' Called only from SetMode. Address and Notes go through WindowsFormatText both here and in
    ''' GetUserFromScreen, so loading and saving use the same form.
    ''' </summary>
    Private Sub PopulateEditableFields()
        txtEmail.Text = mzUser.EmailAddress
        ' Visibility follows the stored address, not one typed during an edit.
        cmdSendEmail.Visible = txtEmail.Text.Trim <> ""
        txtPhone1.Text = mzUser.Phone1
        txtPhone2.Text = mzUser.Phone2
        txtPhone3.Text = mzUser.Phone3
        txtAddress.WindowsFormatText = mzUser.Address
        txtDepartment.Text = mzUser.Department
        txtJobTitle.Text = mzUser.JobTitle
        txtNotes.WindowsFormatText = mzUser.Notes
    End Sub

    ''' <summary>
    ''' Only the contact, organisation and notes fields come from the screen. Identity, admin
    ''' flag, enabled flag, access level and cache level are always copied from mzUser, so this
    ''' tab never changes them. Text is trimmed, so trailing spaces alone count as no edit.
    ''' </summary>
    Private Function GetUserFromScreen() As User
        ' The arguments are positional, so their order must match the User constructor exactly.
        Return New User(mzUser.ObjectID,
                mzUser.Userid,
                mzUser.FirstName,
                mzUser.Surname,
                txtEmail.Text.Trim,
                mzUser.Company,
                txtPhone1.Text.Trim,
                txtPhone2.Text.Trim,
                txtPhone3.Text.Trim,
                txtAddress.WindowsFormatText.Trim,
                txtDepartment.Text.Trim,
                txtJobTitle.Text.Trim,
                txtNotes.WindowsFormatText.Trim,
                mzUser.IsAdministrator, mzUser.IsEnabled, mzUser.AccessLevel,
                mzUser.CacheUpdateLevel)
    End Function

    Private Function SaveUser() As Integer
        Dim zErrorInfo As New ErrorInfo
        ' The screen copy is saved together with the privileges loaded when the tab opened.
        Dim iReturn As Integer = gzSession.UpdateUser(GetUserFromScreen, mzUserPrivileges, Nothing, zErrorInfo)
        If iReturn > 0 Then Form_ErrorDisplay.DisplayModal(BrowserWindow, zErrorInfo)
        ' Codes 1 to 4 show their error info but still count as saved. Only codes above 4 keep
        ' the tab in its current mode.
        If iReturn > 4 Then Return iReturn

        ' Re-reads the user from the cache, so a later Cancel, mode switch or close check
        ' compares against the saved values, not the ones loaded at open.
        mzUser = gzSession.Cache.Users.Item(mzUser.ObjectID)

        ' Only codes 0 to 4 reach here; callers test only for a value above 4.
        Return iReturn
    End Function

    ''' <summary>
    ''' Runs on every close request, including the Close called by the Save button.
    ''' </summary>
    Private Sub TabPanel_UserDetails_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' Only Update mode can hold edits. Display mode closes without prompting because
            ' every editable field is then read-only.
            If mMode = DisplayMode.Display Then Exit Sub
            ' With no change found, the handler returns and the close goes ahead.
            If Not mzUser.IsChanged(GetUserFromScreen) Then Exit Sub
            ' Brings this tab to the front so the user can see which tab is asking about
            ' unsaved changes.
            If TypeOf Me.Parent Is WebTabPanel Then
                DirectCast(Me.Parent, WebTabPanel).SelectedTab = Me
            End If
            ' The close is cancelled first and finished later from ConfirmClose, because the
            ' confirm box answers through a callback, not by return value.
            e.Cancel = True
            BrowserWindow.ConfirmBox("Unsaved Changes", "Do you want to save the changes before closing?", WebBrowserWindow.ConfirmButtons.YesNoCancel, AddressOf ConfirmClose)
        Catch ex As Exception
            ' An exception raised before e.Cancel is set lets the close go ahead after the error
            ' box.
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Callback for the YesNoCancel prompt raised in the Closing handler; it finishes or abandons
    ''' the close that handler cancelled.
    ''' </summary>
    Private Sub ConfirmClose(ByVal rButton As WebBrowserWindow.ConfirmButton)
        Try
            Select Case rButton
                Case WebBrowserWindow.ConfirmButton.Yes
                    Dim iReturn As Integer = SaveUser()
                    ' A failed save leaves the tab open in Update mode with the user's edits
                    ' intact.
                    If iReturn > 4 Then Exit Sub
                    Me.Close(True)
                Case WebBrowserWindow.ConfirmButton.Cancel ' Close was cancelled. Nothing to do here.
                Case WebBrowserWindow.ConfirmButton.No
                    ' No closes the tab without saving, so the edits are lost.
                    Me.Close(True)
            End Select
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

End Class
