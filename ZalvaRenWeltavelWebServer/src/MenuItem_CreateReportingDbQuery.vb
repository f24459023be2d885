' Menu item that opens a new, empty SQL query against the reporting database on the desktop of its
' browser window. The context menu's selection is ignored.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_CreateReportingDbQuery
   Inherits WeltavelMenuItem

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
      Me.New(rBrowserWindow, "New SQL Query (Reporting DB)")
   End Sub

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "weltavel-icon-sqlNew")

   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      Globals.GetDesktop(BrowserWindow).DisplayQuery(UserQuery.QueryType.ReportingDbSql)

   End Sub
End Class
