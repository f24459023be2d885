' Menu item that prints the selected objects. Links and CI objects already in memory are printed
' as they are. If any other kind is selected, the whole selection is fetched again by ID before
' printing.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_PrintCI
   Inherits WeltavelMenuItem

   Public ReQueryToRefreshLiveObjects As Boolean

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "Print")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-actionPrint")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Dim lzLiveObjects As New LiveObjects
      Dim lzList As New KeyList
      Dim lzPrinter As ItemPrinter

      For Each lzLiveObject As LiveObject In rzContextMenu.SelectedItems
         If TypeOf lzLiveObject Is CILink OrElse TypeOf lzLiveObject Is CIObject Then
            lzLiveObjects.Add(lzLiveObject)
         Else
            ' One object of another kind is enough to force a re-fetch of the whole selection.
            Me.ReQueryToRefreshLiveObjects = True
         End If
         ' Every ID is recorded, whatever its kind, so a re-fetch covers the full selection in
         ' order.
         lzList.Add(lzLiveObject.ObjectID)
      Next

      ' If the flag is true here, whether a caller or the loop set it, the objects gathered above
      ' are discarded and replaced.
      If Me.ReQueryToRefreshLiveObjects Then
         lzLiveObjects = ItemPrinter.GetItemsForPrinting(rzContextMenu.BrowserWindow, lzList)
      End If

      lzPrinter = New ItemPrinter(lzLiveObjects)
      lzPrinter.Print(rzContextMenu.BrowserWindow)
   End Sub
End Class
