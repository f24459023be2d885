' Shows one item, either an item or a version of one, in a toolbar-topped panel in Display, Create
' or Update mode. The Initialise overloads load the item from the session or take one already in
' memory. The private Initialise then picks a form from the item-display plug-ins, or the standard
' form, and fills it with the item's type definitions and linked items. The toolbar handlers call
' Initialise again to switch modes, and Save and Apply validate, create or update, then raise
' events. mItem, meMode and mzDisplayControl are shared by every handler, so an Initialise must
' succeed before any button or UpdateHandler runs.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI

Public Class UserControl_DisplayItem
	Inherits WebPanel
	Implements IUpdateHandler

	Private meMode As DisplayMode
	Private mItem As CIObject
	Private mzLinkedItems As LiveObjects
	Private mAllowApply As Boolean
	''' <summary>
	''' True only when Update mode was entered through InitialiseEdit; Cancel then returns to
	''' Display instead of closing the container.
	''' </summary>
	Private mEditAfterDisplay As Boolean

	Private mzCIType As ItemType

	Private mzDisplayControl As UserControl_ItemDisplayBase

	Private mzReasonInfo As ReasonInfo
	Private mzReasonRule As ReasonRule

	Private mzDisplayItemActionContextMenu As CIListViewContextMenu

	''' <summary>
	''' Reset by every Initialise and set by UpdateOrCreate, so IsUnsavedChanges reports false once
	''' a save has gone through.
	''' </summary>
	Private mblnUpdateOrCreateSuccessful As Boolean

	Private mReadonlyValidLinkKey As ValidLinkKey

	''' <summary>
	''' The toolbar and display area are built here, before any item is loaded, so Initialise can
	''' rebuild only the item form.
	''' </summary>
	Public Sub New(rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, ZalvaRen.Wasp.LayoutType.vbox)
		InitializeComponent
	End Sub

	Private Sub InitializeComponent
		MyBase.DisplayTitle = False

		ToolBar = new ZalvaRen.Wasp.webToolBar(MyBase.BrowserWindow, ZalvaRen.Wasp.LayoutType.hbox)
		Controls.Add(ToolBar)

		HeaderLabel = new ZalvaRen.Wasp.webHTMLArea(MyBase.BrowserWindow, false)
		HeaderLabel.UserClass = "weltavel-header-label"
		ToolBar.Controls.Add(HeaderLabel)

		mzDisplayItemActionContextMenu = new CIListViewContextMenu(MyBase.BrowserWindow)
		ActionsButton = new ZalvaRen.Wasp.WebButton(MyBase.BrowserWindow, mzDisplayItemActionContextMenu)
		ActionsButton.Text = "More"
		ActionsButton.Dock = DockArea.right
		ActionsButton.Margins = new ZalvaRen.Wasp.Margin(5)
		ToolBar.Controls.Add(ActionsButton)

		RefreshButton = new ZalvaRen.Wasp.WebButton(MyBase.BrowserWindow, Nothing)
		RefreshButton.Text = "Refresh"
		RefreshButton.ToolTipText = "Reload item"
		RefreshButton.MaskMessage = "Refetching item..."
		RefreshButton.IconCls = "x-fa fa-refresh"
		RefreshButton.Dock = DockArea.right
		RefreshButton.Margins = New ZalvaRen.Wasp.Margin(5)
		ToolBar.Controls.Add(RefreshButton)

		CancelButton = new ZalvaRen.Wasp.WebButton(MyBase.BrowserWindow, Nothing)
		CancelButton.Text = "Cancel"
		CancelButton.ToolTipText = "Cancel"
		CancelButton.IconCls = "x-fa fa-times"
		CancelButton.Dock = DockArea.right
		CancelButton.Margins = New ZalvaRen.Wasp.Margin(5)
		ToolBar.Controls.Add(CancelButton)

		EditButton = new ZalvaRen.Wasp.WebButton(MyBase.BrowserWindow, Nothing)
		EditButton.Text = "Edit"
		EditButton.ToolTipText = "Edit"
		EditButton.MaskMessage = "Fetching item for edit..."
		EditButton.Dock = DockArea.right
		EditButton.Margins = new ZalvaRen.Wasp.Margin(5)
		EditButton.IconCls = "weltavel-icon-actionEdit"
		ToolBar.Controls.Add(EditButton)

		ApplyButton = new ZalvaRen.Wasp.WebButton(MyBase.BrowserWindow, Nothing)
		ApplyButton.Text = "Apply"
		ApplyButton.MaskMessage = "Saving..."
		ApplyButton.Dock = DockArea.right
		ApplyButton.Margins = new ZalvaRen.Wasp.Margin(5)
		ApplyButton.ToolTipText = "Save & keep open"
		ApplyButton.IconCls = "weltavel-icon-actionApply"
		ToolBar.Controls.Add(ApplyButton)

		SaveButton = new ZalvaRen.Wasp.WebButton(MyBase.BrowserWindow, Nothing)
		SaveButton.Text = "Save"
		SaveButton.MaskMessage = "Saving..."
		SaveButton.Dock = DockArea.right
		SaveButton.Margins = new ZalvaRen.Wasp.Margin(5)
		SaveButton.ToolTipText = "Save & close"
		SaveButton.IconCls = "weltavel-icon-actionSave"
		ToolBar.Controls.Add(SaveButton)

		DisplayArea = new ZalvaRen.Wasp.WebContainer(MyBase.BrowserWindow, ZalvaRen.Wasp.LayoutType.vbox)
		DisplayArea.Width= ZalvaRen.Wasp.Width.Percentage(100)
		DisplayArea.Flex = 1
		DisplayArea.Scrollable = True
		Controls.Add(DisplayArea)
	End Sub

#Region " Initialisation "

	''' <summary>
	''' Raised after each successful build, including rebuilds from Edit, Cancel, Refresh and Apply,
	''' so handlers may run several times for one item.
	''' </summary>
	Public Event ObjectInitialised(sender As Object, rItem As CIObject, rMode As DisplayMode)

	''' <summary>
	''' Fetches through GetObjectToDisplay in Update mode, then marks the edit as coming from a
	''' display so Cancel can refetch and show it again.
	''' </summary>
	Public Function InitialiseEdit(rstrObjID As string, rAllowApply As Boolean, rReadonlyValidLinkKey As ValidLinkKey, ByRef rzErr As ErrorInfo) As Integer
		Dim lReturnCode As Integer

		lReturnCode = GetObjectToDisplay(rstrObjID, DisplayMode.Update, mItem, mzLinkedItems, rzErr)
		' Codes of 4 or less are warnings, so loading carries on; the warnings stay in rzErr and
		' come back through the private Initialise's rzErr.RC.
		If lReturnCode > 4 Then Return lReturnCode
		Return Initialise(DisplayMode.Update, rAllowApply, True, rReadonlyValidLinkKey, rzErr)
	End Function ' InitialiseEdit

	Public Function Initialise(rstrObjID As string, reMode As DisplayMode, rAllowApply As Boolean, rReadonlyValidLinkKey As ValidLinkKey, ByRef rzErr As ErrorInfo) As Integer
		Dim lReturnCode As Integer

		lReturnCode = GetObjectToDisplay(rstrObjID, reMode, mItem, mzLinkedItems, rzErr)
		If lReturnCode > 4 Then Return lReturnCode
		Return Initialise(reMode, rAllowApply, False, rReadonlyValidLinkKey, rzErr)
	End Function ' Initialise
#End Region

#Region " Initialise for Create when object already available "
	''' <summary>
	''' For an item built in memory, such as a new one. Nothing is fetched, and the given item and
	''' links are used as they are.
	''' </summary>
	Public Function Initialise(reMode As DisplayMode, rItem As CIObject, rzLinkedItems As LiveObjects, rAllowApply As Boolean, rReadonlyValidLinkKey As ValidLinkKey, ByRef rzErr As ErrorInfo) As Integer

		mItem = rItem
		mzLinkedItems = rzLinkedItems

		Return Initialise(reMode, rAllowApply, False, rReadonlyValidLinkKey, rzErr)

	End Function
#End Region

	Private Function Initialise(reMode As DisplayMode, rAllowApply As Boolean, rEditAfterDisplay As Boolean, rReadonlyValidLinkKey As ValidLinkKey, ByRef rzErr As ErrorInfo) As Integer
		Try
			meMode = reMode
			mblnUpdateOrCreateSuccessful = False
			mAllowApply = rAllowApply
			mEditAfterDisplay = rEditAfterDisplay
			mReadonlyValidLinkKey = rReadonlyValidLinkKey

			' Initialise runs again on each mode switch, so the old form is taken out and disposed
			' rather than stacked under the new one.
			If mzDisplayControl IsNot Nothing Then
				If DisplayArea.Controls.Contains(mzDisplayControl) Then DisplayArea.Controls.Remove(mzDisplayControl)
				mzDisplayControl.Dispose()
			End If
			mzDisplayControl = Nothing

			' There is no exit from the loop, so if several plug-ins support the item, the form
			' from the last one in iteration order is kept.
			For Each lzPlugIn As WeltavelWebPlugIn In gzPlugInManager.PlugIns.Values
				If TypeOf lzPlugIn Is WeltavelWebPlugInItemDisplay Then
					Dim lzDisplayPlugIn = DirectCast(lzPlugIn, WeltavelWebPlugInItemDisplay)
					If lzDisplayPlugIn.IsSupporting(gzSession.User, gzSession.MemberPrivileges, mItem, reMode) Then
						mzDisplayControl = lzDisplayPlugIn.GetNewForm(MyBase.BrowserWindow, mItem, reMode)
					End If
				End If
			Next

			If mzDisplayControl Is Nothing Then mzDisplayControl = new UserControl_ItemDisplayStandard(MyBase.BrowserWindow, True)

			Dim lzCIFields As FieldDefCollection = Nothing
			Dim lzCIRules As FieldRuleCollection = Nothing
			Dim lzCISections As FormSectionCollection = Nothing
			Dim lzCIDisplayItems As FormDisplayItemCollection = Nothing
			Dim lzExtras As String = ""

			' A version takes the CIV field, rule, section and display-item definitions of its
			' type, and any other item takes the CI ones. An item that is not a CIStem fails the
			' DirectCast below and ends in the CWG012 error.
			If TypeOf mItem Is CIVersion Then

				Dim lzVersion As CIVersion = DirectCast(mItem, CIVersion)
				mzCIType = gzSession.Cache.CITypes(lzVersion.CIType)

				' An empty object ID marks an unsaved item: for a type named Disk the title
				' becomes "[New Disk version]", with no coloured spec.
				If lzVersion.CIObjID = "" Then 'new CI
					MyBase.Title = "[New " + mzCIType.Name + " version]"
					HeaderLabel.Html = MyBase.Title
				Else
					MyBase.Title = gzSession.Cache.ResolveObjectReferences(mItem.ToString)
					HeaderLabel.Html = GetColouredObjectSpec(mItem.ToObjectSpec, meMode)
				End If

				lzCIFields = mzCIType.CIVFields
				lzCIRules = mzCIType.CIVFieldRules
				lzCIDisplayItems = mzCIType.CIVDisplayItems
				lzCISections = mzCIType.CIVSections

				lzExtras = "Item Type: " & mzCIType.ObjectID & "(" & mzCIType.Name & ")"
			Else

				Dim lzCI As CIStem = DirectCast(mItem, CIStem)
				mzCIType = gzSession.Cache.CITypes(lzCI.CIType)

				If lzCI.CIObjID = "" Then 'new CI
					MyBase.Title = "[New " + mzCIType.Name + "]"
					HeaderLabel.Html = MyBase.Title
				Else
					MyBase.Title = gzSession.Cache.ResolveObjectReferences(mItem.ToString)
					HeaderLabel.Html = GetColouredObjectSpec(mItem.ToObjectSpec, meMode)
				End If

				lzCIFields = mzCIType.CIFields
				lzCIRules = mzCIType.CIFieldRules
				lzCIDisplayItems = mzCIType.CIDisplayItems
				lzCISections = mzCIType.CISections

				lzExtras = "Item Type: " & mzCIType.ObjectID & "(" & mzCIType.Name & ")"
			End If

			' The form is set up and the buttons are set before Populate. If Populate fails, the
			' form is never added, and the old one is already disposed, so the display area stays
			' empty.
			mzDisplayControl.Initialise(meMode, mItem, lzCIFields, lzCIRules, lzCISections, lzCIDisplayItems, lzExtras, rReadonlyValidLinkKey)

			Initialise_ButtonsAndVariableText()

			Dim lReturnCode = mzDisplayControl.Populate(mzLinkedItems, rzErr)
			If lReturnCode > 4 Then Return lReturnCode

			DisplayArea.Controls.Add(mzDisplayControl)

			' Only in Display mode are live objects queried again before printing or reporting.
			mzDisplayItemActionContextMenu.ReQueryToRefreshLiveObjectsBeforePrintOrReport = meMode = DisplayMode.Display

			RaiseEvent ObjectInitialised(Me, mItem, meMode)

			' Create mode is left out, so only items opened for display or update go on the
			' recent-items list.
			If meMode <> DisplayMode.Create Then gzSession.RecentItemsList.Add(mItem.ObjectID)

			'set focus
			If meMode <> DisplayMode.Display Then mzDisplayControl.SetInitialFocus()

		Catch ex As Exception
			' Any exception becomes a CWG012 error, and the value from AddError is returned as the
			' code.
			Return rzErr.AddError(WeltavelWebGuiError.CWG012(ex))
		End Try

		' Warnings collected while loading or populating come back here as a nonzero code of 4 or
		' less.
		Return rzErr.RC

	End Function ' Initialise

	''' <summary>
	''' Gets the item to display/update from the server, along with all links. For initialising edit, the item is requested for update (ie locked)
	''' </summary>
	Private Shared Function GetObjectToDisplay(rstrObjID As string, rMode As DisplayMode, ByRef rItem As CIObject, ByRef rLinkedItems As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
		' Callers pass mItem and mzLinkedItems by reference, so a failed fetch leaves both as
		' they were and the item on show stays usable.
		Dim lLinkedItems As New LiveObjects

		Dim lItem As CIObject = Nothing
		' Display uses a plain GetCI, and every other mode fetches through GetCIForUpdate. Both
		' also fill the linked-objects collection.
		If rMode = DisplayMode.Display Then
			Dim lReturnCode = gzSession.GetCI(rstrObjID, lItem, rzErr, ge_CIDetail.SimpleWithFields, True, True, lLinkedItems)
			If lReturnCode > 4 Then Return lReturnCode
		Else
			Dim lReturnCode = gzSession.GetCIForUpdate(rstrObjID, lItem, rzErr, ge_CIDetail.SimpleWithFields, True, True, lLinkedItems)
			If lReturnCode > 4 Then Return lReturnCode
		End If

		rItem = lItem
		rLinkedItems = lLinkedItems

		' Returns 0 even when the fetch left warnings in rzErr; callers see them through rzErr
		' later.
		Return 0

	End Function ' GetObjectToDisplay


	Private Sub Initialise_ButtonsAndVariableText()
		Dim lstrObjectOrVersion = ""
		' The label goes into the title suffix, so a version in Update mode gets " - Update
		' Version".
		If TypeOf mItem Is CIVersion Then
			lstrObjectOrVersion = "Version"
		Else
			lstrObjectOrVersion = "Item"
		End If

		Select Case meMode
			Case DisplayMode.Display
				MyBase.Title += " - Display " + lstrObjectOrVersion
				' Edit is shown for a loaded item unless the user's access level is ReadOnly.
				EditButton.Visible = TypeOf mItem Is CIObject AndAlso gzSession.User.AccessLevel <> User.eAccessLevel.ReadOnly

				SaveButton.Visible = False
				ApplyButton.Visible = False
				CancelButton.Visible = False
				RefreshButton.Visible = True

			Case DisplayMode.Create
				MyBase.Title += " - Create " + lstrObjectOrVersion
				EditButton.Visible = False

				SaveButton.Visible = True
				ApplyButton.Visible = mAllowApply
				CancelButton.Visible = True
				CancelButton.MaskMessage = ""
				RefreshButton.Visible = False

			Case DisplayMode.Update
				MyBase.Title += " - Update " + lstrObjectOrVersion
				EditButton.Visible = False

				SaveButton.Visible = True
				ApplyButton.Visible = mAllowApply
				CancelButton.Visible = True
				' The mask appears only when Cancel will refetch the item; a Cancel that just
				' closes needs none.
				If mEditAfterDisplay Then
					CancelButton.MaskMessage = "Refetching item for display..."
				Else
					CancelButton.MaskMessage = ""
				End If

				RefreshButton.Visible = False

		End Select

	End Sub

	''' <summary>
	''' CType maps the two enums by their numeric values, so both enums must keep their members in
	''' the same numeric order.
	''' </summary>
	Protected Function ConvertDisplayMode_FieldControlMode(reDisplayMode As DisplayMode) As FieldControl_Base.FieldControlMode
		Return CType(reDisplayMode, FieldControl_Base.FieldControlMode)
	End Function

	Public ReadOnly Property [Object] As LiveObject
		Get
			Return mItem
		End Get
	End Property

	Public ReadOnly Property Mode As DisplayMode
		Get
			Return meMode
		End Get
	End Property

	''' <summary>
	''' Builds "source - link text - target", and an empty ID shows as &lt;New&gt;. A forward link
	''' whose ForwardText is "contains", from a new item to one that resolves to "Srv01", gives
	''' "&lt;New&gt; - contains - Srv01".
	''' </summary>
	Public Shared Function BuildLinkMenuText(rSession As Session, rzCILink As CILink, zLink As Link) As String
		'NB: Ensure that this format is also used wherever links are displayed.

		Dim lStrSourceID As String = rzCILink.SourceObjectID
		Dim lStrTargetID As String = rzCILink.TargetObjectID

		Dim lStrSource As String = ""
		Dim lStrTarget As String = ""

		If lStrSourceID = "" Then
			lStrSource = "<New>"
		Else
			lStrSource = rSession.Cache.ResolveObjectReferences(rSession.Cache.GetObjectSpec(lStrSourceID).ToString)
		End If

		If lStrTargetID = "" Then
			lStrTarget = "<New>"
		Else
			lStrTarget = rSession.Cache.ResolveObjectReferences(rSession.Cache.GetObjectSpec(lStrTargetID).ToString)
		End If

		Dim lStrTypeText As String = ""
		' Any direction other than Forward uses the backward wording.
		If rzCILink.Direction = ValidLink.Direction.Forward Then
			lStrTypeText = zLink.ForwardText
		Else
			lStrTypeText = zLink.BackwardText
		End If

		Return lStrSource & " - " & lStrTypeText & " - " & lStrTarget

	End Function

#Region " Base Form Buttons "

	''' <summary>
	''' Reloads the same item for update, with the same Apply setting and read-only link key, so one
	''' control moves from display into edit.
	''' </summary>
	Private Sub Edit_Click(sender As Object, e As EventArgs) Handles EditButton.Clicked
		Try
			Dim lzErr As New ErrorInfo
			Dim lReturnCode = InitialiseEdit(mItem.ObjectID, mAllowApply, mReadonlyValidLinkKey, lzErr)
			' Any nonzero code, warnings included, is shown to the user, but the control stays as
			' Initialise left it.
			If lReturnCode > 0 Then Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lzErr)

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub ' Edit_Click

	Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles CancelButton.Clicked
		Try
			' Only an edit that began from Display goes back to Display. A create, or an update
			' opened directly, closes the tab or window holding this control.
			If meMode = DisplayMode.Update AndAlso mEditAfterDisplay Then
				If IsUnsavedChanges() Then
					MyBase.BrowserWindow.ConfirmBox("Unsaved Changes", "Changes have been made, are you sure you want to cancel?", WebBrowserWindow.ConfirmButtons.YesNo, AddressOf ConfirmCancel)
				Else
					CancelEdit()
				End If
			Else
				CloseParentTabOrWindow()
			End If

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub ' Cancel_Click

	''' <summary>
	''' Called back from ConfirmBox; No leaves the edit and its changes as they are.
	''' </summary>
	Private Sub ConfirmCancel(rButton As WebBrowserWindow.ConfirmButton)
		Try
			If rButton = WebBrowserWindow.ConfirmButton.No Then Exit Sub

			CancelEdit()

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' Reloads the item by ID in Display mode, so unsaved edits in the form are dropped and the
	''' stored state is shown.
	''' </summary>
	Private Sub CancelEdit()
		Dim lzErr As New ErrorInfo
		Dim lReturnCode = Initialise(mItem.ObjectID, DisplayMode.Display, mAllowApply, mReadonlyValidLinkKey, lzErr)
		If lReturnCode > 0 Then Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lzErr)
	End Sub

	''' <summary>
	''' Refresh is shown only in Display mode, and it refetches the item and rebuilds the form from
	''' the fresh data.
	''' </summary>
	Private Sub Refresh_Click(sender As Object, e As EventArgs) Handles RefreshButton.Clicked
		Try
			Dim lzErr As New ErrorInfo
			Dim lReturnCode = Initialise(mItem.ObjectID, DisplayMode.Display, mAllowApply, mReadonlyValidLinkKey, lzErr)
			If lReturnCode > 0 Then Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lzErr)

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub ' Refresh_Click

	''' <summary>
	''' Walks up the parent chain to the nearest TabPanel_DisplayItem or Form_DisplayItem and closes
	''' it. If neither is found, nothing happens.
	''' </summary>
	Private Sub CloseParentTabOrWindow()
		Dim lzCurrentControl As WebControl = Me
		While lzCurrentControl.Parent IsNot Nothing
			If TypeOf lzCurrentControl.Parent Is TabPanel_DisplayItem Then
				CType(lzCurrentControl.Parent, TabPanel_DisplayItem).Close()
				Exit Sub
			ElseIf TypeOf lzCurrentControl.Parent Is Form_DisplayItem Then
				CType(lzCurrentControl.Parent, Form_DisplayItem).Close()
				Exit Sub
			End If
			lzCurrentControl = lzCurrentControl.Parent
		End While
	End Sub

	''' <summary>
	''' The menu is rebuilt each time it opens, so it follows the current item and mode. Hiding
	''' entries by index relies on the order that BuildMenu_FromCIObject produces.
	''' </summary>
	Private Sub mnuActions_Click(sender As Object, e As EventArgs) Handles ActionsButton.Before_Dropdown
		Try
			Dim lParentComponent As CIListViewContextMenu.ParentComponent = Nothing
			Select Case meMode
				Case DisplayMode.Create : lParentComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_CICreate
				Case DisplayMode.Update : lParentComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_CIUpdate
				Case DisplayMode.Display : lParentComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_CIDisplay
			End Select

			' build menu
			mzDisplayItemActionContextMenu.BuildMenu_FromCIObject(mItem, lParentComponent)

			' sort out visibility (doesn't work when disabled)
			mzDisplayItemActionContextMenu.Items(0).Visible = False ' List|Menu
			mzDisplayItemActionContextMenu.Items(2).Visible = False ' Report

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

#End Region

#Region " Update & Create "

	Private Enum eReportOutputAction
		Print
		Report
	End Enum

	''' <summary>
	''' In Display mode, or after a successful save, there is never anything unsaved; otherwise the
	''' form decides.
	''' </summary>
	Public Function IsUnsavedChanges() As Boolean
		If meMode = DisplayMode.Display OrElse mblnUpdateOrCreateSuccessful Then Return False
		Return mzDisplayControl.IsChanged
	End Function

	Public Event ObjectCreatedOrUpdated(sender As Object, rItem As CIObject)
	Public Event SavedAndReadyToClose(sender As Object)

	''' <summary>
	''' Saves but does not close itself. Closing is left to whoever handles SavedAndReadyToClose,
	''' and a save code above 4 raises nothing.
	''' </summary>
	Private Sub Save_Click(sender As Object, e As EventArgs) Handles SaveButton.Clicked
		Try
			Dim lReturnCode = UpdateOrCreate(False)
			If lReturnCode > 4 Then Exit Sub
			RaiseEvent SavedAndReadyToClose(Me)
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' After a save, the form is rebuilt in Display mode from the in-memory item without a refetch,
	''' and the flag is false so a later Cancel closes.
	''' </summary>
	Private Sub Apply_Click(sender As Object, e As EventArgs) Handles ApplyButton.Clicked
		Try
			Dim lReturnCode = UpdateOrCreate(False)
			If lReturnCode > 4 Then Exit Sub

			Dim lzErr As New ErrorInfo
			lReturnCode = Initialise(DisplayMode.Display, mAllowApply, False, mReadonlyValidLinkKey, lzErr)
			If lReturnCode > 0 Then Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lzErr)

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub ' Apply_Click

	''' <summary>
	''' Any failure code above 4 becomes 8. The success flag is set only when the save gets through.
	''' </summary>
	Public Function UpdateOrCreate(rblnApplyMode As Boolean) As Integer

		If ValidateAndUpdateCreate(rblnApplyMode) > 4 Then Return 8

		mblnUpdateOrCreateSuccessful = True

		Return 0

	End Function

	Private Function ValidateAndUpdateCreate(rblnApplyMode As Boolean) As Integer

		Dim lstrErr As String = ""
		' Field validation happens first. Its message is shown, and nothing goes to the server
		' when it fails.
		If Not mzDisplayControl.ValidateFields(lstrErr) Then
			MyBase.BrowserWindow.MsgBox("Error", lstrErr)
			Return 8
		End If

		If TypeOf mITem Is CIObject Then
			' With a reason rule in force, a missing reason fails, and so does an empty comment or
			' an empty reason-item list when the rule requires one.
			If mzReasonRule IsNot Nothing Then
				Dim lblnIsError As Boolean
				If mzReasonInfo IsNot Nothing Then
					If (mzReasonRule.IsCommentRequired AndAlso mzReasonInfo.ReasonText = "") OrElse (mzReasonRule.IsCIRequired AndAlso mzReasonInfo.ReasonCIInfos.Count = 0) Then lblnIsError = True
					If Not lblnIsError Then lblnIsError = (mzReasonRule.IsCIRequired AndAlso mzReasonInfo.ReasonCIInfos.Count = 0)
				Else
					lblnIsError = True
				End If
				If lblnIsError Then
					MyBase.BrowserWindow.MsgBox("Error", "A reason is required for this action")
					Return 8
				End If
			End If
		End If

		Dim lReturnCode As Integer = 0
		Dim lzErr As New ErrorInfo
		' Any mode other than Create or Update skips the server call, and lReturnCode stays 0.
		Select Case meMode
			Case DisplayMode.Create
				lReturnCode = WeltavelCommonFunctions.CreateItem(MyBase.BrowserWindow, mItem, mzReasonInfo, lzErr)

			Case DisplayMode.Update
				lReturnCode = WeltavelCommonFunctions.UpdateItem(MyBase.BrowserWindow, mItem, mzReasonInfo, lzErr)
		End Select

		If lzErr.RC > 0 Then
			' A code of 1 counts as information. A save notice is shown only when message CIS035I
			' is among the returned errors.
			If lzErr.RC = 1 Then
				Dim lblnNotificationSent As Boolean = False
				For Each lzError As WeltavelError In lzErr.Errors
					If lzError.MessageID = "CIS035I" Then
						lblnNotificationSent = True
						Exit For
					End If
				Next

				Dim lstrMessage = ""
				Select Case True
					Case TypeOf mItem Is CIStem
						lstrMessage = String.Format("{0} saved", DirectCast(mItem, CIStem).CIName)
					Case TypeOf mItem Is CIVersion
						lstrMessage = String.Format("{0} saved", DirectCast(mItem, CIVersion).CIVersionName)
				End Select

				If lblnNotificationSent Then MyBase.BrowserWindow.MsgBox("Item created", String.Format("{0}{1}successfully created", gzSession.Cache.ResolveObjectReferences(mItem.ToString), vbCrLf))
			Else
				' Codes of 2 to 4 show the error dialog but fall through, so the item still counts
				' as saved.
				Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lzErr)
			End If
			' Returns the code from CreateItem or UpdateItem, not lzErr.RC, and
			' ObjectCreatedOrUpdated is not raised.
			If lzErr.RC > 4 Then Return lReturnCode
		End If

		RaiseEvent ObjectCreatedOrUpdated(Me, mItem)

		Return lReturnCode
	End Function

#End Region

#Region "IUpdateHandler"

	''' <summary>
	''' Called with changes to any object. Changes to other objects go to the form, which may show
	''' them as linked items.
	''' </summary>
	Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As string, rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
		Dim lzAffectedCI As CIObject

		If mItem Is Nothing Then Exit Sub

		' This reads as (ID = rstrObjID) = False, so it is true when the changed object is not
		' this item.
		If mItem.ObjectID = rstrObjID = False Then
			mzDisplayControl.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
			Exit Sub
		End If

		' A delete closes the panel. The update branch below cannot also run, because it checks
		' for Update.
		If reAction = ObjectAction.Delete Then
			MyBase.Close()
		End If

		' Only Display mode takes in outside updates. The new object replaces mItem and the form
		' is refreshed in place; in Create or Update mode, outside changes to this item are
		' ignored.
		If reAction = ObjectAction.Update AndAlso meMode = DisplayMode.Display Then
			lzAffectedCI = rzAffectedObject

			mItem = lzAffectedCI
			MyBase.Title = gzSession.Cache.ResolveObjectReferences(mItem.ToString) + " - Display Item"
			HeaderLabel.Html = GetColouredObjectSpec(mItem.ToObjectSpec, DisplayMode.Display)

			Dim lzErr As New ErrorInfo
			Dim lReturnCode = mzDisplayControl.UpdateObject(mItem, lzErr)
			If lReturnCode > 0 Then Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lzErr)
			Exit Sub
		End If

	End Sub

#End Region

	''' <summary>
	''' WithEvents lets the Handles clauses above bind to these buttons when InitializeComponent
	''' assigns them, and a reassignment moves the handlers to the new instance.
	''' </summary>
	Friend WithEvents EditButton As Wasp.WebButton
	Friend WithEvents CancelButton As Wasp.WebButton
	Friend WithEvents ApplyButton As Wasp.WebButton
	Friend WithEvents SaveButton As Wasp.WebButton
	Friend WithEvents RefreshButton As Wasp.WebButton

	Friend WithEvents ActionsButton As Wasp.WebButton

	Friend WithEvents ToolBar As WebToolbar
	Friend WithEvents HeaderLabel As WebHTMLArea
	Friend WithEvents DisplayArea As WebContainer
End Class
