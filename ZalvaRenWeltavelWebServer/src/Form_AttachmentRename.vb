' A modal dialog for renaming an attachment while keeping its original extension. DisplayModal
' prefills the text box, stores the caller's callback and shows the dialog. When the dialog
' closes, FormClosed hands the dialog result and mNewFilename to that callback, so the name is
' only meaningful when the result is OK.
Imports ZalvaRen.Wasp
Imports System.IO
Imports ZalvaRen.Weltavel.Common

Public Class Form_AttachmentRename
    Inherits WebForm

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)

        InitializeComponent()
    End Sub

    Public Delegate Sub Form_AttachmentRename_Closed(rResult As DialogResult, rFilename As String)
    Private mModalCallback As Form_AttachmentRename_Closed

    ''' <summary>
    ''' The extension includes its dot, as Path.GetExtension returns it, for example ".pdf". It is
    ''' empty when the original name has no extension.
    ''' </summary>
    Private mFileExt As String = ""
    Private mNewFilename As String = ""

    Public Shared Sub DisplayModal(ByVal rBrowserWindow As WebBrowserWindow, rFilename As String, ByVal rModalCallback As Form_AttachmentRename_Closed)
        Dim form As New Form_AttachmentRename(rBrowserWindow)
        form.Initialise(rFilename)
        form.mModalCallback = rModalCallback
        form.ShowDialog(AddressOf form.FormClosed)
    End Sub

    Private Sub FormClosed(sender As Object, result As Wasp.DialogResult)
        If Me.mModalCallback IsNot Nothing Then
            mModalCallback(result, mNewFilename)
        End If
    End Sub

    Public Sub Initialise(rFilename As String)
        mFileExt = System.IO.Path.GetExtension(rFilename)
        txtFileName.Text = rFilename
        ' Only the base name is selected, so typing replaces it but keeps the extension. For
        ' "report.pdf" the selection spans 0 to 6.
        txtFileName.SetSelection(0, rFilename.Length - mFileExt.Length)
        Title = "Rename Attachment"

        txtFileName.Focus()
    End Sub

    Private Sub cmdCancel_Clicked(sender As Object, e As EventArgs) Handles cmdCancel.Clicked
        Try
            DialogResult = Wasp.DialogResult.Cancel
            Close()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Private Sub cmdOk_Clicked(sender As Object, e As EventArgs) Handles cmdOk.Clicked
        Try
            mNewFilename = txtFileName.Text.Trim

            ' Blank input returns silently and leaves the dialog open.
            If mNewFilename = "" Then
                Return
            End If

            ' A name made only of the extension, such as ".pdf", is also ignored.
            If mNewFilename.Equals(mFileExt, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            ' When the typed name lacks the original extension, leading and trailing dots are
            ' trimmed and the extension is appended. So "draft." becomes "draft.pdf" and
            ' "draft.txt" becomes "draft.txt.pdf". A name made only of dots is rejected.
            If Not mNewFilename.EndsWith(mFileExt, StringComparison.OrdinalIgnoreCase) Then
                If mNewFilename.Trim("."c) = "" Then
                    Return
                End If
                mNewFilename = mNewFilename.Trim("."c) & mFileExt
            End If

            Dim invalidChars As Char() = Path.GetInvalidFileNameChars()
            ' Splitting on the invalid characters yields more than one piece exactly when the name
            ' contains at least one of them.
            Dim stringArray As String() = mNewFilename.Split(invalidChars)
            If stringArray.Length > 1 Then
                BrowserWindow.MsgBox("Invalid Filename", "Filename contains invalid characters")
                Return
            End If

            ' Setting DialogResult before Close lets FormClosed report OK to the callback.
            DialogResult = Wasp.DialogResult.OK

            Close()
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

End Class
