' Desktop tab strip that copies the selected tab's URL into the browser address whenever the
' selection changes.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class DesktopTabs
    Inherits WebTabPanel


    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)

        UI = "main-tabs"
    End Sub

    Private Sub WebTabPanelWithUrl_TabSelected(sender As Object, tab As WebContainerPanelControl) Handles MyBase.TabSelected
        Try
            ' Tabs that are not a DesktopTabPanel set the address to "/", and any failure is shown
            ' in a modal error form.
            Dim strUrl As String = "/"
            If TypeOf tab Is DesktopTabPanel Then
                strUrl = CType(tab, DesktopTabPanel).Url
            End If
            BrowserWindow.SetUrl(strUrl)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
    
End Class
