' Fills a read-only properties dialog for a single file attachment. Display builds the form,
' Initialize copies the attachment's icon, name, local last-updated time, size, path and library
' ID into the controls, and only then is the form shown. The name is HTML-encoded because it goes
' into an HTML area, while the plain text fields take the values as they are.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp
Imports ZalvaRen.Utilities

Public Class Form_AttachmentProperties
    Inherits WebForm

    Private Const mclngGB As Long = 1073741824  '1024 * 1024 * 1024
    Private Const mclngMB As Long = 1048576    '1024 * 1024
    Private Const mclngKB As Long = 1024

    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Initialize runs before Show, so the dialog is fully populated when it first appears.
    ''' </summary>
    Public Shared Function Display(ByVal rBrowserWindow As WebBrowserWindow, ByVal rzAttachment As FileAttachmentsEntry) As Form_AttachmentProperties
        Dim form As New Form_AttachmentProperties(rBrowserWindow)
        form.Initialize(rzAttachment)
        form.Show()
        Return form
    End Function

    Public Sub Initialize(rzAttachment As FileAttachmentsEntry)
        FileIcon.Html = $"<img src='{FileManagement.GetFileExtensionIconUrl(rzAttachment.Name)}' width=32 height=32 />"
        Me.txtFileName.Html = System.Net.WebUtility.HtmlEncode(rzAttachment.Name)
        Me.txtLastUpdated.Text = rzAttachment.LastUpdated.ToDateAndTime(WeltavelDateTime.TimeZoneMode.Local).ToString()
        ' Each unit is used only for sizes strictly above its constant, so exactly 1024 bytes
        ' stays as "1,024 bytes". 1,572,864 bytes is above the MB constant, so it shows "1.50 MB"
        ' followed by the exact byte count.
        If rzAttachment.FileSize > mclngGB Then
            txtFileSize.Text = String.Format($"{rzAttachment.FileSize / 1024 / 1024 / 1024:f} GB ({rzAttachment.FileSize:n0} bytes)")
        ElseIf rzAttachment.FileSize > mclngMB Then
            txtFileSize.Text = String.Format($"{rzAttachment.FileSize / 1024 / 1024:f} MB ({rzAttachment.FileSize:n0} bytes)")
        ElseIf rzAttachment.FileSize > mclngKB Then
            txtFileSize.Text = String.Format($"{rzAttachment.FileSize / 1024:f} KB ({rzAttachment.FileSize:n0} bytes)")
        Else
            txtFileSize.Text = String.Format($"{rzAttachment.FileSize:n0} bytes")
        End If
        Me.txtFilePath.Text = rzAttachment.FilePath
        ' Only IDs with the FIL: prefix are displayed. Any other ID leaves the field blank.
        If rzAttachment.ItemLibraryID.StartsWith("FIL:") Then
            Me.txtItemLibraryID.Text = rzAttachment.ItemLibraryID
        Else
            Me.txtItemLibraryID.Text = ""
        End If

        Title = rzAttachment.Name & " Properties"
    End Sub

End Class
