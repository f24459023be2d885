' Edits a field whose value is a serialized list of file attachments, shown as a grid with a file
' picker button, a paste box and a row context menu for open, download, rename, remove and
' properties. SetDisplayValue parses the field value into two collections: a working copy that
' user actions change and a saved copy used for comparison. Selected or pasted files are queued
' and uploaded one at a time. Each finished upload adds a row and an entry, then starts the next
' file. When the queue empties, or focus leaves the panel, CheckForChangeAndNotify compares the
' two copies, writes the working copy back to the field and notifies.
Imports ZalvaRen.Wasp
Imports System.Drawing
Imports ZalvaRen.Weltavel.Common
Imports System.IO
Imports System.Net

Public Class FieldControl_FileAttachments
    Inherits FieldControl_Base

    ''' <summary>
    ''' Working copy of the attachments; uploads, removals and renames change it before it is
    ''' written back to the field.
    ''' </summary>
    Private mzAttachments As FileAttachmentCollection
    ''' <summary>
    ''' Copy parsed from the value last loaded or written to the field; CheckForChangeAndNotify
    ''' compares the working copy against it.
    ''' </summary>
    Private mzSavedAttachments As FileAttachmentCollection
    Private mintRequiredListviewHeight As Integer

    ''' <summary>
    ''' Byte thresholds that BuildRow uses to pick the unit for the Size column.
    ''' </summary>
    Private Const mclngGB As Long = 1073741824
    Private Const mclngMB As Long = 1048576
    Private Const mclngKB As Long = 1024
    Private mblnDragging As Boolean = False
    Public Const DEFAULT_MAXIMUM_ROWS As Integer = 20

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        InitializeComponent()
    End Sub

#Region " Windows Form Designer generated code "
    Friend WithEvents AddButton As WebFilePickerButton
    Friend WithEvents PasteBox As WebFilePasteBox
    Friend WithEvents AttachmentsGrid As WeltavelListView
    Friend WithEvents pnlAttachments As WebContainer
    Friend WithEvents mnuAttachment As FileAttachmentContextMenu
    Private Sub InitializeComponent()

        pnlAttachments = New WebContainer(MyBase.BrowserWindow, LayoutType.vbox)
        pnlAttachments.AddClass("weltavel-valid-panel")
        pnlAttachments.BackColour = Color.White
        pnlAttachments.FocusEventsEnabled = True
        MyBase.Controls.Add(pnlAttachments)

        AttachmentsGrid = New WeltavelListView(MyBase.BrowserWindow)
        AttachmentsGrid.Grid.MinHeight = Height.Absolute(60)
        AttachmentsGrid.Grid.MaxHeight = Height.Absolute(500)
        AttachmentsGrid.AllowRefresh = False
        AttachmentsGrid.Border = True
        AttachmentsGrid.Margins = New Margin(5)
        AttachmentsGrid.Filter.Visible = False
        pnlAttachments.Controls.Add(AttachmentsGrid)


        AddButton = New WebFilePickerButton(MyBase.BrowserWindow)
        AddButton.IconCls = "weltavel-icon-paperclip"
        AddButton.Text = ""
        AddButton.ToolTipText = "Add files"
        AddButton.UI = "icon-button"
        AddButton.Height = Height.Percentage(100)
        AddButton.MultiSelect = True
        AttachmentsGrid.Toolbar.Controls.Add(AddButton)

        PasteBox = New WebFilePasteBox(MyBase.BrowserWindow)
        PasteBox.Height = Height.Percentage(100)
        PasteBox.AllowBrowserContextMenu = True
        AttachmentsGrid.Toolbar.Controls.Add(PasteBox)

        mnuAttachment = New FileAttachmentContextMenu(MyBase.BrowserWindow)
        mnuAttachment.DefaultItem = 0
        AttachmentsGrid.RowContextMenu = mnuAttachment

        MyBase.Controls.Add(MyBase.ErrorIndicator)
        AttachmentsGrid.Toolbar.BackColour = Color.Transparent

    End Sub
#End Region

    ''' <summary>
    ''' Any failure other than FieldControl_InitializeException is wrapped in one, so callers only
    ''' see that type.
    ''' </summary>
    Protected Overrides Sub InitialiseControl()
        Try

            Dim intControlWidth As Integer

            If Not mzDisplayItem Is Nothing Then
                intControlWidth = mzDisplayItem.ControlWidth
                Me.AttachmentsGrid.ToolTipText = mzDisplayItem.HelpText
            End If

            If intControlWidth > 0 Then
                ' The configured width is scaled by 1.17, so a width of 400 becomes 468; with no
                ' width the panel and control flex instead.
                Me.pnlAttachments.Width = Width.Absolute(CInt(intControlWidth * 1.17F))
            Else
                Me.pnlAttachments.Flex = 1
                Me.Flex = 1
            End If

            SetDisplayValue()

            ' Handlers are bound by position in the menu's item list (0, 1, 3, 4, 6), so
            ' reordering the menu changes which action each item runs.
            AddHandler CType(Me.mnuAttachment.Items(0), WebMenuItem).Click, AddressOf mnuOpen_Click
            AddHandler CType(Me.mnuAttachment.Items(1), WebMenuItem).Click, AddressOf mnuDownload_Click
            AddHandler CType(Me.mnuAttachment.Items(3), WebMenuItem).Click, AddressOf mnuRename_Click
            AddHandler CType(Me.mnuAttachment.Items(4), WebMenuItem).Click, AddressOf mnuRemove_Click
            AddHandler CType(Me.mnuAttachment.Items(6), WebMenuItem).Click, AddressOf mnuProperties_Click


            ' Validates a value that is already marked as changed straight away, so its error
            ' state shows on load.
            If Me.mzFieldData.IsChanged Then
                ValidateInIsolation()
            End If


        Catch xi As FieldControl_InitializeException
            Throw
        Catch ex As Exception
            Throw New FieldControl_InitializeException(Me.GetType, "Error Initialising Attachments Control", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Header height plus one icon-row height per row; for 3 rows that is the header plus three row
    ''' heights.
    ''' </summary>
    Private Function CalculateMaxGridHeight(ByVal rRows As Integer) As Integer
        Return Theme.GetDesignElementHeight(Theme.DesignElement.GridRowHeader) + (rRows * Theme.GetDesignElementHeight(Theme.DesignElement.GridRowWithIcon))
    End Function

    Protected Overrides Sub SetDisplayValue()
        Dim arrColumns As New List(Of DataStoreColumn)
        ' Rows are keyed by the Id column, which holds each entry's ItemLibraryID; removal and
        ' download look rows up by these keys.
        arrColumns.Add(New DataStoreColumn("Filename", DataStoreColumnType.String, "", DEFAULT_MAXIMUM_ROWS, True, True, True, False, True))
        arrColumns.Add(New DataStoreColumn("Last Modified", DataStoreColumnType.DateTime))
        arrColumns.Add(New DataStoreColumn("Size", DataStoreColumnType.String))
        arrColumns.Add(New DataStoreColumn("Id", DataStoreColumnType.String, "", 0, True, True, True, True, False))

        Dim ods As New DataStore(arrColumns, "Id")

        ' Both collections are built by separate constructor calls from the same value, so editing
        ' the working copy leaves the saved copy as it was.
        mzAttachments = New FileAttachmentCollection(New SerializedData(Me.mzFieldData.Value))
        mzSavedAttachments = New FileAttachmentCollection(New SerializedData(Me.mzFieldData.Value))

        ' Entries are read by a 1-based index, from 1 to Count.
        For intLoop As Integer = 1 To mzAttachments.Count

            Dim zFileAttachment As FileAttachmentsEntry = mzAttachments.Item(intLoop)

            ods.AddRow(BuildRow(zFileAttachment))

        Next

        AttachmentsGrid.Grid.SetStore(ods)
        ods.Sort("Filename", SortOrder.ASC)

        ' The validation message is HTML-encoded and its CRLFs become <BR>; the field counts as
        ' valid only when the message is empty.
        Me.ValidationText = WebUtility.HtmlEncode(Me.mzFieldRule.ValidateInIsolation(Me.mzEvaluator, Me.mzFieldData)).Replace(vbCrLf, "<BR>")
        mblnIsValidInIsolation = ValidationText = ""

        ConfigureDisplay()
    End Sub

    ''' <summary>
    ''' Shows the export button and status bar only while the grid has rows; called again after each
    ''' add or remove.
    ''' </summary>
    Private Sub ConfigureDisplay()
        Dim blnHasData = AttachmentsGrid.Grid.DataStore.RowCount > 0
        AttachmentsGrid.ExportCsvButton.Visible = blnHasData
        AttachmentsGrid.Statusbar.Visible = blnHasData
    End Sub

    ''' <summary>
    ''' The row's Tag keeps the entry. Rename changes the name through this Tag, but the change
    ''' check reads mzAttachments, so the row and the collection must hold the same entry.
    ''' </summary>
    Private Function BuildRow(ByVal rzFileAttachment As FileAttachmentsEntry) As DataStoreRow
        Dim arrValues As New List(Of String)

        ' The Filename cell is HTML: the extension icon followed by the encoded name.
        arrValues.Add(String.Format("<img src='{0}' />&nbsp;&nbsp;{1}", WebUtility.HtmlEncode(FileManagement.GetFileExtensionIconUrl(rzFileAttachment.Name)), WebUtility.HtmlEncode(rzFileAttachment.Name)))
        ' Spaces in the universal-time text become "T" and "+00:00" is appended, which marks the
        ' time as UTC.
        arrValues.Add(rzFileAttachment.LastUpdated.ToString(WeltavelDateTime.TimeZoneMode.Universal).Replace(" ", "T") & "+00:00")

        Dim strLogsize As String
        ' The comparisons are strict, so exactly 1024 bytes shows as "1024 Bytes". 1536 bytes
        ' takes the KB branch: 1536 / 1024 gives 1.5, and "f" formats that with the culture's
        ' default decimals.
        If rzFileAttachment.FileSize > mclngGB Then
            strLogsize = (rzFileAttachment.FileSize / mclngGB).ToString("f") & " GB"
        ElseIf rzFileAttachment.FileSize > mclngMB Then
            strLogsize = (rzFileAttachment.FileSize / mclngMB).ToString("f") & " MB"
        ElseIf rzFileAttachment.FileSize > mclngKB Then
            strLogsize = (rzFileAttachment.FileSize / mclngKB).ToString("f") & " KB"
        Else
            strLogsize = rzFileAttachment.FileSize & " Bytes"
        End If

        arrValues.Add(strLogsize)
        arrValues.Add(rzFileAttachment.ItemLibraryID)

        Dim row As DataStoreRow = New DataStoreRow(arrValues)
        row.Tag = rzFileAttachment
        Return row

    End Function

    Protected Overrides Sub SetReadOnly()
        ' Read-only hides the whole toolbar, which removes the add button and the paste box.
        AttachmentsGrid.Toolbar.Visible = Not IsReadOnly
        mnuAttachment.ReadOnly = IsReadOnly
    End Sub


    Protected Overrides Sub SetMandatory()
        ' The mandatory marker shows only while the grid is empty.
        Me.SetMandatoryIndicator(Me.mblnMandatory AndAlso AttachmentsGrid.Grid.DataStore.RowCount = 0)
    End Sub


    Protected Overrides Sub SetThresholdColour(ByVal rzThresholdColours As ThresholdColours)

    End Sub
    Private Sub Attachments_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlAttachments.FocusLeave
        Try
            ' Commits any pending change before the focus style is removed.
            CheckForChangeAndNotify()

            pnlAttachments.RemoveClass("weltavel-focus-panel")
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
        End Try

    End Sub

    Private Sub pnlAttachments_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlAttachments.FocusEnter
        Try

            pnlAttachments.AddClass("weltavel-focus-panel")
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))

        End Try
    End Sub

    ''' <summary>
    ''' Read-only controls never write back. A change means a different count or a renamed entry.
    ''' Entries are matched by ItemLibraryID, and only names are compared.
    ''' </summary>
    Private Sub CheckForChangeAndNotify()
        If Me.IsReadOnly Then Exit Sub

        Dim blnChangeFound As Boolean = False

        If mzAttachments.Count <> mzSavedAttachments.Count Then
            blnChangeFound = True
        Else
            For Each zNewAttachment As FileAttachmentsEntry In mzAttachments
                Dim zOldAttachment As FileAttachmentsEntry = mzSavedAttachments.Item(zNewAttachment.ItemLibraryID)
                If zOldAttachment.Name <> zNewAttachment.Name Then
                    blnChangeFound = True
                    Exit For
                End If
            Next
        End If

        If blnChangeFound Then
            ' After writing, the saved copy is re-parsed from the new field value, so later checks
            ' compare against what was just stored.
            mzFieldData.Value = mzAttachments.SerializeData.ToString
            mzSavedAttachments = New FileAttachmentCollection(New SerializedData(Me.mzFieldData.Value))
            Try
                ValidateInIsolation()
                NotifyFieldChanged()
            Catch ex As Exception
                Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG035(ex, mzDisplayItem))
            End Try
        End If
    End Sub

    Public Overrides Sub SetErrorState(ByVal rInError As Boolean)
        If rInError Then
            pnlAttachments.AddClass("weltavel-invalid-panel")
        Else
            pnlAttachments.RemoveClass("weltavel-invalid-panel")
        End If
    End Sub

    ''' <summary>
    ''' Queue of files still to upload, and the control that raised the selection; every upload in
    ''' the batch goes through that control.
    ''' </summary>
    Private mFilesAwaitingUpload As WebFileInfoList
    Private mUploadControl As WebFileUploadControl

    Private Sub HandleFilesToUpload(ByVal sender As Object, e As FilesSelectedEventArgs) Handles AddButton.FilesSelected, PasteBox.FilesSelected
        Try
            ' A new selection replaces the queue and starts with its first file.
            mFilesAwaitingUpload = e.FileInfos
            mUploadControl = CType(sender, WebFileUploadControl)

            ProcessPendingUploads()

        Catch ex As Exception
            ' The error dialog is chosen by searching the exception text for the "Too many files
            ' selected" message.
            If ex.ToString.IndexOf("Too many files selected", StringComparison.OrdinalIgnoreCase) > 0 Then
                Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG025(ex))
            Else
                Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG026(ex))
            End If
        End Try

    End Sub

    Private Sub HandleFileUploaded(sender As Object, e As FileUploadedEventArgs) Handles AddButton.FileUploaded, PasteBox.FileUploaded
        Try

            ' The file is dropped from the queue first, so ProcessPendingUploads below moves on to
            ' the next one.
            RemoveFileFromFileList(e.FileInfo)

            Dim zFileAttachment As FileAttachmentsEntry = New FileAttachmentsEntry(e.FileInfo.Name,
                                                                                   "FIL:" + e.FileInfo.ServerName,
                                                                                   e.FileInfo.Name,
                                                                                   e.FileInfo.Size,
                                                                                   New WeltavelDateTime(e.FileInfo.LastModified, WeltavelDateTime.TimeZoneMode.Universal))


            Me.AttachmentsGrid.Grid.DataStore.AddRow(BuildRow(zFileAttachment))

            mzAttachments.Add(zFileAttachment)

            ProcessPendingUploads()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Removes only the first queued file with a matching name. Exit For stops the loop from
    ''' enumerating the list after changing it.
    ''' </summary>
    Private Sub RemoveFileFromFileList(rFileInfo As WebFileInfo)
        For Each zFileInfo As WebFileInfo In mFilesAwaitingUpload
            If zFileInfo.Name = rFileInfo.Name Then
                mFilesAwaitingUpload.Remove(zFileInfo)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works as a loop driven by events: each call starts at most one upload, and
    ''' HandleFileUploaded calls back here when it finishes. An empty queue commits the changes and
    ''' refreshes the grid.
    ''' </summary>
    Private Sub ProcessPendingUploads()

        If mFilesAwaitingUpload.Count = 0 Then
            Me.CheckForChangeAndNotify()
            ConfigureDisplay()
            Me.AttachmentsGrid.AutosizeColumns()
        Else
            Dim FileName As String = mFilesAwaitingUpload(0).Name
            Dim FileSize As Long = mFilesAwaitingUpload(0).Size

            Dim strProposedServerName As String = FileName
            ' Base names over 25 characters are cut to 25 and trimmed, keeping the extension.
            ' "abcdefghijklmnopqrstuvwxyz1234.pdf" becomes "abcdefghijklmnopqrstuvwxy.pdf". A new
            ' GUID and a space are then put in front, so server names stay distinct.
            If Path.GetFileNameWithoutExtension(FileName).Length > 25 Then
                strProposedServerName = Path.GetFileNameWithoutExtension(strProposedServerName).Substring(0, 25).Trim() + Path.GetExtension(strProposedServerName)
            End If
            strProposedServerName = Guid.NewGuid().ToString() + " " + strProposedServerName

            Try
                mUploadControl.UploadFile("IL", FileName, strProposedServerName, FileSize)
            Catch ex As FileTooLargeToUploadException
                Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG016(ex.Filename, ex.MaxFilesize))
                RemoveFileFromFileList(mFilesAwaitingUpload(0))
                ProcessPendingUploads()
            End Try

        End If

    End Sub

    Private Sub RemoveSelectedFiles()
        ' Selected keys are ItemLibraryID values, which are used both as the collection key and
        ' the grid row key.
        For Each strUniqueId As String In Me.AttachmentsGrid.Grid.SelectedKeys
            mzAttachments.Remove(strUniqueId)
            AttachmentsGrid.Grid.DataStore.RemoveRow(strUniqueId)
        Next
        Me.AttachmentsGrid.Grid.AutosizeColumns()

        CheckForChangeAndNotify()
        ConfigureDisplay()
    End Sub

    ''' <summary>
    ''' When rOpen is True the file is opened; otherwise it is downloaded. Each selected row starts
    ''' its own download from the "IL" store using the server name.
    ''' </summary>
    Private Sub DownloadFiles(rOpen As Boolean)
        For Each strUniqueId As String In AttachmentsGrid.Grid.SelectedKeys
            Dim zAttachmentEntry As FileAttachmentsEntry = DirectCast(AttachmentsGrid.Grid.DataStore.GetRow(strUniqueId).Tag, FileAttachmentsEntry)
            Dim strId As String = zAttachmentEntry.ItemLibraryID
            If strId.StartsWith("FIL:") Then strId = strId.Substring(4)
            Me.BrowserWindow.DownloadFile("IL", strId, zAttachmentEntry.Name, rOpen)
        Next
    End Sub

    Private Sub ShowProperties()
        ' Opens one properties form for each selected row.
        For Each row As DataStoreRow In AttachmentsGrid.Grid.SelectedRows
            Dim zAttachmentEntry As FileAttachmentsEntry = DirectCast(row.Tag, FileAttachmentsEntry)
            Form_AttachmentProperties.Display(Me.BrowserWindow, zAttachmentEntry)
        Next
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As EventArgs)
        Try
            DownloadFiles(True)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub mnuDownload_Click(sender As Object, e As EventArgs)
        Try
            DownloadFiles(False)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub mnuRemove_Click(sender As Object, e As EventArgs)
        Try
            RemoveSelectedFiles()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub AttachmentsGrid_KeyUp_Delete(sender As Object, e As EventArgs) Handles AttachmentsGrid.KeyUp_Delete
        Try
            RemoveSelectedFiles()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub mnuRename_Click(sender As Object, e As EventArgs)
        Try
            ' Only the first selected row is renamed; the result arrives in
            ' Form_AttachmentRename_Closed.
            Form_AttachmentRename.DisplayModal(Me.BrowserWindow, DirectCast(Me.AttachmentsGrid.Grid.SelectedRows(0).Tag, FileAttachmentsEntry).Name, AddressOf Form_AttachmentRename_Closed)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub Form_AttachmentRename_Closed(rResult As DialogResult, rFilename As String)
        Try
            ' A cancelled dialog or an unchanged name does nothing.
            If rResult = DialogResult.Cancel Then
                Exit Sub
            End If
            Dim zAttachmentsEntry As FileAttachmentsEntry = DirectCast(Me.AttachmentsGrid.Grid.SelectedRows(0).Tag, FileAttachmentsEntry)
            If zAttachmentsEntry.Name = rFilename Then
                Exit Sub
            End If
            zAttachmentsEntry.Name = rFilename
            ' The row is rebuilt instead of edited, because BuildRow produces every cell from the
            ' entry, including the HTML filename cell.
            AttachmentsGrid.Grid.DataStore.RemoveRow(Me.AttachmentsGrid.Grid.SelectedRows(0))
            AttachmentsGrid.Grid.DataStore.AddRow(BuildRow(zAttachmentsEntry))
            Me.AttachmentsGrid.Grid.AutosizeColumns()
            CheckForChangeAndNotify()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub mnuProperties_Click(sender As Object, e As EventArgs)
        Try
            ShowProperties()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Public Overrides Sub Focus()
        ' Focus goes to the add button, so the user can pick files at once.
        Me.AddButton.Focus()
    End Sub

End Class
