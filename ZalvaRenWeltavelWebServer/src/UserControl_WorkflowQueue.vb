' Shows the workflow items queued to the current user, or to one chosen workflow group, and keeps
' that list current. Initialize fills the group combo from the session's workflow groups and sets
' up the controls for the chosen mode. It then calls PopulateQueue, which ANDs an assignee
' condition with a condition on the workflow statuses and passes the results to the tabbed results
' control. In Group mode, combo and checkbox changes rerun the query, but a flag suppresses them
' while Initialize runs. UpdateHandler applies the same assignee and status rules in memory to one
' changed object, and selections in the results list are passed on through CIObjectsSelected.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp

Public Class UserControl_WorkflowQueue
    Inherits WebPanel
    Implements IUpdateHandler

    Public Event CIObjectsSelected(rzCIObjects As LiveObjects)
    Public Event CloseRequested()

    Public Enum Mode
        User = 0
        Group = 1
    End Enum

    ''' <summary>
    ''' Set only by Initialize, and decides the query shape in both PopulateQueue and UpdateHandler.
    ''' </summary>
    Private meMode As Mode
    ''' <summary>
    ''' Key of the group last queried from a combo change, so that picking the same group again does
    ''' not requery; Initialize does not set it.
    ''' </summary>
    Private mstrLastGroupSelected As String
    ''' <summary>
    ''' Stays False throughout Initialize, so setting the combo selection and checkbox there does
    ''' not save settings or trigger extra queries.
    ''' </summary>
    Private mblnEventsEnabled As Boolean

    Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)
        InitializeComponent()
    End Sub

    Friend WithEvents Toolbar As WebToolbar
    Friend WithEvents QueueHeaderLabel As WebHtmlArea
    Friend WithEvents cmdRefresh As WebButton
    Friend WithEvents chkAllMembers As WebCheckBox
    Friend WithEvents cboGroups As WebComboBox
    Friend WithEvents QueueResults As UserControl_CisTabbedByType

    Private Sub InitializeComponent()

        'The following method is used to initialize the components.
        'Warning: Don't change the method code with the VB.Net editor.
        'This line is used by the VB.Net editor to detect errors.
        '

        Me.Align = LayoutAlign.stretch

        '
        'Toolbar
        '
        Me.Toolbar = New WebToolbar(Me.BrowserWindow, LayoutType.hbox)
        Me.Controls.Add(Me.Toolbar)

        Me.QueueHeaderLabel = New WebHtmlArea(Me.BrowserWindow, False)
        Me.QueueHeaderLabel.UserClass = "weltavel-header-label"
        Me.Toolbar.Controls.Add(Me.QueueHeaderLabel)

        '
        'cmdRefresh
        '
        Me.cmdRefresh = New WebButton(Me.BrowserWindow, Nothing)
        Me.cmdRefresh.Margins = New Margin(5, 3, 0, 3)
        Me.cmdRefresh.ToolTipText = "Refresh"
        Me.cmdRefresh.IconCls = "x-fa fa-refresh"
        Me.cmdRefresh.UI = "icon-button"
        Me.cmdRefresh.Dock = DockArea.Right
        Me.Toolbar.Controls.Add(Me.cmdRefresh)

        '
        'chkAllMembers
        '
        Me.chkAllMembers = New WebCheckBox(Me.BrowserWindow)
        Me.chkAllMembers.Text = "Include items individually assigned"
        Me.chkAllMembers.Margins = New Margin(10, 3, 0, 3)
        Me.chkAllMembers.Dock = DockArea.Right
        Me.Toolbar.Controls.Add(Me.chkAllMembers)

        '
        'cboGroups
        '
        Me.cboGroups = New WebComboBox(Me.BrowserWindow, True)
        Me.cboGroups.Margins = New Margin(5, 3, 0, 3)
        Me.cboGroups.Dock = DockArea.Right
        Me.Toolbar.Controls.Add(Me.cboGroups)

        '
        'QueueResults
        '
        Me.QueueResults = New UserControl_CisTabbedByType(Me.BrowserWindow)
        Me.QueueResults.Flex = 1
        Me.QueueResults.CIsAndVersionsList.Border = True
        Me.QueueResults.CIsAndVersionsList.UserClass = "weltavel-queue-itemslist"
        Me.Controls.Add(Me.QueueResults)

    End Sub

    ''' <summary>
    ''' Precondition: the child controls built by the constructor exist. The change handlers are
    ''' attached only in Group mode, so in User mode the hidden combo serves only as the list of the
    ''' user's groups.
    ''' </summary>
    Public Sub Initialize(reMode As Mode)

        mblnEventsEnabled = False

        meMode = reMode

        For Each zoGrp As Group In Globals.gzSession.GetWorkflowGroupsIBelongTo()
            cboGroups.AddItem(zoGrp.ObjectID, zoGrp.ToString(), Nothing)
        Next

        Select Case meMode

            Case Mode.User
                QueueHeaderLabel.Html = "My Queue"
                cboGroups.Visible = False
                chkAllMembers.Visible = False

            Case Mode.Group
                QueueHeaderLabel.Html = "Group Queue"
                ' Selects the home group when the user belongs to it, and otherwise the first
                ' group in the combo.
                If cboGroups.Exists(Globals.HomeGroupId) Then
                    cboGroups.SelectedItem = cboGroups.GetItem(Globals.HomeGroupId)
                Else
                    cboGroups.Select(0)
                End If

                ' Restores the saved choice; with events disabled, this does not write the setting
                ' back.
                chkAllMembers.Checked = Settings_GetBoolean("Workflow_IncludeMembers", False)

                AddHandler cboGroups.SelectionChanged, AddressOf cboGroups_SelectionChanged
                AddHandler chkAllMembers.CheckChanged, AddressOf chkAllMembers_CheckChanged
        End Select

        PopulateQueue()

        mblnEventsEnabled = True

    End Sub

    Private Sub PopulateQueue()

        ' With no workflow groups it returns before QueueResults is initialised, so the list keeps
        ' whatever it showed before.
        If Globals.gzSession.GetWorkflowGroupsIBelongTo().Count() = 0 Then Exit Sub

        Dim zoWhereAssignee As QueryCondition
        ' Assignee values take the form "group/user". For example, groups G1 and G2 with user U5
        ' give two equality values, G1/U5 and G2/U5, which match items assigned to this user
        ' within any of their groups.
        If meMode = Mode.User Then
            zoWhereAssignee = New QueryCondition("FLD:O$CIASSIGNEE", QueryCondition.QueryOperator.eqEqualTo)
            For Each zcboItem As ComboBoxListItem In cboGroups.Items
                zoWhereAssignee.AddValue(String.Format("{0}/{1}", zcboItem.Key, Globals.gzSession.User.ObjectID))
            Next
        Else
            ' With the checkbox ticked, "key/%" matches items assigned to the group itself and to
            ' any member within it; otherwise the exact value "key/" matches only items assigned
            ' to the group with no member.
            If chkAllMembers.Checked Then
                zoWhereAssignee = New QueryCondition("FLD:O$CIASSIGNEE", QueryCondition.QueryOperator.Like)
                zoWhereAssignee.AddValue(cboGroups.SelectedItem.Key & "/%")
            Else
                zoWhereAssignee = New QueryCondition("FLD:O$CIASSIGNEE", QueryCondition.QueryOperator.eqEqualTo)
                zoWhereAssignee.AddValue(cboGroups.SelectedItem.Key & "/")
            End If
        End If

        ' Collects every cached status flagged as workflow, so that only items in a workflow
        ' status are returned.
        Dim zoWhereWFStatus As New QueryCondition("FLD:O$CISTATUS", QueryCondition.QueryOperator.eqEqualTo)
        For Each zoStatus As Status In Globals.gzSession.Cache.Statuses()
            If zoStatus.IsWorkFlow = True Then
                zoWhereWFStatus.AddValue(zoStatus.ObjectID())
            End If
        Next

        Dim zoResultsList As LiveObjects = Nothing

        ' When no status is a workflow status, no query runs and an empty list is shown.
        If zoWhereWFStatus.ValueCount() > 0 Then
            Dim zoAndSet As New QueryAND(zoWhereAssignee, zoWhereWFStatus)

            Dim zoQuery As CIQuery = New CIQuery(CIObject.CIObjectType.NonVersionable, ge_CIDetail.IdentityOnly, ge_CIDetail.IdentityOnly, ge_CIDetail.allAttributes, zoAndSet, False, False, Nothing, False)

            Dim zoError As ErrorInfo = New ErrorInfo
            Dim zintStatus As Integer = Globals.gzSession.Query(zoQuery, zoResultsList, zoError)

            ' The error is shown modally; the result list may then stay Nothing and is replaced
            ' with an empty list below.
            If zoError.RC > 0 Then
                Form_ErrorDisplay.DisplayModal(BrowserWindow, zoError)
            End If
        End If

        If zoResultsList Is Nothing Then
            zoResultsList = New LiveObjects()
        End If

        ' The results control is always reinitialised, even with an empty list, so earlier results
        ' are replaced rather than merged.
        QueueResults.Initialise("TYP:$ROOT", CIObject.CIObjectType.NonVersionable, zoResultsList, False)
    End Sub

    ''' <summary>
    ''' The last-group key is stored only after PopulateQueue succeeds, so if the query throws,
    ''' selecting the same group again retries it.
    ''' </summary>
    Private Sub cboGroups_SelectionChanged(sender As Object, e As EventArgs)

        Try

            If mblnEventsEnabled = False Then Exit Sub
            If cboGroups.SelectedItem Is Nothing Then Exit Sub

            If cboGroups.SelectedItem.Key = mstrLastGroupSelected Then Exit Sub

            PopulateQueue()

            mstrLastGroupSelected = cboGroups.SelectedItem.Key

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Instead of requerying, it repeats the PopulateQueue criteria for the single object: a
    ''' non-empty workflow status plus an assignee that matches the current mode.
    ''' </summary>
    Public Sub UpdateHandler(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        '
        'Called by the Global Session Updater when an object has been Created, Updated or Deleted
        '

        If QueueResults.LiveObjects Is Nothing Then Exit Sub

        ' Ignores every ID not starting with "CI".
        If Not rstrObjID.StartsWith("CI") Then Exit Sub

        Dim zblnInListAlready As Boolean = QueueResults.LiveObjects.Exists(rstrObjID)
        Dim zblnSatisfiesQueryCriteria As Boolean = False

        ' For a delete the criteria check is skipped and stays False, so an object already in the
        ' list is removed.
        If reAction <> ObjectAction.Delete Then

            Dim zoAffectedCI As CIObject = CType(rzAffectedObject, CIObject)
            Dim zstrStatus As String

            If zoAffectedCI.Fields.Exists("FLD:O$CISTATUS") Then

                zstrStatus = zoAffectedCI.Fields("FLD:O$CISTATUS").Value

                If zstrStatus <> "" Then

                    If Globals.gzSession.Cache.Statuses(zstrStatus).IsWorkFlow = True Then

                        If zoAffectedCI.Fields.Exists("FLD:O$CIASSIGNEE") Then

                            Dim zstrAssignee As String = zoAffectedCI.Fields("FLD:O$CIASSIGNEE").Value

                            If zstrAssignee <> "" Then

                                Select Case meMode
                                    Case Mode.User
                                        For Each zcboItem As ComboBoxListItem In cboGroups.Items
                                            If zstrAssignee = String.Format("{0}/{1}", zcboItem.Key, Globals.gzSession.User.ObjectID) Then
                                                zblnSatisfiesQueryCriteria = True
                                                Exit For
                                            End If
                                        Next

                                    Case Mode.Group
                                        ' An empty group key returns without changing the list.
                                        If cboGroups.SelectedItem.Key = "" Then Exit Sub                           'Just in Case!
                                        ' Group mode: "G1/" always matches, while "G1/U5" matches
                                        ' only when the checkbox is ticked, in line with the Like
                                        ' "G1/%" used in the query.
                                        If zstrAssignee = String.Format("{0}/", cboGroups.SelectedItem.Key) Then
                                            zblnSatisfiesQueryCriteria = True
                                        ElseIf chkAllMembers.Checked Then
                                            If zstrAssignee.StartsWith(cboGroups.SelectedItem.Key & "/") Then
                                                zblnSatisfiesQueryCriteria = True
                                            End If
                                        End If
                                End Select

                            End If

                        End If

                    End If

                End If

            End If

        End If

        '
        'Now need to sort out what, if anything, needs to be done to the list
        '
        If zblnInListAlready = True Then

            ' In the list and still matching gives an update; in the list but no longer matching
            ' gives a removal; not in the list but matching gives an addition; in any other case
            ' nothing changes.
            If zblnSatisfiesQueryCriteria = True Then
                QueueResults.ScreenedUpdateHandler(ObjectAction.Update, rstrObjID, CType(rzAffectedObject, CIObject))
            Else
                QueueResults.ScreenedUpdateHandler(ObjectAction.Delete, rstrObjID, CType(rzAffectedObject, CIObject))
            End If

        Else

            If zblnSatisfiesQueryCriteria = True Then
                QueueResults.ScreenedUpdateHandler(ObjectAction.Create, rstrObjID, CType(rzAffectedObject, CIObject))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Saves the choice and then requeries, but does nothing while Initialize is running.
    ''' </summary>
    Private Sub chkAllMembers_CheckChanged(sender As Object, e As EventArgs)

        Try

            If mblnEventsEnabled = False Then Exit Sub

            Settings_SetBoolean("Workflow_IncludeMembers", chkAllMembers.Checked)
            PopulateQueue()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Clears any filter on the results control before requerying, so the refreshed list is shown
    ''' in full; unlike the other handlers, it does not check the events flag.
    ''' </summary>
    Private Sub Refresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Clicked

        Try
            QueueResults.ClearFilter()
            PopulateQueue()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Passes the selection on to the container; any exception raised by the container's handlers
    ''' is shown modally instead of propagating.
    ''' </summary>
    Private Sub QueueResults_CIObjectsSelected(rzCIObjects As LiveObjects) Handles QueueResults.CIObjectsSelected

        Try
            RaiseEvent CIObjectsSelected(rzCIObjects)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

End Class
