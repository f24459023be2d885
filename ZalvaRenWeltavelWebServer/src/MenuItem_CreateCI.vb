''' <summary>
''' A menu item that creates a new item of type CIType in Bucket through
''' WeltavelCommonFunctions.CreateCI. The constructor fills both public fields, and a click does
''' nothing while CIType is empty.
''' </summary>
Public Class MenuItem_CreateCI : Inherits WeltavelMenuItem

	Public Bucket As String
	Public CIType As String

	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rText As String, Optional ByVal rBucket As String = "", Optional ByVal rItemType As String = "")

		MyBase.New(rBrowserWindow, rText, False, Nothing, "", "weltavel-icon-itemNew")

		Bucket = rBucket
		CIType = rItemType

	End Sub

	Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)

		If CIType = "" Then Exit Sub

		WeltavelCommonFunctions.CreateCI(Me.BrowserWindow, Bucket, CIType)

	End Sub

End Class
