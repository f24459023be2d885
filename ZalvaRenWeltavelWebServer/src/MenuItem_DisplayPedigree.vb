' Menu item that shows the version pedigree for each selected stem or version. The choice of call
' depends on the kind of object ID, then on the object's runtime class.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_DisplayPedigree
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "Version Pedigree")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-versionPedigree")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      For Each lzThing As LiveObject In rzContextMenu.SelectedItems
         ' The case is chosen from the ID string, not from the object's class. So a version ID can
         ' arrive as a full CIVersion or as a bare ObjectSpec. Other ID kinds are ignored.
         Select Case lzThing.ObjectID.GetWeltavelObjectTypeFromObjectId()
            Case WeltavelObjectType.CIStem
               Globals.GetDesktop(MyBase.BrowserWindow).DisplayPedigree(lzThing.ObjectID)

            Case WeltavelObjectType.CIVersion
               ' A full CIVersion supplies both its stem and its own ID. An ObjectSpec gives only
               ' the ID, and any other class does nothing.
               If TypeOf lzThing Is CIVersion Then
                  Globals.GetDesktop(MyBase.BrowserWindow).DisplayPedigree(CType(lzThing, CIVersion).CIStem, CType(lzThing, CIVersion).ObjectID)
               ElseIf TypeOf lzThing Is ObjectSpec Then
                  Globals.GetDesktop(MyBase.BrowserWindow).DisplayPedigree(CType(lzThing, ObjectSpec).ObjectID)
               End If

         End Select
      Next
   End Sub
End Class
