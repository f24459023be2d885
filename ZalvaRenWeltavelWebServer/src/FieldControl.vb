' Builds one labelled row of an item form: an optional title label followed by an input control
' whose kind is picked from the form display item and, for data fields, from the field
' definition's type. The main constructor lays out the label, asks GetInitialisedControl for the
' control, applies spacing and then registers the row with its section control. Field controls are
' set up by InitialiseField, which supplies the field's rule and data, using defaults where either
' is absent. CheckWhetherToHide is called separately with the section's hidden state and
' recomputes the row's visibility.
Imports ZalvaRen.Weltavel.Common

Public Class FieldControl
    Inherits Wasp.WebContainer

    Public Const ERROR_MARGIN As Integer = 15
    Public Const DEFAULT_TITLE_WIDTH As Integer = 150
    Public Const DEFAULT_PIXELS_BEFORE_TITLE As Integer = 5
    Public Const DEFAULT_PIXELS_BEFORE_CONTROL As Integer = 5
    Public Const TITLE_TOP_MARGIN As Integer = 6  'include to give extra space on label control so cursor in edit controls doesn't look like cursor in label
    Public Const TITLE_BOTTOM_MARGIN As Integer = 3  'include to give extra space on label control so cursor in edit controls doesn't look like cursor in label
    Public Const CONTROL_TOP_MARGIN As Integer = 3
    Public Const CONTROL_BOTTOM_MARGIN As Integer = 3

    Private mItemDisplayInfo As ItemDisplayInfo
    Private mFdi As FormDisplayItem
    Private mSection As FormSection
    Private mSectionControl As UserControl_ItemDisplaySection

    Private mControl As Wasp.WebControl
    Private mValidationMsg As String

    ''' <summary>
    ''' The hbox layout places the title label and the input control side by side, in the order they
    ''' are added.
    ''' </summary>
    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow, Wasp.LayoutType.hbox)

        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        MyBase.Margins = New Wasp.Margin(3)
    End Sub

    ''' <summary>
    ''' Order matters: the label is added before the control so it sits to its left, and the row is
    ''' registered with the section only after both children exist.
    ''' </summary>
    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rFdi As FormDisplayItem, ByVal rSection As FormSection, ByVal rItemDisplayInfo As ItemDisplayInfo, ByVal rSectionControl As UserControl_ItemDisplaySection)
        Me.New(rBrowserWindow)
        mFdi = rFdi
        mSection = rSection
        mItemDisplayInfo = rItemDisplayInfo
        mSectionControl = rSectionControl

        Dim titleWidth As Integer = 0

        ' A LabelWidth of 0 suppresses the label, -2 selects DEFAULT_TITLE_WIDTH, and any other
        ' negative value is clamped to 0.
        If mFdi.LabelWidth <> 0 Then  'ie show label
            Dim zTitle As New Wasp.WebLabel(MyBase.BrowserWindow, False)
            zTitle.Html = mFdi.DisplayItemLabelTextOrLabelText
            zTitle.Margins = New Wasp.Margin(0, 5, 0, 0)
            Dim titleTextWidth As Integer = DEFAULT_TITLE_WIDTH
            If mFdi.LabelWidth <> -2 Then
                titleTextWidth = Math.Max(mFdi.LabelWidth, 0)
            End If
            ' The width in use is scaled by 1.17 and then rounded, so a LabelWidth of 100 gives
            ' 100 * 1.17 = 117 pixels; the default of 150 is scaled in the same way.
            zTitle.Width = Wasp.Width.Absolute(CInt(titleTextWidth * 1.17F)) 'all sizes in pixels for consistency
            Dim pixelsBeforeTitle As Integer = DEFAULT_PIXELS_BEFORE_TITLE
            ' A -2 keeps the unscaled default of 5 pixels, while a custom value is clamped at 0
            ' and scaled, so a value of 10 gives CInt(11.7) = 12 pixels.
            If mFdi.PixelsBeforeLabel <> -2 Then
                pixelsBeforeTitle = CInt(Math.Max(mFdi.PixelsBeforeLabel, 0) * 1.17F)
            End If
            zTitle.Margins = New Wasp.Margin(pixelsBeforeTitle, TITLE_TOP_MARGIN, 0, TITLE_BOTTOM_MARGIN)
            titleWidth = pixelsBeforeTitle + titleTextWidth
            zTitle.ToolTipText = mFdi.HelpText
            MyBase.Controls.Add(zTitle)
        End If

        mControl = Me.GetInitialisedControl()
        Dim pixelsBeforeControl As Integer = DEFAULT_PIXELS_BEFORE_CONTROL
        ' This uses the same -2 default and 1.17 scaling rule as the label offset.
        If mFdi.PixelsBeforeControl <> -2 Then
            pixelsBeforeControl = CInt(Math.Max(mFdi.PixelsBeforeControl, 0) * 1.17F)
        End If
        ' mControl is Nothing when the display item type matches none of the cases in
        ' GetInitialisedControl, so the margins are only set when a control exists.
        If Me.mControl IsNot Nothing Then
            Me.mControl.Margins = New Wasp.Margin(pixelsBeforeControl, CONTROL_TOP_MARGIN, 0, CONTROL_BOTTOM_MARGIN)
        End If
        MyBase.Controls.Add(Me.mControl)

        rSectionControl.AddFieldControl(Me)
    End Sub

    Public ReadOnly Property Control() As Wasp.WebControl
        Get
            Return Me.mControl
        End Get
    End Property

    Private Function GetInitialisedControl() As Wasp.WebControl
        Dim zControl As Wasp.WebControl = Nothing

        ' Only CustomAction, WeltavelField and ValidLink display items produce a control; any
        ' other type leaves the result as Nothing.
        Select Case mFdi.GetDisplayItemType
            Case FormDisplayItem.DisplayItemType.CustomAction
                Dim zCustomActionControl As New FieldControl_CustomAction(MyBase.BrowserWindow)
                Dim zFieldData As FieldDataCollection = mItemDisplayInfo.GetFields
                zCustomActionControl.Initialise(mItemDisplayInfo.Object, Me.mFdi, mItemDisplayInfo.FieldDefs, zFieldData)
                zControl = zCustomActionControl


            Case FormDisplayItem.DisplayItemType.WeltavelField

                Dim zFieldControl As FieldControl_Base
                ' ObjectID keys the field definition here and in InitialiseField, so both read the
                ' same definition.
                Dim zFieldDef As FieldDef = mItemDisplayInfo.FieldDefs.Item(mFdi.ObjectID)
                Dim zFieldType As FieldDef.FieldType = zFieldDef.Type

                Select Case zFieldType
                    Case FieldDef.FieldType.CIReference
                        zFieldControl = New FieldControl_CiObject(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.Alphanum
                        zFieldControl = New FieldControl_AlphanumSingleLine(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.AlphanumML
                        zFieldControl = New FieldControl_AlphanumMultiLine(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.AlphanumFixed
                        ' A fixed-length alphanumeric field becomes multi-line only when the form
                        ' gives it a height greater than 1.
                        If mFdi.ControlHeight > 1 Then
                            zFieldControl = New FieldControl_AlphanumMultiLine(MyBase.BrowserWindow)
                        Else
                            zFieldControl = New FieldControl_AlphanumSingleLine(MyBase.BrowserWindow)
                        End If

                    Case FieldDef.FieldType.User, FieldDef.FieldType.Group, FieldDef.FieldType.GroupUser
                        zFieldControl = New FieldControl_GroupUser(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.Boolean
                        zFieldControl = New FieldControl_BooleanCombo(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.FileAttachments
                        zFieldControl = New FieldControl_FileAttachments(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.List
                        ' List and SelectionTypeIn both use a selection list and differ only in
                        ' the second constructor argument, which is True here and False for
                        ' SelectionTypeIn.
                        zFieldControl = New FieldControl_SelectionList(MyBase.BrowserWindow, True)

                    Case FieldDef.FieldType.Bucket, FieldDef.FieldType.Status
                        ' Bucket and Status values can only be picked from a list in Update mode;
                        ' in every other mode they are shown as single-line text.
                        If mItemDisplayInfo.Mode = DisplayMode.Update Then
                            zFieldControl = New FieldControl_SelectionList(MyBase.BrowserWindow, True)
                        Else
                            zFieldControl = New FieldControl_AlphanumSingleLine(MyBase.BrowserWindow)
                        End If

                    Case FieldDef.FieldType.SelectionTypeIn
                        zFieldControl = New FieldControl_SelectionList(MyBase.BrowserWindow, False)

                    Case FieldDef.FieldType.Integer, FieldDef.FieldType.Float, FieldDef.FieldType.Hex, FieldDef.FieldType.Binary
                        zFieldControl = New FieldControl_Numeric(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.History
                        zFieldControl = New FieldControl_History(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.DateTime
                        zFieldControl = New FieldControl_DateTime(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.Date
                        zFieldControl = New FieldControl_Date(MyBase.BrowserWindow)

                    Case FieldDef.FieldType.Time
                        zFieldControl = New FieldControl_Time(MyBase.BrowserWindow)

                    Case Else
                        ' An unmapped field type throws instead of returning Nothing, so a field
                        ' the form cannot render fails here.
                        Throw New ItemDisplayFieldException(zFieldType.ToString, zFieldDef, mItemDisplayInfo.ObjectDescription)
                End Select
                InitialiseField(zFieldControl)
                zControl = zFieldControl

            Case FormDisplayItem.DisplayItemType.ValidLink
                Dim zLink As New ValidLinkKey(mFdi.ObjectID)
                Dim zValidLink As ValidLink = gzSession.Cache.ValidLinks(zLink.Id)
                Dim zFieldControlMode As FieldControl_Base.FieldControlMode = mItemDisplayInfo.FieldControlMode
                ' When a link matches the read-only key, its control is forced into Display mode
                ' whatever the item's mode is, and its button strip is hidden below.
                If zLink.Equals(mItemDisplayInfo.ReadonlyValidLinkKey) Then
                    zFieldControlMode = FieldControl_Base.FieldControlMode.Display
                End If
                ' The LinkedItemList option chooses the linked-items control, which also receives
                ' the item's LinkedItems collection; without the option the plain links control is
                ' used.
                If mFdi.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.LinkedItemList) Then
                    Dim zLinkedItemsControl As New FieldControl_LinkedItems(MyBase.BrowserWindow)
                    zLinkedItemsControl.Initialise(mFdi, mItemDisplayInfo.Mode, mSection, zLink, mItemDisplayInfo.Object, zFieldControlMode, mItemDisplayInfo.LinkedItems)
                    zControl = zLinkedItemsControl
                    If zLink.Equals(mItemDisplayInfo.ReadonlyValidLinkKey) Then
                        zLinkedItemsControl.ButtonStrip.Visible = False
                    End If
                Else
                    Dim zLinksControl As New FieldControl_Links(MyBase.BrowserWindow)
                    zLinksControl.Initialise(mFdi, mItemDisplayInfo.Mode, mSection, zLink, mItemDisplayInfo.Object, zFieldControlMode)
                    zControl = zLinksControl
                    If zLink.Equals(mItemDisplayInfo.ReadonlyValidLinkKey) Then
                        zLinksControl.ButtonStrip.Visible = False
                    End If
                End If
        End Select

        Return zControl
    End Function

    Private Sub InitialiseField(ByVal rzFieldControl As FieldControl_Base)
        Dim zFieldDef As FieldDef = mItemDisplayInfo.FieldDefs(mFdi.ObjectID)
        Dim zRule As FieldRule
        ' With no rule for the field, a skeleton rule for the same ObjectID is used, so the
        ' control never receives a missing rule.
        If mItemDisplayInfo.FieldRules.Exists(mFdi.ObjectID) Then
            zRule = mItemDisplayInfo.FieldRules(mFdi.ObjectID)
        Else
            zRule = FieldRule.NewSkeleton(mFdi.ObjectID)
        End If
        Dim zFieldData As FieldDataCollection = mItemDisplayInfo.GetFields
        ' With no data entry for the field, an empty value with full access is added to the
        ' collection GetFields returned before it is passed on, so the control always finds its
        ' own field in that collection.
        If Not zFieldData.Exists(mFdi.ObjectID) Then
            Dim zField As New FieldData(mFdi.ObjectID, "", ge_AccessLevel.Full, Nothing)
            zFieldData.Add(zField)
        End If
        rzFieldControl.Initialise(mItemDisplayInfo.Object, mFdi, zFieldDef, zRule, mSection, mItemDisplayInfo.FieldDefs, zFieldData, mItemDisplayInfo.FieldControlMode, mItemDisplayInfo.Evaluator, mItemDisplayInfo.GroupsAndUserMembers)
    End Sub

    ''' <summary>
    ''' A hidden section hides every row in it; otherwise the display item's own hide condition is
    ''' evaluated against the current field values. Because of this the result can change between
    ''' calls as the data changes.
    ''' </summary>
    Public Function CheckWhetherToHide(ByVal rSectionHidden As Boolean) As Boolean
        Dim zHide As Boolean = rSectionHidden OrElse mFdi.IsHideFromForm(mItemDisplayInfo.Evaluator, mItemDisplayInfo.FieldDefs, mItemDisplayInfo.GetFields)
        Me.Visible = Not zHide
        ' Only FieldControl_Base controls carry IsHidden; custom action and link controls just
        ' follow the row's Visible flag.
        If TypeOf Me.Control Is FieldControl_Base Then
            CType(Me.Control, FieldControl_Base).IsHidden = zHide
        End If
        Return zHide
    End Function


End Class
