' Provides a search panel that builds a condition over the fields of one item type, runs it and
' shows the matches in an embedded results list. Initialise must run before any search, because it
' stores the mode, bucket, type and fixed criteria that Find reads, and it primes the condition
' builder with the last saved field and operator. Find runs from either the Find button or Enter
' in the builder. It joins the user's condition with the stored CI criteria and a bucket filter,
' hands the result to the list and saves the field and operator under a key built from bucket and
' type. The builder's complete and incomplete events turn the Find button on and off. Selection
' and double-click events from the list are raised again with this control as sender.
#Region "Imports"
Option Explicit On
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
#End Region

Public Class UserControl_QueryWithinType
  Inherits WebContainer
  Implements IUpdateHandler

  Event AdvancedQueryClicked(ByVal rstrTypeObjID As String, ByVal rstrBucketObjID As String, ByVal rzExistingQuery As QueryCondition)
  Event CIObjectsSelected(ByVal sender As Object, ByVal rzCIObjects As LiveObjects)
  Event NoCIObjectsSelected(ByVal sender As Object)
  Event CIDoubleClicked(ByVal sender As Object)

  Private meDisplayMode As UserControl_CIsAndVersions.DisplayMode
  Private mstrBucketObjID As String
  Private mstrTypeObjID As String
  Private mzTypeFields As ConditionItemCollection
  Private meActionMode As UserControl_CIsAndVersions.ActionMode
  Private mblnHideFinalState As Boolean
  Private mzCICriteria As QueryBlock
  Private mzVersionCriteria As QueryBlock

  Friend WithEvents ResultsHeader As WebToolbar
  Friend WithEvents ResultsHeaderLabel As WebHtmlArea
  Friend WithEvents CIsAndVersionsList As UserControl_CIsAndVersions
  Friend WithEvents UltraLabel1 As WebLabel
  Friend WithEvents ConditionBuilder As QueryControl_ConditionBuilder
  Friend WithEvents pnlButtons As WebPanel
  Friend WithEvents cmdFind As WebButton
  Friend WithEvents cmdNew As WebButton
  Friend WithEvents QueryControls As WebContainer


  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
    MyBase.New(rBrowserWindow, LayoutType.vbox)
    InitializeComponent()
  End Sub

  Private Sub InitializeComponent()
    Me.Align = LayoutAlign.center

    ' 
    ' QueryControls
    ' 

    Me.QueryControls = New WebContainer(Me.BrowserWindow, LayoutType.hbox)
    Me.Controls.Add(Me.QueryControls)

    ' 
    ' ConditionBuilder
    ' 
    Me.ConditionBuilder = New QueryControl_ConditionBuilder(Me.BrowserWindow)
    Me.QueryControls.Controls.Add(Me.ConditionBuilder)

    ' 
    ' cmdFind
    ' 
    Me.cmdFind = New WebButton(Me.BrowserWindow, Nothing)
    Me.cmdFind.Text = "Find"
    Me.cmdFind.Height = ZalvaRen.Wasp.Height.Absolute(24)
    Me.cmdFind.Margins = New Margin(0, 5, 5, 5)
    Me.cmdFind.MaskMessage = "Searching for items..."
    Me.QueryControls.Controls.Add(Me.cmdFind)

    ' 
    ' cmdNew
    ' 
    Me.cmdNew = New WebButton(Me.BrowserWindow, Nothing)
    Me.cmdNew.IconCls = "weltavel-icon-actionAdd"
    Me.cmdNew.ToolTipText = "Create new"
    Me.cmdNew.Height = ZalvaRen.Wasp.Height.Absolute(24)
    Me.cmdNew.Margins = New Margin(0, 5, 5, 5)
    Me.QueryControls.Controls.Add(Me.cmdNew)

    ' 
    ' ResultsHeader
    ' 
    Me.ResultsHeader = New WebToolbar(Me.BrowserWindow, LayoutType.hbox)

    ' 
    ' ResultsHeaderLabel
    ' 
    Me.ResultsHeaderLabel = New WebHtmlArea(Me.BrowserWindow, False)
    Me.ResultsHeaderLabel.UserClass = "weltavel-header-label"
    Me.ResultsHeaderLabel.Html = "Search Results"
    Me.ResultsHeader.Controls.Add(Me.ResultsHeaderLabel)
    Me.Controls.Add(Me.ResultsHeader)

    ' 
    ' CIsAndVersionsList
    ' 
    Me.CIsAndVersionsList = New UserControl_CIsAndVersions(Me.BrowserWindow)
    Me.CIsAndVersionsList.Flex = 1
    Me.CIsAndVersionsList.Visible = False
    Me.Controls.Add(Me.CIsAndVersionsList)

  End Sub

  Public Sub Initialise(ByVal reDisplayMode As UserControl_CIsAndVersions.DisplayMode, ByVal rstrBucketObjID As String, ByVal rstrTypeObjID As String, ByVal reActionMode As UserControl_CIsAndVersions.ActionMode, ByVal rblnAdvancedOptionVisible As Boolean, ByRef rzCICriteria As QueryBlock, ByRef rzVersionCriteria As QueryBlock, ByVal rblnHideFinalState As Boolean)
    Me.meDisplayMode = reDisplayMode
    mstrBucketObjID = rstrBucketObjID
    mstrTypeObjID = rstrTypeObjID
    Me.meActionMode = reActionMode
    mblnHideFinalState = rblnHideFinalState
    mzCICriteria = rzCICriteria
    mzVersionCriteria = rzVersionCriteria

    'Get a list of only the fields that exist within this type.
    mzTypeFields = New ConditionItemCollection()
    Dim lzCIType As ItemType
    lzCIType = Globals.gzSession.Cache.CITypes(mstrTypeObjID)
    ' Only fields that have a display item in the type are added, with that item's label text, so
    ' fields without one can't be chosen in the builder.
    For Each lzField As FieldDef In lzCIType.CIFields
      Dim lstrLabelText As String = ""
      If lzCIType.CIDisplayItems.Exists(lzField.ID) Then
        lstrLabelText = lzCIType.CIDisplayItems(lzField.ID).LabelText
        mzTypeFields.Add(New ConditionItem(lzField.ID, lzField.Type, lstrLabelText))
      End If
    Next
    ' The settings key joins the prefix, bucket and type, so bucket "B1" and type "T2" give
    ' "UserControl_QueryWithinType_B1_T2". Find writes to the same key. When nothing has been
    ' saved, "" is passed.
    ConditionBuilder.Initialise(mstrTypeObjID, mzTypeFields, WeltavelCommonFunctions.Settings_GetString(String.Format("{0}{1}_{2}", "UserControl_QueryWithinType_", mstrBucketObjID, mstrTypeObjID), ""), cmdFind)

    ' Results stay hidden after re-initialising until a search succeeds.
    CIsAndVersionsList.Visible = False

  End Sub

  Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFind.Clicked
    Try
      Find()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Enter in the builder runs the same search as the Find button.
  ''' </summary>
  Private Sub ConditionBuilder_EnterPressed() Handles ConditionBuilder.EnterPressed
    Try
      Find()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub Find()
    Try
      Dim lzAttributeCriteria As QueryBlock
      lzAttributeCriteria = Nothing
      ' An invalid field value shows a message and leaves the criteria as Nothing, so the search
      ' is skipped. Any other exception reaches the outer Catch.
      Try
        lzAttributeCriteria = ConditionBuilder.GetCondition()
      Catch ex As QueryFieldException
        Me.BrowserWindow.MsgBox("Invalid value", ex.Message)
      End Try

      If lzAttributeCriteria IsNot Nothing Then
        Dim lzCIAndVersionCriteria As QueryBlock

        ' With no fixed CI criteria the user's condition is used alone. Otherwise both must hold.
        If mzCICriteria Is Nothing Then
          lzCIAndVersionCriteria = lzAttributeCriteria
        Else
          lzCIAndVersionCriteria = New QueryAND(lzAttributeCriteria, mzCICriteria)
        End If

        ' A bucket filter is added only for a non-empty bucket id. For condition A, CI criteria C
        ' and bucket B1 the result is AND(AND(A, C), O$CIBUCKET = B1).
        If mstrBucketObjID <> "" Then lzCIAndVersionCriteria = New QueryAND(lzCIAndVersionCriteria, New QueryCondition("FLD:O$CIBUCKET", QueryCondition.QueryOperator.eqEqualTo, mstrBucketObjID))

        ' Version criteria are passed on as given at Initialise, apart from the combined CI
        ' criteria.
        CIsAndVersionsList.Initialise(Me.meDisplayMode, Me.meActionMode, mstrTypeObjID, mstrBucketObjID, "", lzCIAndVersionCriteria, mzVersionCriteria, mblnHideFinalState)
        CIsAndVersionsList.Visible = True
        ' The field and operator are saved only after a successful search, so the next Initialise
        ' for this bucket and type starts from them.
        WeltavelCommonFunctions.Settings_SetString(String.Format("{0}{1}_{2}", "UserControl_QueryWithinType_", mstrBucketObjID, mstrTypeObjID), ConditionBuilder.GetFieldAndOperator())
      End If
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub ConditionBuilder_ConditionComplete() Handles ConditionBuilder.ConditionComplete
    Try
      cmdFind.Enabled = True
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub ConditionBuilder_ConditionIncomplete() Handles ConditionBuilder.ConditionIncomplete
    Try
      cmdFind.Enabled = False
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Public Sub UpdateHandler(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzAffectedObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler
    ' Only ids starting with "CI" are forwarded to the results list. Other updates are ignored
    ' here.
    If rstrObjID.StartsWith("CI") Then CIsAndVersionsList.UpdateHandler(reAction, rstrObjID, rzAffectedObject)
  End Sub

  Public Sub SetInitialFocus()
    ConditionBuilder.SetInitialFocus()
  End Sub

  Private Sub CI_DoubleClicked() Handles CIsAndVersionsList.CIDoubleClicked
    Try
      RaiseEvent CIDoubleClicked(Me)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' The list's sender is replaced by this control, so subscribers see the search panel as the
  ''' source.
  ''' </summary>
  Private Sub CI_ObjectsSelected(ByVal sender As Object, ByVal rzCIObjects As LiveObjects) Handles CIsAndVersionsList.CIObjectsSelected
    Try
      RaiseEvent CIObjectsSelected(Me, rzCIObjects)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub NoCI_ObjectsSelected() Handles CIsAndVersionsList.NoCIObjectsSelected
    Try
      RaiseEvent NoCIObjectsSelected(Me)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub NewButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNew.Clicked
    Try
      WeltavelCommonFunctions.CreateCI(Me.BrowserWindow, mstrBucketObjID, mstrTypeObjID)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Reads the current selection straight from the results list.
  ''' </summary>
  Public ReadOnly Property SelectedItems As LiveObjects
    Get
      Return CIsAndVersionsList.SelectedItems
    End Get
  End Property

End Class
