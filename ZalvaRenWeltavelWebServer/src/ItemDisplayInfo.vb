' Builds a web form that shows a live object's fields in collapsible sections, in create, update
' or display mode. UserControl_ItemDisplayBase.Initialise first builds one shared ItemDisplayInfo
' holding the mode, definitions, object, expression evaluator and group list. The standard
' subclass's Populate then creates one section control per form section and registers each with
' that ItemDisplayInfo. Each section lays its display items out as single-field or multi-field
' rows. Validatable field controls added through AddFieldControl have their change events wired to
' ItemDisplayInfo, so any edit reruns cross-field checks across every section. Validation, change
' detection and update notifications pass down the same ItemDisplayInfo, section, field control
' chain, so Initialise must run before Populate.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common.FormDisplayItem

''' <summary>
''' Carries the field type, definition and object description of a field that could not be
''' displayed; Populate catches it and turns it into error CWG032.
''' </summary>
Public Class ItemDisplayFieldException : Inherits Exception
	Public FieldType As String
	Public FieldDef As FieldDef
	Public ObjectDesc As String

	Public Sub New(rFieldType As String, rFieldDef As FieldDef, rObjectDesc As String)
		FieldType = rFieldType
		FieldDef = rFieldDef
		ObjectDesc = rObjectDesc
	End Sub
End Class


Public Class ItemDisplayInfo
	Public Const MAX_CALCULATION_ITERATIONS = 25					'Max times FieldRules are run in order to cater for calculations with multiple levels of dependency

	Public Mode As DisplayMode									'Which mode the card is displayed in.
	Public DisplayItems As FormDisplayItemCollection
	Public FieldDefs As FieldDefCollection
	Public FieldRules As FieldRuleCollection
	Public Sections As FormSectionCollection
	Public [Object] As LiveObject
	Public ObjectDescription As String
	Public Evaluator As ExpressionEvaluator
	Public GroupsAndUserMembers As GroupMemberListCollection
	Public LinkedItems As LiveObjects
	Public ReadonlyValidLinkKey As ValidLinkKey
	''' <summary>
	''' Owned here: ClearAllControls disposes every section control in this list before emptying it.
	''' </summary>
	Private mzSectionControls As List(Of UserControl_ItemDisplaySection)

	Public Sub New(rMode As DisplayMode, rDisplayItems As FormDisplayItemCollection, rFieldDefs As FieldDefCollection, rFieldRules As FieldRuleCollection, rSections As FormSectionCollection, rObject As LiveObject, rObjectDescription As String, rEvaluator As ExpressionEvaluator, rGroupsAndUserMembers As GroupMemberListCollection, rReadonlyValidLinkKey As ValidLinkKey)
		mzSectionControls = New List(Of UserControl_ItemDisplaySection)
		Mode = rMode
		DisplayItems = rDisplayItems
		FieldDefs = rFieldDefs
		FieldRules = rFieldRules
		Sections = rSections
		[Object] = rObject
		ObjectDescription = rObjectDescription
		Evaluator = rEvaluator
		GroupsAndUserMembers = rGroupsAndUserMembers
		ReadonlyValidLinkKey = rReadonlyValidLinkKey
	End Sub

	''' <summary>
	''' Returns an empty collection rather than Nothing when no object is loaded, so hide rules and
	''' calculations can still be evaluated.
	''' </summary>
	Public Function GetFields() As FieldDataCollection
		If [Object] Is Nothing Then Return New FieldDataCollection
		Return [Object].Fields
	End Function

	Public Function GetLinkSets() As LinkSetCollection
		If [Object] Is Nothing Then Return New LinkSetCollection
		Return [Object].LinkSets
	End Function

	''' <summary>
	''' The enum conversion goes by underlying value, so DisplayMode and FieldControlMode must keep
	''' matching numeric values for the same modes.
	''' </summary>
	Public ReadOnly Property FieldControlMode As FieldControl_Base.FieldControlMode
		Get
			Return CType(Mode, FieldControl_Base.FieldControlMode)
		End Get
	End Property

	Public ReadOnly Property SectionControlList As IReadOnlyList(Of UserControl_ItemDisplaySection)
		Get
			Return mzSectionControls
		End Get
	End Property

	Public Sub AddSectionControl(rControl As UserControl_ItemDisplaySection)
		mzSectionControls.Add(rControl)
	End Sub

	''' <summary>
	''' Each section first drops its FieldChanged subscriptions, then is disposed; the list is
	''' emptied so the next Populate starts from no sections.
	''' </summary>
	Public Sub ClearAllControls()
		'Remove section display controls
		For Each SectionControl In mzSectionControls
			SectionControl.ClearAllControls()
			SectionControl.Dispose()
		Next

		mzSectionControls.Clear()
	End Sub

	''' <summary>
	''' Repeats full passes because a calculated field may depend on another calculated field that
	''' only settles on a later pass. For example, a chain of three dependent fields can need three
	''' changing passes plus one quiet pass, so four iterations. After 25 passes the loop stops
	''' silently and raises no error.
	''' </summary>
	Public Sub CrossFieldCheckAllControls()
		Dim blnChanged As Boolean = True
		Dim lngIterationCount As Integer = 0
		Do While blnChanged

			lngIterationCount += 1
			If lngIterationCount > MAX_CALCULATION_ITERATIONS Then Exit Sub

			blnChanged = False
			For Each SectionControl In mzSectionControls
				' Uses Or rather than OrElse so every section is still checked on each pass, even
				' after an earlier one has reported a change.
				blnChanged = blnChanged Or SectionControl.CrossFieldCheckAllControls()
			Next
		Loop
	End Sub

	''' <summary>
	''' Matches the FieldChanged event signature; sections attach it in AddFieldControl, so each
	''' value change reruns the whole cross-field loop.
	''' </summary>
	Public Sub ControlValueUpdated(sender As IValidateControl, e As FieldEventArgs)
		CrossFieldCheckAllControls()
	End Sub

	''' <summary>
	''' Flattens the validatable controls of all sections, in the order the sections were added.
	''' </summary>
	Public Function GetValidatableControlList() As IReadOnlyList(Of IValidateControl)
		Dim controlList As New List(Of IValidateControl)
		For Each SectionControl In mzSectionControls
			controlList.AddRange(SectionControl.GetValidatableControlList())
		Next

		Return controlList
	End Function
End Class




''' <summary>
''' Lays several display items side by side in an hbox, with one FieldControl per item.
''' </summary>
Public Class MultipleFieldControl
	Inherits WebContainer

	Public Sub New(rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, LayoutType.hbox)
		InitializeComponent()
	End Sub

	Private Sub InitializeComponent()
	End Sub

	Public Sub New(rBrowserWindow As WebBrowserWindow, rFdiList As List(Of ZalvaRen.Weltavel.Common.FormDisplayItem), rSection As FormSection, rItemDisplayInfo As ItemDisplayInfo, rSectionControl As UserControl_ItemDisplaySection)
		Me.New(rBrowserWindow)

		For Idx As Integer = 0 To rFdiList.Count - 1
			Dim UC As New FieldControl(BrowserWindow, rFdiList(Idx), rSection, rItemDisplayInfo, rSectionControl)
			Controls.Add(UC)
		Next
	End Sub

End Class


Public Class UserControl_ItemDisplayBase
	Inherits WebContainer
	Implements IUpdateHandler

	Private mItemDisplayInfo As ItemDisplayInfo

	Protected Sub New(rBrowserWindow As WebBrowserWindow, Optional rLayout As LayoutType = LayoutType.vbox)
		MyBase.New(rBrowserWindow, rLayout)
		InitializeComponent()
	End Sub

	Private Sub InitializeComponent()
	End Sub

	''' <summary>
	''' Builds the token table the evaluator uses: $MODE$ becomes CREATE, UPDATE or DISPLAY; for a
	''' CIObject, $ITEM-TYPE-HAS-PARENT$ is True or False, depending on whether an owning parent
	''' valid link exists for its type. Group membership is loaded only in Create and Update modes.
	''' </summary>
	Public Sub Initialise(rMode As DisplayMode, rObject As LiveObject, rFieldDefs As FieldDefCollection, rFieldRules As FieldRuleCollection, rSections As FormSectionCollection, rDisplayItems As FormDisplayItemCollection, rObjectDesc As String, rReadonlyValidLinkKey As ValidLinkKey)
		Dim StringTable As New StringCollection

		Select Case rMode
			Case DisplayMode.Create : StringTable.Add("CREATE", "$MODE$")
			Case DisplayMode.Update : StringTable.Add("UPDATE", "$MODE$")
			Case DisplayMode.Display : StringTable.Add("DISPLAY", "$MODE$")
		End Select

		If TypeOf rObject Is CIObject Then
			Dim blnItemTypeHasParent = (gzSession.Cache.ValidLinks.FindOwningParentValidLinkForItemType(CType(rObject, CIObject).CIType, gzSession.Cache) IsNot Nothing)
			StringTable.Add(blnItemTypeHasParent.ToString, "$ITEM-TYPE-HAS-PARENT$")
		End If

		Dim GroupsAndUserMembers As GroupMemberListCollection = Nothing
		If rMode = DisplayMode.Create OrElse rMode = DisplayMode.Update Then
			Dim zErr As New ErrorInfo
			' A non-zero return shows the error modally but does not stop initialisation, so
			' GroupsAndUserMembers can remain Nothing even in edit modes.
			Dim lngRC As Integer = gzSession.GetGroupsAndUserMembers(GroupsAndUserMembers, zErr)
			If lngRC > 0 Then
				Form_ErrorDisplay.DisplayModal(BrowserWindow, zErr)
			End If
		End If

        Dim zEvaluator As New ExpressionEvaluator(gzSession.WeltavelDb.WorkingCalendar, gzSession.User, StringTable)
        mItemDisplayInfo = New ItemDisplayInfo(rMode, rDisplayItems, rFieldDefs, rFieldRules, rSections, rObject, rObjectDesc, zEvaluator, GroupsAndUserMembers, rReadonlyValidLinkKey)
    End Sub


    Protected ReadOnly Property ItemDisplayInfo As ItemDisplayInfo
        Get
            Return mItemDisplayInfo
        End Get
    End Property

    ''' <summary>
    ''' These base members throw, so every concrete display control has to override them.
    ''' </summary>
    Public Overridable Sub SetInitialFocus()
        Throw New NotImplementedException
    End Sub

    Public Overridable Function Populate(rzLinkedItems As LiveObjects, rzErr As ErrorInfo) As Integer
        Throw New NotImplementedException
    End Function

    Public Overridable ReadOnly Property IsExpandableWidth As Boolean
        Get
            Throw New NotImplementedException
        End Get
    End Property

    ''' <summary>
    ''' Missing mandatory values take priority. Because of the ElseIf, an incomplete control is not
    ''' also tested for validation text, and the mandatory message wins over the invalid-value one.
    ''' With no validatable controls, the method returns True.
    ''' </summary>
    Public Overridable Function ValidateFields(ByRef rstrMessage As String) As Boolean
        Dim blnAllMandatoryFieldsCompleted As Boolean = True
        Dim blnAllFieldsConform As Boolean = True
        For Each Control In mItemDisplayInfo.GetValidatableControlList()
            If Control.IsMandatoryFieldCompleted = False Then
                blnAllMandatoryFieldsCompleted = False
            ElseIf Control.ValidationText <> "" Then
                blnAllFieldsConform = False
            End If
        Next

        If blnAllMandatoryFieldsCompleted = False Then
            rstrMessage = "One or more mandatory fields have not been completed"
            Return False
        End If

        If blnAllFieldsConform = False Then
            rstrMessage = "One or more fields has an invalid value"
            Return False
        End If

        Return True
    End Function

	''' <summary>
	''' Returns at the first changed control, without checking the rest.
	''' </summary>
	Public Function IsChanged() As Boolean
		For Each Control In Me.ItemDisplayInfo.GetValidatableControlList()
			If Control.IsChanged Then Return True
		Next

		Return False

	End Function


	''' <summary>
	''' Swaps in the new object and rebuilds everything. Linked items are passed as Nothing, so
	''' Populate starts a fresh collection and refetches the link targets.
	''' </summary>
	Public Function UpdateObject(rzUpdatedObject As LiveObject, rzErr As ErrorInfo) As Integer

        mItemDisplayInfo.Object = rzUpdatedObject
        Return Populate(Nothing, rzErr)

    End Function

    Public Overridable Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        Throw New NotImplementedException
    End Sub

End Class





''' <summary>
''' One collapsible form section. It owns the field controls registered through AddFieldControl and
''' relays cross-field checks, validation lists, focus and update notifications to them.
''' </summary>
Public Class UserControl_ItemDisplaySection
	Inherits WebPanel
	Implements IUpdateHandler

	Private mItemDisplayInfo As ItemDisplayInfo
	Private mSection As FormSection
	Private mFieldControls As List(Of FieldControl) = New List(Of FieldControl)

	Public NavBarButton As WebButton

	Public Const MINIMUM_WIDTH = 600				'Only set in display.Browse mode

	Public Sub New(rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, LayoutType.vbox)
		InitializeComponent()
	End Sub

	Private Sub InitializeComponent()
		IsCollapsible = CollapsibleDirection.top
		BackColour = Theme.GetThemeColor(Theme.ThemeElement.LightBackground)
		UI = "panel-section"
		Border = True
		Margins = New Margin(5)
	End Sub


	''' <summary>
	''' Groups consecutive display items into lines. An item whose DisplayOnNewLine is anything
	''' other than FalseValue starts a new line; a FalseValue item joins the current one. For
	''' example, A (new line), B (false), C (false), D (new line) gives [A, B, C] and [D].
	''' </summary>
	Public Sub Initialise(rSection As FormSection, rItemDisplayInfo As ItemDisplayInfo)

		mSection = rSection
		mItemDisplayInfo = rItemDisplayInfo

		HeaderText = mSection.Name
		If mSection.Description <> "" Then HeaderText &= " - " & mSection.Description


		'Firstly run through the FDI's and join together into lists those which are to be displayed on the same line

		Dim AllLineLists As New List(Of List(Of FormDisplayItem))
		Dim CurrentLineList As New List(Of FormDisplayItem)

		For Each FDI As FormDisplayItem In mItemDisplayInfo.DisplayItems.Find(mSection.ID)
			If FDI.DisplayOnNewLine = InheritableBoolean.FalseValue Then
				CurrentLineList.Add(FDI)
			Else
				' The count check stops an empty list being stored when the very first item starts
				' a new line.
				If CurrentLineList.Count > 0 Then
					AllLineLists.Add(CurrentLineList)
					CurrentLineList = New List(Of FormDisplayItem)
				End If

				CurrentLineList.Add(FDI)
			End If

		Next

		' Flushes the last line, which the loop never closes itself.
		If CurrentLineList.Count > 0 Then AllLineLists.Add(CurrentLineList)


		'Now display the fields
		For Each DisplayItems In AllLineLists
			' A one-item line gets a plain FieldControl; longer lines are wrapped in a
			' MultipleFieldControl.
			If DisplayItems.Count = 1 Then
				Dim FC As New FieldControl(BrowserWindow, DisplayItems(0), mSection, mItemDisplayInfo, Me)
				Controls.Add(FC)
			Else
				Dim MultipleFieldsOnLine As New MultipleFieldControl(BrowserWindow, DisplayItems, mSection, mItemDisplayInfo, Me)
				Controls.Add(MultipleFieldsOnLine)
			End If
		Next

		' Collapses unless ShowExpanded is exactly TrueValue, so both false and inherited settings
		' start collapsed.
		If mSection.ShowExpanded <> FormDisplayItem.InheritableBoolean.TrueValue Then Collapse()

	End Sub


	Public ReadOnly Property Section As FormSection
		Get
			Return mSection
		End Get
	End Property


	Public ReadOnly Property FieldControls As IReadOnlyList(Of FieldControl)
		Get
			Return mFieldControls
		End Get
	End Property


	Public Property HeaderText As String
		Get
			Return Title
		End Get
		Set(value As String)
			Title = value
		End Set
	End Property

	Public Sub Toggle()
		If IsCollapsed Then Expand() Else Collapse()
	End Sub

	Public Sub Collapse()
		If IsCollapsed Then Exit Sub
		IsCollapsed = True
	End Sub

	Public Sub Expand()
		If IsExpanded() Then Exit Sub
		IsCollapsed = False
	End Sub


	Public Function IsExpanded() As Boolean
		Return Not IsCollapsed
	End Function


	Public Sub ClearAllControls()
		'Remove all the field controls

		For Each fc In mFieldControls
			' RemoveHandler has to name the same ItemDisplayInfo method that AddFieldControl used,
			' otherwise the subscription stays attached.
			If TypeOf fc.Control Is IValidateControl Then RemoveHandler CType(fc.Control, IValidateControl).FieldChanged, AddressOf mItemDisplayInfo.ControlValueUpdated
		Next

		mFieldControls.Clear()

	End Sub


	Public Sub AddFieldControl(rControl As FieldControl)

		mFieldControls.Add(rControl)

		' Only IValidateControl fields raise FieldChanged, so only they are wired into the
		' cross-field recalculation.
		If TypeOf rControl.Control Is IValidateControl Then
			AddHandler CType(rControl.Control, IValidateControl).FieldChanged, AddressOf mItemDisplayInfo.ControlValueUpdated
		End If

	End Sub

	''' <summary>
	''' With rEditableField True, read-only fields are skipped; with False, the first validatable
	''' field is taken. The Boolean result lets the caller stop at the first section that took
	''' focus.
	''' </summary>
	Public Function FocusOnFirstField(rEditableField As Boolean) As Boolean
		For Each FC In mFieldControls
			If TypeOf FC.Control Is IValidateControl Then
				If rEditableField = False OrElse CType(FC.Control, IValidateControl).IsReadOnly = False Then
					FC.Control.Focus()
					Return True
				End If
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' Evaluates the section's hide rule against the current field values and shows or hides both
	''' the section and its nav button. It then passes the hidden flag to each field control and
	''' runs each validatable control's own cross-field checks. It returns True if any of them
	''' changed something, which drives another outer pass.
	''' </summary>
	Public Function CrossFieldCheckAllControls() As Boolean

		'Check the Hide From Form if required.
		Dim blnHideFromForm = Section.IsHideFromForm(mItemDisplayInfo.Evaluator, mItemDisplayInfo.FieldDefs, mItemDisplayInfo.GetFields)
		Visible = Not blnHideFromForm
		If NavBarButton IsNot Nothing Then NavBarButton.Visible = Not blnHideFromForm

		Dim zabolChanges As Boolean = False
		For Each FC As FieldControl In mFieldControls
            FC.CheckWhetherToHide(blnHideFromForm)

            Dim VC = TryCast(FC.Control, IValidateControl)
            If VC Is Nothing Then
            Else
                ' Or keeps every control's checks running on each pass, even after one has already
                ' reported a change.
                zabolChanges = zabolChanges Or VC.DoCrossFieldChecks()
            End If

        Next

        Return zabolChanges
	End Function

	''' <summary>
	''' Same hide evaluation as above, but it leaves the nav button and field controls unchanged.
	''' </summary>
	Public Function CheckWhetherToHide() As Boolean
		Dim blnHideFromForm = mSection.IsHideFromForm(mItemDisplayInfo.Evaluator, mItemDisplayInfo.FieldDefs, mItemDisplayInfo.GetFields)
		Visible = Not blnHideFromForm
		Return blnHideFromForm
	End Function


	Public Function GetValidatableControlList() As IReadOnlyList(Of IValidateControl)
		Dim controlList As New List(Of IValidateControl)

		For Each FC In mFieldControls
			If TypeOf FC.Control Is IValidateControl Then
				controlList.Add(CType(FC.Control, IValidateControl))
			End If
		Next

		Return controlList
	End Function


	''' <summary>
	''' Forwards the object update to field controls that themselves handle updates; fields whose
	''' Control is Nothing are skipped.
	''' </summary>
	Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler

		For Each FC In mFieldControls
			If FC.Control Is Nothing = False Then
				If TypeOf FC.Control Is IUpdateHandler Then
					CType(FC.Control, IUpdateHandler).UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
				End If
			End If
		Next

	End Sub

End Class

Public Class UserControl_ItemDisplayStandard
	Inherits UserControl_ItemDisplayBase

	Public Const SCROLLBAR_WIDTH = 20				'Width as a percentage of the standard browser size

	Private mblnDisplayNavBar As Boolean = True

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        InitializeComponent()
    End Sub

    Friend WithEvents pnlDetails As WebContainer


	Private Sub InitializeComponent()
		Scrollable = True		'For compatibility with mobile interface- works for desktop interface too.
		Align = LayoutAlign.Center

		pnlDetails = New WebContainer(BrowserWindow, LayoutType.vbox)
		pnlDetails.Align = LayoutAlign.begin
		Controls.Add(pnlDetails)

	End Sub


    Public Sub New(rBrowserWindow As WebBrowserWindow, rblnDisplayNavBar As Boolean)
        Me.New(rBrowserWindow)
        mblnDisplayNavBar = rblnDisplayNavBar
    End Sub

    ''' <summary>
    ''' Order matters: the linked items are stored, the old panel and sections are cleared, missing
    ''' link targets are fetched, then one section per FormSection is built and registered, and
    ''' cross-field checks run last. A fetch result above 4 aborts the rebuild; anything else
    ''' continues.
    ''' </summary>
    Public Overrides Function Populate(rzLinkedItems As LiveObjects, rzErr As ErrorInfo) As Integer
		Try
			ItemDisplayInfo.LinkedItems = rzLinkedItems

			pnlDetails.Controls.Clear()
            ItemDisplayInfo.ClearAllControls()

            'If the card has been passed containing linkSets for which none of the other linked tables exist, we need to request the other tables
            If TypeOf ItemDisplayInfo.Object Is CIObject Then
                Dim lngRC = GetItemsNeededByLinkedItems(CType(ItemDisplayInfo.Object, CIObject), ItemDisplayInfo.LinkedItems, rzErr)
                If lngRC > 4 Then Return lngRC
            End If

            For Each Section As FormSection In ItemDisplayInfo.Sections

                'Firstly, create a new section control and link it to the section card item
                Dim SectionControl As New UserControl_ItemDisplaySection(BrowserWindow)
				SectionControl.Initialise(Section, ItemDisplayInfo)

				'Add it to the display panel
				pnlDetails.Controls.Add(SectionControl)

				ItemDisplayInfo.AddSectionControl(SectionControl)

			Next

			' Runs only after every section exists, because hide rules and calculations can read
			' fields in other sections.
			ItemDisplayInfo.CrossFieldCheckAllControls()

			Return rzErr.RC

		Catch ex As ItemDisplayFieldException
			Return rzErr.AddError(WeltavelWebGuiError.CWG032(ex))
		End Try
	End Function

	''' <summary>
	''' Casts every child of pnlDetails to a section, which relies on Populate adding only section
	''' controls there.
	''' </summary>
	Private Function GetSections() As List(Of UserControl_ItemDisplaySection)
		Dim oList As New List(Of UserControl_ItemDisplaySection)
		For Each c As WebControl In pnlDetails.Controls
			Dim S As UserControl_ItemDisplaySection = c
			oList.Add(S)
		Next
		Return oList
	End Function


	''' <summary>
	''' Finds which link targets the form will show and fetches the ones not yet loaded. Valid link
	''' keys with LinkVisibility set are looked up as composite-master or standard-item pairs, then
	''' matched in "CIType|ValidLinkKey" form. Because the LinkedItems field is passed ByRef, a
	''' collection created here is stored back on ItemDisplayInfo.
	''' </summary>
	Private Function GetItemsNeededByLinkedItems(rzCI As CIObject, ByRef rzLinkedItems As LiveObjects, rzErr As ErrorInfo) As Integer
		Dim zLinkedTargetTables As New LiveObjects

		If rzLinkedItems Is Nothing Then rzLinkedItems = New LiveObjects

		Dim ValidLinkKeys As New KeyList
		If rzCI.ObjType = CIObject.CIObjectType.Composite Then
			ValidLinkKeys = gzSession.Cache.CITypes(rzCI.CIType).GetTYP_VLK_Pairs_WithControlFormatSetting(ge_BasicObjectType.CompositeMaster, ControlFormatSettings_ValidLink.LinkVisibility)
		Else
			ValidLinkKeys = gzSession.Cache.CITypes(rzCI.CIType).GetTYP_VLK_Pairs_WithControlFormatSetting(ge_BasicObjectType.StandardItem, ControlFormatSettings_ValidLink.LinkVisibility)
		End If

		'Get a list of the target tables for the linkSets to be displayed
		Dim TargetTableIDs As New KeyList
		For Each LS As LinkSet In rzCI.LinkSets
			Dim VariOTypVlkKey As String = rzCI.CIType & "|" & LS.ValidLinkKey.ToString
			If ValidLinkKeys.Exists(VariOTypVlkKey) Then
				For Each Link As CILinkData In LS.CILinks
					TargetTableIDs.AddIfNotPresent(Link.CILink.TargetObjectID)
				Next
			End If
		Next


		' Only the Additions from this comparison are requested. For example, if visible links
		' target X and Y and X is already loaded, only Y is fetched.
		Dim Cmp As StringsListComparisonResults = rzLinkedItems.KeyList.Compare(TargetTableIDs)

		If Cmp.Additions.Count = 0 Then Return 0

		' Request any extra items from the database
		Dim replRC = gzSession.GetItems(Cmp.Additions.ToKeylist, ge_CIDetail.SimpleWithFields, ge_CIDetail.SimpleWithFields, ge_CIDetail.SimpleWithFields, zLinkedTargetTables, Nothing, rzErr)
		' A result from 1 to 4 shows the error but still adds whatever items came back; only
		' results above 4 abort.
		If replRC > 0 Then
			Form_ErrorDisplay.DisplayModal(BrowserWindow, rzErr)
			If replRC > 4 Then Return rzErr.RC
		End If

		'Add them to the recordset
		rzLinkedItems.Add(zLinkedTargetTables)

		Return 0
	End Function


	''' <summary>
	''' In Display mode the first validatable field of the first qualifying section gets focus; in
	''' the other modes only an editable field qualifies.
	''' </summary>
	Public Overrides Sub SetInitialFocus()
		'Set focus on the first field on the first section
		'Get the first section
		For Each SectionControl In GetSections()
			If SectionControl.FocusOnFirstField(ItemDisplayInfo.Mode <> DisplayMode.Display) Then Exit For
		Next

	End Sub

	''' <summary>
	''' Relays the update to each section in pnlDetails, and each section passes it on to its own
	''' field controls.
	''' </summary>
	Public Overrides Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject)
		'Pass the update to any sub-controls

		For Each SectionControl In pnlDetails.Controls
			If TypeOf (SectionControl) Is IUpdateHandler Then
				CType(SectionControl, IUpdateHandler).UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
			End If
		Next

	End Sub

End Class
