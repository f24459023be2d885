' Menu item that lists items related to every selected object in one view. The title names the
' first selection and counts the rest.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_ListRelatedCIs
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "List related Items")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "x-fa fa-bars")

   End Sub


   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Dim lzObjectList As New KeyList
      Dim lstrTitle As String

      ' Reads entry 0 directly, so the selection must hold at least one object.
      lstrTitle = GetColouredObjectSpec(CType(rzContextMenu.SelectedItems(0), LiveObject).ToString, DisplayMode.Display)

      If rzContextMenu.SelectedItems.Count > 1 Then
         ' With 2 selected the suffix is " + 1 more item", and with 4 selected it is " + 3 more
         ' items".
         lstrTitle &= $" + {rzContextMenu.SelectedItems.Count - 1} more item{If(rzContextMenu.SelectedItems.Count > 2, "s", "")}"
      End If

      For Each lzLiveObject As LiveObject In rzContextMenu.SelectedItems
         lzObjectList.Add(lzLiveObject.ObjectID)
      Next


      WeltavelCommonFunctions.ListItemsRelatedTo(MyBase.BrowserWindow, lzObjectList, lstrTitle)

   End Sub
End Class
