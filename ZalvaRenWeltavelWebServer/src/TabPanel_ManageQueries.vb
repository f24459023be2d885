' Shows the session's saved queries in a grid inside a desktop tab, with a toolbar holding a
' header, an administrator-only checkbox and a Close button. The constructor only builds controls,
' so GetInitialisedControl must then call Initialize to set the checkbox visibility and fill the
' grid. The same load path runs again when the checkbox changes or the list raises
' RebuildRequired. Update notifications reach the grid only for user-query IDs.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class TabPanel_ManageQueries : Inherits DesktopTabPanel : Implements IUpdateHandler

    Friend WithEvents Toolbar As WebToolbar
    Friend WithEvents HeaderLabel As WebHtmlArea
    Friend WithEvents cmdClose As WebButton
    Friend WithEvents chkShowAllQueries As WebCheckBox
    Friend WithEvents QueriesList As QueryListView

#Region " Designer "

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox, "/queries")
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        Title = "Manage Queries"
        IconCls = "weltavel-icon-queryManageGrey"

        Toolbar = New WebToolbar(BrowserWindow, LayoutType.hbox)
        Toolbar.Dock = DockArea.Top
        Toolbar.UI = "toolbar-tabpanels"

        HeaderLabel = New WebHtmlArea(BrowserWindow)
        HeaderLabel.UserClass = "weltavel-header-label"
        HeaderLabel.Html = Title
        Toolbar.Controls.Add(HeaderLabel)

        Me.chkShowAllQueries = New WebCheckBox(BrowserWindow)
        Me.chkShowAllQueries.Label = "Show all private and public queries"
        Me.chkShowAllQueries.Margins = New Margin(5)
        Me.chkShowAllQueries.Dock = DockArea.Right
        Toolbar.Controls.Add(Me.chkShowAllQueries)

        cmdClose = New WebButton(BrowserWindow, Nothing)
        cmdClose.Text = "Close"
        cmdClose.UI = "toolbar-tabpanels-button"
        cmdClose.Dock = DockArea.Right
        Toolbar.Controls.Add(cmdClose)

        Me.Controls.Add(Toolbar)

        QueriesList = New QueryListView(BrowserWindow)
        Me.QueriesList.RowContextMenu = New UserQueryContextMenu(BrowserWindow)
        Me.QueriesList.Grid.MultiSelect = True

        Me.QueriesList.Width = Width.Percentage(100)
        Me.QueriesList.Flex = 1
        QueriesList.Grid.Flex = 1

        Me.Controls.Add(Me.QueriesList)

    End Sub

#End Region

    ''' <summary>
    ''' Use this factory rather than New, because the constructor leaves the list empty and the
    ''' checkbox visibility unset.
    ''' </summary>
    Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As WebBrowserWindow) As TabPanel_ManageQueries
        GetInitialisedControl = New TabPanel_ManageQueries(rBrowserWindow)
        GetInitialisedControl.Initialize()
    End Function

    Private Sub Initialize()
        ' Non-administrators never see the checkbox, so they cannot switch the owner filter from
        ' the page.
        chkShowAllQueries.Visible = gzSession.User.IsAdministrator
        LoadQueryList()
    End Sub

    Private Sub LoadQueryList()
        Dim zQueries As PublishableItemCollection = GetManageableQueries()
        QueriesList.Load(zQueries)
    End Sub

    ''' <summary>
    ''' Runs whenever the list asks to be rebuilt; a failed load shows an error dialog instead of
    ''' propagating.
    ''' </summary>
    Private Sub cmdRefresh_Click() Handles QueriesList.RebuildRequired
        Try
            LoadQueryList()
        Catch e As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(e))
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Clicked

        Try
            Me.Close()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Public Sub UpdateHandler(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler

        If rstrObjID.IsWeltavelObjectType(WeltavelObjectType.UserQuery) Then
            'If the query list contains this element, it will be updated. Otherwise nothing will happen.
            QueriesList.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
        End If

    End Sub

    ''' <summary>
    ''' Gets a collection of the queries saved by the current user that can be managed.
    ''' </summary>
    Public Function GetManageableQueries() As PublishableItemCollection

        Dim zPersonalGroup As KeyList = Nothing
        ' When checked, an empty owner list is passed. Otherwise every group the user can publish
        ' to is passed, plus the user's own ID.
        If Me.chkShowAllQueries.Checked Then
            zPersonalGroup = New KeyList()
        Else
            zPersonalGroup = gzSession.GetGroupsICanPublishTo().KeyList
            zPersonalGroup.Add(gzSession.User.ObjectID)
        End If

        Dim zPublishableQueries As PublishableItemCollection = Nothing
        Dim zError As New ErrorInfo()

        Dim iReturn As Integer = gzSession.GetPublishableItemsByOwner(PublishableItemTypeFlags.UserQuery, zPersonalGroup, zPublishableQueries, zError)

        ' Any return above zero shows the error, but only codes above 4 discard the result. A
        ' return of 3 shows the dialog and still returns the fetched queries, while 5 returns an
        ' empty collection.
        If iReturn > 0 Then
            Form_ErrorDisplay.DisplayModal(BrowserWindow, zError)
        End If

        If iReturn > 4 Then
            Return New PublishableItemCollection()
        Else
            Return zPublishableQueries
        End If

    End Function

    Private Sub chkShowAllQueries_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowAllQueries.CheckChanged
        Try
            LoadQueryList()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
End Class
