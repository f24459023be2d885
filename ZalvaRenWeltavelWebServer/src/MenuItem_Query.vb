' Menu item that runs a stored user query with the selected objects as input. The item is
' captioned with the query's display name.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_Query
   Inherits WeltavelMenuItem

   Private mzQuery As UserQuery
   Private mzSymbolic As QuerySymbolic

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzQuery As UserQuery, ByVal rzSymbolic As QuerySymbolic)
      MyBase.New(rBrowserWindow, rzQuery.PublishingOptions.DisplayName, False, Nothing)

      mzQuery = rzQuery
      mzSymbolic = rzSymbolic
   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Dim lzCIObjects As New WeltavelObjects
      Dim lzBag As QuerySymbolicBag

      ' All selected objects go into one collection, so a single query run covers the whole
      ' selection.
      For Each lziWeltavelObject As WeltavelObject In rzContextMenu.SelectedItems
         lzCIObjects.Add(lziWeltavelObject)
      Next

      lzBag = New QuerySymbolicBag
      ' The bag key is the upper-cased symbolic name. The value is the selected objects' key list,
      ' rendered with a single quote and a comma as the arguments.
      lzBag.Add(mzSymbolic.Name.ToUpper, lzCIObjects.KeyList.ToString("'", ","))

      Globals.GetDesktop(MyBase.BrowserWindow).DisplayQuery(mzQuery, lzBag)
   End Sub
End Class
