''' <summary>
''' Data of a File_Uploaded event: one file the browser has finished uploading.
''' </summary>
Public Class FileUploadedEventArgs : Inherits EventArgs

    Private ReadOnly mFileInfo As WebFileInfo

    ''' <summary>
    ''' Creates the event data for the uploaded file.
    ''' </summary>
    Public Sub New(rFileInfo As WebFileInfo)
        mFileInfo = rFileInfo
    End Sub

    ''' <summary>
    ''' The uploaded file (Name, ServerName, Size, LastModified).
    ''' </summary>
    Public ReadOnly Property FileInfo As WebFileInfo
        Get
            Return mFileInfo
        End Get
    End Property

End Class
