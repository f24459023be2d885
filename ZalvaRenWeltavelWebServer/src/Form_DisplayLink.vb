' Shows one link record in a resizable browser form that is filled entirely by a
' UserControl_DisplayLink panel, which does the loading, editing and saving. The constructor is
' private, so callers go through the shared Display and DisplayModal functions. These build the
' form, initialise the panel from an object ID or a CILink, and then show it either modeless or
' modal. Closing is intercepted: if the panel has unsaved changes, the close is cancelled and the
' user is asked whether to save. The panel's CreatedOrUpdated event then finishes the close.
Imports System.ComponentModel
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class Form_DisplayLink
Inherits WebForm

    ''' <summary>
    ''' Declared WithEvents so that its CreatedOrUpdated event can close the form once a save
    ''' completes.
    ''' </summary>
    Friend WithEvents LinkPanel As UserControl_DisplayLink

    Private Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)

        'Set up the UI
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()

        'Set some overall form preferences
        MyBase.Maximizable = True
        MyBase.ResizableEdges = PanelEdge.All
        MyBase.IconCls = "weltavel-icon-linkEdit"

        'Add the panel that displays the link
        Me.LinkPanel = New UserControl_DisplayLink(MyBase.BrowserWindow)
        Me.LinkPanel.Width = Width.Percentage(100)
        Me.LinkPanel.Height = Height.Percentage(100)
        MyBase.Controls.Add(Me.LinkPanel)

        'Set the size of the form
        MyBase.MinHeight = Height.Absolute(200)
        MyBase.MinWidth = Width.Absolute(200)
        MyBase.MaxHeight = Height.Percentage(100)
        MyBase.MaxWidth = Width.Percentage(100)
        MyBase.Height = Height.Percentage(80)
        MyBase.Width = Width.Percentage(80)
    End Sub

    'To Display the item in a child (modeless) window
    Public Shared Function Display(rBrowserWindow As WebBrowserWindow, rstrObjID As String, reMode As DisplayMode) As Form_DisplayLink
        ' Return codes follow one rule: 0 means success, 1 to 4 shows the error but still opens
        ' the form, and above 4 shows the error and returns Nothing without showing it.
        Dim zForm As New Form_DisplayLink(rBrowserWindow)
        Dim zError As New ErrorInfo
        Dim iReturnCode As Integer = zForm.LinkPanel.Initialise(rstrObjID, reMode, zError)
        If iReturnCode > 0 Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, zError)
            If iReturnCode > 4 Then Return Nothing
        End If
        zForm.Show()
        Return zForm
    End Function

    'To Display the item in a parent (modal) window
    Public Shared Function DisplayModal(rBrowserWindow As WebBrowserWindow, rstrObjID As String, reMode As DisplayMode, Optional rModalCallback As WebForm.ModalFormClosed = Nothing) As Form_DisplayLink
        Dim zForm As New Form_DisplayLink(rBrowserWindow)
        ' Modal is set before initialising here, whereas the CILink overload sets it only after
        ' initialisation succeeds.
        zForm.Modal = True
        Dim zError As New ErrorInfo
        Dim iReturnCode As Integer = zForm.LinkPanel.Initialise(rstrObjID, reMode, zError)
        If iReturnCode > 0 Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, zError)
            If iReturnCode > 4 Then Return Nothing
        End If
        zForm.ShowDialog(rModalCallback)
        Return zForm
    End Function

    Public Shared Function Display(rBrowserWindow As WebBrowserWindow, rLink As CILink, reMode As DisplayMode) As Form_DisplayLink
        Dim zForm As New Form_DisplayLink(rBrowserWindow)
        Dim iReturnCode As Integer = zForm.Initialise(rLink, reMode)
        If iReturnCode > 4 Then
            Return Nothing
        End If
        zForm.Show()
        Return zForm
    End Function

    Public Shared Function DisplayModal(rBrowserWindow As WebBrowserWindow, rLink As CILink, reMode As DisplayMode, Optional rModalCallback As WebForm.ModalFormClosed = Nothing) As Form_DisplayLink
        Dim zForm As New Form_DisplayLink(rBrowserWindow)
        Dim iReturnCode As Integer = zForm.Initialise(rLink, reMode)
        If iReturnCode > 4 Then
            Return Nothing
        Else
            zForm.Modal = True
            zForm.ShowDialog(rModalCallback)
        End If
        Return zForm
    End Function

    ''' <summary>
    ''' Returns 0 both on success and on codes 1 to 4, after those have been shown, so callers only
    ''' see codes above 4. For example, a panel code of 3 shows the error, sets the title and
    ''' returns 0.
    ''' </summary>
    Public Function Initialise(rLink As CILink, rMode As DisplayMode) As Integer
        Dim zError As New ErrorInfo
        Dim iReturnCode As Integer = LinkPanel.Initialise(rLink, rMode, zError)
        If iReturnCode > 0 Then
            Form_ErrorDisplay.DisplayModal(BrowserWindow, zError)
            If iReturnCode > 4 Then Return iReturnCode
        End If

        ' Any mode other than these three leaves the title unchanged.
        Select Case rMode
            Case DisplayMode.Display
                MyBase.Title = "Display Link"
            Case DisplayMode.Update
                MyBase.Title = "Edit Link"
            Case DisplayMode.Create
                MyBase.Title = "Create Link"
        End Select
        Return 0
    End Function

    Public ReadOnly Property Link As CILink
        Get
            ' Read through to the panel, so it reflects whatever the panel currently holds,
            ' including edits.
            Return LinkPanel.Link
        End Get
    End Property

    Private Sub Form_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        Try
            If Not LinkPanel.IsUnsavedChanges Then Exit Sub
            'Provide them with the option to save first
            e.Cancel = True
            BrowserWindow.ConfirmBox("Unsaved Changes", "Do you want to save the changes before closing?",
                                     WebBrowserWindow.ConfirmButtons.YesNoCancel,
                                     AddressOf Me.ConfirmClose)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub ConfirmClose(rButton As WebBrowserWindow.ConfirmButton)
        'The user has responded to whether they want to save changes before closing
        Try
            Select Case rButton
                Case WebBrowserWindow.ConfirmButton.Yes
                    'Save the item
                    LinkPanel.UpdateOrCreate()
                    'close will fire off once the object is saved
                Case WebBrowserWindow.ConfirmButton.Cancel
                    'They cancelled the close or the confirm box timed out
                Case WebBrowserWindow.ConfirmButton.No
                    ' Closing without saving is reported to the caller as Cancel.
                    DialogResult = DialogResult.Cancel
                    MyBase.Close(True)
            End Select
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub ObjectPanel_SavedAndReadyToClose(sender As Object) Handles LinkPanel.CreatedOrUpdated
        Try
            ' Reached after the save started from ConfirmClose, or any other panel save,
            ' completes; the form closes with OK.
            DialogResult = DialogResult.OK
            MyBase.Close(True)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

End Class
