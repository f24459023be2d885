''' <summary>
''' The files of a File_Selected event (FilesSelectedEventArgs.FileInfos), in the order the user
''' picked them.
''' </summary>
Public Class WebFileInfoList : Inherits List(Of WebFileInfo)

    ''' <summary>
    ''' The files described by the browser's decoded JSON array of {name, serverName, size,
    ''' lastModified}.
    ''' </summary>
    Friend Shared Function FromClient(rDecoded As Object) As WebFileInfoList
        Dim lzList As New WebFileInfoList
        Dim lItems As List(Of Object) = TryCast(rDecoded, List(Of Object))
        If lItems IsNot Nothing Then
            For Each lItem As Object In lItems
                lzList.Add(WebFileInfo.FromClient(lItem))
            Next
        End If
        Return lzList
    End Function

End Class
