Imports ZalvaRen.Wasp

Partial Public Class UserControl_WeltavelDesktop
    Inherits WebPanel
    Implements IUpdateHandler

    Public ReadOnly Property PublishableItems As Common.PublishableItemCollection

    Private WithEvents NavBar As WebToolbar
    Private WithEvents ItemPreview As UserControl_ItemPreview
    Private WithEvents BrandLogo As WebHtmlArea
    Private WithEvents SearchText As WebTextBox
    Private WithEvents RecentItemsButton As WebButton
    Private WithEvents MainTabs As DesktopTabs

    Friend WithEvents CreateButton As WebButton
    Friend WithEvents CreateMenu As WeltavelContextMenu

    Friend WithEvents QueryButton As WebButton
    Friend WithEvents QueryMenu As WeltavelContextMenu
    Friend WithEvents mnuQuery_NewQueryReporting As WebMenuItem
    Friend WithEvents mnuQuery_Owned As WebMenuItem
    Friend WithEvents mnuQuery_Assigned As WebMenuItem
    Friend WithEvents mnuQuery_Refresh As WebMenuItem
    Friend WithEvents mnuQuery_NewQuery As WebMenuItem
    Friend WithEvents mnuQuery_ManageQueries As WebMenuItem
    Friend WithEvents mnuQuery_FullTextQuery As WebMenuItem
    Friend WithEvents mnuQuery_NewQueryCQL As WebMenuItem

    Friend WithEvents AuditButton As WebButton
    Friend WithEvents AuditMenu As WeltavelContextMenu
    Friend WithEvents mnuAudit_ActivitiesSession As WebMenuItem
    Friend WithEvents mnuAudit_ActivitiesToday As WebMenuItem
    Friend WithEvents mnuAudit_ActivitiesWeek As WebMenuItem
    Friend WithEvents mnuAudit_Activities60 As WebMenuItem
    Friend WithEvents mnuAudit_ActivitiesYear As WebMenuItem
    Friend WithEvents mnuAudit_ActivitiesPrompted As WebMenuItem

    Friend WithEvents DashboardButton As WebButton
    Friend WithEvents DashboardMenu As WeltavelContextMenu
    Friend WithEvents mnuDashboards_ManageDashboards As WebMenuItem
    Friend WithEvents mnuDashboard_NewDashboard As WebMenuItem
    Friend WithEvents mnuDashboard_Refresh As WebMenuItem

    Friend WithEvents PlugInButton As WebButton
    Friend WithEvents PlugInMenu As WeltavelContextMenu

    Friend WithEvents SettingsButton As WebButton
    Friend WithEvents SettingsMenu As WeltavelContextMenu
    Friend WithEvents mnuSettings_UserDetails As WebMenuItem
    Friend WithEvents mnuSettings_Homegroup As WebMenuItem
    Friend WithEvents mnuSettings_ShowHideItems As WebMenuCheckItem
    Friend WithEvents mnuSettings_Elevated As WebMenuCheckItem
    Friend WithEvents mnuSettings_ChangePassword As WebMenuItem
    Friend WithEvents mnuSettings_Logout As WebMenuItem
    Friend WithEvents mnuSettings_AdminSeparator As WebMenuSeparator
    Friend WithEvents mnuSettings_WebServerStatus As WebMenuItem

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)
        InitializeComponent()
    End Sub

    Public Sub InitializeComponent()
        MainTabs = New DesktopTabs(BrowserWindow)
        MainTabs.Width = Width.Percentage(100)
        MainTabs.Flex = 1
        Controls.Add(MainTabs)

        NavBar = New WebToolbar(BrowserWindow, LayoutType.HBox)
        NavBar.UI = "toolbar-main"
        NavBar.Dock = DockArea.Top
        NavBar.Height = Height.Absolute(30)

        BrandLogo = New WebHtmlArea(BrowserWindow, False)
        BrandLogo.UserClass = "weltavel-logo"
        BrandLogo.Width = Width.Absolute(194)
        BrandLogo.Height = Height.Absolute(24)
        BrandLogo.Margins = New Margin(3)
        BrandLogo.Dock = DockArea.Left
        BrandLogo.ToolTipText = $"Database: {Globals.gzSession.WeltavelDb.DBID}"

        Me.NavBar.Controls.Add(BrandLogo)

        CreateMenu = New WeltavelContextMenu(BrowserWindow)
        CreateMenu.Dynamic = True
        CreateMenu.Scrollable = True
        CreateMenu.MaxHeight = Height.Percentage(95)

        CreateButton = New WebButton(BrowserWindow, CreateMenu)
        CreateButton.UI = "confirm"
        CreateButton.Text = "Create"
        CreateButton.Dock = DockArea.Left
        CreateButton.Margins = New Margin(80, 3, 3, 3)
        CreateButton.Height = Height.Absolute(24)
        Me.NavBar.Controls.Add(CreateButton)

        QueryMenu = New WeltavelContextMenu(BrowserWindow)
        QueryMenu.Dynamic = True

        mnuQuery_FullTextQuery = New WebMenuItem(BrowserWindow, "Full Text Search...", False, Nothing, "", "x-fa fa-search", "")
        QueryMenu.Items.Add(mnuQuery_FullTextQuery)

        QueryMenu.Items.Add(New WebMenuSeparator(BrowserWindow))

        mnuQuery_ManageQueries = New WebMenuItem(BrowserWindow, "Manage Queries...", False, Nothing, "", "weltavel-icon-queryManageGrey", "")
        QueryMenu.Items.Add(mnuQuery_ManageQueries)

        mnuQuery_NewQueryReporting = New WebMenuItem(BrowserWindow, "New SQL Query (Reporting DB)...", False, Nothing, "", "weltavel-icon-sqlNew", "")
        QueryMenu.Items.Add(mnuQuery_NewQueryReporting)

        mnuQuery_NewQueryCQL = New WebMenuItem(BrowserWindow, "New CQL Query...", False, Nothing, "", "weltavel-icon-cqlNew", "")
        QueryMenu.Items.Add(mnuQuery_NewQueryCQL)

        QueryMenu.Items.Add(New WebMenuSeparator(BrowserWindow))

        mnuQuery_Owned = New WebMenuItem(BrowserWindow, "Find everything owned by me", False, Nothing, "", "x-fa fa-user-o", "")
        QueryMenu.Items.Add(mnuQuery_Owned)

        mnuQuery_Assigned = New WebMenuItem(BrowserWindow, "Find everything assigned to me", False, Nothing, "", "x-fa fa-user-o", "")
        QueryMenu.Items.Add(mnuQuery_Assigned)

        QueryMenu.Items.Add(New WebMenuSeparator(BrowserWindow))

        mnuQuery_Refresh = New WebMenuItem(BrowserWindow, "Refresh Query List", False, Nothing, "", "x-fa fa-refresh", "")
        QueryMenu.Items.Add(mnuQuery_Refresh)

        QueryButton = New WebButton(BrowserWindow, QueryMenu)
        QueryButton.UI = "toolbar-main-button"
        QueryButton.IconCls = "weltavel-icon-queryManageGrey"
        QueryButton.Text = "Query"
        QueryButton.Dock = DockArea.Left
        QueryButton.Height = Height.Absolute(24)
        QueryButton.Margins = New Margin(3)
        Me.NavBar.Controls.Add(QueryButton)

        ' Dashboard
        DashboardMenu = New WeltavelContextMenu(BrowserWindow)

        mnuDashboards_ManageDashboards = New WebMenuItem(BrowserWindow, "Manage Dashboards...", False, Nothing, "", "", "")
        DashboardMenu.Items.Add(mnuDashboards_ManageDashboards)

        mnuDashboard_NewDashboard = New WebMenuItem(BrowserWindow, "New Dashboard...", False, Nothing, "", "", "")
        DashboardMenu.Items.Add(mnuDashboard_NewDashboard)

        DashboardMenu.Items.Add(New WebMenuSeparator(BrowserWindow))

        mnuDashboard_Refresh = New WebMenuItem(BrowserWindow, "Refresh Dashboard List", False, Nothing, "", "", "")
        DashboardMenu.Items.Add(mnuDashboard_Refresh)

        DashboardButton = New WebButton(BrowserWindow, DashboardMenu)
        DashboardButton.UI = "toolbar-main-button"
        DashboardButton.Text = "Dashboard"
        DashboardButton.Dock = DockArea.Left
        DashboardButton.Height = Height.Absolute(24)
        DashboardButton.Margins = New Margin(3)

        ' Plugins
        PlugInMenu = New WeltavelContextMenu(BrowserWindow)

        PlugInButton = New WebButton(BrowserWindow, PlugInMenu)
        PlugInButton.UI = "toolbar-main-button"
        PlugInButton.Text = "Plugins"
        PlugInButton.Dock = DockArea.Left
        PlugInButton.Height = Height.Absolute(24)
        PlugInButton.Margins = New Margin(3)
        Me.NavBar.Controls.Add(PlugInButton)

        RecentItemsButton = New WebButton(BrowserWindow, Nothing)
        RecentItemsButton.UI = "toolbar-main-button"
        RecentItemsButton.Text = "Recent"
        RecentItemsButton.IconCls = "weltavel-icon-recentActions"
        RecentItemsButton.Dock = DockArea.Left
        RecentItemsButton.Height = Height.Absolute(24)
        RecentItemsButton.Margins = New Margin(3)
        Me.NavBar.Controls.Add(RecentItemsButton)

        AuditMenu = New WeltavelContextMenu(BrowserWindow)

        mnuAudit_ActivitiesSession = New WebMenuItem(BrowserWindow, "My activities in this session", False, Nothing, "", "weltavel-icon-history", "")
        AuditMenu.Items.Add(mnuAudit_ActivitiesSession)

        mnuAudit_ActivitiesToday = New WebMenuItem(BrowserWindow, "My activities today", False, Nothing, "", "weltavel-icon-history", "")
        AuditMenu.Items.Add(mnuAudit_ActivitiesToday)

        mnuAudit_ActivitiesWeek = New WebMenuItem(BrowserWindow, "My activities in the last week", False, Nothing, "", "weltavel-icon-history", "")
        mnuAudit_ActivitiesWeek.MaskMessage = "Performing archaelogy..."
        AuditMenu.Items.Add(mnuAudit_ActivitiesWeek)

        mnuAudit_Activities60 = New WebMenuItem(BrowserWindow, "My activities in the last 60 days", False, Nothing, "", "weltavel-icon-history", "")
        mnuAudit_Activities60.MaskMessage = "Performing archaelogy..."
        AuditMenu.Items.Add(mnuAudit_Activities60)

        mnuAudit_ActivitiesYear = New WebMenuItem(BrowserWindow, "My activities in the last year", False, Nothing, "", "weltavel-icon-history", "")
        mnuAudit_ActivitiesYear.MaskMessage = "Performing archaelogy..."
        AuditMenu.Items.Add(mnuAudit_ActivitiesYear)

        AuditButton = New WebButton(BrowserWindow, AuditMenu)
        AuditButton.UI = "toolbar-main-button"
        AuditButton.Text = "Audit"
        AuditButton.IconCls = "weltavel-icon-actionAudit"
        AuditButton.Dock = DockArea.Left
        AuditButton.Height = Height.Absolute(24)
        AuditButton.Margins = New Margin(3)
        Me.NavBar.Controls.Add(AuditButton)

        SearchText = New WebTextBox(BrowserWindow, WebTextBox.TextboxType.Search)
        SearchText.Cue = "Search for..."
        SearchText.Dock = DockArea.Right
        SearchText.UI = "toolbar-main-textbox"
        SearchText.Height = Height.Absolute(24)
        SearchText.Width = Width.Absolute(200)
        SearchText.Margins = New Margin(3)
        Me.NavBar.Controls.Add(SearchText)

        SettingsMenu = New WeltavelContextMenu(BrowserWindow)
        mnuSettings_ShowHideItems = New WebMenuCheckItem(BrowserWindow, "Hide items in final state", False, Nothing, "")
        SettingsMenu.Items.Add(mnuSettings_ShowHideItems)

        mnuSettings_Elevated = New WebMenuCheckItem(BrowserWindow, "Elevated mode", False, Nothing, "")
        SettingsMenu.Items.Add(mnuSettings_Elevated)

        mnuSettings_Homegroup = New WebMenuItem(BrowserWindow, "Homegroup", False, Nothing, "", "x-fa fa-group", "")
        SettingsMenu.Items.Add(mnuSettings_Homegroup)

        SettingsMenu.Items.Add(New WebMenuSeparator(BrowserWindow))

        mnuSettings_UserDetails = New WebMenuItem(BrowserWindow, "User Details...", False, Nothing, "", "x-fa fa-user", "")
        SettingsMenu.Items.Add(mnuSettings_UserDetails)

        mnuSettings_ChangePassword = New WebMenuItem(BrowserWindow, "Change Password...", False, Nothing, "", "x-fa fa-key", "")
        SettingsMenu.Items.Add(mnuSettings_ChangePassword)

        mnuSettings_Logout = New WebMenuItem(BrowserWindow, "Log out", False, Nothing, "", "x-fa fa-sign-out", "")
        SettingsMenu.Items.Add(mnuSettings_Logout)

        mnuSettings_AdminSeparator = New WebMenuSeparator(BrowserWindow)
        SettingsMenu.Items.Add(mnuSettings_AdminSeparator)

        mnuSettings_WebServerStatus = New WebMenuItem(BrowserWindow, "Server Status", False, Nothing, "", "x-fa fa-cogs", "")
        SettingsMenu.Items.Add(mnuSettings_WebServerStatus)

        SettingsButton = New WebButton(BrowserWindow, SettingsMenu)
        SettingsButton.UI = "toolbar-main-button"
        SettingsButton.ToolTipText = "Settings"
        SettingsButton.Text = Globals.gzSession.User.FirstName
        SettingsButton.IconCls = "x-fa fa-cog"
        SettingsButton.Dock = DockArea.Right
        SettingsButton.Height = Height.Absolute(24)
        SettingsButton.Margins = New Margin(3)
        Me.NavBar.Controls.Add(SettingsButton)

        Me.Controls.Add(NavBar)

        ItemPreview = New UserControl_ItemPreview(BrowserWindow)
        ItemPreview.Width = Width.Absolute(400)
        ItemPreview.ResizableEdges = PanelEdge.West
        ItemPreview.MaxWidth = Width.Percentage(80)
        ItemPreview.Height = Height.Percentage(100)
        ItemPreview.Title = "Preview"
        ItemPreview.Dock = DockArea.Right
        ItemPreview.IsCollapsible = CollapsibleDirection.Right
        ItemPreview.Border = True
        Me.Controls.Add(ItemPreview)
    End Sub

End Class
