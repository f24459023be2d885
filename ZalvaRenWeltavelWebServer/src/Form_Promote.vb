' A modal dialog that moves an item to another lifecycle status. DisplayModal re-fetches the item
' for update. Initialize fills the state combo with the valid transitions from its current type
' and status. The Promote click writes the chosen status into the item and saves it. FormClosed
' then hands the result to the caller's callback, passing the item and transition only on OK.
' mzPromoteCI and mzLifeCycleTransitionUsed carry state from the click to the close. When the save
' fails as out of date, the item is re-fetched and opened in an update form, and that form's
' result closes this one.
Option Explicit On
Option Strict On
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class Form_Promote
  Inherits WebForm

  ''' <summary>
  ''' Stored by DisplayModal before ShowDialog, and may be Nothing; both call sites check it.
  ''' </summary>
  Private mModalCallback As Form_Promote_Closed
  Private mzPromoteCI As CIObject
  ''' <summary>
  ''' Set on each Promote click before the save, and read by FormClosed only when the result is OK.
  ''' </summary>
  Private mzLifeCycleTransitionUsed As LifeCycleTransition

  Public Delegate Sub Form_Promote_Closed(rResult As DialogResult, rItemToPromote As CIObject, rSelectedTransition As LifeCycleTransition)

  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)

        ' This call is required by the Web Form Designer.
        MyBase.New(rBrowserWindow, LayoutType.vbox)
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

  Friend WithEvents pnlButtons As ZalvaRen.Wasp.WebToolbar
  Friend WithEvents cmdPromote As ZalvaRen.Wasp.WebButton
  Friend WithEvents cmdCancel As ZalvaRen.Wasp.WebButton
  Friend WithEvents txtCIObjSpec As ZalvaRen.Wasp.WebTextBox
  Friend WithEvents cboToStatus As ZalvaRen.Wasp.WebComboBox
  Private Sub InitializeComponent()
    Me.Modal = True
        Me.ResizableEdges = PanelEdge.None
    Me.Title = "Promote Item"
    Me.IconCls = "weltavel-icon-itemPromote"
    Me.txtCIObjSpec = New WebTextBox(Me.BrowserWindow, WebTextBox.TextboxType.PlainFormControl)
    Me.cboToStatus = New WebComboBox(Me.BrowserWindow, True)

    Me.txtCIObjSpec.Label = "Promote"
    Me.txtCIObjSpec.Margins = New Margin(5, 5, 5, 0)
    Me.txtCIObjSpec.Border = False
    Me.txtCIObjSpec.ReadOnly = True
    Me.txtCIObjSpec.Text = "CI Spec"
    Me.cboToStatus.Label = "To State"
    Me.cboToStatus.Margins = New Margin(5, 5, 5, 0)

    Me.Controls.Add(Me.txtCIObjSpec)
    Me.Controls.Add(Me.cboToStatus)

    Me.pnlButtons = New WebToolbar(Me.BrowserWindow, LayoutType.hbox)
    Me.pnlButtons.Dock = DockArea.Bottom
    Me.pnlButtons.Pack = LayoutPack.Center

    Me.cmdPromote = New WebButton(Me.BrowserWindow, Nothing)
    Me.cmdPromote.Text = "Promote"
    Me.cmdPromote.UI = "button-action"
    Me.pnlButtons.Controls.Add(Me.cmdPromote)

    Me.cmdCancel = New WebButton(Me.BrowserWindow, Nothing)
    Me.cmdCancel.Text = "Cancel"
    Me.cmdCancel.UI = "button-cancel"
    Me.pnlButtons.Controls.Add(Me.cmdCancel)
    Me.Controls.Add(Me.pnlButtons)

    Me.Width = Width.Absolute(400)

  End Sub

    Public Shared Sub DisplayModal(rBrowserWindow As WebBrowserWindow, rstrItemObjID As String, rstrToStatusObjID As String, rModalCallback As Form_Promote_Closed)

        If rstrToStatusObjID Is Nothing Then rstrToStatusObjID = ""

        Dim zForm_Promote As New Form_Promote(rBrowserWindow)
        Dim zResult As Integer = 0

        ' get the CI again - we don't want our cached copy 
        Dim zCI As CIObject = Nothing
        Dim zErrorInfo As New ZalvaRen.Weltavel.Common.ErrorInfo
        ' The result code decides the path. Any result above 0 shows the errors. Above 4, the
        ' callback gets Abort with Nothing and no dialog opens. For example, 4 shows the errors
        ' and still opens the form, but 8 aborts.
        zResult = Globals.gzSession.GetCIForUpdate(rstrItemObjID, zCI, zErrorInfo, ge_CIDetail.allAttributes, False, True, Nothing)
        If zResult > 0 Then
            Form_ErrorDisplay.DisplayModal(rBrowserWindow, zErrorInfo)
            If zResult > 4 Then
                If rModalCallback IsNot Nothing Then
                    rModalCallback.Invoke(DialogResult.Abort, Nothing, Nothing)
                End If
                Exit Sub
            End If
        End If

        zForm_Promote.mModalCallback = rModalCallback
        zForm_Promote.Initialize(zCI, rstrToStatusObjID)
        ' FormClosed is passed as the close callback, so the caller learns the outcome only
        ' through mModalCallback.
        zForm_Promote.ShowDialog(AddressOf zForm_Promote.FormClosed)

    End Sub

  Private Sub FormClosed(ByVal sender As Object, ByVal result As DialogResult)
    Dim zItemPromoted As CIObject = Nothing
    Dim zLifeCycleTransition As LifeCycleTransition = Nothing
    If result = DialogResult.OK Then
      zItemPromoted = Me.mzPromoteCI
      zLifeCycleTransition = Me.mzLifeCycleTransitionUsed
    End If
        If Me.mModalCallback IsNot Nothing Then
            Me.mModalCallback.Invoke(result, zItemPromoted, zLifeCycleTransition)
        End If
  End Sub

  ''' <summary>
  ''' Returns 8 when no transition exists and 0 otherwise. DisplayModal ignores the value, so in the
  ''' empty case the form still opens with a placeholder entry and Promote disabled.
  ''' </summary>
  Private Function Initialize(ByRef rzCI As CIObject, ByVal rstrToStateObjID As String) As Integer
    mzPromoteCI = rzCI
    Me.txtCIObjSpec.Text = Globals.gzSession.Cache.ResolveObjectReferences(mzPromoteCI.ToString())

    Dim zObjectSpec As ZalvaRen.Weltavel.Common.ObjectSpec = rzCI.ToObjectSpec()

    Dim zLifeCycleTransitionCollection As LifeCycleTransitionCollection =
      Globals.gzSession.Cache.GetValidTransitions(zObjectSpec.CIType, zObjectSpec.Status, Globals.gzSession.IsElevatedAdminMode)

    If zLifeCycleTransitionCollection.Count = 0 Then
      ' no transitions can be found 
      cboToStatus.ClearItems()
      cboToStatus.AddItem("nothing", "<no further states>", Nothing)
      cboToStatus.SelectedItem = cboToStatus.Items(0)
      cmdPromote.Enabled = False
      cboToStatus.Focus()
      Return 8

    Else
      Me.cboToStatus.ClearItems()
      For Each zLifeCycleTransition As LifeCycleTransition In zLifeCycleTransitionCollection
        ' The transition is kept as the list item's Tag, and the Promote click reads it back from
        ' there. The display name comes from the cached status with that ID.
        Dim zComboBoxListItem As ComboBoxListItem = Me.cboToStatus.AddItem(zLifeCycleTransition.ToStatusObjectID, Globals.gzSession.Cache.Statuses(zLifeCycleTransition.ToStatusObjectID).Name, zLifeCycleTransition)
        ' A transition to the requested status always takes the selection. Otherwise the first
        ' normal transition is chosen only while nothing is selected. With transitions A (normal),
        ' B and C and a requested C, A is selected first and then C replaces it. With no match, A
        ' stays.
        If zLifeCycleTransition.ToStatusObjectID = rstrToStateObjID OrElse (Me.cboToStatus.SelectedItem Is Nothing AndAlso zLifeCycleTransition.IsNormal) Then
          Me.cboToStatus.SelectedItem = zComboBoxListItem
        End If
      Next

      Me.cmdPromote.Focus()
      Return 0
    End If

  End Function

  ''' <summary>
  ''' Cancel does not set DialogResult, unlike the promote path.
  ''' </summary>
  Private Sub cmdCancel_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Clicked
    Try
      Me.Close()
      Me.Dispose()
    Catch zexception As Exception
      Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(zexception))
    End Try
  End Sub

  Private Sub cmdPromote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPromote.Clicked

    Try
            ' The item is recorded in the recent list before the selection check, so even a
            ' rejected click adds it.
            Globals.gzSession.RecentItemsList.Add(Me.mzPromoteCI.ObjectID)

            If Me.cboToStatus.SelectedItem Is Nothing Then
                MyBase.BrowserWindow.MsgBox("Error", "Please select the Status you wish to promote the Item to")
                Me.cboToStatus.Focus()
                Exit Sub
            End If
            Dim zLifeCycleTransition As LifeCycleTransition = CType(Me.cboToStatus.SelectedItem.Tag, LifeCycleTransition)
            mzLifeCycleTransitionUsed = zLifeCycleTransition

            Dim zResult As Integer = 0
            ' The new status is written into the held item before saving. Only UpdateItem persists
            ' it.
            Me.mzPromoteCI.Fields("FLD:O$CISTATUS").Value = zLifeCycleTransition.ToStatusObjectID

            ' Update the item with it's new status 
            Dim zErrorInfo As New ZalvaRen.Weltavel.Common.ErrorInfo
            zResult = WeltavelCommonFunctions.UpdateItem(MyBase.BrowserWindow, mzPromoteCI, Nothing, zErrorInfo)

            If zResult > 0 Then
                If zErrorInfo.RC = 1 Then
                    Dim zMsg As String = ""
                    Dim bFlag As Boolean = True
                    ' This Select Case True runs the first branch whose type test holds. If the
                    ' item is neither type, the message stays empty.
                    Select Case bFlag
                        Case TypeOf mzPromoteCI Is NonVersionableCI
                            zMsg = String.Format("{0} promoted", CType(mzPromoteCI, NonVersionableCI).CIName)
                        Case TypeOf mzPromoteCI Is CIVersion
                            zMsg = String.Format("{0} promoted", CType(mzPromoteCI, CIVersion).CIVersionName)
                    End Select
                    Globals.DisplayNotification(MyBase.BrowserWindow, zMsg, zErrorInfo.ToString())
                Else
                    ' Special Case - Timeout - see if another user has promoted the item
                    If zErrorInfo IsNot Nothing AndAlso zErrorInfo.Errors.Count > 0 _
                      AndAlso zErrorInfo.Errors(0).MessageID = "CIS020E" Then
                        ' This means that the Item was not up to date during the Update  - see if it is now 
                        Dim zErrorInfo2 As New ZalvaRen.Weltavel.Common.ErrorInfo
                        Dim zLiveObjects As LiveObjects = Nothing
                        zResult = Globals.gzSession.GetCIForUpdate(Me.mzPromoteCI.ObjectID, Me.mzPromoteCI, zErrorInfo2, ge_CIDetail.AttributesAndLinks, True, True, zLiveObjects)
                        If zResult > 0 Then
                            For Each zError As WeltavelError In zErrorInfo2.Errors
                                zErrorInfo.AddError(zError)
                            Next
                            If zResult > 4 Then
                                zErrorInfo.AddError(WeltavelWebGuiError.CWG084())
                            End If
                            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, zErrorInfo)
                            If zResult > 4 Then
                                Exit Sub
                            End If
                        End If
                        ' Try again 
                        Me.mzPromoteCI.Fields("FLD:O$CISTATUS").Value = zLifeCycleTransition.ToStatusObjectID
                        Form_DisplayItem.DisplayModal(MyBase.BrowserWindow, Me.mzPromoteCI, zLiveObjects, DisplayMode.Update, Nothing, AddressOf ItemUpdateClosed)
                        ' A clean re-fetch has not yet shown the original errors, so they are
                        ' shown here.
                        If zResult = 0 Then
                            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, zErrorInfo)
                        End If
                        Exit Sub
                    End If
                    Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, zErrorInfo)
                End If
                ' Results 1 to 4 fall through and close with OK. Anything higher leaves the dialog
                ' open for another try.
                If zResult > 4 Then
                    ' This is a major error 
                    Exit Sub
                End If
            End If

            ' OK is what makes FormClosed pass the item and transition to the callback.
            Me.DialogResult = Wasp.DialogResult.OK
            Me.Close()

        Catch zexception As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(zexception))
        End Try

    End Sub

  ''' <summary>
  ''' Closes this dialog with the update form's own result, so the caller sees OK only if that
  ''' update was confirmed.
  ''' </summary>
  Private Sub ItemUpdateClosed(ByVal sender As Object, ByVal result As DialogResult)
    Me.DialogResult = result
    Me.Close()
  End Sub

End Class
