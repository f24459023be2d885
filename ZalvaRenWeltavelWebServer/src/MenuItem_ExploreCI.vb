' Menu item that opens a link explorer for each selected object by its ID, making one call per
' object in selection order.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_ExploreCI
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "Explore")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-exploreLinks")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      For Each lzLiveObject As LiveObject In rzContextMenu.SelectedItems
         WeltavelCommonFunctions.ExploreCI(MyBase.BrowserWindow, lzLiveObject.ObjectID)
      Next

   End Sub
End Class
