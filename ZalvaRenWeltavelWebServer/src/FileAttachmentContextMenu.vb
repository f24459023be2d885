' Builds the right-click menu for file attachment rows. The constructor adds seven entries in a
' fixed order, and the MenuItemEntry enum indexes them by that position, so the two must change
' together. BuildMenu starts from ClearMenu and, for a non-empty selection, reveals Open,
' Download, the second separator and Properties. It also reveals Rename, Remove and the first
' separator when ReadOnly is False.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class FileAttachmentContextMenu : Inherits WeltavelListViewContextMenu

	Private mblnReadOnly As Boolean = False

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)

		MyBase.New(rBrowserWindow)

		Dynamic = True

		Items.Add(New WebMenuItem(BrowserWindow, "Open", False, Nothing, "", "weltavel-icon-fileOpen"))
		Items.Add(New WebMenuItem(BrowserWindow, "Download", False, Nothing, "", "weltavel-icon-fileDownload"))
		Items.Add(New WebMenuSeparator(BrowserWindow))
		Items.Add(New WebMenuItem(BrowserWindow, "Rename", False, Nothing, "", "weltavel-icon-fileRename"))
		Items.Add(New WebMenuItem(BrowserWindow, "Remove", False, Nothing, "", "weltavel-icon-fileDelete"))
		Items.Add(New WebMenuSeparator(BrowserWindow))
		Items.Add(New WebMenuItem(BrowserWindow, "Properties", False, Nothing, "", "weltavel-icon-properties"))

		' ITEM_OPEN is position 0, the Open entry added first above.
		DefaultItem = MenuItemEntry.ITEM_OPEN

	End Sub

	''' <summary>
	''' Each value is the index of the entry added at the same position in the constructor; for
	''' example, ITEM_SEP1 = 2 is the first separator.
	''' </summary>
	Public Enum MenuItemEntry As Integer
		ITEM_OPEN
		ITEM_DOWNLOAD
		ITEM_SEP1
		ITEM_RENAME
		ITEM_REMOVE
		ITEM_SEP2
		ITEM_PROPERTIES
	End Enum

	Public Overrides Sub BuildMenu(ByVal rzSelectedRows As List(Of Wasp.DataStoreRow))

		ClearMenu()

		' An empty selection leaves the menu as ClearMenu left it.
		If rzSelectedRows.Count = 0 Then Exit Sub

		Items(MenuItemEntry.ITEM_OPEN).Visible = True
		Items(MenuItemEntry.ITEM_DOWNLOAD).Visible = True

		If mblnReadOnly = False Then
			' Rename needs exactly one row, so selecting two rows shows Remove but not Rename.
			If rzSelectedRows.Count = 1 Then
				Items(MenuItemEntry.ITEM_RENAME).Visible = True
			End If

			Items(MenuItemEntry.ITEM_SEP1).Visible = True
			Items(MenuItemEntry.ITEM_REMOVE).Visible = True

		End If

		Items(MenuItemEntry.ITEM_SEP2).Visible = True
		Items(MenuItemEntry.ITEM_PROPERTIES).Visible = True

	End Sub

	Public Property [ReadOnly] As Boolean
		Get
			Return mblnReadOnly
		End Get
		Set(ByVal rblnNewValue As Boolean)
			mblnReadOnly = rblnNewValue
		End Set
	End Property

End Class
