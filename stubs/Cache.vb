' Part of the stand-in for the Weltavel servers and their client library: the metadata cache (buckets, groups, users, roles, statuses, lifecycles).
Imports System.Collections
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' Base of the keyed collections (metadata, live objects, field values): items in the order added, found by ID
    ''' (without case) or 1-based position. A missing ID gives Nothing.
    ''' </summary>
    Public MustInherit Class IdCollection(Of T As Class)
        Inherits ListCollectionBase(Of T)

        Private mzIndex As New Dictionary(Of String, T)(StringComparer.OrdinalIgnoreCase)

        Protected MustOverride Function KeyOf(ByVal rzItem As T) As String

        ''' <summary>
        ''' Adds the item, or replaces the one held under the same ID in its place.
        ''' </summary>
        Friend Sub AddItem(ByVal rzItem As T)
            Dim lstrKey As String = KeyOf(rzItem)
            If mzIndex.ContainsKey(lstrKey) Then
                mzList(mzList.IndexOf(mzIndex(lstrKey))) = rzItem
            Else
                mzList.Add(rzItem)
            End If
            mzIndex(lstrKey) = rzItem
        End Sub

        Friend Function GetByKey(ByVal rKey As Object) As T
            If TypeOf rKey Is String Then
                Dim lzItem As T = Nothing
                mzIndex.TryGetValue(CStr(rKey), lzItem)
                Return lzItem
            End If
            Return mzList(CInt(rKey) - 1)
        End Function

        Friend Function TryGetItem(ByVal rstrKey As String, ByRef rzItem As T) As Boolean
            Return mzIndex.TryGetValue(rstrKey, rzItem)
        End Function

        Friend Sub RemoveItem(ByVal rstrKey As String)
            Dim lzItem As T = Nothing
            If mzIndex.TryGetValue(rstrKey, lzItem) Then
                mzList.Remove(lzItem)
                mzIndex.Remove(rstrKey)
            End If
        End Sub

        Public Function Exists(ByVal rstrKey As String) As Boolean
            Return rstrKey IsNot Nothing AndAlso mzIndex.ContainsKey(rstrKey)
        End Function

        ''' <summary>
        ''' The IDs in order.
        ''' </summary>
        Public ReadOnly Property KeyList As KeyList
            Get
                Return New KeyList(mzList.Select(Function(i) KeyOf(i)))
            End Get
        End Property

        Public ReadOnly Property Keys As IEnumerable(Of String)
            Get
                Return mzList.Select(Function(i) KeyOf(i)).ToList
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Base of the metadata objects held in the cache; ToString is the name.
    ''' </summary>
    Public Class CacheObject
        Inherits WeltavelObject

        Private mstrName As String

        Friend Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID)
            mstrName = If(rstrName, "")
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mstrName
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return mstrName
        End Function

    End Class

    ''' <summary>
    ''' The metadata of the connected database, shared by all sessions of the store.
    ''' </summary>
    Public Class SessionCache

        Private mzStore As Store
        Private mzCITypes As New ItemTypeCollection
        Private mzBuckets As New BucketCollection
        Private mzGroups As New GroupCollection
        Private mzUsers As New UserCollection
        Private mzLinks As New LinkCollection
        Private mzValidLinks As New ValidLinkCollection
        Private mzStatuses As New StatusCollection
        Private mzLifeCycles As New LifeCycleCollection
        Private mzRoles As New RoleCollection
        Private mzGeneralCache As GeneralObjectCache

        Friend Sub New(ByVal rzStore As Store)
            mzStore = rzStore
            mzGeneralCache = New GeneralObjectCache(rzStore)
        End Sub

        ''' <summary>
        ''' Loads the metadata elements of the seed (see seed.xml).
        ''' </summary>
        Friend Sub Load(ByVal rzSeed As XElement)
            For Each lzXml As XElement In rzSeed.Element("Roles").Elements("Role")
                mzRoles.AddItem(New Role(lzXml.@ID, lzXml.@Name))
            Next
            For Each lzXml As XElement In rzSeed.Element("Users").Elements("User")
                mzUsers.AddItem(New User(lzXml))
            Next
            For Each lzXml As XElement In rzSeed.Element("Groups").Elements("Group")
                mzGroups.AddItem(New Group(lzXml))
            Next
            For Each lzXml As XElement In rzSeed.Element("Statuses").Elements("Status")
                mzStatuses.AddItem(New Status(lzXml))
            Next
            For Each lzXml As XElement In rzSeed.Element("LifeCycles").Elements("LifeCycle")
                mzLifeCycles.AddItem(New LifeCycle(lzXml))
            Next
            mzLinks.Load(rzSeed.Element("Links"), AddressOf LabelOf)
            For Each lzXml As XElement In rzSeed.Element("ValidLinks").Elements("ValidLink")
                mzValidLinks.AddItem(New ValidLink(lzXml))
            Next
            mzCITypes.Load(rzSeed.Element("ItemTypes"), AddressOf LabelOf)
            For Each lzXml As XElement In rzSeed.Element("Buckets").Elements("Bucket")
                mzBuckets.AddItem(New Bucket(lzXml))
            Next
        End Sub

        ''' <summary>
        ''' The default label of a display item: the field's name, or the text of a valid link in the key's direction.
        ''' </summary>
        Private Function LabelOf(ByVal rstrObjectID As String, ByVal rzFields As FieldDefCollection) As String
            If rzFields.Exists(rstrObjectID) Then Return rzFields(rstrObjectID).Name
            If rstrObjectID.StartsWith("VLK:", StringComparison.OrdinalIgnoreCase) Then
                Dim lzKey As New ValidLinkKey(rstrObjectID)
                If mzValidLinks.Exists(lzKey.Id) AndAlso mzLinks.Exists(mzValidLinks(lzKey.Id).LinkObjectID) Then
                    Return mzLinks(mzValidLinks(lzKey.Id).LinkObjectID).GetLinkText(lzKey.Direction)
                End If
            End If
            Return rstrObjectID
        End Function

        Public ReadOnly Property CITypes As ItemTypeCollection
            Get
                Return mzCITypes
            End Get
        End Property

        Public ReadOnly Property Buckets As BucketCollection
            Get
                Return mzBuckets
            End Get
        End Property

        Public ReadOnly Property Groups As GroupCollection
            Get
                Return mzGroups
            End Get
        End Property

        Public ReadOnly Property Users As UserCollection
            Get
                Return mzUsers
            End Get
        End Property

        Public ReadOnly Property Links As LinkCollection
            Get
                Return mzLinks
            End Get
        End Property

        Public ReadOnly Property ValidLinks As ValidLinkCollection
            Get
                Return mzValidLinks
            End Get
        End Property

        Public ReadOnly Property Statuses As StatusCollection
            Get
                Return mzStatuses
            End Get
        End Property

        Public ReadOnly Property LifeCycles As LifeCycleCollection
            Get
                Return mzLifeCycles
            End Get
        End Property

        Public ReadOnly Property Roles As RoleCollection
            Get
                Return mzRoles
            End Get
        End Property

        ''' <summary>
        ''' True for any metadata object or item of the store.
        ''' </summary>
        Public Function Exists(ByVal rstrObjectID As String) As Boolean
            Return GetWeltavelObject(rstrObjectID) IsNot Nothing
        End Function

        ''' <summary>
        ''' The object spec of an item (CI, stem or version) of the store, Nothing when there is none.
        ''' </summary>
        Public Function GetObjectSpec(ByVal rstrObjectID As String) As ObjectSpec
            Return mzGeneralCache.GetObjectSpec(rstrObjectID)
        End Function

        ''' <summary>
        ''' Any metadata object or item of the store by ID, Nothing when there is none.
        ''' </summary>
        Public Function GetWeltavelObject(ByVal rstrObjectID As String) As WeltavelObject
            If rstrObjectID Is Nothing OrElse rstrObjectID = "" Then Return Nothing
            Dim lzMeta As WeltavelObject = FindMetadata(rstrObjectID)
            If lzMeta IsNot Nothing Then Return lzMeta
            SyncLock mzStore.SyncRoot
                Dim lzObject As LiveObject = Nothing
                If mzStore.Objects.TryGetValue(rstrObjectID, lzObject) Then Return lzObject
            End SyncLock
            Return Nothing
        End Function

        Private Function FindMetadata(ByVal rstrObjectID As String) As WeltavelObject
            Dim lzFound As WeltavelObject = Nothing
            For Each lzLookup As Func(Of String, WeltavelObject) In New Func(Of String, WeltavelObject)() {
                    Function(id) mzCITypes.GetByKey(id), Function(id) mzLinks.GetByKey(id), Function(id) mzBuckets.GetByKey(id),
                    Function(id) mzGroups.GetByKey(id), Function(id) mzUsers.GetByKey(id), Function(id) mzRoles.GetByKey(id),
                    Function(id) mzStatuses.GetByKey(id), Function(id) mzLifeCycles.GetByKey(id), Function(id) mzValidLinks.GetByKey(id)}
                lzFound = lzLookup(rstrObjectID)
                If lzFound IsNot Nothing Then Return lzFound
            Next
            Return Nothing
        End Function

        Public Function GetGeneralObjectCache() As GeneralObjectCache
            Return mzGeneralCache
        End Function

        ''' <summary>
        ''' The transitions allowed from a status in the lifecycle of an item type.
        ''' </summary>
        Public Function GetValidTransitions(ByVal rstrItemTypeID As String, ByVal rstrFromStatusID As String, ByVal rblnElevatedAdmin As Boolean) As LifeCycleTransitionCollection
            Dim lzType As ItemType = mzCITypes(rstrItemTypeID)
            If lzType Is Nothing OrElse Not mzLifeCycles.Exists(lzType.LifeCycleObjectId) Then Return New LifeCycleTransitionCollection
            Return mzLifeCycles(lzType.LifeCycleObjectId).GetValidTransitions(rstrFromStatusID, rblnElevatedAdmin)
        End Function

        ''' <summary>
        ''' Replaces each "{ObjectID}" in display text by the display name of that object (unknown IDs stay).
        ''' </summary>
        Public Function ResolveObjectReferences(ByVal rstrText As String) As String
            If rstrText Is Nothing Then Return ""
            Return Regex.Replace(rstrText, "\{([A-Za-z]+:[^{}]+)\}", Function(m) If(Exists(m.Groups(1).Value), ToString(m.Groups(1).Value), m.Value))
        End Function

        ''' <summary>
        ''' Display name of an object, or of a "/"-joined list of IDs such as a group/user pair "GRP:1/USR:2"
        ''' (parts that are no known ID are shown as they are, empty parts are left out).
        ''' </summary>
        Public Overloads Function ToString(ByVal rstrObjectID As String) As String
            If rstrObjectID Is Nothing Then Return ""
            Dim lzParts As New List(Of String)
            For Each lstrPart As String In rstrObjectID.Split("/"c)
                If lstrPart = "" Then Continue For
                Dim lzObject As WeltavelObject = GetWeltavelObject(lstrPart)
                If lzObject Is Nothing Then
                    lzParts.Add(lstrPart)
                ElseIf TypeOf lzObject Is User Then
                    lzParts.Add(DirectCast(lzObject, User).FullName)
                ElseIf TypeOf lzObject Is CacheObject Then
                    lzParts.Add(lzObject.ToString)
                Else
                    lzParts.Add(ResolveObjectReferences(lzObject.ToString))
                End If
            Next
            Return String.Join(" / ", lzParts)
        End Function

        ''' <summary>
        ''' A field definition with this ID in any item type (item or version fields) or link.
        ''' </summary>
        Friend Function FindFieldDef(ByVal rstrFieldID As String) As FieldDef
            For Each lzType As ItemType In mzCITypes
                If lzType.CIFields.Exists(rstrFieldID) Then Return lzType.CIFields(rstrFieldID)
                If lzType.CIVFields.Exists(rstrFieldID) Then Return lzType.CIVFields(rstrFieldID)
            Next
            For Each lzLink As Link In mzLinks
                If lzLink.Fields.Exists(rstrFieldID) Then Return lzLink.Fields(rstrFieldID)
            Next
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Object specs of the items of the store, for formatting.
    ''' </summary>
    Public Class GeneralObjectCache

        Private mzStore As Store

        Friend Sub New(ByVal rzStore As Store)
            mzStore = rzStore
        End Sub

        Public Function Exists(ByVal rstrObjectID As String) As Boolean
            Return GetObjectSpec(rstrObjectID) IsNot Nothing
        End Function

        ''' <summary>
        ''' The spec of a CI, stem or version of the store, Nothing when there is none.
        ''' </summary>
        Public Function GetObjectSpec(ByVal rstrObjectID As String) As ObjectSpec
            If rstrObjectID Is Nothing OrElse rstrObjectID = "" Then Return Nothing
            SyncLock mzStore.SyncRoot
                Dim lzObject As LiveObject = Nothing
                If Not mzStore.Objects.TryGetValue(rstrObjectID, lzObject) Then Return Nothing
                If TypeOf lzObject Is CIObject Then Return DirectCast(lzObject, CIObject).ToObjectSpec
                If TypeOf lzObject Is ObjectSpec Then Return DirectCast(lzObject, ObjectSpec)
            End SyncLock
            Return Nothing
        End Function

    End Class

#Region " Buckets "

    ''' <summary>
    ''' A bucket of items and the item types that may be created in it.
    ''' </summary>
    Public Class Bucket
        Inherits CacheObject

        Private mzValidItemTypes As KeyList
        Friend ReadOnly ReadGroups As KeyList

        ''' <summary>
        ''' From a seed &lt;Bucket ID Name ItemTypes="TYP:1,TYP:2" [ReadGroups="GRP:1"]/&gt;; no ReadGroups = all users may read it.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            MyBase.New(rzXml.@ID, rzXml.@Name)
            mzValidItemTypes = New KeyList(New Strings(rzXml.@ItemTypes, {","c}, True, True))
            ReadGroups = New KeyList(New Strings(rzXml.@ReadGroups, {","c}, True, True))
        End Sub

        Public ReadOnly Property ValidItemTypes As KeyList
            Get
                Return mzValidItemTypes
            End Get
        End Property

        Public Function IsTypeInBucket(ByVal rstrItemTypeID As String) As Boolean
            Return mzValidItemTypes.Contains(rstrItemTypeID)
        End Function

    End Class

    Public Class BucketCollection
        Inherits IdCollection(Of Bucket)

        Protected Overrides Function KeyOf(ByVal rzItem As Bucket) As String
            Return rzItem.ObjectID
        End Function

        ''' <summary>
        ''' By ID or 1-based position.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal rKey As Object) As Bucket
            Get
                Return GetByKey(rKey)
            End Get
        End Property

        ''' <summary>
        ''' The buckets in which items of the type may be created.
        ''' </summary>
        Public Function GetAllBucketsForType(ByVal rstrItemTypeID As String) As BucketCollection
            Dim lzResult As New BucketCollection
            For Each lzBucket As Bucket In Me
                If lzBucket.IsTypeInBucket(rstrItemTypeID) Then lzResult.AddItem(lzBucket)
            Next
            Return lzResult
        End Function

    End Class

#End Region

#Region " Groups, users and roles "

    ''' <summary>
    ''' A group of users; a workflow group is a work queue that items can be assigned to.
    ''' </summary>
    Public Class Group
        Inherits CacheObject

        Private mblnIsWorkflow As Boolean
        ''' <summary>
        ''' User ID to the role IDs the user holds in this group.
        ''' </summary>
        Friend ReadOnly Members As New Dictionary(Of String, KeyList)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' From a seed &lt;Group ID Name IsWorkflow&gt; with &lt;Member User Roles="ROL:1,ROL:2"/&gt; children.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            MyBase.New(rzXml.@ID, rzXml.@Name)
            mblnIsWorkflow = (rzXml.@IsWorkflow = "true")
            For Each lzMember As XElement In rzXml.Elements("Member")
                Members(lzMember.@User) = New KeyList(New Strings(lzMember.@Roles, {","c}, True, True))
            Next
        End Sub

        Public ReadOnly Property IsWorkflow As Boolean
            Get
                Return mblnIsWorkflow
            End Get
        End Property

    End Class

    Public Class GroupCollection
        Inherits IdCollection(Of Group)

        Public Sub New()
        End Sub

        Protected Overrides Function KeyOf(ByVal rzItem As Group) As String
            Return rzItem.ObjectID
        End Function

        Public Sub Add(ByVal rzGroup As Group)
            AddItem(rzGroup)
        End Sub

        ''' <summary>
        ''' By group ID, or by 1-based position when rKey is a number.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal rKey As Object) As Group
            Get
                Return GetByKey(rKey)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A group with the IDs of its user members.
    ''' </summary>
    Public Class GroupMemberList

        Private mstrGroupID As String
        Private mzMemberIDs As KeyList

        Friend Sub New(ByVal rzGroup As Group)
            mstrGroupID = rzGroup.ObjectID
            mzMemberIDs = New KeyList(rzGroup.Members.Keys)
        End Sub

        Public ReadOnly Property GroupID As String
            Get
                Return mstrGroupID
            End Get
        End Property

        Public ReadOnly Property MemberIDs As KeyList
            Get
                Return mzMemberIDs
            End Get
        End Property

    End Class

    Public Class GroupMemberListCollection
        Inherits ListCollectionBase(Of GroupMemberList)

        Friend Sub Add(ByVal rzList As GroupMemberList)
            mzList.Add(rzList)
        End Sub

    End Class

    ''' <summary>
    ''' A member's membership of one group, with the roles held there.
    ''' </summary>
    Public Class GroupMembership

        Private mstrGroupObjectID As String
        Private mzRoles As KeyList

        Friend Sub New(ByVal rstrGroupObjectID As String, ByVal rzRoles As KeyList)
            mstrGroupObjectID = rstrGroupObjectID
            mzRoles = New KeyList(rzRoles)
        End Sub

        Public ReadOnly Property GroupObjectID As String
            Get
                Return mstrGroupObjectID
            End Get
        End Property

        Public ReadOnly Property Roles As KeyList
            Get
                Return mzRoles
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The group memberships of one member.
    ''' </summary>
    Public Class MemberPrivileges

        Private mzMemberships As New List(Of GroupMembership)

        ''' <summary>
        ''' The memberships of rstrMemberID in the groups of the cache.
        ''' </summary>
        Friend Sub New(ByVal rstrMemberID As String, ByVal rzGroups As GroupCollection)
            For Each lzGroup As Group In rzGroups
                If lzGroup.Members.ContainsKey(rstrMemberID) Then mzMemberships.Add(New GroupMembership(lzGroup.ObjectID, lzGroup.Members(rstrMemberID)))
            Next
        End Sub

        Public ReadOnly Property GroupMemberships As List(Of GroupMembership)
            Get
                Return mzMemberships
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A user of the database.
    ''' </summary>
    Public Class User
        Inherits CacheObject

        ''' <summary>
        ''' What the user may do: None may not log on, ReadOnly may only read, Full may change items.
        ''' </summary>
        Public Enum eAccessLevel
            None = 0
            [ReadOnly] = 1
            Full = 2
        End Enum

        Private mstrUserid, mstrFirstName, mstrSurname, mstrEmail, mstrCompany, mstrPhone1, mstrPhone2, mstrPhone3 As String
        Private mstrAddress, mstrDepartment, mstrJobTitle, mstrNotes As String
        Private mblnIsAdministrator, mblnIsEnabled As Boolean
        Private meAccessLevel As eAccessLevel
        Private mintCacheUpdateLevel As Integer

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrUserid As String, ByVal rstrFirstName As String, ByVal rstrSurname As String, ByVal rstrEmail As String,
                       ByVal rstrCompany As String, ByVal rstrPhone1 As String, ByVal rstrPhone2 As String, ByVal rstrPhone3 As String, ByVal rstrAddress As String,
                       ByVal rstrDepartment As String, ByVal rstrJobTitle As String, ByVal rstrNotes As String, ByVal rblnIsAdministrator As Boolean,
                       ByVal rblnIsEnabled As Boolean, ByVal reAccessLevel As eAccessLevel, ByVal rintCacheUpdateLevel As Integer)
            MyBase.New(rstrObjectID, (rstrFirstName & " " & rstrSurname).Trim)
            mstrUserid = rstrUserid
            mstrFirstName = rstrFirstName
            mstrSurname = rstrSurname
            mstrEmail = rstrEmail
            mstrCompany = rstrCompany
            mstrPhone1 = rstrPhone1
            mstrPhone2 = rstrPhone2
            mstrPhone3 = rstrPhone3
            mstrAddress = rstrAddress
            mstrDepartment = rstrDepartment
            mstrJobTitle = rstrJobTitle
            mstrNotes = rstrNotes
            mblnIsAdministrator = rblnIsAdministrator
            mblnIsEnabled = rblnIsEnabled
            meAccessLevel = reAccessLevel
            mintCacheUpdateLevel = rintCacheUpdateLevel
        End Sub

        ''' <summary>
        ''' From a seed &lt;User ID Userid Password FirstName Surname ... IsAdministrator IsEnabled AccessLevel/&gt;.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            Me.New(rzXml.@ID, rzXml.@Userid, If(rzXml.@FirstName, ""), If(rzXml.@Surname, ""), If(rzXml.@Email, ""), If(rzXml.@Company, ""),
                   If(rzXml.@Phone1, ""), If(rzXml.@Phone2, ""), If(rzXml.@Phone3, ""), If(rzXml.@Address, ""), If(rzXml.@Department, ""),
                   If(rzXml.@JobTitle, ""), If(rzXml.@Notes, ""), rzXml.@IsAdministrator = "true", rzXml.@IsEnabled <> "false",
                   CType([Enum].Parse(GetType(eAccessLevel), If(rzXml.@AccessLevel, "Full"), True), eAccessLevel), 0)
        End Sub

        Public ReadOnly Property Userid As String
            Get
                Return mstrUserid
            End Get
        End Property

        Public ReadOnly Property FirstName As String
            Get
                Return mstrFirstName
            End Get
        End Property

        Public ReadOnly Property Surname As String
            Get
                Return mstrSurname
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return Name
            End Get
        End Property

        ''' <summary>
        ''' "Full Name (userid)".
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                Return $"{FullName} ({mstrUserid})"
            End Get
        End Property

        Public ReadOnly Property EmailAddress As String
            Get
                Return mstrEmail
            End Get
        End Property

        Public ReadOnly Property Company As String
            Get
                Return mstrCompany
            End Get
        End Property

        Public ReadOnly Property Phone1 As String
            Get
                Return mstrPhone1
            End Get
        End Property

        Public ReadOnly Property Phone2 As String
            Get
                Return mstrPhone2
            End Get
        End Property

        Public ReadOnly Property Phone3 As String
            Get
                Return mstrPhone3
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return mstrAddress
            End Get
        End Property

        Public ReadOnly Property Department As String
            Get
                Return mstrDepartment
            End Get
        End Property

        Public ReadOnly Property JobTitle As String
            Get
                Return mstrJobTitle
            End Get
        End Property

        Public ReadOnly Property Notes As String
            Get
                Return mstrNotes
            End Get
        End Property

        Public ReadOnly Property IsAdministrator As Boolean
            Get
                Return mblnIsAdministrator
            End Get
        End Property

        Public ReadOnly Property IsEnabled As Boolean
            Get
                Return mblnIsEnabled
            End Get
        End Property

        Public ReadOnly Property AccessLevel As eAccessLevel
            Get
                Return meAccessLevel
            End Get
        End Property

        ''' <summary>
        ''' Counts the updates of this user record (raised by UpdateUser).
        ''' </summary>
        Public ReadOnly Property CacheUpdateLevel As Integer
            Get
                Return mintCacheUpdateLevel
            End Get
        End Property

        ''' <summary>
        ''' True when any of the fields a user may edit differs from rzOther.
        ''' </summary>
        Public Function IsChanged(ByVal rzOther As User) As Boolean
            Return mstrEmail <> rzOther.mstrEmail OrElse mstrPhone1 <> rzOther.mstrPhone1 OrElse mstrPhone2 <> rzOther.mstrPhone2 OrElse
                   mstrPhone3 <> rzOther.mstrPhone3 OrElse mstrAddress <> rzOther.mstrAddress OrElse mstrDepartment <> rzOther.mstrDepartment OrElse
                   mstrJobTitle <> rzOther.mstrJobTitle OrElse mstrNotes <> rzOther.mstrNotes OrElse mstrCompany <> rzOther.mstrCompany
        End Function

        ''' <summary>
        ''' A copy with the editable fields of rzEdited and the next update level.
        ''' </summary>
        Friend Function WithEdits(ByVal rzEdited As User) As User
            Return New User(ObjectID, mstrUserid, mstrFirstName, mstrSurname, rzEdited.mstrEmail, rzEdited.mstrCompany, rzEdited.mstrPhone1, rzEdited.mstrPhone2,
                            rzEdited.mstrPhone3, rzEdited.mstrAddress, rzEdited.mstrDepartment, rzEdited.mstrJobTitle, rzEdited.mstrNotes,
                            mblnIsAdministrator, mblnIsEnabled, meAccessLevel, mintCacheUpdateLevel + 1)
        End Function

    End Class

    Public Class UserCollection
        Inherits IdCollection(Of User)

        Protected Overrides Function KeyOf(ByVal rzItem As User) As String
            Return rzItem.ObjectID
        End Function

        Default Public ReadOnly Property Item(ByVal rstrUserID As String) As User
            Get
                Return GetByKey(rstrUserID)
            End Get
        End Property

        ''' <summary>
        ''' The user with this logon name (without case), Nothing when there is none.
        ''' </summary>
        Public Function GetUserFromUserID(ByVal rstrUserid As String) As User
            Return Me.FirstOrDefault(Function(u) String.Equals(u.Userid, rstrUserid, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    ''' <summary>
    ''' A role a member holds in a group. The role "ROL:$PUBLISHER" lets the member publish to the group.
    ''' </summary>
    Public Class Role
        Inherits CacheObject

        Friend Const PUBLISHER As String = "ROL:$PUBLISHER"

        Friend Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

    End Class

    Public Class RoleCollection
        Inherits IdCollection(Of Role)

        Protected Overrides Function KeyOf(ByVal rzItem As Role) As String
            Return rzItem.ObjectID
        End Function

        Default Public ReadOnly Property Item(ByVal rstrRoleID As String) As Role
            Get
                Return GetByKey(rstrRoleID)
            End Get
        End Property

    End Class

#End Region

#Region " Statuses and lifecycles "

    ''' <summary>
    ''' A lifecycle status. Items in a final status are closed; items in a workflow status sit in their assignee's queue.
    ''' </summary>
    Public Class Status
        Inherits CacheObject

        Private mblnIsFinal As Boolean
        Private mblnIsWorkFlow As Boolean

        Friend Sub New(ByVal rzXml As XElement)
            MyBase.New(rzXml.@ID, rzXml.@Name)
            mblnIsFinal = (rzXml.@IsFinal = "true")
            mblnIsWorkFlow = (rzXml.@IsWorkFlow = "true")
        End Sub

        Public ReadOnly Property IsFinal As Boolean
            Get
                Return mblnIsFinal
            End Get
        End Property

        Public ReadOnly Property IsWorkFlow As Boolean
            Get
                Return mblnIsWorkFlow
            End Get
        End Property

    End Class

    Public Class StatusCollection
        Inherits IdCollection(Of Status)

        Protected Overrides Function KeyOf(ByVal rzItem As Status) As String
            Return rzItem.ObjectID
        End Function

        Default Public ReadOnly Property Item(ByVal rstrStatusID As String) As Status
            Get
                Return GetByKey(rstrStatusID)
            End Get
        End Property

        ''' <summary>
        ''' The statuses that are (or are not) final.
        ''' </summary>
        Public Function GetAllStatuses_FinalState(ByVal rblnFinal As Boolean) As StatusCollection
            Dim lzResult As New StatusCollection
            For Each lzStatus As Status In Me
                If lzStatus.IsFinal = rblnFinal Then lzResult.AddItem(lzStatus)
            Next
            Return lzResult
        End Function

    End Class

    ''' <summary>
    ''' A lifecycle: the initial status and the transitions between statuses. Transitions marked not normal
    ''' are offered only in elevated admin mode, which also offers every other status of the lifecycle.
    ''' </summary>
    Public Class LifeCycle
        Inherits CacheObject

        Private mstrInitialStatus As String
        Private mzTransitions As New List(Of Tuple(Of String, String, Boolean))

        ''' <summary>
        ''' From a seed &lt;LifeCycle ID Name Initial&gt; with &lt;Transition From To [Normal="false"]/&gt; children.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            MyBase.New(rzXml.@ID, rzXml.@Name)
            mstrInitialStatus = rzXml.@Initial
            For Each lzXml As XElement In rzXml.Elements("Transition")
                mzTransitions.Add(Tuple.Create(lzXml.@From, lzXml.@To, lzXml.@Normal <> "false"))
            Next
        End Sub

        Public ReadOnly Property InitialStatusObjectId As String
            Get
                Return mstrInitialStatus
            End Get
        End Property

        Public Function GetValidTransitions(ByVal rstrFromStatusID As String, ByVal rblnElevatedAdmin As Boolean) As LifeCycleTransitionCollection
            Dim lzResult As New LifeCycleTransitionCollection
            For Each lzTransition In mzTransitions
                If Not String.Equals(lzTransition.Item1, rstrFromStatusID, StringComparison.OrdinalIgnoreCase) Then Continue For
                If lzTransition.Item3 OrElse rblnElevatedAdmin Then lzResult.Add(New LifeCycleTransition(lzTransition.Item2, lzTransition.Item3))
            Next
            If rblnElevatedAdmin Then
                For Each lstrStatus As String In GetStatusIDs()
                    If Not String.Equals(lstrStatus, rstrFromStatusID, StringComparison.OrdinalIgnoreCase) AndAlso Not lzResult.KeyList.Contains(lstrStatus) Then
                        lzResult.Add(New LifeCycleTransition(lstrStatus, False))
                    End If
                Next
            End If
            Return lzResult
        End Function

        Public Function GetAllStatuses(ByVal rzCache As SessionCache) As StatusCollection
            Dim lzResult As New StatusCollection
            For Each lstrStatus As String In GetStatusIDs()
                If rzCache.Statuses.Exists(lstrStatus) Then lzResult.AddItem(rzCache.Statuses(lstrStatus))
            Next
            Return lzResult
        End Function

        Private Function GetStatusIDs() As KeyList
            Dim lzIDs As New KeyList(mstrInitialStatus)
            For Each lzTransition In mzTransitions
                lzIDs.AddIfNotPresent(lzTransition.Item1)
                lzIDs.AddIfNotPresent(lzTransition.Item2)
            Next
            Return lzIDs
        End Function

    End Class

    Public Class LifeCycleCollection
        Inherits IdCollection(Of LifeCycle)

        Protected Overrides Function KeyOf(ByVal rzItem As LifeCycle) As String
            Return rzItem.ObjectID
        End Function

        Default Public ReadOnly Property Item(ByVal rstrLifeCycleID As String) As LifeCycle
            Get
                Return GetByKey(rstrLifeCycleID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An allowed change to a status; not normal = offered to elevated administrators only.
    ''' </summary>
    Public Class LifeCycleTransition

        Private mstrToStatus As String
        Private mblnIsNormal As Boolean

        Friend Sub New(ByVal rstrToStatus As String, ByVal rblnIsNormal As Boolean)
            mstrToStatus = rstrToStatus
            mblnIsNormal = rblnIsNormal
        End Sub

        Public ReadOnly Property ToStatusObjectID As String
            Get
                Return mstrToStatus
            End Get
        End Property

        Public ReadOnly Property IsNormal As Boolean
            Get
                Return mblnIsNormal
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Transitions from one status, 1-based.
    ''' </summary>
    Public Class LifeCycleTransitionCollection
        Inherits ListCollectionBase(Of LifeCycleTransition)

        Friend Sub Add(ByVal rzTransition As LifeCycleTransition)
            mzList.Add(rzTransition)
        End Sub

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As LifeCycleTransition
            Get
                Return mzList(rintIndex - 1)
            End Get
        End Property

        ''' <summary>
        ''' The target status IDs.
        ''' </summary>
        Public ReadOnly Property KeyList As KeyList
            Get
                Return New KeyList(mzList.Select(Function(t) t.ToStatusObjectID))
            End Get
        End Property

    End Class

#End Region

End Namespace
