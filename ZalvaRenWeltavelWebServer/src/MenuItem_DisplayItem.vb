' Menu item that opens each selected object in the view that suits its type. CIs, stems and
' versions open as items by ID. User queries open in the query editor.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_DisplayItem
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      MyBase.New(rBrowserWindow, "Display", False, Nothing, "Fetching item...", "weltavel-icon-item")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rContextMenu As WeltavelContextMenu)
      For Each lzLiveObject In rContextMenu.SelectedItems
         ' An implicit conversion, so each selected entry must be a WeltavelObject.
         Dim lzWeltavelObject As WeltavelObject = lzLiveObject
         Dim lstrObjectId As String = lzWeltavelObject.ObjectID

         ' The type comes from the object itself. Any type not listed here is ignored without a
         ' message.
         Select Case lzWeltavelObject.WeltavelObjectType
            Case WeltavelObjectType.CI, WeltavelObjectType.CIStem, WeltavelObjectType.CIVersion
               Globals.GetDesktop(Me.BrowserWindow).DisplayItem(lstrObjectId)

            Case WeltavelObjectType.UserQuery
               Globals.GetDesktop(Me.BrowserWindow).DisplayQuery(CType(lzWeltavelObject, UserQuery), PublishableItemDisplayMode.Edit)

         End Select
      Next
   End Sub
End Class
