' Shows the CIs linked to the current CI through one valid link as a tabbed list, and lets the
' user display, edit and view the history of those links and cut, paste or delete them. Initialise
' picks the linked CIs out of a supplied pool by the linkset's target IDs, and LoadLinkedItems
' hands them to the tabbed list with a root type derived from the valid link types. Selection
' events store the chosen CIs in mzSelectedItems; the button actions map each one back to its link
' by matching the CI's ObjectID against link TargetObjectIDs. Editing runs as a chain of modal
' dialogs, one per selected link, driven by a queue and a close callback. ProcessFinalStateChange
' rebuilds the displayed set, fetching links and CIs from the database the first time final-state
' items are shown.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp


Public Class FieldControl_LinkedItems
  Inherits FieldControl_LinkBase

  ''' <summary>
  ''' The CIs that are targets of the linkset's links. Initialise fills it, ProcessFinalStateChange
  ''' can add to it, and UpdateHandler ignores non-create changes to objects that are not in it.
  ''' </summary>
  Private mzLinkedCIs As LiveObjects
  ''' <summary>
  ''' Set by the selection event and reset to Nothing when the selection is cleared. Every action
  ''' that loops over it runs from buttons or keys that are enabled only while something is
  ''' selected.
  ''' </summary>
  Private mzSelectedItems As LiveObjects

  Private mstrPlugInClassName As String

  ''' <summary>
  ''' The base constructor runs first, so Me.BrowserWindow and the base panel pnlLinks exist before
  ''' InitializeComponent uses them.
  ''' </summary>
  Sub New(ByVal rBrowserWindow As WebBrowserWindow)

    MyBase.New(rBrowserWindow)

    ' This call is required by the designer.
    InitializeComponent()

  End Sub

  ''' <summary>
  ''' WithEvents lets the Handles clauses below receive its key and selection events.
  ''' </summary>
  Friend WithEvents CIsTabbedByType As UserControl_CisTabbedByType

  Private Sub InitializeComponent()

    'NB Required for Designer support - do not modify
    '-------------------------------------------------

    Me.CIsTabbedByType = New UserControl_CisTabbedByType(Me.BrowserWindow)
    CIsTabbedByType.CIsAndVersionsList.CIListView.Grid.MinHeight = Height.Absolute(60)
    CIsTabbedByType.CIsAndVersionsList.CIListView.Grid.MaxHeight = Height.Absolute(500)
    CIsTabbedByType.CIsAndVersionsList.CIListView.AllowDeleteKey = False
    CIsTabbedByType.CIsAndVersionsList.VersionListView.Grid.MinHeight = Height.Absolute(60)
    CIsTabbedByType.CIsAndVersionsList.VersionListView.Grid.MaxHeight = Height.Absolute(500)
    CIsTabbedByType.CIsAndVersionsList.VersionListView.AllowDeleteKey = False
    Me.pnlLinks.Controls.Add(CIsTabbedByType)

    '-------------------------------------------------

  End Sub

  ''' <summary>
  ''' rzLinkedItems is a pool of CIs; only those targeted by this linkset's links are kept.
  ''' </summary>
  Public Overloads Sub Initialise(ByVal rzDisplayItem As FormDisplayItem, _
                        ByVal reDisplayMode As DisplayMode, _
                        ByVal rzHostFormSection As FormSection, _
                        ByVal rzValidLinkKey As ValidLinkKey, _
                        ByVal rzCI As CIObject, _
                        ByVal reFieldControlMode As FieldControl_Base.FieldControlMode, _
                        ByVal rzLinkedItems As LiveObjects)
    Try

      ' The rest of this method reads base fields such as mzLinkset, mzDisplayItem and
      ' mblnReadOnly, so the base call must come first.
      MyBase.Initialise(rzDisplayItem, _
                        reDisplayMode, _
                        rzHostFormSection, _
                        rzValidLinkKey, _
                        rzCI, _
                        reFieldControlMode)

      ' If the linkset holds links to A and C and rzLinkedItems holds A, B and C, GetSubset keeps
      ' only A and C.
      If mzLinkset.CILinks.Count = 0 Then
        mzLinkedCIs = New LiveObjects
      Else
        Dim lzKeys As New KeyList
        For Each lzCILinkData As CILinkData In mzLinkset.CILinks
          lzKeys.Add(lzCILinkData.CILink.TargetObjectID)
        Next
        mzLinkedCIs = rzLinkedItems.GetSubset(lzKeys, False)
      End If

      ConfigureMenuButtons(mblnReadOnly)

      'Size Tree
      Dim lintWidth As Integer = CInt(mzDisplayItem.ControlWidth * 1.17!)
      If lintWidth <= 0 Then lintWidth = 500

      'Tooltip
      Dim lintControlWidth As Integer = 0
      If Not (mzDisplayItem Is Nothing) Then
        lintControlWidth = mzDisplayItem.ControlWidth
        Me.CIsTabbedByType.ToolTipText = mzDisplayItem.HelpText
      End If

      ' A ControlWidth of 300 gives a panel 351 pixels wide. A zero width makes both the panel and
      ' the control flex to fill the space available.
      If lintControlWidth > 0 Then
        pnlLinks.Width = Width.Absolute(CInt(lintControlWidth * 1.17F))
      Else
        pnlLinks.Flex = 1
        Me.Flex = 1
      End If

      ''Don;t want to display NoCIs mssg for tabbed form
      CIsTabbedByType.NoItemsText = ""

      LoadLinkedItems(mzLinkedCIs)

      If mzDisplayItem.ControlFormatSettings_IsOptionSet(FormDisplayItem.ControlFormatSettings_ValidLink.AcceptNewItemsOnly) Then
      End If

      'Disable Add Menu button
      CIsTabbedByType.CIsAndVersionsList.CIListContextMenu.ShowCreateNewCI = False
      ' New CI creation is hidden from both context menus, so items can only be linked, not
      ' created, from this control.
      CIsTabbedByType.CIsAndVersionsList.VersionListContextMenu.ShowCreateNewCI = False

      ValidationText = ""

    Catch ex As FieldControl_InitializeException
      ' Initialise exceptions pass through unchanged. Any other exception is wrapped with its full
      ' text, so callers deal with one exception type.
      Throw

    Catch ex As Exception
      Throw New FieldControl_InitializeException(Me.GetType, "Error Initialising Link Control", ex.ToString)
    End Try
  End Sub

  ''' <summary>
  ''' A single valid link type supplies its own type ID and object type. With several, their object
  ''' type flags are ORed together: types with flags 1 and 4 give 5. The list is then rooted at
  ''' their one common ancestor, or at "TYP:$ROOT" when there is more than one.
  ''' </summary>
  Protected Sub LoadLinkedItems(ByVal rzLinkedCIs As LiveObjects)

    If mzTargetValidLinkPart.ValidLinkTypes.Count = 1 Then
      CIsTabbedByType.Initialise(mzTargetValidLinkPart.ValidLinkTypes(0).CITypeID, mzTargetValidLinkPart.ValidLinkTypes(0).CIObjType, rzLinkedCIs, True)
    Else
      Dim lzAllObjectTypes As CIObject.CIObjectType = 0
      For Each lzValidTypeCriteria As ValidTypeCriteria In mzTargetValidLinkPart.ValidLinkTypes
        lzAllObjectTypes = lzAllObjectTypes Or lzValidTypeCriteria.CIObjType
      Next
      Dim lzAncestorsCIObjIDs As KeyList = gzSession.Cache.CITypes.GetAncestors_Common(mzTargetValidLinkPart.ValidLinkTypes.GetAllItemTypeIDs)
      If lzAncestorsCIObjIDs.Count > 1 Then
        CIsTabbedByType.Initialise("TYP:$ROOT", lzAllObjectTypes, rzLinkedCIs, True)
      Else
        CIsTabbedByType.Initialise(lzAncestorsCIObjIDs(0), lzAllObjectTypes, rzLinkedCIs, True)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Rebuilds the displayed list after the final-state display option changes. It does nothing
  ''' until a linkset exists.
  ''' </summary>
  Protected Overrides Sub ProcessFinalStateChange()
    If mzLinkset Is Nothing Then Exit Sub

    Dim lzLinkedItems As New LiveObjects

    Dim lzUnretrievedLinks As CILinkDataCollection


    If HideItemsInFinalState Then

      For Each lzLink As CILinkData In mzLinkset.CILinks
        ' A link stays visible if it was changed in this session, whatever its target's status.
        ' Otherwise it stays only if the target's cached status is not final.
        If lzLink.CILink.IsChanged OrElse Not gzSession.Cache.Statuses(gzSession.Cache.GetObjectSpec(lzLink.CILink.TargetObjectID).Status).IsFinal Then lzLinkedItems.Add(mzLinkedCIs.GetLiveObject(lzLink.CILink.TargetObjectID))
      Next

    Else

      If Not mblnHaveFinalStateItems Then
        ''At this point mzLinkset only contains links established in this session - NOT
        ''links that exist in the databaase created with this final state
        Dim lzErrorInfo As New ErrorInfo
        ' A result above 0 shows the error. A result above 4 also stops before anything is
        ' reloaded, while 1 to 4 show the error and carry on.
        Dim lintResult As Integer = WeltavelCommonFunctions.Get_CILinksForObjectIDAndValidLink(mzCI.ObjectID, mzLinkset.ValidLinkKey, False, lzUnretrievedLinks, lzErrorInfo)
        If lintResult > 0 Then Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lzErrorInfo)
        If lintResult > 4 Then
          Exit Sub
        End If

        ' Links not yet in the linkset are added as originals. Target IDs missing from mzLinkedCIs
        ' are collected once each, so only unseen CIs are queried.
        Dim lzItemS_IDsToRetrieve As New KeyList
        For Each lzCILinkData As CILinkData In CType(lzUnretrievedLinks, CILinkDataCollection)
          ''See if we already have the link
          If Not (mzLinkset.CILinks.Exists(lzCILinkData.ObjectID)) _
          Then mzLinkset.CILinks.AddOriginal(lzCILinkData.CILink)
          ''Add to list of ItemS for which we need to retrieve data (if not already in list)
          If Not mzLinkedCIs.Exists(lzCILinkData.CILink.TargetObjectID) _
    Then lzItemS_IDsToRetrieve.AddIfNotPresent(lzCILinkData.CILink.TargetObjectID)
        Next

        ''Retrieve the data for the CIS
        Dim lzQueryComponents As New CIQuery(CIObject.CIObjectType.anyCIType, ge_CIDetail.allAttributes, ge_CIDetail.allAttributes, ge_CIDetail.IdentityOnly,
                                             New QueryCondition("FLD:A$CIOBJID" _
                                                                    , QueryCondition.QueryOperator.eqIsIn _
                                                                    , lzItemS_IDsToRetrieve), False, False, Nothing, True)
        ' The query above fetches the CIs whose object ID is in the collected list, with full
        ' attribute detail.
        Dim lzCIs_Retrieved As LiveObjects = Nothing
        lintResult = gzSession.Query(lzQueryComponents, lzCIs_Retrieved, lzErrorInfo)
        If lintResult > 0 Then Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lzErrorInfo)
        If lintResult > 4 Then
          Exit Sub
        End If

        For Each lzCIObject As CIObject In lzCIs_Retrieved
          mzLinkedCIs.AddIfNotPresent(lzCIObject)
        Next

        ' The flag is set only after both fetches succeed, so a failed attempt is retried the next
        ' time.
        mblnHaveFinalStateItems = True

      End If

      ''Now we know we have linkset and item data, we can calculate what to display
      lzLinkedItems = mzLinkedCIs
    End If
    ' Loads either the filtered set or the complete mzLinkedCIs.
    LoadLinkedItems(lzLinkedItems)

  End Sub

  ''' <summary>
  ''' Errors from the keyboard handlers are shown in a modal dialog and are not allowed to escape
  ''' the event.
  ''' </summary>
  Private Sub CIsTabbedByType_KeyDown_CTRL_X() Handles CIsTabbedByType.KeyDown_CTRL_X
    Try
      ProcessCut()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Selected CIs are reduced to object specs before copying, and the clipboard helper's result
  ''' code is returned.
  ''' </summary>
  Protected Overrides Function CopyLinkedItemsToWeltavelClipboard() As Integer
    Dim lzCIs As New LiveObjects
    For Each lzItem As CIObject In mzSelectedItems
      lzCIs.Add(lzItem.ToObjectSpec)
    Next
    Return CopyItemsToWeltavelClipboard(Me.BrowserWindow, lzCIs)
  End Function

  Private Sub CIsTabbedByType_KeyDown_CTRL_V() Handles CIsTabbedByType.KeyDown_CTRL_V
    Try
      ProcessPaste()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub CIsTabbedByType_KeyDown_DEL() Handles CIsTabbedByType.KeyDown_DEL
    Try
      ProcessDelete()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Passes action code 0 rather than reAction to the list, then lets the base check for changes.
  ''' </summary>
  Protected Overrides Sub UpdateHandlerAddedLink(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzAffectedCI As CIObject)
    CIsTabbedByType.ScreenedUpdateHandler(0, rzAffectedCI.ObjectID, rzAffectedCI)
    CheckForChangeAndNotify()
  End Sub

  ''' <summary>
  ''' On Create, a newly saved CI that links to this CI through the reverse key gets a mirrored link
  ''' here. Other actions are forwarded only for objects already in mzLinkedCIs.
  ''' </summary>
  Public Overrides Sub UpdateHandler(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzAffectedObject As WeltavelObject)
    Select Case reAction
      Case ObjectAction.Create
        ' An unsaved CI, whose ObjectID is empty, cannot be the target of another CI's link.
        If mzCI.ObjectID = "" Then Exit Sub
        If Not TypeOf rzAffectedObject Is CIObject Then Exit Sub
        Dim lzAffectedCI As CIObject = DirectCast(rzAffectedObject, CIObject)
        Dim lzReverseKey As ValidLinkKey = mzValidLinkKey.ToReverseKey
        If lzAffectedCI.LinkSets.Exists(lzReverseKey) Then
          For Each lzLinkData As CILinkData In lzAffectedCI.LinkSets(lzReverseKey).CILinks
            If lzLinkData.CILink.TargetObjectID = mzCI.ObjectID Then
              ' Keeps the link's ID, detail and timestamps but uses this side's key. Target and
              ' source are passed in swapped positions, so a link N→M seen from new CI N becomes
              ' M→N here.
              Dim lzNewLink As New CILink(lzLinkData.CILink.ObjectID, lzLinkData.CILink.CILinkDetail, mzValidLinkKey, lzLinkData.CILink.TargetObjectID, lzLinkData.CILink.SourceObjectID, lzLinkData.CILink.Fields("FLD:A$LKCREATED").Value, lzLinkData.CILink.Fields("FLD:A$LKUPDATED").Value)
              mzLinkset.CILinks.AddOriginal(lzNewLink)
              UpdateHandlerAddedLink(reAction, rstrObjID, lzAffectedCI)
              ' Only the first link back to this CI is mirrored.
              Exit For
            End If
          Next
        End If
      Case Else
        If mzLinkedCIs Is Nothing Then
          'do nothing
        ElseIf Not mzLinkedCIs.Exists(rstrObjID) Then
        Else

          ' Assumes non-create notifications for a linked ID carry a CIObject.
          CIsTabbedByType.ScreenedUpdateHandler(reAction, rstrObjID, DirectCast(rzAffectedObject, CIObject))
          CheckForChangeAndNotify()

        End If
    End Select
  End Sub

  ''' <summary>
  ''' Display and Edit are enabled for up to five items, and Delete for any selection.
  ''' </summary>
  Private Sub CIsTabbedByType_CIObjectsSelected(ByVal rzCIObjects As LiveObjects) Handles CIsTabbedByType.CIObjectsSelected
    Try
      mzSelectedItems = rzCIObjects

      DisplayLinkButton.Enabled = mzSelectedItems.Count <= 5
      EditLinkButton.Enabled = mzSelectedItems.Count <= 5
      DeleteLinkButton.Enabled = True

      Dim lblnAnInactiveLinkHasBeenSelected As Boolean = False
      For Each lzcico As CIObject In mzSelectedItems
        Dim lintI As Integer = mzLinkset.CILinks.Count
        For lintIndex As Integer = 1 To lintI
          Dim lzLink As CILinkData = mzLinkset.CILinks(lintIndex)
          If lzLink.CILink.TargetObjectID = lzcico.ObjectID Then
            ' Only links whose ObjectID starts with "OLK:" count as active. One selected item with
            ' another prefix is enough to disable History.
            If Not lzLink.CILink.ObjectID.StartsWith("OLK:") Then lblnAnInactiveLinkHasBeenSelected = True
            Exit For
          End If
        Next
      Next

      HistoryLinkButton.Enabled = (mzSelectedItems.Count <= 5) AndAlso Not lblnAnInactiveLinkHasBeenSelected

      ' Exactly one selected item is also shown in the desktop preview. The collection is indexed
      ' from 1.
      If rzCIObjects.Count = 1 Then
        GetDesktop(Me.BrowserWindow).PreviewItem(rzCIObjects.GetLiveObject(1).ObjectID)
      End If

    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Clears the selection and disables all four buttons, so the actions that loop over
  ''' mzSelectedItems cannot run on Nothing.
  ''' </summary>
  Private Sub CIsTabbedByType_NoCIObjectsSelected() Handles CIsTabbedByType.NoCIObjectsSelected
    Try
      mzSelectedItems = Nothing
      DisplayLinkButton.Enabled = False
      EditLinkButton.Enabled = False
      HistoryLinkButton.Enabled = False
      DeleteLinkButton.Enabled = False
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private Sub DeleteLink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeleteLinkButton.Clicked
    Try
      ProcessDelete()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' For each selected CI, deletes the first link that targets it. The list is then told to drop
  ''' the CI even if no link matched.
  ''' </summary>
  Protected Overrides Sub RemoveSelectedLinks()
    For Each lzCI As CIObject In mzSelectedItems
      Dim lintI As Integer = mzLinkset.CILinks.Count
      For lintIndex As Integer = 1 To lintI
        Dim lzLink As CILinkData = mzLinkset.CILinks(lintIndex)
        If lzLink.CILink.TargetObjectID = lzCI.ObjectID Then
          mzLinkset.CILinks.Delete(lzLink.ObjectID)
          Exit For
        End If
      Next
      CIsTabbedByType.ScreenedUpdateHandler(ObjectAction.Delete, lzCI.ObjectID, lzCI)
    Next
  End Sub

  ''' <summary>
  ''' All three buttons share this handler. The sender is stored, and PerformAction dispatches by
  ''' reference identity.
  ''' </summary>
  Private Sub LinkButtonClicked(ByVal sender As Object, ByVal e As System.EventArgs) _
  Handles _
    DisplayLinkButton.Clicked, _
    EditLinkButton.Clicked, _
    HistoryLinkButton.Clicked
    Try
      mActionButton = sender
      PerformAction()
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  Private mActionButton As WebButton
  Private Sub PerformAction()
    ' Select Case True runs the first case whose condition is True, so each button maps to exactly
    ' one action.
    Select Case True
      Case mActionButton Is DisplayLinkButton : DisplayLink()
      Case mActionButton Is HistoryLinkButton : HistoryLink()
      Case mActionButton Is EditLinkButton : UpdateLink()
    End Select
  End Sub

  ''' <summary>
  ''' Opens one link display per selected CI, using the first link found for each.
  ''' </summary>
  Private Sub DisplayLink()
    For Each lzCI As CIObject In mzSelectedItems
      Dim lintI As Integer = mzLinkset.CILinks.Count
      For lintIndex As Integer = 1 To lintI
        Dim lzLink As CILinkData = mzLinkset.CILinks(lintIndex)
        If lzLink.CILink.TargetObjectID = lzCI.ObjectID Then
          GetDesktop(Me.BrowserWindow).DisplayLink(lzLink.CILink)
          Exit For
        End If
      Next
    Next
  End Sub

  Private Sub HistoryLink()
    For Each lzCI As CIObject In mzSelectedItems
      Dim lintI As Integer = mzLinkset.CILinks.Count
      For lintIndex As Integer = 1 To lintI
        Dim lzLink As CILinkData = mzLinkset.CILinks(lintIndex)
        If lzLink.CILink.TargetObjectID = lzCI.ObjectID Then
          ' History is looked up by the link's object ID, not by the CI's.
          DisplayActionHistory(Me.BrowserWindow, lzLink.CILink.ObjectID)
          Exit For
        End If
      Next
    Next
  End Sub

  ''' <summary>
  ''' A queue of links still to be edited, consumed from the front by UpdateNextLink.
  ''' mOneOrMoreLinksUpdated records whether any dialog has returned OK.
  ''' </summary>
  Private mLinksToUpdate As List(Of CILink)
  Private mOneOrMoreLinksUpdated As Boolean
  ''' <summary>
  ''' With three items selected, three edit dialogs open one after another. Each dialog opens only
  ''' after the previous one has closed.
  ''' </summary>
  Private Sub UpdateLink()
    mLinksToUpdate = New List(Of CILink)
    For Each lzCI As CIObject In mzSelectedItems
      Dim lintI As Integer = mzLinkset.CILinks.Count
      For lintIndex As Integer = 1 To lintI
        Dim lzLink As CILinkData = mzLinkset.CILinks(lintIndex)
        If lzLink.CILink.TargetObjectID = lzCI.ObjectID Then
          mLinksToUpdate.Add(lzLink.CILink)
          Exit For
        End If
      Next
    Next
    mOneOrMoreLinksUpdated = False
    UpdateNextLink()
  End Sub

  Private mLinkBeingUpdated As CILink
  ''' <summary>
  ''' When the queue is empty, the base change check runs only if at least one link was edited.
  ''' Otherwise the head link is removed, held in mLinkBeingUpdated and opened modally, and
  ''' LinkformClosed continues the chain.
  ''' </summary>
  Private Sub UpdateNextLink()
    If mLinksToUpdate.Count = 0 Then
      If mOneOrMoreLinksUpdated Then CheckForChangeAndNotify()
    Else
      mLinkBeingUpdated = mLinksToUpdate(0)
      mLinksToUpdate.RemoveAt(0)
      Dim lzForm As Form_DisplayLink = Form_DisplayLink.DisplayModal(Me.BrowserWindow, mLinkBeingUpdated, DisplayMode.Update, AddressOf LinkformClosed)
    End If
  End Sub

  ''' <summary>
  ''' On OK, each field from the dialog's link is copied into the link held in the linkset, and
  ''' fields it lacks are added. Any other result ends the chain: the remaining queued links are not
  ''' opened and no change check runs.
  ''' </summary>
  Private Sub LinkformClosed(ByVal sender As Object, ByVal result As DialogResult)
    Try
      If result = DialogResult.OK Then
        Dim lzLink As CILink = DirectCast(sender, Form_DisplayLink).Link

        For Each lzFieldData As FieldData In lzLink.Fields
          If mLinkBeingUpdated.Fields.Exists(lzFieldData.FieldObjectID) Then
            mLinkBeingUpdated.Fields(lzFieldData.FieldObjectID).Value = lzFieldData.Value
          Else
            mLinkBeingUpdated.Fields.Add(lzFieldData)
          End If
        Next
        mOneOrMoreLinksUpdated = True
        UpdateNextLink()
      End If
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Cross-field checks here consist only of the SetReadOnly override below.
  ''' </summary>
  Public Sub DoCrossFieldChecks()
    SetReadOnly()
  End Sub

  Protected Overrides Sub SetReadOnly()

  End Sub
  ''' <summary>
  ''' The indicator shows only while the field is mandatory and still incomplete, and it clears once
  ''' the field is filled.
  ''' </summary>
  Protected Overrides Sub SetMandatory()
    If Me.mblnMandatory AndAlso Not Me.IsMandatoryFieldCompleted Then
      Me.SetMandatoryIndicator(True)
    Else
      Me.SetMandatoryIndicator(False)
    End If
  End Sub

End Class
