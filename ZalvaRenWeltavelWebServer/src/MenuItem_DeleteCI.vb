' Menu item that gathers every selected object into one collection and hands that collection to
' the shared delete routine in a single call.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_DeleteCI
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "Delete")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-itemDelete")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Dim lzLiveObjects As New LiveObjects()

      ' The loop cast throws if any selected entry is not a LiveObject, so no partial list is
      ' handed on.
      For Each lzCI As LiveObject In rzContextMenu.SelectedItems
         lzLiveObjects.Add(lzCI)
      Next

      WeltavelCommonFunctions.DeleteCIs_Prompt(BrowserWindow, lzLiveObjects)

   End Sub
End Class
