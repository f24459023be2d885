' Builds a desktop tab that stacks a header strip above two workflow queue controls, one in user
' mode and one in group mode, each flexing to share the remaining height. Selecting exactly one
' object in either queue opens its preview, and object updates are forwarded to both queues.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class TabPanel_WorkflowQueues
    Inherits DesktopTabPanel
    Implements IUpdateHandler

    Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox, "/")
        InitializeComponent()
    End Sub
    Private Sub InitializeComponent()
        Title = "Workflow Queues"
        IconCls = "x-fa fa-home"

        Header = New WebContainer(BrowserWindow, LayoutType.Fit) With {.Height = Height.Absolute(10), .BackColour = Theme.GetThemeColor(Theme.ThemeElement.TabHeader)}
        Controls.Add(Header)

        MyQueue = New UserControl_WorkflowQueue(BrowserWindow) With {
               .Align = LayoutAlign.Stretch,
               .Margins = New Margin(10, 0, 10, 10),
               .Flex = 1
        }
        MyQueue.Initialize(UserControl_WorkflowQueue.Mode.User)
        Controls.Add(MyQueue)

        GroupQueue = New UserControl_WorkflowQueue(BrowserWindow) With {
               .Align = LayoutAlign.Stretch,
               .Margins = New Margin(10, 0, 10, 10),
               .Flex = 1
        }
        GroupQueue.Initialize(UserControl_WorkflowQueue.Mode.Group)
        Controls.Add(GroupQueue)
    End Sub


    Friend WithEvents Header As WebContainer

    Friend WithEvents MyQueue As UserControl_WorkflowQueue

    Friend WithEvents GroupQueue As UserControl_WorkflowQueue

    Public Sub CiObjectsSelected(rCiObjects As Common.LiveObjects) Handles MyQueue.CIObjectsSelected, GroupQueue.CIObjectsSelected
        Try
            If rCiObjects.Count = 1 Then
                Call Globals.GetDesktop(BrowserWindow).PreviewItem(rCiObjects.GetLiveObject(1).ObjectID)
            End If
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Errors from either queue are shown modally; if MyQueue throws, GroupQueue is not updated.
    ''' </summary>
    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        Try
            MyQueue.UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
            GroupQueue.UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
End Class
