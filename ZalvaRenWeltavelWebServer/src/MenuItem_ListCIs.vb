' Menu item that shows all selected objects together in one item list on the desktop, with a title
' that reflects how many there are.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_ListCIs
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "List")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "x-fa fa-bars")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Dim lzCIList As New KeyList
      Dim lstrItemDescription As String

      For Each lzLiveObject As LiveObject In rzContextMenu.SelectedItems
         lzCIList.Add(lzLiveObject.ObjectID)
      Next

      ' With 1 ID the title is "Selected Item", and with 3 IDs it is "Selected Items". An empty
      ' selection also gives the singular.
      lstrItemDescription = "Selected Item"
      If lzCIList.Count > 1 Then lstrItemDescription &= "s"
      Globals.GetDesktop(MyBase.BrowserWindow).DisplayItemList(lzCIList, lstrItemDescription)

   End Sub

End Class
