' Shows a history entry's comment text and file attachments as editable controls and uploads new
' files into the entry. The editable entry holds a toolbar with a file picker and a paste box, a
' text area, and a column of attachment controls. Each attachment control renders HTML with an
' open link, an inline preview for image types and an optional remove link, which raises an event
' back to the entry. Selected files are queued and uploaded one at a time: each finished upload
' adds an attachment and starts the next, and Changed is raised when the queue is empty.
' Initialize must run before text edits or uploads, because those handlers use the stored entry.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class HistoryControl_FileAttachment
    Inherits WebHtmlArea

    ''' <summary>
    ''' Link key passed to CreateLink; the LinkClick handler compares against it to recognise a
    ''' remove click.
    ''' </summary>
    Const LINK_REMOVE As String = "REMOVE"
    Public Event RemoveRequested(sender As Object, e As EventArgs)

    Public Sub New(rBrowserWindow As WebBrowserWindow)

        MyBase.New(rBrowserWindow, False)
        InitializeComponent()

    End Sub

    Private Sub InitializeComponent()

        MaxWidth = Wasp.Width.Absolute(300)
        Padding = New Wasp.Padding(0, 10, 0, 0)

    End Sub

    Public Sub Initialize(rFileAttachment As FileAttachmentsEntry, rAllowRemove As Boolean)

        ' Substring(4) drops the first four characters of the library ID. That matches the
        ' four-character "FIL:" prefix that HandleFileUploaded adds, and it throws if the ID is
        ' shorter than four characters.
        Dim lOpenUrl As String = String.Format("/download?filestore=IL&filename={0}&downloadas={1}&open=true", WebBrowserWindow.EncodeUrlComponent(rFileAttachment.ItemLibraryID.Substring(4)), WebBrowserWindow.EncodeUrlComponent(rFileAttachment.Name))
        Dim lExt As String = IO.Path.GetExtension(rFileAttachment.Name).ToLower

        Dim lSB As New Text.StringBuilder

        ' One opening anchor is reused around both the name and the image preview, and each use
        ' closes it with its own </a>; the URL components are URL-encoded and then the whole URL
        ' is HTML-encoded because it sits inside an attribute.
        Dim lOpen As String = String.Format("<a class='weltavel-historyAttachment' href='{0}' target='_blank'>", Net.WebUtility.HtmlEncode(lOpenUrl))

        lSB.Append("<table class='weltavel-historyAttachmentHdr'><tr>")
        lSB.Append(String.Format("<td class='weltavel-historyAttachmentHdrIcon'><img src='{0}' /></td>", FileManagement.GetFileExtensionIconUrl(rFileAttachment.Name)))
        lSB.Append(String.Format("<td class='weltavel-historyAttachmentHdrName'>{0}{1}</a></td>", lOpen, Net.WebUtility.HtmlEncode(rFileAttachment.Name)))
        If rAllowRemove Then
            Dim lRemove As String = CreateLink("Remove", LINK_REMOVE, "weltavel-historyRemoveAttachment", "", "")
            lSB.Append(String.Format("<td class='weltavel-historyAttachmentButton'>{0}</td>", lRemove))
        End If
        lSB.Append("</tr></table>")

        ' A preview is added only when the extension maps to an image MIME type (for example, .png
        ' gives image/png); other types show just the header row.
        If System.Web.MimeMapping.GetMimeMapping(lExt).StartsWith("image/") Then
            lSB.Append(String.Format("{0}<img class='weltavel-historyAttachment' src='{1}' /></a>", lOpen, Net.WebUtility.HtmlEncode(lOpenUrl)))
        End If

        Html = lSB.ToString

    End Sub

    Private Sub HistoryControl_FileAttachment_LinkClick(sender As Object, e As LinkClickedEventArgs) Handles MyBase.LinkClick

        Try
            If e.Link = LINK_REMOVE Then
                RaiseEvent RemoveRequested(Me, New EventArgs)
            End If
        Catch ex As Exception
            ' Errors from handlers of RemoveRequested surface here as a modal dialog instead of
            ' escaping the link click.
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

End Class

Public Class HistoryControl_EditableEntry
    Inherits WebContainer

    Public Event Changed(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Set only through its backing field in Initialize and is Nothing until then.
    ''' </summary>
    Public ReadOnly Property HistoryEntry As HistoryEntry

    Friend WithEvents TextArea As WebTextArea
    Friend WithEvents AttachmentControls As WebToolbar
    Friend WithEvents AddButton As WebFilePickerButton
    Friend WithEvents PasteBox As WebFilePasteBox
    Friend WithEvents FileArea As WebContainer

    ''' <summary>
    ''' Replaced, not appended to, by each new file selection.
    ''' </summary>
    Private mFilesAwaitingUpload As WebFileInfoList
    ''' <summary>
    ''' Whichever picker or paste box raised the latest selection; every queued file is uploaded
    ''' through it.
    ''' </summary>
    Private mUploadControl As WebFileUploadControl

    Public Sub New(rBrowserWindow As WebBrowserWindow)

        MyBase.New(rBrowserWindow, LayoutType.vbox)
        InitializeComponent()

    End Sub

    Private Sub InitializeComponent()

        AttachmentControls = New WebToolbar(MyBase.BrowserWindow, LayoutType.hbox)

        AddButton = New WebFilePickerButton(MyBase.BrowserWindow)
        AddButton.IconCls = "weltavel-icon-paperclip"
        AddButton.Text = ""
        AddButton.ToolTipText = "Add files"
        AddButton.UI = "icon-button"
        AddButton.Height = Wasp.Height.Percentage(100)
        AddButton.MultiSelect = True
        AttachmentControls.Controls.Add(AddButton)

        PasteBox = New WebFilePasteBox(MyBase.BrowserWindow)
        PasteBox.Height = Wasp.Height.Percentage(100)
        PasteBox.AllowBrowserContextMenu = True
        AttachmentControls.Controls.Add(PasteBox)

        MyBase.Controls.Add(AttachmentControls)

        TextArea = New WebTextArea(MyBase.BrowserWindow)
        TextArea.Grow = True
        TextArea.MinHeight = Wasp.Height.Absolute(50)
        DirectCast(TextArea, WebFormControl).ReadOnly = False
        TextArea.Cue = "Write a comment..."
        MyBase.Controls.Add(TextArea)

        FileArea = New WebContainer(MyBase.BrowserWindow, LayoutType.vbox)
        MyBase.Controls.Add(FileArea)

    End Sub

    Public Sub Initialize(rHistoryEntry As HistoryEntry)

        _HistoryEntry = rHistoryEntry

        TextArea.WindowsFormatText = rHistoryEntry.Text

        For Each lAttachment As FileAttachmentsEntry In rHistoryEntry.Attachments

            Dim lControl As New HistoryControl_FileAttachment(MyBase.BrowserWindow)
            lControl.Initialize(lAttachment, True)
            ' The tag lets FileAttachment_RemoveRequested find the entry to remove from the
            ' history entry.
            lControl.Tag = lAttachment
            FileArea.Controls.Add(lControl)

            AddHandler lControl.RemoveRequested, AddressOf FileAttachment_RemoveRequested

        Next

    End Sub

    Private Sub TextArea_Leave(sender As Object, e As EventArgs) Handles TextArea.Leave

        Try

            ' The text is trimmed before the comparison, so edits that only add surrounding
            ' whitespace raise no Changed.
            Dim lText As String = TextArea.WindowsFormatText.Trim

            If HistoryEntry.Text = lText Then Exit Sub

            HistoryEntry.Text = lText

            RaiseEvent Changed(Me, New EventArgs)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub FileAttachment_RemoveRequested(sender As Object, e As EventArgs)

        Dim lSender As HistoryControl_FileAttachment = sender
        Dim lAttachment As FileAttachmentsEntry = lSender.Tag

        ' The handler is unhooked before the control is dropped so the discarded control keeps no
        ' reference back to this entry.
        RemoveHandler lSender.RemoveRequested, AddressOf FileAttachment_RemoveRequested

        HistoryEntry.Attachments.Remove(lAttachment.ItemLibraryID)
        FileArea.Controls.Remove(lSender)

    End Sub

    Public Overrides Sub Focus()

        TextArea.Focus()

    End Sub

    Private Sub HandleFilesToUpload(sender As Object, e As FilesSelectedEventArgs) Handles AddButton.FilesSelected, PasteBox.FilesSelected

        Try

            mFilesAwaitingUpload = e.FileInfos
            mUploadControl = sender

            ProcessPendingUploads()

        Catch ex As Exception

            ' The dialog is chosen by searching the exception text: text mentioning too many files
            ' gets CWG025, and everything else gets CWG026.
            If ex.ToString.IndexOf("Too many files selected", StringComparison.OrdinalIgnoreCase) > 0 Then
                Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelWebGuiError.CWG025(ex))
            Else
                Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelWebGuiError.CWG026(ex))
            End If

        End Try

    End Sub

    Private Sub HandleFileUploaded(sender As Object, e As FileUploadedEventArgs) Handles AddButton.FileUploaded, PasteBox.FileUploaded

        Try

            ' Dropping the finished file from the queue is what lets ProcessPendingUploads move on
            ' to the next one.
            RemoveFileFromFileList(e.FileInfo)

            ' The library ID is "FIL:" plus the server name, and the attachment control strips
            ' those four characters back off for its download URL.
            Dim lAttachment As New FileAttachmentsEntry(e.FileInfo.Name, "FIL:" & e.FileInfo.ServerName, e.FileInfo.Name, e.FileInfo.Size, New WeltavelDateTime(e.FileInfo.LastModified, WeltavelDateTime.TimeZoneMode.Universal))

            Dim lThumbnailControl As New HistoryControl_FileAttachment(MyBase.BrowserWindow)
            lThumbnailControl.Initialize(lAttachment, True)
            lThumbnailControl.Tag = lAttachment

            AddHandler lThumbnailControl.RemoveRequested, AddressOf FileAttachment_RemoveRequested

            FileArea.Controls.Add(lThumbnailControl)

            HistoryEntry.Attachments.Add(lAttachment)

            ' Setup next upload
            ProcessPendingUploads()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    Private Sub RemoveFileFromFileList(rFileInfo As WebFileInfo)
        ' Matches by name only and removes the first match; Exit For stops enumeration as soon as
        ' the list has changed.
        For Each lFileInfo As WebFileInfo In mFilesAwaitingUpload
            If lFileInfo.Name = rFileInfo.Name Then
                mFilesAwaitingUpload.Remove(lFileInfo)
                Exit For
            End If
        Next
    End Sub

    Private Sub ProcessPendingUploads()

        If mFilesAwaitingUpload.Count > 0 Then

            Dim lName As String = mFilesAwaitingUpload(0).Name
            Dim lLength As Long = mFilesAwaitingUpload(0).Size
            Dim lServerName As String = lName

            ' Base names over 25 characters are cut to 25 and trimmed, keeping the extension; for
            ' example, a 30-character name plus ".pdf" becomes its first 25 characters plus
            ' ".pdf".
            If IO.Path.GetFileNameWithoutExtension(lName).Length > 25 Then
                lServerName = IO.Path.GetFileNameWithoutExtension(lServerName).Substring(0, 25).Trim & IO.Path.GetExtension(lServerName)
            End If
            ' A new GUID and a space prefix each server name, so repeated uploads of the same file
            ' get different names.
            lServerName = Guid.NewGuid.ToString & " " & lServerName

            Try
                ' Store "IL" is the same file store that the download URL names.
                mUploadControl.UploadFile("IL", lName, lServerName, lLength)
            Catch ex As FileTooLargeToUploadException
                Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelWebGuiError.CWG016(ex.Filename, ex.MaxFilesize))
                ' Removing the head and recursing shortens the queue by one each time, so a run of
                ' oversized files ends at the empty queue.
                RemoveFileFromFileList(mFilesAwaitingUpload(0))
                ProcessPendingUploads()
            End Try

        Else

            ' Runs once the queue is empty, after the last upload or after every file was
            ' rejected.
            RaiseEvent Changed(Me, New EventArgs)

        End If

    End Sub

End Class
