' Builds a scrolling panel of checkboxes, one per reportable column of an item type, its version
' or a link, and turns the ticked ones into a comma-separated column list for a reporting query.
' One Initialize overload must run after construction to set the id, title, view prefix and
' controls. Each field box reports changes to BuildSelectedFieldList, which rebuilds
' SelectedFieldList and raises FieldSelectionChanged. The All box first sets every box.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class FieldCheckBoxSet
  Inherits WebPanel

#Region " Windows Form Designer generated code "

  Private Sub InitializeComponent()
    'Me
    Me.Scrollable = True
    Me.Padding = New Wasp.Padding(4)
  End Sub

#End Region

  ''' <summary>
  ''' Owner id given to every checkbox: the item type's ObjectID with V appended for the version
  ''' set, or the valid link key text.
  ''' </summary>
  Private mObjectId As String
  ''' <summary>
  ''' View name put before each selected column in SelectedFieldList; it is set only by Initialize.
  ''' </summary>
  Private mReportingDbPrefix As String
  'CheckBoxes
  Friend WithEvents AllCheckBox As Wasp.WebCheckBoxItem

  Public Event FieldSelectionChanged(sender As Object, e As EventArgs)
  ''' <summary>
  ''' Stays empty until a checkbox changes, then is rebuilt in full each time through its backing
  ''' field.
  ''' </summary>
  Public ReadOnly Property SelectedFieldList As String = ""

  Public Sub New(rBrowserWindow As WebBrowserWindow)
    MyBase.New(rBrowserWindow, LayoutType.float)
    InitializeComponent()
  End Sub

#Region "Initialization"
  ''' <summary>
  ''' With rForVersion, version fields come first and stem fields follow only when the version lacks
  ''' the same ID, with texts prefixed [Version] or [Stem].
  ''' </summary>
  Public Sub Initialize(rItemType As ItemType, rForVersion As Boolean)

    'Set the title
    Me.Title = rItemType.Name & If(rForVersion, " Version", "")
    mObjectId = rItemType.ObjectID
    If rForVersion Then mObjectId &= "V"

    'Add the ALL checkbox
    AllCheckBox = New WebCheckBoxItem(Me.BrowserWindow, mObjectId, "ALL", "All")
    AllCheckBox.Height = Height.Absolute(20)
    Me.Controls.Add(AllCheckBox)

    'Add FieldCheckBoxes
    If rForVersion Then
      mReportingDbPrefix = rItemType.ReportingDbViewNameVersionable
      'First, add each Version field
      For Each zFieldDef As FieldDef In rItemType.CIVFields
        AddFieldCheckBox(zFieldDef, rItemType.CIVDisplayItems, "[Version] ")
      Next
      'Then, add each non-overridden Stem field
      For Each zFieldDef As FieldDef In rItemType.CIFields
        Select Case zFieldDef.ID
          Case "FLD:A$CIOBJID" 'Exclude the Instance Stem ObjectID field
          Case "FLD:A$CICREATED" 'Exclude the Instance Stem Created field
          Case "FLD:A$CIUPDATED" 'Exclude the Instance Stem Updated field
          Case Else
            'If Not overridden in the version
            If Not rItemType.CIVFields.Exists(zFieldDef.ID) Then
              AddFieldCheckBox(zFieldDef, rItemType.CIDisplayItems, "[Stem] ")
            End If
        End Select
      Next
    Else
      mReportingDbPrefix = rItemType.ReportingDbViewName
      For Each zFieldDef As FieldDef In rItemType.CIFields
        AddFieldCheckBox(zFieldDef, rItemType.CIDisplayItems, "")
      Next
    End If

  End Sub

  ''' <summary>
  ''' The title comes from the link text for the cached direction. The link's own fields are
  ''' followed by three fixed boxes for its created, updated and id columns.
  ''' </summary>
  Public Sub Initialize(rValidLinkKey As ValidLinkKey)
    'Set the id
    mObjectId = rValidLinkKey.ToString()

    'Add the ALL checkbox
    AllCheckBox = New WebCheckBoxItem(Me.BrowserWindow, mObjectId, "ALL", "All")
    AllCheckBox.Height = Height.Absolute(20)
    Me.Controls.Add(AllCheckBox)

    Dim zValidLinkAndDirection As ValidLinkAndDirection = gzSession.Cache.ValidLinks.GetValidLinkFromKey(rValidLinkKey.ToString)
    Dim zLink As Link = gzSession.Cache.Links(zValidLinkAndDirection.ValidLink.LinkObjectID)
    Me.Title = zLink.GetLinkText(zValidLinkAndDirection.Direction)

    mReportingDbPrefix = zValidLinkAndDirection.ValidLink.ReportingDbViewName

    For Each zFieldDef As FieldDef In zLink.Fields
      AddFieldCheckBox(zFieldDef, zLink.DisplayItems, "")
    Next

    AddFieldCheckBox("FLD:A$LKCREATED", "Created", "Created")
    AddFieldCheckBox("FLD:A$LKUPDATED", "Updated", "Updated")
    AddFieldCheckBox("FLD:A$LKOBJID", "LinkId", "LinkId")
  End Sub

  ''' <summary>
  ''' Expands one field definition into one to three boxes. A label equal to the ID counts as no
  ''' label. Example: a User field with safe name Owner, label Assigned To and prefix [Stem] yields
  ''' boxes ID_Userid and ID_UserName, the first reading [Stem] Owner_Userid (Assigned To).
  ''' </summary>
  Private Sub AddFieldCheckBox(rzFieldDef As FieldDef, rzFDIs As FormDisplayItemCollection, rstrDescPrefix As String)
    'Get the field label (if any), build the description text
    Dim lstrLabel As String = rzFDIs.GetFieldLabelText(rzFieldDef.ID)
    Dim lstrCaslName As String
    If lstrLabel = rzFieldDef.ID Then lstrLabel = "" Else lstrLabel = " (" & lstrLabel & ")"
    'Use a SQL safe version of the field name for grouping/sorting fields
    lstrCaslName = rzFieldDef.Name.ToValidSqlObjectName
    'Add the checkbox(es) for the field type
    Select Case rzFieldDef.Type
      Case FieldDef.FieldType.User
        AddFieldCheckBox(rzFieldDef.ID & "_Userid", lstrCaslName & "_Userid", rstrDescPrefix & lstrCaslName & "_Userid" & lstrLabel)
        AddFieldCheckBox(rzFieldDef.ID & "_UserName", lstrCaslName & "_UserName", rstrDescPrefix & lstrCaslName & "_UserName" & lstrLabel)
      Case FieldDef.FieldType.GroupUser
        AddFieldCheckBox(rzFieldDef.ID & "_Group", lstrCaslName & "_Group", rstrDescPrefix & lstrCaslName & "_Group" & lstrLabel)
        AddFieldCheckBox(rzFieldDef.ID & "_Userid", lstrCaslName & "_Userid", rstrDescPrefix & lstrCaslName & "_Userid" & lstrLabel)
        AddFieldCheckBox(rzFieldDef.ID & "_UserName", lstrCaslName & "_UserName", rstrDescPrefix & lstrCaslName & "_UserName" & lstrLabel)
      Case Else
        AddFieldCheckBox(rzFieldDef.ID, lstrCaslName, rstrDescPrefix & lstrCaslName & lstrLabel)
    End Select
  End Sub

  ''' <summary>
  ''' Wires the new box to Field_CheckChanged; rstrReportingName becomes its column name in
  ''' SelectedFieldList.
  ''' </summary>
  Private Sub AddFieldCheckBox(rstrObjId As String, rstrReportingName As String, rstrText As String)
    Dim lFieldCheckBoxItem As New FieldCheckBoxItem(Me.BrowserWindow, mObjectId, rstrObjId, rstrText)
    lFieldCheckBoxItem.ReportingDbName = rstrReportingName
    lFieldCheckBoxItem.Height = Height.Absolute(20)
    AddHandler lFieldCheckBoxItem.CheckChanged, AddressOf Field_CheckChanged
    Me.Controls.Add(lFieldCheckBoxItem)
  End Sub


#End Region

#Region "Event Handlers"

  ''' <summary>
  ''' Pushes the All state to every child control, the All box included, then rebuilds the list.
  ''' </summary>
  Private Sub AllCheckBox_CheckChanged(sender As Object, e As EventArgs) Handles AllCheckBox.CheckChanged
    Try
      For Each zControl As Wasp.WebControl In Me.Controls
        CType(zControl, WebCheckBoxItem).Checked = AllCheckBox.Checked
      Next
      BuildSelectedFieldList()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub Field_CheckChanged(sender As Object, e As EventArgs)
    Try
      BuildSelectedFieldList()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

#End Region

  Private Sub BuildSelectedFieldList()
    Dim lSelected As New Strings
    ' Only FieldCheckBoxItem entries count, so the All box never enters the list. Each entry is
    ' prefix.[column]: prefix vwItems and column Owner_Userid give vwItems.[Owner_Userid].
    For Each lControl As Wasp.WebCheckBoxItem In Me.Controls
      If TypeOf lControl Is FieldCheckBoxItem Then
        Dim lFieldCheckBoxItem As FieldCheckBoxItem = CType(lControl, FieldCheckBoxItem)
        If lFieldCheckBoxItem.Checked Then lSelected.Add($"{mReportingDbPrefix}.[{lFieldCheckBoxItem.ReportingDbName}]")
      End If
    Next
    _SelectedFieldList = lSelected.ToString(", ")
    RaiseEvent FieldSelectionChanged(Me, New EventArgs)
  End Sub

End Class
