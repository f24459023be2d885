' Hosts the item display panel in a resizable window and gives callers shared factory methods that
' open it either modelessly or modally, for an object looked up by ID or for an object passed in
' with its linked items. Each factory runs the panel's Initialise, shows any errors it reports,
' and then decides from the returned code whether to show the form at all. After that, the form
' mainly relays panel events: title changes, created or updated items and save-then-close
' requests. It also asks about unsaved changes before it closes and passes update notifications
' down to the panel.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class Form_DisplayItem
    Inherits Wasp.WebForm
    Implements IUpdateHandler

    ''' <summary>
    ''' This relays the panel's ObjectCreatedOrUpdated with the form as sender, so listeners
    ''' subscribe to the form rather than its inner panel.
    ''' </summary>
    Public Event ItemCreatedOrUpdated(ByVal sender As Object, ByVal rItem As CIObject)

    ''' <summary>
    ''' Because the constructor is private, instances are only made through the shared Display and
    ''' DisplayModal methods, which always initialise the panel first.
    ''' </summary>
    Private Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow, Wasp.LayoutType.fit)

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to the panel's events.
    ''' </summary>
    Friend WithEvents ItemDisplay As UserControl_DisplayItem

    Private Sub InitializeComponent()
        MyBase.Maximizable = True
        MyBase.ResizableEdges = Wasp.PanelEdge.All
        MyBase.IconCls = "weltavel-icon-itemEdit"
        Me.ItemDisplay = New UserControl_DisplayItem(MyBase.BrowserWindow)
        Me.ItemDisplay.Width = Wasp.Width.Percentage(100)
        Me.ItemDisplay.Height = Wasp.Height.Percentage(100)
        MyBase.Controls.Add(Me.ItemDisplay)
        MyBase.MinHeight = Wasp.Height.Absolute(200)
        MyBase.MinWidth = Wasp.Width.Absolute(200)
        MyBase.MaxHeight = Wasp.Height.Percentage(100)
        MyBase.MaxWidth = Wasp.Width.Percentage(100)
        MyBase.Height = Wasp.Height.Percentage(80)
        MyBase.Width = Wasp.Width.Percentage(80)
    End Sub

    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrObjID As String, ByVal reMode As DisplayMode) As Form_DisplayItem

        Dim zForm As New Form_DisplayItem(rBrowserWindow)

        Dim zErrorInfo As New ErrorInfo
        Dim ret As Integer = zForm.ItemDisplay.Initialise(rstrObjID, reMode, True, Nothing, zErrorInfo)
        ' A return code of 1 to 4 shows the errors and still opens the form, while a code above 4
        ' shows the errors and returns Nothing without opening it; 0 opens the form silently.
        If ret > 0 Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, zErrorInfo)
            If ret > 4 Then
                Return Nothing
            End If
        End If

        zForm.Show()

        Return zForm
    End Function

    Public Shared Function DisplayModal(ByVal rBrowserWindow As WebBrowserWindow, ByVal rstrObjID As String, ByVal reMode As DisplayMode, ByVal rReadonlyValidLinkKey As ValidLinkKey, Optional ByVal rModalCallback As ModalFormClosed = Nothing) As Form_DisplayItem

        Dim zForm As New Form_DisplayItem(rBrowserWindow)
        zForm.Modal = True

        Dim zErrorInfo As New ErrorInfo
        ' The modal variants pass False where the modeless ones pass True, and they also forward
        ' the read-only link key so that matching link controls open in display-only mode.
        Dim ret As Integer = zForm.ItemDisplay.Initialise(rstrObjID, reMode, False, rReadonlyValidLinkKey, zErrorInfo)
        If ret > 0 Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, zErrorInfo)
            If ret > 4 Then
                Return Nothing
            End If
        End If

        ' rModalCallback, which may be Nothing, is handed to ShowDialog for when the modal form
        ' closes.
        zForm.ShowDialog(rModalCallback)

        Return zForm
    End Function

    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, ByVal rItem As CIObject, ByVal rzLinkedItems As LiveObjects, ByVal reMode As DisplayMode) As Form_DisplayItem
        Dim zForm As New Form_DisplayItem(rBrowserWindow)

        Dim zErrorInfo As New ErrorInfo
        Dim ret As Integer = zForm.ItemDisplay.Initialise(reMode, rItem, rzLinkedItems, True, Nothing, zErrorInfo)
        If ret > 0 Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, zErrorInfo)
            If ret > 4 Then
                Return Nothing
            End If
        End If

        zForm.Show()

        Return zForm
    End Function

    Public Shared Function DisplayModal(ByVal rBrowserWindow As WebBrowserWindow, ByVal rItem As CIObject, ByVal rzLinkedItems As LiveObjects, ByVal reMode As DisplayMode, ByVal rReadonlyValidLinkKey As ValidLinkKey, Optional ByVal rModalCallback As ModalFormClosed = Nothing) As Form_DisplayItem
        Dim zForm As New Form_DisplayItem(rBrowserWindow)
        zForm.Modal = True

        Dim zErrorInfo As New ErrorInfo
        Dim ret As Integer = zForm.ItemDisplay.Initialise(reMode, rItem, rzLinkedItems, False, rReadonlyValidLinkKey, zErrorInfo)
        If ret > 0 Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, zErrorInfo)
            If ret > 4 Then
                Return Nothing
            End If
        End If

        zForm.ShowDialog(rModalCallback)

        Return zForm
    End Function


    Private Sub Form_ItemDisplayStandard_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            ' The close is cancelled first and only finished later from ConfirmClose, after the
            ' user answers.
            If Me.ItemDisplay.IsUnsavedChanges Then
                e.Cancel = True
                MyBase.BrowserWindow.ConfirmBox("Unsaved Changes", "Do you want to save the changes before closing?", WebBrowserWindow.ConfirmButtons.YesNoCancel, AddressOf ConfirmClose)
            End If
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub ConfirmClose(ByVal rButton As WebBrowserWindow.ConfirmButton)
        Try
            Select Case rButton
                Case Wasp.WebBrowserWindow.ConfirmButton.Yes
                    ' Closing after Yes uses the same threshold as opening: a save result of 4 or
                    ' less closes with OK, and a higher result leaves the form open with the
                    ' unsaved changes still there.
                    Dim ret As Integer = Me.ItemDisplay.UpdateOrCreate(False) 'no user validation needed for closing
                    If ret <= 4 Then
                        Me.DialogResult = Wasp.DialogResult.OK
                        MyBase.Close(True)
                    End If

                Case Wasp.WebBrowserWindow.ConfirmButton.Cancel
                    'do nothing

                Case Wasp.WebBrowserWindow.ConfirmButton.No
                    ' No discards the changes, closes the form and reports Cancel to the caller.
                    Me.DialogResult = Wasp.DialogResult.Cancel
                    MyBase.Close(True)
            End Select
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub ItemPanel_TitleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ItemDisplay.TitleChanged
        Try
            ' Each handler catches its own exceptions and shows them in an error dialog, so a
            ' failure inside an event does not propagate into the panel that raised it.
            MyBase.Title = Me.ItemDisplay.Title
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub ObjectPanel_ObjectCreatedOrUpdated(ByVal sender As Object, ByVal rItem As CIObject) Handles ItemDisplay.ObjectCreatedOrUpdated
        Try
            RaiseEvent ItemCreatedOrUpdated(Me, rItem)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub ObjectPanel_SavedAndReadyToClose(ByVal sender As Object) Handles ItemDisplay.SavedAndReadyToClose
        Try
            ' The panel has already saved at this point, so the form only needs to set OK and
            ' close.
            Me.DialogResult = Wasp.DialogResult.OK
            MyBase.Close(True)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Public Sub UpdateHandler(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
        Try
            ' Update notifications sent to the form are passed straight to the panel, which holds
            ' the item.
            Me.ItemDisplay.UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
End Class
