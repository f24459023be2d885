' Menu item that runs a web plug-in. Its caption comes from the plug-in's own description, and it
' keeps a reference to the plug-in. On a click it calls the plug-in manager in the way that
' matches the plug-in's kind.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class MenuItem_PlugIn
   Inherits WeltavelMenuItem

   Private mzPlugIn As WeltavelWebPlugIn

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rzPlugIn As WeltavelWebPlugIn, ByVal rMaskMessage As String, Optional ByVal rTooltip As String = "")
      MyBase.New(rBrowserWindow, rzPlugIn.GetDescription(), False, Nothing, rMaskMessage)

      MyBase.ToolTipText = rTooltip
      mzPlugIn = rzPlugIn
   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      ' The first matching case wins, so the object-action check runs before the standard one. A
      ' plug-in of neither kind does nothing.
      Select Case True
         Case TypeOf mzPlugIn Is WeltavelWebPlugInObjectAction
            ' Object-action plug-ins receive the whole selection, copied into a fresh collection.
            ' Standard plug-ins receive no selection.
            Dim lzCIList As New WeltavelObjects

            For Each lzCIObject As WeltavelObject In rzContextMenu.SelectedItems
               lzCIList.Add(lzCIObject)
            Next

            Globals.gzPlugInManager.CallPlugIn(BrowserWindow, CType(mzPlugIn, WeltavelWebPlugInObjectAction), lzCIList)

         Case TypeOf mzPlugIn Is WeltavelWebPlugInStandard
            Globals.gzPlugInManager.CallPlugIn(BrowserWindow, CType(mzPlugIn, WeltavelWebPlugInStandard))

      End Select
   End Sub
End Class
