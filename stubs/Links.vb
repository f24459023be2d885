' Part of the stand-in for the Weltavel servers and their client library: link definitions and valid links.
Imports System.Collections.Generic
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' A link definition: forward and backward text and the link's own form (fields, sections, display items, rules).
    ''' LNK:$ROOT holds the seven link system fields every link starts with (FLD:A$OLKID, FLD:A$OLKOBJ1ID,
    ''' FLD:A$OLKOBJ2ID, FLD:A$OLKVLKID, FLD:A$OLKDIR, FLD:A$LKCREATED, FLD:A$LKUPDATED); other links inherit them.
    ''' </summary>
    Public Class Link
        Inherits ItemType

        Public Enum LinkType
            CIToCILinkType
        End Enum

        Private mstrForwardText As String
        Private mstrBackwardText As String

        ''' <summary>
        ''' From a seed &lt;Link ID Name ForwardText BackwardText [Parent]&gt; holding Field, Section, DisplayItem and Rule elements.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement, ByVal rzParent As Link, ByVal rzLabelOf As Func(Of String, FieldDefCollection, String))
            MyBase.New(rzXml.@ID, rzXml.@Name)
            mstrForwardText = If(rzXml.@ForwardText, Name)
            mstrBackwardText = If(rzXml.@BackwardText, Name)
            mzItem = New FormPart(If(rzParent Is Nothing, {}, {rzParent.mzItem}), rzXml, rzLabelOf)
        End Sub

        Public ReadOnly Property ForwardText As String
            Get
                Return mstrForwardText
            End Get
        End Property

        Public ReadOnly Property BackwardText As String
            Get
                Return mstrBackwardText
            End Get
        End Property

        Public Function GetLinkText(ByVal reDirection As ValidLink.Direction) As String
            Return If(reDirection = ValidLink.Direction.Forward, mstrForwardText, mstrBackwardText)
        End Function

        Public ReadOnly Property Fields As FieldDefCollection
            Get
                Return CIFields
            End Get
        End Property

        Public ReadOnly Property DisplayItems As FormDisplayItemCollection
            Get
                Return CIDisplayItems
            End Get
        End Property

        Public ReadOnly Property Sections As FormSectionCollection
            Get
                Return CISections
            End Get
        End Property

        Public ReadOnly Property FieldRules As FieldRuleCollection
            Get
                Return CIFieldRules
            End Get
        End Property

        Public ReadOnly Property Type As LinkType
            Get
                Return LinkType.CIToCILinkType
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Cache.Links: link definitions by ID (each already holds the fields and form entries it inherits).
    ''' </summary>
    Public Class LinkCollection
        Inherits IdCollection(Of Link)

        Protected Overrides Function KeyOf(ByVal rzItem As Link) As String
            Return rzItem.ObjectID
        End Function

        Friend Sub Load(ByVal rzXml As XElement, ByVal rzLabelOf As Func(Of String, FieldDefCollection, String))
            For Each lzXml As XElement In rzXml.Elements("Link")
                Dim lzParent As Link = If(lzXml.@Parent Is Nothing, Nothing, GetByKey(lzXml.@Parent))
                AddItem(New Link(lzXml, lzParent, rzLabelOf))
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal rstrLinkID As String) As Link
            Get
                Return GetByKey(rstrLinkID)
            End Get
        End Property

        ''' <summary>
        ''' The link with its inherited fields and display items merged (they are merged when the store loads).
        ''' </summary>
        Public Function GetInheritedLink(ByVal rstrLinkID As String) As Link
            Return GetByKey(rstrLinkID)
        End Function

    End Class

    ''' <summary>
    ''' A valid link: which items (Part1, the source of the Forward direction) may be linked to which (Part2) with a link
    ''' definition. Type Forward is an ordinary link; LinkedChildStemToVersion links a version to others of its own type
    ''' (VLK:$HISTORY: a version and the version it succeeds); RootLinkedChildStemToVersion links a parent to its children.
    ''' </summary>
    Public Class ValidLink
        Inherits CacheObject

        Public Enum Direction
            Forward = 0
            Backward = 1
        End Enum

        Public Enum LinkType
            Forward
            LinkedChildStemToVersion
            RootLinkedChildStemToVersion
        End Enum

        Private mstrLinkObjectID As String
        Private meType As LinkType
        Private meInterTypeObjType As CIObject.CIObjectType
        Private mstrMatchingField As String
        Private mblnMultipleLinks As Boolean
        Private mzPart1, mzPart2 As ValidLinkPart

        ''' <summary>
        ''' From a seed &lt;ValidLink ID Name Link [Type InterTypeObjType MatchingField MultipleLinks]&gt; with &lt;Part1&gt; and &lt;Part2&gt;.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            MyBase.New(rzXml.@ID, rzXml.@Name)
            mstrLinkObjectID = rzXml.@Link
            meType = CType([Enum].Parse(GetType(LinkType), If(rzXml.@Type, "Forward"), True), LinkType)
            meInterTypeObjType = ValidTypeCriteria.ParseObjType(If(rzXml.@InterTypeObjType, "None"))
            mstrMatchingField = If(rzXml.@MatchingField, "")
            mblnMultipleLinks = (rzXml.@MultipleLinks = "true")
            mzPart1 = New ValidLinkPart(rzXml.Element("Part1"))
            mzPart2 = New ValidLinkPart(rzXml.Element("Part2"))
        End Sub

        Public ReadOnly Property LinkObjectID As String
            Get
                Return mstrLinkObjectID
            End Get
        End Property

        Public ReadOnly Property Type As LinkType
            Get
                Return meType
            End Get
        End Property

        ''' <summary>
        ''' For links within one type: whether they join stems or versions.
        ''' </summary>
        Public ReadOnly Property InterTypeObjType As CIObject.CIObjectType
            Get
                Return meInterTypeObjType
            End Get
        End Property

        ''' <summary>
        ''' Comma list of fields whose values must match between the linked items, "" = none.
        ''' </summary>
        Public ReadOnly Property MatchingField As String
            Get
                Return mstrMatchingField
            End Get
        End Property

        ''' <summary>
        ''' True when the same two items may be linked more than once.
        ''' </summary>
        Public ReadOnly Property MultipleLinks As Boolean
            Get
                Return mblnMultipleLinks
            End Get
        End Property

        Public ReadOnly Property Part1 As ValidLinkPart
            Get
                Return mzPart1
            End Get
        End Property

        Public ReadOnly Property Part2 As ValidLinkPart
            Get
                Return mzPart2
            End Get
        End Property

        Public Function SourcePart(ByVal reDirection As Direction) As ValidLinkPart
            Return If(reDirection = Direction.Forward, mzPart1, mzPart2)
        End Function

        Public Function TargetPart(ByVal reDirection As Direction) As ValidLinkPart
            Return If(reDirection = Direction.Forward, mzPart2, mzPart1)
        End Function

        Public Function GetAllTypeIDsPart1(ByVal reBasicType As ge_BasicObjectType) As KeyList
            Return mzPart1.GetTypeIDs(reBasicType)
        End Function

        Public Function GetAllTypeIDsPart2(ByVal reBasicType As ge_BasicObjectType) As KeyList
            Return mzPart2.GetTypeIDs(reBasicType)
        End Function

        Public Function ToString_NameAndObjectID() As String
            Return $"{Name} ({ObjectID})"
        End Function

        Public ReadOnly Property ReportingDbViewName As String
            Get
                Return "vw_Link_" & Name.ToValidSqlObjectName
            End Get
        End Property

        ''' <summary>
        ''' Checks that rzTarget may be linked from rzSourceCI with the valid link in the direction: the target part's
        ''' type criteria must accept the target's type, kind and status. Returns 0, or 8 with the reason in rzErr.
        ''' </summary>
        Public Shared Function ValidateTargetCI_ValidTypeCriteria(ByVal rzCache As SessionCache, ByVal rzSourceCI As CIObject, ByVal rzTarget As LiveObject,
                                                                   ByVal rzValidLink As ValidLink, ByVal reDirection As Direction, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lzSpec As ObjectSpec = If(TypeOf rzTarget Is CIObject, DirectCast(rzTarget, CIObject).ToObjectSpec, TryCast(rzTarget, ObjectSpec))
            If lzSpec Is Nothing OrElse Not rzValidLink.TargetPart(reDirection).MatchesItem(lzSpec, rzCache.CITypes) Then
                Return rzErr.AddError(WeltavelError.CIS005($"{rzCache.ResolveObjectReferences(rzTarget.ToString)} cannot be linked with '{rzValidLink.Name}'",
                                                            $"Source: {rzSourceCI.ObjectID}, target: {rzTarget.ObjectID}, valid link: {rzValidLink.ObjectID}, direction: {reDirection}"))
            End If
            Return 0
        End Function

    End Class

    ''' <summary>
    ''' Cache.ValidLinks: valid links by ID.
    ''' </summary>
    Public Class ValidLinkCollection
        Inherits IdCollection(Of ValidLink)

        Protected Overrides Function KeyOf(ByVal rzItem As ValidLink) As String
            Return rzItem.ObjectID
        End Function

        Default Public ReadOnly Property Item(ByVal rstrValidLinkID As String) As ValidLink
            Get
                Return GetByKey(rstrValidLinkID)
            End Get
        End Property

        ''' <summary>
        ''' The parent-child valid link (RootLinkedChildStemToVersion) whose child part accepts the type, Nothing when none.
        ''' </summary>
        Public Function FindOwningParentValidLinkForItemType(ByVal rstrItemTypeID As String, ByVal rzCache As SessionCache) As ValidLink
            Dim lzLineage As KeyList = rzCache.CITypes.GetAncestors(rstrItemTypeID)
            Return Me.FirstOrDefault(Function(v) v.Type = ValidLink.LinkType.RootLinkedChildStemToVersion AndAlso
                                                 v.Part2.ValidLinkTypes.GetAllItemTypeIDs.Contains(lzLineage))
        End Function

        ''' <summary>
        ''' The valid-link keys usable from items of the types: Forward keys where Part1 accepts one of the types, Backward
        ''' keys where Part2 does, on the item or version side as reBasicType says. With rblnIncludeInherited a part naming
        ''' an ancestor of a type counts too.
        ''' </summary>
        Public Function GetAllValidLinksKeysReferencingItemTypes(ByVal rzItemTypeIDs As KeyList, ByVal reBasicType As ge_BasicObjectType, ByVal rzCache As SessionCache, ByVal rblnIncludeInherited As Boolean) As Strings
            Dim lzTypes As New KeyList
            For Each lstrID As String In rzItemTypeIDs
                If rblnIncludeInherited Then
                    For Each lstrAncestor As String In rzCache.CITypes.GetAncestors(lstrID) : lzTypes.AddIfNotPresent(lstrAncestor) : Next
                Else
                    lzTypes.AddIfNotPresent(lstrID)
                End If
            Next
            Dim lzResult As New Strings
            For Each lzValidLink As ValidLink In Me
                If lzValidLink.Part1.GetTypeIDs(reBasicType).Contains(lzTypes) Then lzResult.AddIfNotPresent(New ValidLinkKey(lzValidLink.ObjectID, ValidLink.Direction.Forward).ToString)
                If lzValidLink.Part2.GetTypeIDs(reBasicType).Contains(lzTypes) Then lzResult.AddIfNotPresent(New ValidLinkKey(lzValidLink.ObjectID, ValidLink.Direction.Backward).ToString)
            Next
            Return lzResult
        End Function

        ''' <summary>
        ''' The valid link and direction of a key ("VLK:1:F"); Nothing when the valid link does not exist.
        ''' </summary>
        Public Function GetValidLinkFromKey(ByVal rstrValidLinkKey As String) As ValidLinkAndDirection
            Dim lzKey As New ValidLinkKey(rstrValidLinkKey)
            If Not Exists(lzKey.Id) Then Return Nothing
            Return New ValidLinkAndDirection(Item(lzKey.Id), lzKey.Direction)
        End Function

    End Class

    ''' <summary>
    ''' A valid link used in one direction. The key text is the valid link ID with ":F" (forward) or ":R" (reversed,
    ''' also read as ":B"), e.g. "VLK:1:F"; a bare ID means Forward. The Reporting DB Assistant reads the last letter.
    ''' </summary>
    Public Class ValidLinkKey

        Private mstrId As String
        Private meDirection As ValidLink.Direction

        Public Sub New(ByVal rstrKey As String)
            mstrId = rstrKey
            meDirection = ValidLink.Direction.Forward
            If rstrKey.Count(Function(c) c = ":"c) >= 2 Then
                If rstrKey.EndsWith(":F", StringComparison.OrdinalIgnoreCase) Then
                    mstrId = rstrKey.Substring(0, rstrKey.Length - 2)
                ElseIf rstrKey.EndsWith(":R", StringComparison.OrdinalIgnoreCase) OrElse rstrKey.EndsWith(":B", StringComparison.OrdinalIgnoreCase) Then
                    mstrId = rstrKey.Substring(0, rstrKey.Length - 2)
                    meDirection = ValidLink.Direction.Backward
                End If
            End If
        End Sub

        Public Sub New(ByVal rstrValidLinkID As String, ByVal reDirection As ValidLink.Direction)
            mstrId = rstrValidLinkID
            meDirection = reDirection
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return mstrId
            End Get
        End Property

        Public ReadOnly Property Direction As ValidLink.Direction
            Get
                Return meDirection
            End Get
        End Property

        Public Function ToReverseKey() As ValidLinkKey
            Return New ValidLinkKey(mstrId, If(meDirection = ValidLink.Direction.Forward, ValidLink.Direction.Backward, ValidLink.Direction.Forward))
        End Function

        Public Overloads Function Equals(ByVal rzOther As ValidLinkKey) As Boolean
            Return rzOther IsNot Nothing AndAlso String.Equals(ToString, rzOther.ToString, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function ToString() As String
            Return mstrId & If(meDirection = ValidLink.Direction.Forward, ":F", ":R")
        End Function

    End Class

    ''' <summary>
    ''' A valid link with the direction of the key it was found by.
    ''' </summary>
    Public Class ValidLinkAndDirection

        Private mzValidLink As ValidLink
        Private meDirection As ValidLink.Direction

        Friend Sub New(ByVal rzValidLink As ValidLink, ByVal reDirection As ValidLink.Direction)
            mzValidLink = rzValidLink
            meDirection = reDirection
        End Sub

        Public ReadOnly Property ValidLink As ValidLink
            Get
                Return mzValidLink
            End Get
        End Property

        Public ReadOnly Property Direction As ValidLink.Direction
            Get
                Return meDirection
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One end of a valid link: the kinds of item accepted and how many links an item must and may have.
    ''' </summary>
    Public Class ValidLinkPart

        ''' <summary>
        ''' Bit of CIObject.CIObjectType values that marks versions.
        ''' </summary>
        Public Enum ObjectType
            Version = CIObject.CIObjectType.CIVersion
        End Enum

        Private mintMinLinks, mintMaxLinks As Integer
        Private mblnListLink As Boolean
        Private mzTypes As New ValidLinkTypes

        ''' <summary>
        ''' From a seed &lt;Part1|Part2 [MinLinks MaxLinks ListLink]&gt; with &lt;Criteria ObjType ItemType [Statuses]/&gt; children.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            mintMinLinks = CInt(If(rzXml.@MinLinks, "0"))
            mintMaxLinks = CInt(If(rzXml.@MaxLinks, "0"))
            mblnListLink = (rzXml.@ListLink = "true")
            For Each lzXml As XElement In rzXml.Elements("Criteria")
                mzTypes.Add(New ValidTypeCriteria(ValidTypeCriteria.ParseObjType(lzXml.@ObjType), lzXml.@ItemType, New KeyList(New Strings(lzXml.@Statuses, {","c}, True, True))))
            Next
        End Sub

        Public ReadOnly Property MinLinks As Integer
            Get
                Return mintMinLinks
            End Get
        End Property

        ''' <summary>
        ''' 0 = unlimited.
        ''' </summary>
        Public ReadOnly Property MaxLinks As Integer
            Get
                Return mintMaxLinks
            End Get
        End Property

        ''' <summary>
        ''' True when lists of the source items show this link as a column.
        ''' </summary>
        Public ReadOnly Property ListLink As Boolean
            Get
                Return mblnListLink
            End Get
        End Property

        Public ReadOnly Property ValidLinkTypes As ValidLinkTypes
            Get
                Return mzTypes
            End Get
        End Property

        ''' <summary>
        ''' True when a criteria accepts the item: its type is the criteria type or below it, its kind is one the criteria
        ''' names and its status is in the criteria's list (an empty list accepts any status).
        ''' </summary>
        Public Function MatchesItem(ByVal rzItem As ObjectSpec, ByVal rzItemTypes As ItemTypeCollection) As Boolean
            Dim lzLineage As KeyList = rzItemTypes.GetAncestors(rzItem.CIType)
            For Each lzCriteria As ValidTypeCriteria In mzTypes
                If Not lzLineage.Contains(lzCriteria.CITypeID) Then Continue For
                If (CInt(lzCriteria.CIObjType) And CInt(rzItem.ObjType)) = 0 Then Continue For
                If lzCriteria.ValidStatusList.Count > 0 AndAlso Not lzCriteria.ValidStatusList.Contains(rzItem.Status) Then Continue For
                Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The criteria types on the item side (Item), the version side (Version) or both (the other values).
        ''' </summary>
        Friend Function GetTypeIDs(ByVal reBasicType As ge_BasicObjectType) As KeyList
            Dim lzResult As New KeyList
            For Each lzCriteria As ValidTypeCriteria In mzTypes
                Dim lblnVersion As Boolean = IsVersionKind(lzCriteria.CIObjType)
                Dim lblnItem As Boolean = (CInt(lzCriteria.CIObjType) And Not CInt(ObjectType.Version)) <> 0
                If (reBasicType = ge_BasicObjectType.Version AndAlso Not lblnVersion) OrElse (reBasicType = ge_BasicObjectType.Item AndAlso Not lblnItem) Then Continue For
                lzResult.AddIfNotPresent(lzCriteria.CITypeID)
            Next
            Return lzResult
        End Function

        Friend Shared Function IsVersionKind(ByVal reObjType As CIObject.CIObjectType) As Boolean
            Return (CInt(reObjType) And CInt(ObjectType.Version)) <> 0
        End Function

    End Class

    ''' <summary>
    ''' The type criteria of a valid-link part, 0-based.
    ''' </summary>
    Public Class ValidLinkTypes
        Inherits ListCollectionBase(Of ValidTypeCriteria)

        Friend Sub Add(ByVal rzCriteria As ValidTypeCriteria)
            mzList.Add(rzCriteria)
        End Sub

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As ValidTypeCriteria
            Get
                Return mzList(rintIndex)
            End Get
        End Property

        Public Function GetAllItemTypeIDs() As KeyList
            Dim lzResult As New KeyList
            For Each lzCriteria As ValidTypeCriteria In mzList
                lzResult.AddIfNotPresent(lzCriteria.CITypeID)
            Next
            Return lzResult
        End Function

    End Class

    ''' <summary>
    ''' One kind of item a valid-link part accepts: object kinds (flags of CIObject.CIObjectType), the item type (and
    ''' its descendants) and the allowed statuses (empty = any).
    ''' </summary>
    Public Class ValidTypeCriteria

        Private meObjType As CIObject.CIObjectType
        Private mstrCITypeID As String
        Private mzStatuses As KeyList

        Public Sub New(ByVal reObjType As CIObject.CIObjectType, ByVal rstrItemTypeID As String, ByVal rzValidStatuses As KeyList)
            meObjType = reObjType
            mstrCITypeID = rstrItemTypeID
            mzStatuses = If(rzValidStatuses, New KeyList)
        End Sub

        ''' <summary>
        ''' A comma list of CIObject.CIObjectType names Or-ed together ("NonVersionable,CIStem").
        ''' </summary>
        Friend Shared Function ParseObjType(ByVal rstrNames As String) As CIObject.CIObjectType
            Return CType([Enum].Parse(GetType(CIObject.CIObjectType), rstrNames, True), CIObject.CIObjectType)
        End Function

        Public ReadOnly Property CIObjType As CIObject.CIObjectType
            Get
                Return meObjType
            End Get
        End Property

        Public ReadOnly Property CITypeID As String
            Get
                Return mstrCITypeID
            End Get
        End Property

        Public ReadOnly Property ValidStatusList As KeyList
            Get
                Return mzStatuses
            End Get
        End Property

    End Class

End Namespace
