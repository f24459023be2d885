' Wraps one UserControl_CiList in a desktop tab so a list of CIs can be opened as its own tab.
' Callers use a GetInitialisedControl factory, which builds the tab, loads the list from IDs, a
' query or live objects, and then applies the title. Only the query route checks the load result.
' Update notifications reaching the tab are passed straight to the list.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class TabPanel_CiList
    Inherits DesktopTabPanel
    Implements IUpdateHandler


    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox, "/")
        InitializeComponent()
    End Sub

    Friend WithEvents CiList As UserControl_CiList

    Private Sub InitializeComponent()
        CiList = New UserControl_CiList(BrowserWindow)
        CiList.Flex = 1

        Controls.Add(CiList)
    End Sub

    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rzCIandVersionIDs As KeyList, rTitle As String) As TabPanel_CiList
        Dim ltr As New TabPanel_CiList(rBrowserWindow)
        ltr.CiList.Initialize(rzCIandVersionIDs, rTitle)
        ltr.SetTitle(rTitle)
        Return ltr
    End Function

    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rzCIQuery As CIQuery, rTitle As String) As TabPanel_CiList
        Dim ltr As New TabPanel_CiList(rBrowserWindow)
        Dim lrc As Integer
        lrc = ltr.CiList.Initialize(rzCIQuery, rTitle)
        ' Only the query load reports a result; anything above WARNING gives Nothing instead of a
        ' tab, while warnings still produce one.
        If (lrc > RCEnum.WARNING) Then Return Nothing
        ltr.SetTitle(rTitle)
        Return ltr
    End Function

    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rzCIs As LiveObjects, rTitle As String) As TabPanel_CiList
        Dim ltr As New TabPanel_CiList(rBrowserWindow)
        ltr.CiList.Initialize(rzCIs, rTitle)
        ltr.SetTitle(rTitle)
        Return ltr
    End Function

    ''' <summary>
    ''' Every factory calls this after loading the list, and it restyles the embedded toolbar with
    ''' the tab-panel look and no border.
    ''' </summary>
    Public Sub SetTitle(rTitle As String)
        TitleHtml = rTitle
        TabTooltip = rTitle
        CiList.Toolbar.UI = "toolbar-tabpanels"
        CiList.Toolbar.Border = False
    End Sub

    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        Call CiList.UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
    End Sub
End Class
