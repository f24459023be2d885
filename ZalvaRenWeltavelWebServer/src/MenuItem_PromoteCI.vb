' Menu item that opens the promote form for the first selected object, aiming at a target status
' fixed when the item was built.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_PromoteCI
   Inherits WeltavelMenuItem

   Public ToStatusObjectID As String

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String, ByVal rstrToStatusObjID As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "")

      ToStatusObjectID = rstrToStatusObjID
   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      ' Only entry 0 is used, so the selection must not be empty. Any further selections are
      ' ignored.
      Form_Promote.DisplayModal(MyBase.BrowserWindow, CType(rzContextMenu.SelectedItems(0), LiveObject).ObjectID, Me.ToStatusObjectID, Nothing)

   End Sub
End Class
