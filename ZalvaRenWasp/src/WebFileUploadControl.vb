''' <summary>
''' Common base of the controls through which the user hands over files (WebFilePickerButton,
''' WebFilePasteBox). The user's choice raises FilesSelected; the caller then asks for each file
''' with UploadFile, and FileUploaded follows when the browser has sent it.
''' </summary>
Public Class WebFileUploadControl : Inherits WebControl

    ''' <summary>
    ''' The user picked or pasted files (not yet uploaded).
    ''' </summary>
    Public Event FilesSelected(sender As Object, e As FilesSelectedEventArgs)
    ''' <summary>
    ''' One file finished uploading; FileInfo.ServerName is its name in the file store.
    ''' </summary>
    Public Event FileUploaded(sender As Object, e As FileUploadedEventArgs)

    ''' <summary>
    ''' Creates the control; rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
    End Sub

    ''' <summary>
    ''' Asks the browser to upload the selected client file rFileName into the session's file
    ''' store rFileStore under the name rServerName (WebBrowserWindow.UploadFile).
    ''' </summary>
    ''' <exception cref="FileTooLargeToUploadException">rSize is above the application's upload limit.</exception>
    Public Sub UploadFile(rFileStore As String, rFileName As String, rServerName As String, rSize As Long)
        BrowserWindow.UploadFile(Me, rFileStore, rFileName, rServerName, rSize)
    End Sub

    ''' <summary>
    ''' Reads File_Selected (evtData: JSON array of {name, serverName, size, lastModified}) and
    ''' raises FilesSelected; File_Uploaded (evtData: JSON {name, serverName, size, lastModified}
    ''' of the file just POSTed) and raises FileUploaded. lastModified is milliseconds since
    ''' 1970-01-01 UTC.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.File_Selected
                RaiseEvent FilesSelected(Me, New FilesSelectedEventArgs(WebFileInfoList.FromClient(Json.Decode(rData))))
            Case EventType.File_Uploaded
                RaiseEvent FileUploaded(Me, New FileUploadedEventArgs(WebFileInfo.FromClient(Json.Decode(rData))))
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
