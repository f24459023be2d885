' A desktop tab where the user picks a bucket and item type from a collapsible tree on the left,
' and the items found are shown on the right. Main keeps the tree at index 0 and treats index 1 as
' the single content slot. That slot holds a simple query control, a CIs-and-versions list, or the
' message panel when nothing is selected. A tree selection runs Initialize, which replaces the
' content control only when the needed kind is missing and then reinitialises it. Update messages
' go to the tree first and then, unless the selection became invalid, to the content control.
Option Explicit On

Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Utilities

Public Class TabPanel_CiExplorer
    Inherits DesktopTabPanel
    Implements IUpdateHandler

    Friend WithEvents Header As WebContainer
    Friend WithEvents Main As WebContainer
    Friend WithEvents BucketTypeTree As UserControl_BucketTypeTree
    Friend WithEvents BucketTypeContextMenu As CiExplorerBucketTypeTreeviewContextMenu
    Friend WithEvents CisAndVersions As UserControl_CIsAndVersions
    Friend WithEvents SimpleQueryControl As UserControl_QueryWithinType
    Friend WithEvents MessagePanel As WebToolbar

    ''' <summary>
    ''' The content control now in the slot, or Nothing while the message panel shows; UpdateHandler
    ''' uses it to decide whether to forward messages and casts it to IUpdateHandler.
    ''' </summary>
    Private mzCIControl As WebControl

    ''' <summary>
    ''' ObjectIDs of the current bucket and type, set to empty strings when nothing is selected,
    ''' matched against the IDs in update messages.
    ''' </summary>
    Private mstrLastSelectedBucket As String
    Private mstrLastSelectedType As String

    Public Event CIObjectsSelected(rzCIObjects As LiveObjects)

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        ' Children are stacked vertically, so Header sits above Main.
        MyBase.New(rBrowserWindow, LayoutType.vbox, "/itemexplorer")

        'This call is required by the Web Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Initialize()

    End Sub

#Region " Web Form Designer Generated Code "

    Private Sub InitializeComponent()
        Me.Header = New WebContainer(BrowserWindow, LayoutType.hbox)
        Me.Header.Height = Wasp.Height.Absolute(10)
        Me.Header.BackColour = Theme.GetThemeColor(Theme.ThemeElement.TabHeader)
        Me.Controls.Add(Header)

        Me.Main = New WebContainer(BrowserWindow, LayoutType.hbox)
        Me.Main.Flex = 1
        Me.Controls.Add(Main)

        Me.BucketTypeTree = New UserControl_BucketTypeTree(BrowserWindow)
        Me.BucketTypeTree.Title = "Item Types"
        Me.BucketTypeTree.Dock = DockArea.Left
        Me.BucketTypeTree.IsCollapsible = CollapsibleDirection.Left
        Me.BucketTypeTree.Height = Wasp.Height.Percentage(100)
        Me.BucketTypeTree.Width = Wasp.Width.Absolute(250)
        Me.BucketTypeTree.MinWidth = Wasp.Width.Absolute(100)
        Me.BucketTypeTree.ResizableEdges = PanelEdge.East
        Me.BucketTypeTree.MaxWidth = Width.Percentage(50)

        Me.BucketTypeContextMenu = New CiExplorerBucketTypeTreeviewContextMenu(BrowserWindow, Me)
        Me.BucketTypeTree.ContextMenu = Me.BucketTypeContextMenu
        Me.Main.Controls.Add(Me.BucketTypeTree)

        Me.MessagePanel = New WebToolbar(BrowserWindow, LayoutType.Fit)
        Me.MessagePanel.Width = Wasp.Width.Percentage(100)
        Me.MessagePanel.Height = Wasp.Height.Percentage(100)
        Me.MessagePanel.UI = "toolbar-info"
        Me.MessagePanel.Title = "Select a Bucket and Item Type from the list on the left<br>If there are no entries in the list then check the filter"

    End Sub

#End Region

    Public Sub Initialize()

        ' At construction Main holds only the tree, so nothing is removed and the message panel is
        ' simply added.
        ShowNothingSelected()

    End Sub

    Public Sub Initialize(rBucketId As String, rItemTypeId As String, rShowSimpleQuery As Boolean)

        ' Resolves both IDs through the session cache before the object-based overload runs.
        Initialize(gzSession.Cache.Buckets.Item(rBucketId),
                   gzSession.Cache.CITypes.Item(rItemTypeId),
                   rShowSimpleQuery)

    End Sub

    Public Sub Initialize(rzSelectedBucket As Bucket,
                          rzSelectedCIType As ItemType,
                          rShowSimpleQuery As Boolean)

        ' The IDs are stored before any control is built so later update messages can be matched
        ' to this selection.
        mstrLastSelectedBucket = rzSelectedBucket.ObjectID
        mstrLastSelectedType = rzSelectedCIType.ObjectID

        If rShowSimpleQuery Then
            'We want to show the basic query window
            If (SimpleQueryControl Is Nothing) Then
                'Remote any existing ui item other than the enduser panel
                Me.RemoveExistingControl()

                'Do not display - this will cause an event that will set the currnt control to Nothing
                'Add the needed control
                SimpleQueryControl = New UserControl_QueryWithinType(BrowserWindow)
                SimpleQueryControl.Width = Width.Percentage(100)
                SimpleQueryControl.Height = Wasp.Height.Percentage(100)
                Main.Controls.Add(SimpleQueryControl)
                mzCIControl = SimpleQueryControl
            End If
            'This does the display
            SimpleQueryControl.Initialise(UserControl_CIsAndVersions.DisplayMode.CIsAndVersions,
                                           rzSelectedBucket.ObjectID, rzSelectedCIType.ObjectID, 0,
                                           True, Nothing, Nothing, Globals.IsHideItemsInFinalState)
        Else
            'We want to show the ci's and versions
            If (CisAndVersions Is Nothing) Then
                'Remote any existing ui item other than the enduser panel
                Me.RemoveExistingControl()

                'Do not display - this will cause an event that will set the currnt control to Nothing
                'Add the needed control
                CisAndVersions = New UserControl_CIsAndVersions(BrowserWindow)
                CisAndVersions.Width = Width.Percentage(100)
                CisAndVersions.Height = Wasp.Height.Percentage(100)
                Me.Main.Controls.Add(CisAndVersions)
                mzCIControl = CisAndVersions
            End If

            CisAndVersions.Initialise(UserControl_CIsAndVersions.DisplayMode.CIsAndVersions,
                                       UserControl_CIsAndVersions.ActionMode.Display, rzSelectedCIType.ObjectID,
                                       rzSelectedBucket.ObjectID, Globals.IsHideItemsInFinalState)
        End If
    End Sub

    Private Sub CITypeSelected(rzSelectedBucket As Bucket,
                               rzSelectedCIType As ItemType) Handles BucketTypeTree.CITypeSelected

        Try
            ' Types that do not allow listing get the simple query control; types that allow it
            ' get the full list.
            Initialize(rzSelectedBucket, rzSelectedCIType, Not rzSelectedCIType.IsListAllowed)
        Catch ex As Exception
            ' Failures are shown to the user in a modal error rather than propagated into the
            ' tree's event.
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub RemoveExistingControl()

        ' A count other than one means something sits in the slot after the tree; for example,
        ' tree plus list gives a count of 2, and index 1 is removed.
        If Me.Main.Controls.Count() <> 1 Then

            Dim zControl = Main.Controls(1)
            Me.Main.Controls.Remove(zControl)

            ' The message panel matches neither branch, so it is removed but not disposed and can
            ' be added again later.
            If zControl Is SimpleQueryControl Then
                zControl.Dispose()
                SimpleQueryControl = Nothing
            ElseIf zControl Is CisAndVersions Then
                zControl.Dispose()
                CisAndVersions = Nothing
            End If
        End If

    End Sub


#Region " Update Handling "
    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        'Handle update messages
        BucketTypeTree.UpdateHandler(reAction, rstrObjID, rzAffectedObject)

        'Otherwise find out whether the change could affect us
        If mzCIControl Is Nothing Then Exit Sub

        ' Deleting the selected type or bucket clears the selection and shows the message panel
        ' instead of forwarding.
        If reAction = ObjectAction.Delete _
            AndAlso (rstrObjID = mstrLastSelectedType OrElse rstrObjID = mstrLastSelectedBucket) Then
            'We have deleted the last selected type or bucket so set back to initial state
            ShowNothingSelected()
            Exit Sub
        End If

        ' An update to the selected bucket is cast to Bucket; if its ValidItemTypes no longer
        ' contains the selected type, the view resets.
        If reAction = ObjectAction.Update _
            AndAlso rstrObjID = mstrLastSelectedBucket AndAlso _
            Not DirectCast(rzAffectedObject, Bucket).ValidItemTypes.Contains(mstrLastSelectedType) Then
            'Can no longer access the selected type
            ShowNothingSelected()
            Exit Sub
        End If

        'Load with the latest content
        DirectCast(mzCIControl, IUpdateHandler).UpdateHandler(reAction, rstrObjID, rzAffectedObject)

    End Sub
#End Region

    Private Sub ShowNothingSelected()

        'Nothing available through filter, so just display a notice.
        Me.RemoveExistingControl()
        ' Cleared after removal so UpdateHandler and ReLayout stop addressing the old control.
        mzCIControl = Nothing
        Main.Controls.Add(MessagePanel)
        mstrLastSelectedBucket = ""
        mstrLastSelectedType = ""
    End Sub

    Public Sub ReLayout()

        ' Only the list control has panes to resize; the query control and message panel are left
        ' alone.
        If TypeOf mzCIControl Is UserControl_CIsAndVersions Then
            DirectCast(mzCIControl, UserControl_CIsAndVersions).ResizePanes()
        End If

    End Sub
    Private Sub QueryControl_AdvancedQueryClicked(rstrTypeObjID As String,
                                                   rstrBucketObjID As String,
                                                   rzExistingQuery As QueryCondition) Handles SimpleQueryControl.AdvancedQueryClicked
        Try


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub CisAndVersions_CIObjectsSelected(sender As Object, rzCIObjects As LiveObjects) Handles CisAndVersions.CIObjectsSelected, SimpleQueryControl.CIObjectsSelected
        'Center Ci clicked on
        Try
            ' Only a single selected object is previewed; with a count of one, the object at index
            ' 1 is taken.
            If rzCIObjects.Count = 1 Then
                'If it is just one then display its info in the preview panel
                GetDesktop(BrowserWindow).PreviewItem(rzCIObjects.GetLiveObject(1).ObjectID)
            End If
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub
    Private Sub CisAndVersions_CIStemSelected(sender As Object, rItemStem As CIStem) Handles CisAndVersions.CIStemSelected
        'Center Ci clicked on
        Try
            ' A selected stem is previewed by its own ObjectID.
            GetDesktop(BrowserWindow).PreviewItem(rItemStem.ObjectID)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

End Class
