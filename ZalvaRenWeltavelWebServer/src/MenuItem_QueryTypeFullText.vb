' Menu item that starts a desktop search limited to one bucket and one CI type, looked up by name
' in the session cache.
Imports ZalvaRen.Weltavel.Common

Public Class MenuItem_QueryTypeFullText
   Inherits WeltavelMenuItem

   Public Bucket As String
   Public CIType As String

   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String)
      MyBase.New(rBrowserWindow, rstrText, False, Nothing, "", "x-fa fa-search")
   End Sub

   ''' <summary>
   ''' ByRef here changes nothing, because the parameters are only read.
   ''' </summary>
   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrText As String, ByRef rstrBucket As String, ByRef rstrCIType As String)
      Me.New(rBrowserWindow, rstrText)

      Bucket = rstrBucket
      CIType = rstrCIType
   End Sub

   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
      ' Both IDs must be keys present in the cache, or the lookup fails. A bucket named Prod and a
      ' type named Server give "Bucket(Prod) Type(Server)".
      Globals.GetDesktop(MyBase.BrowserWindow).Search("", $"Bucket({gzSession.Cache.Buckets(Bucket).Name}) Type({gzSession.Cache.CITypes(CIType).Name})")
   End Sub
End Class
