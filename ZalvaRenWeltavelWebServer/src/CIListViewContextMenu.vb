' Builds and refreshes the right-click menu for configuration items, either from selected list
' rows or from a single live object shown on a display-item form. The constructor creates one
' fixed set of menu items. Each build call then decides which of those items are visible, from the
' selection size, the object types, the calling component and the public fields set beforehand.
' Create entries get their captions, type, bucket and submenus from Session.Cache. For read-only
' users the list view and the CI display and update forms hide every create and modify entry.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Wasp.Support
Imports ZalvaRen.Weltavel.Common

''' <summary>
''' A context menu as displayed in the List browser tree view
''' </summary>
Public Class CIListViewContextMenu
  Inherits WeltavelObjectListViewContextMenu


  ''' <summary>
  ''' Describes what the menu was opened on; BuildMenu_FromCIObject sets CI, CIV or Unknown, and
  ''' ObjectSpec enables the extra early block in the general branch.
  ''' </summary>
  Public Enum ContentType As Int32
    Unknown
    CI
    CIV
    Mixed
    ObjectSpec
  End Enum

  ''' <summary>
  ''' Names the component that opens the menu; each Link* value and FormDisplayItem_CICreate get a
  ''' short fixed set of entries, and the other values go through the full visibility logic.
  ''' </summary>
  Public Enum ParentComponent As Int32
    ListView
    FormDisplayItem_CIDisplay     'i.e. the menu is a sub menu attached to the configuration/explore submenu entry on the display item form
    FormDisplayItem_CIUpdate
    FormDisplayItem_CICreate
    FormDisplayItem_LinkDisplay     'i.e. as above but the item in question is a link
    FormDisplayItem_LinkUpdate
    FormDisplayItem_LinkCreate
  End Enum


  ''' <summary>
  ''' Each value is the index of an entry in Items, so the order here must match the order of
  ''' Items.Add calls in the constructor exactly; inserting or moving one without the other makes
  ''' every CType(Items(...)) cast hit the wrong entry.
  ''' </summary>
  Public Enum MenuItemEntry As Int32
    ITEM_DISPLAY
    ITEM_CONFIGEXPLORE
    ITEM_UPDATE
    ITEM_DELETE
    ITEM_PROMOTE_SINGLE
    ITEM_PROMOTE_MULTIPLE
    ITEM_PEDIGREE
    ITEM_HISTORY
    ITEM_PRINT
    ITEM_REPORT
    ITEM_LIST
    ITEM_RELATEDITEMS_SEP
    ITEM_LIST_RELATED
    ITEM_DISPLAYSTEM
    ITEM_DISPLAYVERSIONSOFSTEM
    ITEM_CREATE_SEP
    ITEM_CREATEVERSION
    ITEM_CREATECHILDITEM
    ITEM_CREATERELATEDITEM
    ITEM_CREATECOPIEDCI
    ITEM_CREATECI
    ITEM_CREATECI_SUBMENU
    ITEM_CLIPBOARD_SEP
    ITEM_BULKUPDATE_SUBMENU
    ITEM_COPYTOCLIPBOARD
    ITEM_CUSTOM_SEP
  End Enum

  ''' <summary>
  ''' Read by the create-new logic, which needs CI or CIV for any create entry to appear.
  ''' </summary>
  Public Content As ContentType
  ''' <summary>
  ''' Adds " Stem" to the create-new caption when the menu was built for an object whose ID starts
  ''' with "CIS:".
  ''' </summary>
  Public ContentTypeCIisStem As Boolean = False
  ''' <summary>
  ''' Item type used for the create-new captions, the bucket lookup and the version label; an empty
  ''' value suppresses the create-new-CI entry.
  ''' </summary>
  Public CIItemTypeID As String
  ''' <summary>
  ''' When set, and the CIV menu opens with nothing selected, this value goes to the create-version
  ''' entry as its stem ID.
  ''' </summary>
  Public CIStemID_ParentOfAllVersions As String
  ''' <summary>
  ''' When empty, the create-new entry offers a submenu of the buckets that accept CIItemTypeID
  ''' instead of creating directly.
  ''' </summary>
  Public CIBucketID As String
  ''' <summary>
  ''' Copied onto the print and report entries at the start of every build.
  ''' </summary>
  Public ReQueryToRefreshLiveObjectsBeforePrintOrReport As Boolean = True
  Public ShowCreateNewCI As Boolean = True        'when called from sub-form sometimes we don't want to create new CI => CIV and link 

  ''' <summary>
  ''' Adds one entry per MenuItemEntry value, in enum order (26 entries, indexes 0 to 25), so that
  ''' later code can address them by enum index.
  ''' </summary>
  Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
    MyBase.New(rBrowserWindow)
    Items.Add(New MenuItem_DisplayItem(BrowserWindow))
    Items.Add(New MenuItem_ExploreCI(BrowserWindow))
    Items.Add(New MenuItem_UpdateItem(BrowserWindow))
    Items.Add(New MenuItem_DeleteCI(BrowserWindow))

    ' Plain item with a submenu slot; LoadPromoteSubmenu fills it when exactly one object is
    ' selected.
    Items.Add(New WebMenuItem(BrowserWindow, "Promote", True, Nothing, "", "weltavel-icon-itemPromote", ""))
    Items.Add(New MenuItem_PromoteMultipleCIs(BrowserWindow))

    Items.Add(New MenuItem_DisplayPedigree(BrowserWindow))
    Items.Add(New MenuItem_DisplayHistory(BrowserWindow))
    Items.Add(New MenuItem_PrintCI(BrowserWindow))
    Items.Add(New MenuItem_ReportCI(BrowserWindow))
    Items.Add(New MenuItem_ListCIs(BrowserWindow))
    Items.Add(New WebMenuSeparator(BrowserWindow))

    Items.Add(New MenuItem_ListRelatedCIs(BrowserWindow))
    Items.Add(New MenuItem_DisplayStemsOfVersion(BrowserWindow))
    Items.Add(New MenuItem_ListVersionsOfStem(BrowserWindow))
    Items.Add(New WebMenuSeparator(BrowserWindow))

    Items.Add(New MenuItem_CreateCIVersion(BrowserWindow))
    Items.Add(New WebMenuItem(BrowserWindow, "Create child item", True, Nothing, "", "weltavel-icon-itemNew", ""))
    Items.Add(New WebMenuItem(BrowserWindow, "Create related item", True, Nothing, "", "weltavel-icon-itemNew", ""))
    Items.Add(New MenuItem_CreateCopiedCI(BrowserWindow, "Create copy"))
    ' Placeholder caption; the build step replaces the text and fills in type and bucket before
    ' the entry is shown.
    Items.Add(New MenuItem_CreateCI(BrowserWindow, "Create new xxxx", "", ""))
    ' Becomes a bucket submenu, or a direct create entry when only one bucket qualifies.
    Items.Add(New MenuItem_CreateCI(BrowserWindow, "Create new xxxx submenu", "", ""))
    Items.Add(New WebMenuSeparator(BrowserWindow))

    Items.Add(New WebMenuItem(BrowserWindow, "Bulk update", True, Nothing, "", "weltavel-icon-actionEdit", ""))
    Items.Add(New MenuItem_CopyToWeltavelClipboard(BrowserWindow))
    Items.Add(New WebMenuSeparator(BrowserWindow))

    ' Index 0, so a list-view menu defaults to Display item.
    DefaultItem = MenuItemEntry.ITEM_DISPLAY
  End Sub

  ''' <summary>
  ''' Each selected row carries its WeltavelObject in Tag.
  ''' </summary>
  Public Overrides Sub BuildMenu(ByVal rzSelectedItems As System.Collections.Generic.List(Of Wasp.DataStoreRow))
    ' Every row's Tag must hold a WeltavelObject, or the cast below throws.
    Dim zSelectedWeltavelObjects As New ArrayList
    For Each zDataRow As DataStoreRow In rzSelectedItems
      zSelectedWeltavelObjects.Add(CType(zDataRow.Tag, WeltavelObject))
    Next
    BuildMenuFromSelectedWeltavelObjects(zSelectedWeltavelObjects, ParentComponent.ListView)
  End Sub

  '  BuildMenu but form LiveObject
  Public Sub BuildMenu_FromCIObject(ByVal rzLiveObject As LiveObject, ByVal rzParentComponent As ParentComponent)
    ' Wraps the single form object so it can share the list-selection code path.
    Dim zSelectedWeltavelObjects As New ArrayList
    zSelectedWeltavelObjects.Add(rzLiveObject)

    ' The ID prefix decides the content kind: "CIV:" means a version, and "CIS:" or "CI:" means a
    ' CI, with the bucket read from its FLD:O$CIBUCKET field.
    If rzLiveObject.ObjectID.StartsWith("CIV:") Then
      Me.Content = ContentType.CIV
      CIItemTypeID = CType(rzLiveObject, CIVersion).CIType
    ElseIf (rzLiveObject.ObjectID.StartsWith("CIS:")) OrElse (rzLiveObject.ObjectID.StartsWith("CI:")) Then
      Me.Content = ContentType.CI
      CIItemTypeID = CType(rzLiveObject, CIStem).CIType
      CIBucketID = CType(rzLiveObject, CIObject).Fields.Item("FLD:O$CIBUCKET").Value
      ' True only for the "CIS:" prefix; a "CI:" object gets the caption without " Stem".
      ContentTypeCIisStem = rzLiveObject.ObjectID.StartsWith("CIS:")
    Else
      ' With Unknown content, the create-new logic below adds nothing.
      Me.Content = ContentType.Unknown
    End If

    ' No default entry is set when the menu belongs to a form.
    DefaultItem = -1
    BuildMenuFromSelectedWeltavelObjects(zSelectedWeltavelObjects, rzParentComponent)
  End Sub


  Private Sub BuildMenuFromSelectedWeltavelObjects(ByVal rzSelectedItems As ArrayList, ByVal rzParentComponent As ParentComponent)

    ' Copies the selection so that the entries and the later tests read from one list owned by the
    ' menu.
    SelectedItems = New ArrayList
    For Each zWeltavelObject As WeltavelObject In rzSelectedItems
      SelectedItems.Add(zWeltavelObject)
    Next
    ClearMenu()

    'When print or report a CI....if CI not in View browser, we query to get the current live object, as the cached object might not be accurate
    CType(Items(MenuItemEntry.ITEM_CREATEVERSION), MenuItem_CreateCIVersion).CIStemID = ""
    ' The create-version stem ID is blanked first, so a stem ID left over from an earlier build
    ' never carries into this one.
    Dim zMenuItem_PrintCI As MenuItem_PrintCI = CType(Items(MenuItemEntry.ITEM_PRINT), MenuItem_PrintCI)
    Dim zMenuItem_ReportCI As MenuItem_ReportCI = CType(Items(MenuItemEntry.ITEM_REPORT), MenuItem_ReportCI)
    zMenuItem_PrintCI.ReQueryToRefreshLiveObjects = ReQueryToRefreshLiveObjectsBeforePrintOrReport
    zMenuItem_ReportCI.ReQueryToRefreshLiveObjects = ReQueryToRefreshLiveObjectsBeforePrintOrReport

    ' The Link* values and FormDisplayItem_CICreate handle their menus here and skip everything
    ' after, including the read-only check; an empty selection leaves the menu as ClearMenu left
    ' it.
    If rzParentComponent = ParentComponent.FormDisplayItem_LinkCreate Then
      If rzSelectedItems.Count = 0 Then Exit Sub
      Items(MenuItemEntry.ITEM_PRINT).Visible = True
      Items(MenuItemEntry.ITEM_REPORT).Visible = True
      Items(MenuItemEntry.ITEM_LIST).Visible = True

    ElseIf rzParentComponent = ParentComponent.FormDisplayItem_LinkUpdate Then
      If rzSelectedItems.Count = 0 Then Exit Sub
      Items(MenuItemEntry.ITEM_PRINT).Visible = True
      Items(MenuItemEntry.ITEM_REPORT).Visible = True
      Items(MenuItemEntry.ITEM_LIST).Visible = True
      ' History, like the other per-item views, appears only for five or fewer selected objects.
      Items(MenuItemEntry.ITEM_HISTORY).Visible = (rzSelectedItems.Count <= 5)

    ElseIf rzParentComponent = ParentComponent.FormDisplayItem_LinkDisplay Then
      If rzSelectedItems.Count = 0 Then Exit Sub
      Items(MenuItemEntry.ITEM_PRINT).Visible = True
      Items(MenuItemEntry.ITEM_REPORT).Visible = True
      Items(MenuItemEntry.ITEM_LIST).Visible = True
      Items(MenuItemEntry.ITEM_HISTORY).Visible = (rzSelectedItems.Count <= 5)

    ElseIf rzParentComponent = ParentComponent.FormDisplayItem_CICreate Then
      ' A CI being created gets only Print and Report.
      If rzSelectedItems.Count = 0 Then Exit Sub
      Items(MenuItemEntry.ITEM_PRINT).Visible = True
      Items(MenuItemEntry.ITEM_REPORT).Visible = True


    Else

      ' The general branch serves ListView, FormDisplayItem_CIDisplay and
      ' FormDisplayItem_CIUpdate; for ObjectSpec content an empty selection ends the build before
      ' any create entries are added.
      If Content = ContentType.ObjectSpec Then
        If rzSelectedItems.Count = 0 Then Exit Sub
        Items(MenuItemEntry.ITEM_DELETE).Visible = True
        Items(MenuItemEntry.ITEM_DISPLAY).Visible = (rzSelectedItems.Count <= 5)
        Items(MenuItemEntry.ITEM_UPDATE).Visible = (rzSelectedItems.Count <= 5)
        Items(MenuItemEntry.ITEM_CONFIGEXPLORE).Visible = (rzSelectedItems.Count <= 5)
        Items(MenuItemEntry.ITEM_HISTORY).Visible = (rzSelectedItems.Count <= 5)
        Items(MenuItemEntry.ITEM_PRINT).Visible = True
        Items(MenuItemEntry.ITEM_REPORT).Visible = True
        Items(MenuItemEntry.ITEM_LIST).Visible = True
        Items(MenuItemEntry.ITEM_LIST_RELATED).Visible = True
        Items(MenuItemEntry.ITEM_COPYTOCLIPBOARD).Visible = True

      End If

      ' Offers a create-new entry that matches the content kind when the caller allows it.
      If ShowCreateNewCI Then
        Select Case Content
          Case ContentType.CI

            'No parent version - so offer to create new CI with type and bucket or type

            'Currently only set for Views, not for search results 
            If CIItemTypeID <> "" Then

              'Creation does not automatically go into a "FIRST" bucket.
              'So we need to ask the user which bucket to go into.

              If CIBucketID = "" Then
                ' No bucket is known, so a submenu entry is made for each cached bucket whose
                ' ValidItemTypes contains the type; an existing submenu is cleared first so that
                ' repeated builds don't add its entries twice.
                Dim zMenuItem_CreateCI As MenuItem_CreateCI = CType(Items(MenuItemEntry.ITEM_CREATECI_SUBMENU), MenuItem_CreateCI)
                If zMenuItem_CreateCI.SubMenu Is Nothing Then
                  zMenuItem_CreateCI.SubMenu = New WebContextMenu(BrowserWindow)
                Else
                  zMenuItem_CreateCI.SubMenu.Items.Clear(True)
                End If

                For Each zBucket As Bucket In Session.Cache.Buckets
                  If zBucket.ValidItemTypes.Contains(CIItemTypeID) Then
                    Dim zSubMenu_ConfigItemTypeBucket As New MenuItem_CreateCI(BrowserWindow, "In " & zBucket.Name, CType(zBucket, CacheObject).ObjectID, CIItemTypeID)
                    zMenuItem_CreateCI.SubMenu.Items.Add(zSubMenu_ConfigItemTypeBucket)
                  End If
                Next

                ' If no bucket accepts the type, the entry stays as ClearMenu left it.
                If zMenuItem_CreateCI.SubMenu.Items.Count > 0 Then
                  zMenuItem_CreateCI.Text = "Create new " & Session.Cache.CITypes(CIItemTypeID).Name
                  zMenuItem_CreateCI.Visible = True
                  If ContentTypeCIisStem = True Then zMenuItem_CreateCI.Text &= " Stem"

                  ' With a single qualifying bucket, the submenu is folded into the parent: it
                  ' takes the child's bucket and type and the submenu is emptied, so one click
                  ' creates directly. Example: only bucket X accepts the type, so the entry shows
                  ' "Create new <type>" and creates in X; with buckets X and Y, it opens "In X"
                  ' and "In Y".
                  If zMenuItem_CreateCI.SubMenu.Items.Count = 1 Then
                    zMenuItem_CreateCI.Bucket = CType(zMenuItem_CreateCI.SubMenu.Items(0), MenuItem_CreateCI).Bucket
                    zMenuItem_CreateCI.CIType = CIItemTypeID
                    zMenuItem_CreateCI.SubMenu.Items.Clear(True)
                  Else
                    ' With several buckets, the parent carries no type or bucket of its own, so
                    ' only a submenu child can create an item.
                    zMenuItem_CreateCI.CIType = ""
                    zMenuItem_CreateCI.Bucket = ""
                  End If
                End If

              Else
                ' With a known bucket, the direct entry is used, with no submenu.
                Dim zMenuItem_CreateCI As MenuItem_CreateCI = CType(Items(MenuItemEntry.ITEM_CREATECI), MenuItem_CreateCI)
                zMenuItem_CreateCI.Text = "Create new " & Session.Cache.CITypes(CIItemTypeID).Name
                If ContentTypeCIisStem = True Then zMenuItem_CreateCI.Text &= " Stem"
                zMenuItem_CreateCI.Visible = True
                zMenuItem_CreateCI.Bucket = CIBucketID
                zMenuItem_CreateCI.CIType = CIItemTypeID
              End If

            End If

          Case ContentType.CIV

            'Parent object known - so only offer to create new version
            If CIStemID_ParentOfAllVersions <> "" Then
              ' The new-version entry from the stem ID is added only when nothing is selected.
              If SelectedItems.Count = 0 Then
                Dim zMenuItem_CreateCIVersion As MenuItem_CreateCIVersion = AmendCreateNewVersionText()
                zMenuItem_CreateCIVersion.CIStemID = CIStemID_ParentOfAllVersions
                zMenuItem_CreateCIVersion.Visible = True
              End If

            End If

        End Select
      End If

      ' Everything from here on needs at least one selected object; each selected object must be a
      ' CIObject, because the casts below assume it.
      If SelectedItems.Count > 0 Then

        Items(MenuItemEntry.ITEM_RELATEDITEMS_SEP).Visible = True
        Items(MenuItemEntry.ITEM_CLIPBOARD_SEP).Visible = True
        Items(MenuItemEntry.ITEM_CUSTOM_SEP).Visible = True

        '*****************************
        ' Enable Items that are only valid when at least one business object in the selection list
        '*****************************

        Items(MenuItemEntry.ITEM_DELETE).Visible = True
        ' Per-item views (display, update, explore, history, pedigree) are limited to five or
        ' fewer selected objects.
        Items(MenuItemEntry.ITEM_DISPLAY).Visible = (rzSelectedItems.Count <= 5)

        If rzParentComponent <> ParentComponent.FormDisplayItem_CIUpdate Then 'we use form functionality instead of popup menu to update
          Items(MenuItemEntry.ITEM_UPDATE).Visible = (rzSelectedItems.Count <= 5)
        End If

        Items(MenuItemEntry.ITEM_CONFIGEXPLORE).Visible = (rzSelectedItems.Count <= 5)
        Items(MenuItemEntry.ITEM_HISTORY).Visible = (rzSelectedItems.Count <= 5)
        Items(MenuItemEntry.ITEM_PRINT).Visible = True
        Items(MenuItemEntry.ITEM_REPORT).Visible = True
        Items(MenuItemEntry.ITEM_LIST).Visible = True
        Items(MenuItemEntry.ITEM_LIST_RELATED).Visible = True

        Items(MenuItemEntry.ITEM_COPYTOCLIPBOARD).Visible = True

        '*****************************
        ' Now logically enable menu items based on relationship between business objects, & their types
        '*****************************
        Dim zSelectedCI As CIObject = CType(SelectedItems.Item(0), CIObject)
        ' The first selected object gives the starting object type and CI type; the loop below
        ' blanks them when the selection is mixed.
        Dim zSelectedObjectType As CIObject.CIObjectType = zSelectedCI.ObjType
        Dim zSelectedCItype As String = zSelectedCI.CIType
        ' On the update form the related-item and child-item create submenus are not built; a
        ' single selection is needed because they depend on one source object.
        If rzParentComponent <> ParentComponent.FormDisplayItem_CIUpdate Then
          'Related Items
          If SelectedItems.Count = 1 Then
            BuildNewRelatedItemMenu(zSelectedCI)
          End If

          ' Child items
          If SelectedItems.Count = 1 Then
            BuildNewChildItemMenu(zSelectedCI)
          End If
        End If


        '*****************************
        '  Determine setting for options based on selection
        '*****************************

        Dim OwnerPossible As Boolean = True
        Dim AssigneePossible As Boolean = True
        ' For more than one object, blanks the common type fields if the selection is mixed, and
        ' works out which bulk updates apply to every object.
        If SelectedItems.Count > 1 Then
          ' Assigning Nothing to the enum sets it to zero, so a mixed selection fails the bitwise
          ' test in the bulk-update block.
          For Each zWeltavelObject As CIObject In SelectedItems

            ' if the object is not same
            If zWeltavelObject.ObjType <> zSelectedObjectType Then zSelectedObjectType = Nothing

            ' if the object is not same
            If zWeltavelObject.CIType <> zSelectedCItype Then zSelectedCItype = ""

            ' Owner / Assignee properties
            If zWeltavelObject.ObjType = CIObject.CIObjectType.CIVersion Then
              ' Any version in the selection rules out a bulk owner change.
              OwnerPossible = False
            End If

            ' Assignee stays possible only while each object is either a version whose type has
            ' FLD:O$CIASSIGNEE among its version fields, or a non-versionable item whose type has
            ' it among its CI fields; stems and objects of other kinds always clear it.
            If AssigneePossible AndAlso
                      ((zWeltavelObject.ObjType <> CIObject.CIObjectType.CIVersion) OrElse
                      Not Session.Cache.CITypes(zWeltavelObject.CIType).CIVFields.Exists("FLD:O$CIASSIGNEE")) AndAlso
                       ((zWeltavelObject.ObjType <> CIObject.CIObjectType.NonVersionable) OrElse
                      Not Session.Cache.CITypes(zWeltavelObject.CIType).CIFields.Exists("FLD:O$CIASSIGNEE")) Then
              AssigneePossible = False
            End If

          Next
        End If


        '*****************************
        '  Copy
        '******************************
        If rzParentComponent <> ParentComponent.FormDisplayItem_CICreate Then
          ' A copy can be made only from exactly one stem or non-versionable item.
          If zSelectedObjectType = CIObject.CIObjectType.CIStem OrElse zSelectedObjectType = CIObject.CIObjectType.NonVersionable Then
            Items(MenuItemEntry.ITEM_CREATECOPIEDCI).Visible = (rzSelectedItems.Count = 1)
          End If
        End If

        '*****************************
        '  Stems and versions
        '******************************
        If zSelectedObjectType = CIObject.CIObjectType.CIVersion Then
          ' Opening the stem needs exactly one version selected; listing versions needs exactly
          ' one stem.
          Items(MenuItemEntry.ITEM_DISPLAYSTEM).Visible = (rzSelectedItems.Count = 1)
        End If

        If zSelectedObjectType = CIObject.CIObjectType.CIStem Then
          Items(MenuItemEntry.ITEM_DISPLAYVERSIONSOFSTEM).Visible = (rzSelectedItems.Count = 1)
        End If

        '*****************************
        '  Version Operations
        '******************************
        If zSelectedObjectType = CIObject.CIObjectType.CIStem OrElse zSelectedObjectType = CIObject.CIObjectType.CIVersion Then
          ' Only the caption is set here; the stem ID stays as blanked at the start of the build.
          AmendCreateNewVersionText()
          Items(MenuItemEntry.ITEM_CREATEVERSION).Visible = (rzSelectedItems.Count = 1)
        End If

        ' The create separator is visible when at least one create entry is visible, including the
        ' bucket submenu.
        Items(MenuItemEntry.ITEM_CREATE_SEP).Visible = Not (Not Items(MenuItemEntry.ITEM_CREATEVERSION).Visible AndAlso Not Items(MenuItemEntry.ITEM_CREATEVERSION).Visible AndAlso Not Items(MenuItemEntry.ITEM_CREATECHILDITEM).Visible AndAlso _
              Not Items(MenuItemEntry.ITEM_CREATERELATEDITEM).Visible AndAlso Not Items(MenuItemEntry.ITEM_CREATECOPIEDCI).Visible AndAlso Not Items(MenuItemEntry.ITEM_CREATECI).Visible) OrElse Items(MenuItemEntry.ITEM_CREATECI_SUBMENU).Visible

        ' Promote appears only in the list view and on the CI display form, and only for
        ' non-versionable items or versions.
        If rzParentComponent = ParentComponent.FormDisplayItem_CIDisplay OrElse rzParentComponent = ParentComponent.ListView Then
          If zSelectedObjectType = CIObject.CIObjectType.NonVersionable OrElse zSelectedObjectType = CIObject.CIObjectType.CIVersion Then
            If SelectedItems.Count = 1 Then
              ' Show the promote to single state option
              Items(MenuItemEntry.ITEM_PROMOTE_SINGLE).Visible = True
              ' Fills the promote submenu with the states available to this object.
              WeltavelCommonFunctions.LoadPromoteSubmenu(BrowserWindow, CType(Items(MenuItemEntry.ITEM_PROMOTE_SINGLE), Wasp.WebMenuItem), zSelectedCI.ToObjectSpec())
            Else
              ' Show the promote to multiple state option, but only if more than one item is selected AND all of them share the same CI Type
              If zSelectedCItype <> "" Then
                ' Bulk promotion needs all the selected objects to share one CI type.
                Items(MenuItemEntry.ITEM_PROMOTE_MULTIPLE).Visible = True
              End If
            End If

          End If
        End If

        '*****************************
        '  Bulk update menu
        '******************************
        If SelectedItems.Count > 1 Then

          ' The bulk-update submenu is rebuilt on each build; its entries are the bucket, owner
          ' and assignee updates that apply to the whole selection.
          Dim zMenuItem As WebMenuItem = CType(Items(MenuItemEntry.ITEM_BULKUPDATE_SUBMENU), WebMenuItem)
          zMenuItem.SubMenu.Items.Clear(True)
          ' add the buckets
          If zSelectedCItype <> "" AndAlso (zSelectedObjectType And (CIObject.CIObjectType.NonVersionable Or CIObject.CIObjectType.CIStem)) > 0 Then
            ' count the number of buckets
            If Session.Cache.Buckets.GetAllBucketsForType(zSelectedCItype).Count > 1 Then

              ' Reached only for a uniform non-versionable or stem selection whose type exists in
              ' more than one bucket.
              Dim zMenuItem_BulkUpdate_Bucket As New MenuItem_BulkUpdate_Bucket(BrowserWindow)
              zMenuItem.SubMenu.Items.Add(zMenuItem_BulkUpdate_Bucket)

            End If
          End If

          If OwnerPossible Then
            Dim zMenuItem_BulkUpdate_Owner As New MenuItem_BulkUpdate_Owner(BrowserWindow)
            zMenuItem.SubMenu.Items.Add(zMenuItem_BulkUpdate_Owner)
          End If

          If AssigneePossible Then
            Dim zMenuItem_BulkUpdate_Assignee As New MenuItem_BulkUpdate_Assignee(BrowserWindow)
            zMenuItem.SubMenu.Items.Add(zMenuItem_BulkUpdate_Assignee)
          End If

          ' With no bulk entry to offer, the parent stays hidden.
          If CType(Items(MenuItemEntry.ITEM_BULKUPDATE_SUBMENU), WebMenuItem).SubMenu.Items.Count > 0 Then
            Items(MenuItemEntry.ITEM_BULKUPDATE_SUBMENU).Visible = True
          End If

        End If

        If zSelectedObjectType = CIObject.CIObjectType.CIStem OrElse zSelectedObjectType = CIObject.CIObjectType.CIVersion Then
          ' Pedigree applies to stems and versions, for five or fewer selected objects.
          Items(MenuItemEntry.ITEM_PEDIGREE).Visible = (rzSelectedItems.Count <= 5)
        End If

        '*****************************
        '  Custom Plugin Items
        '******************************
        Items(MenuItemEntry.ITEM_CUSTOM_SEP).Visible = AddCustomItemsToMenu()

      End If

      'If user is read-only in case these operations are not allowed
      If Session.User.AccessLevel = User.eAccessLevel.ReadOnly Then

        ' Runs after every visibility rule above, so it overrides them all for read-only users,
        ' whatever the selection.
        Items(MenuItemEntry.ITEM_BULKUPDATE_SUBMENU).Visible = False
        Items(MenuItemEntry.ITEM_CREATE_SEP).Visible = False

        Items(MenuItemEntry.ITEM_CREATECI).Visible = False
        Items(MenuItemEntry.ITEM_CREATECI_SUBMENU).Visible = False
        Items(MenuItemEntry.ITEM_CREATECOPIEDCI).Visible = False
        Items(MenuItemEntry.ITEM_CREATECHILDITEM).Visible = False
        Items(MenuItemEntry.ITEM_CREATERELATEDITEM).Visible = False
        Items(MenuItemEntry.ITEM_CREATEVERSION).Visible = False

        Items(MenuItemEntry.ITEM_DELETE).Visible = False
        Items(MenuItemEntry.ITEM_PROMOTE_MULTIPLE).Visible = False
        Items(MenuItemEntry.ITEM_PROMOTE_SINGLE).Visible = False
        Items(MenuItemEntry.ITEM_UPDATE).Visible = False
        Items(MenuItemEntry.ITEM_CLIPBOARD_SEP).Visible = False
        Items(MenuItemEntry.ITEM_COPYTOCLIPBOARD).Visible = False


      End If

    End If
  End Sub


  ''' <summary>
  ''' The caption comes from the label of the FLD:A$CIVERSIONNAME display item on the CIItemTypeID
  ''' type, not on the selected object's type.
  ''' </summary>
  Private Function AmendCreateNewVersionText() As MenuItem_CreateCIVersion
    Dim zMenuItem_CreateCIVersion As MenuItem_CreateCIVersion = CType(Items(MenuItemEntry.ITEM_CREATEVERSION), MenuItem_CreateCIVersion)
    Try
      ' An empty CIItemTypeID, an unknown type or a missing display item throws here.
      Dim zVersionLabel As String = Session.Cache.CITypes.Item(Me.CIItemTypeID).CIVDisplayItems.Item("FLD:A$CIVERSIONNAME").LabelText
      zMenuItem_CreateCIVersion.Text = "Create new " & zVersionLabel
    Catch ex As Exception
      ' Any failure to get the label gives the generic caption.
      zMenuItem_CreateCIVersion.Text = "Create new version"
    End Try
    ' Returns the entry so the CIV path can set its stem ID and visibility.
    Return zMenuItem_CreateCIVersion    'in case other context has subsequent information to add to the menu
  End Function


  ''' <summary>
  ''' Fills the "Create related item" submenu with the item types that can be created and linked to
  ''' rzCI through a CI-to-CI valid link where rzCI fits the link's first end. It checks the object
  ''' kind, the type lineage and the status, then lists each creatable descendant of the second end,
  ''' grouped by bucket.
  ''' </summary>
  Public Sub BuildNewRelatedItemMenu(ByVal rzCI As CIObject)
    Dim zSubMenu_RelatedItemCreate As WebMenuItem = CType(Items(MenuItemEntry.ITEM_CREATERELATEDITEM), WebMenuItem)
    zSubMenu_RelatedItemCreate.SubMenu.Items.Clear(True)

    ' The status stays empty when the object has no FLD:O$CISTATUS field, so it can match only an
    ' empty-string entry in a status list.
    Dim zCIStatusObjectID As String = ""
    If rzCI.Fields.Exists("FLD:O$CISTATUS") Then
      zCIStatusObjectID = rzCI.Fields("FLD:O$CISTATUS").Value
    End If


    'For each link option add entry for each target CIType
    Dim zLineage As KeyList = Session.Cache.CITypes.GetAncestors(rzCI.CIType)

    For Each zValidLink As ValidLink In Session.Cache.ValidLinks
      Dim zLink As Link = Session.Cache.Links.Item(zValidLink.LinkObjectID)
      ' Only CI-to-CI links produce entries; other link types are skipped.
      If zLink.Type = Link.LinkType.CIToCILinkType Then
        For Each zParent As ValidTypeCriteria In zValidLink.Part1.ValidLinkTypes
          ' The first end must match rzCI's object kind, and its CI type must be in the lineage
          ' GetAncestors returns for rzCI's type.
          If zParent.CIObjType = rzCI.ObjType Then
            If zLineage.Contains(zParent.CITypeID) Then
              ' The status list is checked only for versions with a non-empty list; for any other
              ' object, or an empty list, the criterion passes.
              If Not (rzCI.ObjType = CIObject.CIObjectType.CIVersion AndAlso zParent.ValidStatusList.Count <> 0) OrElse zParent.ValidStatusList.Contains(zCIStatusObjectID) Then

                'Add the submenu for the related item type
                For Each zLinkedToCriteria As ValidTypeCriteria In zValidLink.Part2.ValidLinkTypes
                  ' Link ends that expect a version never produce an entry.
                  If zLinkedToCriteria.CIObjType <> CIObject.CIObjectType.CIVersion Then          'Not doing new version link just yet (no business need)
                    ' Each descendant of the target type is a candidate; it must be creatable, and
                    ' if the target end lists statuses, the initial status of its life cycle must
                    ' be one of them.
                    Dim zApplicableCITypes As Strings = Session.Cache.CITypes.GetDescendents(zLinkedToCriteria.CITypeID)
                    For Each zCITypeID As String In zApplicableCITypes

                      Dim zCIType As ItemType = Session.Cache.CITypes.Item(zCITypeID)
                      If zCIType.IsCreatable Then
                        If zLinkedToCriteria.ValidStatusList.Count = 0 OrElse zLinkedToCriteria.ValidStatusList.Contains(Session.Cache.LifeCycles.Item(zCIType.LifeCycleObjectId).InitialStatusObjectId) Then

                          'Determine the "created" link item's display name as defined on the parent field 
                          Dim zLinkMenuDisplayName As String = (New ValidLinkKey(CType(zValidLink, CacheObject).ObjectID, ValidLink.Direction.Forward)).ToString 'Use the link key on the parent CI form to work out the name to use on the menu
                          ' The forward link key is looked up as a display item on rzCI's own
                          ' form, version or CI display items by object kind; the link's
                          ' ForwardText is used when none exists. Example: type "Server" with a
                          ' form label "Hosts" gives "Server (Hosts)".
                          Dim zLabel As String = ""
                          Dim zCIType2 As ItemType = Session.Cache.CITypes.Item(rzCI.CIType)
                          If rzCI.ObjType = CIObject.CIObjectType.CIVersion Then
                            If zCIType2.CIVDisplayItems.Exists(zLinkMenuDisplayName) Then zLabel = zCIType2.CIVDisplayItems.Item(zLinkMenuDisplayName).LabelText
                          Else
                            If zCIType2.CIDisplayItems.Exists(zLinkMenuDisplayName) Then zLabel = zCIType2.CIDisplayItems.Item(zLinkMenuDisplayName).LabelText
                          End If
                          If zLabel = "" Then zLabel = zLink.ForwardText
                          zLabel = zCIType.Name & " (" & zLabel & ")"

                          ' A type in no bucket gets no entry; a type in one bucket gets a direct
                          ' entry for that bucket, fetched at index 1.
                          Dim zCreateBuckets As BucketCollection = Session.Cache.Buckets.GetAllBucketsForType(zCIType.ObjectID)
                          Select Case zCreateBuckets.Count
                            Case 0
                              'Do nothing
                            Case 1
                              zSubMenu_RelatedItemCreate.SubMenu.Items.Add(New MenuItem_CreateRelatedCI(BrowserWindow, zLabel, CType(zValidLink, CacheObject).ObjectID, (CType(rzCI, WeltavelObject)).ObjectID, zCITypeID, CType(zCreateBuckets.Item(1), CacheObject).ObjectID))
                            Case Else
                              ' With several buckets, creating in rzCI's own bucket is preferred
                              ' when the type may go there; otherwise a nested submenu lists "In
                              ' <bucket>" for every bucket the type may go in.
                              If zCreateBuckets.KeyList.Contains(rzCI.CIBucket) Then
                                zSubMenu_RelatedItemCreate.SubMenu.Items.Add(New MenuItem_CreateRelatedCI(BrowserWindow, zLabel, CType(zValidLink, CacheObject).ObjectID, (CType(rzCI, WeltavelObject)).ObjectID, zCITypeID, rzCI.CIBucket))
                              Else
                                Dim zSubMenu_RelatedItemCreate2 As New WebMenuItem(BrowserWindow, zLabel, True, Nothing, "", "", "")
                                zSubMenu_RelatedItemCreate.SubMenu.Items.Add(zSubMenu_RelatedItemCreate2)
                                For Each zCreateBucket As Bucket In zCreateBuckets
                                  zSubMenu_RelatedItemCreate2.SubMenu.Items.Add(New MenuItem_CreateRelatedCI(BrowserWindow, "In " & zCreateBucket.Name, CType(zValidLink, CacheObject).ObjectID, (CType(rzCI, WeltavelObject)).ObjectID, zCITypeID, CType(zCreateBucket, CacheObject).ObjectID))
                                Next
                              End If
                          End Select
                        End If
                      End If
                    Next
                  End If
                Next
              End If
            End If
          End If
        Next
      End If
    Next
    ' The parent entry is shown only when at least one entry was added.
    zSubMenu_RelatedItemCreate.Visible = (zSubMenu_RelatedItemCreate.SubMenu.Items.Count > 0)
  End Sub

  ''' <summary>
  ''' Hides the child-item entry; this method adds no entries to it.
  ''' </summary>
  Public Sub BuildNewChildItemMenu(ByVal rzCI As CIObject)
    Items(MenuItemEntry.ITEM_CREATECHILDITEM).Visible = False
  End Sub


End Class
