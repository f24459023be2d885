''' <summary>
''' Data of a File_Selected event: the files the user picked or pasted, not yet uploaded.
''' </summary>
Public Class FilesSelectedEventArgs : Inherits EventArgs

    Private ReadOnly mFileInfos As WebFileInfoList

    ''' <summary>
    ''' Creates the event data for the selected files.
    ''' </summary>
    Public Sub New(rFileInfos As WebFileInfoList)
        mFileInfos = rFileInfos
    End Sub

    ''' <summary>
    ''' The selected client files.
    ''' </summary>
    Public ReadOnly Property FileInfos As WebFileInfoList
        Get
            Return mFileInfos
        End Get
    End Property

End Class
