' Shows a set of CI objects in an embedded UserControl_CIsAndVersions list, optionally split into
' tabs, one per pair of object type and item type, plus a Summary tab that shows everything. The
' Initialise overloads funnel IDs, a query or a ready collection into the last overload, which
' stores the shared state (mzCIObjects, display mode, type category), decides whether tabs are
' used and builds them. Selecting a tab refills the list with a filtered copy of mzCIObjects.
' ScreenedUpdateHandler keeps mzCIObjects, the tabs, mzTabLookup and the list in step as objects
' are created, updated or deleted. Key and selection events from the list are raised again to the
' owner.
#Region "Imports"

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

#End Region

Public Class UserControl_CisTabbedByType
  Inherits WebPanel

#Region "Private Classes"
  ''' <summary>
  ''' Identifies one regular tab; each tab stores its key in UserData under "TabKey", and GetTabkey
  ''' reads it back.
  ''' </summary>
  Private Structure TabKey
    Public CIObjType As CIObject.CIObjectType
    Public ItemTypeObjectID As String

    Public Sub New(ByVal reCIObjType As CIObject.CIObjectType, ByVal rstrItemTypeObjID As String)
      CIObjType = reCIObjType
      ItemTypeObjectID = rstrItemTypeObjID
    End Sub

    ''' <summary>
    ''' True only when both the item type ID and the object type agree; used to filter objects onto
    ''' a tab.
    ''' </summary>
    Public Function Matches(ByVal rCiObject As CIObject) As Boolean
      Return rCiObject.CIType = ItemTypeObjectID AndAlso rCiObject.ObjType = CIObjType
    End Function

    ''' <summary>
    ''' Field-by-field comparison; DeleteTabIfNoLongerNeeded uses it to find the tab to remove.
    ''' </summary>
    Public Function Equals(ByVal other As TabKey) As Boolean
      If CIObjType <> other.CIObjType Then Return False
      If ItemTypeObjectID <> other.ItemTypeObjectID Then Return False
      Return True
    End Function

    ''' <summary>
    ''' Concatenates the item type ID with the numeric object type, e.g. ID "T1" and type value 2
    ''' give "T12"; this string is the entry kept in mzTabLookup.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
      Return ItemTypeObjectID & CType(CIObjType, Integer)
    End Function
  End Structure

#End Region

#Region "Private Members"
  Private mstrTypeObjID As String
  Private mzTypeCategory As ItemType.CategoryType
  Private meCIObjType As CIObject.CIObjectType
  Private mzDisplayMode As UserControl_CIsAndVersions.DisplayMode
  ''' <summary>
  ''' The full working set; every tab view is filtered from it and ScreenedUpdateHandler edits it in
  ''' place.
  ''' </summary>
  Private mzCIObjects As LiveObjects
  ''' <summary>
  ''' Key strings of the regular tabs currently present; recreated only when tabs are in use, so it
  ''' is Nothing until then.
  ''' </summary>
  Private mzTabLookup As List(Of String)
  Private mblnIsUsingTabs As Boolean = False
  Private mblnWhenDisplayingStemsSuppressVersionList As Boolean
#End Region

#Region "Public Events"
  Public Event KeyDown_CTRL_V()
  Public Event KeyDown_CTRL_X()
  Public Event KeyDown_DEL()
  Public Event CIObjectsSelected(rzCIObjects As LiveObjects)
  Public Event NoCIObjectsSelected()
#End Region

#Region "Windows Form Designer generated code "
  Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
    MyBase.New(rBrowserWindow, LayoutType.hbox)
    'This call is required by the Windows Form Designer.
    InitializeComponent()
    'Add any initialization after the InitializeComponent() call
    Initialise()
  End Sub

  Friend WithEvents TypesTab As WebTabStrip
  Friend WithEvents CIsAndVersionsList As UserControl_CIsAndVersions
  Friend WithEvents NoItemsLabel As WebToolbar
  ''' <summary>
  ''' Always at index 0 of TypesTab; it stays hidden until at least two regular tabs exist.
  ''' </summary>
  Friend SummaryTabItem As WebTabItem

  Private Sub InitializeComponent()
    Me.Align = LayoutAlign.stretch

    Me.TypesTab = New WebTabStrip(Me.BrowserWindow, LayoutType.vbox)
    Me.TypesTab.UI = "itemlist-tabs"
    Me.SummaryTabItem = New WebTabItem(Me.BrowserWindow)
    Me.SummaryTabItem.Text = "Summary"
    Me.SummaryTabItem.Visible = False
    Me.SummaryTabItem.UI = "itemlist-tabs"
    Me.TypesTab.Controls.Add(Me.SummaryTabItem)
    Me.Controls.Add(Me.TypesTab)

    Me.CIsAndVersionsList = New UserControl_CIsAndVersions(Me.BrowserWindow)
    Me.Controls.Add(Me.CIsAndVersionsList)

    Me.NoItemsLabel = New WebToolbar(Me.BrowserWindow, LayoutType.vbox)
    Me.NoItemsLabel.Title = "No matching items found"
    Me.NoItemsLabel.UI = "toolbar-info"
    Me.NoItemsLabel.Height = Wasp.Height.Absolute(100)
    Me.Controls.Add(Me.NoItemsLabel)
  End Sub
#End Region

#Region "Lifecycle"
  ''' <summary>
  ''' Resets to the empty view: shows the no-items notice and swaps in an empty collection, leaving
  ''' any existing tabs and mzTabLookup as they are.
  ''' </summary>
  Private Sub Initialise()
    Me.ShowNoItems()
    mzCIObjects = New LiveObjects
  End Sub

  ''' <summary>
  ''' Nothing or an empty list resets the control; otherwise the objects are fetched by ID and
  ''' passed on.
  ''' </summary>
  Public Sub Initialise(rzCIandVersionIDs As KeyList)
    If (rzCIandVersionIDs Is Nothing) OrElse (rzCIandVersionIDs.Count = 0) Then
      Me.Initialise()
    Else
      Dim rzError As New ErrorInfo
      Dim rzCIObjects As LiveObjects = Nothing
      Dim s As Integer = gzSession.GetItems(rzCIandVersionIDs, 4, 4, 3, rzCIObjects, Nothing, rzError)
      ' A positive status shows the error; only a status above 4 stops, so lower ones continue
      ' with whatever was returned.
      If s > 0 Then
        Form_ErrorDisplay.DisplayModal(BrowserWindow, rzError)
        If s > 4 Then Exit Sub
      End If
      Initialise(rzCIObjects)
    End If
  End Sub

  Public Sub Initialise(rzCIQuery As CIQuery)
    Dim rzCIObjects As LiveObjects = Nothing
    Dim rzError As New ErrorInfo
    ' Same status handling as the ID overload, with objects supplied by the query.
    Dim s As Integer = gzSession.Query(rzCIQuery,
                                       rzCIObjects,
                                       rzError)
    If s > 0 Then
      Form_ErrorDisplay.DisplayModal(BrowserWindow, rzError)
      If s > 4 Then Exit Sub
    End If
    Initialise(rzCIObjects)
  End Sub


  Public Sub Initialise(rzCIObjects As LiveObjects)
    Me.Initialise(rzCIObjects, False)
  End Sub

  ''' <summary>
  ''' Derives the combined object type and the common root item type of the set before delegating to
  ''' the main overload.
  ''' </summary>
  Public Sub Initialise(rzCIObjects As LiveObjects, rblnWhenDisplayingStemsSuppressVersionList As Boolean)
    If rzCIObjects Is Nothing OrElse rzCIObjects.Count = 0 Then
      Me.Initialise()
    Else
      Dim eCIObjType As CIObject.CIObjectType = rzCIObjects.GetCIObjectTypes
      Dim rzItemTypeIDs As KeyList = rzCIObjects.GetItemTypes
      ' This root type feeds the category lookup that decides on tabs, and the type handed to the
      ' list when tabs are not used.
      Dim strTypeObjID As String = gzSession.Cache.CITypes.GetAncestorID_Common_RootInheritor(rzItemTypeIDs)
      Me.Initialise(strTypeObjID, eCIObjType, rzCIObjects, rblnWhenDisplayingStemsSuppressVersionList)
    End If
  End Sub

  ''' <summary>
  ''' Main initialiser; all other overloads end here, or in the reset when the set is empty.
  ''' </summary>
  Public Sub Initialise(rstrTypeObjID As String, reCIObjType As CIObject.CIObjectType, ByRef rzCIObjects As LiveObjects, rblnWhenDisplayingStemsSuppressVersionList As Boolean)
    Try
      Me.mblnWhenDisplayingStemsSuppressVersionList = rblnWhenDisplayingStemsSuppressVersionList
      mstrTypeObjID = rstrTypeObjID
      meCIObjType = reCIObjType
      mzCIObjects = rzCIObjects
      mzDisplayMode = GetDisplayModeFromObjectType(Me.meCIObjType)
      ' Stems with the version list suppressed become eCIStemOnly and are shown in CIs mode
      ' instead of CIsAndVersions.
      If (Me.meCIObjType = CIObject.CIObjectType.CIStem AndAlso rblnWhenDisplayingStemsSuppressVersionList) Then
        Me.meCIObjType = CIObject.CIObjectType.eCIStemOnly
        Me.mzDisplayMode = UserControl_CIsAndVersions.DisplayMode.CIs
      End If

      mzTypeCategory = gzSession.Cache.CITypes(rstrTypeObjID).Category
      ' Tabs are used when the root type has a category or the objects mix types (Mixed). For
      ' example, all NonVersionable objects of an uncategorised type give no tabs, and the list
      ' receives the whole set directly.
      mblnIsUsingTabs = mzTypeCategory <> ItemType.CategoryType.eCategoryNone OrElse mzDisplayMode = UserControl_CIsAndVersions.DisplayMode.Mixed

      If mblnIsUsingTabs Then
        ' ToList takes a snapshot so tabs can be removed while looping; the Summary tab is kept.
        For Each ct As WebTabItem In Me.TypesTab.Controls.ToList
          If ct IsNot Me.SummaryTabItem Then Me.TypesTab.Controls.Remove(ct)
        Next
        mzTabLookup = New List(Of String)
      End If

      If mblnIsUsingTabs Then
        ' One tab per distinct key; AddNewTabIfNeeded skips keys already in mzTabLookup.
        For Each ci As CIObject In mzCIObjects
          Dim rzTabkey As New TabKey(ci.ObjType, ci.CIType)
          AddNewTabIfNeeded(rzTabkey)
        Next

        ' Two controls means Summary plus one regular tab, so the Summary is hidden and tab 1 is
        ' selected; otherwise the Summary is shown and selected first.
        If Me.TypesTab.Controls.Count = 2 Then
          Me.TypesTab.Controls.Item(0).Visible = False ' If there's only one tab beside the Summary, then don't show the tab stuff
          Me.SelectTab(1)
        Else
          Me.TypesTab.Controls.Item(0).Visible = True
          Me.SelectTab(0)
        End If
      Else
        Me.CIsAndVersionsList.Initialise(Me.mzDisplayMode, UserControl_CIsAndVersions.ActionMode.Display, rstrTypeObjID, mzCIObjects)
      End If
      If Me.mzCIObjects.Count = 0 Then
        Me.ShowNoItems()
      Else
        Me.ShowItems()
      End If
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG072(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Only hides the content; mzCIObjects and the tabs stay as they were.
  ''' </summary>
  Public Sub Clear()
    Me.ShowNoItems()
  End Sub
#End Region

#Region "Public Functions"
  Public Sub SelectTab(rTab As WebTabItem)
    Me.TypesTab.Select(rTab)
    Me.PopulateSelectedTab()
  End Sub

  ''' <summary>
  ''' Index 0 is the Summary tab; regular tabs start at 1.
  ''' </summary>
  Public Sub SelectTab(ix As Integer)
    Me.TypesTab.Select(ix)
    Me.PopulateSelectedTab()
  End Sub

  Public Sub SelectFirstVisibleTab()
    If Me.SummaryTabItem.Visible = True Then
      Me.SelectTab(Me.SummaryTabItem)
    Else
      Me.SelectTab(1)
    End If
  End Sub

  ''' <summary>
  ''' Has no body, so calling it changes nothing.
  ''' </summary>
  Public Sub ClearFilter()
  End Sub

  ''' <summary>
  ''' NonVersionable maps to CIs, CIStem to CIsAndVersions, CIVersion to Versions, and any other
  ''' type, eCIStemOnly included, maps to Mixed.
  ''' </summary>
  Private Function GetDisplayModeFromObjectType(reObjType As CIObject.CIObjectType) As UserControl_CIsAndVersions.DisplayMode
    Select Case reObjType
      Case CIObject.CIObjectType.NonVersionable
        Return UserControl_CIsAndVersions.DisplayMode.CIs
      Case CIObject.CIObjectType.CIStem
        Return UserControl_CIsAndVersions.DisplayMode.CIsAndVersions
      Case CIObject.CIObjectType.CIVersion
        Return UserControl_CIsAndVersions.DisplayMode.Versions
      Case Else
        Return UserControl_CIsAndVersions.DisplayMode.Mixed
    End Select
  End Function

#End Region

#Region "Tab Handling"
  Private Sub TypesTab_SelectedTabChanged(sender As Object, selectedTab As WebTabItem) Handles TypesTab.TabSelected
    Try
      Me.PopulateSelectedTab()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' The Summary tab gets a new collection holding every object; a regular tab gets only the
  ''' objects its key matches, with display mode and type taken from that key.
  ''' </summary>
  Private Sub PopulateSelectedTab()
    If TypesTab.SelectedTab Is Nothing Then
      Exit Sub
    End If
    Try
      If TypesTab.SelectedTab Is Me.SummaryTabItem Then
        Dim rzCIObjects As New LiveObjects
        For Each rzCIObject As CIObject In Me.mzCIObjects
          rzCIObjects.Add(rzCIObject)
        Next
        Me.CIsAndVersionsList.Initialise(Me.mzDisplayMode, UserControl_CIsAndVersions.ActionMode.Display, Me.mstrTypeObjID, rzCIObjects)
      Else
        Dim rzTabKey As TabKey = GetTabkey(TypesTab.SelectedTab)
        Dim rzTabSpecificCIobjs As New LiveObjects
        For Each rzCIObject As CIObject In Me.mzCIObjects
          If rzTabKey.Matches(rzCIObject) Then rzTabSpecificCIobjs.Add(rzCIObject)
        Next
        ' A tab with no matching objects is removed and the list is not refilled, so it keeps its
        ' previous contents.
        If rzTabSpecificCIobjs.Count = 0 Then
          TypesTab.Controls.Remove(TypesTab.SelectedTab)
          Exit Sub
        End If
        Me.CIsAndVersionsList.Initialise(GetDisplayModeFromObjectType(rzTabKey.CIObjType), UserControl_CIsAndVersions.ActionMode.Display, rzTabKey.ItemTypeObjectID, rzTabSpecificCIobjs)
      End If
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

#End Region

#Region "Dynamic Modifications"
  ''' <summary>
  ''' Routes one object change to the collection, the tabs and the list, forwarding to the list only
  ''' when the change belongs in the view it currently shows.
  ''' </summary>
  Public Sub ScreenedUpdateHandler(reAction As ObjectAction, rstrObjID As String, ByRef rzAffectedCI As CIObject)
    Try
      ' Screening for Versions and stems that are not in the list due to filtering - effectively add the stem
      If reAction = ObjectAction.Update AndAlso Not Me.mzCIObjects.Exists(rstrObjID) Then
        If Not (TypeOf rzAffectedCI Is CIVersion AndAlso Me.mzCIObjects.Exists(CType(rzAffectedCI, CIVersion).CIStem)) Then
          ' An update to an item that is not in the list is treated as an ADD
          reAction = ObjectAction.Create
        End If
      End If

      Select Case reAction
        Case ObjectAction.Delete
          ' The list is told first; the collection is changed and tabs are pruned only if the
          ' object was held.
          Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Delete, rstrObjID, rzAffectedCI)
          If Me.mzCIObjects.Exists(rstrObjID) Then
            Dim rzCIO As CIObject = Me.mzCIObjects.GetCIObject(rstrObjID)
            Me.mzCIObjects.Remove(rstrObjID)
            If Me.IsUsingTabs Then DeleteTabIfNoLongerNeeded(rzCIO)
          End If
        Case ObjectAction.Create
          ' A new version of a held stem goes only to the list; it is not added to mzCIObjects.
          If TypeOf rzAffectedCI Is CIVersion AndAlso (Not Me.mzCIObjects.Exists(rstrObjID)) AndAlso Me.mzCIObjects.Exists(CType(rzAffectedCI, CIVersion).CIStem) Then
            ' The stem is already in the list, so only the list itself needs to know about the new version
            Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Create, rstrObjID, rzAffectedCI)
          Else
            Me.mzCIObjects.Add(rzAffectedCI)
            ' The list is told only when the Summary or a tab matching the new object is selected;
            ' a new tab is then added if needed, and the view switches to a tab showing the
            ' object.
            If Me.IsUsingTabs Then
              Dim selTab As WebTabItem = Me.TypesTab.SelectedTab
              If selTab Is Nothing Then
                ' Do nothing
              ElseIf selTab Is Me.SummaryTabItem Then
                Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Create, rstrObjID, rzAffectedCI)
              Else
                If Me.GetTabkey(selTab).Matches(rzAffectedCI) Then Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Create, rstrObjID, rzAffectedCI)
              End If
              Me.AddNewTabIfNeeded(rzAffectedCI)
              Me.EnsureItemVisible(rzAffectedCI)
            Else
              Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Create, rstrObjID, rzAffectedCI)
            End If
          End If
        Case ObjectAction.Update
          If TypeOf rzAffectedCI Is CIVersion AndAlso (Not Me.mzCIObjects.Exists(rstrObjID)) AndAlso Me.mzCIObjects.Exists(CType(rzAffectedCI, CIVersion).CIStem) Then
            ' Was already filtered to display a stem with its versions and still is.  Treat it as an UPDATE
            Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Update, rstrObjID, rzAffectedCI)
          Else
            ' Replaces the held entry by removing and re-adding it.
            Me.mzCIObjects.Remove(rstrObjID)
            Me.mzCIObjects.Add(rzAffectedCI)
            ' This checks the category rather than IsUsingTabs, so a Mixed set of an uncategorised
            ' type always forwards the update.
            If mzTypeCategory = ItemType.CategoryType.eCategoryNone Then
              Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Update, rstrObjID, rzAffectedCI)
            Else
              Dim selTab As WebTabItem = Me.TypesTab.SelectedTab
              If selTab Is Me.SummaryTabItem Then
                Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Update, rstrObjID, rzAffectedCI)
              Else
                If Me.GetTabkey(selTab).Matches(rzAffectedCI) Then Me.CIsAndVersionsList.ScreenedUpdateHandler(ObjectAction.Update, rstrObjID, rzAffectedCI)
              End If
            End If
          End If
      End Select
    Finally
      ' Runs even if a step above throws, so visibility always matches whether the collection is
      ' empty.
      If Me.mzCIObjects.Count = 0 Then
        Me.ShowNoItems()
      Else
        Me.ShowItems()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Switches to the first regular tab matching the object, unless the Summary or an already
  ''' matching tab is selected.
  ''' </summary>
  Private Sub EnsureItemVisible(rCi As CIObject)
    If Not Me.IsUsingTabs Then Exit Sub
    If Me.TypesTab.SelectedTab Is Me.SummaryTabItem Then Exit Sub
    If Me.TypesTab.SelectedTab IsNot Nothing Then
      If GetTabkey(Me.TypesTab.SelectedTab).Matches(rCi) Then Exit Sub
    End If
    For Each ct As WebTabItem In Me.TypesTab.Controls
      If ct Is Me.SummaryTabItem Then Continue For
      If GetTabkey(ct).Matches(rCi) Then
        Me.SelectTab(ct)
        Exit Sub
      End If
    Next
  End Sub

  Private Sub AddNewTabIfNeeded(rForCiObject As CIObject)
    Me.AddNewTabIfNeeded(New TabKey(rForCiObject.ObjType, rForCiObject.CIType))
  End Sub

  ''' <summary>
  ''' Needs mzTabLookup, which exists only when tabs are used. The tab label is the item type name,
  ''' with " Version" appended for versions.
  ''' </summary>
  Private Sub AddNewTabIfNeeded(rzTabKey As TabKey)
    Me.ShowItems()
    ' Now consider if need to add a tab
    If Not Me.mzTabLookup.Contains(rzTabKey.ToString) Then
      Dim ct As New WebTabItem(Me.BrowserWindow)
      ct.UI = "itemlist-tabs"
      ct.Text = gzSession.Cache.CITypes(rzTabKey.ItemTypeObjectID).Name
      If rzTabKey.CIObjType = CIObject.CIObjectType.CIVersion Then
        ct.Text &= " Version"
      End If
      ct.UserData("TabKey") = rzTabKey
      Me.TypesTab.Controls.Add(ct)
      Me.mzTabLookup.Add(rzTabKey.ToString)
    End If
    ' Three controls means Summary plus two regular tabs, the point at which the Summary becomes
    ' useful.
    If Me.TypesTab.Controls.Count = 3 Then  ' ie. Making us 2 regular tabs + summary
      Me.SummaryTabItem.Visible = True
    End If

    If Me.TypesTab.SelectedTab Is Nothing Then Me.SelectFirstVisibleTab()
  End Sub

  Private Sub DeleteTabIfNoLongerNeeded(rForCiObject As CIObject)
    Me.DeleteTabIfNoLongerNeeded(New TabKey(rForCiObject.ObjType, rForCiObject.CIType))
  End Sub

  ''' <summary>
  ''' Removes the object's tab only if no remaining object matches its key.
  ''' </summary>
  Private Sub DeleteTabIfNoLongerNeeded(rzTabKey As TabKey)
    Dim blnItemsForThisTabExist As Boolean = False
    For Each rzCIObject As CIObject In mzCIObjects
      If rzTabKey.Matches(rzCIObject) Then
        blnItemsForThisTabExist = True
        Exit For
      End If
    Next
    If Not blnItemsForThisTabExist Then
      ' Walks down to index 1, skipping the Summary, and stops at the first tab whose key is
      ' equal.
      For ixCtl As Integer = TypesTab.Controls.Count - 1 To 1 Step -1
        Dim ct As WebTabItem = Me.TypesTab.Controls(ixCtl)
        If ct Is Me.SummaryTabItem Then Continue For
        Dim ctTabKey As TabKey = GetTabkey(ct)
        If ctTabKey.Equals(rzTabKey) Then
          Me.TypesTab.Controls.Remove(ct)
          Me.mzTabLookup.Remove(ctTabKey.ToString)
          If Me.TypesTab.Controls.Count = 2 Then  ' ie. left with one regular tab + summary
            Me.SummaryTabItem.Visible = False
          End If
          Exit For
        End If
      Next
    End If
    ' One control left means only the Summary remains, so the no-items notice is shown.
    If Me.TypesTab.Controls.Count = 1 Then
      Me.ShowNoItems()
    Else
      If Me.TypesTab.SelectedTab Is Nothing Then Me.SelectFirstVisibleTab()
    End If
  End Sub


#End Region

#Region "Control Visibility"
  Public ReadOnly Property IsUsingTabs As Boolean
    Get
      Return Me.mblnIsUsingTabs
    End Get
  End Property

  ''' <summary>
  ''' The tab strip appears only when tabs are in use; the list is always shown.
  ''' </summary>
  Private Sub ShowItems()
    Me.TypesTab.Visible = Me.IsUsingTabs

    Me.CIsAndVersionsList.Visible = True

    ' The "weltavel-valid-panel" body class is present only while the no-items notice is shown.
    Me.RemoveBodyClass("weltavel-valid-panel")
    Me.NoItemsLabel.Visible = False
  End Sub

  ''' <summary>
  ''' Hides the tab strip and the list, and adds the body class noted in ShowItems.
  ''' </summary>
  Private Sub ShowNoItems()
    Me.TypesTab.Visible = False

    Me.CIsAndVersionsList.Visible = False

    Me.AddBodyClass("weltavel-valid-panel")
    Me.NoItemsLabel.Visible = True
  End Sub

#End Region

#Region "Util"
  ''' <summary>
  ''' Only regular tabs carry a TabKey, which is why callers skip the Summary before calling this.
  ''' </summary>
  Private Function GetTabkey(rTab As WebTabItem) As TabKey
    Return CType(rTab.UserData.Get("TabKey"), TabKey)
  End Function
#End Region

#Region "Event Handlers"
  ''' <summary>
  ''' Returns the working collection itself rather than a copy.
  ''' </summary>
  Public ReadOnly Property LiveObjects As LiveObjects
    Get
      Return mzCIObjects
    End Get
  End Property

  ''' <summary>
  ''' Re-raised from the list; an exception from a subscriber is shown as a modal error.
  ''' </summary>
  Private Sub CIsAndVersionsList_KeyDown_CTRL_V() Handles CIsAndVersionsList.KeyDown_CTRL_V
    Try
      RaiseEvent KeyDown_CTRL_V()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub CIsAndVersionsList_KeyDown_CTRL_X() Handles CIsAndVersionsList.KeyDown_CTRL_X
    Try
      RaiseEvent KeyDown_CTRL_X()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub CIsAndVersionsList_KeyDown_DEL() Handles CIsAndVersionsList.KeyDown_DEL
    Try
      RaiseEvent KeyDown_DEL()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Taken from the list, so it reflects only the tab currently shown.
  ''' </summary>
  Public ReadOnly Property SelectedItems As LiveObjects
    Get
      Return CIsAndVersionsList.SelectedItems
    End Get
  End Property

  Private Sub CIsAndVersionsList_CIObjectsSelected(sender As Object, rzCIObjects As LiveObjects) Handles CIsAndVersionsList.CIObjectsSelected
    Try
      RaiseEvent CIObjectsSelected(rzCIObjects)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub CIsAndVersionsList_NoCIObjectsSelected() Handles CIsAndVersionsList.NoCIObjectsSelected
    Try
      RaiseEvent NoCIObjectsSelected()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

#End Region

#Region "Properties"
  ''' <summary>
  ''' Reads and writes the notice's Html, which is separate from the Title set in
  ''' InitializeComponent.
  ''' </summary>
  Public Property NoItemsText As String
    Get
      Return Me.NoItemsLabel.Html
    End Get
    Set(value As String)
      Me.NoItemsLabel.Html = value
    End Set
  End Property

  Public Overrides Property Flex As Integer
    Get
      Return MyBase.Flex
    End Get
    Set(ByVal value As Integer)
      ' Unchanged values are ignored, so the list's flex is not reset.
      If MyBase.Flex = value Then Exit Property

      MyBase.Flex = value
      ' The list's flex is capped at 1, e.g. 3 gives 1 and 0 gives 0.
      Me.CIsAndVersionsList.Flex = Math.Min(value, 1)
    End Set
  End Property

#End Region

End Class
