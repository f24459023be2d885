' Builds and runs a modal dialog that asks the user to confirm deleting one or more items and then
' deletes them. DisplayModal creates the form and calls Initialize, which fills the item list,
' then shows the dialog. A single item is deleted directly on the Delete click. For several items,
' the shared index mNextItemIx and the progress bar's ProgressSet event drive DeleteNext one item
' at a time until the list is used up or a deletion fails.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp

Public Class Form_Delete
  Inherits WebForm

#Region "Declarations"
  ''' <summary>
  ''' Items to delete, kept from Initialize so the Delete click handler and DeleteNext can reach
  ''' them; they are read by 1-based index.
  ''' </summary>
  Private mItems As LiveObjects
#End Region


#Region " Windows Form Designer generated code "

  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
    MyBase.New(rBrowserWindow, LayoutType.vbox)

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call
  End Sub

  'Required by the Windows Form Designer
  Friend WithEvents HeaderLabel As WebLabel

  Friend WithEvents ItemsList As WebContainer
  Friend WithEvents FooterLabel As WebLabel

  Friend WithEvents ButtonsPanel As WebToolbar

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  Friend WithEvents ProgressBar As WebProgressBar
  Friend WithEvents DeleteButton As WebButton
  Friend WithEvents CancelButton As WebButton

  Private Sub InitializeComponent()

    Modal = True
    Maximizable = False
    ResizableEdges = PanelEdge.None
    IconCls = "weltavel-icon-actionDelete"

    'HeaderLabel
    HeaderLabel = New WebLabel(BrowserWindow, False) With {.Html = $"<img src='{FileManagement.GetIconUrl("alert.png")}'>&nbsp;&nbsp;<font color='{Theme.GetThemeColor(Theme.ThemeElement.Alert).ToHtmlCode}'>Are you sure you want to delete the following item(s)?</font>", .Margins = New Margin(10), .Height = Height.Absolute(30), .Width = Width.Percentage(100)}

    'ItemsList
    ItemsList = New WebContainer(BrowserWindow, LayoutType.vbox) With {.Margins = New Margin(20, 5, 20, 5), .Width = Width.Percentage(100), .Height = Height.Absolute(100), .Scrollable = True}

    'FooterLabel
    FooterLabel = New WebLabel(BrowserWindow, False) With {.Html = $"<font color='{Theme.GetThemeColor(Theme.ThemeElement.Alert).ToHtmlCode}'>This will delete the item, any child items, any versions it may have and any links that it may have to other items</font>", .Margins = New Margin(10), .Height = Height.Absolute(40), .Width = Width.Percentage(100)}

    'ButtonsPanel
    ButtonsPanel = New WebToolbar(BrowserWindow, LayoutType.HBox)

    'ProgressBar
    ProgressBar = New WebProgressBar(BrowserWindow) With {.Flex = 1}
    ButtonsPanel.Controls.Add(ProgressBar)

    'CancelButton
    CancelButton = New WebButton(BrowserWindow, Nothing) With {.Text = "Cancel", .UI = "button-cancel", .Margins = New Margin(5), .Dock = DockArea.Right}
    ButtonsPanel.Controls.Add(CancelButton)

    'DeleteButton
    DeleteButton = New WebButton(BrowserWindow, Nothing) With {.Text = "Delete", .UI = "button-action", .Margins = New Margin(5), .MaskMessage = "Deleting...", .Dock = DockArea.Right}
    ButtonsPanel.Controls.Add(DeleteButton)

    'Add controls
    Controls.Add(HeaderLabel)
    Controls.Add(ItemsList)
    Controls.Add(FooterLabel)
    Controls.Add(ButtonsPanel)

    'Properties
    Title = "Confirm Deletion"

  End Sub

#End Region

#Region " Class Methods "

  Public Shared Sub DisplayModal(rBrowserWindow As WebBrowserWindow, rstrCIObjID As String, rModalCallback As ModalFormClosed)
    Dim zForm As New Form_Delete(rBrowserWindow)

    ' A result above 4 counts as failure, so the caller gets Abort and the dialog is never shown.
    If zForm.Initialize(rstrCIObjID) > 4 Then
      rModalCallback(zForm, DialogResult.Abort)
      Return
    End If

    zForm.ShowDialog(rModalCallback)
  End Sub

  Public Shared Sub DisplayModal(rBrowserWindow As WebBrowserWindow, rzWeltavelObjects As LiveObjects, rModalCallback As ModalFormClosed)
    Dim zForm As New Form_Delete(rBrowserWindow)

    If zForm.Initialize(rzWeltavelObjects) > 4 Then
      rModalCallback(zForm, DialogResult.Abort)
      Return
    End If

    zForm.ShowDialog(rModalCallback)
  End Sub
#End Region

#Region " Form Methods "

  Private Function Initialize(rstrCIObjID As String) As Integer
    Dim zError As New ErrorInfo
    Dim intRetVal As Integer

    Dim zCI As CIObject = Nothing
    intRetVal = gzSession.GetCI(rstrCIObjID, zCI, zError, ge_CIDetail.allAttributes, False, True, Nothing)
    ' Any nonzero code shows the error, but codes 1 to 4 still let the dialog open.
    If intRetVal > 0 Then Form_ErrorDisplay.DisplayModal(BrowserWindow, zError)
    If intRetVal > 4 Then Return intRetVal

    Dim zCIList As New LiveObjects
    zCIList.Add(zCI)

    Return Initialize(zCIList)
  End Function
  Private Function Initialize(ByVal rzWeltavelObjects As LiveObjects) As Integer

    mItems = rzWeltavelObjects

    'Deal with the user friendly name
    Dim zItemList As New Strings
    Dim bResolvedReference As Boolean = False

    For Each zItem As WeltavelObject In rzWeltavelObjects
      Dim strItem As String = ""
      If TypeOf zItem Is CIObject OrElse TypeOf zItem Is ObjectSpec Then
        strItem = gzSession.Cache.ResolveObjectReferences(zItem.ToString)
        bResolvedReference = True
      Else
        strItem = zItem.ToString()
      End If
      ' Each name is encoded because the list is joined into raw Html with <br> separators;
      ' unencoded text would be read as markup.
      zItemList.Add(System.Net.WebUtility.HtmlEncode(strItem))
    Next

    ItemsList.Html = zItemList.ToString("<br>")

    ProgressBar.Visible = False

    Return 0

  End Function
  Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles CancelButton.Clicked
    Try
      Me.DialogResult = DialogResult.Cancel
      Me.Close()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try

  End Sub

  Private Sub DeleteButton_Clicked(sender As Object, e As EventArgs) Handles DeleteButton.Clicked

    ' A single item skips the progress loop and closes with Abort or OK from that one result.
    If mItems.Count = 1 Then
      DialogResult = If(WeltavelCommonFunctions.DeleteCI(BrowserWindow, mItems.GetLiveObject(1).ObjectID, Nothing) > 4, DialogResult.Abort, DialogResult.OK)
      Close()
      Return
    End If

    DeleteButton.Enabled = False
    CancelButton.Text = "Stop"
    ProgressBar.Text = "Deleting items..."
    ProgressBar.Visible = True
    ' Starts at 0 so the first ProgressSet raises it to 1, the first item.
    mNextItemIx = 0
    ProgressBar.SetProgress(0)

  End Sub
  Private mNextItemIx As Integer

  ''' <summary>
  ''' Each ProgressSet event advances one step, and DeleteNext ends with SetProgress, which the
  ''' chain relies on for its next step. For 3 items the index runs 1, 2, 3, and at 4 the dialog
  ''' closes.
  ''' </summary>
  Private Sub ProgressBar_ProgressSet(sender As Object, e As EventArgs) Handles ProgressBar.ProgressSet
    Try

      mNextItemIx += 1
      DeleteNext()

    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub DeleteNext()
    ' The index passes Count only after the last item has been deleted.
    If mNextItemIx > mItems.Count Then
      AllItemsProcessed()
      Return
    End If

    ' A result above 4 stops the sequence, so later items are not attempted.
    If WeltavelCommonFunctions.DeleteCI(BrowserWindow, mItems.GetLiveObject(mNextItemIx).ObjectID, Nothing) > 4 Then
      AllItemsProcessed()
      Return
    End If

    ProgressBar.Text = $"{mNextItemIx} of {mItems.Count}"
    ' Progress is a fraction from 0 to 1; after item 1 of 3 it is 1/3, about 0.33.
    ProgressBar.SetProgress(CSng(mNextItemIx / mItems.Count))

  End Sub
  Private Sub AllItemsProcessed()
    DialogResult = DialogResult.OK
    Close()
  End Sub

  Private Sub CancelButton_Clicked(sender As Object, e As EventArgs)
    Try
      Me.DialogResult = DialogResult.Abort
      Me.Close()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try

  End Sub

#End Region

End Class
