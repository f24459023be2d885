' Menu item that opens the action history of each selected object, with one history display per
' object, in selection order.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_DisplayHistory
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "History")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "Performing archaeology...", "weltavel-icon-history")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rContextMenu As WeltavelContextMenu)
      For Each lzWeltavelObject As WeltavelObject In rContextMenu.SelectedItems
         WeltavelCommonFunctions.DisplayActionHistory(BrowserWindow, lzWeltavelObject.ObjectID)
      Next
   End Sub
End Class
