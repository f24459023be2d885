' Provides LoadCreateSubmenu, which refills a given entry's submenu with one MenuItem_CreateCI for
' each creatable item type that the bucket accepts.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public MustInherit Class WeltavelObjectListViewContextMenu : Inherits WeltavelListViewContextMenu

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)

		MyBase.New(rBrowserWindow)

	End Sub

	Protected Sub LoadCreateSubmenu(ByVal rzBucket As Bucket, ByVal rzMenuItemToAddTo As WebMenuItem)

		' A Nothing bucket returns before the Clear, leaving any existing submenu entries in
		' place.
		If rzBucket Is Nothing Then Exit Sub

		Dim i As Integer
		rzMenuItemToAddTo.SubMenu.Items.Clear(True)

		' CITypes is indexed here from 1 through Count.
		For i = 1 To gzSession.Cache.CITypes.Count
			Dim zCIType As ItemType = gzSession.Cache.CITypes(i)
			If zCIType.IsCreatable AndAlso rzBucket.ValidItemTypes.Contains(zCIType.ObjectID) Then
				rzMenuItemToAddTo.SubMenu.Items.Add(New MenuItem_CreateCI(BrowserWindow, zCIType.ToString, rzBucket.ObjectID, zCIType.ObjectID))
			End If
		Next

	End Sub

End Class
