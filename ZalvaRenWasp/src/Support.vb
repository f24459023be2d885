Namespace Support

    ''' <summary>
    ''' Content types by file extension for the files the server sends.
    ''' </summary>
    Public NotInheritable Class MimeTypes

        ''' <summary>
        ''' No instances can be made; the class is only a holder for the shared GetContentType.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The content type for the extension of rFileName; application/octet-stream when unknown.
        ''' </summary>
        Public Shared Function GetContentType(rFileName As String) As String
            ' Image extensions are answered by ImageManager.ImageFormats first; only when it gives
            ' Nothing does the table below decide.
            Dim strImageType As String = ImageManager.ImageFormats.GetContentType(rFileName)
            If strImageType IsNot Nothing Then Return strImageType
            ' A Nothing name becomes "", whose extension is "" and falls to Case Else; lowercasing
            ' lets "Report.PDF" give ".pdf" and so application/pdf, while "a.tar.gz" gives only
            ' ".gz".
            Select Case IO.Path.GetExtension(If(rFileName, "")).ToLowerInvariant
                ' Text types name charset=utf-8, while binary types carry no charset.
                Case ".htm", ".html" : Return "text/html; charset=utf-8"
                Case ".css" : Return "text/css; charset=utf-8"
                Case ".js" : Return "application/javascript; charset=utf-8"
                Case ".json" : Return "application/json; charset=utf-8"
                Case ".txt", ".log" : Return "text/plain; charset=utf-8"
                Case ".csv" : Return "text/csv; charset=utf-8"
                Case ".xml" : Return "text/xml; charset=utf-8"
                Case ".pdf" : Return "application/pdf"
                Case ".zip" : Return "application/zip"
                Case ".doc" : Return "application/msword"
                Case ".docx" : Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
                Case ".xls" : Return "application/vnd.ms-excel"
                Case ".xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
                Case ".ppt" : Return "application/vnd.ms-powerpoint"
                Case ".pptx" : Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
                Case ".woff" : Return "font/woff"
                Case ".woff2" : Return "font/woff2"
                Case ".ttf" : Return "font/ttf"
                ' WebAppServer.Download compares the result with this exact string to retry with
                ' the stored file's own extension, so it must not change.
                Case Else : Return "application/octet-stream"
            End Select
        End Function

    End Class

End Namespace
