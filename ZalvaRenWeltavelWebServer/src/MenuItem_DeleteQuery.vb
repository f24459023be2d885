' Menu item that deletes the selected user queries after the user confirms. The click only opens a
' Yes/No box. The actual deletion runs later in ConfirmDelete, when that box closes.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_DeleteQuery
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "Delete")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-actionDelete")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      ' The wording follows the selection count: 1 gives "query" and 3 gives "queries". Nothing is
      ' deleted here.
      BrowserWindow.ConfirmBox("Confirm Delete", String.Format("Are you sure that you want to delete the selected quer{0}?", If(rzContextMenu.SelectedItems.Count = 1, "y", "ies")), Wasp.WebBrowserWindow.ConfirmButtons.YesNo, New Wasp.WebBrowserWindow.ConfirmBoxClosed(AddressOf ConfirmDelete))

   End Sub

   Public Sub ConfirmDelete(ByVal rResult As Wasp.WebBrowserWindow.ConfirmButton)
      ' Only Yes deletes; No leaves the queries as they are.
      If rResult <> Wasp.WebBrowserWindow.ConfirmButton.Yes Then Return
      Try
         ' Reads the selection again from the parent context menu when the box closes, so it
         ' deletes whatever is selected at that moment. An exception stops the loop, leaves
         ' earlier deletions in place and is shown in an error form.
         For Each lzPublishableItem As UserQuery In CType(MyBase.Parent, WeltavelContextMenu).SelectedItems
            WeltavelCommonFunctions.DeletePublishableItem(MyBase.BrowserWindow, lzPublishableItem.ObjectID)
         Next
      Catch lzException As Exception
         Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(lzException))
      End Try
   End Sub
End Class
