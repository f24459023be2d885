' Builds one query condition in a web form from a field combo, an operator combo and a value
' editor that is swapped in beside them. Initialise fills the field list and can restore either a
' saved QueryCondition or a saved "field|operator" string. Picking a field rebuilds the operator
' list for that field's type. Picking an operator creates, keeps or removes the value editor. The
' operator handler and the editor's value changes keep a completion flag and raise
' ConditionComplete or ConditionIncomplete. GetCondition turns the selections into a
' QueryCondition only while that flag is set, and GetFieldAndOperator gives the string form that
' the string overload of Initialise reads back.
Imports ZalvaRen.Weltavel.Common

Public Class QueryControl_ConditionBuilder
  Inherits ZalvaRen.Wasp.WebContainer

#Region "Fields"
  ''' <summary>
  ''' Passed on to each value editor's Initialise together with the field ID, field type and find
  ''' button.
  ''' </summary>
  Private mstrTypeObjID As String

  ''' <summary>
  ''' Set from the Tag of the chosen subject item, which holds the ConditionItem added when the
  ''' field list was filled.
  ''' </summary>
  Private mzSelectedSubject As ConditionItem
  ''' <summary>
  ''' Drives both the operator list and the choice of value editor. It is only updated for IDs
  ''' starting with "FLD:", which are the only items the field list holds.
  ''' </summary>
  Private meSelectedFieldType As FieldDef.FieldType

  ''' <summary>
  ''' The value editor now shown after the two combos, or Nothing when the chosen operator needs no
  ''' value, such as blank or not blank.
  ''' </summary>
  Private mzQueryControl As QueryControl_Base

  Private mzSelectableItems As ConditionItemCollection

  ''' <summary>
  ''' Starts False from the constructor, and only the QueryCondition overload of Initialise changes
  ''' it. GetCondition copies it onto every condition it returns.
  ''' </summary>
  Private mblnNOT As Boolean

  Private mFindButton As ZalvaRen.Wasp.WebButton

  ''' <summary>
  ''' Gates GetCondition. It is written only by SetConditionComplete and SetConditionInComplete, so
  ''' the flag and the last raised event always agree.
  ''' </summary>
  Private mblnConditionComplete As Boolean = False

  Private mcintStandardHeight As Integer = 29
  Private mcintTopAndBottomBorders As Integer = 4

  ''' <summary>
  ''' Each item's Key is the ConditionItem ID and its Tag is the ConditionItem itself.
  ''' </summary>
  Friend WithEvents cboSubject As ZalvaRen.Wasp.WebComboBox
  ''' <summary>
  ''' The fixed items added in InitializeComponent are replaced as soon as BuildOperatorList runs
  ''' for a chosen field.
  ''' </summary>
  Friend WithEvents cboOperator As ZalvaRen.Wasp.WebComboBox
#End Region

#Region " Events "
  Public Event ConditionComplete()
  Public Event ConditionIncomplete()
  Public Event HeightChange(ByVal rintNewHeight As Integer)
  Public Event EnterPressed()
#End Region

#Region "Constructors"
  ''' <summary>
  ''' The hbox layout places the field combo, the operator combo and any value editor side by side
  ''' in the order they are added.
  ''' </summary>
  Public Sub New(ByVal rBrowserWindow As ZalvaRen.Wasp.WebBrowserWindow)
    MyBase.New(rBrowserWindow, Wasp.LayoutType.hbox)
    'This call is required by the Web Form Designer
    InitializeComponent()

    ' Only resets the NOT flag; the field list stays empty until one of the public Initialise
    ' overloads is called.
    Initialise()

  End Sub
#End Region

  Private Sub InitializeComponent()
    Me.cboSubject = New ZalvaRen.Wasp.WebComboBox(MyBase.BrowserWindow, True)
    Me.cboSubject.Cue = "<Select>"
    Me.cboSubject.Height = Wasp.Height.Absolute(25)
    Me.cboSubject.Width = Wasp.Width.Absolute(200)
    Me.cboSubject.Margins = New Wasp.Margin(5, 5, 0, 5)
    Me.cboSubject.Editable = False
    Me.Controls.Add(Me.cboSubject)

    Me.cboOperator = New ZalvaRen.Wasp.WebComboBox(MyBase.BrowserWindow, True)
    Me.cboOperator.AddItem(New Wasp.ComboBoxListItem(QueryCondition.QueryOperator.eqEqualTo, "=", Nothing))
    Me.cboOperator.AddItem(New Wasp.ComboBoxListItem(QueryCondition.QueryOperator.eqNotEqualTo, "<>", Nothing))
    Me.cboOperator.AddItem(New Wasp.ComboBoxListItem(QueryCondition.QueryOperator.eqGreaterThan, ">", Nothing))
    Me.cboOperator.AddItem(New Wasp.ComboBoxListItem(QueryCondition.QueryOperator.eqLessThan, "<", Nothing))
    Me.cboOperator.AddItem(New Wasp.ComboBoxListItem(QueryCondition.QueryOperator.eqGreaterThanOrEqualTo, ">=", Nothing))
    Me.cboOperator.AddItem(New Wasp.ComboBoxListItem(QueryCondition.QueryOperator.eqLessThanOrEqualTo, "<=", Nothing))
    Me.cboOperator.AddItem(New Wasp.ComboBoxListItem(QueryCondition.QueryOperator.eqMatches, "Contains", Nothing))
    Me.cboOperator.Height = Wasp.Height.Absolute(25)
    Me.cboOperator.Width = Wasp.Width.Absolute(125)
    Me.cboOperator.Editable = False
    Me.cboOperator.Margins = New Wasp.Margin(5, 5, 0, 5)
    Me.Controls.Add(Me.cboOperator)

  End Sub

#Region " Control Code "

  Private Sub Initialise()
    mblnNOT = False
  End Sub

  ''' <summary>
  ''' Shared first step of both public overloads; it stores the context and refills the field list
  ''' from scratch.
  ''' </summary>
  Private Sub Initialise(ByVal rstrTypeObjID As String, ByVal rzSelectableItems As ConditionItemCollection, ByVal rFindButton As Wasp.WebButton)

    mstrTypeObjID = rstrTypeObjID
    mzSelectableItems = rzSelectableItems
    mFindButton = rFindButton

    cboSubject.ClearItems()
    For Each lzItem As ConditionItem In mzSelectableItems
      ' Items without the "FLD:" prefix are never offered.
      If lzItem.ID.StartsWith("FLD:") Then
        ' The first Case is empty, so those types are dropped. Types that appear in neither list
        ' are dropped as well, because there is no Case Else.
        Select Case lzItem.FieldType
          'Don't show drawing, image, html
          Case FieldDef.FieldType.FileAttachments, FieldDef.FieldType.History, FieldDef.FieldType.Section, FieldDef.FieldType.CIReference
          Case FieldDef.FieldType.Alphanum, FieldDef.FieldType.Integer, FieldDef.FieldType.Hex, FieldDef.FieldType.Float, FieldDef.FieldType.Binary, _
                FieldDef.FieldType.Date, FieldDef.FieldType.Time, FieldDef.FieldType.DateTime, FieldDef.FieldType.AlphanumFixed, FieldDef.FieldType.Boolean, _
                FieldDef.FieldType.GroupUser, FieldDef.FieldType.GroupUser, FieldDef.FieldType.User, FieldDef.FieldType.Group, _
                FieldDef.FieldType.SelectionTypeIn, FieldDef.FieldType.AlphanumML, FieldDef.FieldType.Bucket, FieldDef.FieldType.Status
            cboSubject.AddItem(lzItem.ID, lzItem.DisplayText, lzItem)
        End Select
      End If
    Next
    cboSubject.Sort(Wasp.SortOrder.ASC)

  End Sub

  ''' <summary>
  ''' Restores a saved condition by matching its FieldName against the item keys. If no item
  ''' matches, the first field is chosen and the saved operator and values are ignored. Unlike the
  ''' string overload, this fallback does not prefer the default field.
  ''' </summary>
  Public Sub Initialise(ByRef rstrTypeObjID As String, ByRef rzSelectableItems As ConditionItemCollection, ByRef rzExistingCondition As QueryCondition, ByVal rFindButton As Wasp.WebButton)

    Initialise(rstrTypeObjID, rzSelectableItems, rFindButton)

    If rzExistingCondition IsNot Nothing Then
      mblnNOT = rzExistingCondition.NOT

      For Each lzItem As Wasp.ComboBoxListItem In cboSubject.Items
        If lzItem.Key = rzExistingCondition.FieldName Then
          cboSubject.SelectedItem = lzItem
          Exit For
        End If
      Next
      ' Relies on the field list holding at least one item.
      If cboSubject.SelectedItem Is Nothing Then
        cboSubject.SelectedItem = cboSubject.Items(0)
      Else
        ' SetOperator maps by meSelectedFieldType, which is the value stored by the subject
        ' selection handler.
        SetOperator(rzExistingCondition.Operator)
        If mzQueryControl IsNot Nothing Then
          ' Values are restored only if a value editor already exists at this point.
          mzQueryControl.Values = rzExistingCondition.GetValues
        End If
      End If
    Else
      SetDefaultItem()
    End If

  End Sub

  ''' <summary>
  ''' Restores from the "ID|operatorKey" text made by GetFieldAndOperator. An empty string selects
  ''' the default field.
  ''' </summary>
  Public Sub Initialise(ByRef rstrTypeObjID As String, ByRef rzSelectableItems As ConditionItemCollection, ByRef rstrFieldAndOperator As String, ByVal rFindButton As Wasp.WebButton)

    Initialise(rstrTypeObjID, rzSelectableItems, rFindButton)

    If rstrFieldAndOperator <> "" Then
      'Separate out the field 
      Dim lastr() As String = rstrFieldAndOperator.Split("|"c)
      Dim FieldName As String = lastr(0)
      ' The text is converted implicitly to the enum, so it must hold the operator key exactly as
      ' GetFieldAndOperator wrote it.
      Dim lOperator As QueryCondition.QueryOperator = lastr(1)

      For Each lzItem As Wasp.ComboBoxListItem In cboSubject.Items
        If lzItem.Key = FieldName Then
          cboSubject.SelectedItem = lzItem
          Exit For
        End If
      Next

      If cboSubject.SelectedItem Is Nothing Then
        SetDefaultItem()
      Else
        SetOperator(lOperator)
      End If
    Else
      SetDefaultItem()
    End If

  End Sub

  ''' <summary>
  ''' Adjusts a saved operator so it fits the operator list built for the current field type. For
  ''' example, a saved eqEqualTo on a Status field becomes eqIsIn, which BuildOperatorList offers
  ''' for Status. If no item key matches, the current operator selection is left unchanged.
  ''' </summary>
  Private Sub SetOperator(ByVal reOperator As QueryCondition.QueryOperator)
    'The operator stays, but make changes to ensure its still relevant
    Select Case meSelectedFieldType
      Case FieldDef.FieldType.GroupUser, FieldDef.FieldType.CIReference, FieldDef.FieldType.Bucket, FieldDef.FieldType.Status
        If reOperator = QueryCondition.QueryOperator.eqEqualTo Then
          reOperator = QueryCondition.QueryOperator.eqIsIn
        ElseIf reOperator = QueryCondition.QueryOperator.eqNotEqualTo Then
          reOperator = QueryCondition.QueryOperator.eqIsNotIn
        End If

      Case FieldDef.FieldType.User, FieldDef.FieldType.Group
        If reOperator = QueryCondition.QueryOperator.Like Then
          reOperator = QueryCondition.QueryOperator.ContainsOneOf
        End If

      Case Else
    End Select

    For Each lzItem As Wasp.ComboBoxListItem In cboOperator.Items
      ' Operator items are keyed by the enum value, so the comparison goes through its string
      ' form.
      If lzItem.Key = CStr(reOperator) Then
        cboOperator.SelectedItem = lzItem
        Exit For
      End If
    Next
  End Sub

  ''' <summary>
  ''' Used when there is no saved field, or the saved field is no longer in the list.
  ''' </summary>
  Private Sub SetDefaultItem()
    'Set to CI Name if possible, otherwise first item in list
    For Each lzItem As Wasp.ComboBoxListItem In cboSubject.Items
      If lzItem.Key = "FLD:A$CINAME" Then
        cboSubject.SelectedItem = lzItem
        Exit For
      End If
    Next
    ' Relies on the field list holding at least one item.
    If cboSubject.SelectedItem Is Nothing Then
      cboSubject.SelectedItem = cboSubject.Items(0)
    End If
  End Sub

  Private Sub cboSubject_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSubject.SelectionChanged

    ' Any error is shown in a modal error form rather than passed to the caller.
    Try

      mzSelectedSubject = cboSubject.SelectedItem.Tag
      If mzSelectedSubject.ID.StartsWith("FLD:") Then
        meSelectedFieldType = mzSelectedSubject.FieldType
      End If

      ' Must run after meSelectedFieldType is set, because the operator list depends on it.
      BuildOperatorList()

    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
    End Try


  End Sub

  ''' <summary>
  ''' Rebuilds the operator list for meSelectedFieldType and keeps the previous operator when the
  ''' new list has one with the same display text. Blank and not blank are always added, so the list
  ''' is never empty and Items(0) always exists. For example, switching from Alphanum to Integer
  ''' with "=" chosen keeps "=", while switching to Boolean with a greater-than operator chosen
  ''' falls back to the first item, equal to.
  ''' </summary>
  Private Sub BuildOperatorList()
    Dim lstrSelectedOperator As String = ""
    If cboOperator.SelectedItem IsNot Nothing Then
      ' Matching is done on display text rather than key, so the choice survives a rebuild only
      ' where the same text is listed again.
      lstrSelectedOperator = cboOperator.SelectedItem.Text
    End If

    Dim lblnEquality As Boolean = False
    Dim lblnGreaterLess As Boolean = False
    Dim lblnInIsIn As Boolean = False
    Dim lblnBeforeAfter As Boolean = False
    Dim lblnIsBlank As Boolean = False
    Dim lblnContains As Boolean = False

    ' A field type with no Case here gets only blank and not blank.
    Select Case meSelectedFieldType

      Case FieldDef.FieldType.Alphanum, FieldDef.FieldType.AlphanumFixed, FieldDef.FieldType.SelectionTypeIn
        lblnEquality = True
        lblnGreaterLess = True
        lblnIsBlank = True

      Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hex, FieldDef.FieldType.Float, FieldDef.FieldType.Binary
        lblnEquality = True
        lblnGreaterLess = True

      Case FieldDef.FieldType.Date, FieldDef.FieldType.Time, FieldDef.FieldType.DateTime
        lblnEquality = True
        lblnGreaterLess = True

      Case FieldDef.FieldType.Boolean
        lblnEquality = True

      Case FieldDef.FieldType.CIReference, FieldDef.FieldType.Bucket, FieldDef.FieldType.Status
        lblnInIsIn = True

      Case FieldDef.FieldType.GroupUser, FieldDef.FieldType.User, FieldDef.FieldType.Group
        lblnContains = True

      Case FieldDef.FieldType.AlphanumML
        lblnIsBlank = True

    End Select

    ' The order of the AddItem calls below sets both the order shown and the fallback first item.
    cboOperator.ClearItems()

    If lblnContains Then
      cboOperator.AddItem(QueryCondition.QueryOperator.eqMatches, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqMatches), Nothing)
    End If

    If lblnIsBlank Then
      cboOperator.AddItem(QueryCondition.QueryOperator.eqOnOrBefore, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqOnOrBefore), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.eqMatches, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqMatches), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.eqOnOrAfter, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqOnOrAfter), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.Like, QueryCondition.OperatorToString(QueryCondition.QueryOperator.Like), Nothing)
    End If

    If lblnEquality Then
      cboOperator.AddItem(QueryCondition.QueryOperator.eqEqualTo, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqEqualTo), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.eqNotEqualTo, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqNotEqualTo), Nothing)
    End If

    If lblnInIsIn Then
      cboOperator.AddItem(QueryCondition.QueryOperator.eqIsIn, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqIsIn), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.eqIsNotIn, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqIsNotIn), Nothing)
    End If

    If lblnBeforeAfter Then
      cboOperator.AddItem(QueryCondition.QueryOperator.ContainsOneOf, QueryCondition.OperatorToString(QueryCondition.QueryOperator.ContainsOneOf), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.eqIsNotBetween, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqIsNotBetween), Nothing)
    End If

    cboOperator.AddItem(QueryCondition.QueryOperator.eqIsBlank, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqIsBlank), Nothing)
    cboOperator.AddItem(QueryCondition.QueryOperator.eqIsNotBlank, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqIsNotBlank), Nothing)

    If lblnGreaterLess Then
      cboOperator.AddItem(QueryCondition.QueryOperator.eqLessThan, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqLessThan), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.eqLessThanOrEqualTo, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqLessThanOrEqualTo), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.eqGreaterThan, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqGreaterThan), Nothing)
      cboOperator.AddItem(QueryCondition.QueryOperator.eqGreaterThanOrEqualTo, QueryCondition.OperatorToString(QueryCondition.QueryOperator.eqGreaterThanOrEqualTo), Nothing)
    End If

    ' Only an exact text match restores the old operator.
    If lstrSelectedOperator <> "" Then
      For lintI As Integer = 0 To cboOperator.Items.Count - 1
        If cboOperator.Items(lintI).Text = lstrSelectedOperator Then
          cboOperator.SelectedItem = cboOperator.Items(lintI)
          Exit For
        End If
      Next
    End If

    ' Reached when no previous operator exists or its text is not in the new list.
    If cboOperator.SelectedItem Is Nothing Then
      cboOperator.SelectedItem = cboOperator.Items(0)
    End If

  End Sub

  ''' <summary>
  ''' Picks the value editor class from the field type. Blank and not blank, and types with no Case,
  ''' leave lzNewControl as Nothing. There are four outcomes: create an editor where none exists,
  ''' remove an unwanted one, keep the current one, or replace it.
  ''' </summary>
  Private Sub cboOperator_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboOperator.SelectionChanged

    Try

      ' The item Key holds the operator enum value added in BuildOperatorList.
      Dim leOperator As QueryCondition.QueryOperator = cboOperator.SelectedItem.Key

      Dim lzNewControl As QueryControl_Base = Nothing

      Select Case meSelectedFieldType
        Case FieldDef.FieldType.Alphanum, FieldDef.FieldType.AlphanumFixed, FieldDef.FieldType.AlphanumML, FieldDef.FieldType.SelectionTypeIn
          Select Case leOperator
            Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            Case Else
              lzNewControl = New QueryControl_AlphaNum(MyBase.BrowserWindow)
          End Select
        Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hex, FieldDef.FieldType.Float, FieldDef.FieldType.Binary
          Select Case leOperator
            Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            Case Else
              lzNewControl = New QueryControl_Numeric(MyBase.BrowserWindow)
          End Select
        Case FieldDef.FieldType.CIReference, FieldDef.FieldType.Bucket, FieldDef.FieldType.Status
          Select Case leOperator
            Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            Case Else
              lzNewControl = New QueryControl_CacheObjectSelectionList(MyBase.BrowserWindow)
          End Select
        Case FieldDef.FieldType.GroupUser, FieldDef.FieldType.User, FieldDef.FieldType.Group
          Select Case leOperator
            Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            Case Else
              lzNewControl = New QueryControl_GroupUser(MyBase.BrowserWindow)
          End Select
        Case FieldDef.FieldType.Date
          Select Case leOperator
            Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            Case Else
              lzNewControl = New QueryControl_Date(MyBase.BrowserWindow)
          End Select
        Case FieldDef.FieldType.DateTime
          Select Case leOperator
            Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            Case Else
              lzNewControl = New QueryControl_DateTime(MyBase.BrowserWindow)
          End Select
        Case FieldDef.FieldType.Time
          Select Case leOperator
            Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            Case Else
              lzNewControl = New QueryControl_Time(MyBase.BrowserWindow)
          End Select
        Case FieldDef.FieldType.Boolean
          Select Case leOperator
            Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            Case Else
              lzNewControl = New QueryControl_Boolean(MyBase.BrowserWindow)
          End Select
        Case Else
      End Select

      If lzNewControl IsNot Nothing Then lzNewControl.Margins = New ZalvaRen.Wasp.Margin(5)

      ' With no editor shown and none needed, the condition needs no value and counts as complete
      ' at once.
      If mzQueryControl Is Nothing Then
        If lzNewControl Is Nothing Then
          'No control and none wanted, condition complete as no further data (could be blank)
          SetConditionComplete()
        Else
          'No control and want one
          lzNewControl.Initialise(mstrTypeObjID, CType(cboSubject.SelectedItem.Tag, ConditionItem).ID, meSelectedFieldType, mFindButton)
          ' These handlers are how the editor reports value edits and the Enter key back to this
          ' builder.
          AddHandler lzNewControl.ValueChanged, AddressOf ValueChanged
          AddHandler lzNewControl.EnterPressed, AddressOf EnterPressedInControl
          MyBase.Controls.Add(lzNewControl)
          mzQueryControl = lzNewControl
          ' A new editor with no preset values leaves the condition incomplete until the user
          ' enters one.
          If mzQueryControl.Values.Count = 0 Then
            SetConditionInComplete()
          Else
            SetConditionComplete()
          End If
        End If
      Else
        If lzNewControl Is Nothing Then
          'Control but don't want one
          MyBase.Controls.Remove(mzQueryControl)
          mzQueryControl.Dispose()
          mzQueryControl = Nothing
          SetConditionComplete()
        Else
          'Control and want one
          If mzQueryControl.GetType Is lzNewControl.GetType AndAlso mzQueryControl.FieldObjID = CType(cboSubject.SelectedItem.Tag, ConditionItem).ID AndAlso mzQueryControl.FieldType = meSelectedFieldType Then
            'Same control, no changes
          Else
            MyBase.Controls.Remove(mzQueryControl)
            mzQueryControl.Dispose()
            lzNewControl.Initialise(mstrTypeObjID, CType(cboSubject.SelectedItem.Tag, ConditionItem).ID, meSelectedFieldType, mFindButton)
            AddHandler lzNewControl.ValueChanged, AddressOf ValueChanged
            AddHandler lzNewControl.EnterPressed, AddressOf EnterPressedInControl
            MyBase.Controls.Add(lzNewControl)
            mzQueryControl = lzNewControl
            If mzQueryControl.Values.Count = 0 Then
              SetConditionInComplete()
            Else
              SetConditionComplete()
            End If
          End If
        End If
      End If

      ' Focus goes to where the user types next: the value editor if one exists, otherwise the
      ' operator combo.
      If mzQueryControl Is Nothing Then
        cboOperator.Focus()
      Else
        mzQueryControl.Focus()
      End If

    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
    End Try

  End Sub

  ''' <summary>
  ''' Called by the value editor; an empty value marks the condition incomplete and any other value
  ''' marks it complete.
  ''' </summary>
  Private Sub ValueChanged(ByVal rstrValue As String)
    If rstrValue = "" Then
      SetConditionInComplete()
    Else
      SetConditionComplete()
    End If
  End Sub

  ''' <summary>
  ''' Passes the editor's Enter key to the builder's owner.
  ''' </summary>
  Private Sub EnterPressedInControl()
    RaiseEvent EnterPressed()
  End Sub

  Private Sub SetConditionComplete()
    mblnConditionComplete = True
    RaiseEvent ConditionComplete()
  End Sub

  Private Sub SetConditionInComplete()
    mblnConditionComplete = False
    RaiseEvent ConditionIncomplete()
  End Sub


  ''' <summary>
  ''' Returns Nothing while incomplete, when no operator is chosen, or when a value operator has no
  ''' editor. Otherwise the QueryCondition is built from the field ID, the operator and the editor's
  ''' values.
  ''' </summary>
  Public Function GetCondition() As QueryCondition

    If mblnConditionComplete = False Then
      Return Nothing
    End If

    Dim lzCI As ConditionItem = cboSubject.SelectedItem.Tag
    If cboOperator.SelectedItem Is Nothing Then
      Return Nothing
    End If

    Dim leOperator As QueryCondition.QueryOperator = cboOperator.SelectedItem.Key
    ' Only blank and not blank may build a condition without a value editor.
    Select Case leOperator
      Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
        'OK
      Case Else
        If mzQueryControl Is Nothing Then
          Return Nothing
        End If
    End Select

    Dim lnewCondition As QueryCondition = Nothing
    Select Case True
      Case lzCI.ID.StartsWith("FLD:")
        Select Case leOperator
          Case QueryCondition.QueryOperator.eqIsBlank, QueryCondition.QueryOperator.eqIsNotBlank
            lnewCondition = New QueryCondition(lzCI.ID, leOperator)
          Case Else
            Select Case mzQueryControl.FieldType
              ' For these types the chosen operator is replaced by ContainsOneOf, and the values
              ' come from the group/user editor's MatchingGroupsAndUsers rather than from Values.
              Case FieldDef.FieldType.GroupUser, FieldDef.FieldType.User, FieldDef.FieldType.Group
                lnewCondition = New QueryCondition(lzCI.ID, QueryCondition.QueryOperator.ContainsOneOf, CType(mzQueryControl, QueryControl_GroupUser).MatchingGroupsAndUsers)
              Case Else
                lnewCondition = New QueryCondition(lzCI.ID, leOperator, mzQueryControl.Values)
            End Select
        End Select
      Case lzCI.ID.StartsWith("VLK:")
    End Select

    lnewCondition.NOT = mblnNOT

    Return lnewCondition
  End Function

  ''' <summary>
  ''' Produces "ID|operatorKey", which the string overload of Initialise splits back apart. It
  ''' returns "" when either combo has no selection.
  ''' </summary>
  Public Function GetFieldAndOperator() As String
    If cboSubject.SelectedItem Is Nothing OrElse cboOperator.SelectedItem Is Nothing Then
      Return ""
    Else
      Return CType(cboSubject.SelectedItem.Tag, ConditionItem).ID & "|" & cboOperator.SelectedItem.Key
    End If
  End Function

  ''' <summary>
  ''' Applies the same focus rule as the end of the operator handler, so the owner can focus the
  ''' builder after showing it.
  ''' </summary>
  Public Sub SetInitialFocus()
    If mzQueryControl Is Nothing Then
      cboOperator.Focus()
    Else
      mzQueryControl.Focus()
    End If
  End Sub

#End Region


End Class
