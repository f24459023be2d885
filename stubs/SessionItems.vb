' Part of the stand-in for the Weltavel servers and their client library: the session's item, link and version calls.
Imports ZalvaRen.Weltavel.Common

Namespace ZalvaRen.Weltavel.UI

    Partial Public Class Session

        Private Const VLK_HISTORY As String = "VLK:$HISTORY"

#Region " Reads "

        ''' <summary>
        ''' Reads one item (CI, stem or version) at a detail level; with rblnIncludeLinkedItems the
        ''' items it links to come back in rzLinkedItems. rblnIgnoreItemsInFinalState leaves links to
        ''' items in a final status out of the link sets.
        ''' </summary>
        Public Function GetCI(ByVal rstrObjID As String, ByRef rzCI As CIObject, ByRef rzErr As ErrorInfo, ByVal reDetail As ge_CIDetail, ByVal rblnIncludeLinkedItems As Boolean, ByVal rblnIgnoreItemsInFinalState As Boolean, ByRef rzLinkedItems As LiveObjects) As Integer
            Return ReadCI(rstrObjID, rzCI, rzErr, reDetail, rblnIncludeLinkedItems, rblnIgnoreItemsInFinalState, rzLinkedItems, False)
        End Function

        ''' <summary>
        ''' As GetCI, for editing: fails while another session has the item out for update, and
        ''' locks it for this session until it is saved or deleted (or the session logs out).
        ''' </summary>
        Public Function GetCIForUpdate(ByVal rstrObjID As String, ByRef rzCI As CIObject, ByRef rzErr As ErrorInfo, ByVal reDetail As ge_CIDetail, ByVal rblnIncludeLinkedItems As Boolean, ByVal rblnIgnoreItemsInFinalState As Boolean, ByRef rzLinkedItems As LiveObjects) As Integer
            Return ReadCI(rstrObjID, rzCI, rzErr, reDetail, rblnIncludeLinkedItems, rblnIgnoreItemsInFinalState, rzLinkedItems, True)
        End Function

        Private Function ReadCI(ByVal rstrObjID As String, ByRef rzCI As CIObject, ByRef rzErr As ErrorInfo, ByVal reDetail As ge_CIDetail, ByVal rblnIncludeLinkedItems As Boolean, ByVal rblnIgnoreItemsInFinalState As Boolean, ByRef rzLinkedItems As LiveObjects, ByVal rblnForUpdate As Boolean) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001(If(rblnForUpdate, "GetCIForUpdate", "GetCI")))
            Try
                SyncLock Store.SyncRoot
                    If reDetail < ge_CIDetail.basicAttributes Then reDetail = ge_CIDetail.basicAttributes
                    Dim lzItem As CIObject = TryCast(ReadItem(rstrObjID, reDetail, rblnIgnoreItemsInFinalState), CIObject)
                    If lzItem Is Nothing Then Return AddItemError(lintRC, rzErr, ErrNotFound(rstrObjID))
                    If rblnForUpdate Then
                        If Not CanWrite() Then Return AddItemError(lintRC, rzErr, ErrReadOnlyUser())
                        Dim lstrHolder As String = ""
                        If Not Store.TryLock(lzItem.ObjectID, SessionID, User.ObjectID, lstrHolder) Then Return AddItemError(lintRC, rzErr, ErrLocked(lzItem, lstrHolder))
                    End If
                    rzCI = lzItem
                    If rblnIncludeLinkedItems Then rzLinkedItems = ReadLinkedItems(lzItem, rblnIgnoreItemsInFinalState)
                End SyncLock
                Return lintRC
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
        End Function

        ''' <summary>
        ''' Reads one link (seen from its source).
        ''' </summary>
        Public Function GetCILink(ByVal rstrLinkObjID As String, ByRef rzCILink As CILink, ByRef rzErr As ErrorInfo) As Integer
            Return ReadOne("GetCILink", rstrLinkObjID, ge_CIDetail.allAttributes, rzCILink, rzErr)
        End Function

        ''' <summary>
        ''' The identity (type, kind, status, display text) of an item.
        ''' </summary>
        Public Function GetObjectSpec(ByVal rstrObjID As String, ByRef rzObjectSpec As ObjectSpec, ByRef rzErr As ErrorInfo) As Integer
            Return ReadOne("GetObjectSpec", rstrObjID, ge_CIDetail.IdentityOnly, rzObjectSpec, rzErr)
        End Function

        ''' <summary>
        ''' Reads one object at a detail level as a T (the call rstrCall of GetCILink, GetObjectSpec); not found when
        ''' there is none the user may read, or it is no T.
        ''' </summary>
        Private Function ReadOne(Of T As LiveObject)(ByVal rstrCall As String, ByVal rstrObjID As String, ByVal reDetail As ge_CIDetail, ByRef rzObject As T, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001(rstrCall))
            Try
                SyncLock Store.SyncRoot
                    Dim lzObject As T = TryCast(ReadItem(rstrObjID, reDetail, False), T)
                    If lzObject Is Nothing Then Return AddItemError(lintRC, rzErr, ErrNotFound(rstrObjID))
                    rzObject = lzObject
                End SyncLock
                Return lintRC
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
        End Function

        ''' <summary>
        ''' Reads several items, each kind at its own detail level (CIs, versions, stems); IDs that are
        ''' not item IDs are passed over, and IDs that do not exist or may not be read give a warning.
        ''' rzLinkedItems, when given, also receives the items the read items link to.
        ''' </summary>
        Public Function GetItems(ByVal rzObjIDs As KeyList, ByVal reCIDetail As ge_CIDetail, ByVal reCIVDetail As ge_CIDetail, ByVal reStemDetail As ge_CIDetail, ByRef rzItems As LiveObjects, ByVal rzLinkedItems As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("GetItems"))
            Try
                SyncLock Store.SyncRoot
                    rzItems = New LiveObjects
                    For Each lstrID As String In rzObjIDs
                        Dim leDetail As ge_CIDetail = reCIDetail
                        Select Case CIObject.KindOfID(lstrID)
                            Case CIObject.CIObjectType.None : Continue For
                            Case CIObject.CIObjectType.CIVersion : leDetail = reCIVDetail
                            Case CIObject.CIObjectType.CIStem : leDetail = reStemDetail
                        End Select
                        Dim lzItem As LiveObject = ReadItem(lstrID, leDetail, False)
                        If lzItem Is Nothing Then
                            AddItemError(lintRC, rzErr, ErrNotFound(lstrID, WeltavelError.RC_Warning))
                            Continue For
                        End If
                        rzItems.Add(lzItem)
                        If rzLinkedItems IsNot Nothing AndAlso TypeOf lzItem Is CIObject Then rzLinkedItems.Add(ReadLinkedItems(DirectCast(lzItem, CIObject), False))
                    Next
                End SyncLock
                Return lintRC
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
        End Function

        ''' <summary>
        ''' The valid link keys (key text) under which the item has links.
        ''' </summary>
        Public Function GetCILinkTypes(ByVal rstrCIObjID As String, ByRef rzLinkTypes As Strings, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("GetCILinkTypes"))
            Try
                SyncLock Store.SyncRoot
                    If Not IsReadPermitted(rstrCIObjID) Then Return AddItemError(lintRC, rzErr, ErrNotFound(rstrCIObjID))
                    rzLinkTypes = New Strings
                    For Each lzLink As CILink In Store.GetLinksFrom(rstrCIObjID)
                        If IsReadPermitted(lzLink.TargetObjectID) Then rzLinkTypes.AddIfNotPresent(lzLink.ValidLinkKey.ToString)
                    Next
                End SyncLock
                Return lintRC
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
        End Function

        ''' <summary>
        ''' A copy of a stored item or link as this user may see it; Nothing when it does not exist or
        ''' the user may not read it. Items: IdentityOnly gives an ObjectSpec, any other level a CIObject
        ''' with all the fields of its type (empty where none is stored), with its link sets from SimpleWithFields up (rblnIgnoreItemsInFinalState:
        ''' without links to items in a final status). Used by the queries too.
        ''' </summary>
        Friend Function ReadItem(ByVal rstrObjectID As String, ByVal reDetail As ge_CIDetail, ByVal rblnIgnoreItemsInFinalState As Boolean) As LiveObject
            Dim lzStored As LiveObject = Nothing
            If rstrObjectID Is Nothing OrElse Not Store.Objects.TryGetValue(rstrObjectID, lzStored) OrElse Not IsReadPermitted(lzStored) Then Return Nothing
            If TypeOf lzStored Is CILink Then Return DirectCast(lzStored, CILink).Copy(UserAccess)
            Dim lzItem As CIObject = DirectCast(lzStored, CIObject)
            If reDetail = ge_CIDetail.IdentityOnly Then Return lzItem.ToObjectSpec
            Dim lzCopy As CIObject = lzItem.CopyFields(UserAccess)
            If Cache.CITypes.Exists(lzCopy.CIType) Then
                For Each lzDef As FieldDef In lzCopy.GetFieldDefs(Cache.CITypes(lzCopy.CIType))
                    If Not lzCopy.Fields.Exists(lzDef.ID) Then lzCopy.Fields.Add(New FieldData(lzDef.ID, "", If(CIObject.IsSystemReadOnlyField(lzDef.ID), ge_AccessLevel.ReadOnly, UserAccess), Nothing))
                Next
            End If
            If reDetail >= ge_CIDetail.SimpleWithFields Then FillLinkSets(lzCopy, rblnIgnoreItemsInFinalState)
            Return lzCopy
        End Function

        ''' <summary>
        ''' True when the user may read the item (its bucket and item type) or link (both ends).
        ''' </summary>
        Friend Function IsReadPermitted(ByVal rstrObjectID As String) As Boolean
            Dim lzStored As LiveObject = Nothing
            Return rstrObjectID IsNot Nothing AndAlso Store.Objects.TryGetValue(rstrObjectID, lzStored) AndAlso IsReadPermitted(lzStored)
        End Function

        Private Function IsReadPermitted(ByVal rzStored As LiveObject) As Boolean
            If TypeOf rzStored Is CILink Then
                Dim lzLink As CILink = DirectCast(rzStored, CILink)
                Return IsReadPermitted(lzLink.SourceObjectID) AndAlso IsReadPermitted(lzLink.TargetObjectID)
            End If
            Dim lzItem As CIObject = DirectCast(rzStored, CIObject)
            Return ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(lzItem.CIBucket) AndAlso ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(lzItem.CIType)
        End Function

        ''' <summary>
        ''' The stored item (CI, stem or version) itself when it exists and the user may read it, else Nothing.
        ''' </summary>
        Private Function GetReadableItem(ByVal rstrObjectID As String) As CIObject
            If Not IsReadPermitted(rstrObjectID) Then Return Nothing
            Return TryCast(Store.Objects(rstrObjectID), CIObject)
        End Function

        ''' <summary>
        ''' The items an item links to (at SimpleWithFields), readable ones only.
        ''' </summary>
        Private Function ReadLinkedItems(ByVal rzItem As CIObject, ByVal rblnIgnoreItemsInFinalState As Boolean) As LiveObjects
            Dim lzLinked As New LiveObjects
            For Each lzSet As LinkSet In rzItem.LinkSets
                For Each lstrTarget As String In lzSet.GetTargetIds
                    If lzLinked.Exists(lstrTarget) Then Continue For
                    Dim lzTarget As LiveObject = ReadItem(lstrTarget, ge_CIDetail.SimpleWithFields, rblnIgnoreItemsInFinalState)
                    If lzTarget IsNot Nothing Then lzLinked.Add(lzTarget)
                Next
            Next
            Return lzLinked
        End Function

        ''' <summary>
        ''' Gives an item a link set for every valid link key that applies to it and fills them with its
        ''' stored links to items the user may read.
        ''' </summary>
        Private Sub FillLinkSets(ByVal rzItem As CIObject, ByVal rblnIgnoreItemsInFinalState As Boolean)
            For Each lzKey As ValidLinkKey In GetApplicableLinkKeys(rzItem)
                rzItem.LinkSets.Add(New LinkSet(lzKey, UserAccess, rblnIgnoreItemsInFinalState))
            Next
            For Each lzLink As CILink In Store.GetLinksFrom(rzItem.ObjectID)
                If Not IsReadPermitted(lzLink.TargetObjectID) Then Continue For
                If rblnIgnoreItemsInFinalState AndAlso Store.IsInFinalState(lzLink.TargetObjectID) Then Continue For
                If Not rzItem.LinkSets.Exists(lzLink.ValidLinkKey) Then rzItem.LinkSets.Add(New LinkSet(lzLink.ValidLinkKey, UserAccess, rblnIgnoreItemsInFinalState))
                rzItem.LinkSets.AddLink(lzLink, True)
            Next
        End Sub

        ''' <summary>
        ''' The valid link keys whose source part (in the key's direction) accepts the item: its type or
        ''' an ancestor, and its kind.
        ''' </summary>
        Private Function GetApplicableLinkKeys(ByVal rzItem As CIObject) As List(Of ValidLinkKey)
            Dim lzKeys As New List(Of ValidLinkKey)
            Dim lzLineage As KeyList = Cache.CITypes.GetAncestors(rzItem.CIType)
            For Each lzValidLink As ValidLink In Cache.ValidLinks
                For Each leDirection As ValidLink.Direction In {ValidLink.Direction.Forward, ValidLink.Direction.Backward}
                    If PartAccepts(lzValidLink.SourcePart(leDirection), lzLineage, rzItem.ObjType, "", False) Then lzKeys.Add(New ValidLinkKey(lzValidLink.ObjectID, leDirection))
                Next
            Next
            Return lzKeys
        End Function

        ''' <summary>
        ''' True when one of the part's criteria takes an item of the type lineage and kind (and, when
        ''' rblnCheckStatus, status: an empty status list takes any).
        ''' </summary>
        Private Shared Function PartAccepts(ByVal rzPart As ValidLinkPart, ByVal rzLineage As KeyList, ByVal reKind As CIObject.CIObjectType, ByVal rstrStatus As String, ByVal rblnCheckStatus As Boolean) As Boolean
            For Each lzCriteria As ValidTypeCriteria In rzPart.ValidLinkTypes
                If Not rzLineage.Contains(lzCriteria.CITypeID) Then Continue For
                If (CInt(lzCriteria.CIObjType) And CInt(reKind)) = 0 Then Continue For
                If rblnCheckStatus AndAlso lzCriteria.ValidStatusList.Count > 0 AndAlso Not lzCriteria.ValidStatusList.Contains(rstrStatus) Then Continue For
                Return True
            Next
            Return False
        End Function

#End Region

#Region " New objects "

        ''' <summary>
        ''' An unsaved item of a type in a bucket (a stem for versionable types) with the fields of the
        ''' type, its lifecycle's initial status, the user as owner and empty link sets.
        ''' </summary>
        Public Function GetNewCI(ByVal rstrItemTypeID As String, ByVal rstrBucketID As String, ByRef rzNewCI As CIObject, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("GetNewCI"))
            Try
                SyncLock Store.SyncRoot
                    If Not CanWrite() Then Return AddItemError(lintRC, rzErr, ErrReadOnlyUser())
                    ' IDs are matched without case (routes carry them lower-cased) and kept in their stored form.
                    If Cache.Buckets.Exists(rstrBucketID) Then rstrBucketID = Cache.Buckets(rstrBucketID).ObjectID
                    If Not Cache.CITypes.Exists(rstrItemTypeID) OrElse Not Cache.CITypes(rstrItemTypeID).IsCreatable Then Return AddItemError(lintRC, rzErr, ErrNotCreatable(rstrItemTypeID))
                    ' IDs match in any case (a create address comes back lower-cased); the item keeps the stored forms.
                    rstrItemTypeID = Cache.CITypes(rstrItemTypeID).ObjectID
                    If Cache.Buckets.Exists(rstrBucketID) Then rstrBucketID = Cache.Buckets(rstrBucketID).ObjectID
                    If Not IsBucketValid(rstrBucketID, rstrItemTypeID) Then Return AddItemError(lintRC, rzErr, ErrBucket(rstrBucketID, rstrItemTypeID))
                    Dim lzType As ItemType = Cache.CITypes(rstrItemTypeID)
                    Dim lzItem As CIObject = NewItem(If(lzType.IsVersionable, CIObject.CIObjectType.CIStem, CIObject.CIObjectType.NonVersionable), lzType, rstrBucketID)
                    FillLinkSets(lzItem, False)
                    rzNewCI = lzItem
                End SyncLock
                Return lintRC
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
        End Function

        ''' <summary>
        ''' An unsaved new version of a stem (or of a given version's stem): the fields of the latest
        ''' version, the next version name, the initial status, a history link to the latest version and
        ''' (rblnCopyLinks) copies of its other links; rzConnectedItems receives the linked items.
        ''' </summary>
        Public Function GetNewCIVersion(ByVal rstrStemID As String, ByRef rzNewVersion As CIVersion, ByVal rblnCopyLinks As Boolean, ByRef rzConnectedItems As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("GetNewCIVersion"))
            Try
                SyncLock Store.SyncRoot
                    If Not CanWrite() Then Return AddItemError(lintRC, rzErr, ErrReadOnlyUser())
                    ' Given a version, the new version goes on that version's stem.
                    Dim lzGiven As CIObject = GetReadableItem(rstrStemID)
                    If TypeOf lzGiven Is CIVersion Then lzGiven = GetReadableItem(DirectCast(lzGiven, CIVersion).CIStem)
                    Dim lzStem As CIStem = TryCast(lzGiven, CIStem)
                    If lzStem Is Nothing OrElse lzStem.ObjType <> CIObject.CIObjectType.CIStem Then Return AddItemError(lintRC, rzErr, ErrNotFound(rstrStemID))
                    Dim lzType As ItemType = Cache.CITypes(lzStem.CIType)
                    Dim lzVersions As List(Of CIVersion) = Store.GetVersions(lzStem.ObjectID)
                    Dim lzLatest As CIVersion = lzVersions.LastOrDefault
                    Dim lzVersion As CIVersion = DirectCast(NewItem(CIObject.CIObjectType.CIVersion, lzType, If(lzLatest IsNot Nothing, lzLatest.CIBucket, lzStem.CIBucket)), CIVersion)
                    lzVersion.Fields(CIObject.FLD_STEM).Value = lzStem.ObjectID
                    lzVersion.Fields(CIObject.FLD_VERSIONNAME).Value = NextVersionName(lzVersions)
                    FillLinkSets(lzVersion, False)
                    If lzLatest IsNot Nothing Then
                        CopyUserFields(lzLatest, lzVersion)
                        If rblnCopyLinks Then CopyLinks(lzLatest, lzVersion)
                        If Cache.ValidLinks.Exists(VLK_HISTORY) Then
                            lzVersion.LinkSets.AddLink(NewLink(New ValidLinkKey(VLK_HISTORY, ValidLink.Direction.Forward), "", lzLatest.ObjectID), False)
                        End If
                    End If
                    AcceptFieldValues(lzVersion)
                    rzConnectedItems = ReadLinkedItems(lzVersion, False)
                    rzNewVersion = lzVersion
                End SyncLock
                Return lintRC
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
        End Function

        ''' <summary>
        ''' An unsaved copy of a CI or stem: its fields (initial status, the "[ME]" owner) and, with
        ''' rblnCopyLinks, copies of its links; rzConnectedItems receives the linked items.
        ''' </summary>
        Public Function GetNewCopiedCI(ByVal rstrCIObjIDToCopy As String, ByRef rzNewCI As CIObject, ByVal rblnCopyLinks As Boolean, ByRef rzConnectedItems As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("GetNewCopiedCI"))
            Try
                SyncLock Store.SyncRoot
                    If Not CanWrite() Then Return AddItemError(lintRC, rzErr, ErrReadOnlyUser())
                    Dim lzSource As CIObject = GetReadableItem(rstrCIObjIDToCopy)
                    If lzSource Is Nothing Then Return AddItemError(lintRC, rzErr, ErrNotFound(rstrCIObjIDToCopy))
                    If lzSource.ObjType = CIObject.CIObjectType.CIVersion Then Return AddItemError(lintRC, rzErr, New WeltavelError("CIS022E", "A version cannot be copied; create a new version of its item instead", rstrCIObjIDToCopy, WeltavelError.RC_Error, 0))
                    If Not Cache.CITypes(lzSource.CIType).IsCreatable Then Return AddItemError(lintRC, rzErr, ErrNotCreatable(lzSource.CIType))
                    Dim lzCopy As CIObject = NewItem(lzSource.ObjType, Cache.CITypes(lzSource.CIType), lzSource.CIBucket)
                    CopyUserFields(lzSource, lzCopy)
                    lzCopy.Fields(CIObject.FLD_NAME).Value = lzSource.Fields.GetValue(CIObject.FLD_NAME)
                    AcceptFieldValues(lzCopy)
                    FillLinkSets(lzCopy, False)
                    If rblnCopyLinks Then CopyLinks(lzSource, lzCopy)
                    rzConnectedItems = ReadLinkedItems(lzCopy, False)
                    rzNewCI = lzCopy
                End SyncLock
                Return lintRC
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
        End Function

        ''' <summary>
        ''' An unsaved link under a valid link key from a source ("" = the item being edited, filled in
        ''' when it is saved) to a target, with the link's own fields. The target (and a given source)
        ''' must fit the valid link's parts.
        ''' </summary>
        Public Function GetNewCILink(ByVal rzValidLinkKey As ValidLinkKey, ByVal rstrSourceObjID As String, ByVal rstrTargetObjID As String, ByRef rzNewLink As CILink, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("GetNewCILink"))
            Try
                SyncLock Store.SyncRoot
                    If Not CanWrite() Then Return AddItemError(lintRC, rzErr, ErrReadOnlyUser())
                    Dim lzLink As CILink = NewLink(rzValidLinkKey, If(rstrSourceObjID, ""), rstrTargetObjID)
                    Dim lzError As WeltavelError = CheckLinkEnds(lzLink)
                    If lzError IsNot Nothing Then Return AddItemError(lintRC, rzErr, lzError)
                    rzNewLink = lzLink
                End SyncLock
                Return lintRC
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
        End Function

        ''' <summary>
        ''' A new item's fields: the type's definitions (item or version fields) and the system fields
        ''' of its kind, with type, bucket, owner and initial status set.
        ''' </summary>
        Private Function NewItem(ByVal reKind As CIObject.CIObjectType, ByVal rzType As ItemType, ByVal rstrBucketID As String) As CIObject
            Dim lzItem As CIObject = CIObject.NewOfKind(reKind, "")
            Dim leAccess As ge_AccessLevel = UserAccess
            For Each lzDef As FieldDef In lzItem.GetFieldDefs(rzType)
                lzItem.Fields.Add(New FieldData(lzDef.ID, "", If(CIObject.IsSystemReadOnlyField(lzDef.ID), ge_AccessLevel.ReadOnly, leAccess), Nothing))
            Next
            Dim lzSystem As New List(Of String) From {CIObject.FLD_OBJID, CIObject.FLD_TYPE, CIObject.FLD_BUCKET, CIObject.FLD_OWNER, CIObject.FLD_CREATED, CIObject.FLD_UPDATED}
            If reKind = CIObject.CIObjectType.CIVersion Then
                lzSystem.AddRange({CIObject.FLD_STEM, CIObject.FLD_VERSIONNAME, CIObject.FLD_STATUS, CIObject.FLD_ASSIGNEE})
            Else
                lzSystem.Add(CIObject.FLD_NAME)
                If reKind = CIObject.CIObjectType.NonVersionable Then lzSystem.AddRange({CIObject.FLD_STATUS, CIObject.FLD_ASSIGNEE})
            End If
            For Each lstrID As String In lzSystem
                If Not lzItem.Fields.Exists(lstrID) Then lzItem.Fields.Add(New FieldData(lstrID, "", If(CIObject.IsSystemReadOnlyField(lstrID), ge_AccessLevel.ReadOnly, leAccess), Nothing))
            Next
            lzItem.Fields(CIObject.FLD_TYPE).Value = rzType.ObjectID
            lzItem.Fields(CIObject.FLD_BUCKET).Value = rstrBucketID
            lzItem.Fields(CIObject.FLD_OWNER).Value = CreatorValue()
            If lzItem.Fields.Exists(CIObject.FLD_STATUS) Then lzItem.Fields(CIObject.FLD_STATUS).Value = GetInitialStatus(rzType)
            AcceptFieldValues(lzItem)
            Return lzItem
        End Function

        ''' <summary>
        ''' A new item's owner: the user as a member of the first workflow group they belong to
        ''' ("GRP:x/USR:y", the form of GroupUser values), "" when they belong to none.
        ''' </summary>
        Private Function CreatorValue() As String
            For Each lzGroup As Group In Cache.Groups
                If lzGroup.IsWorkflow AndAlso lzGroup.Members.ContainsKey(User.ObjectID) Then Return lzGroup.ObjectID & "/" & User.ObjectID
            Next
            Return ""
        End Function

        Private Function GetInitialStatus(ByVal rzType As ItemType) As String
            If rzType.LifeCycleObjectId = "" Then Return ""
            Return Cache.LifeCycles(rzType.LifeCycleObjectId).InitialStatusObjectId
        End Function

        ''' <summary>
        ''' Copies the values of the user fields ("FLD:U$...") both items have; history stays with its item.
        ''' </summary>
        Private Sub CopyUserFields(ByVal rzFrom As CIObject, ByVal rzTo As CIObject)
            For Each lzField As FieldData In rzFrom.Fields
                If FieldDef.IsSystemField(lzField.FieldObjectID) OrElse Not rzTo.Fields.Exists(lzField.FieldObjectID) Then Continue For
                Dim lzDef As FieldDef = rzTo.GetFieldDef(Cache, lzField.FieldObjectID)
                If lzDef IsNot Nothing AndAlso lzDef.Type = FieldDef.FieldType.History Then Continue For
                rzTo.Fields(lzField.FieldObjectID).Value = lzField.Value
            Next
        End Sub

        ''' <summary>
        ''' A changed history field holds only its new entries: they are appended to the stored history
        ''' (rzStored Nothing for a new item), stamped with the user and the time.
        ''' </summary>
        Private Sub MergeHistoryFields(ByVal rzCI As CIObject, ByVal rzStored As CIObject)
            For Each lzField As FieldData In rzCI.Fields
                If Not lzField.IsChanged Then Continue For
                Dim lzDef As FieldDef = rzCI.GetFieldDef(Cache, lzField.FieldObjectID)
                If lzDef Is Nothing OrElse lzDef.Type <> FieldDef.FieldType.History Then Continue For
                lzField.Value = HistoryEntryList.MergeChanges(If(rzStored Is Nothing, "", rzStored.Fields.GetValue(lzField.FieldObjectID)), lzField.Value, User.FullName)
            Next
        End Sub

        Private Shared Sub AcceptFieldValues(ByVal rzItem As CIObject)
            For Each lzField As FieldData In rzItem.Fields
                lzField.AcceptValue()
            Next
        End Sub

        ''' <summary>
        ''' Adds to rzTo, as new links, copies of rzFrom's stored links (not the version history) to
        ''' items the user may read, under keys that apply to rzTo.
        ''' </summary>
        Private Sub CopyLinks(ByVal rzFrom As CIObject, ByVal rzTo As CIObject)
            For Each lzStored As CILink In Store.GetLinksFrom(rzFrom.ObjectID)
                If lzStored.ValidLinkObjectID = VLK_HISTORY OrElse Not IsReadPermitted(lzStored.TargetObjectID) OrElse Not rzTo.LinkSets.Exists(lzStored.ValidLinkKey) Then Continue For
                Dim lzLink As CILink = NewLink(lzStored.ValidLinkKey, "", lzStored.TargetObjectID)
                For Each lzField As FieldData In lzLink.Fields.ToList
                    If lzStored.Fields.Exists(lzField.FieldObjectID) AndAlso Not lzField.FieldObjectID.StartsWith("FLD:A$", StringComparison.OrdinalIgnoreCase) Then lzField.Value = lzStored.Fields(lzField.FieldObjectID).Value
                Next
                rzTo.LinkSets.AddLink(lzLink, False)
            Next
        End Sub

        ''' <summary>
        ''' A link with a temporary ID (not "OLK:") and the own fields of the valid link's link definition.
        ''' </summary>
        Private Function NewLink(ByVal rzKey As ValidLinkKey, ByVal rstrSource As String, ByVal rstrTarget As String) As CILink
            Dim lzLink As New CILink(Store.NewObjectId("NEWLINK"), ge_CILinkDetail.coreAttributes, rzKey, rstrSource, rstrTarget, "", "")
            If Cache.ValidLinks.Exists(rzKey.Id) Then
                For Each lzDef As FieldDef In Cache.Links.GetInheritedLink(Cache.ValidLinks(rzKey.Id).LinkObjectID).Fields
                    If Not lzLink.Fields.Exists(lzDef.ID) AndAlso Not lzDef.ID.StartsWith("FLD:A$", StringComparison.OrdinalIgnoreCase) Then lzLink.Fields.Add(New FieldData(lzDef.ID, "", UserAccess, Nothing))
                Next
            End If
            Return lzLink
        End Function

        ''' <summary>
        ''' The name of a stem's next version: one more than the latest version's trailing number ("1" first).
        ''' </summary>
        Private Shared Function NextVersionName(ByVal rzVersions As List(Of CIVersion)) As String
            If rzVersions.Count = 0 Then Return "1"
            Dim lstrLast As String = rzVersions.Last.CIVersionName
            Dim lzMatch = System.Text.RegularExpressions.Regex.Match(lstrLast, "^(.*?)(\d+)$")
            Dim lstrName As String
            If lzMatch.Success Then
                lstrName = lzMatch.Groups(1).Value & (Long.Parse(lzMatch.Groups(2).Value) + 1).ToString
            Else
                lstrName = (rzVersions.Count + 1).ToString
            End If
            Dim lzNames As New HashSet(Of String)(rzVersions.Select(Function(v) v.CIVersionName), StringComparer.OrdinalIgnoreCase)
            Dim lintNext As Integer = rzVersions.Count + 1
            While lzNames.Contains(lstrName)
                lstrName = lintNext.ToString
                lintNext += 1
            End While
            Return lstrName
        End Function

#End Region

#Region " Create, update, delete "

        ''' <summary>
        ''' Saves a new item (and its link changes). On success the item gets its ObjectID and its
        ''' values and links count as unchanged; WeltavelObjectUpdate(Create) is raised.
        ''' </summary>
        Public Function CreateCI(ByVal rzCI As CIObject, ByVal rzReason As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("CreateCI"))
            Dim lzEvents As New List(Of Tuple(Of ObjectAction, String, WeltavelObject))
            Try
                SyncLock Store.SyncRoot
                    If Not CanWrite() Then Return AddItemError(lintRC, rzErr, ErrReadOnlyUser())
                    If rzCI.ObjectID <> "" Then Return AddItemError(lintRC, rzErr, New WeltavelError("CIS020E", "The item is already saved", rzCI.ObjectID, WeltavelError.RC_Error, 0))
                    If Not Cache.CITypes.Exists(rzCI.CIType) OrElse Not Cache.CITypes(rzCI.CIType).IsCreatable Then Return AddItemError(lintRC, rzErr, ErrNotCreatable(rzCI.CIType))
                    If rzCI.ObjType = CIObject.CIObjectType.CIVersion Then
                        Dim lzStem As LiveObject = Nothing
                        If Not Store.Objects.TryGetValue(DirectCast(rzCI, CIVersion).CIStem, lzStem) OrElse Not TypeOf lzStem Is CIStem OrElse DirectCast(lzStem, CIStem).ObjType <> CIObject.CIObjectType.CIStem Then Return AddItemError(lintRC, rzErr, ErrNotFound(DirectCast(rzCI, CIVersion).CIStem))
                    End If
                    If Not ValidateItem(rzCI, Nothing, lintRC, rzErr) Then Return lintRC
                    If Not ValidateLinks(rzCI, lintRC, rzErr) Then Return lintRC

                    MergeHistoryFields(rzCI, Nothing)
                    Dim lstrNow As String = WeltavelDateTime.Now.ToString
                    rzCI.SetObjectID(Store.NewObjectId(CIObject.IDPrefix(rzCI.ObjType)))
                    rzCI.Fields.SetValue(CIObject.FLD_OBJID, rzCI.ObjectID, ge_AccessLevel.ReadOnly)
                    rzCI.Fields.SetValue(CIObject.FLD_CREATED, lstrNow, ge_AccessLevel.ReadOnly)
                    rzCI.Fields.SetValue(CIObject.FLD_UPDATED, lstrNow, ge_AccessLevel.ReadOnly)
                    Dim lzMaster As CIObject = rzCI.CopyFields(ge_AccessLevel.Full)
                    AcceptFieldValues(lzMaster)
                    Store.Objects(lzMaster.ObjectID) = lzMaster
                    Store.RecordActivity(Me, ObjectAction.Create, lzMaster.ObjectID, Nothing, lzMaster.CopyFields(ge_AccessLevel.Full))
                    SaveLinks(rzCI, lstrNow)
                    AcceptFieldValues(rzCI)
                    lzEvents.Add(Tuple.Create(ObjectAction.Create, rzCI.ObjectID, DirectCast(ReadItem(rzCI.ObjectID, ge_CIDetail.AttributesAndLinks, False), WeltavelObject)))
                End SyncLock
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
            RaiseEvents(lzEvents)
            Return lintRC
        End Function

        ''' <summary>
        ''' Saves a changed item: its changed field values and its link changes; releases its lock.
        ''' WeltavelObjectUpdate(Update) is raised. rzReason may be Nothing.
        ''' </summary>
        Public Function UpdateCI(ByVal rzCI As CIObject, ByVal rzReason As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("UpdateCI"))
            Dim lzEvents As New List(Of Tuple(Of ObjectAction, String, WeltavelObject))
            Try
                SyncLock Store.SyncRoot
                    If Not CanWrite() Then Return AddItemError(lintRC, rzErr, ErrReadOnlyUser())
                    Dim lzStored As CIObject = GetReadableItem(rzCI.ObjectID)
                    If lzStored Is Nothing OrElse lzStored.ObjType <> rzCI.ObjType Then Return AddItemError(lintRC, rzErr, ErrNotFound(rzCI.ObjectID))
                    Dim lstrHolder As String = Store.GetLockHolder(lzStored.ObjectID, SessionID)
                    If lstrHolder <> "" Then Return AddItemError(lintRC, rzErr, ErrLocked(lzStored, lstrHolder))
                    If Not ValidateItem(rzCI, lzStored, lintRC, rzErr) Then Return lintRC
                    If Not ValidateLinks(rzCI, lintRC, rzErr) Then Return lintRC

                    Dim lstrNow As String = WeltavelDateTime.Now.ToString
                    Dim lzBefore As CIObject = lzStored.CopyFields(ge_AccessLevel.Full)
                    MergeHistoryFields(rzCI, lzStored)
                    For Each lzField As FieldData In rzCI.Fields
                        If lzField.IsChanged AndAlso Not CIObject.IsSystemReadOnlyField(lzField.FieldObjectID) Then lzStored.Fields.SetValue(lzField.FieldObjectID, lzField.Value, ge_AccessLevel.Full)
                    Next
                    lzStored.Fields.SetValue(CIObject.FLD_UPDATED, lstrNow, ge_AccessLevel.ReadOnly)
                    AcceptFieldValues(lzStored)
                    Store.RecordActivity(Me, ObjectAction.Update, lzStored.ObjectID, lzBefore, lzStored.CopyFields(ge_AccessLevel.Full))
                    SaveLinks(rzCI, lstrNow)
                    rzCI.Fields.SetValue(CIObject.FLD_UPDATED, lstrNow, ge_AccessLevel.ReadOnly)
                    AcceptFieldValues(rzCI)
                    Store.ReleaseLock(lzStored.ObjectID)
                    lzEvents.Add(Tuple.Create(ObjectAction.Update, rzCI.ObjectID, DirectCast(ReadItem(rzCI.ObjectID, ge_CIDetail.AttributesAndLinks, False), WeltavelObject)))
                End SyncLock
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
            RaiseEvents(lzEvents)
            Return lintRC
        End Function

        ''' <summary>
        ''' Deletes an item with its links; a stem goes with all its versions. WeltavelObjectUpdate(Delete)
        ''' is raised for every deleted item.
        ''' </summary>
        Public Function DeleteCI(ByVal rstrCIObjID As String, ByVal rzReason As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lintRC As Integer = 0
            If Not IsLoggedIn Then Return AddItemError(lintRC, rzErr, WeltavelError.CIS001("DeleteCI"))
            Dim lzEvents As New List(Of Tuple(Of ObjectAction, String, WeltavelObject))
            Try
                SyncLock Store.SyncRoot
                    If Not CanWrite() Then Return AddItemError(lintRC, rzErr, ErrReadOnlyUser())
                    Dim lzItem As CIObject = GetReadableItem(rstrCIObjID)
                    If lzItem Is Nothing Then Return AddItemError(lintRC, rzErr, ErrNotFound(rstrCIObjID))
                    Dim lzDoomed As New List(Of CIObject)
                    If lzItem.ObjType = CIObject.CIObjectType.CIStem Then lzDoomed.AddRange(Store.GetVersions(lzItem.ObjectID))
                    lzDoomed.Add(lzItem)
                    For Each lzDoomedItem As CIObject In lzDoomed
                        Dim lstrHolder As String = Store.GetLockHolder(lzDoomedItem.ObjectID, SessionID)
                        If lstrHolder <> "" Then Return AddItemError(lintRC, rzErr, ErrLocked(lzDoomedItem, lstrHolder))
                    Next
                    For Each lzDoomedItem As CIObject In lzDoomed
                        Dim lzBefore As CIObject = lzDoomedItem.CopyFields(ge_AccessLevel.Full)
                        FillLinkSets(lzBefore, False)
                        For Each lzLink As CILink In Store.GetLinksFrom(lzDoomedItem.ObjectID)
                            If Store.Objects.Remove(lzLink.ObjectID) Then Store.RecordActivity(Me, ObjectAction.Delete, lzLink.ObjectID, lzLink, Nothing)
                        Next
                        Store.Objects.Remove(lzDoomedItem.ObjectID)
                        Store.ReleaseLock(lzDoomedItem.ObjectID)
                        Store.RecordActivity(Me, ObjectAction.Delete, lzDoomedItem.ObjectID, lzBefore, Nothing)
                        lzEvents.Add(Tuple.Create(ObjectAction.Delete, lzDoomedItem.ObjectID, DirectCast(lzBefore, WeltavelObject)))
                    Next
                End SyncLock
            Catch ex As Exception
                Return AddItemError(lintRC, rzErr, WeltavelError.CIM001(ex))
            End Try
            RaiseEvents(lzEvents)
            Return lintRC
        End Function

        Private Sub RaiseEvents(ByVal rzEvents As List(Of Tuple(Of ObjectAction, String, WeltavelObject)))
            For Each lzEvent In rzEvents
                RaiseObjectUpdate(lzEvent.Item1, lzEvent.Item2, lzEvent.Item3)
            Next
        End Sub

        ''' <summary>
        ''' Checks an item before a save (rzStored: the stored item on update): bucket, the field
        ''' values against their definitions, the calculations and rules of the type, and the status
        ''' (initial or reached by a valid transition). Errors go to rzErr; False when the save must stop.
        ''' </summary>
        Private Function ValidateItem(ByVal rzCI As CIObject, ByVal rzStored As CIObject, ByRef rintRC As Integer, ByVal rzErr As ErrorInfo) As Boolean
            Dim lzType As ItemType = Cache.CITypes(rzCI.CIType)
            If rzStored Is Nothing OrElse rzStored.CIBucket <> rzCI.CIBucket Then
                If Not IsBucketValid(rzCI.CIBucket, rzCI.CIType) Then AddItemError(rintRC, rzErr, ErrBucket(rzCI.CIBucket, rzCI.CIType))
            End If

            Dim lzDefs As FieldDefCollection = rzCI.GetFieldDefs(lzType)
            Dim lzRules As FieldRuleCollection = If(rzCI.ObjType = CIObject.CIObjectType.CIVersion, lzType.CIVFieldRules, lzType.CIFieldRules)
            Using lzEvaluator As New ExpressionEvaluator(WeltavelDb.WorkingCalendar, User, Nothing)
                For Each lzDef As FieldDef In lzDefs
                    If Not rzCI.Fields.Exists(lzDef.ID) OrElse CIObject.IsSystemReadOnlyField(lzDef.ID) Then Continue For
                    If lzRules.Exists(lzDef.ID) AndAlso lzRules(lzDef.ID).CalculationFormula <> "" AndAlso FieldRule.IsCalculatableField(lzDef.Type) Then
                        rzCI.Fields(lzDef.ID).Value = lzRules(lzDef.ID).CalculateFieldValue(lzDef, lzEvaluator, lzDefs, rzCI.Fields, Cache)
                    End If
                Next
                For Each lzDef As FieldDef In lzDefs
                    If Not rzCI.Fields.Exists(lzDef.ID) OrElse CIObject.IsSystemReadOnlyField(lzDef.ID) Then Continue For
                    Dim lstrMessage As String = lzDef.ValidateFieldValue(rzCI.Fields(lzDef.ID).Value, Cache)
                    If lstrMessage <> "" Then AddItemError(rintRC, rzErr, ErrField(FieldLabel(rzCI, lzType, lzDef), lstrMessage))
                    If lzRules.Exists(lzDef.ID) Then
                        For Each lstrRuleMessage As String In lzRules(lzDef.ID).CheckOnSave(lzEvaluator, lzDefs, rzCI.Fields)
                            AddItemError(rintRC, rzErr, ErrField(FieldLabel(rzCI, lzType, lzDef), lstrRuleMessage))
                        Next
                    End If
                Next
            End Using

            If rzCI.ObjType <> CIObject.CIObjectType.CIStem AndAlso lzType.LifeCycleObjectId <> "" Then
                Dim lstrFrom As String = If(rzStored Is Nothing, GetInitialStatus(lzType), rzStored.StatusID)
                Dim lstrTo As String = rzCI.StatusID
                If lstrTo <> lstrFrom AndAlso Not Cache.GetValidTransitions(lzType.ObjectID, lstrFrom, IsElevatedAdminMode).KeyList.Contains(lstrTo) Then
                    AddItemError(rintRC, rzErr, New WeltavelError("CIS015E", $"The status cannot change from {StatusName(lstrFrom)} to {StatusName(lstrTo)}", rzCI.ObjectID, WeltavelError.RC_Error, 0))
                End If
            End If
            Return rintRC <= WeltavelError.RC_Warning
        End Function

        Private Function FieldLabel(ByVal rzCI As CIObject, ByVal rzType As ItemType, ByVal rzDef As FieldDef) As String
            Dim lzItems As FormDisplayItemCollection = If(rzCI.ObjType = CIObject.CIObjectType.CIVersion, rzType.CIVDisplayItems, rzType.CIDisplayItems)
            If lzItems.Exists(rzDef.ID) AndAlso lzItems(rzDef.ID).LabelText <> "" Then Return lzItems(rzDef.ID).LabelText
            Return rzDef.Name
        End Function

        Private Function StatusName(ByVal rstrStatusID As String) As String
            If rstrStatusID <> "" AndAlso Cache.Statuses.Exists(rstrStatusID) Then Return Cache.Statuses(rstrStatusID).Name
            Return If(rstrStatusID = "", "(none)", rstrStatusID)
        End Function

        ''' <summary>
        ''' Checks the link changes of an item before a save: new links must fit their valid link, not
        ''' duplicate a stored link (unless the valid link allows several) and not take their target over
        ''' its maximum; every changed link set must stay within its minimum and maximum number of links.
        ''' </summary>
        Private Function ValidateLinks(ByVal rzCI As CIObject, ByRef rintRC As Integer, ByVal rzErr As ErrorInfo) As Boolean
            Dim lzStoredLinks As List(Of CILink) = If(rzCI.ObjectID = "", New List(Of CILink), Store.GetLinksFrom(rzCI.ObjectID))
            For Each lzSet As LinkSet In rzCI.LinkSets
                If lzSet.CILinks.LinksCount_Changed = 0 Then Continue For
                If Not Cache.ValidLinks.Exists(lzSet.ValidLinkKey.Id) Then
                    AddItemError(rintRC, rzErr, ErrLink($"Unknown valid link {lzSet.ValidLinkKey.Id}", lzSet.ValidLinkKey.ToString))
                    Continue For
                End If
                Dim lzValidLink As ValidLink = Cache.ValidLinks(lzSet.ValidLinkKey.Id)
                Dim lstrKey As String = lzSet.ValidLinkKey.ToString
                Dim lzTargets As New List(Of String)(lzStoredLinks.Where(Function(l) l.ValidLinkKey.ToString = lstrKey).Select(Function(l) l.TargetObjectID))
                For Each lzData As CILinkData In lzSet.CILinks
                    Select Case lzData.ChangeType
                        Case CILinkData.LinkChange.MarkedForDeletion
                            Dim lzStored As CILink = lzStoredLinks.FirstOrDefault(Function(l) l.ObjectID = lzData.ObjectID)
                            If lzStored IsNot Nothing Then lzTargets.Remove(lzStored.TargetObjectID)
                        Case CILinkData.LinkChange.Added
                            Dim lzLink As CILink = lzData.CILink
                            If lzLink.ValidLinkKey.ToString <> lstrKey Then
                                AddItemError(rintRC, rzErr, ErrLink("A link is in the link set of another valid link", lzLink.ObjectID))
                                Continue For
                            End If
                            Dim lzError As WeltavelError = CheckLinkEnds(lzLink, rzCI)
                            If lzError IsNot Nothing Then
                                AddItemError(rintRC, rzErr, lzError)
                            ElseIf Not lzValidLink.MultipleLinks AndAlso lzTargets.Contains(lzLink.TargetObjectID, StringComparer.OrdinalIgnoreCase) Then
                                AddItemError(rintRC, rzErr, ErrLink($"{ItemText(lzLink.TargetObjectID)} is already linked", lzLink.TargetObjectID))
                            ElseIf lzValidLink.TargetPart(lzLink.Direction).MaxLinks > 0 Then
                                Dim lstrReverseKey As String = lzLink.ValidLinkKey.ToReverseKey.ToString
                                Dim lintTargetLinks As Integer = Store.GetLinksFrom(lzLink.TargetObjectID).Where(Function(l) l.ValidLinkKey.ToString = lstrReverseKey).Count
                                If lintTargetLinks >= lzValidLink.TargetPart(lzLink.Direction).MaxLinks Then
                                    AddItemError(rintRC, rzErr, ErrLink($"{ItemText(lzLink.TargetObjectID)} already has the most links {lzValidLink.ToString_NameAndObjectID} allows", lzLink.TargetObjectID))
                                End If
                            End If
                            lzTargets.Add(lzLink.TargetObjectID)
                    End Select
                Next
                Dim lzPart As ValidLinkPart = lzValidLink.SourcePart(lzSet.ValidLinkKey.Direction)
                If lzPart.MinLinks > 0 AndAlso lzTargets.Count < lzPart.MinLinks Then
                    AddItemError(rintRC, rzErr, ErrLink($"{lzValidLink.ToString_NameAndObjectID} needs at least {lzPart.MinLinks} link(s)", lstrKey))
                ElseIf lzPart.MaxLinks > 0 AndAlso lzTargets.Count > lzPart.MaxLinks Then
                    AddItemError(rintRC, rzErr, ErrLink($"{lzValidLink.ToString_NameAndObjectID} allows at most {lzPart.MaxLinks} link(s)", lstrKey))
                End If
            Next
            Return rintRC <= WeltavelError.RC_Warning
        End Function

        ''' <summary>
        ''' Checks that a link's valid link exists, that its target is a stored item the user may read and
        ''' that fits the target part (type, kind, status), and that its source (rzSource for an unsaved
        ''' source, else the stored one) fits the source part. Nothing when it is fine.
        ''' </summary>
        Private Function CheckLinkEnds(ByVal rzLink As CILink, Optional ByVal rzSource As CIObject = Nothing) As WeltavelError
            If Not Cache.ValidLinks.Exists(rzLink.ValidLinkObjectID) Then Return ErrLink($"Unknown valid link {rzLink.ValidLinkObjectID}", rzLink.ObjectID)
            Dim lzValidLink As ValidLink = Cache.ValidLinks(rzLink.ValidLinkObjectID)
            Dim lzTarget As CIObject = GetReadableItem(rzLink.TargetObjectID)
            If lzTarget Is Nothing Then Return ErrNotFound(rzLink.TargetObjectID)
            If Not PartAccepts(lzValidLink.TargetPart(rzLink.Direction), Cache.CITypes.GetAncestors(lzTarget.CIType), lzTarget.ObjType, lzTarget.StatusID, True) Then
                Return ErrLink($"{ItemText(lzTarget.ObjectID)} may not be linked by {lzValidLink.ToString_NameAndObjectID}", lzTarget.ObjectID)
            End If
            Dim lzSource As CIObject = rzSource
            If rzLink.SourceObjectID <> "" AndAlso (rzSource Is Nothing OrElse rzSource.ObjectID = "") Then
                lzSource = GetReadableItem(rzLink.SourceObjectID)
                If lzSource Is Nothing Then Return ErrNotFound(rzLink.SourceObjectID)
            End If
            If lzSource IsNot Nothing AndAlso rzLink.SourceObjectID <> "" AndAlso Not String.Equals(lzSource.ObjectID, rzLink.SourceObjectID, StringComparison.OrdinalIgnoreCase) Then
                Return ErrLink("A link of the item starts at another item", rzLink.ObjectID)
            End If
            If lzSource IsNot Nothing AndAlso Not PartAccepts(lzValidLink.SourcePart(rzLink.Direction), Cache.CITypes.GetAncestors(lzSource.CIType), lzSource.ObjType, lzSource.StatusID, True) Then
                Return ErrLink($"{Cache.ResolveObjectReferences(lzSource.ToString)} may not be linked by {lzValidLink.ToString_NameAndObjectID}", lzSource.ObjectID)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes the link changes of a saved item to the store (new links get "OLK:" IDs and the item as
        ''' source) and marks them done in the item's link sets.
        ''' </summary>
        Private Sub SaveLinks(ByVal rzCI As CIObject, ByVal rstrNow As String)
            For Each lzSet As LinkSet In rzCI.LinkSets
                For Each lzData As CILinkData In lzSet.CILinks
                    Dim lzLink As CILink = lzData.CILink
                    Select Case lzData.ChangeType
                        Case CILinkData.LinkChange.Added
                            lzLink.SetSource(rzCI.ObjectID)
                            lzLink.SetObjectID(Store.NewObjectId("OLK"))
                            lzLink.Fields(CILink.FLD_CREATED).Value = rstrNow
                            lzLink.Fields(CILink.FLD_UPDATED).Value = rstrNow
                            Dim lzStored As CILink = If(lzLink.Direction = ValidLink.Direction.Forward, lzLink.Copy(ge_AccessLevel.Full), lzLink.ToReverse)
                            lzStored.AcceptValues()
                            Store.Objects(lzStored.ObjectID) = lzStored
                            Store.RecordActivity(Me, ObjectAction.Create, lzStored.ObjectID, Nothing, lzStored.Copy(ge_AccessLevel.Full))
                        Case CILinkData.LinkChange.MarkedForDeletion
                            Dim lzStored As LiveObject = Nothing
                            If Store.Objects.TryGetValue(lzLink.ObjectID, lzStored) AndAlso TypeOf lzStored Is CILink Then
                                Store.Objects.Remove(lzLink.ObjectID)
                                Store.RecordActivity(Me, ObjectAction.Delete, lzLink.ObjectID, lzStored, Nothing)
                            End If
                        Case CILinkData.LinkChange.Modified
                            Dim lzObject As LiveObject = Nothing
                            If Store.Objects.TryGetValue(lzLink.ObjectID, lzObject) AndAlso TypeOf lzObject Is CILink Then
                                Dim lzStored As CILink = DirectCast(lzObject, CILink)
                                Dim lzBefore As CILink = lzStored.Copy(ge_AccessLevel.Full)
                                For lintIndex As Integer = 8 To lzLink.Fields.Count
                                    lzStored.Fields.SetValue(lzLink.Fields(lintIndex).FieldObjectID, lzLink.Fields(lintIndex).Value, ge_AccessLevel.Full)
                                Next
                                lzStored.Fields(CILink.FLD_UPDATED).Value = rstrNow
                                lzLink.Fields(CILink.FLD_UPDATED).Value = rstrNow
                                lzStored.AcceptValues()
                                Store.RecordActivity(Me, ObjectAction.Update, lzStored.ObjectID, lzBefore, lzStored.Copy(ge_AccessLevel.Full))
                            End If
                    End Select
                Next
                lzSet.CILinks.AcceptChanges()
            Next
        End Sub

#End Region

#Region " Helpers and messages "

        ''' <summary>
        ''' The access the user has to data: read-only users read only.
        ''' </summary>
        Private ReadOnly Property UserAccess As ge_AccessLevel
            Get
                Return If(CanWrite(), ge_AccessLevel.Full, ge_AccessLevel.ReadOnly)
            End Get
        End Property

        Private Function CanWrite() As Boolean
            Return User IsNot Nothing AndAlso User.AccessLevel = ZalvaRen.Weltavel.Common.User.eAccessLevel.Full
        End Function

        Private Function IsBucketValid(ByVal rstrBucketID As String, ByVal rstrItemTypeID As String) As Boolean
            Return Cache.Buckets.Exists(rstrBucketID) AndAlso Cache.Buckets(rstrBucketID).IsTypeInBucket(rstrItemTypeID)
        End Function

        Private Function ItemText(ByVal rstrObjectID As String) As String
            Dim lzStored As LiveObject = Nothing
            If Store.Objects.TryGetValue(rstrObjectID, lzStored) Then Return Cache.ResolveObjectReferences(lzStored.ToString)
            Return rstrObjectID
        End Function

        ''' <summary>
        ''' Adds an error to rzErr and raises rintRC to its RC; returns rintRC.
        ''' </summary>
        Private Shared Function AddItemError(ByRef rintRC As Integer, ByVal rzErr As ErrorInfo, ByVal rzError As WeltavelError) As Integer
            rzErr.AddError(rzError)
            rintRC = Math.Max(rintRC, rzError.RC)
            Return rintRC
        End Function

        Private Shared Function ErrNotFound(ByVal rstrObjectID As String, Optional ByVal rintRC As Integer = WeltavelError.RC_Error) As WeltavelError
            Return New WeltavelError(If(rintRC > WeltavelError.RC_Warning, "CIS003E", "CIS003W"), $"Object {rstrObjectID} does not exist or may not be read", rstrObjectID, rintRC, 0)
        End Function

        Private Shared Function ErrReadOnlyUser() As WeltavelError
            Return New WeltavelError("CIS011E", "Your access is read-only: items cannot be changed", "", WeltavelError.RC_Error, 0)
        End Function

        Private Function ErrLocked(ByVal rzItem As CIObject, ByVal rstrHolderUserID As String) As WeltavelError
            Dim lstrUser As String = If(Cache.Users.Exists(rstrHolderUserID), Cache.Users(rstrHolderUserID).FullName, rstrHolderUserID)
            Return New WeltavelError("CIS012E", $"{Cache.ResolveObjectReferences(rzItem.ToString)} is being updated by {lstrUser}", rzItem.ObjectID, WeltavelError.RC_Error, 0)
        End Function

        Private Function ErrNotCreatable(ByVal rstrItemTypeID As String) As WeltavelError
            Return New WeltavelError("CIS017E", $"Items of type {If(Cache.CITypes.Exists(rstrItemTypeID), Cache.CITypes(rstrItemTypeID).Name, rstrItemTypeID)} cannot be created", rstrItemTypeID, WeltavelError.RC_Error, 0)
        End Function

        Private Function ErrBucket(ByVal rstrBucketID As String, ByVal rstrItemTypeID As String) As WeltavelError
            Return New WeltavelError("CIS016E", $"Items of type {If(Cache.CITypes.Exists(rstrItemTypeID), Cache.CITypes(rstrItemTypeID).Name, rstrItemTypeID)} cannot be kept in bucket {rstrBucketID}", rstrBucketID, WeltavelError.RC_Error, 0)
        End Function

        Private Shared Function ErrField(ByVal rstrLabel As String, ByVal rstrMessage As String) As WeltavelError
            Return New WeltavelError("CIS013E", rstrLabel & ": " & rstrMessage, "", WeltavelError.RC_Error, 0)
        End Function

        Private Shared Function ErrLink(ByVal rstrMessage As String, ByVal rstrDiagnostics As String) As WeltavelError
            Return New WeltavelError("CIS018E", rstrMessage, rstrDiagnostics, WeltavelError.RC_Error, 0)
        End Function

#End Region

    End Class

End Namespace
