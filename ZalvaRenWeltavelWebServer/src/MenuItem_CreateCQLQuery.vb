' Menu item that opens a new, empty CQL query on the desktop of its browser window when clicked.
' The context menu's selection plays no part.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_CreateCQLQuery
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "New CQL Query")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-cqlNew")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Globals.GetDesktop(BrowserWindow).DisplayQuery(UserQuery.QueryType.CQL)

   End Sub
End Class
