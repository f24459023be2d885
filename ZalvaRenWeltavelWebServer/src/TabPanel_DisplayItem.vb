' Hosts a UserControl_DisplayItem in a desktop tab for creating, viewing or editing one CI item,
' and keeps the tab in step with the panel. The factories initialise the panel from an object ID,
' or from an item with its linked items, and show any reported error in a modal dialog. They
' discard the tab when the result is above WARNING. Events from the panel then drive the tab:
' initialisation sets the URL and icon by mode, title changes recolour the tab title, and closing
' or saving closes the tab. Closing with unsaved changes is held back until the user answers a
' save prompt.
Imports System.ComponentModel

Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class TabPanel_DisplayItem
    Inherits DesktopTabPanel
    Implements IUpdateHandler

    ''' <summary>
    ''' Its ObjectInitialised, TitleChanged, Closed and SavedAndReadyToClose events are handled
    ''' below to mirror the panel's state onto the tab.
    ''' </summary>
    Friend WithEvents ItemPanel As UserControl_DisplayItem

    'Re: Setting the TabPanel's url. If we stored a browser history stack
    '  per user, we could do back/forward history for tabs. Maybe phase 2,
    '  not needed at the moment.

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.fit, "/")
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        'This is it? For now
        ItemPanel = New UserControl_DisplayItem(BrowserWindow)
        ItemPanel.Height = Height.Percentage(100)
        ItemPanel.Width = Width.Percentage(100)

        ItemPanel.ToolBar.UI = "toolbar-tabpanels"
        ItemPanel.SaveButton.UI = "toolbar-tabpanels-button"
        ItemPanel.ApplyButton.UI = "toolbar-tabpanels-button"
        ItemPanel.EditButton.UI = "toolbar-tabpanels-button"
        ItemPanel.CancelButton.UI = "toolbar-tabpanels-button"
        ItemPanel.RefreshButton.UI = "toolbar-tabpanels-button"
        ItemPanel.ActionsButton.UI = "toolbar-tabpanels-button"

        Controls.Add(ItemPanel)
    End Sub

    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rItem As CIObject, rzLinkedItems As LiveObjects, reMode As DisplayMode) As TabPanel_DisplayItem
        Dim ltr As New TabPanel_DisplayItem(rBrowserWindow)
        Dim lrc As Integer
        Dim lrError As New ErrorInfo

        lrc = ltr.Initialise(reMode, rItem, rzLinkedItems, lrError)
        ' Any positive result shows the collected error; warnings still keep the tab, and anything
        ' above WARNING returns Nothing.
        If (lrc > 0) Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, lrError)
            If (lrc > RCEnum.WARNING) Then Return Nothing
        End If
        Return ltr
    End Function

    Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rstrObjID As String, reMode As DisplayMode) As TabPanel_DisplayItem
        Dim ltr As New TabPanel_DisplayItem(rBrowserWindow)
        Dim lrc As Integer
        Dim lrError As New ErrorInfo

        lrc = ltr.Initialise(rstrObjID, reMode, lrError)
        If (lrc > RCEnum.Success) Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, lrError)
            If (lrc > RCEnum.WARNING) Then Return Nothing
        End If
        Return ltr
    End Function

    Public Function Initialise(rstrObjID As String, reMode As DisplayMode, ByRef rzErr As ErrorInfo) As Integer
        Return ItemPanel.Initialise(rstrObjID, reMode, True, Nothing, rzErr)
    End Function

    Public Function Initialise(reMode As DisplayMode, rItem As CIObject, rzLinkedItems As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
        Return ItemPanel.Initialise(reMode, rItem, rzLinkedItems, True, Nothing, rzErr)
    End Function

    Private Overloads Sub SetUrl(rMode As DisplayMode, rItem As CIObject)
        ' Builds the tab URL from the mode and lower-cases each part; for example, a displayed
        ' item with ObjectID "CI42" gets "/item/display/ci42". Modes other than these three leave
        ' the URL unchanged.
        Select Case rMode
            Case DisplayMode.Create
                ' In Create mode a CIVersion is addressed through its stem. Any other item is cast
                ' to CIStem and addressed by bucket and type.
                If TypeOf rItem Is CIVersion Then
                    With DirectCast(rItem, CIVersion)
                        SetUrl(String.Format("/item/createversion/{0}", .CIStem.ToLower))
                    End With
                Else
                    With DirectCast(rItem, CIStem)
                        Call SetUrl(String.Format("/item/create/{0}/{1}", .CIBucket.ToLower, .CIType.ToLower))
                    End With
                End If
            Case DisplayMode.Display
                Call SetUrl("/item/display/" & rItem.ObjectID.ToLower)
            Case DisplayMode.Update
                Call SetUrl("/item/edit/" & rItem.ObjectID.ToLower)
        End Select
    End Sub

    Private Sub TabPanel_DisplayItem_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        Try
            ' With nothing unsaved, the close goes ahead untouched.
            If Not ItemPanel.IsUnsavedChanges Then Exit Sub

            'If the tabpanel isn't selcted but the event hasn't yet been raised,
            ' then set focus back to this panel and reinvoke the close event
            If TypeOf Parent Is WebTabPanel Then DirectCast(Parent, WebTabPanel).SelectedTab = Me
            ' Cancelling here keeps the tab open; ConfirmClose closes it later, once the user has
            ' answered.
            e.Cancel = True

            'Unsaved changes, warn user
            BrowserWindow.ConfirmBox("Unsaved Changes", "Do you want to save the changes before closing?", WebBrowserWindow.ConfirmButtons.YesNoCancel, AddressOf ConfirmClose)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub ConfirmClose(rButton As WebBrowserWindow.ConfirmButton)
        Try
            Select Case rButton
                ' A save whose result is above WARNING leaves the tab open with the unsaved
                ' changes still in place.
                Case WebBrowserWindow.ConfirmButton.Yes
                    'Try to save, update parent. If saved, then we Close
                    If ItemPanel.UpdateOrCreate(False) <= RCEnum.WARNING Then Close(True)

                ' Cancel leaves the tab open with its edits intact.
                Case WebBrowserWindow.ConfirmButton.Cancel
                    Exit Sub

                Case WebBrowserWindow.ConfirmButton.No
                    'Discard changes, Close
                    Close(True)

            End Select

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub TabPanel_DisplayItem_ObjectInitialised(sender As Object, rItem As CIObject, rMode As DisplayMode) Handles ItemPanel.ObjectInitialised
        Try
            ' Each time the panel reports initialisation, the URL and icon are reset from its
            ' mode; for example, Update gives the edit icon and an /item/edit/ URL.
            SetUrl(rMode, rItem)
            Select Case rMode
                Case DisplayMode.Create : IconCls = "weltavel-icon-itemNew"
                Case DisplayMode.Display : IconCls = "weltavel-icon-item"
                Case DisplayMode.Update : IconCls = "weltavel-icon-itemEdit"
            End Select
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub TabPanel_DisplayItem_Closed(sender As Object, e As EventArgs) Handles ItemPanel.Closed
        Try
            ' When the panel closes itself, the host tab closes too.
            Close()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub TabPanel_DisplayItem_TitleChanged(sender As Object, e As EventArgs) Handles ItemPanel.TitleChanged
        Try
            ' The HTML title is coloured according to the panel's mode, while the tooltip takes
            ' the tab's Title.
            TitleHtml = GetColouredObjectSpec(ItemPanel.Title, ItemPanel.Mode)
            TabTooltip = Title
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub TabPanel_DisplayItem_SavedAndReadyToClose(sender As Object) Handles ItemPanel.SavedAndReadyToClose
        Try
            ' After a save that the panel marks as ready to close, the tab closes.
            Close()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        Call ItemPanel.UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
    End Sub
End Class
