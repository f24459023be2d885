' Builds the context menu for list rows whose Tag holds an ObjectSpec, adding a fixed list of
' entries that the MenuItemEntry enum names by position. BuildMenu copies the row tags into
' SelectedItems, which the entries' click handlers later read. It then reveals entries by
' selection size (several are capped at five), by whether every selection shares one object type
' and item type, and last hides write actions for read-only users. Entries 4 (Promote submenu
' parent) and 6 (pedigree) are also addressed by raw number, so reordering the Items list breaks
' those lines too.
Imports System.Collections.Generic
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class ObjectSpecContextMenu : Inherits WeltavelObjectListViewContextMenu

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)

		MyBase.New(rBrowserWindow)

		Items.Add(New MenuItem_DisplayItem(BrowserWindow))
		Items.Add(New MenuItem_ExploreCI(BrowserWindow))

		Items.Add(New MenuItem_UpdateItem(BrowserWindow))
		Items.Add(New MenuItem_DeleteCI(BrowserWindow))
		Items.Add(New WebMenuItem(BrowserWindow, "Promote", True, Nothing, "", "weltavel-icon-itemPromote"))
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
		Items.Add(New MenuItem_CopyToWeltavelClipboard(BrowserWindow))
		Items.Add(New WebMenuSeparator(BrowserWindow))

		DefaultItem = MenuItemEntry.ITEM_DISPLAY

	End Sub

	Public Overrides Sub BuildMenu(ByVal rzSelectedItems As List(Of DataStoreRow))

		ClearMenu()

		If rzSelectedItems.Count = 0 Then Exit Sub

		' Each Tag is treated as an ObjectSpec: the first is assigned to zFirstItemSpec and the
		' loop below iterates them as ObjectSpec.
		SelectedItems = New ArrayList
		For Each mzItem As DataStoreRow In rzSelectedItems
			SelectedItems.Add(mzItem.Tag)
		Next

		' With six rows selected, Display, Explore and Update stay hidden.
		Items(MenuItemEntry.ITEM_DISPLAY).Visible = (rzSelectedItems.Count <= 5)
		Items(MenuItemEntry.ITEM_CONFIGEXPLORE).Visible = (rzSelectedItems.Count <= 5)
		Items(MenuItemEntry.ITEM_UPDATE).Visible = (rzSelectedItems.Count <= 5)

		Items(MenuItemEntry.ITEM_DELETE).Visible = True

		' - if all items are of same item-type, we add the promote submenu OR create new version item ...
		Dim zFirstItemSpec As ObjectSpec = SelectedItems(0)
		' The first selection seeds the shared type values; the loop below resets them to 0 or ""
		' when any selection differs, so later checks pass only for uniform selections. With one
		' selection the loop is skipped.
		Dim mzObjType As CIObject.CIObjectType = zFirstItemSpec.ObjType
		Dim mstrItemType As String = zFirstItemSpec.CIType

		Dim blnCreateNewVersionFound As Boolean = True

		Dim mblnEditAssigneeFound As Boolean = True

		If SelectedItems.Count > 1 Then

			For Each mzOBS As ObjectSpec In SelectedItems
				If mzOBS.ObjType <> mzObjType Then mzObjType = 0
				If mzOBS.CIType <> mstrItemType Then mstrItemType = ""

				If mzOBS.ObjType = CIObject.CIObjectType.CIVersion Then blnCreateNewVersionFound = False
				If mblnEditAssigneeFound = True Then
					If Not (mzOBS.ObjType = CIObject.CIObjectType.CIVersion AndAlso gzSession.Cache.CITypes(mzOBS.CIType).CIVFields.Exists("FLD:O$CIASSIGNEE")) AndAlso Not (mzOBS.ObjType = CIObject.CIObjectType.NonVersionable AndAlso gzSession.Cache.CITypes(mzOBS.CIType).CIFields.Exists("FLD:O$CIASSIGNEE")) Then
						mblnEditAssigneeFound = False
					End If
				End If
			Next

		End If

		' The stem entry appears only for a single version; two versions of one type leave it
		' hidden.
		If mzObjType = CIObject.CIObjectType.CIVersion Then Items(MenuItemEntry.ITEM_DISPLAYSTEM).Visible = (rzSelectedItems.Count = 1)

		If mzObjType = CIObject.CIObjectType.CIStem Then Items(MenuItemEntry.ITEM_DISPLAYVERSIONSOFSTEM).Visible = (rzSelectedItems.Count = 1)

		' For one non-versionable item or one version, entry 4 is shown and its submenu is filled
		' from the first spec. For several such items, the multiple-promote entry needs a shared
		' CIType; one type-A plus one type-B version leaves mstrItemType as "", which shows
		' neither entry.
		If mzObjType = CIObject.CIObjectType.NonVersionable OrElse mzObjType = CIObject.CIObjectType.CIVersion Then
			If SelectedItems.Count = 1 Then
				Items(4).Visible = True
				Call WeltavelCommonFunctions.LoadPromoteSubmenu(BrowserWindow, Items(4), zFirstItemSpec)
			Else
				If mstrItemType <> "" Then
					Items(MenuItemEntry.ITEM_PROMOTE_MULTIPLE).Visible = True
				End If
			End If
		End If

		Items(MenuItemEntry.ITEM_HISTORY).Visible = (rzSelectedItems.Count <= 5)

		Items(MenuItemEntry.ITEM_PRINT).Visible = True
		Items(MenuItemEntry.ITEM_REPORT).Visible = True
		Items(MenuItemEntry.ITEM_LIST).Visible = True
		Items(MenuItemEntry.ITEM_LISTSEPARATOR).Visible = True

		Items(MenuItemEntry.ITEM_LISTITEMSRELATED).Visible = True

		Items(MenuItemEntry.ITEM_CLIPBOARD_SEP).Visible = True
		Items(MenuItemEntry.ITEM_COPYTOCLIPBOARD).Visible = True

		' Position 6 is the pedigree entry, shown only for uniform stems or versions, up to five
		' of them.
		If mzObjType = CIObject.CIObjectType.CIStem OrElse mzObjType = CIObject.CIObjectType.CIVersion Then Items(6).Visible = (rzSelectedItems.Count <= 5)

		' Add any custom items from our SessionData
		Items(MenuItemEntry.ITEM_CUSTOM_SEP).Visible = Me.AddCustomItemsToMenu

		'Readonly mode - Hide Non Readonly Functions
		If gzSession.User.AccessLevel = User.eAccessLevel.ReadOnly Then
			' These assignments override the visibility set above, so this block must stay after
			' those steps for read-only users to lose delete, both promote entries, update and the
			' clipboard pair.
			Items(MenuItemEntry.ITEM_DELETE).Visible = False
			Items(MenuItemEntry.ITEM_PROMOTE_MULTIPLE).Visible = False
			Items(MenuItemEntry.ITEM_PROMOTE_SINGLE).Visible = False
			Items(MenuItemEntry.ITEM_UPDATE).Visible = False

			Items(MenuItemEntry.ITEM_CLIPBOARD_SEP).Visible = False
			Items(MenuItemEntry.ITEM_COPYTOCLIPBOARD).Visible = False

		End If

	End Sub

	''' <summary>
	''' Each value is the index of the constructor's entry at that position, from 0 (Display) to 17
	''' (the last separator).
	''' </summary>
	Public Enum MenuItemEntry As Integer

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
		ITEM_LISTSEPARATOR

		ITEM_LISTITEMSRELATED
		ITEM_DISPLAYSTEM
		ITEM_DISPLAYVERSIONSOFSTEM

		ITEM_CLIPBOARD_SEP
		ITEM_COPYTOCLIPBOARD

		ITEM_CUSTOM_SEP
	End Enum


End Class
