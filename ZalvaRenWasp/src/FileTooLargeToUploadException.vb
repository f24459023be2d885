''' <summary>
''' Thrown by UploadFile when a file is larger than WebApplication.MaxFileUploadSize.
''' </summary>
Public Class FileTooLargeToUploadException : Inherits Exception

    Private ReadOnly mFilename As String
    Private ReadOnly mMaxFilesize As Long

    ''' <summary>
    ''' Creates the exception for file rFilename and the limit rMaxFilesize in bytes.
    ''' </summary>
    Public Sub New(rFilename As String, rMaxFilesize As Long)
        MyBase.New(String.Format("The file {0} is larger than the maximum upload size of {1} bytes.", rFilename, rMaxFilesize))
        mFilename = rFilename
        mMaxFilesize = rMaxFilesize
    End Sub

    ''' <summary>
    ''' Name of the client file.
    ''' </summary>
    Public ReadOnly Property Filename As String
        Get
            Return mFilename
        End Get
    End Property

    ''' <summary>
    ''' The upload limit in bytes.
    ''' </summary>
    Public ReadOnly Property MaxFilesize As Long
        Get
            Return mMaxFilesize
        End Get
    End Property

End Class
