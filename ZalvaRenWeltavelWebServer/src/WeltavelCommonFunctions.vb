' Shared helper routines for the web UI. They wrap session calls that create, update and delete
' configuration items between plugin pre- and post-hooks, build and run queries for names, links,
' stems and versions, send display requests to the desktop or to item forms, fill the Weltavel and
' browser clipboards, and read or write settings. Every routine works on the global gzSession,
' gzPlugInManager and gzSettings rather than holding state of its own. Return codes follow one
' pattern: 0 is success, values from 1 to 4 are shown or passed on while processing continues, and
' anything above 4 stops the routine, usually after the ErrorInfo has been shown in
' Form_ErrorDisplay.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Utilities
Imports System.Data.SqlClient
Imports ZalvaRen.Wasp

''' <summary>
''' Because this is a Module, every member is Shared and can be called unqualified from anywhere in
''' the project; calls written as WeltavelCommonFunctions.X reach these same members.
''' </summary>
Public Module WeltavelCommonFunctions

#Region "Create"

  ' **************************************************************************************************
  '
  ' Creates a new Item 
  '.
  '
  ' **************************************************************************************************
  Function CreateItem(rBrowserWindow As WebBrowserWindow, ByRef rzItemToCreate As CIObject, rzReasonInfo As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer

    ' Plugins can veto before the session is touched: a pre-create result above 4 returns at once,
    ' so nothing is created, the recent list is not changed and the post-create hook never runs. A
    ' result from 1 to 4 falls through and is replaced by the CreateCI result.
    Dim nRC As Integer = gzPlugInManager.CallPluginPreCreate(rBrowserWindow, rzItemToCreate, rzReasonInfo)
    If nRC > 4 Then Return nRC

    ' The ObjectID added to the recent list below is read only after this call, so it reflects the
    ' state the session leaves on the item.
    nRC = gzSession.CreateCI(rzItemToCreate, rzReasonInfo, rzErr)
    If nRC > 4 Then Return nRC

    ' Update RecentItemsList, passing the new CII:
    gzSession.RecentItemsList.Add(rzItemToCreate.ObjectID)

    ' The post-create hook's return value is ignored; the caller gets the CreateCI result, which
    ' may be a warning code from 1 to 4.
    gzPlugInManager.CallPluginPostCreate(rBrowserWindow, rzItemToCreate)

    Return nRC

  End Function

#End Region

#Region "Update"

  ' **************************************************************************************************
  '
  ' Updates CI
  '
  ' **************************************************************************************************
  Function UpdateItem(rBrowserWindow As WebBrowserWindow, ByRef rzItemToUpdate As CIObject, rzReasonInfo As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer

    ' Uses the same veto, commit and notify order as CreateItem, but does not touch the
    ' recent-items list.
    Dim nRC As Integer = gzPlugInManager.CallPluginPreUpdate(rBrowserWindow, rzItemToUpdate, rzReasonInfo)
    If nRC > 4 Then Return nRC

    nRC = gzSession.UpdateCI(rzItemToUpdate, rzReasonInfo, rzErr)
    If nRC > 4 Then Return nRC


    ' The post-update hook runs only when UpdateCI returned 4 or less, and its own result is
    ' ignored.
    gzPlugInManager.CallPluginPostUpdate(rBrowserWindow, rzItemToUpdate)

    Return nRC

  End Function

#End Region

#Region "Display"

  ' **************************************************************************************************
  '
  ' Displays Existing CI
  '
  ' **************************************************************************************************
  Function DisplayCI(rBrowserWindow As WebBrowserWindow, ByVal rstrItemObjID As String, Optional ByVal rInWindow As Boolean = False) As Integer

    ' rInWindow chooses between a separate Form_DisplayItem in Display mode and a tab on the
    ' window's desktop. Either way 0 is returned, because neither call's outcome is checked.
    If rInWindow = True Then
      Call Form_DisplayItem.Display(rBrowserWindow, rstrItemObjID, DisplayMode.Display)
    Else
      ' Display as tab
      Call GetDesktop(rBrowserWindow).DisplayItem(rstrItemObjID)
    End If

    Return 0

  End Function

#End Region

#Region "Display Links"

  ''' <summary>
  ''' Searches every CI type for items whose A$CINAME or A$CIUID equals the given text exactly. It
  ''' returns Nothing both on a failure above 4 and when nothing matches, so callers can treat
  ''' Nothing as "not found". Warnings from 1 to 4 are shown to the user, but the results are still
  ''' returned.
  ''' </summary>
  Public Function FindItemsByNameOrUid(rBrowserWindow As WebBrowserWindow, rNameOrUid As String) As LiveObjects
    Dim nameCondition = New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.eqEqualTo, rNameOrUid)
    Dim uidCondition = New QueryCondition("FLD:A$CIUID", QueryCondition.QueryOperator.eqEqualTo, rNameOrUid)

    ' OR-ing the two equality conditions lets one input serve as either value. For example, "ABC"
    ' finds an item whose A$CINAME is ABC as well as one whose A$CIUID is ABC.
    Dim orBranch = New QueryOR(nameCondition, uidCondition)

    Dim query = New CIQuery(CIObject.CIObjectType.anyCIType, ge_CIDetail.allAttributes, ge_CIDetail.allAttributes, ge_CIDetail.IdentityOnly, orBranch, False, False, Nothing, False)

    Dim rzErr = New ErrorInfo

    Dim ls As LiveObjects = Nothing

    Dim erc As Integer = gzSession.Query(query, ls, rzErr)

    If erc > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If erc > 4 Then Return Nothing
    End If

    If ls.Count = 0 Then Return Nothing
    Return ls

  End Function

  ''' <summary>
  ''' Chooses a viewer from the object type taken from the ID. CI, stem and version IDs open as item
  ''' tabs through DisplayCI, and user queries open in Edit mode on the desktop. Any other type
  ''' falls through the Select and nothing is shown.
  ''' </summary>
  Public Sub DisplayWeltavelObject(rBrowserWindow As WebBrowserWindow, rstrObjID As String)
    ' The upper-cased copy is what both viewers receive, while the type test below uses the ID as
    ' given.
    Dim rstrItemObjID = rstrObjID.ToUpper
    Select Case rstrObjID.GetWeltavelObjectTypeFromObjectId
      Case WeltavelObjectType.CI, WeltavelObjectType.CIStem, WeltavelObjectType.CIVersion
        WeltavelCommonFunctions.DisplayCI(rBrowserWindow, rstrItemObjID)


      Case WeltavelObjectType.UserQuery
        Dim desktop = GetDesktop(rBrowserWindow)
        desktop.DisplayQuery(rstrItemObjID, PublishableItemDisplayMode.Edit)
        Return

    End Select
  End Sub


  ' **************************************************************************************************
  '
  ' Displays Links
  '
  ' **************************************************************************************************
  Function DisplayLink(rBrowserWindow As WebBrowserWindow, ByVal rstrItemObjID As String, roMe As Object) As Integer
    ' roMe is not used; the call goes to the two-argument overload and returns its result.
    Return WeltavelCommonFunctions.DisplayLink(rBrowserWindow, rstrItemObjID)
  End Function


  Function DisplayLink(rBrowserWindow As WebBrowserWindow, ByVal rstrItemObjID As String) As Integer
    ' Unlike DisplayCI, this always opens the item form rather than a tab. It reports 8 when
    ' Display returns Nothing, and 0 otherwise.
    Dim frmDisplayItem As Form_DisplayItem = Form_DisplayItem.Display(rBrowserWindow, rstrItemObjID, DisplayMode.Display)
    If frmDisplayItem Is Nothing Then Return 8

    Return 0
  End Function

#End Region

#Region "Update"

  ' **************************************************************************************************
  '
  ' Update Item
  '
  ' **************************************************************************************************
  Function UpdateCI(rBrowserWindow As WebBrowserWindow, ByVal rstrItemObjID As String) As Integer

    ' Hands the ID to the desktop's update view. The result is always 0, whatever the desktop
    ' does.
    Call GetDesktop(rBrowserWindow).UpdateItem(rstrItemObjID)
    Return 0

  End Function

#End Region

#Region "ExploreVersions"

  ' **************************************************************************************************
  '
  ' Explores Existing CI
  '
  ' **************************************************************************************************
  Function ExploreCI(rBrowserWindow As WebBrowserWindow, ByVal rstrItemObjID As String) As Integer

    ' Opens the explore view for the item on the window's desktop and always reports 0.
    Call GetDesktop(rBrowserWindow).ExploreItem(rstrItemObjID)
    Return 0

  End Function

#End Region

#Region "ActionHistory"

  ' **************************************************************************************************
  '
  ' Displays the history of an Existing CI
  '
  ' **************************************************************************************************
  Function DisplayActionHistory(rBrowserWindow As WebBrowserWindow, ByVal rstrItemObjID As String) As Integer

    ' Opens the history view for the item on the window's desktop and always reports 0.
    Call GetDesktop(rBrowserWindow).DisplayHistory(rstrItemObjID)
    Return 0

  End Function

#End Region

#Region "Delete CI"

  ' **************************************************************************************************
  '
  ' Delete CI - Prompt 
  '
  ' **************************************************************************************************
  Sub DeleteCI_Prompt(rBrowserWindow As WebBrowserWindow, rstrCIObjIDToDelete As String, rzReasonInfo As ReasonInfo)

    Dim reasonInfo As ReasonInfo = Nothing
    ' Only the delete form is opened here; this routine itself performs no session call.
    Call Form_Delete.DisplayModal(rBrowserWindow, rstrCIObjIDToDelete, Nothing)

  End Sub

  ' **************************************************************************************************
  '
  ' Delete CI -
  '
  ' **************************************************************************************************
  Function DeleteCI(rBrowserWindow As WebBrowserWindow, rstrCIObjIDToDelete As String, rzReasonInfo As ReasonInfo) As Integer

    Dim nRC As Integer = 0

    ' Pre-delete plugins can block with a code above 4 before the session is asked to delete
    ' anything.
    nRC = gzPlugInManager.CallPluginPreDelete(rBrowserWindow, rstrCIObjIDToDelete, rzReasonInfo)
    If nRC > 4 Then Return nRC

    ' Unlike CreateItem and UpdateItem, the ErrorInfo is local, so errors are shown to the user
    ' here instead of being handed back to the caller.
    Dim rzErr As ErrorInfo = New ErrorInfo
    nRC = gzSession.DeleteCI(rstrCIObjIDToDelete, rzReasonInfo, rzErr)
    If nRC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If nRC > 4 Then Return nRC
    End If

    ' The post-delete hook also runs after a warning. The function then reports 0, because that
    ' warning has already been displayed.
    gzPlugInManager.CallPluginPostDelete(rBrowserWindow, rstrCIObjIDToDelete)

    Return 0

  End Function

  ' **************************************************************************************************
  '
  ' Delete CIs - Request the user to confirm
  '
  ' **************************************************************************************************
  Sub DeleteCIs_Prompt(rBrowserWindow As WebBrowserWindow, rzCIsToDelete As LiveObjects)
    ' Multi-item counterpart of DeleteCI_Prompt, which passes the whole LiveObjects set to the
    ' same form.
    Call Form_Delete.DisplayModal(rBrowserWindow, rzCIsToDelete, Nothing)
  End Sub


#End Region

#Region "Copy CI"

  ' **************************************************************************************************
  '
  ' Creates a new Item 
  '.
  '
  ' **************************************************************************************************
  Function CreateCI(rBrowserWindow As WebBrowserWindow, rstrBucketObjID As String, rstrTypeObjID As String) As Integer

    ' The session supplies a new CI of the given type in the given bucket, and the desktop's
    ' CreateItem receives it with no connected items. Any session result above 4 is reported to
    ' the caller as 8.
    Dim zciNewCI As CIObject = Nothing
    Dim rzErr As New ErrorInfo
    Dim nRC As Integer = gzSession.GetNewCI(rstrTypeObjID, rstrBucketObjID, zciNewCI, rzErr)
    ' The error form is driven by rzErr.RC rather than nRC, so messages appear whenever the
    ' ErrorInfo records a problem.
    If rzErr.RC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
    End If
    If nRC > 4 Then Return 8

    ' Do whatever postprocessing relates to clicking on "New Item", i.e show the item.
    Call GetDesktop(rBrowserWindow).CreateItem(zciNewCI, Nothing)

    Return 0

  End Function

  ' **************************************************************************************************
  '
  ' Create a copy of a CIObject, passed by parameter 1.
  '
  ' **************************************************************************************************
  Function CreateCopiedCI(rBrowserWindow As WebBrowserWindow, rzCIObjectToCopyID As String) As Integer

    Dim zciNewCI As CIObject = Nothing
    Dim rzErr As New ErrorInfo
    Dim nRC As Integer
    Dim rzConnectedItems As LiveObjects = Nothing
    ' rzConnectedItems comes back from the session together with the copy and is passed unchanged
    ' to the desktop. Error display and the conversion of codes above 4 into 8 work as in
    ' CreateCI.
    nRC = gzSession.GetNewCopiedCI(rzCIObjectToCopyID, zciNewCI, True, rzConnectedItems, rzErr)

    If rzErr.RC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
    End If
    If nRC > 4 Then Return 8

    ' Do whatever postprocessing relates to clicking on "New Item", i.e show the item.
    Call GetDesktop(rBrowserWindow).CreateItem(zciNewCI, rzConnectedItems)

    Return 0

  End Function

  ' **************************************************************************************************
  '
  ' Create a new version of a stem.
  '
  ' **************************************************************************************************
  Function CreateCIVersion(rBrowserWindow As WebBrowserWindow, rStemId As String) As Integer

    ' The ID is upper-cased once, so the cache check and both session calls see the same spelling.
    rStemId = rStemId.ToUpper
    Dim rzErr As New ErrorInfo
    Dim nRC As Integer
    Dim rzConnectedItems As LiveObjects = Nothing
    Dim zciNewVersion As CIVersion

    ' Make sure the stem is in the cache
    If Not gzSession.Cache.GetGeneralObjectCache.Exists(rStemId) Then
      Dim rzStemObjSpec As ObjectSpec = Nothing
      nRC = gzSession.GetObjectSpec(rStemId, rzStemObjSpec, rzErr)
      If nRC > 4 Then
        Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
        Return nRC
      End If
    End If

    zciNewVersion = Nothing
    nRC = gzSession.GetNewCIVersion(rStemId, zciNewVersion, True, rzConnectedItems, rzErr)
    If rzErr.RC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
    End If
    ' Unlike CreateCI, this returns the session's own code rather than 8.
    If nRC > 4 Then Return nRC

    Call GetDesktop(rBrowserWindow).CreateItem(zciNewVersion, rzConnectedItems)

    Return 0

  End Function

  ' **************************************************************************************************
  '
  ' Create a new Item, linked to an existing item.
  '
  ' **************************************************************************************************
  Function CreateRelatedCI(rBrowserWindow As WebBrowserWindow, rstrBucketObjID As String, rstrTypeObjID As String, rzValidLinkKey As ValidLinkKey, rstrRelatedCIObjID As String) As Integer

    Dim zciNewCI As CIObject = Nothing
    Dim rzErr As New ErrorInfo
    ' Two steps share one ErrorInfo. First a new CI is obtained, then a link built from the
    ' valid-link key to the related item; the link is attached to the new CI before the desktop
    ' shows it.
    Dim nRC As Integer = gzSession.GetNewCI(rstrTypeObjID, rstrBucketObjID, zciNewCI, rzErr)
    If rzErr.RC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If nRC > 4 Then Return 8
    End If

    Dim zciLink As CILink = Nothing
    ' GetNewCILink receives only the key and the related item's ID. The new CI is joined to the
    ' link on the next line through its LinkSets.
    nRC = gzSession.GetNewCILink(rzValidLinkKey, "", rstrRelatedCIObjID, zciLink, rzErr)
    If rzErr.RC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If nRC > 4 Then Return 8
    End If

    zciNewCI.LinkSets.AddLink(zciLink, False)

    Call GetDesktop(rBrowserWindow).CreateItem(zciNewCI, Nothing)

    Return 0

  End Function


#End Region


#Region "Copy to Clipboard"

  ' ****************************************************************************************************   
  '
  ' Copy the item to weltavel clipboard
  '   
  ' ****************************************************************************************************   
  Function CopyItemsToWeltavelClipboard(rBrowserWindow As WebBrowserWindow, rzLOs As LiveObjects) As Integer

    ' The Weltavel clipboard is emptied first, so each copy replaces the previous contents; this
    ' happens even when the routine later fails.
    gzSession.WeltavelClipboard.EmptyClipboard()

    Dim rzCIs As New LiveObjects
    Dim rzObjsSpecs As New KeyList
    ' Full CI objects are copied directly, while bare ObjectSpecs are only collected as IDs and
    ' added later in one batch. A spec whose ID matches a CI seen earlier in the loop is skipped,
    ' but a CI that comes after its spec does not remove the spec. Objects of any other type are
    ' ignored.
    For Each rzObj As LiveObject In rzLOs
      If TypeOf rzObj Is CIObject Then
        rzCIs.Add(rzObj)
      ElseIf TypeOf rzObj Is ObjectSpec Then
        If rzCIs.Exists(rzObj.ObjectID) = False Then rzObjsSpecs.Add(rzObj.ObjectID)
      End If
    Next

    ' objectSpecs gathers one resolved text line for each copied item. These lines, joined with
    ' CRLF, become the text placed on the browser clipboard.
    Dim objectSpecs As New Strings
    For Each rzCI As CIObject In rzCIs
      gzSession.WeltavelClipboard.Add(rzCI)
      objectSpecs.Add(gzSession.Cache.ResolveObjectReferences(rzCI.ToObjectSpec().ToString))
    Next

    If rzObjsSpecs.Count > 0 Then

      Dim rzErr As ErrorInfo = New ErrorInfo
      ' The spec IDs go in with one call and their own ErrorInfo. A warning is shown, but the copy
      ' continues.
      Dim nRC = gzSession.WeltavelClipboard.Add(rzObjsSpecs, rzErr)
      If nRC > 0 Then
        Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      End If
      ' A failure above 4 undoes the whole copy by emptying the Weltavel clipboard again,
      ' including the CIs already added above. In that case no text reaches the browser clipboard.
      If nRC > 4 Then
        gzSession.WeltavelClipboard.EmptyClipboard()
        Return 8
      End If

      For Each rstrItemObjID As String In rzObjsSpecs
        objectSpecs.Add(gzSession.Cache.ResolveObjectReferences(gzSession.Cache.GetObjectSpec(rstrItemObjID).ToString))
      Next
    End If


    ' A selection of 10 or more objects leaves the recent-items list unchanged. The count is taken
    ' from the input, so objects that were neither CI nor ObjectSpec still count toward it.
    If rzLOs.Count < 10 Then
      gzSession.RecentItemsList.Add(rzLOs.KeyList)
    End If

    'Now start interacting with the system clipboard

    Dim entriesCount = objectSpecs.Count
    ' Adds the plural ending, so 1 gives "1 item copied to clipboard" and 3 gives "3 items copied
    ' to clipboard". The number counts the lines built, which can be lower than the input count
    ' when objects were skipped.
    Dim wordPart = If(entriesCount = 1, "", "s")
    Dim msg = $"{entriesCount} item{wordPart} copied to clipboard"
    rBrowserWindow.CopyToClipboard(msg, objectSpecs.ToStringCRLF)

    Return 0

  End Function


#End Region


  ' **************************************************************************************************
  '
  ' Gets the list of the versions' objspecs for a particular stem or stems.
  '
  ' **************************************************************************************************
  Function Get_VersionsObjectSpecs_ForStem(rstrStemObjID As String, rblnIgnoreItemsInFinalState As Boolean, ByRef rzVersionsObjSpecs As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
    ' Wraps the single stem ID in a one-element KeyList, so the single and batch cases share one
    ' query.
    Return Get_VersionsObjectSpecs_ForStems(New KeyList(rstrStemObjID), rblnIgnoreItemsInFinalState, rzVersionsObjSpecs, rzErr)
  End Function

  ' **************************************************************************************************
  '
  ' Get a list of the versions' object specs of a particular item.
  '
  ' **************************************************************************************************
  Function Get_VersionsObjectSpecs_ForStems(rzStemObjIDs As KeyList, rblnIgnoreItemsInFinalState As Boolean, ByRef rzVersionsObjSpecs As LiveObjects, ByRef rzErr As ErrorInfo) As Integer

    Try

      ' This is assigned before anything that can throw. If building or running the query fails,
      ' the caller therefore holds an empty collection rather than its previous value.
      rzVersionsObjSpecs = New LiveObjects

      ' eqIsIn matches versions whose A$CIVCIID is any of the given stem IDs, so one query covers
      ' all stems. The final-state flag is passed on to the query.
      Dim rzCondition1 = New QueryCondition("FLD:A$CIVCIID", QueryCondition.QueryOperator.eqIsIn, rzStemObjIDs)
      Dim rzCIQuery = New CIQuery(CIObject.CIObjectType.CIVersion, ge_CIDetail.IdentityOnly, ge_CIDetail.basicAttributes, ge_CIDetail.IdentityOnly, rzCondition1, rblnIgnoreItemsInFinalState, False, Nothing, False)
      Dim nRC As Integer = gzSession.Query(rzCIQuery, rzVersionsObjSpecs, rzErr) : If nRC > 4 Then Return nRC
      Return nRC

    Catch ex As Exception

      ' Any exception is turned into a CWG059 error that names the stem IDs, plus a return code of
      ' 8, so callers see the usual return-code contract rather than an exception.
      rzErr.AddError(WeltavelWebGuiError.CWG059(ex, rzStemObjIDs))
      Return 8

    End Try

  End Function

  ' **************************************************************************************************
  '
  ' Gets the object IDs and object specs of the stems of the given versions.
  '
  ' **************************************************************************************************
  Function Get_StemObjectIDs_ForVersion(rzVersionObjIDs As KeyList,
                               ByRef rzStemObjIDs As KeyList,
                                ByRef rzStemObjectSpecToStrings As Strings,
                               ByRef rzErr As ErrorInfo) As Integer

    ' Both outputs are recreated before the query, so after a failure above 4 the caller gets
    ' empty lists rather than old contents.
    rzStemObjIDs = New KeyList
    rzStemObjectSpecToStrings = New Strings
    Dim rzCondition1 = New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eqIsIn, rzVersionObjIDs)
    Dim rzCIQuery = New CIQuery(CIObject.CIObjectType.CIVersion, ge_CIDetail.IdentityOnly, ge_CIDetail.basicAttributes, ge_CIDetail.basicAttributes, rzCondition1, False, False, Nothing, False)

    Dim rzVersionCIs As LiveObjects = Nothing
    Dim nRC As Integer = gzSession.Query(rzCIQuery, rzVersionCIs, rzErr)
    If nRC > 4 Then Return nRC

    ' For each version found, the stem spec is taken from the session cache, and its ID and
    ' resolved text are each added only if not already present. Two versions of the same stem
    ' therefore give one entry in each list.
    For i = 1 To rzVersionCIs.Count
      Dim rzCIVersion As CIVersion = rzVersionCIs.GetCIVersion(i)
      Dim rzStemObjSpec = gzSession.Cache.GetObjectSpec(rzCIVersion.CIStem)
      rzStemObjIDs.AddIfNotPresent(rzStemObjSpec.ObjectID)
      rzStemObjectSpecToStrings.AddIfNotPresent(gzSession.Cache.ResolveObjectReferences(rzStemObjSpec.ToString))
    Next

    Return nRC

  End Function

  ' **************************************************************************************************
  '
  ' Gets the objspecs of a stem based on a rzCIVersionObjSpec.
  '
  ' **************************************************************************************************
  Function Get_StemObjectSpec_ForVersion(rstrVersionObjID As String, ByRef rzStemObjSpec As ObjectSpec, ByRef rzErr As ErrorInfo) As Integer

    ' Single-ID form of the lookup above. An empty result returns 8 without adding anything to
    ' rzErr, so rzErr cannot explain that case.
    Dim rzCondition1 = New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eqEqualTo, rstrVersionObjID)
    Dim rzCIQuery = New CIQuery(CIObject.CIObjectType.CIVersion, ge_CIDetail.IdentityOnly, ge_CIDetail.basicAttributes, ge_CIDetail.basicAttributes, rzCondition1, False, False, Nothing, False)

    Dim rzVersionCIs As LiveObjects = Nothing
    Dim nRC As Integer = gzSession.Query(rzCIQuery, rzVersionCIs, rzErr)
    If nRC > 4 Then Return nRC
    If rzVersionCIs.Count = 0 Then Return 8


    ' Only the first returned version is used to find the stem.
    Dim rzCIVersion As CIVersion = rzVersionCIs.GetCIVersion(1)
    rzStemObjSpec = gzSession.Cache.GetObjectSpec(rzCIVersion.CIStem)

    Return nRC

  End Function


#Region "Connected Items"

  ' ******************************************************************************************************
  '
  ' Gets Connected Items for a particular Parent CI Object ID & Valid Link Combination
  '
  ' ******************************************************************************************************   
  Function Get_CILinksForObjectIDAndValidLink(rstrParentItemObjectID As String,
                                              rzValidLinkKey As ValidLinkKey,
                                              rblnIgnoreItemsInFinalState As Boolean,
                                              ByRef rzCILinkDataCollection As CILinkDataCollection,
                                              ByRef rzErr As ErrorInfo) As Integer

    ' Three AND-ed equality conditions select links whose A$OLKOBJ1ID is the parent, whose
    ' A$OLKVLKID is the key's Id and whose A$OLKDIR equals the key's Direction as text. The stored
    ' direction must therefore use the same spelling that ToString produces.
    Dim condition1 = New QueryCondition("FLD:A$OLKOBJ1ID", QueryCondition.QueryOperator.eqEqualTo, rstrParentItemObjectID)
    Dim condition2 = New QueryCondition("FLD:A$OLKVLKID", QueryCondition.QueryOperator.eqEqualTo, rzValidLinkKey.Id)
    Dim condition3 = New QueryCondition("FLD:A$OLKDIR", QueryCondition.QueryOperator.eqEqualTo, rzValidLinkKey.Direction.ToString)
    Dim rzANDQuery = New QueryAND(condition1, condition2, condition3)
    Dim rzLinkQuery = New CILinkQuery(ge_CILinkDetail.coreAttributes, rzANDQuery, False, rblnIgnoreItemsInFinalState)
    Dim rzConnLOs As LiveObjects = Nothing
    Dim nRC As Integer = gzSession.Query(rzLinkQuery, rzConnLOs, rzErr)
    If nRC > 4 Then Return nRC

    ' The output collection is created only after a successful query. On a failure above 4, the
    ' ByRef argument keeps whatever the caller passed in.
    rzCILinkDataCollection = New CILinkDataCollection
    ' Each result is cast with CType to CILink, so a result of any other type would throw.
    For i = 1 To rzConnLOs.Count
      Dim zciLink As CILink = CType(rzConnLOs.GetLiveObject(i), CILink)
      rzCILinkDataCollection.Add(zciLink)
    Next

    ' A warning code from the query is not passed on, because 0 is returned here.
    Return 0


  End Function

  ''' <summary>
  ''' Builds, but does not run, a CI query whose OR block collects items related to the source IDs.
  ''' These are matches against the nested link query, optionally the sources themselves, and
  ''' optionally the versions of source stems and the stems of source versions.
  ''' </summary>
  Function BuildQueryToGetRelatedItems(rzSourceItemObjectIDs As KeyList,
                                       rblnIncludeStemAndVersionsForVersionsAndStems As Boolean,
                                       rblnIncludeSourceInTarget As Boolean) As CIQuery
    'Getting the stems from the CIV's is expensive, testing purposes

    Dim rzOrBlock As New QueryOR
    ' anyCIType lets the result mix items, stems and versions in one list.
    Dim rzQueryCIForTargets = New CIQuery(CIObject.CIObjectType.anyCIType,
                                          ge_CIDetail.IdentityOnly,
                                          ge_CIDetail.IdentityOnly,
                                          ge_CIDetail.basicAttributes,
                                          rzOrBlock,
                                          False,
                                          False,
                                          Nothing,
                                          False)

    Dim rzConditionLinks = New QueryCondition("FLD:A$OLKOBJ1ID",
                                              QueryCondition.QueryOperator.eqIsIn,
                                              rzSourceItemObjectIDs)

    Dim rzLinkQuery = New CILinkQuery(ge_CILinkDetail.idOnly,
                                      rzConditionLinks,
                                      False,
                                      False)

    ' The link query on A$OLKOBJ1ID is passed as the IN source for A$CIOBJID, in place of a fixed
    ' ID list.
    rzOrBlock.QueryBlocks.Add(New QueryCondition("FLD:A$CIOBJID",
                                               QueryCondition.QueryOperator.eqIsIn,
                                               rzLinkQuery))

    If rblnIncludeSourceInTarget Then

      Dim rzConditionAddFrom = New QueryCondition("FLD:A$CIOBJID",
                                                QueryCondition.QueryOperator.eqIsIn,
                                                rzSourceItemObjectIDs)

      rzOrBlock.QueryBlocks.Add(rzConditionAddFrom)

    End If

    ' Source IDs are sorted by prefix: "CIS:" IDs feed a condition on A$CIVCIID and "CIV:" IDs
    ' feed a QueryStemsOfVersions block. IDs with neither prefix add nothing here, and an empty
    ' list adds no block at all.
    If rblnIncludeStemAndVersionsForVersionsAndStems = True Then

      Dim zlStemObjectIDs = New KeyList
      Dim zlVersionObjectIDs = New KeyList
      For Each rstrItemObjectID As String In rzSourceItemObjectIDs
        ' StartsWith with a plain string is case-sensitive, so a lower-case "cis:" prefix is not
        ' recognised.
        If rstrItemObjectID.StartsWith("CIS:") Then
          zlStemObjectIDs.AddIfNotPresent(rstrItemObjectID)
        End If
        If rstrItemObjectID.StartsWith("CIV:") Then
          zlVersionObjectIDs.AddIfNotPresent(rstrItemObjectID)

        End If
      Next

      ' "SELECT * FROM aaa WHERE BBB IN (SELECT CCC FROM DDD WHERE (a sub-query...you get the drift)"

      If zlStemObjectIDs.Count > 0 Then
        rzOrBlock.QueryBlocks.Add(New QueryCondition("FLD:A$CIVCIID",
                                                   QueryCondition.QueryOperator.eqIsIn,
                                                   zlStemObjectIDs))
      End If

      If zlVersionObjectIDs.Count > 0 Then
        Dim rzStemsOfVersQuery = New QueryStemsOfVersions(zlVersionObjectIDs)
        rzOrBlock.QueryBlocks.Add(rzStemsOfVersQuery)
      End If

    End If

    Return rzQueryCIForTargets

  End Function

  Sub ListItemsRelatedTo(rBrowserWindow As WebBrowserWindow,
                         rzItemList As KeyList,
                         rstrTitle As String)

    ' An empty selection shows nothing and leaves the recent list unchanged.
    If rzItemList.Count = 0 Then Exit Sub


    ' Passing True for both flags asks for the sources themselves and their stem/version
    ' counterparts, so the list shows the selection alongside what it relates to.
    Dim rzCIQuery As CIQuery = BuildQueryToGetRelatedItems(rzItemList, True, True)
    ' The final-state filter takes the value of IsHideItemsInFinalState at the moment of the call,
    ' replacing the False the builder set.
    rzCIQuery.IgnoreItemsInFinalState = IsHideItemsInFinalState


    GetDesktop(rBrowserWindow).DisplayItemList(rzCIQuery, $"Items related to {rstrTitle}")
    ' The selection is recorded as recent only after the list has been handed to the desktop.
    gzSession.RecentItemsList.Add(rzItemList)

  End Sub


#End Region

  ''' <summary>
  ''' Shows the versions of the given stems as a list titled "Versions of ...". Warnings are shown
  ''' and the list is still displayed; a failure above 4 shows the error and stops there.
  ''' </summary>
  Sub ListVersionsOfStem(rBrowserWindow As WebBrowserWindow, rzStemIDs As KeyList, rstrTitle As String, rblnIgnoreItemsInFinalState As Boolean)

    If rzStemIDs.Count = 0 Then Exit Sub

    Dim rzErr As ErrorInfo
    Dim nRC As Integer = 0
    Dim rzVersionsObjSpecs As LiveObjects = Nothing
    rzErr = New ErrorInfo
    nRC = Get_VersionsObjectSpecs_ForStems(rzStemIDs, rblnIgnoreItemsInFinalState, rzVersionsObjSpecs, rzErr)
    If nRC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If nRC > 4 Then Exit Sub
    End If

    ' Unlike ListItemsRelatedTo, which passes the query object, this passes the IDs that have
    ' already been found.
    GetDesktop(rBrowserWindow).DisplayItemList(rzVersionsObjSpecs.KeyList, $"Versions of {rstrTitle}")


  End Sub
  ''' <summary>
  ''' Resolves the versions to their distinct stems and opens each stem in its own tab through
  ''' DisplayCI. Nothing is passed for the text list, because only the IDs are needed.
  ''' </summary>
  Sub DisplayStemsOfVersions(rBrowserWindow As WebBrowserWindow, rzVersionIDs As KeyList)
    If rzVersionIDs.Count = 0 Then Exit Sub

    Dim rzErr As ErrorInfo
    Dim nRC As Integer = 0

    Dim rzStemIDs As KeyList = Nothing
    rzErr = New ErrorInfo
    nRC = Get_StemObjectIDs_ForVersion(rzVersionIDs, rzStemIDs, Nothing, rzErr)

    If nRC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If nRC > 4 Then Exit Sub
    End If
    For Each rstrItemObjID As String In rzStemIDs
      WeltavelCommonFunctions.DisplayCI(rBrowserWindow, rstrItemObjID)
    Next

  End Sub

  ''' <summary>
  ''' Returns a new collection of links ordered by sort keys compared case-sensitively. Each key is
  ''' the target's resolved display text followed by its object ID, so targets with the same text,
  ''' such as two named "Server A", still get distinct keys and are told apart by ID.
  ''' </summary>
  Function SortCILinkDataCollection(rzCILinkDataCollection As CILinkDataCollection) As CILinkDataCollection

    Dim rzKeyedCollection = New KeyedCollection

    Dim rzCILinkData As CILinkData
    For Each rzCILinkData In rzCILinkDataCollection
      Dim rzWeltavelObject As WeltavelObject = gzSession.Cache.GetWeltavelObject(rzCILinkData.CILink.TargetObjectID)
      Dim rstrTargetName = gzSession.Cache.ResolveObjectReferences(rzWeltavelObject.ToString)

      rzKeyedCollection.Add(rzCILinkData, rstrTargetName & rzCILinkData.CILink.TargetObjectID)
    Next

    rzKeyedCollection.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.CaseSensitive, False)
    ' Assigning to the function name sets the return value. The loop then adds each sorted entry's
    ' CILink to that collection.
    SortCILinkDataCollection = New CILinkDataCollection
    For i As Integer = 1 To rzKeyedCollection.Count
      Dim zciLink As CILink = CType(rzKeyedCollection(i), CILinkData).CILink
      SortCILinkDataCollection.Add(zciLink)
    Next

  End Function

#Region "Temporary File Name Routines"

  Public Function GetWeltavelTempFileName(rFileNamePrefix As String,
                                    rExtension As String) As String
    ' An empty prefix is replaced by "WeltavelTemp" before illegal characters are removed. A prefix
    ' made only of illegal characters therefore ends up empty rather than taking the default.
    Dim rstrFileName As String = rFileNamePrefix
    If rstrFileName = "" Then rstrFileName = "WeltavelTemp"
    rstrFileName = RemoveIllegalFileNameChars(rstrFileName, "", False)
    ' The Now function fetches local time
    rstrFileName = rstrFileName & " " & Now.ToString("yyyy-MM-dd HH-mm-ss") & "-" & Now.Millisecond & "." & rExtension.TrimStart("."c)
    ' The result is the cleaned prefix, a space, the local time, a hyphen and the unpadded
    ' milliseconds, then the extension with its leading dots removed. For example, prefix
    ' "Report", extension ".csv" and a time of 14:05:09.042 give "Report yyyy-MM-dd
    ' 14-05-09-42.csv".
    Return rstrFileName
  End Function

  Public Function RemoveIllegalFileNameChars(rstrFileName As String,
                                           rstrReplaceChar As String,
                                           rblnPreserveSlashAsSubDirIndicator As Boolean) As String

    ' Passes all three arguments unchanged to FileOperations.RemoveIllegalFileNameChars.
    Return FileOperations.RemoveIllegalFileNameChars(rstrFileName, rstrReplaceChar, rblnPreserveSlashAsSubDirIndicator)
  End Function

#End Region

#Region "Settings"

  ''' <summary>
  ''' Each settings wrapper checks gzSession, not gzSettings, before use. With no session, setters
  ''' do nothing and getters return the supplied default.
  ''' </summary>
  Public Sub Settings_SetBoolean(rstrKey As String, rblnValue As Boolean)
    If gzSession Is Nothing Then Exit Sub
    gzSettings.SetBoolean(rstrKey, rblnValue)
  End Sub

  Public Sub Settings_SetString(rstrKey As String, rstrValue As String)
    If gzSession Is Nothing Then Exit Sub
    gzSettings.SetString(rstrKey, rstrValue)
  End Sub

  Public Sub Settings_SetInteger(rstrKey As String, rintValue As Integer)
    If gzSession Is Nothing Then Exit Sub
    gzSettings.SetInteger(rstrKey, rintValue)
  End Sub

  Public Function Settings_GetInteger(rstrKey As String, rintDefault As Integer) As Integer
    If gzSession Is Nothing Then Return rintDefault
    Return gzSettings.GetInteger(rstrKey, rintDefault)
  End Function

  Public Function Settings_GetString(rstrKey As String, rstrDefault As String) As String
    If gzSession Is Nothing Then Return rstrDefault
    Return gzSettings.GetString(rstrKey, rstrDefault)
  End Function

  Public Function Settings_GetBoolean(rstrKey As String, rblnDefault As Boolean) As Boolean
    If gzSession Is Nothing Then Return rblnDefault
    Return gzSettings.GetBoolean(rstrKey, rblnDefault)
  End Function

#End Region

#Region "Query CRUD"

  ' ******************************************************************************************************
  '
  ' Display the specified PublishableItem (UserQuery or Dashboard):  Get it into the cache, if it's not there
  ' already, determine if it's a UserQuery or Dashboard, and display it, either in Edit or Run mode.
  '
  ' Since more than one menu item or control can call this, make sure it's ready for then.
  ' 
  ' ******************************************************************************************************
  Public Sub DisplayPublishableItem(rBrowserWindow As WebBrowserWindow, rstrObjectId As String, reMode As PublishableItemDisplayMode)

    Dim rzErr As New ErrorInfo
    Dim rzPublishableItem As PublishableItem = Nothing
    ' Make sure we have the most recent version:
    Dim nRC As Integer = gzSession.GetPublishableItem(rstrObjectId, rzPublishableItem, rzErr)
    If nRC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If nRC > 4 Then Exit Sub
    End If

    ' Select Case True runs the first Case whose TypeOf test succeeds. If the fetch left
    ' rzPublishableItem as Nothing after a warning, neither test matches and nothing is shown.
    Select Case True
      Case TypeOf rzPublishableItem Is UserQuery
        ' No need to worry about DashboardMode, just display the saved UserQuery.
        GetDesktop(rBrowserWindow).DisplayQuery(DirectCast(rzPublishableItem, UserQuery), reMode)

      Case TypeOf rzPublishableItem Is Dashboard
        Select Case reMode
          Case PublishableItemDisplayMode.Edit

          Case PublishableItemDisplayMode.Run

        End Select

    End Select


  End Sub

  ' ******************************************************************************************************
  '
  ' Purge the UserQuery or Dashboard.
  ' 
  ' ******************************************************************************************************
  Public Sub DeletePublishableItem(rBrowserWindow As WebBrowserWindow, rstrObjectId As String)
    Dim rzErr As New ErrorInfo

    ' Nothing is passed as the second argument. Errors are shown to the user, and the caller gets
    ' no indication of whether the purge succeeded.
    Dim nRC As Integer = gzSession.DeletePublishableItem(rstrObjectId, Nothing, rzErr)
    If nRC > 0 Then
      Call Form_ErrorDisplay.DisplayModal(rBrowserWindow, rzErr)
      If nRC > 4 Then Return
    End If

  End Sub

  ''' <summary>
  ''' Reads SYSLastUpdated from the table reference the session gives for "SYS" and converts the
  ''' first row's value to local time. An empty table, or a value CDate cannot convert such as
  ''' DBNull, gives DateTime.MinValue, while errors raised by Fill are not caught. ToLocalTime
  ''' treats a value of unspecified kind as UTC.
  ''' </summary>
  Public Function GetWhenReportingDbLastUpdated(rzReportingDbConnection As SqlConnection) As Date
    Dim rzDT As System.Data.DataTable = New System.Data.DataTable("LastUpdated")
    ' Fill opens the connection if it is closed and restores its earlier state afterwards. The
    ' Using block disposes only the adapter, not the connection.
    Using rzDA As SqlDataAdapter = New SqlDataAdapter("SELECT SYSLastUpdated FROM " & gzSession.WeltavelDb.ReportingDb.GetTableRef("SYS"), rzReportingDbConnection)
      rzDA.Fill(rzDT)
    End Using
    If rzDT.Rows.Count < 1 Then Return DateTime.MinValue
    Try
      Return CDate(rzDT.Rows(0)(0)).ToLocalTime
    Catch ex As Exception
      Return DateTime.MinValue
    End Try
  End Function

#End Region

#Region "Promote Submenu Contents"

  Sub LoadPromoteSubmenu(rBrowserWindow As WebBrowserWindow, rzMenuItemToAddTo As WebMenuItem, rzCI As ObjectSpec)

    ' Existing entries are cleared first, so each call rebuilds the submenu from the current
    ' transitions instead of appending to it.
    rzMenuItemToAddTo.SubMenu.Items.Clear(True)
    ' Valid transitions depend on the CI's type, its current status and whether the session is in
    ' elevated admin mode, so the same item can offer more targets in that mode.
    Dim rzLifeCycleTransitions As LifeCycleTransitionCollection = gzSession.Cache.GetValidTransitions(rzCI.CIType, rzCI.Status, gzSession.IsElevatedAdminMode)
    If rzLifeCycleTransitions.Count = 0 Then
      ' With no transitions, a single disabled entry explains that there is nothing to promote to,
      ' so the submenu is not left empty.
      Dim menuItem = New WebMenuItem(rBrowserWindow, "There is no further state to promote to", False, Nothing, "", "", "")
      menuItem.Enabled = False
      rzMenuItemToAddTo.SubMenu.Items.Add(menuItem)
    Else

      For i As Integer = 1 To rzLifeCycleTransitions.Count
        Dim rzLifeCycleTransition As LifeCycleTransition = rzLifeCycleTransitions.Item(i)
        Dim rzStatus As Status = gzSession.Cache.Statuses.Item(rzLifeCycleTransition.ToStatusObjectID)
        ' Each entry uses the target status's name as its caption and carries the status's
        ' ObjectID. The status is looked up in the cache by ToStatusObjectID, and transitions
        ' flagged IsNormal are shown in bold.
        Dim rzMenuItemPromote As New MenuItem_PromoteCI(rBrowserWindow, rzStatus.Name, rzStatus.ObjectID)
        rzMenuItemPromote.Bold = rzLifeCycleTransition.IsNormal
        rzMenuItemToAddTo.SubMenu.Items.Add(rzMenuItemPromote)
      Next
    End If

  End Sub


#End Region


End Module
