' Menu item that collects the IDs of the selected versions and asks the shared routine to show
' their stems in one call.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_DisplayStemsOfVersion
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "Display Stem")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-item")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Dim lzCIList As New KeyList

      For Each lzLiveObject As CIObject In rzContextMenu.SelectedItems
         ' Only IDs with the "CIV:" prefix are kept. Other selected objects are dropped, and the
         ' call still runs, even with an empty list.
         If lzLiveObject.ObjectID.StartsWith("CIV:") Then
            lzCIList.Add(lzLiveObject.ObjectID)
         End If
      Next

      WeltavelCommonFunctions.DisplayStemsOfVersions(CType(rzContextMenu, Wasp.WebComponent).BrowserWindow, lzCIList)

   End Sub

End Class
