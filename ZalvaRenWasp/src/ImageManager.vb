Namespace ImageManager

    ''' <summary>
    ''' Content types of the image files the server sends (icons under files\img and downloads).
    ''' </summary>
    Public NotInheritable Class ImageFormats

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The image content type for the extension of rFileName, or Nothing when it is not an
        ''' image file.
        ''' </summary>
        Public Shared Function GetContentType(rFileName As String) As String
            Select Case IO.Path.GetExtension(If(rFileName, "")).ToLowerInvariant
                Case ".png" : Return "image/png"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case ".gif" : Return "image/gif"
                Case ".svg" : Return "image/svg+xml"
                Case ".ico" : Return "image/x-icon"
                Case ".bmp" : Return "image/bmp"
                Case ".webp" : Return "image/webp"
                Case Else : Return Nothing
            End Select
        End Function

    End Class

End Namespace
