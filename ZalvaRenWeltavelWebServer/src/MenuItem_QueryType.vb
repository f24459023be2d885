' Menu item that restarts the CI explorer panel it was built with, using a bucket and a CI type.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_QueryType
   Inherits WeltavelMenuItem

   ''' <summary>
   ''' Bucket and CIType are not set by the constructor, so the creator must assign them before a
   ''' click.
   ''' </summary>
   Public Bucket As String
   Public CIType As String
   Public ReadOnly Property CiExplorer As TabPanel_CiExplorer

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String, ByVal rCiExplorer As TabPanel_CiExplorer)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "x-fa fa-search")

      CiExplorer = rCiExplorer
   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      CiExplorer.Initialize(Bucket, CIType, True)
   End Sub
End Class
