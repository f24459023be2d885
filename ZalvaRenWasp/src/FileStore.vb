''' <summary>
''' A named server folder that the browser uploads to (POST /upload) and downloads from
''' (GET /download?filestore=Name...). Each session has its own stores (WebSession.Filestores).
''' </summary>
Public Class FileStore

    ''' <summary>
    ''' Creates a store: ("IL", item library folder, True, True), ("TEMP", temp folder, False, True).
    ''' </summary>
    ''' <param name="rName">Name used in UploadFile, DownloadFile and the download URL.</param>
    ''' <param name="rPath">Folder of the files.</param>
    ''' <param name="rAllowUpload">Whether the browser may upload files into the folder.</param>
    ''' <param name="rAllowDownload">Whether the browser may download files from the folder.</param>
    Public Sub New(rName As String, rPath As String, rAllowUpload As Boolean, rAllowDownload As Boolean)
        Name = rName
        Path = rPath
        AllowUpload = rAllowUpload
        AllowDownload = rAllowDownload
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Path As String
    Public ReadOnly Property AllowUpload As Boolean
    Public ReadOnly Property AllowDownload As Boolean

    ''' <summary>
    ''' Full path of rFileName in the folder; Nothing when the name leads outside the folder.
    ''' </summary>
    Friend Function GetFilePath(rFileName As String) As String
        Dim strFolder As String = IO.Path.GetFullPath(Path)
        Dim strFile As String = IO.Path.GetFullPath(IO.Path.Combine(strFolder, rFileName))
        If Not strFile.StartsWith(strFolder.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar, StringComparison.Ordinal) Then Return Nothing
        Return strFile
    End Function

End Class
