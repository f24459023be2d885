' Menu item that opens each selected user query in the query editor, one per query. The loop cast
' fails on any entry that is not a UserQuery.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_EditQuery
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "Edit")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-actionEdit")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      For Each lzLiveObject As UserQuery In rzContextMenu.SelectedItems
         Globals.GetDesktop(Me.BrowserWindow).DisplayQuery(lzLiveObject, PublishableItemDisplayMode.Edit)
      Next
   End Sub

End Class
