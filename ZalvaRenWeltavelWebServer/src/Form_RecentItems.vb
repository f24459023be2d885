' Shows a list of the session's recent items in a tabbed display, with the number of entries taken
' from a combo box. Display builds the form, selects "10" in the combo, fills the list and then
' shows the form. Changing the combo refills the list. Update notifications are passed to the
' display only for CI objects already in the list. Selecting exactly one entry previews it on the
' desktop, and errors in event handlers go to a modal error form.
Imports Wasp = ZalvaRen.Wasp
Imports WeltavelCommon = ZalvaRen.Weltavel.Common

Public Class Form_RecentItems
	Inherits Wasp.WebForm
	Implements IUpdateHandler

#Region "Class instance data"

#End Region

#Region "Constructors and initialisation"
	Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
		MyBase.New(rBrowserWindow, Wasp.LayoutType.vbox)

		InitializeComponent()

	End Sub

#End Region

	''' <summary>
	''' Initialize runs before Show, so the list is already filled when the form appears.
	''' </summary>
	Public Shared Function Display(ByVal rBrowserWindow As Wasp.WebBrowserWindow) As Form_RecentItems

		Dim zForm As Form_RecentItems

		zForm = New Form_RecentItems(rBrowserWindow)
		zForm.Initialize()
		zForm.Show()

		Return zForm

	End Function

	Private Sub Initialize()

		Me.ListLengthCombo.Select("10")
		Me.PopulateList()

	End Sub

	Private Sub PopulateList()

		Dim rlngHowMany As Integer
		Dim rzKeylist As WeltavelCommon.KeyList

		' A non-numeric key falls back to 10, while a key of "25" asks the session for 25 recent
		' items.
		If IsNumeric(Me.ListLengthCombo.SelectedItem.Key) Then
			rlngHowMany = CInt(Me.ListLengthCombo.SelectedItem.Key)
		Else
			rlngHowMany = 10
		End If

		rzKeylist = Globals.gzSession.RecentItemsList.GetRecentItems(rlngHowMany)
		Me.TabbedCIDisplay.Initialise(rzKeylist)

	End Sub

	Private Sub HowManyToList_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles ListLengthCombo.SelectionChanged
		Try
			Me.PopulateList()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelCommon.WeltavelError.CIM001(ex))
		End Try
	End Sub

	Private Sub Close_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButton.Clicked
		Try
			Me.Close()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelCommon.WeltavelError.CIM001(ex))
		End Try
	End Sub

	Public Sub UpdateHandler(ByVal reAction As WeltavelCommon.ObjectAction, ByVal rstrObjID As String, ByVal rzAffectedObject As WeltavelCommon.WeltavelObject) Implements IUpdateHandler.UpdateHandler
		' Returns early when the display holds no live objects yet, when the id does not start
		' with "CI", or when the action is Undefined.
		If Me.TabbedCIDisplay.LiveObjects Is Nothing Then Return
		If Not rstrObjID.StartsWith("CI") Then Return
		If reAction = WeltavelCommon.ObjectAction.Undefined Then Return

		'Does this object appear in our list?
		If Me.TabbedCIDisplay.LiveObjects.Exists(rstrObjID) Then
			' The affected object is cast to CIObject, which the "CI" id prefix check above relies
			' on.
			Me.TabbedCIDisplay.ScreenedUpdateHandler(reAction, rstrObjID, CType(rzAffectedObject, WeltavelCommon.CIObject))
		End If

	End Sub

	Private Sub TabbedCIDisplay_CIObjectsSelected(ByVal rzCIObjects As Weltavel.Common.LiveObjects) Handles TabbedCIDisplay.CIObjectsSelected
		Try
			' Only a single selection is previewed, and a multiple selection does nothing here.
			If rzCIObjects.Count = 1 Then
				Globals.GetDesktop(Me.BrowserWindow).PreviewItem(rzCIObjects.GetLiveObject(1).ObjectID)
			End If

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelCommon.WeltavelError.CIM001(ex))
		End Try
	End Sub

End Class
