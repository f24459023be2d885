' Base web control for a form field that shows and edits one item's LinkSet for a single valid
' link key, with a toolbar to link existing items, create new linked items, paste from the
' Weltavel clipboard and unlink. A subclass calls Initialise to resolve the LinkSet, the valid
' link parts and the read-only and mandatory state, then ConfigureMenuButtons to pick the visible
' buttons and menu entries. Chosen or pasted items go through CreateNewLinks, which handles them
' one at a time, pausing for a link details form where needed, and reports the collected errors at
' the end. CheckForChangeAndNotify checks link counts against the limits, sets ValidationText and
' raises FieldChanged.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common


''' <summary>
''' Subclasses must override SetReadOnly, SetMandatory, UpdateHandlerAddedLink, UpdateHandler,
''' ProcessFinalStateChange, RemoveSelectedLinks and CopyLinkedItemsToWeltavelClipboard. The base
''' versions throw NotImplementedException and are reached from DoCrossFieldChecks, link creation,
''' the final-state toggle, cut and delete.
''' </summary>
Public Class FieldControl_LinkBase
	Inherits WebContainer
	Implements IUpdateHandler  'May not require IUPdatehandler if we use the lib
	Implements IValidateControl
	Public Const HEIGHT_TOOLBAR As Integer = 44
   Private Class AddMenuItem
      Inherits WebMenuItem

      Private mzVtc As ValidTypeCriteria

      Public Sub New(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrText As String, ByVal rzVtc As ValidTypeCriteria, ByVal onClick As WebMenuItem.ClickEventHandler)
         MyBase.New(rBrowserWindow, rstrText, False, onClick, "", "", "")
         mzVtc = rzVtc
      End Sub

      Public ReadOnly Property ValidTypeCriteria() As ValidTypeCriteria
         Get
            Return mzVtc
         End Get
      End Property
   End Class

   Private Class AddNewMenuItem
      Inherits AddMenuItem

      Private mstrBucketId As String

      Public Sub New(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrText As String, ByVal rzVtc As ValidTypeCriteria, ByVal rstrBucketId As String, ByVal onClick As WebMenuItem.ClickEventHandler)
         MyBase.New(rBrowserWindow, rstrText, rzVtc, onClick)
         mstrBucketId = rstrBucketId
      End Sub

      Public ReadOnly Property BucketId() As String
         Get
            Return mstrBucketId
         End Get
      End Property
   End Class

   ''' <summary>
   ''' Tag payload for every Link new menu entry built by CreateAddNewMenuItem. AddNew_Click casts
   ''' the sender's Tag to this type, so the bucket picked in the menu and the type criteria travel
   ''' together to GetNewCI.
   ''' </summary>
   Private Class BucketAndValidTypeCriteria
      Public BucketId As String
      Public ValidTypeCriteria As ValidTypeCriteria

      Public Sub New(ByVal rstrBucketId As String, ByVal rzVtc As ValidTypeCriteria)
         BucketId = rstrBucketId
         ValidTypeCriteria = rzVtc
      End Sub
   End Class

   Protected mzDisplayItem As FormDisplayItem
   Protected meDisplayMode As DisplayMode
   ''' <summary>
   ''' The item's LinkSet for mzValidLinkKey, found or created in Initialise. Its CILinks collection
   ''' holds the pending additions and deletions that IsChanged and the link count checks read.
   ''' </summary>
   Protected mzLinkset As LinkSet
   Public Event FieldChanged As IValidateControl.FieldChangedEventHandler Implements IValidateControl.FieldChanged

   Protected mzCI As CIObject
   ''' <summary>
   ''' Becomes true in Initialise for Display mode or for a LinkSet access level at or below
   ''' ReadOnly. Once true, the add, paste, cut, delete and validation paths exit early.
   ''' </summary>
   Protected mblnReadOnly As Boolean 'DEV DOC The actual ReadOnly status is dependent on Form permissions and AccessLevel
   Protected mblnMandatory As Boolean
   Protected meFieldControlMode As FieldControl_Base.FieldControlMode

   'Empty Table Link Only
   Protected mblnUserFields As Boolean '  Link has userdefined Fields

   Protected mzLink As Link
   Protected mzLinkBuilt As Link ' flatterned Link

   Protected mzValidLinkKey As ValidLinkKey
   Protected mzValidLink As ValidLink
   Protected mzSourceValidLinkPart As ValidLinkPart
   Protected mzTargetValidLinkPart As ValidLinkPart

   Protected mzValidLinkTypeList As ValidLinkTypes 'Cache List is TypeID as Key, Sequence Entrys as List of VTC

   'PlugIn for Valid Link "Add_Items_List_Allowed"
   Protected mstrPluginValidLinkAddItemsListAllowed_ClassName As String
   ''' <summary>
   ''' Filled through the ByRef argument of GetTargetItemsFromAPlugIn after invalid and already
   ''' linked entries are removed, then handed to Form_CISelect as the preset list.
   ''' </summary>
   Protected mzPotentialTargetItems_CIObjects As LiveObjects 'Set by plugin. May contain versions not possible to link to

   Protected mzHostFormSection As FormSection

   ''' <summary>
   ''' Backing field for HideItemsInFinalState. CheckboxShowFinalItems.Checked is kept as its
   ''' inverse.
   ''' </summary>
   Private mblnHideItemsInFinalState As Boolean 'False = Show Links regardless of their status

   Protected mblnHaveFinalStateItems As Boolean

   Private mValidationText As String

   Friend WithEvents pnlLinks As WebContainer

   Friend WithEvents ButtonStrip As WebToolbar
   Friend WithEvents AddButton As WebButton
   Friend WithEvents AddDropdownButton As WebButton
   Friend WithEvents AddNewButton As WebButton
   Friend WithEvents AddNewDropDownButton As WebButton
   Friend WithEvents PasteButton As WebButton
   Friend WithEvents CheckboxShowFinalItems As WebCheckBox
   Friend WithEvents DisplayLinkButton As WebButton
   Friend WithEvents EditLinkButton As WebButton
   Friend WithEvents HistoryLinkButton As WebButton
   Friend WithEvents DeleteLinkButton As WebButton
   Friend WithEvents ErrorIndicator As WebErrorIndicator

   ''' <summary>
   ''' The horizontal layout lets the flexible links panel fill the width while the error indicator
   ''' sits beside it. Initialise must be called before any button configuration or link work,
   ''' because those read the fields it sets.
   ''' </summary>
   Protected Sub New(ByVal rBrowserWindow As WebBrowserWindow)
      MyBase.New(rBrowserWindow, LayoutType.hbox)
      InitializeComponent()
   End Sub

   Private Sub InitializeComponent()
      Me.pnlLinks = New WebContainer(MyBase.BrowserWindow, LayoutType.vbox)
      Me.pnlLinks.Flex = 1
      Me.pnlLinks.FocusEventsEnabled = True
      Me.pnlLinks.Padding = New Padding(5)
      Me.pnlLinks.AddClass("weltavel-valid-panel")
      Me.pnlLinks.BackColour = Drawing.Color.White
      MyBase.Controls.Add(Me.pnlLinks)

      'ButtonStrip
      Me.ButtonStrip = New WebToolbar(MyBase.BrowserWindow, LayoutType.hbox)
      Me.ButtonStrip.Scrollable = True
      'DisplayLinkButton
      Me.DisplayLinkButton = New WebButton(MyBase.BrowserWindow)
      Me.DisplayLinkButton.IconCls = "weltavel-icon-linkDetails"
      Me.DisplayLinkButton.Text = "Display"
      Me.DisplayLinkButton.ToolTipText = "Display relationship details"
      Me.DisplayLinkButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.DisplayLinkButton)
      'EditLinkButton
      Me.EditLinkButton = New WebButton(MyBase.BrowserWindow)
      Me.EditLinkButton.IconCls = "weltavel-icon-actionEdit"
      Me.EditLinkButton.Text = "Edit"
      Me.EditLinkButton.ToolTipText = "Edit relationship details"
      Me.EditLinkButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.EditLinkButton)
      'HistoryLinkButton
      Me.HistoryLinkButton = New WebButton(MyBase.BrowserWindow)
      Me.HistoryLinkButton.IconCls = "weltavel-icon-linkHistory"
      Me.HistoryLinkButton.Text = "History"
      Me.HistoryLinkButton.ToolTipText = "Show relationship history"
      Me.HistoryLinkButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.HistoryLinkButton)
      'DeleteLinkButton
      Me.DeleteLinkButton = New WebButton(MyBase.BrowserWindow)
      Me.DeleteLinkButton.IconCls = "weltavel-icon-linkRemove"
      Me.DeleteLinkButton.Text = "Unlink"
      Me.DeleteLinkButton.ToolTipText = "Remove relationship"
      Me.DeleteLinkButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.DeleteLinkButton)
      'AddButton
      Me.AddButton = New WebButton(MyBase.BrowserWindow)
      Me.AddButton.IconCls = "weltavel-icon-linkNew"
      Me.AddButton.Text = "Link"
      Me.AddButton.ToolTipText = "Create a relationship to one or more existing items"
      Me.AddButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.AddButton)
      'AddDropDownButton
      Me.AddDropdownButton = New WebButton(MyBase.BrowserWindow, New WebContextMenu(MyBase.BrowserWindow))
      Me.AddDropdownButton.IconCls = "weltavel-icon-linkNew"
      Me.AddDropdownButton.Text = "Link"
      Me.AddDropdownButton.ToolTipText = "Create a relationship to one or more existing items"
      Me.AddDropdownButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.AddDropdownButton)
      'AddNewButton
      Me.AddNewButton = New WebButton(MyBase.BrowserWindow)
      Me.AddNewButton.IconCls = "weltavel-icon-itemNew"
      Me.AddNewButton.Text = "Link new"
      Me.AddNewButton.ToolTipText = "Create a relationship to a new item"
      Me.AddNewButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.AddNewButton)
      'AddNewDropDownButton
      Me.AddNewDropDownButton = New WebButton(MyBase.BrowserWindow, New WebContextMenu(MyBase.BrowserWindow))
      Me.AddNewDropDownButton.IconCls = "weltavel-icon-itemNew"
      Me.AddNewDropDownButton.Text = "Link new"
      Me.AddNewDropDownButton.ToolTipText = "Create a relationship to a new item"
      Me.AddNewDropDownButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.AddNewDropDownButton)
      'PasteButton
      Me.PasteButton = New WebButton(MyBase.BrowserWindow)
      Me.PasteButton.IconCls = "x-fa fa-paste"
      Me.PasteButton.ToolTipText = "Create relationship to items on the Weltavel Clipboard"
      Me.PasteButton.UI = "icon-button"
      Me.ButtonStrip.Controls.Add(Me.PasteButton)
      'ShowFinalItems
      Me.CheckboxShowFinalItems = New WebCheckBox(MyBase.BrowserWindow)
      Me.CheckboxShowFinalItems.Text = "Show items in final state"
      Me.CheckboxShowFinalItems.Dock = DockArea.right
      Me.ButtonStrip.Controls.Add(Me.CheckboxShowFinalItems)
      Me.pnlLinks.Controls.Add(Me.ButtonStrip)
      Me.ErrorIndicator = New WebErrorIndicator(MyBase.BrowserWindow)
      MyBase.Controls.Add(Me.ErrorIndicator)
   End Sub

   ''' <summary>
   ''' Stores the display item, mode and host item, then makes sure mzCI.LinkSets has an entry keyed
   ''' by the valid link key's string. When none exists, an empty ReadOnly LinkSet is added, so the
   ''' indexer lookup that follows always finds one. The valid link and its source and target parts
   ''' come from the session cache, oriented by the key's Direction. mzLink and mzLinkBuilt are
   ''' looked up by the valid link's LinkObjectId.
   ''' </summary>
   Protected Overridable Sub Initialise(ByVal rzDisplayItem As FormDisplayItem, ByVal reDisplayMode As DisplayMode, ByVal rzHostFormSection As FormSection,
                            ByVal rzValidLinkKey As ValidLinkKey, ByVal rzCI As CIObject, ByVal reFieldControlMode As FieldControl_Base.FieldControlMode)
      mzDisplayItem = rzDisplayItem
      meDisplayMode = reDisplayMode
      mzCI = rzCI

      meFieldControlMode = reFieldControlMode
      mblnReadOnly = (reFieldControlMode = FieldControl_Base.FieldControlMode.Display)

      mzValidLinkKey = rzValidLinkKey
      mzHostFormSection = rzHostFormSection
      Dim mzLinksets As LinkSetCollection = mzCI.LinkSets
      If mzLinksets.Exists(rzValidLinkKey.ToString) = False Then
         Dim lzlinkset As New LinkSet(rzValidLinkKey, ge_AccessLevel.ReadOnly, False)
         mzLinksets.Add(lzlinkset)
      End If
      mzLinkset = mzLinksets(rzValidLinkKey.ToString)
      mzValidLink = Globals.gzSession.Cache.ValidLinks(mzLinkset.ValidLinkKey.Id)
      mzSourceValidLinkPart = mzValidLink.SourcePart(mzLinkset.ValidLinkKey.Direction)
      mzTargetValidLinkPart = mzValidLink.TargetPart(mzLinkset.ValidLinkKey.Direction)
      '*** Establish if the CI has items in the Final State

      mblnHaveFinalStateItems = Not mzLinkset.NoItemsInFinalState
      ' Assigns the backing field rather than the HideItemsInFinalState property, so
      ' ProcessFinalStateChange is not invoked during initialisation. The checkbox is set to the
      ' inverse to keep the two consistent.
      mblnHideItemsInFinalState = mzLinkset.NoItemsInFinalState
      Me.CheckboxShowFinalItems.Checked = Not mzLinkset.NoItemsInFinalState

      '... Square up some inconsistencies
      If mzLinkset.AccessLevel <= ge_AccessLevel.ReadOnly Then
         mblnReadOnly = True
      End If

      ' Read-only can come from Display mode or from an access level at or below ReadOnly. In
      ' either case the LinkSet's own access level is lowered to ReadOnly, so the CreateAndLink
      ' check in PasteFromClipboard also refuses.
      If mblnReadOnly Then
         mzLinkset.AccessLevel = ge_AccessLevel.ReadOnly
      End If

      ' Mandatory only when the source part needs at least one link and the field is editable. For
      ' example, MinLinks 2 on an editable field gives True, while any read-only field gives
      ' False.
      mblnMandatory = (mzSourceValidLinkPart.MinLinks > 0) And (Not mblnReadOnly)
      mzLink = Globals.gzSession.Cache.Links(mzValidLink.LinkObjectId)
      mzLinkBuilt = Globals.gzSession.Cache.Links.GetInheritedLink(mzValidLink.LinkObjectId)

      ' Fields on the link object mean each new link needs a details form. When mblnUserFields is
      ' True, ProcessNextNewLink opens Form_DisplayLink, and the Edit button can be shown.
      If mzLink.Fields.Count > 0 Then
         mblnUserFields = True
      End If
   End Sub

   ''' <summary>
   ''' Decides the visibility and enabled state of every toolbar control and fills the Link and Link
   ''' new menus. It can be called again on refresh because it first clears both menus and the
   ''' button tags. The rblnReadonly argument governs only the add, link-new and paste buttons,
   ''' while Edit and Unlink follow mblnReadOnly. The Finally block hides the whole toolbar when
   ''' nothing in it is visible, including after the early Exit Sub.
   ''' </summary>
   Protected Sub ConfigureMenuButtons(ByVal rblnReadonly As Boolean)

      Try
         '*** History button ALWAYS visible [Unless in Create mode]
         Me.HistoryLinkButton.Visible = (Me.meDisplayMode <> DisplayMode.Create)

         '*** Edit Link button only visible if Link has User Fields
         Me.EditLinkButton.Visible = mblnUserFields And (Not mblnReadOnly)
         Me.DeleteLinkButton.Visible = Not mblnReadOnly

         ' DEV NOTE : The Add and AddNew buttons are configured in two stages
         '    a. Not visible if the ValidLink cannot create (ie, the LinkType is RootLinkedChildStemToVersion
         '    b. If singular (one type only with not Matching Field) then have the VTC or Type.Name on the button.Tag

         Me.DisplayLinkButton.Enabled = False
         ' The life-cycle buttons start disabled and nothing in this method enables them.
         ' ProcessCut and ProcessDelete do nothing while DeleteLinkButton stays disabled.
         Me.EditLinkButton.Enabled = False
         Me.HistoryLinkButton.Enabled = False
         Me.DeleteLinkButton.Enabled = False

         '*** NOTE: this requirement may, under circumstances, be superseded
         If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.HideAllLinkLifeCycleButtons) Then
            Me.DisplayLinkButton.Visible = False
            Me.EditLinkButton.Visible = False
            Me.HistoryLinkButton.Visible = False
            Me.DeleteLinkButton.Visible = False
         End If

         ' If this Link connects only to CIs and the HideItemsInFinalState is set (can be over ruled)
         '  then Hide the ShowFinalItems button. Otherise display it
         Dim lblnAllTargetsAreCIs As Boolean = True
         ' The checkbox is hidden when every target type criterion is a CI stem. A single non-stem
         ' criterion is enough to keep it, and an empty target list counts as all stems, so it is
         ' hidden.
         For Each lzVtc As ValidTypeCriteria In Me.mzTargetValidLinkPart.ValidLinkTypes
            If Not lzVtc.CIObjType = CIObject.CIObjectType.CIStem Then
               lblnAllTargetsAreCIs = False
               Exit For
            End If
         Next

         If lblnAllTargetsAreCIs Then
            Me.CheckboxShowFinalItems.Visible = False
         Else
            ' While final-state items are shown, the checkbox stays only if some existing target
            ' has a status the cache marks as final; targets with an empty status are skipped.
            ' While such items are hidden, the checkbox stays visible so they can be revealed
            ' again.
            If HideItemsInFinalState = False Then
               Dim lblnHaveFinalLinks As Boolean = False
               For Each lstrTargetID As String In mzLinkset.GetTargetIds
                  Dim lzObjectSpec As ObjectSpec = Globals.gzSession.Cache.GetObjectSpec(lstrTargetID)
                  If lzObjectSpec.Status <> "" Then
                     If gzSession.Cache.Statuses(lzObjectSpec.Status).IsFinal Then
                        lblnHaveFinalLinks = True
                        Exit For
                     End If
                  End If
               Next
               If lblnHaveFinalLinks = False Then
                  Me.CheckboxShowFinalItems.Visible = False
               End If
            End If
         End If

         '*** Add Buttons
         If rblnReadonly _
            OrElse ((mzValidLink.Type <> ValidLink.LinkType.LinkedChildStemToVersion) _
            AndAlso (Not mzSourceValidLinkPart.MatchesItem(mzCI.ToObjectSpec, Globals.gzSession.Cache.CITypes))) Then
            'CI may have a Level 2 Security Permission to Create Link (AddLink) but the Actual Type of the CI does not match 
            'the Source part of the ValidLink so a Link cannot be created directly for this ValidLink and CI.
            Me.AddButton.Visible = False
            Me.AddDropdownButton.Visible = False
            Me.AddNewButton.Visible = False
            Me.AddNewDropDownButton.Visible = False
            Me.PasteButton.Visible = False
            Exit Sub
         End If
         ' Reached only when editable and when the link is LinkedChildStemToVersion or this item
         ' matches the source part. A backward RootLinkedChildStemToVersion key allows only new
         ' child items, so Link, its dropdown and Unlink are hidden. Otherwise a target minimum
         ' above one hides both Link new buttons; for example, target MinLinks 2 hides them.
         Dim lzTargetVLP As ValidLinkPart = mzValidLink.TargetPart(mzValidLinkKey.Direction)
         If mzValidLink.Type = ValidLink.LinkType.RootLinkedChildStemToVersion _
            AndAlso mzValidLinkKey.Direction = ValidLink.Direction.Backward Then
            Me.AddNewButton.ToolTipText = "Create a new child item"
            Me.AddNewDropDownButton.ToolTipText = "Create a new child item"
            '*** Cannot paste a child link and cannot re-parent an orphaned child item
            Me.AddButton.Visible = False
            Me.AddDropdownButton.Visible = False
            Me.DeleteLinkButton.Visible = False
         ElseIf lzTargetVLP.MinLinks > 1 Then
            '*** SPECIAL CASE: If the Link creates a minimum number of links to the SourceCI then cannot Add New MinLinks-1
            Me.AddNewButton.Visible = False
            Me.AddNewDropDownButton.Visible = False
         End If


         ' Paste follows Link's visibility at this point, before the format options below can hide
         ' either of them independently.
         Me.PasteButton.Visible = Me.AddButton.Visible
         '*** Link to Existing items

         'Clear items in case of refresh
         Me.AddDropdownButton.DropDownMenu.Items.Clear(True)
         Me.AddButton.Tag = Nothing
         Me.AddNewDropDownButton.DropDownMenu.Items.Clear(True)
         Me.AddNewButton.Tag = Nothing

         '*** Check Display Item PlugIn/FormatOption Settings for Limiting Create/Link options
         If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.DisableLinkToExistingItems) _
            OrElse mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.DisableAllCreateAndLinkToExistingItems) Then
            Me.AddButton.Visible = False
            Me.AddDropdownButton.Visible = False
         End If
         If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.DisableCreateNewLinkedItem) Then
            Me.AddNewButton.Visible = False
            Me.AddNewDropDownButton.Visible = False
         End If
         If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.DisablePaste) _
            OrElse mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.DisableAllCreateAndLinkToExistingItems) Then
            Me.PasteButton.Visible = False
         End If

         '*** Add Items to Add and Add New dropdown menus
         If Me.AddButton.Visible OrElse Me.AddNewButton.Visible Then
            ' Entries are first collected in plain lists and attached to the dropdowns only after
            ' sorting and counting, because the count decides between a single button and a
            ' dropdown.
            Dim lobjAddItemMenuItemList As New List(Of WebMenuItem)
            Dim lobjAddNewItemMenuItemList As New List(Of WebMenuItem)

            ' For LinkedChildStemToVersion the only target type is this item's own type. It gets
            ' one Link entry with no Tag, named after the type plus " version" for version links.
            ' A Link new entry is added only for non-version links without a matching field, in a
            ' bucket chosen by CreateAddNewMenuItem.
            If mzValidLink.Type = ValidLink.LinkType.LinkedChildStemToVersion Then

               '*** Add version item & New version item
               Dim lzItemType As ItemType = Globals.gzSession.Cache.CITypes(mzCI.CIType)
               Dim lstrVersionItemName As String = lzItemType.Name
               If mzValidLink.InterTypeObjType = CIObject.CIObjectType.CIVersion Then
                  lstrVersionItemName &= " version"
               End If
               'Add existing version
               Dim lzMenuItem As New WebMenuItem(MyBase.BrowserWindow, lstrVersionItemName, False, New WebMenuItem.ClickEventHandler(AddressOf Add_Click), "", "", "")
               lobjAddItemMenuItemList.Add(lzMenuItem)
               '*** Add new version
               If mzValidLink.InterTypeObjType <> CIObject.CIObjectType.CIVersion Then 'Already done above
                  If mzValidLink.MatchingField = "" Then
                     'Need to work out the Bucket but KISS for nowm just always offer to add to the same bucket that the CI is in
                     Dim lClonedVtc As New ValidTypeCriteria(mzValidLink.InterTypeObjType, mzCI.CIType, New KeyList)
                     Dim lzMenuItemNew As WebMenuItem = CreateAddNewMenuItem(lClonedVtc, lzItemType)
                     If lzMenuItemNew IsNot Nothing Then
                        lobjAddNewItemMenuItemList.Add(lzMenuItemNew)
                     End If
                  End If
               End If
            Else 'Not LinkedChildStemToVersion
               '*** Make an inventory of all of the bucket ids that have the target ItemType (VTC)
               Dim lstrVersionItemNameList As New KeyList
               ' Otherwise each target criterion is expanded to its type's descendants as listed
               ' in the cache. Each creatable descendant whose versionability fits the criterion's
               ' object type becomes a Link entry, tagged with a new criterion that copies the
               ' object type and status list.
               For Each lzVtc As ValidTypeCriteria In mzTargetValidLinkPart.ValidLinkTypes
                  'all descendents for version
                  For Each strdescendentCiTypeid As String In gzSession.Cache.CITypes.GetDescendents(lzVtc.CITypeID)

                     Dim lzItemType As ItemType = Globals.gzSession.Cache.CITypes(strdescendentCiTypeid)
                     Dim lzItemTypeKey As New ItemTypeKey(strdescendentCiTypeid, lzVtc.CIObjType)
                     If lzItemType.IsCreatable Then
                        ' Passes when the criterion is NonVersionable and the type is not
                        ' versionable, or when the criterion is a stem or version and the type is
                        ' versionable. A NonVersionable criterion on a versionable type is
                        ' skipped, and so is the reverse.
                        If Not ((lzVtc.CIObjType <> CIObject.CIObjectType.NonVersionable) OrElse (lzItemType.IsVersionable)) OrElse (Not (lzVtc.CIObjType = CIObject.CIObjectType.NonVersionable) And lzItemType.IsVersionable) Then

                           Dim lstrVersionItemName As String = lzItemType.Name
                           If lzVtc.CIObjType = CIObject.CIObjectType.CIVersion Then
                              lstrVersionItemName &= " version"
                           ElseIf lzVtc.CIObjType = CIObject.CIObjectType.CIStem Then
                              lstrVersionItemName &= " stem"
                           End If

                           If Not lstrVersionItemNameList.Exists(lzItemTypeKey.ToString) Then
                              Dim lzVtc2 As New ValidTypeCriteria(lzVtc.CIObjType, strdescendentCiTypeid, lzVtc.ValidStatusList)

                              Dim lzMenuItem As New WebMenuItem(MyBase.BrowserWindow, lstrVersionItemName, False, New WebMenuItem.ClickEventHandler(AddressOf Add_Click), "", "", "")
                              lzMenuItem.Tag = lzVtc2
                              lobjAddItemMenuItemList.Add(lzMenuItem)
                              If lzVtc2.CIObjType <> CIObject.CIObjectType.CIVersion Then 'Dont add 'New version'
                                 'Only process INITAL state-only
                                 Dim lzLifeCycle As LifeCycle = Globals.gzSession.Cache.LifeCycles(lzItemType.LifeCycleObjectId)
                                 ' Link new is offered only if a new item could satisfy the status
                                 ' list. An empty list accepts any status; otherwise the list must
                                 ' contain the life cycle's initial status. For example, a list
                                 ' holding only a later status gives no Link new entry.
                                 Dim lbVtcHasNoStatusList = (lzVtc2.ValidStatusList.Count = 0) ' Vtc ValidStatusList is null
                                 Dim lbVtcListIncludeInitalStatus = (lzVtc2.ValidStatusList.Contains(lzLifeCycle.InitialStatusObjectId))
                                 If lbVtcHasNoStatusList OrElse lbVtcListIncludeInitalStatus Then
                                    Dim lzMenuItemNew As WebMenuItem = CreateAddNewMenuItem(lzVtc2, lzItemType)
                                    If lzMenuItemNew IsNot Nothing Then
                                       lobjAddNewItemMenuItemList.Add(lzMenuItemNew)
                                    End If
                                 End If

                              End If
                           End If
                        End If

                     End If
                  Next
               Next
            End If

            '*** Sort both menus in ascendeing text order
            lobjAddItemMenuItemList.Sort(Function(x, y) x.Text.CompareTo(y.Text))
            ' String.CompareTo compares with the current culture's rules, so the menu order
            ' follows the server culture for the entry text.
            lobjAddNewItemMenuItemList.Sort(Function(x, y) x.Text.CompareTo(y.Text))

            '*** Create the Actual Add items menu
            If Me.AddButton.Visible = True Then
               ' Zero entries hide Link entirely. One entry keeps the plain button and copies that
               ' entry's Tag to it, so Add_Click reads the same criteria. More than one switches
               ' to the dropdown, filled with the sorted entries.
               Select Case lobjAddItemMenuItemList.Count
                  Case 0
                     Me.AddButton.Visible = False
                     Me.AddDropdownButton.Visible = False
                  Case 1
                     Me.AddButton.Tag = lobjAddItemMenuItemList(0).Tag
                     Me.AddDropdownButton.Visible = False
                  Case Else
                     Me.AddButton.Visible = False
                     For Each lzMenuItem As WebMenuItem In lobjAddItemMenuItemList
                        Me.AddDropdownButton.DropDownMenu.Items.Add(lzMenuItem)
                     Next
               End Select
            End If

            '*** Create the Actual AddNew items menu
            If Me.AddNewButton.Visible = True Then
               ' Link new follows the same rule with one extra case. A single entry that carries a
               ' submenu, meaning one type offered in several buckets, is flattened so that its
               ' bucket choices become the dropdown's own items.
               Select Case lobjAddNewItemMenuItemList.Count
                  Case 0
                     Me.AddNewButton.Visible = False
                     Me.AddNewDropDownButton.Visible = False
                  Case 1
                     '*** Set Button.Tag to the ValidTypeCriteria and the Code will figure out the default Bucket
                     If lobjAddNewItemMenuItemList(0).SubMenu Is Nothing Then
                        Me.AddNewButton.Tag = lobjAddNewItemMenuItemList(0).Tag
                        Me.AddNewDropDownButton.Visible = False
                     Else
                        'One Option menu has 1 option : 1 item in multiple buckets
                        Me.AddNewButton.Visible = False
                        ' Items are moved one at a time from the head of the submenu, and each is
                        ' removed before it is added, so no menu item is held by two menus. The
                        ' loop ends when the submenu is empty.
                        Do While lobjAddNewItemMenuItemList(0).SubMenu.Items.Count > 0
                           Dim lzMenuItem As WebMenuComponent = lobjAddNewItemMenuItemList(0).SubMenu.Items(0)
                           lobjAddNewItemMenuItemList(0).SubMenu.Items.Remove(lzMenuItem)
                           Me.AddNewDropDownButton.DropDownMenu.Items.Add(lzMenuItem)
                        Loop
                     End If
                  Case Else
                     Me.AddNewButton.Visible = False
                     For Each lzMenuItem As WebMenuItem In lobjAddNewItemMenuItemList
                        Me.AddNewDropDownButton.DropDownMenu.Items.Add(lzMenuItem)
                     Next
               End Select
            End If
         End If

      Finally
         '*** If none of the Menu buttons are visble then hide the entire toolstrip
         Dim lblnNoVisibleButtons = True
         ' CheckboxShowFinalItems is one of the strip's controls, so a visible checkbox alone
         ' keeps the toolbar shown.
         For Each lzWC As WebControl In Me.ButtonStrip.Controls
            If lzWC.Visible Then
               lblnNoVisibleButtons = False
               Exit For
            End If
         Next

         If lblnNoVisibleButtons = True Then
            Me.ButtonStrip.Visible = False
         End If
      End Try
   End Sub


   ''' <summary>
   ''' Builds the Link new entry for one type, choosing among the cached buckets that accept the
   ''' type. With none it returns Nothing and callers skip it. With one it gives a single entry for
   ''' that bucket. With several it gives a single entry in this item's own bucket if that is among
   ''' them, else a parent entry with an "In &lt;bucket&gt;" child per bucket. For example, a type
   ''' allowed in buckets A and B while this item is in C yields a submenu "In A", "In B".
   ''' Versionable types get " stem" appended.
   ''' </summary>
   Private Function CreateAddNewMenuItem(ByVal rzVtc As ValidTypeCriteria, ByVal rzItemType As ItemType) As WebMenuItem
      'PERFORM LOOKUP: From the VTC create the AddNewButton and ContextItems (one menu item per bucket)

      Dim lzBucketList As New List(Of Bucket)
      For Each lzBucket As Bucket In Globals.gzSession.Cache.Buckets
         If lzBucket.IsTypeInBucket(rzItemType.ObjectId) Then
            lzBucketList.Add(lzBucket)
         End If
      Next
      Dim lstrName As String = rzItemType.Name
      If rzItemType.IsVersionable Then
         lstrName &= " stem"
      End If
      Dim lMenuItemParent As WebMenuItem = Nothing
      Select Case lzBucketList.Count
         Case 0
            Return Nothing

         Case 1
            Dim lzMenuItemChild As New WebMenuItem(MyBase.BrowserWindow, lstrName, False, AddressOf AddNew_Click, "", "", "")
            lzMenuItemChild.Tag = New BucketAndValidTypeCriteria(lzBucketList(0).ObjectID, rzVtc)
            lMenuItemParent = lzMenuItemChild

         Case Else
            Dim lzBucket As Bucket = lzBucketList.Find(Function(x) x.ObjectID = mzCI.CIBucket)
            If lzBucket IsNot Nothing Then
               '*** Parent CI is in the same bucket so create the child therein
               Dim lzMenuItemChild As New WebMenuItem(MyBase.BrowserWindow, lstrName, False, AddressOf AddNew_Click, "", "", "")
               lzMenuItemChild.Tag = New BucketAndValidTypeCriteria(mzCI.CIBucket, rzVtc)
               lMenuItemParent = lzMenuItemChild
            Else

               Dim lzMenuItemChild As New WebMenuItem(MyBase.BrowserWindow, lstrName, True, Nothing, "", "", "")
               For Each lzBucketItem As Bucket In lzBucketList
                  Dim lzMenuItem As New WebMenuItem(MyBase.BrowserWindow, "In " & lzBucketItem.Name, False, AddressOf AddNew_Click, "", "", "")
                  lzMenuItem.Tag = New BucketAndValidTypeCriteria(lzBucketItem.ObjectID, rzVtc)
                  lzMenuItemChild.SubMenu.Items.Add(lzMenuItem)
               Next
               lMenuItemParent = lzMenuItemChild
            End If
      End Select
      Return lMenuItemParent
   End Function

   ''' <summary>
   ''' Shared by the plain Link button and each dropdown entry. The sender's Tag holds a
   ''' ValidTypeCriteria, or Nothing for the LinkedChildStemToVersion entry, which CreateNewLink
   ''' handles by reading the valid link instead. Exceptions are shown in an error dialog instead of
   ''' propagating to the event source.
   ''' </summary>
   Private Sub Add_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddButton.Clicked
      Try
         Me.ButtonStrip.Focus()
         Dim lzVtc As ValidTypeCriteria = DirectCast(DirectCast(sender, WebComponent).Tag, ValidTypeCriteria)
         CreateNewLink(lzVtc)
      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
      End Try
   End Sub

   ''' <summary>
   ''' The sender's Tag must be a BucketAndValidTypeCriteria, as set by CreateAddNewMenuItem and
   ''' copied to AddNewButton. A target part minimum of exactly one routes to CreateNewChildItem,
   ''' which builds the link back to this item before the child form opens. Any other minimum
   ''' creates the item first and links it once it is created.
   ''' </summary>
   Private Sub AddNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNewButton.Clicked
      Try
         Me.ButtonStrip.Focus()

         Dim lzBCValidTypeCriteria As BucketAndValidTypeCriteria = DirectCast(DirectCast(sender, WebComponent).Tag, BucketAndValidTypeCriteria)

         Dim lzTargetVLP As ValidLinkPart = mzValidLink.TargetPart(mzValidLinkKey.Direction)

         If lzTargetVLP.MinLinks = 1 Then
            CreateNewChildItem(lzBCValidTypeCriteria)
         Else
            CreateNewLinkedItem(lzBCValidTypeCriteria)
         End If

      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
      End Try
   End Sub

   ''' <summary>
   ''' The change check runs straight after PasteFromClipboard. When link details forms are
   ''' involved, the batch finishes later and AllLinkCreatesProcessed checks again.
   ''' </summary>
   Private Sub Paste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PasteButton.Clicked
      Try
         Me.ButtonStrip.Focus()
         PasteFromClipboard()
         CheckForChangeAndNotify()
      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
      End Try
   End Sub

   ''' <summary>
   ''' Return codes follow the convention used throughout: above 0 shows the error, above 4 aborts.
   ''' The new item opens in Create mode with the reversed link key. Only when its form raises
   ''' ItemCreatedOrUpdated does ItemCreated link it from this side through CreateNewLinks.
   ''' </summary>
   Private Sub CreateNewLinkedItem(ByVal rzNewLinkedItemCriteria As BucketAndValidTypeCriteria)
      Dim lzError As New ErrorInfo
      Dim lzNewCI As CIObject = Nothing
      Dim lRC As Integer = Globals.gzSession.GetNewCI(rzNewLinkedItemCriteria.ValidTypeCriteria.CITypeID, rzNewLinkedItemCriteria.BucketId, lzNewCI, lzError)
      If lRC > 0 Then
         Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lzError)
         If lRC > 4 Then
            Exit Sub
         End If
      End If

      '*** Create the Link and edit
      Dim lRevLinkKey As ValidLinkKey = mzValidLinkKey.ToReverseKey

      Dim lzDisplayItemForm As Form_DisplayItem = Form_DisplayItem.DisplayModal(Me.BrowserWindow, lzNewCI, Nothing,
                                                                                DisplayMode.Create, lRevLinkKey, Nothing)
      AddHandler lzDisplayItemForm.ItemCreatedOrUpdated, AddressOf ItemCreated

   End Sub

   Private Sub CreateNewChildItem(ByVal rzNewLinkedItemCriteria As BucketAndValidTypeCriteria)
      ' A child needs the parent's ObjectID as its link target, so a parent with an empty ObjectID
      ' stops here with a message.
      If mzCI.ObjectID = "" Then
         '*** Catch-Trap: attempting to create a child when the parent hasnt been created (ObjectId is unknown)
         Me.BrowserWindow.MsgBox("Cannot create child item", "You must create (save/apply) this new item before you may create child items")
         Exit Sub
      End If

      Dim lzError As New ErrorInfo
      Dim lzChildCI As CIObject = Nothing
      Dim lRC As Integer = Globals.gzSession.GetNewCI(rzNewLinkedItemCriteria.ValidTypeCriteria.CITypeID, rzNewLinkedItemCriteria.BucketId, lzChildCI, lzError)
      If lRC > 0 Then
         Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lzError)
      End If
      If lRC > 4 Then
         Exit Sub
      End If
      '*** Create the Link and edit
      Dim lRevLinkKey As ValidLinkKey = mzValidLinkKey.ToReverseKey
      Dim lzLink As CILink = Nothing  'The Link will be created when the interfolder CIVersion is saved
      lzError = New ErrorInfo
      ' The link is built on the reversed key with an empty source ID and this item as target. It
      ' is then added to the child's LinkSet for that key, so it travels with the child into its
      ' Create form. This control's own LinkSet is not changed here.
      lRC = Globals.gzSession.GetNewCILink(lRevLinkKey, "", Me.mzCI.ObjectID, lzLink, lzError)
      If lRC > 0 Then
         Form_ErrorDisplay.DisplayModal(BrowserWindow, lzError)
      End If
      If lRC > 4 Then
         Exit Sub
      End If

      '*** Add this link to the Child Items ChildLinks
      lzChildCI.LinkSets(lRevLinkKey).CILinks.Add(lzLink)

      Dim lzDisplayItemForm As Form_DisplayItem = Form_DisplayItem.DisplayModal(BrowserWindow, lzChildCI, Nothing,
                                                                                DisplayMode.Create, lRevLinkKey, Nothing)
   End Sub

   ''' <summary>
   ''' Links the newly created item as a one-item batch, so it gets the same self-link, duplicate
   ''' and link-details handling as selected items.
   ''' </summary>
   Private Sub ItemCreated(ByVal sender As Object, ByVal rCreatedItem As CIObject)
      CreateNewLinks(New List(Of CIObject) From {rCreatedItem})
   End Sub

   ''' <summary>
   ''' Builds the queries for Form_CISelect and opens it for multi-selection; selected items come
   ''' back through Form_CiSelect_Closed. The main query filters items and the version extra filters
   ''' versions in version modes. The type comes from this item for LinkedChildStemToVersion and
   ''' from rzVtc otherwise.
   ''' </summary>
   Protected Sub CreateNewLink(ByVal rzVtc As ValidTypeCriteria)
      '*** Turn the LinkTypes into a ItemType-ValidStatusList query
      Dim lCISelectMode As Form_CISelect.DisplayMode
      Dim lzQB_Query As QueryBlock = Nothing 'Only For Version
      Dim lzQB_VersionExtra As QueryBlock = Nothing '(used for version editing only

      Dim lValidTypeInterlinkObjType As CIObject.CIObjectType
      Dim lValidTypeID As String = ""
      Dim lHistoryCIVersionID As String = ""
      If mzValidLink.Type = ValidLink.LinkType.LinkedChildStemToVersion Then
         lValidTypeInterlinkObjType = mzValidLink.InterTypeObjType 'Stem or Version
         lValidTypeID = mzCI.CIType
      Else
         lValidTypeInterlinkObjType = rzVtc.CIObjType
         lValidTypeID = rzVtc.CITypeID
      End If

      '*** Check for One of 4 States
      ' A. PlugIn to _ListAllAllowed (If Not Nothing)
      ' B. Forced SimpleQuery (if format option FormDisplayItem.ControlFormatSettings_LinkType.ForceForSimpleQuery Then
      ' C. Forced ListAll (if format option FormDisplayItem.ControlFormatSettings_LinkType.ForceForListAllItems Then
      ' D. Bucket OptionKey=ListAllowed if True

      Dim leCISelectListType As Form_CISelect.eListType

      ' Must run before GetCISelectListType, which reads the plug-in name from this field to
      ' choose ListAllItems_TargetCIsSupplied.
      mstrPluginValidLinkAddItemsListAllowed_ClassName = mzDisplayItem.ControlFormatSettings_GetValue(FormDisplayItem.eControlFormatSettings_GetValue.DynamicClientScript_PlugIn) ' Just Need the WeltavelKey ("MyClientPlugIn")
      leCISelectListType = Me.GetCISelectListType(lValidTypeID)

      If mzValidLink.Type = ValidLink.LinkType.LinkedChildStemToVersion Then
         '*** Specific Validlink Type query
         Dim lvPriority As New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eqEqualTo, lValidTypeID)

         Dim lQB_Expression As New QueryAND(lvPriority)

         ' Each comma-separated matching field that this item has adds an equality on its current
         ' value, ANDed with the type condition; fields this item lacks are skipped. For example,
         ' "F1,F2" with only F1 present gives the type condition AND F1 equal to this item's F1.
         If mzValidLink.MatchingField <> "" Then
            'Add to query (user AND operator only - not an QB OR QCSE
            Dim lzQB_MatchingItems As New QueryAND
            Dim lstrFields() As String = mzValidLink.MatchingField.Split(",")
            For Each lstrMatchingField As String In lstrFields
               If mzCI.Fields.Exists(lstrMatchingField) Then
                  Dim lQC As New QueryCondition(lstrMatchingField, QueryCondition.QueryOperator.eqEqualTo, mzCI.Fields(lstrMatchingField).Value)
                  lzQB_MatchingItems.QueryBlocks.Add(lQC)
               End If
            Next
            If lzQB_MatchingItems.QueryBlocks.Count > 0 Then
               lQB_Expression.QueryBlocks.Add(lzQB_MatchingItems)
            End If
         End If

         If lValidTypeInterlinkObjType = CIObject.CIObjectType.CIVersion Then
            lCISelectMode = Form_CISelect.DisplayMode.Version
            lzQB_VersionExtra = lQB_Expression

            If mzValidLink.ObjectID = "VLK:$HISTORY" Then
               lHistoryCIVersionID = mzCI.Fields("FLD:A$CIVCIID").Value 'Used to set the history item as unselectable
            End If
         Else
            lCISelectMode = Form_CISelect.DisplayMode.CI
            lzQB_Query = lQB_Expression
         End If

      Else 'Not  mzValidLink.Typ = ValidLink.LinkType.LinkedChildStemToVersion Then
         '*** Adding an Arbitary link
         If leCISelectListType = Form_CISelect.eListType.ListAllItems_TargetCIsSupplied Then
            ' If there is a ListAllAllowed Plugin then wrap the PlugIn up into the API
            ' PlugIn will return a localset of target objects that form the complete list
            ' Used to Supress/Append Targetobjects and Expand the ValidType Criteria range
            Select Case GetTargetItemsFromAPlugIn(mstrPluginValidLinkAddItemsListAllowed_ClassName, rzVtc, mzLinkset.GetTargetIds, mzPotentialTargetItems_CIObjects)
               ' Completed_OK keeps the plug-in list and NotComplete_Exit abandons the add. The
               ' other outcomes fall back to ListAllItems or SimpleQuery. An exception inside
               ' GetTargetItemsFromAPlugIn returns NoPlugIn, which also lands on SimpleQuery.
               Case WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.Completed_OK
                  'OK
               Case WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NotComplete_Exit
                  'User has cancelled PlugIn Execution
                  Exit Sub
               Case WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NotComplete_UseList
                  'User has requested an ItemIdentifierText lookup against all items of the Select Type and ValidTypeCriteria
                  leCISelectListType = Form_CISelect.eListType.ListAllItems
               Case WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NotComplete_UseSimpleQuery
                  'There has been an error in outcall. Not Catastrophic
                  leCISelectListType = Form_CISelect.eListType.SimpleQuery
               Case WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NoPlugIn
                  'The plugin is Not compatible 
                  leCISelectListType = Form_CISelect.eListType.SimpleQuery
            End Select

            ' The mode follows the criterion's object type. After a SimpleQuery fallback, the
            ' query block below runs too and sets the mode and queries again.
            Select Case rzVtc.CIObjType
               Case CIObject.CIObjectType.NonVersionable, CIObject.CIObjectType.CIStem
                  lCISelectMode = Form_CISelect.DisplayMode.CI
               Case CIObject.CIObjectType.CIVersion
                  lCISelectMode = Form_CISelect.DisplayMode.Version
            End Select
         End If

         ' SimpleQuery path: the type must be IsIn the type ID, plus the status IsIn the
         ' criterion's status list when that list is non-empty. For versions, the type goes in the
         ' main query and the status in the version extra, giving CIAndVersion mode. Otherwise
         ' both are ANDed in CI mode.
         If leCISelectListType = Form_CISelect.eListType.SimpleQuery OrElse
             leCISelectListType = 0 Then 'Should not be true, but will do no harm
            '*** Opted for a Query scenario
            '*** Commmon Criteria for all Query builds
            Dim lqcTypeSelectCriteria As New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eqIsIn, lValidTypeID)
            Dim lqcStatusSelectCriteria As QueryCondition = Nothing  'isIn rzVTC.ValidStatusList
            'build the ValidStatusList Condition

            'vtc = 1 type item -  many statuses, Only build query if some statuses to look for
            'Sometimes only specific statuses are used, if vtc.validstatuslist has list
            'Sometimes not, no vtc.validstatusist = no statuses needed
            If rzVtc.ValidStatusList.Count > 0 Then
               lqcStatusSelectCriteria = New QueryCondition("FLD:O$CISTATUS", QueryCondition.QueryOperator.eqIsIn, rzVtc.ValidStatusList)
            End If

            If lValidTypeInterlinkObjType = CIObject.CIObjectType.CIVersion Then
               lzQB_Query = lqcTypeSelectCriteria
               '*** If there is any more criteria, add it
               If lqcStatusSelectCriteria IsNot Nothing Then
                  lzQB_VersionExtra = lqcStatusSelectCriteria
               End If
               lCISelectMode = Form_CISelect.DisplayMode.CIAndVersion
            Else
               If lqcStatusSelectCriteria Is Nothing Then
                  lzQB_Query = lqcTypeSelectCriteria
               Else
                  lzQB_Query = New QueryAND(lqcTypeSelectCriteria, lqcStatusSelectCriteria)
               End If
               lCISelectMode = Form_CISelect.DisplayMode.CI
            End If
         End If
      End If

      '*** Build an exclusion query block to exclude all targetids in the existing links
      Dim lzQB_TargetCriteria As QueryBlock = Nothing
      ' The exclusion negates three groups: items already linked through this key in stored data
      ' (only when this item has an ObjectID), targets of links flagged MODIFIED, and this item
      ' itself.
      If mzCI.ObjectID <> "" Then
         lzQB_TargetCriteria = New QueryLinkedItems(mzCI.ObjectID, mzValidLinkKey)
         lzQB_TargetCriteria.NOT = True
      End If

      Dim lexistingTargets As KeyList = mzLinkset.CILinks.GetChangedLinks(CILinkData.LinkChange.MODIFIED).GetTargetObjectIds
      If mzCI.ObjectID <> "" Then
         lexistingTargets.Add(mzCI.ObjectID) 'Stop Item Linking To Itself
      End If
      If lexistingTargets.Count > 0 Then
         Dim lvQC_ObjID As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eqIsIn,
                                                lexistingTargets)
         lvQC_ObjID.NOT = True
         If lzQB_TargetCriteria Is Nothing Then
            lzQB_TargetCriteria = lvQC_ObjID
         Else
            lzQB_TargetCriteria = New QueryAND(lzQB_TargetCriteria, lvQC_ObjID)
         End If
      End If

      ' Targets whose links are MarkedForDeletion are ORed back in, so an item being unlinked can
      ' be picked again even though the stored-link condition excludes it.
      Dim lNewLinkedCIOBJIDs As KeyList = mzLinkset.CILinks.GetChangedLinks(CILinkData.LinkChange.MarkedForDeletion).GetTargetObjectIds
      If lNewLinkedCIOBJIDs.Count > 0 Then
         Dim lvQC_ObjID As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eqIsIn,
                                                lNewLinkedCIOBJIDs)
         If lzQB_TargetCriteria Is Nothing Then
            lzQB_TargetCriteria = lvQC_ObjID
         Else
            lzQB_TargetCriteria = New QueryOR(lzQB_TargetCriteria, lvQC_ObjID)
         End If
      End If

      '*** Combine all Query Criteria into a single QueryBlock for the Form_CiSelect query mode
      If Not lzQB_TargetCriteria Is Nothing Then
         ' For version modes the exclusions are ANDed into the version extra; otherwise they are
         ' ANDed onto the main query.
         If lValidTypeInterlinkObjType = CIObject.CIObjectType.CIVersion Then
            If lzQB_VersionExtra Is Nothing Then
               lzQB_VersionExtra = lzQB_TargetCriteria
            Else
               lzQB_VersionExtra = New QueryAND(lzQB_VersionExtra, lzQB_TargetCriteria)
            End If
         Else
            lzQB_Query = New QueryAND(lzQB_Query, lzQB_TargetCriteria)
         End If
      End If

      Dim lzPresetTargetCis As LiveObjects = Nothing
      Dim lstr_Title As String = "Select " & Globals.gzSession.Cache.CITypes(lValidTypeID).Name & "(s)"
      Dim lHideFinalState = GetHideFinalState()
      ' The title reads "Select <type name>(s)". The key "FieldControlLink_" plus the type ID and
      ' the final-state flag from GetHideFinalState are passed with it.
      Form_CISelect.DisplayModal(BrowserWindow, lCISelectMode, Form_CISelect.eSelectType.Multi, leCISelectListType,
                      lzQB_Query, lzQB_VersionExtra, lValidTypeID,
                                 mzPotentialTargetItems_CIObjects, lHistoryCIVersionID, lstr_Title, "",
                                 "FieldControlLink_" & lValidTypeID, lHideFinalState, AddressOf Form_CiSelect_Closed)

   End Sub

   ''' <summary>
   ''' Anything other than OK with a non-null selection is ignored. The selection is copied into a
   ''' new list because CreateNewLinks consumes the list it is given.
   ''' </summary>
   Public Sub Form_CiSelect_Closed(ByVal rResult As DialogResult, ByVal rSelectedItems As LiveObjects)
      If rResult <> DialogResult.OK Then Exit Sub 'Confirm OK pressed
      If rSelectedItems Is Nothing Then Exit Sub

      Dim llstCIO As New List(Of CIObject)
      For Each lzItem As LiveObject In rSelectedItems
         llstCIO.Add(lzItem)
      Next
      CreateNewLinks(llstCIO)

   End Sub

   ''' <summary>
   ''' Looks up the named plug-in in the plug-in manager, checks that it is a
   ''' WeltavelWebPlugInValidLinkAddItemsListAllowed, and calls it to fill rzTargetCIs. An empty
   ''' name returns NoPlugIn. An unknown name or wrong plug-in type shows an error and returns
   ''' NotComplete_UseSimpleQuery. On success, the name argument is replaced by the plug-in's
   ''' Classname for later messages.
   ''' </summary>
   Private Function GetTargetItemsFromAPlugIn(ByRef rstrPluginValidLinkAddItemsListAllowed_ClassName As String,
                                        ByVal rzTargetRequiredValidTypeCriteria As ValidTypeCriteria,
                                        ByVal rzExclusionList As KeyList,
                                        ByRef rzTargetCIs As LiveObjects) As WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus
      'Calls the Plugin specified by the PlugInClassname and returns the targetCIs
      Try
         If rstrPluginValidLinkAddItemsListAllowed_ClassName = "" Then
            Return WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NoPlugIn
         End If

         If Not Globals.gzPlugInManager.PlugIns.Keys.Contains(rstrPluginValidLinkAddItemsListAllowed_ClassName) Then
            'Call Display Error (no prob. with NOT REFRESHING Current List)
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, _
                  WeltavelWebGuiError.CWG069("Form Display Item > Add_Items_List_Allowed '" & mzDisplayItem.ObjectID & "'", _
                                    rstrPluginValidLinkAddItemsListAllowed_ClassName, mzDisplayItem.ControlFormat))
            Return WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NotComplete_UseSimpleQuery
         Else
            Dim lzPlugIn As WeltavelWebPlugIn
            lzPlugIn = Globals.gzPlugInManager.PlugIns(rstrPluginValidLinkAddItemsListAllowed_ClassName)
            rstrPluginValidLinkAddItemsListAllowed_ClassName = lzPlugIn.Classname
            '*** Validate PlugIn type and cast to ValidLinkAddItemsListAllowed plugin
            If Not TypeOf lzPlugIn Is WeltavelWebPlugInValidLinkAddItemsListAllowed Then
               Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelWebGuiError.CWG070("Form Display Item > Add_Items_List_Allowed '" & mzDisplayItem.ObjectID & "'",
                                             rstrPluginValidLinkAddItemsListAllowed_ClassName,
                                             lzPlugIn.PlugInType,
                                             GetType(WeltavelWebPlugInValidLinkAddItemsListAllowed).ToString))
               Return WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NotComplete_UseSimpleQuery
            End If
            '*** Call the plugin
            rzTargetCIs = New LiveObjects
            Dim lePluginRC As WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus
            lePluginRC = Globals.gzPlugInManager.CallPlugIn(MyBase.BrowserWindow, _
                                                   DirectCast(lzPlugIn, WeltavelWebPlugInValidLinkAddItemsListAllowed),
                                                   mzCI, _
                                                   rzTargetRequiredValidTypeCriteria, _
                                                   rzTargetCIs)
            'PlugIn Status Killed the Call to Add Items
            'Allows PlugIn to exit showing the reason to the user
            If lePluginRC <> WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.Completed_OK Then
               'Set by the Plugin, returned and wrapped up by the code
               '  * User selected to Use Simple query (cancel from in plugin)
               '  * User selected Lis All Items  (cancel from in plugin)
               '  * Allow user to exit setting by user (cancel from in plugin)
               '  * General Error in Plugin. We Default to Schema List
               Return lePluginRC
            End If

            ' Returned objects are checked against the criterion. Non-CI objects are removed with
            ' an error naming them. CIs of another type or object type, or with a status outside a
            ' non-empty status list, are removed and listed only for elevated admins. Stems have
            ' no status here, so only the type test applies to them, and an empty status is
            ' accepted.
            Dim lstrNotValidTypeCriteria As New KeyList
            Dim lstrNotValidStatusCriteria As New KeyList
            '*** Perform a Final check on the returned TargetCIs
            'Remove any targets where the Targets do not match the pre-requisites

            'Clean Up the TargetCI list by removing things that cant be linked to
            For Each lzCimObject As LiveObject In rzTargetCIs
               If Not TypeOf lzCimObject Is CIObject Then
                  'Warn invalid plugin class and remove the invalid item
                  lstrNotValidTypeCriteria.AddIfNotPresent(lzCimObject.ObjectID)
               Else
                  'Test Actualy Citype vs ValidType Criteria (not ValidTypeCriteria-Lookup)
                  Dim lzCIO As CIObject = DirectCast(lzCimObject, CIObject)

                  '*** Validate against the ValidTypeCriteria 
                  If lzCIO.CIType <> rzTargetRequiredValidTypeCriteria.CITypeID OrElse
                        lzCIO.ObjType <> rzTargetRequiredValidTypeCriteria.CIObjType Then
                     lstrNotValidStatusCriteria.AddIfNotPresent(lzCimObject.ObjectID)
                  Else
                     'Test CIStatus ValidStatusList vs the Preset ValidStatusList
                     If rzTargetRequiredValidTypeCriteria.ValidStatusList.Count > 0 Then
                        Dim lstrStatus As String = ""
                        Select Case lzCIO.ObjType
                           Case CIObject.CIObjectType.NonVersionable
                              lstrStatus = DirectCast(lzCIO, NonVersionableCI).CIStatus
                           Case CIObject.CIObjectType.CIVersion
                              lstrStatus = DirectCast(lzCIO, CIVersion).CIStatus
                           Case CIObject.CIObjectType.CIStem
                              'Not Applicable
                        End Select
                        If lstrStatus <> "" AndAlso
                              rzTargetRequiredValidTypeCriteria.ValidStatusList.Contains(lstrStatus) = False Then
                           lstrNotValidStatusCriteria.AddIfNotPresent(lzCimObject.ObjectID)
                        End If
                     End If
                  End If
               End If
            Next

            If lstrNotValidTypeCriteria.Count > 0 Then
               rzTargetCIs.Remove(lstrNotValidTypeCriteria)
               Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelWebGuiError.CWG073(rstrPluginValidLinkAddItemsListAllowed_ClassName, lstrNotValidTypeCriteria))
            End If
            If lstrNotValidStatusCriteria.Count > 0 Then
               If gzSession.IsElevatedAdminMode Then
                  Form_CIList.Display(MyBase.BrowserWindow, rzTargetCIs.GetSubset(lstrNotValidStatusCriteria), "The following Items were returned by the plugin but are the Valid Link criteria does not permit them to be linked to")
               End If

               rzTargetCIs.Remove(lstrNotValidStatusCriteria)
            End If

            ' Items already linked, passed in as the exclusion list, are dropped last so the
            ' dialog never offers them.
            rzTargetCIs.RemoveIfExists(rzExclusionList)
            Return WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.Completed_OK
         End If

      Catch ex As Exception
         ' Any exception is reported and mapped to NoPlugIn, which CreateNewLink treats as a
         ' SimpleQuery fallback.
         Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelWebGuiError.CWG071(ex, rstrPluginValidLinkAddItemsListAllowed_ClassName, mzDisplayItem.ControlFormat))
         Return WeltavelWebPlugInValidLinkAddItemsListAllowed.PluginReturnStatus.NoPlugIn
      End Try
   End Function

   ''' <summary>
   ''' The ShowItemsInFinalState option takes precedence over HideItemsInFinalState, and with
   ''' neither set the global setting decides. This governs the select dialog's list, not this
   ''' control's checkbox.
   ''' </summary>
   Private Function GetHideFinalState() As Boolean
      If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.ShowItemsInFinalState) Then
         Return False
      End If
      If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.HideItemsInFinalState) Then
         Return True
      End If
      Return Globals.IsHideItemsInFinalState 'Use setting for potential list of items
   End Function


   ''' <summary>
   ''' A configured plug-in gives ListAllItems_TargetCIsSupplied first. Next comes
   ''' ForceForSimpleQuery, then ForceForListAllItems, and otherwise the target type's IsListAllowed
   ''' chooses between ListAllItems and SimpleQuery. When both force options are set, SimpleQuery
   ''' wins.
   ''' </summary>
   Private Function GetCISelectListType(ByVal rstrTargetItemTypeID As String) As Form_CISelect.eListType
      '*** Check for One of 4 States
      ' A. PlugIn to _ListAllAllowed (If Not Nothing)
      ' B. Forced SimpleQuery (if format option FormDisplayItem.ControlFormatSettings_LinkType.ForceForSimpleQuery Then

      If mstrPluginValidLinkAddItemsListAllowed_ClassName <> "" Then
         Return Form_CISelect.eListType.ListAllItems_TargetCIsSupplied
      End If
      Dim blForceForSimpleQuery As Boolean = mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.ForceForSimpleQuery)
      Dim blForceForListAllItems As Boolean = mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.ForceForListAllItems)
      Dim leListAllAllowed As Form_CISelect.eListType
      If blForceForSimpleQuery Then
         leListAllAllowed = Form_CISelect.eListType.SimpleQuery
      ElseIf blForceForListAllItems Then
         leListAllAllowed = Form_CISelect.eListType.ListAllItems
      Else
         Dim lzType As ItemType = Globals.gzSession.Cache.CITypes(rstrTargetItemTypeID)
         If lzType.IsListAllowed = False Then
            leListAllAllowed = Form_CISelect.eListType.SimpleQuery
         Else
            leListAllAllowed = Form_CISelect.eListType.ListAllItems
         End If

      End If
      Return leListAllAllowed
   End Function

   ''' <summary>
   ''' Exits silently when read-only, when the LinkSet lacks CreateAndLink access, or when a format
   ''' option disables paste; an empty clipboard gets a message. Every clipboard object is validated
   ''' against the valid link's type criteria first. Warnings are shown and the paste continues, but
   ''' the first code above 4 aborts the whole paste before any link is created.
   ''' </summary>
   Protected Sub PasteFromClipboard()
      If mblnReadOnly Then Exit Sub
      If mzLinkset.AccessLevel < ge_AccessLevel.CreateAndLink Then Exit Sub
      If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.DisablePaste) Then Exit Sub

      'Make sure the Clipboard contains something to Paste
      If Globals.gzSession.WeltavelClipboard.Count = 0 Then
         Me.BrowserWindow.MsgBox("Error", "No items have been copied to the Weltavel Clipboard")
         Exit Sub
      End If

      Dim lstrMessageBody As String = "Create a relationship with the following " & Globals.gzSession.WeltavelClipboard.Count & " Items:" & vbNewLine & vbNewLine
      Dim lzError As New ErrorInfo


      For Each lzLiveobject As LiveObject In gzSession.WeltavelClipboard.GetCIObjects
         Dim lRC As Integer = ValidLink.ValidateTargetCI_ValidTypeCriteria(Globals.gzSession.Cache, mzCI, lzLiveobject, mzValidLink, Me.mzLinkset.ValidLinkKey.Direction, lzError)
         If lRC > 0 Then
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lzError)
            If lRC > 4 Then
               Exit Sub
            End If
         End If
      Next

      'Show maximum 10 items
      Dim lCounter As Integer
      For lCounter = 1 To 10
         If lCounter > gzSession.WeltavelClipboard.GetCIObjects.Count Then Exit For
         Dim lzCIO As CIObject = gzSession.WeltavelClipboard.GetCIObject(lCounter)
         Dim lstrCIObjectSpec As String = lzCIO.ToString
         lstrMessageBody &= gzSession.Cache.ResolveObjectReferences(lstrCIObjectSpec) & vbNewLine
      Next

      If lCounter < gzSession.WeltavelClipboard.Count Then
         lstrMessageBody &= "..." & vbNewLine
      End If
      '*** Create the LinkItems
      Dim lLinkItems As New List(Of CIObject)
      ' All clipboard objects go to CreateNewLinks, which still rejects self-links and duplicates
      ' item by item.
      For Each lzLo As LiveObject In gzSession.WeltavelClipboard.GetCIObjects()
         lLinkItems.Add(lzLo)
      Next
      CreateNewLinks(lLinkItems)
   End Sub

   ''' <summary>
   ''' State for one CreateNewLinks batch, shared by ProcessNextNewLink, CreateNewLink,
   ''' NewLinkFormClosed and NewLinkConfirmCancel because the link details form answers through
   ''' callbacks. Starting a new batch resets it.
   ''' </summary>
   Private mItemsToCreateLinksTo As List(Of CIObject)
   Private mOneOrMoreLinksCreated As Boolean
   Private mCreateLinksErrors As ErrorInfo
   Private mObjectBeingLinkedTo As CIObject
   Private mLinkBeingCreated As CILink

   ''' <summary>
   ''' The list is kept by reference and consumed from the front, so callers must pass a list they
   ''' no longer need.
   ''' </summary>
   Private Sub CreateNewLinks(ByVal rItems As List(Of CIObject))
      mItemsToCreateLinksTo = rItems
      mOneOrMoreLinksCreated = False
      mCreateLinksErrors = New ErrorInfo
      ProcessNextNewLink()
   End Sub

   ''' <summary>
   ''' Takes the next item, and an empty queue ends the batch. An item equal to this item is
   ''' recorded as an error and skipped. A GetNewCILink code above 4 ends the batch and drops the
   ''' remaining items. Without link fields the link is added at once; otherwise Form_DisplayLink
   ''' opens in Create mode and NewLinkFormClosed continues. Items handled without a form recurse
   ''' one level per item.
   ''' </summary>
   Private Sub ProcessNextNewLink()
      If mItemsToCreateLinksTo.Count = 0 Then
         AllLinkCreatesProcessed()
         Exit Sub
      End If
      mObjectBeingLinkedTo = mItemsToCreateLinksTo(0)
      mItemsToCreateLinksTo.RemoveAt(0)

      If mzCI.ObjectID = mObjectBeingLinkedTo.ObjectID Then
         mCreateLinksErrors.AddError(WeltavelWebGuiError.CWG063(Globals.gzSession.Cache.ResolveObjectReferences(mObjectBeingLinkedTo.ToString)))
         ProcessNextNewLink()
         Exit Sub
      End If

      Dim lRC As Integer = Globals.gzSession.GetNewCILink(mzLinkset.ValidLinkKey, mzCI.ObjectID, mObjectBeingLinkedTo.ObjectID, mLinkBeingCreated, mCreateLinksErrors)
      If lRC > 4 Then AllLinkCreatesProcessed() : Exit Sub
      If mblnUserFields = False Then
         CreateNewLink()
      Else
         Dim lzDisplayLinkForm As Form_DisplayLink =
                  Form_DisplayLink.DisplayModal(MyBase.BrowserWindow, mLinkBeingCreated, DisplayMode.Create, AddressOf NewLinkFormClosed)
      End If
   End Sub

   ''' <summary>
   ''' OK adopts the link as edited on the form and adds it. Cancel on the last item just finishes
   ''' the batch. With more items queued, the user is asked whether to cancel the rest, and
   ''' NewLinkConfirmCancel resumes or ends.
   ''' </summary>
   Public Sub NewLinkFormClosed(ByVal sender As Object, ByVal result As DialogResult)
      Try
         If result = DialogResult.OK Then
            mLinkBeingCreated = CType(sender, Form_DisplayLink).Link
            CreateNewLink()
         Else
            If mItemsToCreateLinksTo.Count = 0 Then
               AllLinkCreatesProcessed()
            Else
               Me.BrowserWindow.ConfirmBox("Confirm Cancellation", "Do you wish to cancel the remainder of the link operations?", _
                              WebBrowserWindow.ConfirmButtons.YesNo, AddressOf NewLinkConfirmCancel)
            End If
         End If
      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
      End Try
   End Sub

   Public Sub NewLinkConfirmCancel(ByVal rButton As WebBrowserWindow.ConfirmButton)
      Try
         If rButton = WebBrowserWindow.ConfirmButton.Yes Then
            'User has selected to cancel the remaining link creates
            AllLinkCreatesProcessed()
         Else
            ProcessNextNewLink()
         End If
      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
      End Try
   End Sub

   ''' <summary>
   ''' Adds mLinkBeingCreated unless the LinkSet already has a duplicate under the valid link's
   ''' MultipleLinks rule, in which case an error is recorded. The subclass is told through
   ''' UpdateHandlerAddedLink. Finally always moves on to the next item, so one failing item does
   ''' not stall the batch.
   ''' </summary>
   Public Sub CreateNewLink()
      Try
         If mzLinkset.CILinks.DoesDuplicateExist(mLinkBeingCreated, mzValidLink.MultipleLinks) Then
            mCreateLinksErrors.AddError(WeltavelWebGuiError.CWG062(Globals.gzSession.Cache.ResolveObjectReferences(mObjectBeingLinkedTo.ToString)))
         Else
            mzLinkset.CILinks.Add(mLinkBeingCreated)
            UpdateHandlerAddedLink(ObjectAction.Create, mObjectBeingLinkedTo.ObjectID, mObjectBeingLinkedTo)
            mOneOrMoreLinksCreated = True
         End If
      Finally
         ProcessNextNewLink()
      End Try
   End Sub

   ''' <summary>
   ''' Shows all errors collected during the batch in one dialog. Validation and change notification
   ''' then run only if at least one link was added.
   ''' </summary>
   Private Sub AllLinkCreatesProcessed()
      If mCreateLinksErrors.RC > 0 Then Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, mCreateLinksErrors)
      If mOneOrMoreLinksCreated = False Then Exit Sub
      CheckForChangeAndNotify()
   End Sub

   Protected Sub NotifyFieldChanged()
      RaiseEvent FieldChanged(Me, Nothing)
   End Sub

   ''' <summary>
   ''' Hands the read-only and mandatory refresh to the subclass and always returns False.
   ''' </summary>
   Public Function DoCrossFieldChecks() As Boolean Implements IValidateControl.DoCrossFieldChecks
      'set mand & readonly & return
      SetReadOnly()
      SetMandatory()
      Return False
   End Function

   ''' <summary>
   ''' A read-only field never reports a change, even when its LinkSet holds changed links.
   ''' </summary>
   Public ReadOnly Property IsChanged As Boolean Implements IValidateControl.IsChanged
      Get
         If mblnReadOnly = True Then Return False
         If mzLinkset Is Nothing Then Return False
         Return mzLinkset.CILinks.LinksCount_Changed > 0
      End Get
   End Property

   ''' <summary>
   ''' Needs only one non-deleted link even when MinLinks is higher; the exact minimum is reported
   ''' through ValidationText by CheckForChangeAndNotify.
   ''' </summary>
   Public ReadOnly Property IsMandatoryFieldCompleted As Boolean Implements IValidateControl.IsMandatoryFieldCompleted
      Get
         If mblnMandatory = False Then Return True 'Field is not necessary
         If mzSourceValidLinkPart.MinLinks = 0 Then Return True

         'NOTE: * There is a min link count greater than 1
         '      * The field is MANDATORY
         '      * The field is editable (depends on the form not the field perhaps)
         Return mzLinkset.CILinks.LinksCount_NotDeleted > 0
      End Get
   End Property

   Public Property ValidationText As String Implements IValidateControl.ValidationText
      Get
         Return mValidationText
      End Get
      Set(ByVal value As String)
         ' An equal value exits early, so neither the indicator nor the panel class is touched.
         ' Non-empty text adds the invalid panel style and empty text removes it.
         If mValidationText = value Then Exit Property
         mValidationText = value
         Me.ErrorIndicator.ErrorMessage = mValidationText
         If mValidationText <> "" Then
            pnlLinks.AddClass("weltavel-invalid-panel")
         Else
            pnlLinks.RemoveClass("weltavel-invalid-panel")
         End If
      End Set
   End Property

   ''' <summary>
   ''' Leaving the links panel runs the link-count validation and raises FieldChanged through
   ''' CheckForChangeAndNotify, then drops the focus style added on enter.
   ''' </summary>
   Private Sub FieldControl_LinkBase_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles pnlLinks.FocusLeave
      Try
         CheckForChangeAndNotify()
         pnlLinks.RemoveClass("weltavel-focus-panel")
      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelWebGuiError.CWG035(ex, Me.mzDisplayItem))
      End Try
   End Sub

   Private Sub FieldControl_LinkBase_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles pnlLinks.FocusEnter
      Try
         pnlLinks.AddClass("weltavel-focus-panel")
      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
      End Try
   End Sub

   ''' <summary>
   ''' Does nothing for read-only fields or Display mode. In Update mode with no changed links, an
   ''' earlier message is cleared, with a notification only if there was one. Otherwise non-deleted
   ''' links are counted against the source part limits, and a MaxLinks of 0 skips the upper check.
   ''' For example, MinLinks 2 with one link gives "There is only 1 link. The minimum number of
   ''' links permitted ... is 2." A maximum breach replaces a minimum message. FieldChanged is
   ''' raised whenever the end is reached.
   ''' </summary>
   Protected Sub CheckForChangeAndNotify()
      If mblnReadOnly Then Exit Sub  'if readonly then no need to refresh its containers
      If meDisplayMode = DisplayMode.Display Then
         Exit Sub
      End If

      If (meDisplayMode = DisplayMode.Update) AndAlso (mzLinkset.CILinks.LinksCount_Changed = 0) Then
         '*** Depending on whether a field can have a value (false state) 
         'i.e. carefully not invoking the base and resetting the validationtext value as the text value of '' already achieves our goal
         If Me.ValidationText <> "" Then
            Me.ValidationText = ""
            NotifyFieldChanged()
         End If
         Exit Sub
      End If

      '*** Flag new Error Message

      '*** Check if Number of Valid Links is less than the minimum requirement
      Dim lstrTextError As String = ""

      Dim lintLinks As Integer = mzLinkset.CILinks.LinksCount_NotDeleted
      If mzSourceValidLinkPart.MinLinks > 0 Then
         If lintLinks < mzSourceValidLinkPart.MinLinks Then
            If lintLinks = 1 Then
               lstrTextError = "There is only " & lintLinks & " link. "
            Else
               lstrTextError = "There are only " & lintLinks & " links. "
            End If
            lstrTextError &= "The minimum number of links permitted for Valid Link '" & mzValidLink.ToString_NameAndObjectID & "' is " & mzSourceValidLinkPart.MinLinks & "."
         End If
      End If

      If mzSourceValidLinkPart.MaxLinks > 0 Then
         If lintLinks > mzSourceValidLinkPart.MaxLinks Then
            lstrTextError = "There are " & lintLinks & " links which is more than the maximum number of links permitted" &
                            " for Valid Link '" & mzValidLink.ToString_NameAndObjectID &
                            "' which is " & mzSourceValidLinkPart.MaxLinks
         End If

      End If

      Me.ValidationText = lstrTextError

      NotifyFieldChanged()

   End Sub

   Protected Overridable Sub SetReadOnly()
      Throw New NotImplementedException("SetReadOnly must be overridden")
   End Sub

   ''' <summary>
   ''' A 3 pixel left border, red when mandatory and transparent otherwise, so the border width and
   ''' layout stay the same in both states.
   ''' </summary>
   Protected Sub SetMandatoryIndicator(ByVal rblnMandatory As Boolean)
      If rblnMandatory = True Then
         MyBase.SetStyle(String.Format("border-left: {0}px solid red;", 3))
      Else
         MyBase.SetStyle(String.Format("border-left: {0}px solid transparent;", 3))
      End If
   End Sub

   Protected Overridable Sub SetMandatory()
      Throw New NotImplementedException("SetMandatory must be overridden")
   End Sub

   Protected Overridable Sub UpdateHandlerAddedLink(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzCI As CIObject)
      Throw New NotImplementedException("UpdateHandlerAddedLink must be overridden")
   End Sub

   'ONLY REDRAW CONTENT IF not IsChanged
   ' all existing controls should update, even if it is .isChanged (table sorts/filter
   Public Overridable Sub UpdateHandler(ByVal reAction As ObjectAction, ByVal rstrObjID As String,
                                 ByVal rzWeltavelObject As WeltavelObject) _
                                 Implements IUpdateHandler.UpdateHandler
      Throw New NotImplementedException("UpdateHandler must be overridden")
   End Sub

   Protected Overridable Sub ProcessFinalStateChange()
      Throw New NotImplementedException("ProcessFinalStateChange must be overridden")
   End Sub

   ''' <summary>
   ''' Keyboard paste follows the same rules as the button by requiring PasteButton to be visible.
   ''' </summary>
   Protected Sub ProcessPaste()
      If PasteButton.Visible = False Then Exit Sub

      PasteFromClipboard()
      CheckForChangeAndNotify()
   End Sub

   ''' <summary>
   ''' Cut needs the Unlink button visible and enabled. Links are removed only after the copy to the
   ''' clipboard returns 4 or less, so a failed copy leaves them in place.
   ''' </summary>
   Protected Sub ProcessCut()

      If mblnReadOnly Then Exit Sub
      If Me.DeleteLinkButton.Visible = False Then Exit Sub
      If Not DeleteLinkButton.Enabled Then Exit Sub

      If CopyLinkedItemsToWeltavelClipboard() > 4 Then
         Exit Sub
      End If
      RemoveSelectedLinks()
      CheckForChangeAndNotify()

   End Sub

   ''' <summary>
   ''' Same gates as cut, without the clipboard copy.
   ''' </summary>
   Protected Sub ProcessDelete()
      If mblnReadOnly Then Exit Sub
      If DeleteLinkButton.Visible = False Then Exit Sub
      If Not DeleteLinkButton.Enabled Then Exit Sub

      RemoveSelectedLinks()
      CheckForChangeAndNotify()
   End Sub

   Protected Overridable Sub RemoveSelectedLinks()
      Throw New NotImplementedException
   End Sub

   Protected Overridable Function CopyLinkedItemsToWeltavelClipboard() As Integer
      Throw New NotImplementedException
   End Function

   ''' <summary>
   ''' The toggle flips the backing field, and the setter then assigns the checkbox the value the
   ''' user just clicked, so the two agree and ProcessFinalStateChange refreshes. For example, with
   ''' Hide True the box is unchecked; ticking it sets Hide False, and the setter assigns Checked
   ''' True, which it already is.
   ''' </summary>
   Private Sub CheckboxShowFinalItems_CheckChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CheckboxShowFinalItems.CheckChanged
      Try
         Me.ButtonStrip.Focus()
         HideItemsInFinalState = Not HideItemsInFinalState
      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
      End Try
   End Sub

   '*** A Properly in lieu of Pressed to hide the Displayed items
   Public Property HideItemsInFinalState() As Boolean
      Get
         Return mblnHideItemsInFinalState
      End Get
      Set(ByVal value As Boolean)
         ' An equal value exits early, so ProcessFinalStateChange runs only on a real change.
         If mblnHideItemsInFinalState = value Then Exit Property
         mblnHideItemsInFinalState = value
         Me.CheckboxShowFinalItems.Checked = Not value
         ProcessFinalStateChange()
      End Set
   End Property

   Public ReadOnly Property IsReadOnly As Boolean Implements IValidateControl.IsReadOnly
      Get
         Return mblnReadOnly
      End Get
   End Property

   Private Sub LinkActionsButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      Try
         Me.ButtonStrip.Focus()
      Catch ex As Exception
         Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
      End Try
   End Sub

End Class
