' Shows a modal web dialog for creating or editing a query symbolic. DisplayModal builds the form,
' Initialise fills the name, type, prompt and item-type fields from an existing symbolic or from
' defaults, and ShowDialog is given FormClosed as its close handler. FormClosed rebuilds a
' QuerySymbolic from the fields and passes it with the dialog result to the caller's callback.
' Changing the type shows or hides the item-type, context-menu and where-criteria fields. Save
' closes with OK only after IsSymbolicValid passes, while name input is filtered as it is typed.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class Form_QuerySymbolicEditor
  Inherits WebForm

#Region " Private Data "

  ''' <summary>
  ''' Nothing when a new symbolic is being created; IsSymbolicValid uses it so that keeping an
  ''' existing symbolic's own name is not reported as a duplicate.
  ''' </summary>
  Private mzOriginalSymbolic As QuerySymbolic = Nothing
  ''' <summary>
  ''' Looked up with the trimmed, upper-cased name during validation, so it must be set before Save
  ''' is pressed.
  ''' </summary>
  Private mzExistingSymbolicKeys As KeyList = Nothing

  ''' <summary>
  ''' Assigned by DisplayModal after Initialise; FormClosed skips the callback when it is Nothing.
  ''' </summary>
  Private mModalCallback As Form_QuerySymbolicEditor_Closed

  ''' <summary>
  ''' The symbolic passed here is built from the form fields at close time, not taken from the
  ''' original.
  ''' </summary>
  Public Delegate Sub Form_QuerySymbolicEditor_Closed(ByVal rResult As DialogResult, ByVal rSymbolic As QuerySymbolic)

#End Region


  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
    MyBase.New(rBrowserWindow, LayoutType.Fit)
    InitializeComponent()
  End Sub


  Private Sub InitializeComponent()
    Me.Modal = True

    Me.Maximizable = False
    Me.ResizableEdges = PanelEdge.None
    Me.IconCls = "weltavel-icon-querySymbolic"
    Me.Title = "Edit Symbolic"

    Me.pnlDetails = New WebContainer(Me.BrowserWindow, LayoutType.vbox)

    Me.txtName = New WebTextBox(Me.BrowserWindow)
    Me.txtName.Label = "Name"
    Me.txtName.Margins = New Margin(10, 5)

    Me.pnlDetails.Controls.Add(Me.txtName)

    Me.cboType = New WebComboBox(Me.BrowserWindow)
    Me.cboType.Label = "Type"
    Me.cboType.Margins = New Margin(10, 5)

    Me.pnlDetails.Controls.Add(Me.cboType)

    Me.txtPrompt = New WebTextBox(Me.BrowserWindow)
    Me.txtPrompt.Label = "User Prompt"
    Me.txtPrompt.Margins = New Margin(10, 5)

    Me.pnlDetails.Controls.Add(Me.txtPrompt)

    Me.cboItemType = New WebComboBox(Me.BrowserWindow)
    Me.cboItemType.Label = "Item Type"
    Me.cboItemType.Margins = New Margin(10, 5)

    Me.pnlDetails.Controls.Add(Me.cboItemType)

    Me.chkContextMenu = New WebCheckBox(Me.BrowserWindow)
    Me.chkContextMenu.Label = "Appear in context menu"
    Me.chkContextMenu.Margins = New Margin(10, 5)

    Me.pnlDetails.Controls.Add(Me.chkContextMenu)

    Me.txtWhereCriteria = New WebTextArea(Me.BrowserWindow)
    Me.txtWhereCriteria.Label = "'Where' Criteria (CQL)"
    Me.txtWhereCriteria.Width = ZalvaRen.Wasp.Width.Absolute(300)
    Me.txtWhereCriteria.Margins = New Margin(10, 5)

    Me.pnlDetails.Controls.Add(Me.txtWhereCriteria)

    Me.pnlButtons = New WebToolbar(Me.BrowserWindow, LayoutType.hbox)
    Me.pnlButtons.Width = ZalvaRen.Wasp.Width.Percentage(100)
    Me.pnlButtons.Pack = LayoutPack.End

    Me.cmdOK = New WebButton(Me.BrowserWindow)
    Me.cmdOK.Text = "Save"
    Me.cmdOK.UI = "button-action"

    Me.pnlButtons.Controls.Add(Me.cmdOK)

    Me.cmdCancel = New WebButton(Me.BrowserWindow)
    Me.cmdCancel.Text = "Cancel"
    Me.cmdCancel.UI = "button-cancel"

    Me.pnlButtons.Controls.Add(Me.cmdCancel)

    Me.pnlDetails.Controls.Add(Me.pnlButtons)

    Me.Controls.Add(Me.pnlDetails)

  End Sub

  Friend WithEvents pnlDetails As WebContainer
  Friend WithEvents txtName As WebTextBox
  Friend WithEvents cboType As WebComboBox
  Friend WithEvents txtPrompt As WebTextBox
  Friend WithEvents cboItemType As WebComboBox
  Friend WithEvents txtWhereCriteria As WebTextArea
  Friend WithEvents chkContextMenu As WebCheckBox
  Friend WithEvents pnlButtons As WebToolbar
  Friend WithEvents cmdCancel As WebButton
  Friend WithEvents cmdOK As WebButton


  ''' <summary>
  ''' Initialise runs before the callback is stored and before the dialog is shown; passing Nothing
  ''' for rzSymbolic opens the form for a new symbolic.
  ''' </summary>
  Public Shared Sub DisplayModal(ByVal rBrowserWindow As WebBrowserWindow, ByVal rzSymbolic As QuerySymbolic, ByVal rzExistingSymbolicNames As KeyList, ByVal rModalCallback As Form_QuerySymbolicEditor_Closed)
    Dim ofForm As New Form_QuerySymbolicEditor(rBrowserWindow)
    ofForm.Initialise(rzSymbolic, rzExistingSymbolicNames)

    ofForm.mModalCallback = rModalCallback
    ofForm.ShowDialog(AddressOf ofForm.FormClosed)
  End Sub

  ''' <summary>
  ''' Runs for both OK and Cancel, and the callback always receives a freshly built symbolic, so
  ''' callers must check the result before using it.
  ''' </summary>
  Private Sub FormClosed(ByVal sender As Object, ByVal result As DialogResult)
    If mModalCallback IsNot Nothing Then
      mModalCallback(result, Me.GetSymbolicFromForm)
    End If
  End Sub

#Region " Data Loading "

  ''' <summary>
  ''' Clears the text fields, rebuilds both dropdowns, and then loads the given symbolic or the
  ''' defaults, in that order, so that Select can find its keys.
  ''' </summary>
  Private Sub Initialise(ByVal rzSymbolic As QuerySymbolic, ByVal rzExistingSymbolicNames As KeyList)

    mzOriginalSymbolic = rzSymbolic
    mzExistingSymbolicKeys = rzExistingSymbolicNames

    txtName.Text = ""
    txtPrompt.Text = ""
    txtWhereCriteria.Text = ""

    '	Configure type dropdown
    cboType.ClearItems()
    Me.cboType.AddItem(QuerySymbolic.SymbolicType.ItemID, QuerySymbolic.SymbolicType.ItemID.GetDescription)
    Me.cboType.AddItem(QuerySymbolic.SymbolicType.UserLinkedList, QuerySymbolic.SymbolicType.UserLinkedList.GetDescription)
    Me.cboType.AddItem(QuerySymbolic.SymbolicType.Text, QuerySymbolic.SymbolicType.Text.GetDescription)
    Me.cboType.AddItem(QuerySymbolic.SymbolicType.Date, QuerySymbolic.SymbolicType.Date.GetDescription)
    Me.cboType.AddItem(QuerySymbolic.SymbolicType.Decimal, QuerySymbolic.SymbolicType.Decimal.GetDescription)
    Me.cboType.AddItem(QuerySymbolic.SymbolicType.Flag, QuerySymbolic.SymbolicType.Flag.GetDescription)
    Me.cboType.AddItem(QuerySymbolic.SymbolicType.CILinkedList, QuerySymbolic.SymbolicType.CILinkedList.GetDescription)
    cboType.Sort()

    '	Configure item type dropdowns
    Me.cboItemType.ClearItems()
    ' Item types are read by index from 1 to Count, and only types whose category is not none are
    ' listed. A versionable type also gets a second entry: a type with ID 12 named "Server" yields
    ' keys "12" and "12:V", labelled "Server" and "Server version".
    Dim liMaxItemTypeId As Integer = Globals.gzSession.Cache.CITypes.Count
    Dim loItemType As ItemType
    For liItemTypeId As Integer = 1 To liMaxItemTypeId
      loItemType = Globals.gzSession.Cache.CITypes(liItemTypeId)
      If loItemType.Category <> ItemType.CategoryType.eCategoryNone Then
        Me.cboItemType.AddItem(loItemType.ObjectID, loItemType.Name)

        'FORMAT OF ITEM TYPE KEY IS "ITEMTYPE" OR "ITEMTYPE:V"
        If loItemType.IsVersionable Then
          Me.cboItemType.AddItem(loItemType.ObjectID & ":V", loItemType.Name & " version")
        End If
      End If
    Next
    Me.cboItemType.Sort()


    If rzSymbolic Is Nothing Then
      txtName.Text = ""
      cboType.Select(CStr(QuerySymbolic.SymbolicType.Text))	'	Default to a text symbolic (by key: an enum would pick the position)
      txtPrompt.Text = ""
    Else
      txtName.Text = rzSymbolic.Name
      Me.cboType.Select(CStr(rzSymbolic.Type))
      txtPrompt.Text = rzSymbolic.UserPrompt
      ' Item type, context-menu flag and where criteria are loaded only for ItemID and
      ' UserLinkedList symbolics; other types leave those fields as they were reset above.
      If (rzSymbolic.Type = QuerySymbolic.SymbolicType.ItemID) OrElse (rzSymbolic.Type = QuerySymbolic.SymbolicType.UserLinkedList) Then
        Me.cboItemType.Select(rzSymbolic.ItemTypeSpec)
        chkContextMenu.Checked = rzSymbolic.IsContextMenuEnabled
        txtWhereCriteria.WindowsFormatText = rzSymbolic.WhereCondition
      End If
    End If
    ' Makes the visible fields match the type selected during loading.
    Me.SetItemTypeFieldVisibility()
  End Sub

  Private Sub cboType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboType.SelectionChanged
    Try
      Me.SetItemTypeFieldVisibility()
    Catch oEx As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(oEx))
    End Try
  End Sub

  Private Sub SetItemTypeFieldVisibility()
    ' Dropdown keys hold the enum values, so CInt turns the selected key back into a SymbolicType
    ' for comparison.
    Dim lbItemTypeEnabled As Boolean = (CInt(cboType.SelectedItem.Key) = QuerySymbolic.SymbolicType.ItemID) OrElse (CInt(cboType.SelectedItem.Key) = QuerySymbolic.SymbolicType.UserLinkedList)
    cboItemType.Visible = lbItemTypeEnabled
    Me.chkContextMenu.Visible = lbItemTypeEnabled
    Me.txtWhereCriteria.Visible = lbItemTypeEnabled
  End Sub

  ''' <summary>
  ''' Returns an empty string when no item type is chosen; otherwise the key, including any ":V"
  ''' suffix.
  ''' </summary>
  Private Function GetSelectedItemTypeId() As String
    If cboItemType.SelectedItem Is Nothing Then Return ""
    Return cboItemType.SelectedItem.Key
  End Function

  Private Function GetSymbolicFromForm() As QuerySymbolic
    ' Name, prompt and criteria are trimmed, and the criteria are read through WindowsFormatText,
    ' the same property Initialise writes.
    Return New QuerySymbolic(txtName.Text.Trim, CInt(cboType.SelectedItem.Key), txtPrompt.Text.Trim, Me.GetSelectedItemTypeId, txtWhereCriteria.WindowsFormatText.Trim, Me.chkContextMenu.Checked)
  End Function

#End Region

  ''' <summary>
  ''' Used by txtName_TextChanged: only ASCII letters, digits and the characters - _ + @ survive
  ''' typing.
  ''' </summary>
  Private Const ALLOWED_SYMBOLIC_NAME_CHARS As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_+@"

  ''' <summary>
  ''' Checks run in order, and the first failure shows a message, focuses the offending field and
  ''' returns False.
  ''' </summary>
  Private Function IsSymbolicValid() As Boolean
    Dim lzSymbolicName As String = txtName.Text.Trim.ToUpper

    If lzSymbolicName = "" Then
      BrowserWindow.MsgBox("Edit Symbolic", "Specify a name for this symbolic")
      txtName.Focus()
      Return False
    End If

    ' The name is already upper-cased, so "myName" is rejected as well.
    If (lzSymbolicName = "MYNAME") OrElse (lzSymbolicName = "MYUSERID") Then
      BrowserWindow.MsgBox("Edit Symbolic", String.Format("{0} is a reserved symbolic name and cannot be used", lzSymbolicName))
      txtName.Focus()
      Return False
    End If

    '	Exclude our original symbolic name from the list or a rename on an existing symbolic will fail
    If (mzOriginalSymbolic Is Nothing) OrElse ((mzOriginalSymbolic IsNot Nothing) AndAlso (lzSymbolicName <> mzOriginalSymbolic.Name.ToUpper)) Then
      ' When an existing symbolic "Owner" is saved as "OWNER", the names match after upper-casing
      ' and the duplicate check is skipped.
      If mzExistingSymbolicKeys.Contains(lzSymbolicName) Then
        BrowserWindow.MsgBox("Edit Symbolic", "A symbolic with this name already exists. Select another name")
        txtName.Focus()
        Return False
      End If
    End If

    If (CInt(cboType.SelectedItem.Key) = QuerySymbolic.SymbolicType.ItemID) OrElse (CInt(cboType.SelectedItem.Key) = QuerySymbolic.SymbolicType.UserLinkedList) Then
      If cboItemType.SelectedItem Is Nothing Then
        BrowserWindow.MsgBox("Edit Symbolic", "Select an Item Type")
        cboItemType.Focus()
        Return False
      Else
        If txtWhereCriteria.Text.Trim <> "" Then
          ' Builds a test query from the item-type key and the criteria. Key "12:V" with criteria
          ' X gives "FIND [12] VERSION WHERE X", while key "12" gives "FIND [12] WHERE X". Only
          ' CQLParserException is turned into a message; other exceptions reach cmdOK_Click's
          ' handler.
          Dim lzCqlSelect As String = "FIND "
          Dim lzItemTypeKey As String = cboItemType.SelectedItem.Key
          If lzItemTypeKey.EndsWith(":V") Then
            lzCqlSelect = lzCqlSelect & "[" & lzItemTypeKey.Substring(0, lzItemTypeKey.Length - 2) & "] VERSION WHERE " & txtWhereCriteria.WindowsFormatText.Trim
          Else
            lzCqlSelect = lzCqlSelect & "[" & lzItemTypeKey & "] WHERE " & txtWhereCriteria.WindowsFormatText.Trim
          End If

          Try
            'VALIDITY CHECK ON THE CQL
            CQLParser.Parse(lzCqlSelect, Globals.gzSession.Cache)
          Catch oEx As CQLParserException
            BrowserWindow.MsgBox("Edit Symbolic", String.Format("Error parsing generated CQL: {0}{1}{2} Generated CQL: {3}", oEx.Message, vbCrLf, vbCrLf, lzCqlSelect))
            txtWhereCriteria.Focus()
            Return False
          End Try

        End If
      End If
    End If

    Return True
  End Function

  Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
    Try
      Dim lzCurrentText As String = txtName.Text
      Dim lzChar As String = ""
      Dim liCursor As Integer = txtName.SelectionStart
      Dim lbHasInvalidChars As Boolean = False
      Dim liRemovedBeforeCursor As Integer = 0

      ' Scans the text as it was before filtering. Replace drops every occurrence of a bad
      ' character at once. For example, "a$b" with the cursor at 3 becomes "ab", one removal falls
      ' before the cursor, and the cursor moves to 2.
      For liCharPos As Integer = 0 To txtName.Text.Length - 1
        lzChar = txtName.Text.Substring(liCharPos, 1)
        If ALLOWED_SYMBOLIC_NAME_CHARS.Contains(lzChar) = False Then
          lzCurrentText = lzCurrentText.Replace(lzChar, String.Empty)
          lbHasInvalidChars = True
          If liCharPos < liCursor Then liRemovedBeforeCursor += 1
        End If
      Next
      ' The text is written back even when nothing was removed, and the selection is then set
      ' explicitly to the computed cursor position.
      txtName.Text = lzCurrentText
      If lbHasInvalidChars Then
        ' The cursor steps back by the number of characters removed before it.
        txtName.SetSelection(liCursor - liRemovedBeforeCursor, 0)
      Else
        txtName.SetSelection(liCursor, 0)
      End If
    Catch oEx As System.Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(oEx))
    End Try

  End Sub

  ''' <summary>
  ''' Validation failures exit without closing; any exception is shown in the error dialog instead
  ''' of closing the form.
  ''' </summary>
  Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Clicked

    Try
      If Me.IsSymbolicValid = False Then Exit Sub

      Me.DialogResult = DialogResult.OK
      Me.Close()

    Catch oEx As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(oEx))
    End Try

  End Sub

  Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Clicked

    Try

      ' Cancel closes without validation; FormClosed still builds a symbolic from the fields.
      Me.DialogResult = DialogResult.Cancel
      Me.Close()

    Catch oEx As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(oEx))
    End Try

  End Sub

End Class

''' <summary>
''' A string-to-string dictionary with only a default constructor; it adds no behaviour of its own.
''' </summary>
Public Class QuerySymbolicBag
  Inherits Dictionary(Of String, String)

  Public Sub New()
    MyBase.New()
  End Sub

End Class
