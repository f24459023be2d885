' Menu item that creates, for each selected CI, a new item of a fixed type in a fixed bucket. The
' new item is tied to that CI through one valid link, taken in the backward direction. The link,
' type and bucket IDs are fixed when the menu item is built.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_CreateRelatedCI
   Inherits WeltavelMenuItem

   Public ValidLink As String
   Public ParentCI As String
   Public ChildType As String
   Public ChildBucket As String

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String, ByVal rstrValidLinkObjID As String, ByVal rstrParentCIObjID As String, ByVal rstrChildTypeObjID As String, ByVal rstrChildBucketObjID As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-itemNew")


      ValidLink = rstrValidLinkObjID
      ParentCI = rstrParentCIObjID
      ChildType = rstrChildTypeObjID
      ChildBucket = rstrChildBucketObjID
   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      ' The loop cast fails for any selected entry that is not a CIObject.
      For Each lzItem As CIObject In rzContextMenu.SelectedItems
         WeltavelCommonFunctions.CreateRelatedCI(BrowserWindow, ChildBucket, ChildType, New ValidLinkKey(ValidLink, Common.ValidLink.Direction.Backward), lzItem.ObjectID)
      Next

   End Sub
End Class
