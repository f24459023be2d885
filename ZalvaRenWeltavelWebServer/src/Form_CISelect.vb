' Modal dialog that lets the user pick one or more items, either from a full list
' (UserControl_CIsAndVersions) or from a search within a type (UserControl_QueryWithinType), and
' hands the chosen live objects back through a callback. DisplayModal creates the form, stores the
' callback, runs Initialise to choose which child control sits in the central panel, and then
' shows the form with FormClosed as its close handler. While it is open, selection events from
' either child store the current selection in mzSelectedCIs and enable or disable the Select
' button. OK, double-click and Cancel set DialogResult and close, and FormClosed then passes the
' result, and the selection on OK, to the callback.
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class Form_CISelect
    Inherits WebForm
    Implements IUpdateHandler

    Public Enum eSelectType
        [Single]
        Multi
    End Enum

    Public Enum eListType
        ListAllItems
        SimpleQuery
        ListAllItems_TargetCIsSupplied
    End Enum

    Public Enum DisplayMode
        CI
        Version
        CIAndVersion
    End Enum

    ''' <summary>
    ''' rSelectedItems is Nothing unless the result is OK, and also on the Abort path in
    ''' DisplayModal.
    ''' </summary>
    Public Delegate Sub Form_CiSelect_Closed(ByVal rResult As DialogResult, rSelectedItems As LiveObjects)

    Private meMode As DisplayMode

    Private meListType As eListType
    Private mzCICriteria As QueryBlock
    Private mzVersionCriteria As QueryBlock
    Private mstrItemTypeID As String
    Private mzTargetCIs_CIObjects As LiveObjects
    Private mstrCIStemID_ParentOfAllVersions As String

    ''' <summary>
    ''' Latest selection reported by either child control. It is cleared to Nothing when a child
    ''' reports no selection, and FormClosed reads it on OK.
    ''' </summary>
    Private mzSelectedCIs As LiveObjects

    Private mblnHideFinalState As Boolean

    ''' <summary>
    ''' Makes the Activated handler do its work once per form instance.
    ''' </summary>
    Private mblnActivated As Boolean = False

    ''' <summary>
    ''' Set by DisplayModal before Initialise runs. FormClosed invokes it, or DisplayModal invokes
    ''' it with Abort when initialisation returns a level above Moderate.
    ''' </summary>
    Private mModalCallback As Form_CiSelect_Closed


    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)

        InitializeComponent()

    End Sub

    Friend WithEvents cmdOK As WebButton
    Friend WithEvents cmdCancel As WebButton
    Friend WithEvents pnlHeader As WebContainer
    Friend WithEvents lblHeadingText As WebLabel
    Friend WithEvents pnlButtons As WebToolbar
    Friend WithEvents CIsAndVersionList As UserControl_CIsAndVersions
    Friend WithEvents pnlCIsAndVersionsList_Or_Search As WebContainer
    Friend WithEvents UC_QueryWithinType As UserControl_QueryWithinType

    Private Sub InitializeComponent()


        Me.Title = "Select Items"
        Me.Maximizable = True
        Me.ResizableEdges = PanelEdge.All
        Me.Modal = True
        MyBase.IconCls = CStr("weltavel-icon-item")

        pnlHeader = New WebContainer(BrowserWindow, LayoutType.vbox)
        pnlHeader.Height = Height.Absolute(40)
        pnlHeader.Width = Width.Percentage(100)

        lblHeadingText = New WebLabel(BrowserWindow, False)
        lblHeadingText.Html = "Heading Text"
        pnlHeader.Controls.Add(lblHeadingText)
        Me.Controls.Add(pnlHeader)


        pnlCIsAndVersionsList_Or_Search = New WebContainer(BrowserWindow, LayoutType.vbox)

        pnlCIsAndVersionsList_Or_Search.Width = Width.Percentage(100)
        pnlCIsAndVersionsList_Or_Search.Flex = 1
        MyBase.Controls.Add(pnlCIsAndVersionsList_Or_Search)

        UC_QueryWithinType = New UserControl_QueryWithinType(MyBase.BrowserWindow)
        UC_QueryWithinType.Width = Width.Percentage(100)
        UC_QueryWithinType.Flex = 1

        CIsAndVersionList = New UserControl_CIsAndVersions(MyBase.BrowserWindow)
        CIsAndVersionList.Width = Width.Percentage(100)
        CIsAndVersionList.Flex = 1

        pnlButtons = New WebToolbar(MyBase.BrowserWindow, LayoutType.hbox)
        pnlButtons.Dock = DockArea.Bottom
        pnlButtons.Pack = LayoutPack.Center

        cmdOK = New WebButton(MyBase.BrowserWindow, Nothing)
        cmdOK.Text = "Select"
        cmdOK.UI = "button-action"
        pnlButtons.Controls.Add(cmdOK)

        cmdCancel = New WebButton(Me.BrowserWindow, Nothing)
        cmdCancel.Text = "Cancel"
        cmdCancel.UI = "button-cancel"
        pnlButtons.Controls.Add(cmdCancel)
        MyBase.Controls.Add(pnlButtons)


        MyBase.Width = Width.Percentage(80)
        MyBase.Height = Height.Percentage(80)
        MyBase.MinWidth = Width.Absolute(400)
        MyBase.MinHeight = Height.Absolute(400)


    End Sub

    'This should be the only shared function used to display this form.
    Public Shared Sub DisplayModal(rBrowserWindow As WebBrowserWindow, reMode As DisplayMode, reSelectType As eSelectType, reListType As eListType, rzCICriteria As QueryBlock, rzVersionCriteria As QueryBlock, rstrItemTypeID As String, rzTargetCIs_CIObjects As LiveObjects, rstrCIStemID_ParentOfAllVersions As String, rstrTitleBarText As String, rstrHeaderText As String, rstrFormSubName As String, rblnHideFinalState As Boolean, rModalCallback As Form_CiSelect_Closed)

        Dim frm As New Form_CISelect(rBrowserWindow)
        frm.mModalCallback = rModalCallback

        Dim lzErr As New ErrorInfo
        Dim lirtn As Integer

        lirtn = frm.Initialise(reMode, reSelectType, reListType, rzCICriteria, rzVersionCriteria, rstrItemTypeID, rzTargetCIs_CIObjects, rstrCIStemID_ParentOfAllVersions, rstrTitleBarText, rstrHeaderText, rstrFormSubName, rblnHideFinalState, lzErr)

        ' Any level above None shows the error first. Only a level above Moderate stops the form
        ' from opening, so a minor or moderate error is shown and the dialog still opens.
        If lirtn > WeltavelError.ErrorLevel.None Then

            Form_ErrorDisplay.DisplayModal(rBrowserWindow, lzErr)

            If lirtn > WeltavelError.ErrorLevel.Moderate Then
                If rModalCallback IsNot Nothing Then
                    ' The callback still fires here, so the caller hears of the abort even though
                    ' the form is never shown.
                    rModalCallback.Invoke(DialogResult.Abort, Nothing)
                End If
                Return
            End If
        End If

        ' FormClosed is registered as the close handler and turns the dialog result into the
        ' callback call.
        frm.ShowDialog(AddressOf frm.FormClosed)
    End Sub

    Private Sub FormClosed(ByVal sender As Object, result As DialogResult)

        Dim lzCIObjects As LiveObjects = Nothing
        ' On OK, the last selection reported by a child control is passed on. For any other result
        ' the callback gets Nothing.
        If result = DialogResult.OK Then
            lzCIObjects = mzSelectedCIs

            ' Only selections of fewer than 10 items go to the session's recent items. For
            ' example, 3 items are recorded and 10 are not.
            If lzCIObjects.Count < 10 Then
                'Also add to our recent items list
                gzSession.RecentItemsList.Add(lzCIObjects.KeyList)

            End If
        End If

        If mModalCallback IsNot Nothing Then
            mModalCallback.Invoke(result, lzCIObjects)
        End If


    End Sub

    ''' <summary>
    ''' Returns a WeltavelError.ErrorLevel and fills rzErr. DisplayModal relies on this value to
    ''' decide whether to open the form.
    ''' </summary>
    Private Function Initialise(reMode As DisplayMode, reSelectType As eSelectType, reListType As eListType, ByRef rzCICriteria As QueryBlock, ByRef rzVersionCriteria As QueryBlock, rstrItemTypeID As String, rzTargetCIs_CIObjects As LiveObjects, rstrCIStemID_ParentOfAllVersions As String, rstrTitleBarText As String, rstrHeaderText As String, rstrFormSubName As String, rblnHideFinalState As Boolean, ByRef rzErr As ErrorInfo) As Integer
        Dim lenumCIListActionMode As UserControl_CIsAndVersions.ActionMode

        meMode = reMode
        meListType = reListType
        mzCICriteria = rzCICriteria
        mzVersionCriteria = rzVersionCriteria
        mstrItemTypeID = rstrItemTypeID

        mzTargetCIs_CIObjects = rzTargetCIs_CIObjects
        mstrCIStemID_ParentOfAllVersions = rstrCIStemID_ParentOfAllVersions

        mblnHideFinalState = rblnHideFinalState


        If Not rstrTitleBarText = "" Then
            Me.Title = rstrTitleBarText
        Else
            Me.Title = "Select Items(s)"
        End If


        ' An empty header collapses the header panel to zero height, so the central panel takes
        ' the space.
        If Not rstrHeaderText = "" Then
            Me.lblHeadingText.Html = rstrHeaderText
        Else
            Me.lblHeadingText.Html = ""
            Me.pnlHeader.Height = Height.Absolute(0)
        End If


        'Set the CIList action type
        lenumCIListActionMode = UserControl_CIsAndVersions.ActionMode.MultiSelect
        ' Multi-select is the default, and only eSelectType.Single switches the child to single
        ' selection.
        If reSelectType = eSelectType.Single Then
            lenumCIListActionMode = UserControl_CIsAndVersions.ActionMode.SingleSelect
        End If

        'Set up search/list display.
        Select Case Me.meListType
            Case eListType.ListAllItems, eListType.ListAllItems_TargetCIsSupplied

                ' The central panel is made to hold just one of the two child controls. The
                ' Contains checks keep a control that is already present from being added twice.
                If pnlCIsAndVersionsList_Or_Search.Controls.Contains(Me.UC_QueryWithinType) Then
                    pnlCIsAndVersionsList_Or_Search.Controls.Remove(Me.UC_QueryWithinType)
                End If

                If Not pnlCIsAndVersionsList_Or_Search.Controls.Contains(Me.CIsAndVersionList) Then
                    pnlCIsAndVersionsList_Or_Search.Controls.Add(Me.CIsAndVersionList)
                End If

                Me.UC_QueryWithinType.Visible = False

                ' ListAllItems builds the list from the type, stem, criteria and hide-final-state
                ' flag. The TargetCIs variant gets the supplied live objects instead and is not
                ' given the criteria or the flag.
                If meListType = eListType.ListAllItems Then
                    Call Me.CIsAndVersionList.Initialise(meMode, lenumCIListActionMode, mstrItemTypeID, "", mstrCIStemID_ParentOfAllVersions, mzCICriteria, mzVersionCriteria, mblnHideFinalState)
                Else 'Target CIs are known beforehand so set them here
                    Call Me.CIsAndVersionList.Initialise(meMode, lenumCIListActionMode, mstrItemTypeID, mzTargetCIs_CIObjects)

                End If

            Case eListType.SimpleQuery

                'uctrl search for ci given it's name

                If pnlCIsAndVersionsList_Or_Search.Controls.Contains(Me.CIsAndVersionList) Then
                    pnlCIsAndVersionsList_Or_Search.Controls.Remove(Me.CIsAndVersionList)
                End If

                If Not pnlCIsAndVersionsList_Or_Search.Controls.Contains(Me.UC_QueryWithinType) Then
                    pnlCIsAndVersionsList_Or_Search.Controls.Add(Me.UC_QueryWithinType)
                End If

                Me.CIsAndVersionList.Visible = False

                ' The search control gets the same mode, type, selection mode, criteria and
                ' hide-final-state flag as the ListAllItems list.
                Me.UC_QueryWithinType.Initialise(meMode, "", mstrItemTypeID, lenumCIListActionMode, False, mzCICriteria, mzVersionCriteria, mblnHideFinalState)

        End Select

        ' Select stays disabled until a child control reports a selection.
        Me.cmdOK.Enabled = False

        Return WeltavelError.ErrorLevel.None

    End Function

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Clicked

        Try
            ' Cancel ends the dialog with a non-OK result, so FormClosed passes Nothing to the
            ' callback.
            Me.DialogResult = DialogResult.Cancel

            Me.Close()
            Me.Dispose()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Clicked

        Try
            ' OK hands mzSelectedCIs on through FormClosed. The button is enabled only after a
            ' child has reported a selection.
            Me.DialogResult = DialogResult.OK

            Me.Close()
            Me.Dispose()

        Catch ex As Exception

            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try
    End Sub

    'Special Hack for our Form Activated event to workaround a Wasp Framework issue.
    '-----------------------------------------------------------------------------------
    Private Sub Form_CISelect_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        Try
            'This handler is required to workaround a bug in the Wasp Framework.
            'Wasp.Borderlayout will raise the visible property changed handler multiple times.
            'This means that the Me.Activate handler is also called multiple times, resulting in improper functioning.
            'This hack will ensure that the Me.Activate function is only fired once.

            If mblnActivated = True Then
                Return
            End If

            mblnActivated = True

            ' Only the search variant takes initial focus on activation, and the list variant does
            ' nothing here.
            If Me.meListType = eListType.SimpleQuery Then
                Me.UC_QueryWithinType.SetInitialFocus()
            End If
        Catch ex As Exception

            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try


    End Sub

    Private Sub Item_DoubleClicked() Handles CIsAndVersionList.CIDoubleClicked
        Try
            ' A double-click in the list closes the dialog with OK at once, without pressing
            ' Select.
            Me.DialogResult = DialogResult.OK

            Me.Close()
            Me.Dispose()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try
    End Sub

    Private Sub UC_QueryWithinType_DoubleClick() Handles UC_QueryWithinType.CIDoubleClicked
        Try
            Me.DialogResult = DialogResult.OK

            Me.Close()
            Me.Dispose()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try

    End Sub

    ''' <summary>
    ''' Both children raise the same pair of selection events. Each handler keeps mzSelectedCIs and
    ''' the Select button in step with the active child.
    ''' </summary>
    Private Sub CIsAndVersionList_CIObjectsSelected(sender As Object, rzCIObjects As LiveObjects) Handles CIsAndVersionList.CIObjectsSelected
        Try
            Me.mzSelectedCIs = rzCIObjects
            Me.cmdOK.Enabled = True
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try

    End Sub

    Private Sub UC_QueryWithinType_CIObjectsSelected(sender As Object, rzCIObjects As LiveObjects) Handles UC_QueryWithinType.CIObjectsSelected
        Try
            Me.mzSelectedCIs = rzCIObjects
            Me.cmdOK.Enabled = True


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try

    End Sub

    ''' <summary>
    ''' An empty selection clears the stored items and disables Select, so OK cannot be pressed with
    ''' nothing chosen.
    ''' </summary>
    Private Sub CIsAndVersionList_NoCIObjectsSelected(sender As Object) Handles CIsAndVersionList.NoCIObjectsSelected
        Try
            Me.mzSelectedCIs = Nothing
            Me.cmdOK.Enabled = False


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try

    End Sub

    Private Sub UC_QueryWithinType_NoCIObjectsSelected2(sender As Object) Handles UC_QueryWithinType.NoCIObjectsSelected
        Try
            Me.mzSelectedCIs = Nothing
            Me.cmdOK.Enabled = False


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))

            Return
        End Try
    End Sub

    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler

        ' Only object IDs starting with "CI" are passed on, and only to the list control. The
        ' search control receives no updates from here.
        If Not rstrObjID.StartsWith("CI") Then
            Return
        End If

        Me.CIsAndVersionList.UpdateHandler(reAction, rstrObjID, rzAffectedObject)

    End Sub


End Class
