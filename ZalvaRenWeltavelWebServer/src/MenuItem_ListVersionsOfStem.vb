' Menu item that lists the versions of each selected stem in one call. The title is built from the
' stems' coloured descriptions.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_ListVersionsOfStem
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "List Versions of Stem")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-itemVersion")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Dim lzCIList As New KeyList
      Dim lzStringList As New Common.Strings

      For Each lzThing As LiveObject In rzContextMenu.SelectedItems
         ' Only IDs with the "CIS:" prefix count. Their IDs and descriptions are added in step, so
         ' the two lists stay aligned.
         If lzThing.ObjectID.StartsWith("CIS:") Then
            lzCIList.Add(lzThing.ObjectID)
            lzStringList.Add(GetColouredObjectSpec(lzThing.ToString, DisplayMode.Display))
         End If
      Next
      WeltavelCommonFunctions.ListVersionsOfStem(MyBase.BrowserWindow, lzCIList, lzStringList.ToString, False)

   End Sub
End Class
