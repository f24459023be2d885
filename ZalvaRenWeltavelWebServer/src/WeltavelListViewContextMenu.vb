''' <summary>
''' An abstract base for list-view context menus marked Dynamic; subclasses fill the menu per
''' selection in BuildMenu. DefaultAction turns the rows into an ArrayList of their Tag values and
''' passes it to the base overload.
''' </summary>
Public MustInherit Class WeltavelListViewContextMenu : Inherits WeltavelContextMenu

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)

		MyBase.New(rBrowserWindow)

		Dynamic = True

	End Sub

	Public MustOverride Sub BuildMenu(ByVal rzSelectedItems As List(Of Wasp.DataStoreRow))
	Public Overloads Sub DefaultAction(ByVal rzSelectedItems As List(Of Wasp.DataStoreRow), ByRef rblnHandled As Boolean)

		Dim aTags As New ArrayList
		For Each mzItem As Wasp.DataStoreRow In rzSelectedItems
			aTags.Add(mzItem.Tag)
		Next

		DefaultAction(aTags, rblnHandled)

	End Sub

End Class
