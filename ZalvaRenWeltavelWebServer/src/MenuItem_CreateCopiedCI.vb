' Menu item that creates a copy of each selected object, making one call per object. Objects whose
' type value lies outside 0 to 1 are skipped.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_CreateCopiedCI
   Inherits WeltavelMenuItem

   Public CIToCopyID As String

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "Creating item...", "weltavel-icon-itemCopy")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rContextMenu As WeltavelContextMenu)
      For Each lzThing As WeltavelObject In rContextMenu.SelectedItems
         Select Case lzThing.WeltavelObjectType
            ' Only the type values 0 and 1 lead to a copy. Every other selected object is passed
            ' over without any message.
            Case 0 To 1
               WeltavelCommonFunctions.CreateCopiedCI(BrowserWindow, lzThing.ObjectID)
            Case Else
         End Select

      Next
   End Sub
End Class
