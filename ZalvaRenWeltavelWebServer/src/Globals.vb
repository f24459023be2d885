' Per-user state and helpers shared by the web UI. gzSession and gzSettings are stored per user
' through UserSessionGlobals, and the gzSession setter keeps one update subscription on the
' current session. CascadeObjectUpdate passes each object update to the open desktops, tab panels
' and forms. Other helpers read and write user settings, HTML-colour object specs, show
' notifications and keep each window's desktop in its UserData.
Imports System.Web
Imports System.Drawing
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports System.Web.UI

Public Module Globals


    Public Const BROWSER_WIDTH_FACTOR As Single = 1.17F

    ''' <summary>
    ''' Keys for stored user settings; HomeGroupId and IsHideItemsInFinalState below use two of
    ''' them.
    ''' </summary>
    Public Const SETTINGS_ITEMLIST_COLUMNS_PREFIX As String = "ItemList_Cols_"
    Public Const SETTINGS_VERSIONLIST_COLUMNS_PREFIX As String = "VersionList_Cols_"
    Public Const SETTINGS_ITEMPREVIEW_SHOW As String = "ItemPreview_Show"
    Public Const SETTINGS_QUERYCQL_DICTIONARY_SHOW As String = "QueryCQL_Dictionary_Show"
    Public Const SETTINGS_HOMEGROUPID As String = "HomeGroupId"
    Public Const SETTINGS_CIEXPLORER_HIDEFINALSTATE As String = "CIExplorer_HideFinalState"
    Public Const SETTINGS_CIEXPLORER_LEAVEUNFORMATTEDFOREXPORTING As String = "CIExplorer_LeaveUnformattedForExporting"
    Public Const SETTINGS_FULLTEXTQUERY_RESULTSPERPAGE As String = "FullTextQuery_ResultsPerPage"
    Public Const SETTINGS_WORKFLOW_INCLUDEMEMBERS As String = "Workflow_IncludeMembers"

    Public Const SETTINGS_QUERYWITHINTYPE_PREFIX As String = "UserControl_QueryWithinType_"

    ''' <summary>
    ''' A module field, so one instance is shared by every user in the process, unlike the per-user
    ''' session and settings.
    ''' </summary>
    Public gzPlugInManager As New PlugInManager

    ''' <summary>
    ''' The setter moves the WeltavelObjectUpdate subscription from the old session to the new one.
    ''' The session in use is then the only one whose updates reach open windows.
    ''' </summary>
    Public Property gzSession As Session
        Get
            Return UserSessionGlobals.GetUserGlobals().Session
        End Get
        Set(value As Session)
            ' Assigning the current session again leaves its one subscription as it is.
            If UserSessionGlobals.GetUserGlobals().Session Is value Then Return
            ' The old session is unsubscribed first so its updates no longer reach this user's
            ' windows once it is replaced.
            If UserSessionGlobals.GetUserGlobals().Session IsNot Nothing Then RemoveHandler UserSessionGlobals.GetUserGlobals().Session.WeltavelObjectUpdate, AddressOf CascadeObjectUpdate
            UserSessionGlobals.GetUserGlobals().Session = value
            If value IsNot Nothing Then AddHandler value.WeltavelObjectUpdate, AddressOf CascadeObjectUpdate
        End Set
    End Property

    Public Property gzSettings As WeltavelWebUserSettings
        Get
            Return UserSessionGlobals.GetUserGlobals().Settings
        End Get
        Set(value As WeltavelWebUserSettings)
            UserSessionGlobals.GetUserGlobals().Settings = value
        End Set
    End Property

    ''' <summary>
    ''' Resolves object references, HTML-encodes the text, then splits it at the first two bracket
    ''' characters into at most three parts. Text without both brackets comes back encoded but
    ''' uncoloured. For example, "Doc [A1] draft" gives "Doc ", "A1", " draft", and the result wraps
    ''' "[A1]" in a font tag. Encoding happens before the tag is added, so the tag is the only
    ''' markup added to the result.
    ''' </summary>
    Public Function GetColouredObjectSpec(rUnresolvedObjSpec As String, Optional rMode As DisplayMode = DisplayMode.Display) As String

        Dim strFullObjectSpec As String = HttpUtility.HtmlEncode(gzSession.Cache.ResolveObjectReferences(rUnresolvedObjSpec))
        Dim zParts() As String = strFullObjectSpec.Split({"["c, "]"c}, 3)
        If zParts.Length < 3 Then
            Return strFullObjectSpec
        Else
            Dim rColor As Color
            ' Only DisplayMode.Display uses the saved-item colour; every other mode uses the
            ' unsaved-item colour.
            If rMode = DisplayMode.Display Then
                rColor = Theme.GetThemeColor(Theme.ThemeElement.SavedItem)
            Else
                rColor = Theme.GetThemeColor(Theme.ThemeElement.UnsavedItem)
            End If
            Return String.Format("{0}<font color='{1}'>[{2}]</font>{3}", zParts(0), rColor.ToHtmlCode, zParts(1), zParts(2))
        End If

    End Function

    Public Function GetColouredObjectSpec(rObjSpec As ObjectSpec, Optional rMode As DisplayMode = DisplayMode.Display) As String
        Return GetColouredObjectSpec(rObjSpec.ToString, rMode)
    End Function

    ''' <summary>
    ''' Visits every component of every browser window and forwards the update only to
    ''' IUpdateHandler components that are desktops, desktop tab panels or web forms. ToList
    ''' iterates over a copy of the components, so a handler may add or remove components without
    ''' breaking the loop.
    ''' </summary>
    Private Sub CascadeObjectUpdate(reAction As ObjectAction, rstrObjID As String, rzUpdatedObject As WeltavelObject)

        For Each rBrowserWindow As WebBrowserWindow In BrowserSession.BrowserWindowManager.BrowserWindows.Values
            For Each rComponent As WebComponent In rBrowserWindow.ComponentManager.Components.Values.ToList
                If TypeOf rComponent Is IUpdateHandler Then
                    If TypeOf rComponent Is UserControl_WeltavelDesktop OrElse TypeOf rComponent Is DesktopTabPanel OrElse TypeOf rComponent Is WebForm Then
                        DirectCast(rComponent, IUpdateHandler).UpdateHandler(reAction, rstrObjID, rzUpdatedObject)
                    End If
                End If
            Next
        Next

    End Sub

    Public Property HomeGroupId As String
        Get
            ' Returns an empty string when no home group has been stored.
            Return Settings_GetString(SETTINGS_HOMEGROUPID, "")
        End Get
        Set(value As String)
            Settings_SetString(SETTINGS_HOMEGROUPID, value)
        End Set
    End Property

    Public Property IsHideItemsInFinalState As Boolean
        Get
            ' Defaults to True, so items in their final state are hidden until the user turns this
            ' off.
            Return Settings_GetBoolean(SETTINGS_CIEXPLORER_HIDEFINALSTATE, True)
        End Get
        Set(value As Boolean)
            Settings_SetBoolean(SETTINGS_CIEXPLORER_HIDEFINALSTATE, value)
        End Set
    End Property

    Public Sub DisplayNotification(ByVal rBrowserWindow As WebBrowserWindow, rstrTitle As String, rstrMsg As String, rstrObjectId As String)
        ' Every notification goes through the window's Notify with a fixed 2000 as its third
        ' argument.
        rBrowserWindow.Notify(rstrTitle, rstrMsg, 2000)
    End Sub

    Public Sub DisplayNotification(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrTitle As String, ByVal rstrMsg As String)
        DisplayNotification(rBrowserWindow, rstrTitle, rstrMsg, "")
    End Sub

    Public Sub DisplayNotification(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrTitle As String, ByVal rzErr As ErrorInfo, rstrObjectId As String)
        ' Joins the message text of each error, one per line. If ErrorInfo holds no errors,
        ' nothing is shown.
        Dim zError As New Common.Strings
        For Each zWeltavelError As WeltavelError In rzErr.Errors
            zError.Add(zWeltavelError.MessageText)
        Next
        If zError.Count > 0 Then
            DisplayNotification(rBrowserWindow, rstrTitle, zError.ToStringCRLF, rstrObjectId)
        End If
    End Sub

    Public Sub DisplayNotification(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrTitle As String, ByVal rzErr As ErrorInfo)
        DisplayNotification(rBrowserWindow, rstrTitle, rzErr, "")
    End Sub

    Public Function GetDesktop(rBrowserWindow As WebBrowserWindow) As UserControl_WeltavelDesktop
        ' Reads back whatever SetDesktop stored under the "DESKTOP" key; DirectCast throws if a
        ' value of another type is stored there.
        Return DirectCast(rBrowserWindow.UserData("DESKTOP"), UserControl_WeltavelDesktop)
    End Function

    Public Sub SetDesktop(rBrowserWindow As WebBrowserWindow, rDesktop As UserControl_WeltavelDesktop)
        rBrowserWindow.UserData("DESKTOP") = rDesktop
    End Sub

End Module
