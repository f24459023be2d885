' Copies the selected entries that are CIObject or ObjectSpec to the Weltavel clipboard through
' WeltavelCommonFunctions, silently skipping entries of any other type.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class MenuItem_CopyToWeltavelClipboard : Inherits WeltavelMenuItem

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
		Me.New(rBrowserWindow, "Copy to Clipboard")
	End Sub

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
		MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "x-fa fa-clipboard")
	End Sub

	Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)

		Dim lzLoH As New LiveObjects
		For Each lzSelectedItem In rzContextMenu.SelectedItems
			If TypeOf lzSelectedItem Is CIObject OrElse TypeOf lzSelectedItem Is ObjectSpec Then
				lzLoH.Add(lzSelectedItem)
			End If
		Next

		' A selection holding only other types yields an empty collection, and the clipboard call
		' is skipped.
		If lzLoH.Count > 0 Then
			WeltavelCommonFunctions.CopyItemsToWeltavelClipboard(Me.BrowserWindow, lzLoH)
		End If

	End Sub

End Class
