' Part of the stand-in for the Weltavel servers and their client library: links between items and the link sets of an item.

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' A link between two items under a valid link, seen from its source: the store keeps each link
    ''' once, seen in the Forward direction; ToReverse gives the same link seen from its other end.
    ''' The first seven fields are the link's system fields, its own fields follow.
    ''' </summary>
    Public Class CILink
        Inherits LiveObject

        Friend Const FLD_LINKID As String = "FLD:A$OLKID"
        Friend Const FLD_LINKID2 As String = "FLD:A$LKOBJID"
        Friend Const FLD_SOURCE As String = "FLD:A$OLKOBJ1ID"
        Friend Const FLD_TARGET As String = "FLD:A$OLKOBJ2ID"
        Friend Const FLD_VALIDLINK As String = "FLD:A$OLKVLKID"
        Friend Const FLD_DIRECTION As String = "FLD:A$OLKDIR"
        Friend Const FLD_CREATED As String = "FLD:A$LKCREATED"
        Friend Const FLD_UPDATED As String = "FLD:A$LKUPDATED"

        Private ReadOnly mzValidLinkKey As ValidLinkKey
        Private ReadOnly meDetail As ge_CILinkDetail

        ''' <summary>
        ''' A link (saved when rstrObjectID starts with "OLK:") with its system fields and no own fields.
        ''' </summary>
        Public Sub New(ByVal rstrObjectID As String, ByVal reDetail As ge_CILinkDetail, ByVal rzValidLinkKey As ValidLinkKey, ByVal rstrSourceObjectID As String, ByVal rstrTargetObjectID As String, ByVal rstrCreated As String, ByVal rstrUpdated As String)
            MyBase.New(rstrObjectID)
            mzValidLinkKey = rzValidLinkKey
            meDetail = reDetail
            Fields.Add(New FieldData(FLD_LINKID, ObjectID, ge_AccessLevel.ReadOnly, Nothing))
            Fields.Add(New FieldData(FLD_SOURCE, rstrSourceObjectID, ge_AccessLevel.ReadOnly, Nothing))
            Fields.Add(New FieldData(FLD_TARGET, rstrTargetObjectID, ge_AccessLevel.ReadOnly, Nothing))
            Fields.Add(New FieldData(FLD_VALIDLINK, rzValidLinkKey.Id, ge_AccessLevel.ReadOnly, Nothing))
            Fields.Add(New FieldData(FLD_DIRECTION, rzValidLinkKey.Direction.ToString, ge_AccessLevel.ReadOnly, Nothing))
            Fields.Add(New FieldData(FLD_CREATED, rstrCreated, ge_AccessLevel.ReadOnly, Nothing))
            Fields.Add(New FieldData(FLD_UPDATED, rstrUpdated, ge_AccessLevel.ReadOnly, Nothing))
        End Sub

        Public ReadOnly Property SourceObjectID As String
            Get
                Return Fields.GetValue(FLD_SOURCE)
            End Get
        End Property

        Public ReadOnly Property TargetObjectID As String
            Get
                Return Fields.GetValue(FLD_TARGET)
            End Get
        End Property

        Public ReadOnly Property ValidLinkObjectID As String
            Get
                Return mzValidLinkKey.Id
            End Get
        End Property

        Public ReadOnly Property Direction As ValidLink.Direction
            Get
                Return mzValidLinkKey.Direction
            End Get
        End Property

        ''' <summary>
        ''' The valid link and the direction the link is seen in.
        ''' </summary>
        Friend ReadOnly Property ValidLinkKey As ValidLinkKey
            Get
                Return mzValidLinkKey
            End Get
        End Property

        Public ReadOnly Property CILinkDetail As ge_CILinkDetail
            Get
                Return meDetail
            End Get
        End Property

        ''' <summary>
        ''' True while the link is not saved or one of its fields is changed.
        ''' </summary>
        Public ReadOnly Property IsChanged As Boolean
            Get
                If Not IsSaved Then Return True
                For Each lzField As FieldData In Fields
                    If lzField.IsChanged Then Return True
                Next
                Return False
            End Get
        End Property

        Friend ReadOnly Property IsSaved As Boolean
            Get
                Return ObjectID.StartsWith("OLK:", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' "Source [link text] Target", with the ends' object specs.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim lstrText As String = ValidLinkObjectID
            Dim lzStore As Store = Store.Current
            If lzStore Is Nothing Then Return SourceObjectID & " " & lstrText & " " & TargetObjectID
            If lzStore.Cache.ValidLinks.Exists(ValidLinkObjectID) Then
                lstrText = lzStore.Cache.Links(lzStore.Cache.ValidLinks(ValidLinkObjectID).LinkObjectID).GetLinkText(Direction)
            End If
            Return EndText(lzStore, SourceObjectID) & " " & lstrText & " " & EndText(lzStore, TargetObjectID)
        End Function

        Private Shared Function EndText(ByVal rzStore As Store, ByVal rstrObjectID As String) As String
            Dim lzItem As LiveObject = Nothing
            If rzStore.Objects.TryGetValue(rstrObjectID, lzItem) Then Return lzItem.ToString
            Return rstrObjectID
        End Function

        ''' <summary>
        ''' A copy (new field objects, same values and original values) seen in the same direction.
        ''' </summary>
        Friend Function Copy(ByVal reAccess As ge_AccessLevel) As CILink
            Return CopyAs(mzValidLinkKey, SourceObjectID, TargetObjectID, reAccess)
        End Function

        ''' <summary>
        ''' The same link seen from its target: reverse key, ends swapped, same ID and fields.
        ''' </summary>
        Friend Function ToReverse() As CILink
            Return CopyAs(mzValidLinkKey.ToReverseKey, TargetObjectID, SourceObjectID, ge_AccessLevel.Full)
        End Function

        Private Function CopyAs(ByVal rzKey As ValidLinkKey, ByVal rstrSource As String, ByVal rstrTarget As String, ByVal reAccess As ge_AccessLevel) As CILink
            Dim lzCopy As New CILink(ObjectID, meDetail, rzKey, rstrSource, rstrTarget, Fields.GetValue(FLD_CREATED), Fields.GetValue(FLD_UPDATED))
            For lintIndex As Integer = 8 To Fields.Count
                lzCopy.Fields.Add(Fields(lintIndex).Clone(reAccess))
            Next
            Return lzCopy
        End Function

        ''' <summary>
        ''' Sets the link's ID (on save).
        ''' </summary>
        Friend Sub SetObjectID(ByVal rstrObjectID As String)
            ObjectID = rstrObjectID
            Fields(FLD_LINKID).Value = rstrObjectID
        End Sub

        ''' <summary>
        ''' Sets the source end (a new item's link gets the item's ID when it is saved).
        ''' </summary>
        Friend Sub SetSource(ByVal rstrObjectID As String)
            Fields(FLD_SOURCE).Value = rstrObjectID
        End Sub

        ''' <summary>
        ''' Makes every current value the original one (after a save).
        ''' </summary>
        Friend Sub AcceptValues()
            For Each lzField As FieldData In Fields
                lzField.AcceptValue()
            Next
        End Sub

        ''' <summary>
        ''' The stored value of a field by its full ID, for query evaluation (system fields: link ID,
        ''' ends, valid link, direction name, created, updated; then the link's own fields).
        ''' </summary>
        Friend Function GetQueryValue(ByVal rstrFieldID As String) As Object
            If String.Equals(rstrFieldID, FLD_LINKID2, StringComparison.OrdinalIgnoreCase) Then Return ObjectID
            If Fields.Exists(rstrFieldID) Then Return Fields(rstrFieldID).Value
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' A link inside a link set, with its pending change.
    ''' </summary>
    Public Class CILinkData

        ''' <summary>
        ''' Pending change of a link in a link set.
        ''' </summary>
        Public Enum LinkChange
            None = 0
            Added = 1
            Modified = 2
            MarkedForDeletion = 3
        End Enum

        Private ReadOnly mzCILink As CILink
        Private meState As LinkChange

        Friend Sub New(ByVal rzCILink As CILink, ByVal reState As LinkChange)
            mzCILink = rzCILink
            meState = reState
        End Sub

        Public ReadOnly Property CILink As CILink
            Get
                Return mzCILink
            End Get
        End Property

        ''' <summary>
        ''' Added, MarkedForDeletion, Modified (a saved link whose fields changed) or None.
        ''' </summary>
        Public ReadOnly Property ChangeType As LinkChange
            Get
                If meState <> LinkChange.None Then Return meState
                If mzCILink.IsChanged Then Return LinkChange.Modified
                Return LinkChange.None
            End Get
        End Property

        Public ReadOnly Property ObjectID As String
            Get
                Return mzCILink.ObjectID
            End Get
        End Property

        Friend Sub MarkForDeletion()
            meState = LinkChange.MarkedForDeletion
        End Sub

        Friend Sub AcceptChange()
            meState = LinkChange.None
            mzCILink.AcceptValues()
        End Sub

    End Class

    ''' <summary>
    ''' The links of a link set (1-based), with their pending changes; Count includes those marked for deletion.
    ''' </summary>
    Public Class CILinkDataCollection
        Inherits ListCollectionBase(Of CILinkData)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Adds a link as a new one (Added).
        ''' </summary>
        Public Sub Add(ByVal rzCILink As CILink)
            mzList.Add(New CILinkData(rzCILink, CILinkData.LinkChange.Added))
        End Sub

        ''' <summary>
        ''' Adds an already saved link (no change).
        ''' </summary>
        Public Sub AddOriginal(ByVal rzCILink As CILink)
            mzList.Add(New CILinkData(rzCILink, CILinkData.LinkChange.None))
        End Sub

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As CILinkData
            Get
                Return mzList(rintIndex - 1)
            End Get
        End Property

        ''' <summary>
        ''' Drops a link added here, marks any other for deletion.
        ''' </summary>
        Public Sub Delete(ByVal rstrLinkObjectID As String)
            Dim lzData As CILinkData = Find(rstrLinkObjectID)
            If lzData Is Nothing Then Exit Sub
            If lzData.ChangeType = CILinkData.LinkChange.Added Then
                mzList.Remove(lzData)
            Else
                lzData.MarkForDeletion()
            End If
        End Sub

        Public Function Exists(ByVal rstrLinkObjectID As String) As Boolean
            Return Find(rstrLinkObjectID) IsNot Nothing
        End Function

        Friend Function Find(ByVal rstrLinkObjectID As String) As CILinkData
            Return mzList.FirstOrDefault(Function(d) String.Equals(d.ObjectID, rstrLinkObjectID, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' True when a link (not marked for deletion) to the same target already exists and the
        ''' valid link allows only one link between two items.
        ''' </summary>
        Public Function DoesDuplicateExist(ByVal rzCILink As CILink, ByVal rblnMultipleLinksAllowed As Boolean) As Boolean
            If rblnMultipleLinksAllowed Then Return False
            Return mzList.Any(Function(d) d.ChangeType <> CILinkData.LinkChange.MarkedForDeletion AndAlso
                                          String.Equals(d.CILink.TargetObjectID, rzCILink.TargetObjectID, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The links with a change: MarkedForDeletion gives the deleted ones, Added the added ones,
        ''' Modified every link changed in this session and not deleted (added or with changed fields).
        ''' </summary>
        Public Function GetChangedLinks(ByVal reChange As CILinkData.LinkChange) As CILinkDataCollection
            Dim lzResult As New CILinkDataCollection
            For Each lzData As CILinkData In mzList
                Dim leChange As CILinkData.LinkChange = lzData.ChangeType
                If leChange = reChange OrElse (reChange = CILinkData.LinkChange.Modified AndAlso leChange = CILinkData.LinkChange.Added) Then
                    lzResult.mzList.Add(lzData)
                End If
            Next
            Return lzResult
        End Function

        Public Function GetTargetObjectIds() As KeyList
            Dim lzKeys As New KeyList
            For Each lzData As CILinkData In mzList
                lzKeys.AddIfNotPresent(lzData.CILink.TargetObjectID)
            Next
            Return lzKeys
        End Function

        ''' <summary>
        ''' The number of links with a pending change.
        ''' </summary>
        Public ReadOnly Property LinksCount_Changed As Integer
            Get
                Return mzList.Where(Function(d) d.ChangeType <> CILinkData.LinkChange.None).Count
            End Get
        End Property

        Public ReadOnly Property LinksCount_NotDeleted As Integer
            Get
                Return mzList.Where(Function(d) d.ChangeType <> CILinkData.LinkChange.MarkedForDeletion).Count
            End Get
        End Property

        ''' <summary>
        ''' After a save: deleted links leave, the others become unchanged.
        ''' </summary>
        Friend Sub AcceptChanges()
            mzList.RemoveAll(Function(d) d.ChangeType = CILinkData.LinkChange.MarkedForDeletion)
            For Each lzData As CILinkData In mzList
                lzData.AcceptChange()
            Next
        End Sub

    End Class

    ''' <summary>
    ''' The links of one item under one valid link key, with the access the user has to them.
    ''' </summary>
    Public Class LinkSet

        Private ReadOnly mzValidLinkKey As ValidLinkKey
        Private meAccessLevel As ge_AccessLevel
        Private ReadOnly mblnNoItemsInFinalState As Boolean
        Private ReadOnly mzCILinks As New CILinkDataCollection

        ''' <summary>
        ''' rblnNoItemsInFinalState: links to items in a final status were left out when reading.
        ''' </summary>
        Public Sub New(ByVal rzValidLinkKey As ValidLinkKey, ByVal reAccess As ge_AccessLevel, ByVal rblnNoItemsInFinalState As Boolean)
            mzValidLinkKey = rzValidLinkKey
            meAccessLevel = reAccess
            mblnNoItemsInFinalState = rblnNoItemsInFinalState
        End Sub

        Public ReadOnly Property ValidLinkKey As ValidLinkKey
            Get
                Return mzValidLinkKey
            End Get
        End Property

        Public Property AccessLevel As ge_AccessLevel
            Get
                Return meAccessLevel
            End Get
            Set(ByVal value As ge_AccessLevel)
                meAccessLevel = value
            End Set
        End Property

        Public ReadOnly Property CILinks As CILinkDataCollection
            Get
                Return mzCILinks
            End Get
        End Property

        ''' <summary>
        ''' The targets of the links not marked for deletion.
        ''' </summary>
        Public Function GetTargetIds() As KeyList
            Dim lzKeys As New KeyList
            For Each lzData As CILinkData In mzCILinks
                If lzData.ChangeType <> CILinkData.LinkChange.MarkedForDeletion Then lzKeys.AddIfNotPresent(lzData.CILink.TargetObjectID)
            Next
            Return lzKeys
        End Function

        Public ReadOnly Property NoItemsInFinalState As Boolean
            Get
                Return mblnNoItemsInFinalState
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The link sets of an item, keyed by valid link key text.
    ''' </summary>
    Public Class LinkSetCollection
        Inherits ListCollectionBase(Of LinkSet)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The key text of a ValidLinkKey or of a key string (a bare valid link ID included).
        ''' </summary>
        Private Shared Function KeyText(ByVal rKey As Object) As String
            If TypeOf rKey Is ValidLinkKey Then Return rKey.ToString
            Return New ValidLinkKey(CStr(rKey)).ToString
        End Function

        ''' <summary>
        ''' Adds a link set; one with the same key is replaced.
        ''' </summary>
        Public Sub Add(ByVal rzLinkSet As LinkSet)
            Dim lstrKey As String = rzLinkSet.ValidLinkKey.ToString
            mzList.RemoveAll(Function(s) s.ValidLinkKey.ToString = lstrKey)
            mzList.Add(rzLinkSet)
        End Sub

        ''' <summary>
        ''' Adds a link to the link set of its key (made, with full access, when missing): as an
        ''' already saved link when rblnOriginal, else as an added one.
        ''' </summary>
        Public Sub AddLink(ByVal rzCILink As CILink, ByVal rblnOriginal As Boolean)
            If Not Exists(rzCILink.ValidLinkKey) Then Add(New LinkSet(rzCILink.ValidLinkKey, ge_AccessLevel.Full, False))
            If rblnOriginal Then
                Item(rzCILink.ValidLinkKey).CILinks.AddOriginal(rzCILink)
            Else
                Item(rzCILink.ValidLinkKey).CILinks.Add(rzCILink)
            End If
        End Sub

        Public Function Exists(ByVal rKey As Object) As Boolean
            Dim lstrKey As String = KeyText(rKey)
            Return mzList.Any(Function(s) s.ValidLinkKey.ToString = lstrKey)
        End Function

        ''' <summary>
        ''' A link set by key text or ValidLinkKey; Nothing when there is none.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal rKey As Object) As LinkSet
            Get
                Dim lstrKey As String = KeyText(rKey)
                Return mzList.FirstOrDefault(Function(s) s.ValidLinkKey.ToString = lstrKey)
            End Get
        End Property

        ''' <summary>
        ''' The targets of a key's links not marked for deletion (empty when there is no such set).
        ''' </summary>
        Public Function GetLinkTargets(ByVal rstrValidLinkKey As String) As KeyList
            If Not Exists(rstrValidLinkKey) Then Return New KeyList
            Return Item(rstrValidLinkKey).GetTargetIds
        End Function

    End Class

End Namespace
