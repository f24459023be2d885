' Renders one history entry as a vertical stack: a header with the author and times, the body
' text, and its file attachments. The constructor only creates the three empty areas, and
' Initialize must then fill them from a HistoryEntry. User-supplied names and text are
' HTML-encoded before they reach the HTML areas.
Imports System.Text
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Utilities
Imports ZalvaRen.Wasp

Public Class HistoryControl_Entry
    Inherits WebContainer

    Friend WithEvents Header As WebHtmlArea
    Friend WithEvents TextArea As WebHtmlArea
    Friend WithEvents FileArea As WebContainer

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, Wasp.LayoutType.vbox)
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Padding = New Wasp.Padding(0, 8, 0, 0)
        Me.Header = New Wasp.WebHtmlArea(BrowserWindow, False)
        Me.Header.TextSelectable = True
        Me.Header.AllowBrowserContextMenu = True
        Me.Header.Padding = New Wasp.Padding(0, 0, 0, 10)
        Me.Controls.Add(Me.Header)

        Me.TextArea = New Wasp.WebHtmlArea(BrowserWindow, False)
        Me.TextArea.TextSelectable = True
        Me.TextArea.AllowBrowserContextMenu = True
        Me.TextArea.Padding = New Wasp.Padding(20, 0, 10, 0)
        Me.Controls.Add(Me.TextArea)

        Me.FileArea = New Wasp.WebContainer(BrowserWindow, Wasp.LayoutType.vbox)
        Me.FileArea.Padding = New Wasp.Padding(20, 0, 10, 12)
        Me.Controls.Add(Me.FileArea)
    End Sub

    Public Sub Initialize(rHistoryEntry As HistoryEntry)
        Dim headerHtml As New StringBuilder
        headerHtml.Append("<div class='weltavel-historyEntryHeader'>")
        ' Times are converted to the user's time zone. They are formatted as day, abbreviated
        ' month, four-digit year and 24-hour time.
        Dim date1 As Date = rHistoryEntry.GetOriginalTimestamp(ZalvaRen.Utilities.Globals.GetUsersTimeZone())
        headerHtml.Append(String.Format("<strong>{0}</strong> {1}", System.Net.WebUtility.HtmlEncode(rHistoryEntry.OriginalUserName), date1.ToString("dd MMM yyyy HH:mm")))
        ' The Edited line is added only when the entry has an edited timestamp.
        If rHistoryEntry.EditedTimestamp.IsNotNull Then
            Dim date2 As Date = rHistoryEntry.GetEditedTimestamp(ZalvaRen.Utilities.Globals.GetUsersTimeZone())
            headerHtml.Append(String.Format("<br>{0}: {1} {2}", "Edited", System.Net.WebUtility.HtmlEncode(rHistoryEntry.EditedUserName), date2.ToString("dd MMM yyyy HH:mm")))
        End If
        headerHtml.Append("</div>")

        Me.Header.Html = headerHtml.ToString

        ' Encoding runs before line breaks become <br>, so the inserted tags are not escaped.
        ' ToHtmlWithLinks then works on the encoded text. Empty text leaves the body area blank.
        If rHistoryEntry.Text <> "" Then
            Me.TextArea.Html = String.Format("<div class='weltavel-historyEntryBody'>{0}</div>", System.Net.WebUtility.HtmlEncode(rHistoryEntry.Text).Replace(vbCrLf, "<br>").ToHtmlWithLinks())
        End If

        ' Each attachment gets its own control in FileArea, in list order.
        For Each rzFileAttachment As FileAttachmentsEntry In rHistoryEntry.Attachments
            Dim FileAttachment As New HistoryControl_FileAttachment(BrowserWindow)
            FileAttachment.Initialize(rzFileAttachment, False)
            Me.FileArea.Controls.Add(FileAttachment)
        Next

    End Sub
End Class
