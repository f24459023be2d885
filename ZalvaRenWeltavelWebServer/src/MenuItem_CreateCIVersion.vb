''' <summary>
''' A menu item that creates new versions. When CIStemID is set, it creates one version for that
''' stem only; otherwise it casts each selected entry to CIObject and creates a version from its
''' ObjectID.
''' </summary>
Public Class MenuItem_CreateCIVersion : Inherits WeltavelMenuItem

	Public CIStemID As String

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
		Me.New(rBrowserWindow, "Create new Version")
	End Sub

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
		MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-itemNew")
	End Sub

	Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)

		If CIStemID <> "" Then
			Call WeltavelCommonFunctions.CreateCIVersion(Me.BrowserWindow, CIStemID)
		Else
			For Each lzCIObj As ZalvaRen.Weltavel.Common.CIObject In rzContextMenu.SelectedItems
				Call WeltavelCommonFunctions.CreateCIVersion(Me.BrowserWindow, lzCIObj.ObjectID)
			Next
		End If

	End Sub

End Class
