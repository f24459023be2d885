' Builds web paths for icon images: a file-type icon picked from a file's extension, falling back
' to a generic icon when none exists on disk, and a plain path for named icons.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Module FileManagement

  Public Function GetFileExtensionIconUrl(ByVal rFilePath As String) As String
    Dim strIcon As String
    Dim strExtension As String
    Dim strDiskFolder As String
    Dim strFileName As String

    ' Takes the text after the last dot, so "report.pdf" gives "pdf"; with no dot, LastIndexOf
    ' returns -1 and the whole path is used.
    strExtension = rFilePath.Substring(rFilePath.LastIndexOf(".") + 1)
    strDiskFolder = IO.Path.Combine(Wasp.Globals.WebApp.BinDirectory, "files\img\fileicons\")
    strFileName = $"{strExtension}.png"

    ' The check is made against the folder on disk, but the returned value is a site-relative URL
    ' to the same file name.
    If System.IO.File.Exists($"{strDiskFolder}{strFileName}") = False Then
      strFileName = "unknown.png"
    End If


    strIcon = $"/files/img/fileicons/{strFileName}"

    Return strIcon
  End Function

  Public Function GetIconUrl(ByVal rIcon As String) As String
    Return $"/files/img/icons/{rIcon}"
  End Function

End Module
