' Part of the stand-in for the Weltavel servers and their client library: item types and their hierarchy.
Imports System.Collections.Generic
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' An item type: the item (stem or non-versionable CI) form and, for versionable types, the version form, each with
    ''' fields, sections, display items and rules; lifecycle, category and flags. A type inherits the forms of its parent
    ''' type. TYP:$ROOT is the root of the hierarchy; TYP:$VER and TYP:$NONVER are templates (not built types) whose
    ''' forms hold the system fields of versionable and non-versionable types.
    ''' </summary>
    Public Class ItemType
        Inherits CacheObject

        ''' <summary>
        ''' Category of a type: eCategoryNone for the root and templates, Item for item types, Link for link definitions.
        ''' </summary>
        Public Enum CategoryType
            eCategoryNone
            Item
            Link
        End Enum

        Friend mzItem As FormPart
        Friend mzVersion As FormPart
        Private meCategory As CategoryType
        Private mstrParentID As String = ""
        Private mblnCreatable, mblnListAllowed, mblnVersionable, mblnTemplate As Boolean
        Private mstrLifeCycle As String = ""
        Private mzThresholdXml As New List(Of XElement)
        Private mzThresholds As New ThresholdCollection
        Friend ReadGroups As New KeyList

        ''' <summary>
        ''' For Link, which keeps its form in the item part.
        ''' </summary>
        Friend Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
            meCategory = CategoryType.Link
            mzItem = New FormPart
            mzVersion = New FormPart
        End Sub

        ''' <summary>
        ''' From a seed &lt;ItemType ID Name [Parent Category Creatable ListAllowed Versionable Template LifeCycle ReadGroups]&gt;
        ''' with &lt;Item&gt; and &lt;Version&gt; form parts and &lt;Threshold/&gt; rules; rzParent is the loaded parent (Nothing for the root).
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement, ByVal rzParent As ItemType, ByVal rzLabelOf As Func(Of String, FieldDefCollection, String))
            MyBase.New(rzXml.@ID, rzXml.@Name)
            meCategory = CType([Enum].Parse(GetType(CategoryType), If(rzXml.@Category, "Item"), True), CategoryType)
            mblnCreatable = (rzXml.@Creatable = "true")
            mblnListAllowed = (rzXml.@ListAllowed <> "false")
            mblnVersionable = (rzXml.@Versionable = "true")
            mblnTemplate = (rzXml.@Template = "true")
            ReadGroups = New KeyList(New Strings(rzXml.@ReadGroups, {","c}, True, True))
            If rzParent Is Nothing Then
                mzItem = New FormPart({}, rzXml.Element("Item"), rzLabelOf)
                ' The root's version part starts from its item part (system fields of every version).
                mzVersion = New FormPart({mzItem}, rzXml.Element("Version"), rzLabelOf)
            Else
                ' Templates pass on their forms but are not in the hierarchy: their children hang under the template's parent.
                mstrParentID = If(rzParent.IsTemplate, rzParent.ParentID, rzParent.ObjectID)
                mzItem = New FormPart({rzParent.mzItem}, rzXml.Element("Item"), rzLabelOf)
                mzVersion = New FormPart({rzParent.mzVersion}, rzXml.Element("Version"), rzLabelOf)
                mzThresholdXml.AddRange(rzParent.mzThresholdXml)
                If mstrLifeCycle = "" Then mstrLifeCycle = rzParent.mstrLifeCycle
            End If
            If rzXml.@LifeCycle IsNot Nothing Then mstrLifeCycle = rzXml.@LifeCycle
            mzThresholdXml.AddRange(rzXml.Elements("Threshold"))
            mzThresholds = New ThresholdCollection(mzThresholdXml)
        End Sub

        ''' <summary>
        ''' A type for dictionary display: rzItemType with the forms of the template (TYP:$VER or TYP:$NONVER) merged in.
        ''' </summary>
        Public Sub New(ByVal rzTemplate As ItemType, ByVal rzItemType As ItemType)
            MyBase.New(rzItemType.ObjectID, rzItemType.Name)
            meCategory = rzItemType.meCategory
            mstrParentID = rzItemType.mstrParentID
            mblnCreatable = rzItemType.mblnCreatable
            mblnListAllowed = rzItemType.mblnListAllowed
            mblnVersionable = rzItemType.mblnVersionable
            mstrLifeCycle = rzItemType.mstrLifeCycle
            ReadGroups = rzItemType.ReadGroups
            mzThresholdXml = rzItemType.mzThresholdXml
            mzThresholds = rzItemType.mzThresholds
            mzItem = New FormPart({rzTemplate.mzItem, rzItemType.mzItem}, Nothing, Nothing)
            mzVersion = New FormPart({rzTemplate.mzVersion, rzItemType.mzVersion}, Nothing, Nothing)
        End Sub

        Public ReadOnly Property Category As CategoryType
            Get
                Return meCategory
            End Get
        End Property

        Friend ReadOnly Property ParentID As String
            Get
                Return mstrParentID
            End Get
        End Property

        Friend ReadOnly Property IsTemplate As Boolean
            Get
                Return mblnTemplate
            End Get
        End Property

        Public ReadOnly Property CIFields As FieldDefCollection
            Get
                Return mzItem.Fields
            End Get
        End Property

        Public ReadOnly Property CIDisplayItems As FormDisplayItemCollection
            Get
                Return mzItem.DisplayItems
            End Get
        End Property

        Public ReadOnly Property CISections As FormSectionCollection
            Get
                Return mzItem.Sections
            End Get
        End Property

        Public ReadOnly Property CIFieldRules As FieldRuleCollection
            Get
                Return mzItem.Rules
            End Get
        End Property

        ''' <summary>
        ''' Comma list of the fields lists sort by, "" = none.
        ''' </summary>
        Public ReadOnly Property CISortFields As String
            Get
                Return mzItem.SortFields
            End Get
        End Property

        ''' <summary>
        ''' The version form's fields (empty for types that are not versionable).
        ''' </summary>
        Public ReadOnly Property CIVFields As FieldDefCollection
            Get
                Return VersionPart.Fields
            End Get
        End Property

        Public ReadOnly Property CIVDisplayItems As FormDisplayItemCollection
            Get
                Return VersionPart.DisplayItems
            End Get
        End Property

        Public ReadOnly Property CIVSections As FormSectionCollection
            Get
                Return VersionPart.Sections
            End Get
        End Property

        Public ReadOnly Property CIVFieldRules As FieldRuleCollection
            Get
                Return VersionPart.Rules
            End Get
        End Property

        Public ReadOnly Property CIVSortFields As String
            Get
                Return VersionPart.SortFields
            End Get
        End Property

        Private ReadOnly Property VersionPart As FormPart
            Get
                Return If(mblnVersionable, mzVersion, EmptyPart)
            End Get
        End Property

        Private Shared ReadOnly EmptyPart As New FormPart

        Public ReadOnly Property IsCreatable As Boolean
            Get
                Return mblnCreatable
            End Get
        End Property

        Public ReadOnly Property IsListAllowed As Boolean
            Get
                Return mblnListAllowed
            End Get
        End Property

        Public ReadOnly Property IsRoot As Boolean
            Get
                Return mstrParentID = "" AndAlso meCategory <> CategoryType.Link
            End Get
        End Property

        Public ReadOnly Property IsVersionable As Boolean
            Get
                Return mblnVersionable
            End Get
        End Property

        ''' <summary>
        ''' Key into Cache.LifeCycles (inherited from the parent type when the type names none).
        ''' </summary>
        Public ReadOnly Property LifeCycleObjectId As String
            Get
                Return mstrLifeCycle
            End Get
        End Property

        Public Function GetStatusesInLifecycle(ByVal rzCache As SessionCache) As StatusCollection
            If Not rzCache.LifeCycles.Exists(mstrLifeCycle) Then Return New StatusCollection
            Return rzCache.LifeCycles(mstrLifeCycle).GetAllStatuses(rzCache)
        End Function

        ''' <summary>
        ''' Colour thresholds for list rows (the parent's first, then the type's own).
        ''' </summary>
        Public ReadOnly Property Thresholds As ThresholdCollection
            Get
                Return mzThresholds
            End Get
        End Property

        Public ReadOnly Property ReportingDbViewName As String
            Get
                Return "vw_" & Name.ToValidSqlObjectName
            End Get
        End Property

        Public ReadOnly Property ReportingDbViewNameVersionable As String
            Get
                Return "vw_" & Name.ToValidSqlObjectName & "_Versions"
            End Get
        End Property

        ''' <summary>
        ''' "TypeID|ValidLinkKey" pairs of the valid-link display items with the option set: Item looks at the item form,
        ''' Version at the version form, StandardItem and CompositeMaster at both.
        ''' </summary>
        Public Function GetTYP_VLK_Pairs_WithControlFormatSetting(ByVal reBasicType As ge_BasicObjectType, ByVal reSetting As FormDisplayItem.ControlFormatSettings_ValidLink) As KeyList
            Dim lzResult As New KeyList
            Dim lzParts As New List(Of FormDisplayItemCollection)
            If reBasicType <> ge_BasicObjectType.Version Then lzParts.Add(CIDisplayItems)
            If reBasicType <> ge_BasicObjectType.Item Then lzParts.Add(CIVDisplayItems)
            For Each lzItems As FormDisplayItemCollection In lzParts
                For Each lzItem As FormDisplayItem In lzItems
                    If lzItem.DisplaysAValidLink AndAlso lzItem.ControlFormatSettings_IsOptionSet(reSetting) Then lzResult.AddIfNotPresent(ObjectID & "|" & lzItem.ObjectID)
                Next
            Next
            Return lzResult
        End Function

    End Class

    ''' <summary>
    ''' Cache.CITypes: the item types keyed by ID (or 1-based position), with the hierarchy helpers.
    ''' </summary>
    Public Class ItemTypeCollection
        Inherits IdCollection(Of ItemType)

        Protected Overrides Function KeyOf(ByVal rzItem As ItemType) As String
            Return rzItem.ObjectID
        End Function

        ''' <summary>
        ''' Loads the &lt;ItemType&gt; elements; a parent must come before its children.
        ''' </summary>
        Friend Sub Load(ByVal rzXml As XElement, ByVal rzLabelOf As Func(Of String, FieldDefCollection, String))
            For Each lzXml As XElement In rzXml.Elements("ItemType")
                Dim lzParent As ItemType = Nothing
                If lzXml.@Parent IsNot Nothing Then
                    lzParent = GetByKey(lzXml.@Parent)
                    If lzParent Is Nothing Then Throw New InvalidOperationException($"Item type {lzXml.@ID}: parent {lzXml.@Parent} must be defined before it")
                End If
                AddItem(New ItemType(lzXml, lzParent, rzLabelOf))
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal rKey As Object) As ItemType
            Get
                Return GetByKey(rKey)
            End Get
        End Property

        ''' <summary>
        ''' The real types (the root and the item types), without the templates.
        ''' </summary>
        Public ReadOnly Property BuiltItemTypes As ItemTypeCollection
            Get
                Dim lzResult As New ItemTypeCollection
                For Each lzType As ItemType In Me
                    If Not lzType.IsTemplate Then lzResult.AddItem(lzType)
                Next
                Return lzResult
            End Get
        End Property

        ''' <summary>
        ''' The type and its ancestors, nearest first, ending with the root.
        ''' </summary>
        Public Function GetAncestors(ByVal rstrItemTypeID As String) As KeyList
            Dim lzResult As New KeyList
            Dim lzType As ItemType = GetByKey(rstrItemTypeID)
            While lzType IsNot Nothing AndAlso Not lzResult.Contains(lzType.ObjectID)
                lzResult.Add(lzType.ObjectID)
                lzType = If(lzType.ParentID = "", Nothing, GetByKey(lzType.ParentID))
            End While
            Return lzResult
        End Function

        Public Function GetAncestorsExclusive(ByVal rstrItemTypeID As String) As KeyList
            Dim lzResult As KeyList = GetAncestors(rstrItemTypeID)
            If lzResult.Count > 0 Then lzResult.RemoveAt(0)
            Return lzResult
        End Function

        ''' <summary>
        ''' The types that are ancestors (inclusive) of every one of the given types, nearest first.
        ''' </summary>
        Public Function GetAncestors_Common(ByVal rzItemTypeIDs As KeyList) As KeyList
            Dim lzResult As KeyList = Nothing
            For Each lstrID As String In rzItemTypeIDs
                Dim lzLineage As KeyList = GetAncestors(lstrID)
                lzResult = If(lzResult Is Nothing, lzLineage, New KeyList(lzResult.Where(Function(id) lzLineage.Contains(id))))
            Next
            Return If(lzResult, New KeyList)
        End Function

        ''' <summary>
        ''' The nearest type that all the given types inherit from ("" when there is none).
        ''' </summary>
        Public Function GetAncestorID_Common_RootInheritor(ByVal rzItemTypeIDs As KeyList) As String
            Dim lzCommon As KeyList = GetAncestors_Common(rzItemTypeIDs)
            Return If(lzCommon.Count = 0, "", lzCommon(0))
        End Function

        ''' <summary>
        ''' The type and all types below it (templates left out).
        ''' </summary>
        Public Function GetDescendents(ByVal rstrItemTypeID As String) As KeyList
            Dim lzResult As New KeyList
            If Not Exists(rstrItemTypeID) Then Return lzResult
            lzResult.Add(GetByKey(rstrItemTypeID).ObjectID)
            Dim lintIndex As Integer = 0
            While lintIndex < lzResult.Count
                Dim lstrParent As String = lzResult(lintIndex)
                For Each lzType As ItemType In Me
                    If Not lzType.IsTemplate AndAlso String.Equals(lzType.ParentID, lstrParent, StringComparison.OrdinalIgnoreCase) Then lzResult.AddIfNotPresent(lzType.ObjectID)
                Next
                lintIndex += 1
            End While
            Return lzResult
        End Function

        Public Function GetDescendentsExclusive(ByVal rstrItemTypeID As String) As KeyList
            Dim lzResult As KeyList = GetDescendents(rstrItemTypeID)
            If lzResult.Count > 0 Then lzResult.RemoveAt(0)
            Return lzResult
        End Function

    End Class

    ''' <summary>
    ''' An item type together with the item or version side: "TYP:1" or "TYP:1:V".
    ''' </summary>
    Public Class ItemTypeKey

        Private mstrKey As String

        Public Sub New(ByVal rstrItemTypeID As String, ByVal reObjType As CIObject.CIObjectType)
            mstrKey = rstrItemTypeID & If(ValidLinkPart.IsVersionKind(reObjType), ":V", "")
        End Sub

        Public Overrides Function ToString() As String
            Return mstrKey
        End Function

    End Class

End Namespace
