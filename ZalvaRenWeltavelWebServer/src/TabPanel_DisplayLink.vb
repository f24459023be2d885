' Desktop tab that shows one link in display mode by wrapping LinkPanel. The shared factories
' build the tab, initialise LinkPanel from a link or an object ID, and show any error. Once built,
' LinkPanel's events drive the tab: initialisation sets the tab's URL, a title change updates its
' title and tooltip, and closing the panel closes the tab.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Partial Public Class TabPanel_DisplayLink
  Inherits DesktopTabPanel

  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
    ' Sets an hbox layout and "/" as the starting URL until the link is known.
    MyBase.New(rBrowserWindow, Wasp.LayoutType.hbox, "/")

    Me.InitializeComponent()

  End Sub

  Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, ByVal rLink As CILink) As TabPanel_DisplayLink
    Dim rNewObjectWindow As New TabPanel_DisplayLink(rBrowserWindow)
    Dim rzErr As New ErrorInfo
    Dim iRes As Integer

    iRes = rNewObjectWindow.Initialise(rLink, rzErr)

    ' A result above 0 shows the error; above 4 nothing is returned, so 3 shows the error but
    ' still returns the tab while 5 returns Nothing.
    If iRes > 0 Then
      Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If iRes > 4 Then Return Nothing
    End If

    Return rNewObjectWindow
  End Function

  Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrObjID As String) As TabPanel_DisplayLink
    Dim rNewObjectWindow As New TabPanel_DisplayLink(rBrowserWindow)
    Dim rzErr As New ErrorInfo
    Dim iRes As Integer

    iRes = rNewObjectWindow.Initialise(rstrObjID, rzErr)

    ' Same thresholds as the CILink overload.
    If iRes > 0 Then
      Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If iRes > 4 Then Return Nothing
    End If

    Return rNewObjectWindow
  End Function

  Public Overloads Function Initialise(ByVal rstrObjID As String, ByRef rzErr As ErrorInfo) As Integer
    Return LinkPanel.Initialise(rstrObjID, DisplayMode.Display, rzErr)
  End Function

  Public Overloads Function Initialise(ByVal rLink As CILink, ByRef rzErr As ErrorInfo) As Integer
    Return LinkPanel.Initialise(rLink, DisplayMode.Display, rzErr)
  End Function

  Private Overloads Sub SetUrl(rLink As CILink)
    ' The object ID is lower-cased, so "ABC" gives "/link/display/abc".
    MyBase.SetUrl($"/link/display/{rLink.ObjectID.ToLower}")
  End Sub

  Private Sub TabPanel_DisplayLink_ObjectInitialised(sender As Object, rLink As CILink) Handles LinkPanel.ObjectInitialised
    Try
      ' Runs when LinkPanel reports its link, so the URL follows whichever Initialise overload was
      ' used.
      SetUrl(rLink)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub TabPanel_DisplayLink_Closed(sender As Object, e As EventArgs) Handles LinkPanel.Closed
    Try
      MyBase.Close()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub TabPanel_DisplayLink_TitleChanged(sender As Object, e As EventArgs) Handles LinkPanel.TitleChanged
    Try
      Me.TitleHtml = LinkPanel.TitleHtml
      ' The tooltip is taken after TitleHtml is set, so it reflects the new title.
      Me.TabTooltip = Me.Title
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

End Class
