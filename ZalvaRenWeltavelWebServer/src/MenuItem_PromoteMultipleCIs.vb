' Menu item that gathers every selected object into one collection and opens the bulk updater in
' status mode, so all of them are handled together.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_PromoteMultipleCIs
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "Promote")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-itemPromote")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Dim lzLiveObjects As LiveObjects

      lzLiveObjects = New LiveObjects

      ' The loop cast throws if any entry is not a LiveObject.
      For Each lzLiveObject As LiveObject In rzContextMenu.SelectedItems
         lzLiveObjects.Add(lzLiveObject)
      Next

      Form_BulkUpdater.DisplayModal(MyBase.BrowserWindow, Form_BulkUpdater.Mode.Status, lzLiveObjects, Nothing)
   End Sub
End Class
