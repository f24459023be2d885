' Collects the top-level context menu's selected items into a LiveObjects collection and opens the
' bulk updater form modally in Assignee mode. Each selected entry is cast to CIObject by the loop,
' so any other type throws, and WeltavelMenuItem.Internal_Click_Handler then shows that exception
' as an error.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class MenuItem_BulkUpdate_Assignee : Inherits WeltavelMenuItem

Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
	Me.New(rBrowserWindow, "Update Assignee")
End Sub

Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
	MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "", "")
End Sub

Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
	Dim lzLiveObjects As New ZalvaRen.Weltavel.Common.LiveObjects
	Dim lzDQ As New ZalvaRen.Weltavel.Common.Strings

	For Each lzCIObj As ZalvaRen.Weltavel.Common.CIObject In rzContextMenu.SelectedItems
		lzLiveObjects.Add(lzCIObj)
	Next

	Form_BulkUpdater.DisplayModal(Me.BrowserWindow, Form_BulkUpdater.Mode.Assignee, lzLiveObjects, Nothing)
End Sub

End Class
