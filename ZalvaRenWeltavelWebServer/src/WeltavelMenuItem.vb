' A base class for menu items whose subclasses supply Click_Handler. The constructor subscribes
' Internal_Click_Handler to Click. That handler passes the menu returned by
' FindTopLevelContextMenu and shows any exception in a modal error form rather than letting it
' propagate.
Imports System
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public MustInherit Class WeltavelMenuItem : Inherits WebMenuItem

	Protected MustOverride Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)

	Protected Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, Optional ByVal rText As String = "", Optional ByVal rSubMenu As Boolean = False, Optional ByVal onClick As Wasp.WebMenuItem.ClickEventHandler = Nothing, Optional ByVal rMaskMessage As String = "", Optional ByVal rIconCls As String = "", Optional ByVal rIconUrl As String = "")

		MyBase.New(rBrowserWindow, rText, rSubMenu, onClick, rMaskMessage, rIconCls, rIconUrl)

		AddHandler Click, New ClickEventHandler(AddressOf Internal_Click_Handler)

	End Sub

	Public Sub Internal_Click_Handler(sender As Object, e As EventArgs)

		Try

			' Subclasses read SelectedItems from this menu argument.
			Call Click_Handler(FindTopLevelContextMenu)

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
		End Try

	End Sub

End Class
