' Builds an HTML status page listing every web session with its last call time. For sessions with
' a signed-in Weltavel user, it also lists that user and each browser window with its desktop tabs
' and forms. Display creates the form, fills it through Initialize and then shows it, so the page
' is a snapshot taken once at that point.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.UI
Imports System.Text

Partial Public Class Form_WebServerStatus
    Inherits WebForm

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.Fit)
        InitializeComponent()
    End Sub

    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow) As Form_WebServerStatus
        Dim zForm As New Form_WebServerStatus(rBrowserWindow)
        zForm.Initialize()
        zForm.Show()

        Return zForm
    End Function

    Private Sub Initialize()

        Dim strb As New Text.StringBuilder("<HTML><UL>")
        For Each zWebSession As WebSession In Wasp.Globals.WebApp.SessionManager.Sessions
            strb.Append("<LI>")
            ' Times use a day-first, 24-hour format with seconds.
            strb.Append(String.Format("Session: {0}<BR>Last call: {1}", zWebSession.Id, zWebSession.LastCall.ToString("dd/MM/yyyy HH:mm:ss")))

            ' Sessions without a Weltavel session entry, or whose Weltavel session has no user
            ' (a failed logon or a sign-out leaves the entry), list only their ID and last call.
            If zWebSession.UserData.ContainsKey("CIMERASESSION") AndAlso CType(zWebSession.UserData.Item("CIMERASESSION"), UI.Session).User IsNot Nothing Then
                Dim zWeltavelSession As UI.Session = zWebSession.UserData.Item("CIMERASESSION")
                ' The user's full name is HTML-encoded before it goes into the markup.
                strb.Append(String.Format("<BR>User: {0} ({1})", System.Net.WebUtility.HtmlEncode(zWeltavelSession.User.FullName), zWeltavelSession.User.Userid))

                strb.Append("<UL>")
                ' ToList walks a copy of the window collection, so the loop does not iterate the
                ' manager's live values.
                For Each zBrowserWindow As WebBrowserWindow In zWebSession.BrowserWindowManager.BrowserWindows.Values.ToList
                    strb.Append("<LI>")
                    strb.Append(String.Format("Browser Window: {0}<BR>Last call: {1}", zBrowserWindow.Id, zBrowserWindow.LastCall.ToString("dd/MM/yyyy HH:mm:ss")))

                    Dim zDesktopTabs As New List(Of DesktopTabPanel)
                    Dim zDesktopForms As New List(Of WebForm)
                    ' Components are sorted into tabs and other forms, and anything else is left
                    ' out. Tabs are listed before forms, whatever their order in the manager.
                    For Each zComponent As WebComponent In zBrowserWindow.ComponentManager.Components.Values.ToList
                        If TypeOf zComponent Is DesktopTabPanel Then
                            zDesktopTabs.Add(CType(zComponent, DesktopTabPanel))
                        ElseIf TypeOf zComponent Is WebForm Then
                            zDesktopForms.Add(CType(zComponent, WebForm))
                        End If
                    Next

                    strb.Append("<UL>")
                    For Each zTab As DesktopTabPanel In zDesktopTabs
                        strb.Append(String.Format("<LI>Tab: {0}</LI>", zTab.Title))
                    Next
                    For Each zForm As WebForm In zDesktopForms
                        strb.Append(String.Format("<LI>Window: {0}</LI>", zForm.Title))
                    Next
                    strb.Append("</UL>")

                    strb.Append("</LI>")
                Next
                strb.Append("</UL>")

            End If

            strb.Append("</LI>")
        Next
        strb.Append("</UL></HTML>")

        ' The markup is assigned in one step after all sessions have been written.
        Me.InfoHtml.Html = strb.ToString

    End Sub

End Class
