Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp
Imports System.Web.UI
''' <summary>
''' Wrapper control to show a list of CIs and/or a list of Versions
''' </summary>
''' <remarks></remarks>
Public Class UserControl_CIsAndVersions
    Inherits WebContainer
    Implements IUpdateHandler

#Region "Private Class Variables"
    Private mstrLastSelectedCIObjID As String ' The object ID of the item for which we are showing the versions (if the last CI clicked was a stem, the ID of the latest version in that stem). Set to "" if no CIs selected, so we don't show versions)
    Private mzCICriteria As Common.QueryBlock
    Private mzVersionCriteria As Common.QueryBlock
    Private mstrItemTypeID As String
    Private mstrBucketID As String
    Private meDisplayMode As DisplayMode
    Private meActionMode As ActionMode
    Private mstrCIStemID_ParentOfAllVersions As String ' Set to the StemID of the parent of all versions that are displayed (set via Relationship on Bucket). This is only populated for CIVersion.
    Private mblnHideFinalState As Boolean
#End Region

#Region " Enums "


    ''' <summary>
    ''' Switch to determine type of control in case one or the other or both are visible
    ''' </summary>
    ''' <remarks></remarks>
    Enum DisplayMode
        CIs
        Versions
        CIsAndVersions
        Mixed
    End Enum

    Enum ActionMode
        Display
        SingleSelect
        MultiSelect
    End Enum
#End Region

    Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)

        ' This call is required by the Web Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region " Web Form Designer Generated Code "
#Region "Variables"

    Friend WithEvents CIListView As CIListView
    Friend WithEvents VersionListView As CIListView

    Friend WithEvents CIListContextMenu As CIListViewContextMenu
    Friend WithEvents VersionListContextMenu As CIListViewContextMenu

#End Region

    ''' <summary>
    ''' This method consolidates the creation of the control layout.
    ''' </summary>
    ''' <remarks>Do not edit the contents of this method with the code editor. 
    ''' Instead create the control through the forms designer.</remarks>
    Private Sub InitializeComponent()
        ' Create controls
        align = LayoutAlign.stretch

        CIListView = New CIListView(BrowserWindow)
        CIListView.AllowShowHide = True

        CIListView.Grid.DblClickMaskMessage = "Fetching item..."

        CIListView.Width = Wasp.Width.Percentage(100)
        CIListView.Flex = 1

        Controls.Add(CIListView)

        VersionListView = New CIListView(BrowserWindow)
        CIListView.AllowShowHide = True

        VersionListView.Grid.DblClickMaskMessage = "Fetching item..."

        VersionListView.Width = Wasp.Width.Percentage(100)
        VersionListView.Flex = 1
        Controls.Add(VersionListView)


        ' Create menus
        CIListContextMenu = New CIListViewContextMenu(Me.BrowserWindow)
        CIListView.RowContextMenu = CIListContextMenu

        VersionListContextMenu = New CIListViewContextMenu(BrowserWindow)
        VersionListView.RowContextMenu = VersionListContextMenu

    End Sub
#End Region


#Region " Public Methods "
    ''' <summary>
    ''' Initialise the control containing the list of CIs and/or CI versions
    ''' </summary>
    ''' <remarks>
    ''' Called from the filter version of the control.
    ''' </remarks>
    Public Sub Initialise(ByVal reDisplayMode As DisplayMode, ByVal reActionMode As ActionMode, ByVal rstrItemTypeID As String, ByRef rzObjects As LiveObjects)

        Try
            mblnHideFinalState = False
            Initialise(reDisplayMode, reActionMode, rstrItemTypeID)

            ' Populate the lists:
            '  - If a relationship is set on the item in the Bucket, then a Bucket-instance filter is passed.
            Select Case meDisplayMode
                Case DisplayMode.CIs, DisplayMode.CIsAndVersions, DisplayMode.Mixed
                    CIListView.AllowRefresh = False

                    If meDisplayMode = DisplayMode.Mixed Then
                        CIListView.LoadCIsAndVersions(rzObjects, rstrItemTypeID)
                    Else
                        CIListView.LoadCIs(rzObjects, rstrItemTypeID)
                    End If
                    If meDisplayMode = DisplayMode.CIsAndVersions Then
                        VersionListView.LoadCIVersions(Nothing, mstrItemTypeID)
                    End If
                Case DisplayMode.Versions
                    VersionListView.AllowRefresh = False
                    VersionListView.LoadCIVersions(rzObjects, rstrItemTypeID)
            End Select

            ' Set the submitter custom fields on the submit menu options
            CIListContextMenu.CIItemTypeID = mstrItemTypeID
            VersionListContextMenu.CIItemTypeID = mstrItemTypeID

            ' Set the initial record if the number of items returned is one.
            If meDisplayMode = DisplayMode.CIsAndVersions Then
                If CIListView.Grid.DataStore.GetRows.Count = 1 Then
                    mstrLastSelectedCIObjID = CType(rzObjects.GetLiveObject(1), WeltavelObject).ObjectID
                    PopulateVersions()
                End If
            End If


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG055(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Initialise the control containing the list of CIs and/or CI versions
    ''' </summary>
    ''' <remarks>
    ''' Called from within relationship filter tool where we need to pass in so much more
    ''' </remarks>
    Public Sub Initialise(ByVal reDisplayMode As DisplayMode, ByVal reActionMode As ActionMode, ByVal rstrItemTypeID As String, ByVal rstrBucketObjID As String, ByVal rstrCIStemID_ParentOfAllVersions As String, ByRef rzCICriteria As Common.QueryBlock, ByRef rzVersionCriteria As Common.QueryBlock, ByVal rblnHideFinalState As Boolean)
        mstrItemTypeID = rstrItemTypeID
        '  - If a relationship is set on the item in the Bucket, the the required CI and Version numbers are passed in from the tool that the relationship config screen runs in.
        mzCICriteria = rzCICriteria
        mzVersionCriteria = rzVersionCriteria
        mstrCIStemID_ParentOfAllVersions = rstrCIStemID_ParentOfAllVersions
        mstrBucketID = rstrBucketObjID

        Initialise(reDisplayMode, reActionMode, rstrBucketObjID, rblnHideFinalState)
    End Sub


    ''' <summary>
    ''' Initialise the control containing the list of CIs and/or CI versions
    ''' </summary>
    ''' <remarks>
    ''' Call when we have determined that we only want to search within a Bucket
    ''' </remarks>
    Public Sub Initialise(ByVal reDisplayMode As DisplayMode, ByVal reActionMode As ActionMode, ByVal rstrItemTypeID As String, ByVal rstrBucketObjID As String, ByVal rblnHideFinalState As Boolean)
        ' Default search criteria to be limited to the specified Bucket:
        mstrItemTypeID = rstrItemTypeID
        mstrBucketID = rstrBucketObjID
        mzCICriteria = New Common.QueryCondition("FLD:O$CIBUCKET", QueryCondition.QueryOperator.eqEqualTo, rstrBucketObjID)
        mzVersionCriteria = Nothing


        Initialise(reDisplayMode, reActionMode, rstrBucketObjID, rblnHideFinalState)
    End Sub

    Private Sub Initialise(ByVal reDisplayMode As DisplayMode, ByVal reActionMode As ActionMode, ByVal rstrBucketObjID As String, ByVal rblnHideFinalState As Boolean)

        Try
            Initialise(reDisplayMode, reActionMode, mstrItemTypeID)
            mblnHideFinalState = rblnHideFinalState

            ' Set 'Hide Items in Final State'
            Me.CIListView.HideItemsInFinalState = mblnHideFinalState
            ' If just updated the item itself, then do not rebuild the version list. Only the CI list needs rebuilding in case the status is changed to one which should be included in the list.
            If VersionListView.Visible = True Then
                If VersionListView.HideItemsInFinalState <> mblnHideFinalState Then ' Only apply to the version list if that is the list that has just changed
                    VersionListView.HideItemsInFinalState = mblnHideFinalState
                    VersionListView.LoadCIVersions(Nothing, mstrItemTypeID)
                    mstrLastSelectedCIObjID = ""
                End If
            End If
            ' Set the bucket and item type on the context menus:
            CIListContextMenu.CIBucketID = rstrBucketObjID
            CIListContextMenu.CIItemTypeID = mstrItemTypeID
            VersionListContextMenu.CIBucketID = rstrBucketObjID
            VersionListContextMenu.CIItemTypeID = mstrItemTypeID

            ' Populate the lists, if we are viewing one of:
            '  - The full list ot items of a particular Type from a bucket
            '  - The full list of versions
            If reDisplayMode = DisplayMode.Versions Then
                PopulateVersions()
            Else
                PopulateCIs()
            End If


        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG055(ex))
        End Try

    End Sub

#End Region

#Region "Private Methods"
    Private Sub Initialise(ByVal reDisplayMode As DisplayMode, ByVal reActionMode As ActionMode, ByVal rstrItemTypeID As String)


        ' Fix to show only CIs if not version-able
        If reDisplayMode = DisplayMode.CIsAndVersions AndAlso Not gzSession.Cache.CITypes(rstrItemTypeID).IsVersionable Then
            meDisplayMode = DisplayMode.CIs
        Else
            meDisplayMode = reDisplayMode
        End If

        ' Set the action mode
        meActionMode = reActionMode

        ' Show the relevant pane(s)
        SetLayout()

        ' Make a note of the ITEM Type ID (used as a parameter when a CI list is refreshed)
        mstrItemTypeID = rstrItemTypeID

        ' Set the grid selection mode to either single select or multi select
        ' If we are only supposed to be showing versions...
        ' Check the item is versionable. If not, only set the CI grid to be visible
        Select Case meDisplayMode

            Case DisplayMode.CIsAndVersions
                ' If both CIs and VERSIONs are shown together
                ' If is stem display, then allow single or multi select.

                ' Allow show/hide only in CIsAndVersions. Versions only shows version
                ' importance.
                CIListView.AllowShowHide = False
                ' Allow show/hide of items in final state, but only here, in CIs and Versions.
                ' If only Versions, always show final state, if only CIs, we have only the CI 
                ' version so the whole CI will take on the final state. Cannot support hybrid  
                ' display mode where all versions but final are not shown.

                ' context menu only for CIs in c & v
                CIListContextMenu.ContentTypeCIisStem = True
                ' Selection type for CIs
                CIListView.Grid.MultiSelect = Not (meActionMode = ActionMode.SingleSelect)
                ' Selection type for versions
                VersionListView.Grid.MultiSelect = Not (meActionMode = ActionMode.SingleSelect)
                VersionListView.AllowShowHide = True

            Case DisplayMode.Versions
                VersionListView.Grid.MultiSelect = Not (meActionMode = ActionMode.SingleSelect)

            Case DisplayMode.CIs, DisplayMode.Mixed
                CIListContextMenu.ContentTypeCIisStem = False
                CIListView.Grid.MultiSelect = Not (meActionMode = ActionMode.SingleSelect)

        End Select

        CIListView.AllowNew = mstrItemTypeID <> "" AndAlso mstrBucketID <> ""

        ' Allow default action where a single option is selected.
        If meActionMode <> ActionMode.Display Then
            CIListContextMenu.DefaultItem = -1
            VersionListContextMenu.DefaultItem = -1
        End If

    End Sub
    ''' <summary>
    ''' Populates the CI Grid
    ''' </summary>
    ''' <remarks>If this is called from within a grouped DisplayMode then the Version
    ''' grid is also populated</remarks>
    Private Sub PopulateCIs()

        Try

            ' Form initial query condition
            Dim z_typew As New Common.QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eqEqualTo, mstrItemTypeID)
            Dim z_w As New QueryAND(z_typew)

            ' Add user requested condition
            If mzCICriteria IsNot Nothing Then
                z_w.QueryBlocks.Add(mzCICriteria)
            End If
            Dim z_Q As New CIQuery(Common.CIObject.CIObjectType.CIStem, Common.ge_CIDetail.SimpleWithFields, Common.ge_CIDetail.None, Common.ge_CIDetail.None, z_w, CIListView.HideItemsInFinalState, False, Nothing, False)

            Dim zOutputObjects As LiveObjects = Nothing
            Dim zError As New ErrorInfo
            Dim z_RC As Integer = gzSession.Query(z_Q, zOutputObjects, zError)
            If zError.RC > 0 Then Form_ErrorDisplay.DisplayModal(BrowserWindow, zError)
            If z_RC > 4 Then Exit Sub


            ' Load CI list
            CIListView.LoadCIs(zOutputObjects, mstrItemTypeID)


            ' If the last CI that was selected is not in the currently filtered CIs, reload the version list

            If meDisplayMode = DisplayMode.CIsAndVersions Then
                ' If necessary we'll be reloading the version list, but only one of the reload methods

                If mstrLastSelectedCIObjID <> "" Then
                    ' Check if last CI selected is in the new list of CIs
                    Dim blnFound As Boolean = False
                    For Each z_foundCI As DataStoreRow In CIListView.Grid.DataStore.GetRows
                        If CType(z_foundCI.Tag, CIObject).ObjectID = mstrLastSelectedCIObjID Then
                            blnFound = True
                            Exit For
                        End If
                    Next

                    If Not blnFound Then
                        VersionListView.LoadCIVersions(Nothing, mstrItemTypeID)
                        mstrLastSelectedCIObjID = ""
                    End If
                Else
                    ' Always reload the version list. Nothing else will reload the list
                    VersionListView.LoadCIVersions(Nothing, mstrItemTypeID)
                End If
            End If

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG072(ex))
        End Try

    End Sub

    Private Sub CIRebuild() Handles CIListView.RebuildRequired
        If mstrItemTypeID = "" Then Exit Sub
        PopulateCIs()
    End Sub

    ''' <summary>
    ''' Populates the Version Grid
    ''' </summary>
    ''' <remarks>If this is called from within a grouped DisplayMode then the CI
    ''' grid is also populated</remarks>
    Private Sub PopulateVersions()

        If meDisplayMode = DisplayMode.CIs Then
            '  no version list required
            Exit Sub
        End If

        Try
            ' If a Relationship is used on the list to control origination from Buckets, then populate the value on the CI list member we will use for SPACE and VERSION.
            If mstrCIStemID_ParentOfAllVersions <> "" Then
                VersionListContextMenu.CIStemID_ParentOfAllVersions = mstrCIStemID_ParentOfAllVersions
            Else
                ' If the relationship is set from a user-selected Bucket instance, then set the CI Stem ID in the menu from the selected CIStem.
                ' In this case the CI Stem ID of the item displayed in the list is a sensible default for CI STem ID in SPACE, or the VERSION tool:
                VersionListContextMenu.CIStemID_ParentOfAllVersions = mstrLastSelectedCIObjID
            End If

            ' Work out query conditions
            Dim z_w As New QueryAND
            If mstrLastSelectedCIObjID <> "" Then
                Dim z_whereVERSION As New QueryCondition("FLD:A$CIVCIID", QueryCondition.QueryOperator.eqEqualTo, mstrLastSelectedCIObjID)
                z_w.QueryBlocks.Add(z_whereVERSION)
            End If

            ' Add user requested condition
            If Not mzVersionCriteria Is Nothing Then
                z_w.QueryBlocks.Add(mzVersionCriteria)
            End If
            Dim z_Q As New CIQuery(Common.CIObject.CIObjectType.CIVersion, Common.ge_CIDetail.None, Common.ge_CIDetail.SimpleWithFields, Common.ge_CIDetail.SimpleWithFields, z_w, VersionListView.HideItemsInFinalState, False, Nothing, False)

            Dim zOutputObjects As LiveObjects = Nothing
            Dim zError As New ErrorInfo
            Dim z_RC As Integer = gzSession.Query(z_Q, zOutputObjects, zError)
            If zError.RC > 0 Then Form_ErrorDisplay.DisplayModal(BrowserWindow, zError)
            If z_RC > 4 Then Exit Sub

            VersionListView.LoadCIVersions(zOutputObjects, mstrItemTypeID)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG072(ex))
        End Try

    End Sub
    Private Sub VersionRebuild() Handles VersionListView.RebuildRequired

        Try
            If Mode = DisplayMode.CIsAndVersions AndAlso CIListView.Grid.SelectedRows.Count = 0 Then Exit Sub

            ' New deal - show this with the version listview, not the CI listview
            PopulateVersions()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub CIs_DoubleClicked() Handles CIListView.DoubleClicked

        Try
            If meActionMode = ActionMode.Display Then Exit Sub

            ' Only when showing lists of single items, have a double-click action
            Select Case meDisplayMode
                Case DisplayMode.CIs
                    RaiseEvent CIDoubleClicked(Me)
                Case DisplayMode.CIsAndVersions
                    ' Double click not supported when showing different items in a hierarchy
            End Select

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try


    End Sub
    Private Sub Versions_DoubleClicked() Handles VersionListView.DoubleClicked

        Try
            If meActionMode = ActionMode.Display Then Exit Sub

            RaiseEvent CIDoubleClicked(Me)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try


    End Sub

#Region "Selection Changed Handlers"
    Private Sub CIs_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CIListView.SelectionChanged
        Try

            ' If no CIs are selected then we can only be in the CIsAndVersions mode
            If CIListView.Grid.SelectedRows.Count = 0 Then
                If meDisplayMode <> DisplayMode.CIsAndVersions Then
                    RaiseEvent NoCIObjectsSelected(Me)
                End If

                Exit Sub
            End If

            If meDisplayMode = DisplayMode.CIs OrElse meDisplayMode = DisplayMode.Mixed Then
                ' Populate the returned object
                Dim z_CIs As New LiveObjects
                For Each z_Row As DataStoreRow In CIListView.Grid.SelectedRows
                    z_CIs.Add(z_Row.Tag)
                Next
                ' Raise a single event for a single CI, and multiple for multiple
                RaiseEvent CIObjectsSelected(Me, z_CIs)

            ElseIf meDisplayMode = DisplayMode.CIsAndVersions Then

                ' We can only have one CI selected in this mode (because the version list is then restricted to that single CI)
                Dim z_CIs As New LiveObjects
                z_CIs.Add(CIListView.Grid.SelectedRows(0).Tag)

                If CIListView.Grid.SelectedRows.Count = 1 Then
                    Dim z_CIStem As CIStem = CIListView.Grid.SelectedRows(0).Tag
                    ' Raise an event to highlight the Selected Stem
                    RaiseEvent CIStemSelected(Me, DirectCast(z_CIStem, CIStem))
                    If mstrLastSelectedCIObjID <> z_CIStem.ObjectID OrElse VersionListView.Grid.DataStore.GetRows.Count = 0 Then
                        ' The CI has changed
                        mstrLastSelectedCIObjID = z_CIStem.ObjectID
                        PopulateVersions()
                        RaiseEvent NoCIObjectsSelected(Me)
                    End If
                End If
            End If
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Versions_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles VersionListView.SelectionChanged
        Try
            ' Do nothing if no CIs were selected
            If VersionListView.Grid.SelectedRows.Count = 0 Then
                ' Raise an event that the Versions have been deselected (to reset the help menu status) (release ref 16:01.1)
                RaiseEvent NoCIObjectsSelected(Me)
                Exit Sub
            End If

            ' Populate the returned object
            Dim z_CIs As New LiveObjects
            For Each z_Row As DataStoreRow In VersionListView.Grid.SelectedRows
                z_CIs.Add(z_Row.Tag)
            Next

            RaiseEvent CIObjectsSelected(Me, z_CIs)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try


    End Sub
#End Region

#End Region

#Region "Events"
    'NB: These events could be moved to the ListView... 


#Region "Load/Vew CI-stem Changes Events and Delegates"

    ''' <summary>
    ''' Raised when a CI Object is selected in the tree. Contains a LiveObjects
    ''' as can be selected in a grid
    ''' </summary>
    ''' <remarks>
    ''' Called by the PopulateCI procedures in the LoadVCISTumChanges form.
    ''' </remarks>
    Public Event CIObjectsSelected(ByVal sender As Object, ByVal rzCIObjects As LiveObjects)
    ''' <summary>
    ''' Raised when a CI stem is selected in the tree and 1 item only is selected (stems
    ''' are mutually exclusive) or if a version branch or leaf is selected
    ''' </summary>
    ''' <remarks>
    ''' Called by the PopulateVersions procedures in the LoadVCISTumChanges form. This
    ''' indicates that we dont have to call SetLastSelectedCIObjID as we NEED a valid
    ''' LiveCIStem to call the populate versions.
    ''' </remarks>
    Public Event CIStemSelected(ByVal sender As Object, ByVal rItemStem As CIStem)
    ''' <summary>
    ''' Raised when the StemList has no CIObjects selected OR the Version grid has been
    ''' rebuilt and the VersionList has also been rebuilt and has no objects selected
    ''' </summary>
    ''' <remarks>
    ''' In the LoadVCIStem control the PopulateVersions procedure HAS been called in 
    ''' the VersionListView_SelectedIndexChanged procedure. This is the acton as the original
    ''' one did not RaiseEvent() and therefore did not need the call to SetLastSelectedCIObjID.
    ''' This increases the Icon properties based no the CIObjects supplied.
    ''' </remarks>
    Public Event NoCIObjectsSelected(ByVal sender As Object)

#End Region

#Region "Handle_ARDF Events and Delegates"

    ''' <summary>
    ''' Raised when the StemList or the VersionList detects a CIObject double Click
    ''' </summary>
    ''' <remarks>
    ''' In the LoadVCIStem control the PopulateVersions procedure has been called in
    ''' the StemListview_DoubleClick and VersionlistView_DoubleClick procedures. This
    ''' is required to populate the control in view mode to decide to allow the Action
    ''' button on the Ribbon.
    ''' </remarks>
    Public Event CIDoubleClicked(ByVal sender As Object)
    ''' <summary>
    ''' This is called by the VCI List (global object) when a CTRL+V is active on the list
    ''' </summary>
    Public Event KeyDown_CTRL_V(ByVal sender As Object)
    ''' <summary>
    ''' This is called by the VCI List (global object) when a CTRL+X is active on the list
    ''' </summary>
    Public Event KeyDown_CTRL_X(ByVal sender As Object)
    ''' <summary>
    ''' This is called by the VCI List (global object) when a DEL is active on the list
    ''' </summary>
    Public Event KeyDown_DEL(ByVal sender As Object)

#End Region


    ''' <summary>
    ''' This is called by our CI List when a CTRL+V is active on the list
    ''' </summary>
    Private Sub CIListView_KeyDown_CTRL_V() Handles CIListView.KeyUp_Ctrl_V
        Try
            RaiseEvent KeyDown_CTRL_V(Me)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
    ''' <summary>
    ''' This is called by our CI asnd Version Lists when a CTRL+X is active on the list
    ''' </summary>
    Private Sub CIListView_KeyDown_CTRL_X() Handles CIListView.KeyUp_Ctrl_X
        Try
            RaiseEvent KeyDown_CTRL_X(Me)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
    ''' <summary>
    ''' This is called by our CI asnd Version Lists when a DEL is active on the list
    ''' </summary>
    Private Sub CIListView_KeyDown_DEL() Handles CIListView.KeyUp_Delete
        Try
            RaiseEvent KeyDown_DEL(Me)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' This is called by our Version Lists when a CTRL+V is active on the list
    ''' </summary>
    Private Sub VersionListView_KeyDown_CTRL_V() Handles VersionListView.KeyUp_Ctrl_V
        Try
            RaiseEvent KeyDown_CTRL_V(Me)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
    ''' <summary>
    ''' This is called by our Version Lists when a DEL is active on the list
    ''' </summary>
    Private Sub VersionListView_KeyDown_DEL() Handles VersionListView.KeyUp_Delete
        Try
            RaiseEvent KeyDown_DEL(Me)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Set the relevant lists to be visible
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetLayout()
        Select Case meDisplayMode
            Case DisplayMode.CIs, DisplayMode.Mixed
                CIListView.Visible = True
                VersionListView.Visible = False
            Case DisplayMode.Versions
                CIListView.Visible = False
                VersionListView.Visible = True
            Case DisplayMode.CIsAndVersions
                CIListView.Visible = True
                VersionListView.Visible = True
        End Select
    End Sub


    Public ReadOnly Property Mode() As DisplayMode
        Get
            Mode = meDisplayMode
        End Get
    End Property


    ''' <summary>
    ''' Checks to see if the UserControl is in the Finalised State
    ''' </summary>
    ''' <returns>true or false</returns>
    ''' <remarks></remarks>
    Private Function HideItemsInFinalState() As Boolean
        Return mblnHideFinalState
    End Function


#Region "Object Handler"

#Region "Object Updated Handler"
    ''' <summary>
    ''' Updates all objects in the CIs and CI-Version lists
    ''' </summary>
    ''' <param name="reAction">
    ''' <para>reAction = Added      Object was added to the system</para>
    ''' <para>reAction = Updated    Object was updated</para>
    ''' <para>reAction = Deleted    Object was deleted from the system</para>
    ''' </param>
    ''' <param name="rstrObjID">The Object ID. This is a slight overkill for CIs as it contains the same information as the object passed in, but is important for CI-Versions where, if a Version has been added subsequently to the display, the incoming object ID will refer to the specific version, but the rzAffectedObject will refer only to the Stem (or Root CI Version) to which the added version belongs.</param>
    ''' <param name="rzAffectedObject">The object that was affected</param>
    ''' <remarks></remarks>
    Public Sub UpdateHandler(ByVal reAction As Common.ObjectAction, ByVal rstrObjID As String, ByVal rzAffectedObject As ZalvaRen.Weltavel.Common.WeltavelObject) Implements IUpdateHandler.UpdateHandler
        If Not rstrObjID.StartsWith("CI") Then Exit Sub ' this does not affect this control
        If mstrItemTypeID = "" Then Exit Sub

        ' Check this list is visible.
        If rstrObjID.StartsWith("CIV:") Then
            If meDisplayMode = DisplayMode.CIs Then Exit Sub
        Else
            If meDisplayMode = DisplayMode.Versions Then Exit Sub
        End If

        If reAction = Common.ObjectAction.Delete Then
            If rstrObjID.StartsWith("CIV:") AndAlso meDisplayMode <> DisplayMode.Mixed Then
                VersionListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)

            Else
                ' If an CI was deleted then we need to update the lists of CIs
                CIListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)

                ' If the item/stem was purged then need to purge the version list
                If meDisplayMode = DisplayMode.CIsAndVersions AndAlso rstrObjID = mstrLastSelectedCIObjID Then
                    VersionListView.Clear()
                End If
            End If


        Else
            '
            ' Item was Modified or Added
            '

            Dim z_affectedCI As CIObject = CType(rzAffectedObject, CIObject)

            ' Wrong type? Then nothing to do
            If z_affectedCI.CIType <> mstrItemTypeID Then Exit Sub

            ' Initialise flags
            Dim blnDiplayed As Boolean = False
            Dim blnFinalState As Boolean = False

            If HideItemsInFinalState() Then
                ' Get rid of the CI if its status is final
                Select Case z_affectedCI.ObjType
                    Case Common.CIObject.CIObjectType.NonVersionable
                        If gzSession.Cache.Statuses.Item(CType(z_affectedCI, NonVersionableCI).CIStatus).IsFinal Then blnFinalState = True
                    Case Common.CIObject.CIObjectType.CIVersion
                        If gzSession.Cache.Statuses.Item(CType(z_affectedCI, CIVersion).CIStatus).IsFinal Then blnFinalState = True
                End Select
            End If

            If Not blnFinalState Then
                ' Check if item meets the selection criteria:
                Try
                    Select Case meDisplayMode
                        Case DisplayMode.CIs, DisplayMode.Mixed
                            If mzCICriteria Is Nothing OrElse mzCICriteria.Evaluate(z_affectedCI) Then
                                CIListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
                                blnDiplayed = True
                            End If

                        Case DisplayMode.Versions
                            Dim z_Stem As String = CType(rzAffectedObject, CIVersion).CIStem
                            If mzVersionCriteria Is Nothing OrElse mzVersionCriteria.SerializeObject.ToString.IndexOf(z_Stem, StringComparison.OrdinalIgnoreCase) > -1 Then
                                VersionListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
                                blnDiplayed = True
                            End If

                        Case DisplayMode.CIsAndVersions
                            If z_affectedCI.ObjType = Common.CIObject.CIObjectType.CIVersion Then
                                ' Force reload of either:
                                '  - if it was the stem clicked
                                If CType(z_affectedCI, CIVersion).CIStem = mstrLastSelectedCIObjID Then
                                    If mzVersionCriteria Is Nothing OrElse mzVersionCriteria.Evaluate(z_affectedCI) Then
                                        VersionListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
                                        blnDiplayed = True
                                    End If
                                End If
                            Else
                                ' Force reload of CIs to update the VER column
                                If mzCICriteria Is Nothing OrElse mzCICriteria.Evaluate(z_affectedCI) Then
                                    CIListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
                                    blnDiplayed = True
                                Else
                                    ' Added item did not meet selection criteria.
                                    ' If edited the currently selected item, then no longer meets the criteria, so reset selected version stem:
                                    If rstrObjID = mstrLastSelectedCIObjID Then
                                        VersionListView.Clear()
                                    End If
                                End If
                            End If
                    End Select

                Catch ex As CannotEvaluateQueryException
                    Exit Sub
                End Try
            End If


            If reAction = Common.ObjectAction.Update Then
                If Not blnDiplayed Then
                    ' If the item has been updated but is no longer to be shown, then remove it from the list it would appear in
                    Select Case z_affectedCI.ObjType
                        Case Common.CIObject.CIObjectType.NonVersionable
                            CIListView.UpdateHandler(Common.ObjectAction.Delete, rstrObjID, rzAffectedObject)
                        Case Common.CIObject.CIObjectType.CIStem
                            CIListView.UpdateHandler(Common.ObjectAction.Delete, rstrObjID, rzAffectedObject)
                        Case Common.CIObject.CIObjectType.CIVersion
                            If meDisplayMode = DisplayMode.Mixed Then
                                CIListView.UpdateHandler(Common.ObjectAction.Delete, rstrObjID, rzAffectedObject)
                            Else
                                VersionListView.UpdateHandler(Common.ObjectAction.Delete, rstrObjID, rzAffectedObject)
                            End If
                    End Select
                End If
            End If

            '
            ' Select the added object (if only in this mode and if the CI is in the last opened VCI Stem)
            '
            If reAction = Common.ObjectAction.Create Then
                Select Case z_affectedCI.ObjType
                    Case Common.CIObject.CIObjectType.NonVersionable
                        SelectAndEnsureVisible(CIListView, z_affectedCI.ObjectID)
                    Case Common.CIObject.CIObjectType.CIStem
                        SelectAndEnsureVisible(CIListView, z_affectedCI.ObjectID)
                    Case Common.CIObject.CIObjectType.CIVersion
                        SelectAndEnsureVisible(VersionListView, z_affectedCI.ObjectID)
                End Select
            End If

        End If
    End Sub

#End Region

#Region "Screened Object-Update Handler"
    ''' <summary>
    ''' Update only the lists of CIs and CI-Versions that are present in "not-filtered" mode
    ''' </summary>
    ''' <param name="reAction">
    ''' <para>reAction = Added      Object was added to the system</para>
    ''' <para>reAction = Updated    Object was updated</para>
    ''' <para>reAction = Deleted    Object was deleted from the system</para>
    ''' </param>
    ''' <param name="rstrObjID">The Object ID. This is a slight overkill for CIs as it contains the same information as the object passed in, but is important for CI-Versions where, if a Version has been added subsequently to the display, the incoming object ID will refer to the specific version, but the rzAffectedObject will refer only to the Stem (or Root CI Version) to which the added version belongs.</param>
    ''' <param name="rzAffectedObject">The object that was affected</param>
    ''' <remarks></remarks>
    Public Sub ScreenedUpdateHandler(ByVal reAction As Common.ObjectAction, ByVal rstrObjID As String, ByRef rzAffectedObject As Common.CIObject)
        If mstrItemTypeID = "" Then Exit Sub

        If reAction = Common.ObjectAction.Delete Then
            If rstrObjID.StartsWith("CIV:") Then
                Select Case True
                    Case meDisplayMode = DisplayMode.CIsAndVersions, meDisplayMode = DisplayMode.Versions
                        VersionListView.UpdateHandler(Common.ObjectAction.Delete, rstrObjID, rzAffectedObject)
                    Case meDisplayMode = DisplayMode.Mixed
                        CIListView.UpdateHandler(Common.ObjectAction.Delete, rstrObjID, rzAffectedObject)
                End Select

            Else
                ' If an CI was deleted then we need to update the lists of CIs (its version IDs are updated through the CI list)
                If meDisplayMode <> DisplayMode.Versions Then CIListView.UpdateHandler(Common.ObjectAction.Delete, rstrObjID, rzAffectedObject)

                ' If the item/stem was purged then need to purge the version list
                If meDisplayMode = DisplayMode.CIsAndVersions AndAlso rstrObjID = mstrLastSelectedCIObjID Then
                    VersionListView.Clear()
                End If
            End If

        Else
            '
            ' CI was Modified or Added
            '

            Dim z_affectedCI As CIObject = CType(rzAffectedObject, CIObject)

            ' CI updated


            Select Case meDisplayMode
                Case DisplayMode.CIs, DisplayMode.Mixed
                    CIListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
                Case DisplayMode.Versions
                    VersionListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
                Case DisplayMode.CIsAndVersions
                    If z_affectedCI.ObjType = Common.CIObject.CIObjectType.CIVersion Then
                        ' Force reload of either:
                        '  - If it was the stem clicked
                        ' The StemID from the version ID
                        If CType(z_affectedCI, CIVersion).CIStem = mstrLastSelectedCIObjID Then
                            VersionListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
                        End If
                    Else
                        CIListView.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
                    End If
            End Select

        End If

    End Sub

#End Region

#Region "Select and Ensure Visibility Object"


    ''' <summary>
    ''' Selects the item with rstrObjID into the specified list and scroll it into view if necessary
    ''' </summary>
    ''' <param name="rzListview">The VCI List we are checking on</param>
    ''' <param name="rstrObjID">The ID of the object we want to see</param>
    ''' <remarks></remarks>
    Private Sub SelectAndEnsureVisible(ByRef rzListview As CIListView, ByVal rstrObjID As String)
    End Sub


#End Region

#End Region

#Region "Scaling Object"

    ''' <summary>
    ''' Called when the form is resized. Set the pane widths proportionally
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResizePanes()
        ' Nothing to do here now - conform to standard behaviour of repopulating the entire list
        ' (This sub is retained for visualcode base and parameter compatibility)
        ' Side effect   OF repopulating list of CIs is that it repaints version when atleast one CI is selected. 
    End Sub

#End Region

#Region "Support Methods"

    ''' <summary>
    ''' Retrieve selected CI, if single, or CI's, if multiple, or 
    ''' most recent version(s) from list
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SelectedItems() As LiveObjects

        Get

            SelectedItems = New LiveObjects

            Select Case meDisplayMode

                Case DisplayMode.CIs, DisplayMode.Mixed

                    SelectedItems = CIListView.GetSelectedItems

                Case DisplayMode.CIsAndVersions

                    If VersionListView.Grid.SelectedRows.Count <> 0 Then

                        SelectedItems = VersionListView.GetSelectedItems()

                    Else

                        SelectedItems = CIListView.GetSelectedItems

                    End If

                Case DisplayMode.Versions

                    SelectedItems = Me.VersionListView.GetSelectedItems()

            End Select


        End Get

    End Property


    ''' <summary>Set the CIStemID parent of all versions (set via Relationship on Bucket). Not normaly used since the control
    ''' on initlisation will provide the needed information, unless using the relationship tool</summary>
    ''' <param name="rstrCIStemID_ParentOfAllVersions">CIStemID of the parent to all versions to be searched</param>
    Public Sub SetCIStemIDParentOfAllVersions(ByVal rstrCIStemID_ParentOfAllVersions As String)
        mstrCIStemID_ParentOfAllVersions = rstrCIStemID_ParentOfAllVersions
    End Sub
#End Region

#Region "Create new CI"
    Private Sub CIListView_AddNew(ByVal sender As Object, ByVal e As EventArgs) Handles CIListView.AddNew
        Try
            WeltavelCommonFunctions.CreateCI(Me.BrowserWindow, mstrBucketID, mstrItemTypeID)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub
#End Region

    Public Overrides Property Flex() As Integer
        Get
            Return MyBase.Flex
        End Get
        Set(value As Integer)
            If MyBase.Flex = value Then Exit Property
            MyBase.Flex = value
            CIListView.Flex = System.Math.Min(value, 1)
            VersionListView.Flex = System.Math.Min(value, 1)
        End Set
    End Property

End Class
