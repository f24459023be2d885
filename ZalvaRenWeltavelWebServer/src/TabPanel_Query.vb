' Provides a browser tab for composing, running and saving user queries of three kinds: CQL text,
' reporting-database SQL text, and prebuilt Find queries that arrive already serialized. Shared
' GetInitialisedControl overloads turn a URL or a query object into a ready tab. They call
' Initialise to set mode, menus and text, and some call RunQuery at once. A text run goes through
' a QuerySymbolicResolver whose callback, SymbolicResolutionComplete, passes the resolved text to
' the results control. Saving goes through Form_Publishing with Form_Publishing_Closed_Item as
' callback, which makes the saved item the new baseline for unsaved-change checks. For CQL, a
' dictionary panel renders HTML for the chosen item type, and its links insert CQL fragments at
' the caret.
Imports System.ComponentModel
Imports System.Text
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class TabPanel_Query
    Inherits DesktopTabPanel
    Implements IUpdateHandler

    ''' <summary>
    ''' Marked as flags so the combined member equals the OR of the other two (1 Or 2 = 3). Member
    ''' names are also used as URL segments and as the ObjectID of the generated query, so renaming
    ''' a member changes the routes that resolve to it.
    ''' </summary>
    <Flags>
    Enum StandardQuery
        EverythingAssignedToMe = 1
        EverythingOwnedByMe = 2
        ''' <summary>
        ''' Has its own name, so ToString gives this name for the combined value and the URL route
        ''' can match it.
        ''' </summary>
        EverythingAssignedOrOwnedByMe = EverythingAssignedToMe Or EverythingOwnedByMe
    End Enum

    ''' <summary>
    ''' Display mode of the tab. SetQueryUrl reads it to build the URL, and Initialise reads it to
    ''' decide whether the criteria pane starts hidden (Run) or shown.
    ''' </summary>
    Private meMode As PublishableItemDisplayMode
    ''' <summary>
    ''' Kind of query in the tab. It decides which side panel exists (dictionary for CQL, assistant
    ''' for reporting SQL), how text is read and saved, and which runner shows results.
    ''' </summary>
    Private meQueryType As UserQuery.QueryType
    Private mStandardQuery As StandardQuery
    ''' <summary>
    ''' Last saved or loaded query. It is the baseline for IsUnsavedChanges and the ObjectID source
    ''' for Save; Nothing means an unsaved new query, and Save then routes to SaveAs.
    ''' </summary>
    Private mzOriginalQuery As UserQuery
    ''' <summary>
    ''' Working publishing options edited by the Properties dialog. They are compared with the
    ''' baseline's options to detect changes and are attached to the query on save.
    ''' </summary>
    Private mzPublishingOptions As PublishingOptions
    ''' <summary>
    ''' Working symbolic definitions, cloned from the loaded query so edits in the symbolics dialog
    ''' leave the baseline untouched until saved.
    ''' </summary>
    Private mzSymbolics As QuerySymbolicCollection
    ''' <summary>
    ''' Values gathered during the last symbolic resolution. They are fed back into the resolver so
    ''' a normal run can reuse them, and their count enables the reset-symbolics run option.
    ''' </summary>
    Private mzSymbolicBag As QuerySymbolicBag
    ''' <summary>
    ''' Backing field for the ReadOnly property; write through the property so the Save item stays
    ''' in step.
    ''' </summary>
    Private mblnReadOnly As Boolean = False
    Private mintEditorHeight As Integer
    ''' <summary>
    ''' History of dictionary types viewed. Each render pushes the selected combo item only after
    ''' building the page, so while rendering the top holds the type shown before, which the back
    ''' link uses.
    ''' </summary>
    Private mzDictStack As New Stack

    ''' <summary>
    ''' The base URL "/" is replaced by SetQueryUrl once a mode and query are known.
    ''' </summary>
    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.hbox, "/")
        InitializeComponent()
    End Sub

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Assistant and Dictionary stay Nothing until AddAssistant or AddDictionary creates them for
    ''' the matching query type; handlers that touch them rely on their menu items being visible
    ''' only for that type.
    ''' </summary>
    Friend WithEvents Assistant As UserControl_ReportingAssistant
    Friend WithEvents pnlResults As WebPanel
    Friend WithEvents pnlQuery As WebContainer
    Friend WithEvents Dictionary As WebPanel
    Friend WithEvents DictBrowser As WebHtmlArea
    Friend WithEvents cboType As WebComboBox
    Friend WithEvents Toolbar As WebToolbar
    Friend WithEvents FileButton As WebButton
    Friend WithEvents mnuFileMenu As WebContextMenu
    Friend WithEvents mnuFile_New As WebMenuItem
    Friend WithEvents mnuFile_SaveAs As WebMenuItem
    Friend WithEvents mnuFile_Save As WebMenuItem
    Friend WithEvents mnuFile_SymbolicsSep As WebMenuSeparator
    Friend WithEvents mnuFile_Symbolics As WebMenuItem
    Friend WithEvents mnuFile_Properties As WebMenuItem
    Friend WithEvents ViewButton As WebButton
    Friend WithEvents mnuViewMenu As WebContextMenu
    Friend WithEvents mnuView_ShowCriteria As WebMenuCheckItem
    Friend WithEvents mnuView_ShowReportingDbAssistant As WebMenuItem
    Friend WithEvents mnuView_ShowDictionary As WebMenuItem
    Friend WithEvents mnuView_ShowResolvedQueryString As WebMenuItem
    Friend WithEvents RunButton As WebSplitButton
    Friend WithEvents mnuRun_ResetSymbolics As WebMenuItem
    Friend WithEvents CqlSyntaxButton As WebButton
    Friend WithEvents pnlQueryCriteria As WebPanel
    Friend WithEvents ToolStripMenuItem1 As WebMenuSeparator
    Friend WithEvents ToolStripMenuItem2 As WebMenuSeparator
    Friend WithEvents QueryResults As UserControl_QueryResults
    Friend WithEvents txtQuery As WebTextArea

    Private Sub InitializeComponent()
        Me.IconCls = "weltavel-icon-query"

        ' Toolbar
        Me.Toolbar = New WebToolbar(Me.BrowserWindow, LayoutType.hbox)
        Me.Toolbar.UI = "toolbar-tabpanels"
        Me.Toolbar.Dock = DockArea.Top
        ' File Button
        FileButton = New WebButton(Me.BrowserWindow, New WebContextMenu(Me.BrowserWindow))
        FileButton.Height = Height.Absolute(24)
        FileButton.Text = "File"
        FileButton.UI = "toolbar-tabpanels-button"
        ' New
        mnuFile_New = New WebMenuItem(Me.BrowserWindow, "New", False, Nothing, "", "", "")
        FileButton.DropDownMenu.Items.Add(mnuFile_New)
        FileButton.DropDownMenu.Items.Add(New WebMenuSeparator(Me.BrowserWindow))
        ' Save
        mnuFile_Save = New WebMenuItem(Me.BrowserWindow, "Save", False, Nothing, "", "weltavel-icon-actionSave", "")
        FileButton.DropDownMenu.Items.Add(mnuFile_Save)
        ' Save As
        mnuFile_SaveAs = New WebMenuItem(Me.BrowserWindow, "Save As...", False, Nothing, "", "weltavel-icon-actionSave", "")
        FileButton.DropDownMenu.Items.Add(mnuFile_SaveAs)
        ' Symbolics Sep
        mnuFile_SymbolicsSep = New WebMenuSeparator(Me.BrowserWindow)
        ' Symbolics
        mnuFile_Symbolics = New WebMenuItem(Me.BrowserWindow, "Manage Symbolics...", False, Nothing, "", "weltavel-icon-querySymbolic", "")
        FileButton.DropDownMenu.Items.Add(mnuFile_Symbolics)
        FileButton.DropDownMenu.Items.Add(New WebMenuSeparator(Me.BrowserWindow))
        ' Properties
        Me.mnuFile_Properties = New WebMenuItem(Me.BrowserWindow, "Properties...", False, Nothing, "", "weltavel-icon-properties", "")
        Me.mnuFile_Properties.Text = "Properties..."
        FileButton.DropDownMenu.Items.Add(Me.mnuFile_Properties)
        '
        Toolbar.Controls.Add(FileButton)
        ' View Button
        '
        ViewButton = New WebButton(Me.BrowserWindow, New WebContextMenu(Me.BrowserWindow))
        ViewButton.Height = Height.Absolute(24)
        ViewButton.Text = "View"
        ViewButton.UI = "toolbar-tabpanels-button"
        ' Show Criteria
        mnuView_ShowCriteria = New WebMenuCheckItem(Me.BrowserWindow, "Show Query Criteria", False, Nothing, "")
        mnuView_ShowCriteria.Checked = True
        ViewButton.DropDownMenu.Items.Add(mnuView_ShowCriteria)
        ' Show Dictionary
        mnuView_ShowDictionary = New WebMenuItem(Me.BrowserWindow, "Show Dictionary", False, Nothing, "", "weltavel-icon-dictionary", "")
        mnuView_ShowDictionary.Visible = False
        ViewButton.DropDownMenu.Items.Add(mnuView_ShowDictionary)
        ' Show Reporting Db Assistant
        mnuView_ShowReportingDbAssistant = New WebMenuItem(Me.BrowserWindow, "Show Reporting DB Assistant", False, Nothing, "", "weltavel-icon-dbAssistant", "")
        mnuView_ShowReportingDbAssistant.Visible = False
        ViewButton.DropDownMenu.Items.Add(mnuView_ShowReportingDbAssistant)
        ' Show resolved query string
        mnuView_ShowResolvedQueryString = New WebMenuItem(Me.BrowserWindow, "Show Resolved Query String", False, Nothing, "", "x-fa fa-pencil-square-o", "")
        ViewButton.DropDownMenu.Items.Add(mnuView_ShowResolvedQueryString)
        '
        Toolbar.Controls.Add(ViewButton)
        ' Run Button
        RunButton = New WebSplitButton(Me.BrowserWindow, Nothing)
        RunButton.Height = Height.Absolute(24)
        RunButton.IconCls = "weltavel-icon-actionRun"
        RunButton.Text = "Run"
        RunButton.MaskMessage = "Running Query..."
        RunButton.UI = "toolbar-tabpanels-splitbutton"
        mnuRun_ResetSymbolics = New WebMenuItem(Me.BrowserWindow, "Run (reset symbolics)", False, Nothing, "Running Query...", "weltavel-icon-actionRun", "")
        RunButton.DropDownMenu.Items.Add(mnuRun_ResetSymbolics)
        '
        Toolbar.Controls.Add(RunButton)
        ' Cql Syntax Reference
        CqlSyntaxButton = New WebButton(Me.BrowserWindow, Nothing)
        CqlSyntaxButton.Height = Height.Absolute(24)
        CqlSyntaxButton.Text = "CQL Guide"
        CqlSyntaxButton.IconCls = "x-fa fa-info"
        CqlSyntaxButton.Dock = DockArea.Right
        CqlSyntaxButton.Margins = New Margin(5)
        CqlSyntaxButton.ToolTipText = "Show CQL Guide (opens in new tab)"
        CqlSyntaxButton.UI = "toolbar-tabpanels-button"
        '
        Toolbar.Controls.Add(CqlSyntaxButton)
        '
        Me.Controls.Add(Toolbar)

        ' Query Panel
        pnlQuery = New WebContainer(Me.BrowserWindow, LayoutType.vbox)
        pnlQuery.Padding = New Padding(5)
        pnlQuery.Height = Height.Percentage(100)
        pnlQuery.Width = Width.Percentage(100)
        Me.Controls.Add(pnlQuery)
        ' Query Criteria Panel
        pnlQueryCriteria = New WebPanel(Me.BrowserWindow, LayoutType.vbox)
        pnlQueryCriteria.IsCollapsible = CollapsibleDirection.Top
        pnlQueryCriteria.ResizableEdges = PanelEdge.South
        pnlQueryCriteria.UI = "panel-section"
        pnlQueryCriteria.Flex = 1
        pnlQueryCriteria.MinHeight = Height.Absolute(100)
        pnlQueryCriteria.MaxHeight = Height.Percentage(80)
        pnlQueryCriteria.Width = Width.Percentage(100)
        pnlQueryCriteria.Padding = New Padding(5)
        pnlQueryCriteria.Margins = New Margin(0, 0, 0, 5)
        pnlQueryCriteria.Border = True
        ' Query Text Box
        txtQuery = New WebTextArea(Me.BrowserWindow)
        txtQuery.Height = Height.Percentage(100)
        txtQuery.Width = Width.Percentage(100)
        txtQuery.SpellCheck = False
        pnlQueryCriteria.Controls.Add(txtQuery)
        '
        pnlQuery.Controls.Add(pnlQueryCriteria)
        ' Results panel
        pnlResults = New WebPanel(Me.BrowserWindow, LayoutType.vbox)
        pnlResults.Flex = 3
        pnlResults.Width = Width.Percentage(100)
        pnlResults.Title = "Results"
        pnlResults.UI = "panel-section"
        pnlResults.Border = True
        QueryResults = New UserControl_QueryResults(Me.BrowserWindow)
        QueryResults.Width = Width.Percentage(100)
        QueryResults.Flex = 1
        pnlResults.Controls.Add(QueryResults)
        '
        pnlQuery.Controls.Add(pnlResults)
    End Sub

#End Region

    ''' <summary>
    ''' Builds the CQL dictionary side panel once; a second call returns early, so Initialise can
    ''' run again without adding a duplicate panel.
    ''' </summary>
    Public Sub AddDictionary()
        If Me.Dictionary IsNot Nothing Then Exit Sub

        Dictionary = New WebPanel(Me.BrowserWindow, LayoutType.vbox)
        Dictionary.IconCls = "weltavel-icon-dictionaryWhite"
        Dictionary.Dock = DockArea.Right
        Dictionary.IsCollapsible = CollapsibleDirection.Right
        Dictionary.UI = "panel-red"
        ' The panel starts collapsed only when the stored setting is False; with no stored value
        ' it defaults to shown. The closing handler writes this setting back.
        Dictionary.IsCollapsed = Not Settings_GetBoolean("QueryCQL_Dictionary_Show", True)
        Dictionary.ResizableEdges = PanelEdge.West
        Dictionary.Width = Width.Percentage(50)
        Dictionary.MaxWidth = Width.Percentage(80)
        Dictionary.Title = "Dictionary"
        ' Category Combo Box
        Me.cboType = New WebComboBox(Me.BrowserWindow, True)
        cboType.Editable = True
        cboType.Margins = New Margin(5)
        cboType.Cue = "Select Item Type..."
        Dictionary.Controls.Add(Me.cboType)
        ' Browser
        DictBrowser = New WebHtmlArea(Me.BrowserWindow, False)
        DictBrowser.Margins = New Margin(5)
        DictBrowser.Width = Width.Percentage(100)
        DictBrowser.Flex = 1
        DictBrowser.Scrollable = True
        Dictionary.Controls.Add(DictBrowser)
        '
        Me.Controls.Add(Dictionary)
    End Sub

    ''' <summary>
    ''' Adds the reporting-database assistant once, starting collapsed. Its SqlReplaceRequested
    ''' event is handled by Assistant_SqlReplaceRequested, which replaces the whole query text.
    ''' </summary>
    Public Sub AddAssistant()
        If Me.Assistant IsNot Nothing Then Exit Sub

        Assistant = New UserControl_ReportingAssistant(Me.BrowserWindow)
        Assistant.UI = "panel-red"
        Assistant.Dock = DockArea.Right
        Assistant.IsCollapsible = CollapsibleDirection.Right
        Assistant.ResizableEdges = PanelEdge.West
        Assistant.MaxWidth = Width.Percentage(80)
        Assistant.IsCollapsed = True
        Assistant.Width = Width.Percentage(50)
        Assistant.Initialise()
        Me.Controls.Add(Assistant)
    End Sub

    ''' <summary>
    ''' Fills the type combo from the session cache, whose CITypes collection is walked from index 1
    ''' to Count. Each item carries the type's ObjectID as key and its name as text. AddDictionary
    ''' must have run first because cboType is created there.
    ''' </summary>
    Public Sub InitialiseDictionary()
        cboType.ClearItems()
        For intItemIndex As Integer = 1 To gzSession.Cache.CITypes.Count
            With gzSession.Cache.CITypes(intItemIndex)
                cboType.AddItem(.ObjectID, .Name, Nothing)
            End With
        Next
        ' Sorted after filling, so the list order does not depend on the cache order.
        cboType.Sort(SortOrder.Asc)
    End Sub

    ''' <summary>
    ''' Builds the tab URL that the URL overload of GetInitialisedControl parses back. For example,
    ''' a new CQL query gives /query/new/cql, and a saved query in Edit mode gives /query/edit/
    ''' followed by its lowercased ObjectID. Edit and Run need mzOriginalQuery to be set, and any
    ''' mode other than New or Edit produces a run URL.
    ''' </summary>
    Private Sub SetQueryUrl()
        Select Case meMode

        Case PublishableItemDisplayMode.New
            Me.SetUrl($"/query/new/{meQueryType.ToString().ToLower()}")

        Case PublishableItemDisplayMode.Edit
            Me.SetUrl($"/query/edit/{mzOriginalQuery.ObjectID.ToLower()}")

        Case Else
            Me.SetUrl($"/query/run/{mzOriginalQuery.ObjectID.ToLower()}")

        End Select
    End Sub

    ' Public function for initialisation from url from this control
    ' Can be called on any control from a url request in the web server
    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rUrl As UrlRequest) As TabPanel_Query

        ' Result must be either
        ' new/[QueryType]
        ' run/[Query Object Id]
        ' edit/[Query Object Id]
        ' Edit route should navigate to edit dialog if on desktop, or run page if on mobile

        ' Check the type of object we are dealing with - must be one of standard objects
        Select Case rUrl.GetPart(1).ToUpper()
            ' Only the CQL and reporting-SQL types can be created from a URL, compared
            ' case-insensitively. Any other type name, including Find, yields Nothing rather than
            ' an exception.
            Case "NEW"
                Dim strQueryType = rUrl.GetPart(2).ToUpper()

                If strQueryType = UserQuery.QueryType.Cql.ToString.ToUpper() Then
                    Return GetInitialisedControl(rBrowserWindow, UserQuery.QueryType.Cql)
                ElseIf strQueryType = UserQuery.QueryType.ReportingDbSql.ToString.ToUpper() Then
                    Return GetInitialisedControl(rBrowserWindow, UserQuery.QueryType.ReportingDbSql)
                End If
                Return Nothing
            ' The ID part is first compared, lowercased, with the StandardQuery member names. A
            ' URL that SetQueryUrl produced for a generated standard query, whose ObjectID is the
            ' member name, therefore rebuilds that query instead of loading a stored one.
            Case "EDIT", "RUN"
                ' Check id refers to a standard resolvable object
                Dim strQueryID = rUrl.GetPart(2)

                Select Case strQueryID.ToLower()

                    ' Standard query - Everything assigned or owned by me
                    Case TabPanel_Query.StandardQuery.EverythingAssignedOrOwnedByMe.ToString.ToLower()
                        Return GetInitialisedControl(rBrowserWindow, TabPanel_Query.StandardQuery.EverythingAssignedOrOwnedByMe)

                    ' Standard query - Everything assigned to me
                    Case TabPanel_Query.StandardQuery.EverythingAssignedToMe.ToString.ToLower()
                        Return GetInitialisedControl(rBrowserWindow, TabPanel_Query.StandardQuery.EverythingAssignedToMe)

                    ' Standard query - Everything owned by me
                    Case TabPanel_Query.StandardQuery.EverythingOwnedByMe.ToString.ToLower()
                        Return GetInitialisedControl(rBrowserWindow, TabPanel_Query.StandardQuery.EverythingOwnedByMe)

                    Case Else

                        ' Attempt to load Query and return result from appropriate function
                        Dim intError As Integer = 0
                        Dim zError As New ErrorInfo
                        Dim zQuery As UserQuery = Nothing
                        ' The return code is graded: anything above RC_OK shows the error dialog,
                        ' but only codes above RC_Warning abandon the load. A warning is therefore
                        ' shown and the query still opens.
                        intError = gzSession.GetUserQuery(strQueryID, zQuery, zError)
                        If intError > WeltavelError.RC_OK Then Form_ErrorDisplay.DisplayModal(rBrowserWindow, zError)
                        If intError > WeltavelError.RC_Warning Then ' Return nothing if user doesn't have permission to access object
                            Return Nothing

                        ElseIf rUrl.GetPart(1).ToUpper = "EDIT" Then
                            Return GetInitialisedControl(rBrowserWindow, zQuery, PublishableItemDisplayMode.Edit)

                        Else

                            ' Any action reaching this branch other than EDIT is RUN, which opens
                            ' the query and executes it immediately.
                            Return GetInitialisedControl(rBrowserWindow, zQuery, PublishableItemDisplayMode.Run)
                        End If

                End Select
            ' An action part other than NEW, EDIT or RUN is treated as a malformed URL and raised
            ' to the caller.
            Case Else

                ' Throw Invalid URL Exception
                Throw New InvalidUrlException()
        End Select

    End Function

    ' For use when this form is being used to create a new Bookmark
    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, reQueryType As UserQuery.QueryType) As TabPanel_Query
        ' Report Builder is only available if the Reporting DB is enabled
        If reQueryType = UserQuery.QueryType.ReportingDbSql AndAlso Not gzSession.WeltavelDb.IsReportingDbEnabled Then
            ' Reporting-SQL tabs are refused while the reporting database is disabled: the error
            ' is shown and Nothing is returned, so callers must cope with a Nothing tab.
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG083)
            Return Nothing
        End If

        ' Initialise_NewQuery sets up the panels for the type, then clears the tab to a blank
        ' query owned by the current user.
        Dim rtnGUI As New TabPanel_Query(rBrowserWindow)
        rtnGUI.Initialise_NewQuery(reQueryType)
        rtnGUI.txtQuery.Focus()
        Return rtnGUI
    End Function

    ' For use when this form is being used to display a query creeatd dynamically from Draft or ShowChart
    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rzQuery As UserQuery, reMode As PublishableItemDisplayMode) As TabPanel_Query
        ' Report Builder is only available if the Reporting DB is enabled
        If rzQuery.Type = UserQuery.QueryType.ReportingDbSql AndAlso Not gzSession.WeltavelDb.IsReportingDbEnabled Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG083)
            Return Nothing
        End If

        Dim rtnGUI As New TabPanel_Query(rBrowserWindow)
        rtnGUI.Initialise(rzQuery, reMode)
        rtnGUI.txtQuery.Focus()
        ' Run mode executes at once with rDontAskForSymbolicIfAlreadyHaveValue True, so values
        ' already in the symbolic bag are not asked for again. Edit and New leave the query unrun.
        If reMode = PublishableItemDisplayMode.Run Then
            rtnGUI.RunQuery(True)
        End If
        Return rtnGUI
    End Function

    ' For use when this form is being used to display a query creeatd dynamically from Draft or ShowChart and symbolics have already been resolved
    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rzQuery As UserQuery, rzSymbolicBag As QuerySymbolicBag) As TabPanel_Query
        ' Report Builder is only available if the Reporting DB is enabled
        If rzQuery.Type = UserQuery.QueryType.ReportingDbSql AndAlso Not gzSession.WeltavelDb.IsReportingDbEnabled Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, WeltavelWebGuiError.CWG083)
            Return Nothing
        End If

        Dim rtnGUI As New TabPanel_Query(rBrowserWindow)
        ' Passing the bag into Initialise stores it before RunQuery, so the resolver gets the
        ' values already gathered and can run without prompting for them.
        rtnGUI.Initialise(rzQuery, PublishableItemDisplayMode.Run, rzSymbolicBag)
        rtnGUI.txtQuery.Focus()
        rtnGUI.RunQuery(True)
        Return rtnGUI
    End Function

    ' For use when this form is being used to run or edit a saved query
    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rstrQueryObjId As String, reMode As PublishableItemDisplayMode) As TabPanel_Query
        Dim zError As New ErrorInfo
        Dim zQuery As UserQuery = Nothing

        ' Uses the same graded handling as the URL route: warnings are displayed but the query
        ' still opens, and errors return Nothing.
        Dim intError As Integer = gzSession.GetUserQuery(rstrQueryObjId, zQuery, zError)
        If intError > WeltavelError.RC_OK Then Form_ErrorDisplay.DisplayModal(rBrowserWindow, zError)
        If intError > WeltavelError.RC_Warning Then Return Nothing ' User does not have permission to view query

        Return GetInitialisedControl(rBrowserWindow, zQuery, reMode)
    End Function

    ' For use when this form is being used to run a standard query
    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, reStandardQuery As StandardQuery) As TabPanel_Query
        Dim zError As New ErrorInfo
        Dim zGroupCollection As GroupCollection = Nothing
        ' Loads every group in which the current user holds a role; these groups supply the owner
        ' and assignee values matched below.
        Dim objResult As Integer = gzSession.GetGroupsMemberHasRoleOn(gzSession.User.ObjectID, zGroupCollection, zError)
        If zError.RC > WeltavelError.RC_OK Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, zError)
        End If
        ' The error dialog depends on zError.RC, while abandoning depends on the returned code.
        If objResult > WeltavelError.RC_Warning Then
            Return Nothing
        ElseIf zGroupCollection.Count = 0 Then
            rBrowserWindow.MsgBox("Query Error", "You do not belong to any groups and therefore cannot be the owner/assignee of any items")
            Return Nothing
        End If

        Dim strName As String = ""
        Select Case reStandardQuery
            Case StandardQuery.EverythingAssignedToMe
                strName = "Items assigned to me"
            Case StandardQuery.EverythingOwnedByMe
                strName = "Items owned by me"
            Case StandardQuery.EverythingAssignedOrOwnedByMe
                strName = "Items assigned to, or owned by, me"
        End Select

        ' Query block to filter on items of a given type
        Dim zCITypeIDBlock As New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eqEqualTo, "TYP:$ROOT")

        ' The outer AND starts with the type condition. The optional final-state block and the
        ' owner/assignee OR are appended to it, so each added block must hold for an item to
        ' match.
        Dim zFilterItemTypeBlock As New QueryAND(zCITypeIDBlock)

        ' Filter Type where appropriate
        If IsHideItemsInFinalState = True Then
            strName = strName & " (ignoring items in final state)"
            ' Query block to exclude items in a final state
            Dim zExcludeFinalStatesBlock As New QueryCondition("FLD:O$CISTATUS", QueryCondition.QueryOperator.ContainsOneOf, gzSession.Cache.Statuses.GetAllStatuses_FinalState(False).Keys)
            ' The condition uses the keys of the statuses flagged as final, and the name suffix
            ' above tells the user this filter is on.
            zFilterItemTypeBlock.QueryBlocks.Add(zExcludeFinalStatesBlock)
        End If

        ' Build a query block to find Items with the current user in the Owner field (for me and all my groups)
        Dim zOwnerBlock As New QueryCondition("FLD:O$CIOWNER", QueryCondition.QueryOperator.ContainsOneOf)
        ' Each value pairs a group with the user as groupID/userID. For groups GRP:A and GRP:B and
        ' user USR:1 the values are GRP:A/USR:1 and GRP:B/USR:1, so an owner field holding either
        ' one matches.
        For Each zGroup As Group In zGroupCollection
            zOwnerBlock.AddValue(zGroup.ObjectID & "/" & gzSession.User.ObjectID)
        Next
        ' Build a query block to find Items with the current user in the Assignee field (for me and all my groups)
        Dim zAssigneeBlock As New QueryCondition("FLD:O$CIASSIGNEE", QueryCondition.QueryOperator.ContainsOneOf)
        ' Builds the same pairs again for the assignee field, in a separate block so each block
        ' can be added to the OR on its own.
        For Each zGroup As Group In zGroupCollection
            zAssigneeBlock.AddValue(zGroup.ObjectID & "/" & gzSession.User.ObjectID)
        Next

        ' Build a query that is an OR block containing the blocks built above based on the selected standard query
        Dim zQueryOrBlock As New QueryOR
        Select Case reStandardQuery
            Case StandardQuery.EverythingAssignedToMe
                zQueryOrBlock.QueryBlocks.Add(zAssigneeBlock)
            Case StandardQuery.EverythingOwnedByMe
                zQueryOrBlock.QueryBlocks.Add(zOwnerBlock)
            Case StandardQuery.EverythingAssignedOrOwnedByMe
                ' The combined member adds both blocks to the OR, so an item matches when the user
                ' is assignee or owner, through any of their groups.
                zQueryOrBlock.QueryBlocks.Add(zAssigneeBlock)
                zQueryOrBlock.QueryBlocks.Add(zOwnerBlock)
        End Select
        zFilterItemTypeBlock.QueryBlocks.Add(zQueryOrBlock)

        ' Create the Find with the above condition
        ' FIND Item WHERE OwnerId CONTAINS <current user / groups user belongs to> AND TypeID Ends With <item type> AndNot StatusID CONTAINS <final state>
        Dim zQueryZero As New CIQuery(CIObject.CIObjectType.NonVersionable, ge_CIDetail.allAttributes, ge_CIDetail.allAttributes, ge_CIDetail.IdentityOnly, zFilterItemTypeBlock, IsHideItemsInFinalState, False, Nothing, False)
        ' Wraps the serialized CIQuery in a Find UserQuery owned by USR:$SYSTEM. IsQueryEditable
        ' never allows editing for that owner, so the tab opens read-only. The chart configuration
        ' groups by the status field as a pie chart.
        Dim zQuery As New UserQuery(New PublishingOptions(strName, "", "", "USR:$SYSTEM", Nothing), UserQuery.QueryType.Find, zQueryZero.SerializeObject().ToString(), New ChartUserConfig("FLD:O$CISTATUS", "", ChartUserConfig.ChartType.PieChart, ChartUserConfig.ChartDataFormat.Unsummarised, ChartUserConfig.DateGroupingPeriod.ByYear, 0, 0, 0, 0), "", UserQuery.ViewType.Grid)
        ' Using the enum name as ObjectID makes SetQueryUrl emit a run URL with the lowercased
        ' member name, which the URL overload maps back to this overload.
        zQuery.SetObjectID(reStandardQuery.ToString)

        ' Run mode makes the tab execute the generated query at once through the Find branch of
        ' RunQuery.
        Dim rtnGUI As TabPanel_Query = GetInitialisedControl(rBrowserWindow, zQuery, PublishableItemDisplayMode.Run)
        Return rtnGUI
    End Function

    ''' <summary>
    ''' Configures panels and menus for a query type and blanks the text box; callers fill the text
    ''' afterwards. It reads meMode to choose whether criteria start visible, so callers must set
    ''' meMode first.
    ''' </summary>
    Private Sub Initialise(ByVal reQueryType As UserQuery.QueryType)

        ' Stays hidden until a run resolves symbolics into different text.
        mnuView_ShowResolvedQueryString.Visible = False

        meQueryType = reQueryType
        CqlSyntaxButton.Visible = False
        txtQuery.Text = ""
        Select Case meQueryType

            ' Find queries have no editable text. The criteria pane and its toggle are disabled,
            ' New is disabled and the symbolics items are hidden, because the query is carried
            ' serialized in mzOriginalQuery.
            Case UserQuery.QueryType.Find

                mnuFile_New.Enabled = False
                mnuView_ShowCriteria.Enabled = False
                CqlSyntaxButton.Visible = False
                mnuFile_Symbolics.Visible = False
                mnuFile_SymbolicsSep.Visible = False

                Me.HideCriteria()

            Case UserQuery.QueryType.Cql

                pnlQueryCriteria.Title = "CQL"

                ' AddDictionary must come before InitialiseDictionary because the combo box is
                ' created there.
                Me.AddDictionary()
                Me.InitialiseDictionary()

                Me.IconCls = "weltavel-icon-cql"
                Me.mnuFile_New.IconCls = "weltavel-icon-cqlNew"
                mnuView_ShowDictionary.Visible = True
                CqlSyntaxButton.Visible = True
                '
                If meMode = PublishableItemDisplayMode.Run Then
                    Me.HideCriteria()
                Else
                    Me.ShowCriteria()
                End If
            Case UserQuery.QueryType.ReportingDbSql

                pnlQueryCriteria.Title = "Reporting DB SQL"

                ' The assistant panel is added only for this type, and its View item is made
                ' visible only here.
                Me.AddAssistant()

                Me.IconCls = "weltavel-icon-sql"
                Me.mnuFile_New.IconCls = "weltavel-icon-sqlNew"
                Me.mnuView_ShowReportingDbAssistant.Visible = True
                '
                If meMode = PublishableItemDisplayMode.Run Then
                    Me.HideCriteria()
                Else
                    Me.ShowCriteria()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Initialise sets the type-specific layout and meQueryType, which CreateNewQuery then relies
    ''' on when it resets mode, baseline, options and symbolics.
    ''' </summary>
    Private Sub Initialise_NewQuery(reQueryType As UserQuery.QueryType)

        Me.Initialise(reQueryType)
        Me.CreateNewQuery()

    End Sub

    ''' <summary>
    ''' When there are unsaved changes, New waits for a Yes/No confirmation, and its callback
    ''' ConfirmNewQuery does the reset; otherwise the reset happens at once.
    ''' </summary>
    Private Sub NewQueryRequested()

        If Me.IsUnsavedChanges = True Then
            Me.BrowserWindow.ConfirmBox("Unsaved Changes", "The current query has unsaved changes. Are you sure you wish to continue?", WebBrowserWindow.ConfirmButtons.YesNo, New WebBrowserWindow.ConfirmBoxClosed(AddressOf ConfirmNewQuery))
            Return
        End If

        Me.CreateNewQuery()
    End Sub

    ''' <summary>
    ''' Callback from the confirmation box. It runs outside the menu handler's Try, so it has its
    ''' own error display. No leaves the current query untouched.
    ''' </summary>
    Private Sub ConfirmNewQuery(rButton As WebBrowserWindow.ConfirmButton)
        Try
            Select Case rButton
                Case WebBrowserWindow.ConfirmButton.Yes
                    Me.CreateNewQuery()

                Case WebBrowserWindow.ConfirmButton.No
                    Return

            End Select

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Resets the tab to an unsaved query of the current type. Clearing mzOriginalQuery makes Save
    ''' fall through to SaveAs and makes IsUnsavedChanges judge only whether text exists.
    ''' </summary>
    Private Sub CreateNewQuery()
        Me.meMode = PublishableItemDisplayMode.New
        Me.mzOriginalQuery = Nothing
        ' New queries are owned by the current user, which IsQueryEditable accepts.
        Me.mzPublishingOptions = New PublishingOptions("", "", "", gzSession.User.ObjectID, Nothing)
        Me.mzSymbolics = New QuerySymbolicCollection
        ' Goes through the property, which re-enables Save; SetSaveMenuItemsStatus at the end
        ' disables it again while the text is blank.
        Me.ReadOnly = False

        Me.Title = "[New Query]"
        Me.TabTooltip = Me.Title
        Me.SetQueryUrl()

        ' Show Query Criteria pane
        Me.ShowCriteria()

        ' Set Query Text
        Select Case Me.meQueryType

            ' Both text types start empty; Find keeps whatever query object it was given.
            Case UserQuery.QueryType.ReportingDbSql, UserQuery.QueryType.Cql
                Me.txtQuery.Text = ""

            Case UserQuery.QueryType.Find
                ' nothing to do - Report Builder from avba or Query Builder from Draft/ShowChart

        End Select

        ' Clear and hide any previous results
        Me.QueryResults.Clear()

        ' Enable/disable buttons
        Me.SetSaveMenuItemsStatus()
    End Sub

    ''' <summary>
    ''' Overload with no symbolic bag, so a run prompts for each symbolic.
    ''' </summary>
    Private Sub Initialise(ByVal rzQuery As UserQuery, reMode As PublishableItemDisplayMode)
        Me.Initialise(rzQuery, reMode, Nothing)
    End Sub

    ''' <summary>
    ''' Loads a query into the tab. meMode is assigned before Initialise(type) because Initialise
    ''' reads it to hide or show criteria; the baseline and bag are stored afterwards.
    ''' </summary>
    Private Sub Initialise(ByVal rzQuery As UserQuery, reMode As PublishableItemDisplayMode, rzSymbolicBag As QuerySymbolicBag)
        meMode = reMode
        Me.Initialise(rzQuery.Type)
        meQueryType = rzQuery.Type
        mzOriginalQuery = rzQuery
        mzSymbolicBag = rzSymbolicBag

        Me.Title = rzQuery.PublishingOptions.DisplayName
        Me.TabTooltip = Me.Title
        SetQueryUrl()

        ' Set query as rich text option if query type is cql
        ' Set database query in Visual Studio format so that it will display correctly on webGUI
        ' Set query on text field
        Select Case meQueryType
            Case UserQuery.QueryType.Cql
                ' WindowsFormatText is used for both text types, and IsUnsavedChanges and
                ' GetQueryFromForm read through the same property, so loaded and compared text
                ' match.
                txtQuery.WindowsFormatText = mzOriginalQuery.QueryString
            Case UserQuery.QueryType.Find
                ' Nothing to do - dragged from avba or Draft/ShowChart
            Case UserQuery.QueryType.ReportingDbSql
                txtQuery.WindowsFormatText = mzOriginalQuery.QueryString
        End Select

        ' Working copies are clones, so editing options or symbolics leaves the baseline unchanged
        ' for IsUnsavedChanges to compare against.
        Me.mzPublishingOptions = mzOriginalQuery.PublishingOptions.Clone
        Me.mzSymbolics = mzOriginalQuery.Symbolics.Clone
        ' The read-only flag is set before SetSaveMenuItemsStatus below, which then also disables
        ' Save when the text is blank.
        Me.ReadOnly = Not Me.IsQueryEditable(rzQuery)

        ' Set view and chart config
        QueryResults.GridConfig = rzQuery.GridXmlConfig
        QueryResults.ChartConfig = rzQuery.ChartConfig
        QueryResults.CurrentView = rzQuery.DefaultView

        ' Enable buttons
        RunButton.Enabled = True

        SetSaveMenuItemsStatus()
    End Sub

    ''' <summary>
    ''' Editability rules, checked in order: queries owned by USR:$SYSTEM are never editable, even
    ''' for administrators. Otherwise administrators, the owner, and users whose publishable groups
    ''' include the owner may edit.
    ''' </summary>
    Private Function IsQueryEditable(rzQuery As UserQuery) As Boolean
        If rzQuery.PublishingOptions.Owner = "USR:$SYSTEM" Then Return False
        If gzSession.User.IsAdministrator Then Return True
        If rzQuery.PublishingOptions.Owner = gzSession.User.ObjectID Then Return True
        If gzSession.GetGroupsICanPublishTo.KeyList.Contains(rzQuery.PublishingOptions.Owner) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Replaces the whole query text with the assistant's SQL; the TextChanged handler then updates
    ''' the Run and Save states.
    ''' </summary>
    Private Sub Assistant_SqlReplaceRequested(sender As Object, rSql As String) Handles Assistant.SqlReplaceRequested

        Try

            Me.txtQuery.WindowsFormatText = rSql
            Me.txtQuery.Focus()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Runs the current query. Find queries execute directly and skip symbolics. Text queries are
    ''' trimmed, and blank text ends with Abort; otherwise a resolver handles symbolics and the run
    ''' continues in SymbolicResolutionComplete. The callback is kept in a field because the text
    ''' path finishes later.
    ''' </summary>
    Private Sub RunQuery(rDontAskForSymbolicIfAlreadyHaveValue As Boolean, Optional rRunQueryCallback As RunQueryComplete = Nothing)
        mRunQueryCallback = rRunQueryCallback

        ' Ignore leading and trailing whitespace
        Dim strQuery As String
        If meQueryType = UserQuery.QueryType.Find Then
            ' Query displated by draft, query builder, show chart or has report bulder - not retrieved by GetQueryText
            Dim strNewQueryText As String = Me.mzOriginalQuery.QueryString.Replace("[FLD:O$CITYPE][0][[Strings][][TYP:$ROOT]]", "[FLD:O$CITYPE][13][[Strings][]]", StringComparison.OrdinalIgnoreCase)
            Dim intError As Integer = 0
            Dim zDialogResult As DialogResult = DialogResult.OK
            ' Result codes above RC_Warning become Cancel for the callback; warnings still count
            ' as OK.
            intError = Me.QueryResults.RunQueryBuilderQuery(New CIQuery(New SerializedObject(strNewQueryText)))
            If intError > WeltavelError.RC_Warning Then
                zDialogResult = DialogResult.Cancel
            End If
            If mRunQueryCallback IsNot Nothing Then mRunQueryCallback(zDialogResult)
            Return
        Else
            ' GetQueryText returns only the selection when there is one, so selecting part of the
            ' text runs just that part.
            strQuery = Me.GetQueryText.Trim
        End If

        If strQuery = "" Then
            If mRunQueryCallback IsNot Nothing Then
                mRunQueryCallback(DialogResult.Abort)
            End If
            Return
        End If
        ' Hidden during the run; SymbolicResolutionComplete shows it again only if resolution
        ' changed the text.
        mnuView_ShowResolvedQueryString.Visible = False

        ' clone the symbolics
        ' resolve them
        ' excecute the query
        Dim zQuerySymbolicResolver As New QuerySymbolicResolver(Me.BrowserWindow, strQuery, Me.mzSymbolics, mzSymbolicBag, rDontAskForSymbolicIfAlreadyHaveValue)
        ' Resolution may prompt the user. With rDontAskForSymbolicIfAlreadyHaveValue True, values
        ' in mzSymbolicBag are reused; False, used by the reset-symbolics run, asks again.
        zQuerySymbolicResolver.Resolve(New QuerySymbolicResolver.SymbolicResolutionComplete(AddressOf SymbolicResolutionComplete))
    End Sub

    ''' <summary>
    ''' Completion callback for the run in progress; each RunQuery call overwrites it, including
    ''' with Nothing.
    ''' </summary>
    Private mRunQueryCallback As RunQueryComplete
    Private Delegate Sub RunQueryComplete(rResult As DialogResult)
    Private mDontAskForSymbolicIfAlreadyHaveValue As Boolean

    ''' <summary>
    ''' Resolved text from the last successful resolution, shown by the Show Resolved Query String
    ''' item.
    ''' </summary>
    Private mResolvedQuery As String
    ''' <summary>
    ''' Continues a text query once symbolics are resolved. Any result other than OK goes straight
    ''' to the callback and nothing runs. On OK the bag is kept for later runs, and the resolved
    ''' text goes to the CQL runner or, for any other type, the reporting-database runner.
    ''' </summary>
    Public Sub SymbolicResolutionComplete(rResult As DialogResult, rOriginalQuery As String, rResolvedQuery As String, rSymbolicBag As QuerySymbolicBag)
        If rResult <> DialogResult.OK Then
            If mRunQueryCallback IsNot Nothing Then mRunQueryCallback(rResult)
            Return
        End If

        mResolvedQuery = rResolvedQuery
        ' The item appears only when resolution changed the text, so queries without symbolics do
        ' not offer it.
        mnuView_ShowResolvedQueryString.Visible = (Me.mResolvedQuery <> rOriginalQuery)
        mzSymbolicBag = rSymbolicBag
        Dim intError As Integer = 0
        If meQueryType = UserQuery.QueryType.Cql Then
            intError = QueryResults.RunCqlQuery(rResolvedQuery)
        Else
            intError = QueryResults.RunReportingDbQuery(rResolvedQuery)
        End If
        txtQuery.Focus()

        Dim zDialogResult As DialogResult = DialogResult.OK
        ' Uses the same grading as the Find path: only codes above RC_Warning report Cancel.
        If intError > WeltavelError.RC_Warning Then
            zDialogResult = DialogResult.Cancel
        End If
        If mRunQueryCallback IsNot Nothing Then mRunQueryCallback(zDialogResult)

    End Sub

    ''' <summary>
    ''' Save needs a writable query with non-blank text, while Save As needs only non-blank text, so
    ''' a read-only query can still be copied. Find queries have no text, so both items stay
    ''' disabled for them.
    ''' </summary>
    Private Sub SetSaveMenuItemsStatus()
        Dim blnSavable = IsQueryDefined()

        If Me.ReadOnly Then
            ' Save disabled if readOnly
            mnuFile_Save.Enabled = False
        Else
            ' Save enabled if query filled in
            mnuFile_Save.Enabled = blnSavable
        End If
        Me.mnuFile_SaveAs.Enabled = blnSavable

    End Sub

    Private Function IsQueryDefined() As Boolean
        ' Whitespace-only text counts as no query.
        Return (txtQuery.Text.Trim <> "")
    End Function

    ' Check if the query needs saving before closing and ask user if needed
    Private Sub Form_Query_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        Try
            ' Read-only tabs close without a prompt, and without storing the dictionary panel
            ' state.
            If Me.ReadOnly = True Then Exit Sub

            ' With unsaved changes the close is cancelled, the tab is brought to the front, and a
            ' Yes/No/Cancel box decides; ConfirmClose then saves or closes.
            If Me.IsUnsavedChanges = True Then
                If TypeOf Me.Parent Is WebTabPanel Then DirectCast(Me.Parent, WebTabPanel).SelectedTab = Me
                e.Cancel = True
                Me.BrowserWindow.ConfirmBox("Unsaved Changes", "Do you want to save the changes before closing?", WebBrowserWindow.ConfirmButtons.YesNoCancel, New WebBrowserWindow.ConfirmBoxClosed(AddressOf ConfirmClose))
            Else
                ' Closing query with no changes
                If meQueryType = UserQuery.QueryType.Cql Then
                    ' Save state of Dictionary panel
                    Settings_SetBoolean("QueryCQL_Dictionary_Show", Not Dictionary.IsCollapsed)
                End If
            End If

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Yes saves with close-after-save, so the tab closes only once Form_Publishing reports OK. No
    ''' closes without saving through Close(True), and Cancel keeps the tab open.
    ''' </summary>
    Private Sub ConfirmClose(ByVal rButton As WebBrowserWindow.ConfirmButton)
        Select Case rButton
            Case WebBrowserWindow.ConfirmButton.Yes
                Me.Save(True)

            Case WebBrowserWindow.ConfirmButton.Cancel
                Return

            Case WebBrowserWindow.ConfirmButton.No
                Me.Close(True)

        End Select
    End Sub
    ''' <summary>
    ''' Decides whether closing or New should prompt. Without a baseline, only non-blank text in a
    ''' text query counts, and Find never counts. With a baseline, changed options or symbolics
    ''' count first, then the text; other query types raise an exception.
    ''' </summary>
    Private Function IsUnsavedChanges() As Boolean

        ' Test if there are any unsaved changes
        If mzOriginalQuery Is Nothing Then
            Select Case meQueryType
                Case UserQuery.QueryType.Find
                    Return False

                Case UserQuery.QueryType.Cql, UserQuery.QueryType.ReportingDbSql
                    Return (Me.txtQuery.Text.Trim <> "")

            End Select
        End If

        ' Saved query
        ' Options have been changed
        If mzOriginalQuery.PublishingOptions.IsChanged(Me.mzPublishingOptions) = True Then Return True
        ' Query has been changed
        If mzOriginalQuery.Symbolics.IsChanged(mzSymbolics) = True Then Return True
        ' Query has been changed
        Select Case meQueryType

            Case UserQuery.QueryType.Find
                Return False

            Case UserQuery.QueryType.Cql, UserQuery.QueryType.ReportingDbSql
                ' The stored string is the trimmed form text from GetQueryFromForm, so only
                ' trailing or leading whitespace, such as the space InsertCQL appends, does not
                ' count as a change.
                Return mzOriginalQuery.QueryString <> Me.txtQuery.WindowsFormatText.Trim

            Case Else
                Throw New UnexpectedEnumValueException(Of UserQuery.QueryType)(meQueryType)

        End Select
    End Function

    ''' <summary>
    ''' Validates the form's query, attaches the working options and opens the publishing Save As
    ''' dialog. The return value reports only validation, because the save finishes later in
    ''' Form_Publishing_Closed_Item. mCloseAfterSave is set first so that callback knows whether to
    ''' close.
    ''' </summary>
    Private Function SaveAs(rCloseAfterSave As Boolean) As Integer
        ' Get query from form and validate it

        mCloseAfterSave = rCloseAfterSave

        Dim zNewQuery = Me.GetQueryFromForm
        ' A query with undefined symbolics stops here with RC_Error after IsQueryValid has shown
        ' the message.
        If Me.IsQueryValid(zNewQuery) = False Then Return WeltavelError.RC_Error

        zNewQuery.PublishingOptions = Me.mzPublishingOptions

        Form_Publishing.SaveAs(Me.BrowserWindow, zNewQuery, AddressOf Form_Publishing_Closed_Item)

        Return WeltavelError.RC_OK
    End Function

    ''' <summary>
    ''' Updates the stored query in place when it can. Read-only tabs and unsaved new queries go to
    ''' SaveAs instead.
    ''' </summary>
    Private Function Save(rCloseAfterSave As Boolean) As Integer

        If Me.ReadOnly Then Return SaveAs(rCloseAfterSave)

        ' If mzCurrentQuery.ObjectID is blank, the user running it from a shared Query or Bookmark
        If mzOriginalQuery Is Nothing Then Return SaveAs(rCloseAfterSave)

        ' Get query from form and validate it

        mCloseAfterSave = rCloseAfterSave

        Dim zNewQuery As UserQuery = Me.GetQueryFromForm
        If Me.IsQueryValid(zNewQuery) = False Then Return WeltavelError.RC_Error

        ' Taking the baseline's ObjectID makes Form_Publishing save over the existing item instead
        ' of creating a new one.
        zNewQuery.SetObjectID(Me.mzOriginalQuery.ObjectID)
        zNewQuery.PublishingOptions = Me.mzPublishingOptions

        Form_Publishing.Save(Me.BrowserWindow, zNewQuery, AddressOf Form_Publishing_Closed_Item)

        Return WeltavelError.RC_OK
    End Function

    ''' <summary>
    ''' Set by Save or SaveAs and read when the publishing dialog closes.
    ''' </summary>
    Private mCloseAfterSave As Boolean = False

    ''' <summary>
    ''' Publishing callback shared by Save and Save As. On OK the returned item becomes the new
    ''' baseline and the tab switches to writable Edit mode with an edit URL.
    ''' </summary>
    Private Sub Form_Publishing_Closed_Item(ByVal rResult As DialogResult, ByVal rPublishableItem As PublishableItem)
        If Not rResult = DialogResult.OK Then Return ' User cancelled so do nothing

        ' Generate item saved notification
        Dim blnIsNewItem As Boolean = (mzOriginalQuery Is Nothing OrElse mzOriginalQuery.ObjectID <> rPublishableItem.ObjectID)

        ' Save is successful if we get to this point
        mzOriginalQuery = DirectCast(rPublishableItem, UserQuery)

        mzPublishingOptions = mzOriginalQuery.PublishingOptions
        Me.Title = mzPublishingOptions.Name
        Me.TabTooltip = Me.Title
        Me.ReadOnly = False
        ' Switching to Edit before SetQueryUrl makes the URL /query/edit/ plus the saved ObjectID.
        meMode = PublishableItemDisplayMode.Edit
        SetQueryUrl()
        DisplayNotification(Me.BrowserWindow, "Query Saved", $"{If(blnIsNewItem, "Created", "Updated")} '{mzPublishingOptions.Name}'", mzOriginalQuery.ObjectID)

        ' Reached only after a successful save, so a cancelled or failed publish leaves the tab
        ' open.
        If mCloseAfterSave Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds a UserQuery from the trimmed text, the results control's chart, grid and view
    ''' settings, and the working options and symbolics. Find queries cannot be rebuilt from the
    ''' form and raise an exception, which the menu handlers display.
    ''' </summary>
    Private Function GetQueryFromForm() As UserQuery
        Select Case Me.meQueryType
            Case UserQuery.QueryType.Cql
                Return New UserQuery(Me.mzPublishingOptions, UserQuery.QueryType.Cql, txtQuery.WindowsFormatText.Trim, Me.QueryResults.ChartConfig, Me.QueryResults.GridConfig, Me.QueryResults.CurrentView, Me.mzSymbolics)

            Case UserQuery.QueryType.ReportingDbSql
                Return New UserQuery(Me.mzPublishingOptions, UserQuery.QueryType.ReportingDbSql, txtQuery.WindowsFormatText.Trim, Me.QueryResults.ChartConfig, Me.QueryResults.GridConfig, Me.QueryResults.CurrentView, Me.mzSymbolics)
            Case UserQuery.QueryType.Find
                Throw New UnexpectedEnumValueException(Of UserQuery.QueryType)(meQueryType)
            Case Else
                Throw New UnexpectedEnumValueException(Of UserQuery.QueryType)(meQueryType)

        End Select
    End Function

    ''' <summary>
    ''' Rejects a query that uses symbolics not defined in its symbolic collection and lists them;
    ''' with none missing it passes.
    ''' </summary>
    Private Function IsQueryValid(rzQuery As UserQuery) As Boolean
        ' If any symbolics have been used in the query but not defined in Manage Symbolics, display error message

        Dim zMissingSymbolics As Strings = rzQuery.FindMissingSymbolics
        If zMissingSymbolics.Count > 0 Then
            Me.BrowserWindow.MsgBox("Query Validation", "The following symbolics are referenced but have not been defined: " & zMissingSymbolics.ToString())
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Passes object updates on to the results control so the rows shown can refresh.
    ''' </summary>
    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        Me.QueryResults.UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
    End Sub

#Region " Private Helper Functions "

    ''' <summary>
    ''' The setter keeps Save enabled exactly when the tab is writable. SetSaveMenuItemsStatus may
    ''' still disable it for blank text, so call that afterwards when both apply.
    ''' </summary>
    Private Property [ReadOnly]() As Boolean
        Get
            Return mblnReadOnly
        End Get
        Set(ByVal Value As Boolean)
            mblnReadOnly = Value
            ' Save disabled if readOnly
            Me.mnuFile_Save.Enabled = Not mblnReadOnly
        End Set
    End Property

    ''' <summary>
    ''' The dictionary and assistant can be opened only while criteria are visible, so both View
    ''' items follow this state. The check item is set too, so a change made in code and one made
    ''' from the menu agree.
    ''' </summary>
    Private Sub ShowCriteria()
        Me.pnlQueryCriteria.Visible = True
        mnuView_ShowCriteria.Checked = True
        mnuView_ShowDictionary.Enabled = True
        mnuView_ShowReportingDbAssistant.Enabled = True
    End Sub

    Private Sub HideCriteria()
        pnlQueryCriteria.Visible = False
        mnuView_ShowCriteria.Checked = False
        mnuView_ShowDictionary.Enabled = False
        mnuView_ShowReportingDbAssistant.Enabled = False
    End Sub

#End Region

#Region " QueryString/Results methods "

    Private Sub txtQuery_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtQuery.TextChanged
        Try
            ' Run is enabled only for non-blank text, and the Save items follow through
            ' SetSaveMenuItemsStatus.
            RunButton.Enabled = (Me.txtQuery.Text.Trim <> "")
            SetSaveMenuItemsStatus()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

#End Region

#Region " Dictionary methods"

    ''' <summary>
    ''' Returns the selection when there is one, otherwise the whole text, with each LF turned into
    ''' CRLF; for example "FIND A" LF "WHERE" becomes "FIND A" CRLF "WHERE".
    ''' </summary>
    Private Function GetQueryText() As String
        ' Returns any selected text in Rich Text Box else whole text
        Dim strQuery = ""
        If txtQuery.SelectionLength > 0 Then
            strQuery = txtQuery.SelectedText
        Else
            strQuery = txtQuery.Text
        End If

        Return strQuery.Replace(vbLf, vbCrLf)
    End Function

    ''' <summary>
    ''' Renders the dictionary page for the selected type as HTML in DictBrowser. Each link carries
    ''' a "KIND|data" payload that DictBrowser_RequestData handles. A cleared selection leaves the
    ''' page blank. After rendering, the selected item is pushed on mzDictStack for the back link.
    ''' </summary>
    Private Sub cboType_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboType.SelectionChanged
        Try
            ' Clear current text
            Me.DictBrowser.Html = ""

            If cboType.SelectedItem Is Nothing Then Exit Sub

            Dim zHTML As New StringBuilder

            ' Prevent user right clicking into the warowser - they will be able to undo any changes to the query
            zHTML.Append("<script>")
            ' The script turns off the page's context menu.
            zHTML.Append("document.oncontextmenu=new Function(""return false"")")
            zHTML.Append("</script>")

            ' Get Selected Type from List and fix some potential errors
            Dim zItemType As ItemType = Nothing
            ' Item-category types are replaced by a display type built from the cache entry
            ' TYP:$VER or TYP:$NONVER, chosen by versionability, together with the selected type.
            ' Other categories are shown as they are.
            zItemType = gzSession.Cache.CITypes.BuiltItemTypes(DirectCast(cboType.SelectedItem, ComboBoxListItem).Key)
            Select Case zItemType.Category
                Case ItemType.CategoryType.Item
                    If zItemType.IsVersionable Then
                        ' Create Version dummy type for dictionary display
                        zItemType = New ItemType(gzSession.Cache.CITypes("TYP:$VER"), zItemType)
                    Else
                        ' Create Non-Version dummy type for dictionary display
                        zItemType = New ItemType(gzSession.Cache.CITypes("TYP:$NONVER"), zItemType)
                    End If
                Case Else
                End Select

            ' Write type name header
            zHTML.Append("<table><tr><td class=TypeHeader>")
            ' The header's TYPE link inserts the type's name reference, and starts a FIND clause
            ' when the query is empty.
            zHTML.Append(String.Format("Item Type: {0}", DictBrowser.CreateLink(zItemType.Name, "TYPE|" & zItemType.Name, "", "", "")))
            zHTML.Append("</td></tr></table>")

            ' At this point the stack top is the type shown before, because the current one is
            ' pushed only after rendering.
            If mzDictStack.Count > 0 Then
                ' Write backlink
                zHTML.Append(String.Format(" << Back to {0}", DictBrowser.CreateLink(CType(mzDictStack.Peek, ComboBoxListItem).Text, "PREVTYPE", "", "", "")))
                zHTML.Append("<br><br>")
            End If

            ' Write if not version and not creatable
            If zItemType.IsCreatable = False Then
                ' Non-creatable types get only the type information and field tables; buckets and
                ' statuses below are skipped for them.
                zHTML.Append("This Item Type is used for inheritance - No Items will exist of this type<br>")
            End If

            ' Write details table
            zHTML.Append("<table>")
            ' Write header
            zHTML.Append("<tr><td class=SectionHeader colspan=2>Type Information</td></tr>")

            ' Write ancestors
            Dim zAncestorTypes As KeyList = gzSession.Cache.CITypes.GetAncestorsExclusive(zItemType.ObjectID)
            ' Ancestor and descendant links use TYPEID payloads, so clicking one selects that type
            ' in the combo.
            If zAncestorTypes.Count > 0 Then
                Dim zTypeCollection As New StringCollection
                For Each strID As String In zAncestorTypes
                    Dim zType As ItemType = gzSession.Cache.CITypes(strID)
                    zTypeCollection.Add(DictBrowser.CreateLink(zType.Name, "TYPEID|" & zType.ObjectID, "", "", ""), zType.ObjectID)
                Next
                zHTML.Append("<tr><td class=InfoName>Inherits from</td><td class=InfoData>" & zTypeCollection.ToStringDelim(", ") & "</td></tr>")
            End If

            ' Write descendents
            Dim zDescendentTypes As KeyList = gzSession.Cache.CITypes.GetDescendentsExclusive(zItemType.ObjectID)
            If zDescendentTypes.Count > 0 Then
                Dim zTypeCollection As New StringCollection
                For Each strID As String In zDescendentTypes
                    Dim zType As ItemType = gzSession.Cache.CITypes(strID)
                    zTypeCollection.Add(DictBrowser.CreateLink(zType.Name, "TYPEID|" & zType.ObjectID, "", "", ""), zType.Name)
                Next
                zHTML.Append("<tr><td Class=InfoName>Inherited by</td><td Class=InfoData>" & zTypeCollection.ToStringDelim(", ") & "</td></tr>")
            End If

            ' Only write the remainder if the type is creatable
            If zItemType.IsCreatable Then

                ' Write Buckets
                zHTML.Append("<tr><td Class=InfoName>Buckets</td><td Class=InfoData>" & GetSortedBucketListHTML(zItemType).ToStringDelim(", ") & "</td></tr>")

                ' Write Status options
                If zItemType.LifeCycleObjectId <> "" AndAlso zItemType.LifeCycleObjectId <> "LCY:$SINGLESTATE" Then
                    ' Statuses are listed only when the type has a lifecycle other than
                    ' LCY:$SINGLESTATE.
                    zHTML.Append("<tr><td Class=InfoName>Statuses</td><td Class=InfoData>" & GetSortedStatusListHTML(zItemType).ToStringDelim(", ") & "</td></tr>")
                End If
            End If
            '
            zHTML.Append("</table>")

            ' Write Fields table
            zHTML.Append("<table>")
            ' Write header
            zHTML.Append("<tr><td Class=SectionHeader colspan=5>Fields</td></tr>")
            zHTML.Append("<tr><td Class=ColumnHeader>Field Name</td>")
            zHTML.Append("<td Class=ColumnHeader>Section</td>")
            zHTML.Append("<td Class=ColumnHeader>Display Name</td>")
            zHTML.Append("<td Class=ColumnHeader>Format</td>")
            zHTML.Append("<td Class=ColumnHeader>Description</td>")

            ' Write Fields
            Dim zFields As New StringCollection
            For Each zField As FieldDef In zItemType.CIFields
                ' Section entries are layout rather than fields, so they are left out of the field
                ' table.
                If zField.Type <> FieldDef.FieldType.Section Then
                    zFields.Add(GetFieldHTML(zField, zItemType.CIDisplayItems, zItemType.CISections))
                End If
            Next

            ' Rows sort by the key GetFieldHTML returns, which is section/label/name.
            zFields.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseSensitive, False)
            zHTML.Append(zFields.ToStringDelim(" "))

            zHTML.Append("</table>")

            ' Write Links table
            Dim zAncestorTypesInclusive As KeyList = gzSession.Cache.CITypes.GetAncestors(zItemType.ObjectID)
            zHTML.Append("<table>")
            zHTML.Append("<tr><td colspan=2 Class=SectionHeader>Links</td></tr>")

            Dim zLinkCollection As New Strings
            ' For each valid link, the forward text is listed when part 1's item type IDs match
            ' the inclusive ancestor list. Unless the link is forward-only, the backward text is
            ' listed when part 2's IDs match. Each match adds rows for the types at the other end.
            For Each zValidLink As ValidLink In gzSession.Cache.ValidLinks
                Dim strFoundMe As String = ""
                If zValidLink.GetAllTypeIDsPart1(ge_BasicObjectType.Item).Contains(zAncestorTypesInclusive) Then
                    strFoundMe = gzSession.Cache.Links(zValidLink.LinkObjectID).ForwardText
                    zLinkCollection.Add(BuildLinkedTypesText(strFoundMe, zValidLink.Part2).ToString)
                End If
                ' Direction option
                If zValidLink.Type <> ValidLink.LinkType.Forward Then
                    If zValidLink.GetAllTypeIDsPart2(ge_BasicObjectType.Item).Contains(zAncestorTypesInclusive) Then
                        strFoundMe = gzSession.Cache.Links(zValidLink.LinkObjectID).BackwardText
                        zLinkCollection.Add(BuildLinkedTypesText(strFoundMe, zValidLink.Part1).ToString)
                    End If
                End If
            Next
            ' The rows are sorted as plain strings, which begin with the same cell markup, so the
            ' order follows the link text.
            zLinkCollection.Sort()
            zHTML.Append(zLinkCollection.ToString(" "))

            zHTML.Append("</table>")

            ' If Item, write Version sections
            If zItemType.IsVersionable Then

                ' Write Version Fields table
                zHTML.Append("<table>")
                ' Write header
                zHTML.Append("<tr><td Class=SectionHeader colspan=5>Version Fields</td></tr>")
                zHTML.Append("<tr><td Class=ColumnHeader>Field Name</td>")
                zHTML.Append("<td Class=ColumnHeader>Section</td>")
                zHTML.Append("<td Class=ColumnHeader>Display Name</td>")
                zHTML.Append("<td Class=ColumnHeader>Format</td>")
                zHTML.Append("<td Class=ColumnHeader>Description</td>")

                Dim zVFields As New StringCollection
                For Each zField As FieldDef In zItemType.CIVFields
                    ' The field FLD:A$CIVCIID is always kept, even when typed as a section; other
                    ' sections are skipped as in the item table.
                    If zField.ID = "FLD:A$CIVCIID" OrElse zField.Type <> FieldDef.FieldType.Section Then
                        zVFields.Add(GetFieldHTML(zField, zItemType.CIVDisplayItems, zItemType.CIVSections))
                    End If
                Next

                zVFields.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseSensitive, False)
                zHTML.Append(zVFields.ToStringDelim(" "))

                zHTML.Append("</table>")

                ' Write Version Links table
                zHTML.Append("<table>")
                zHTML.Append("<tr><td colspan=2 Class=SectionHeader>Links</td></tr>")

                zLinkCollection = New Strings
                For Each zValidLink As ValidLink In gzSession.Cache.ValidLinks
                    Dim strFoundMe As String = ""
                    ' Repeats the link search over version type IDs, so links attached to versions
                    ' appear under the version section.
                    If zValidLink.GetAllTypeIDsPart1(ge_BasicObjectType.Version).Contains(zAncestorTypesInclusive) Then
                        strFoundMe = gzSession.Cache.Links(zValidLink.LinkObjectID).ForwardText
                        zLinkCollection.Add(BuildLinkedTypesText(strFoundMe, zValidLink.Part2).ToString)
                    End If
                    ' Direction option
                    If zValidLink.Type <> ValidLink.LinkType.Forward Then
                        If zValidLink.GetAllTypeIDsPart2(ge_BasicObjectType.Version).Contains(zAncestorTypesInclusive) Then
                            strFoundMe = gzSession.Cache.Links(zValidLink.LinkObjectID).BackwardText
                            zLinkCollection.Add(BuildLinkedTypesText(strFoundMe, zValidLink.Part1).ToString)
                        End If
                    End If
                Next
                zLinkCollection.Sort()
                zHTML.Append(zLinkCollection.ToString(" "))

                zHTML.Append("</table>")
            End If

            ' Write HTML
            Me.DictBrowser.Html = (New HTMLReport("Query\CqlDictionary_Template.htm", zHTML.ToString, "").GenerateHtml())

            ' Add Selected Type to Stack and set focus to Browser
            mzDictStack.Push(cboType.SelectedItem)
            ' Focus moves to the page so the new content is ready to browse.
            Me.DictBrowser.Focus()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Bucket links are keyed by name and sorted case-insensitively; clicking one inserts the name
    ''' in single quotes.
    ''' </summary>
    Private Function GetSortedBucketListHTML(rzItemType As ItemType) As StringCollection
        Dim zBucketList As New StringCollection
        For Each zBucket As Bucket In gzSession.Cache.Buckets.GetAllBucketsForType(rzItemType.ObjectID)
            zBucketList.Add(DictBrowser.CreateLink(zBucket.Name, "BUCKET|" & zBucket.Name, "", "", ""), zBucket.Name)
        Next
        zBucketList.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseInsensitive, False)
        Return zBucketList
    End Function

    Private Function GetSortedStatusListHTML(rzItemType As ItemType) As StringCollection
        Dim zStatusList As New StringCollection
        ' Status links follow the same pattern, drawing on all statuses of the type's lifecycle
        ' from the cache.
        For Each zStatus As Status In gzSession.Cache.LifeCycles(rzItemType.LifeCycleObjectId).GetAllStatuses(gzSession.Cache)
            zStatusList.Add(DictBrowser.CreateLink(zStatus.Name, "STATUS|" & zStatus.Name, "", "", ""), zStatus.Name)
        Next
        zStatusList.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseInsensitive, False)
        Return zStatusList
    End Function

    ''' <summary>
    ''' Builds table rows for each valid type criterion at the far end of a link: the link text, a
    ''' link for the target type, and sorted links for its descendants in parentheses. Text with a
    ''' space after its first character is bracketed for insertion into CQL, e.g. "Depends On"
    ''' becomes "[Depends On]", while the displayed cell keeps the raw text.
    ''' </summary>
    Private Function BuildLinkedTypesText(ByVal rstrLinkText As String, rzTargetLinkPart As ValidLinkPart) As StringBuilder
        Dim zRtnSb As New StringBuilder
        Dim strLinkText As String = ""
        If rstrLinkText.IndexOf(" "c) > 0 Then
            strLinkText = "[" & rstrLinkText & "]"
        Else
            strLinkText = rstrLinkText
        End If

        For Each zValidLinkType As ValidTypeCriteria In rzTargetLinkPart.ValidLinkTypes

            ' Determine if Item or Version
            Dim blnIsVersion As Boolean = False
            ' Check if Version type is cleared
            If (CInt(zValidLinkType.CIObjType) And ValidLinkPart.ObjectType.Version) = ValidLinkPart.ObjectType.Version Then
                ' The Version bit of the criterion's object type marks the target as a version,
                ' which adds VERSION to the inserted FIND.
                blnIsVersion = True
            End If
            zRtnSb.Append("<tr><td class=LinkName>" & rstrLinkText & "</td>")
            zRtnSb.Append("<td class=LinkTypes>")
            zRtnSb.Append(BuildLinkedTypeHTML(strLinkText, zValidLinkType.CITypeID, blnIsVersion))

            ' Get Descendents - WE DON'T NEED THE PARENT ITSELF AS IT IS BUILT SEPARATELY
            Dim zDescendantTypeList As Strings = gzSession.Cache.CITypes.GetDescendentsExclusive(zValidLinkType.CITypeID)
            ' Only exclusive descendants are listed, because the target type itself already has
            ' its own link in the row.
            If zDescendantTypeList.Count > 0 Then
                zRtnSb.Append(" ( ")

                Dim zDescendantList As New StringCollection
                For Each strDescendantTypeID As String In zDescendantTypeList
                    zDescendantList.Add(BuildLinkedTypeHTML(strLinkText, strDescendantTypeID, blnIsVersion).ToString, gzSession.Cache.CITypes(strDescendantTypeID).Name)
                Next
                ' Descendants sort by type name, the key given when adding them.
                zDescendantList.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseSensitive, False)
                zRtnSb.Append(zDescendantList.ToStringDelim(", ") & " )")
            End If
            zRtnSb.Append("</td></tr>")
        Next
        Return zRtnSb
    End Function

    ''' <summary>
    ''' Makes a LINK payload of the form LINK|text(FIND type[ VERSION] WHERE|typeID. The click
    ''' handler splits it on '|': part 1 is inserted as CQL and part 2 selects the target type.
    ''' Example: text [Depends On], type Server, not a version, ID TYP:S gives LINK|[Depends
    ''' On](FIND Server WHERE|TYP:S.
    ''' </summary>
    Private Function BuildLinkedTypeHTML(rstrDelimitedLinkText As String, rstrTypeID As String, rblnVersion As Boolean) As String
        Dim sb As New StringBuilder
        sb.Append("LINK|")
        sb.Append(rstrDelimitedLinkText)
        sb.Append("(FIND ")
        Dim strTypeName As String = gzSession.Cache.CITypes(rstrTypeID).Name
        ' Type names with a space after the first character are bracketed so the inserted FIND
        ' stays valid CQL.
        If strTypeName.IndexOf(" "c) > 0 Then
            sb.Append(String.Format("[{0}]", strTypeName))
        Else
            sb.Append(strTypeName)
        End If
        If rblnVersion Then sb.Append(" VERSION")
        sb.Append(String.Format(" WHERE|{0}", rstrTypeID))

        Return DictBrowser.CreateLink($"{strTypeName}{If(rblnVersion, " version", "")}", sb.ToString, "", "", "")
    End Function

    ''' <summary>
    ''' Returns one table row plus a sort key for a field. Creator and CurrentState fields show a
    ''' plain name instead of an insert link. The first display item whose ObjectID equals the field
    ''' ID supplies the section and label, giving the key section/label/name.
    ''' </summary>
    Private Function GetFieldHTML(rzFieldDef As FieldDef, rzDisplayItems As FormDisplayItemCollection, rzSections As FormSectionCollection) As KeyValuePair
        Dim zHTML As New StringBuilder
        zHTML.Append("<tr>")
        If rzFieldDef.Format = FieldDef.FieldFormat.Creator OrElse rzFieldDef.Format = FieldDef.FieldFormat.CurrentState Then
            zHTML.Append("<td class=FieldName title='Internal id: " & rzFieldDef.ID & "'>" & rzFieldDef.Name & "</td>")
        Else
            zHTML.Append($"<td class=FieldName title='Internal id: {rzFieldDef.ID}'>{DictBrowser.CreateLink(rzFieldDef.Name, "FIELD|" & rzFieldDef.Name, "", "", "")}</td>")
        End If

        Dim blnFound As Boolean = False
        Dim strSortKey As String = ""
        For Each zDisplayItem As FormDisplayItem In rzDisplayItems
            If zDisplayItem.ObjectID = rzFieldDef.ID Then
                Dim zFormSection As String = "General"
                ' A section ID that is not found keeps the label "General".
                If rzSections.Exists(zDisplayItem.SectionID) Then
                    zFormSection = rzSections(zDisplayItem.SectionID).Name
                End If
                zHTML.Append("<td class=FieldData>" & zFormSection & "</td><td class=FieldData>" & zDisplayItem.LabelText & "</td>")
                strSortKey = zFormSection & "/" & zDisplayItem.LabelText & "/" & rzFieldDef.Name
                blnFound = True
                Exit For
            End If
        Next
        If blnFound = False Then
            zHTML.Append("<td></td><td></td>")
            ' Fields with no display item get empty section and label cells and the key //name.
            strSortKey = "//" & rzFieldDef.Name
        End If

        zHTML.Append("<td class=FieldData>" & rzFieldDef.Type.GetDescription())
        Dim strRangeText As String = GetRangeText(rzFieldDef)
        If strRangeText <> "" Then
            ' Range text goes in parentheses after the type description; a 1 to 10 number range
            ' shows as "(1-10)".
            zHTML.Append("(" & strRangeText.Trim & ")")
        End If
        zHTML.Append("</td>")
        zHTML.Append("<td class=FieldData>" & rzFieldDef.Description & "</td>")
        zHTML.Append("</tr>")

        Return New KeyValuePair(strSortKey, zHTML.ToString)

    End Function

    ''' <summary>
    ''' Builds low-high range text. Date fields skip a low bound starting with "00" and a high bound
    ''' starting with the fixed high-date literal. List fields show their selectable values as VALUE
    ''' links joined by commas, and other types print the raw bounds. Example: low "1", high "10"
    ''' gives "1-10"; a high bound alone gives "-10".
    ''' </summary>
    Private Function GetRangeText(rzFieldDef As FieldDef) As String
        ' Return the range text for the given field or Nothing if no range is specified 
        Dim strRange As String = ""
        If rzFieldDef.RangeLow <> "" Then
            Select Case rzFieldDef.Type
                Case FieldDef.FieldType.Date, FieldDef.FieldType.DateTime
                    If Not rzFieldDef.RangeLow.StartsWith("00") Then
                        strRange = rzFieldDef.RangeLow
                    End If
                Case FieldDef.FieldType.List
                    ' Add values as links
                    For Each strValue As String In rzFieldDef.GetRangeSelectionList
                        strRange = strRange & $"{DictBrowser.CreateLink(strValue, "VALUE|" & strValue, "", "", "")},"
                    Next
                    ' Removes the comma left after the last value.
                    strRange = strRange.Trim(","c)
                Case Else
                    strRange = rzFieldDef.RangeLow
            End Select
        End If
        If rzFieldDef.RangeHigh <> "" Then
            Select Case rzFieldDef.Type
                Case FieldDef.FieldType.Date, FieldDef.FieldType.DateTime
                    If Not rzFieldDef.RangeHigh.StartsWith("31/12/9999") Then
                        strRange = strRange & "-" & rzFieldDef.RangeHigh
                    End If
                Case Else
                    strRange = strRange & "-" & rzFieldDef.RangeHigh
            End Select

        End If
        Return strRange
    End Function
    ''' <summary>
    ''' Handles clicks on the dictionary page by the payload part before the first '|'. PREVTYPE
    ''' pops the current type, then pops and selects the previous one. Selecting re-renders and
    ''' pushes that type again, so the stack gains one entry per page shown.
    ''' </summary>
    Private Sub DictBrowser_RequestData(ByVal sender As System.Object, e As LinkClickedEventArgs) Handles DictBrowser.LinkClick
        Try
            Dim zLink() As String = e.Link.Split("|"c)
            Select Case zLink(0).ToUpper
                Case "PREVTYPE"

                    mzDictStack.Pop()
                    cboType.SelectedItem = CType(mzDictStack.Pop, ComboBoxListItem)
                Case "TYPEID"
                    ' TYPEID selects another type, which fires SelectionChanged and re-renders the
                    ' page.
                    cboType.Select(zLink(1))
                    Me.txtQuery.Focus()
                Case "BUCKET", "STATUS", "VALUE"
                    ' Bucket, status and list values are inserted in single quotes, e.g. 'Open'.
                    InsertCQL(String.Format("'{0}'", zLink(1)))
                Case "LINK"
                    InsertCQL(zLink(1))
                    ' LINK inserts the FIND fragment first, then shows the dictionary for the
                    ' target type.
                    cboType.Select(zLink(2))
                Case "TYPE"
                    Dim strRef As String = ""
                    strRef = GetNameRef(zLink(1))
                    ' In an empty query the type reference becomes the start of a statement, e.g.
                    ' "FIND Server WHERE".
                    If Me.txtQuery.Text.Trim = "" Then
                        strRef = String.Format("FIND {0} WHERE", strRef)
                    End If
                    InsertCQL(strRef)
                Case "FIELD"
                    InsertCQL(GetNameRef(zLink(1)))
            End Select

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the name unchanged when every character is a letter, digit or one of . : $ @ _ -;
    ''' otherwise it wraps the name in brackets. For example "Due Date" gives "[Due Date]", while
    ''' "O$CIOWNER" stays as it is.
    ''' </summary>
    Private Function GetNameRef(rstrName As String) As String
        For Each chrChar As Char In rstrName.ToCharArray
            If Not Char.IsLetterOrDigit(chrChar) AndAlso Not Char.IsDigit(chrChar) AndAlso chrChar <> "."c AndAlso chrChar <> ":"c AndAlso chrChar <> "$"c AndAlso chrChar <> "@"c AndAlso chrChar <> "_"c AndAlso chrChar <> "-"c Then
                Return "[" & rstrName & "]"
            End If
        Next
        Return rstrName
    End Function

    ''' <summary>
    ''' Inserts text at the caret, replacing any selection. A space is put before it unless it
    ''' starts the box or follows a space or "(", and one space is always added after it; the caret
    ''' then moves past the insert. Example: "FIND X WHERE" (12 chars) with the caret at 12 and
    ''' "Name" gives "FIND X WHERE Name " with the caret at 18.
    ''' </summary>
    Private Sub InsertCQL(ByVal rstrText As String)
        Dim intSelection As Integer = Me.txtQuery.SelectionStart

        If txtQuery.SelectionLength > 0 Then
            'Remove selected text
            txtQuery.Text = txtQuery.Text.Remove(txtQuery.SelectionStart, txtQuery.SelectionLength)
            ' After removing the selection, the caret goes back to where the selection began, so
            ' the insert lands there.
            txtQuery.SetSelection(intSelection, 0)
        End If

        If txtQuery.SelectionStart > 0 Then
            If txtQuery.Text.Substring(txtQuery.SelectionStart - 1, 1) <> " " AndAlso txtQuery.Text.Substring(txtQuery.SelectionStart - 1, 1) <> "(" Then
                rstrText = " " & rstrText
            End If
        End If
        rstrText = rstrText & " "
        txtQuery.Text = txtQuery.Text.Insert(Me.txtQuery.SelectionStart, rstrText)
        txtQuery.SetSelection(intSelection + rstrText.Length, 0)
        txtQuery.Focus()
    End Sub
#End Region

#Region " Context Menu Event Handlers "

    Private Sub mnuFile_New_Click(sender As Object, e As EventArgs) Handles mnuFile_New.Click
        Try
            Me.NewQueryRequested()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub mnuFile_Save_Click(sender As Object, e As EventArgs) Handles mnuFile_Save.Click
        Try
            ' Save may reroute to SaveAs. Exceptions, such as the one GetQueryFromForm raises for
            ' Find queries, are shown in the error dialog here.
            Save(False)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub mnuFile_SaveAs_Click(sender As Object, e As EventArgs) Handles mnuFile_SaveAs.Click
        Try
            Me.SaveAs(False)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub mnuSymbolics_Click(sender As Object, e As System.EventArgs) Handles mnuFile_Symbolics.Click
        Try

            ' The dialog edits the working symbolics, and its callback replaces the collection
            ' only on OK.
            Form_QuerySymbolics.DisplayModal(Me.BrowserWindow, Me.mzSymbolics, New Form_QuerySymbolics.Form_QuerySymbolics_Closed(AddressOf Form_QuerySymbolics_Closed))
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' The new collection is seen by IsUnsavedChanges and goes out with the next save.
    ''' </summary>
    Private Sub Form_QuerySymbolics_Closed(rResult As DialogResult, rzSymbolics As QuerySymbolicCollection)
        If rResult <> DialogResult.OK Then Exit Sub

        Me.mzSymbolics = rzSymbolics
    End Sub

    Private Sub mnuFile_Properties_Click(sender As Object, e As EventArgs) Handles mnuFile_Properties.Click
        Try
            ' Passes the read-only flag along with the working options; the callback below
            ' receives the result.
            Form_Publishing.DisplayPublishingDetails(Me.BrowserWindow, Me.mzPublishingOptions, Me.ReadOnly, New Form_Publishing.Form_Publishing_Closed_Options(AddressOf Properties_Form_Publishing_Closed_Options))

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Only the working options and the title change; the baseline keeps its old options, so
    ''' IsUnsavedChanges reports them as changed until saved.
    ''' </summary>
    Private Sub Properties_Form_Publishing_Closed_Options(ByVal rResult As DialogResult, ByVal rPublishingOptions As PublishingOptions)
        If rResult <> DialogResult.OK Then Return ' User cancelled nothing to do

        ' Success so update publishing options
        mzPublishingOptions = rPublishingOptions
        Me.Title = mzPublishingOptions.Name
        Me.TabTooltip = Me.Title
    End Sub
#End Region

#Region " View Menu Events "
    ''' <summary>
    ''' The assistant exists only in reporting-SQL tabs, which are the only tabs where this item is
    ''' visible.
    ''' </summary>
    Private Sub mnuView_ShowReportingDbAssistant_Click(sender As Object, e As EventArgs) Handles mnuView_ShowReportingDbAssistant.Click
        Try
            Me.Assistant.IsCollapsed = False
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub mnuView_ShowDictionary_Click(sender As Object, e As EventArgs) Handles mnuView_ShowDictionary.Click
        Try
            ' The dictionary exists only in CQL tabs, which are the only tabs where this item is
            ' visible.
            Me.Dictionary.IsCollapsed = False
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub


    ''' <summary>
    ''' Shows the text from the last successful symbolic resolution.
    ''' </summary>
    Private Sub mnuView_ShowResolvedQueryString_Click(sender As Object, e As EventArgs) Handles mnuView_ShowResolvedQueryString.Click
        Try
            BrowserWindow.MsgBox("Query with symbolics resolved", mResolvedQuery)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
#End Region

#Region " Run Menu Events "
    ''' <summary>
    ''' Reset symbolics is offered only when the query defines symbolics and earlier values exist in
    ''' the bag.
    ''' </summary>
    Private Sub mnuRun_DropDownOpening(sender As Object, e As EventArgs) Handles RunButton.Before_Dropdown
        Try
            mnuRun_ResetSymbolics.Enabled = (mzSymbolics.Count > 0 AndAlso mzSymbolicBag IsNot Nothing AndAlso mzSymbolicBag.Count > 0)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' A normal run reuses stored symbolic values; blank text does nothing.
    ''' </summary>
    Private Sub mnuRun_Click(sender As Object, e As EventArgs) Handles RunButton.Clicked
        Try
            If Me.txtQuery.Text.Trim = "" Then Return
            Me.RunQuery(True)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Passes False so each symbolic is asked for again, replacing the stored values.
    ''' </summary>
    Private Sub mnuRun_ResetSymbolics_Click(sender As Object, e As EventArgs) Handles mnuRun_ResetSymbolics.Click
        Try
            If Me.txtQuery.Text.Trim = "" Then Return
            Me.RunQuery(False)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
#End Region

#Region " Help Menu Events "

    ''' <summary>
    ''' Opens the CQL guide in a new browser tab.
    ''' </summary>
    Private Sub mnuHelp_CQLSyntax_Click(sender As Object, e As EventArgs) Handles CqlSyntaxButton.Clicked
        Try
            BrowserWindow.OpenNewWindow("https://www.zalvaren.com/manuals/Weltavel/4.3/UserGuide/index.html?cql_syntax.htm", "_blank")
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the criteria pane, and the dictionary and assistant items, in step with the check
    ''' item.
    ''' </summary>
    Private Sub mnuView_ShowCriteria_CheckChanged(sender As Object, e As EventArgs) Handles mnuView_ShowCriteria.CheckChanged
        Try
            If Me.mnuView_ShowCriteria.Checked Then
                Me.ShowCriteria()
            Else
                Me.HideCriteria()
            End If
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

#End Region

End Class
