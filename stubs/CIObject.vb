' Part of the stand-in for the Weltavel servers and their client library: configuration items, stems and versions.

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' A configuration item: a non-versionable CI, the stem of a versionable CI or one of its versions.
    ''' Every value, the system ones too (type, bucket, status, owner ...), is a field in Fields.
    ''' </summary>
    Public MustInherit Class CIObject
        Inherits LiveObject
        Implements IAccessFields, IAccessLinkSets

        ''' <summary>
        ''' Object kinds, used as bit flags (And 3 = item or stem, And 4 = version).
        ''' </summary>
        Public Enum CIObjectType
            None = 0
            NonVersionable = 1
            CIStem = 2
            CIVersion = 4
            CIOBJTYPE_CIAndVersion = 5
            anyCIType = 7
            Composite = 8
            eCIStemOnly = 16
        End Enum

        Friend Const FLD_OBJID As String = "FLD:A$CIOBJID"
        Friend Const FLD_NAME As String = "FLD:A$CINAME"
        Friend Const FLD_NAME_O As String = "FLD:O$CINAME"
        Friend Const FLD_UID As String = "FLD:A$CIUID"
        Friend Const FLD_TYPE As String = "FLD:O$CITYPE"
        Friend Const FLD_BUCKET As String = "FLD:O$CIBUCKET"
        Friend Const FLD_STATUS As String = "FLD:O$CISTATUS"
        Friend Const FLD_OWNER As String = "FLD:O$CIOWNER"
        Friend Const FLD_ASSIGNEE As String = "FLD:O$CIASSIGNEE"
        Friend Const FLD_CREATED As String = "FLD:A$CICREATED"
        Friend Const FLD_UPDATED As String = "FLD:A$CIUPDATED"
        Friend Const FLD_STEM As String = "FLD:A$CIVCIID"
        Friend Const FLD_VERSIONNAME As String = "FLD:A$CIVERSIONNAME"

        Protected Sub New(ByVal rstrObjectID As String)
            MyBase.New(rstrObjectID)
        End Sub

        ''' <summary>
        ''' An empty item of the kind its ID prefix (or reeKind for an unsaved one) names.
        ''' </summary>
        Friend Shared Function NewOfKind(ByVal reKind As CIObjectType, ByVal rstrObjectID As String) As CIObject
            Select Case reKind
                Case CIObjectType.CIStem
                    Return New CIStem(rstrObjectID)
                Case CIObjectType.CIVersion
                    Return New CIVersion(rstrObjectID)
                Case Else
                    Return New NonVersionableCI(rstrObjectID)
            End Select
        End Function

        ''' <summary>
        ''' The kind an item ID stands for (None when it is no item ID).
        ''' </summary>
        Friend Shared Function KindOfID(ByVal rstrObjectID As String) As CIObjectType
            Dim lstrID As String = If(rstrObjectID, "").ToUpperInvariant
            If lstrID.StartsWith("CIV:") Then Return CIObjectType.CIVersion
            If lstrID.StartsWith("CIS:") Then Return CIObjectType.CIStem
            If lstrID.StartsWith("CI:") Then Return CIObjectType.NonVersionable
            Return CIObjectType.None
        End Function

        ''' <summary>
        ''' The ID prefix of an item kind ("CI", "CIS", "CIV").
        ''' </summary>
        Friend Shared Function IDPrefix(ByVal reKind As CIObjectType) As String
            Select Case reKind
                Case CIObjectType.CIStem : Return "CIS"
                Case CIObjectType.CIVersion : Return "CIV"
                Case Else : Return "CI"
            End Select
        End Function

        ''' <summary>
        ''' Item type object ID.
        ''' </summary>
        Public ReadOnly Property CIType As String
            Get
                Return Fields.GetValue(FLD_TYPE)
            End Get
        End Property

        Public ReadOnly Property CIBucket As String
            Get
                Return Fields.GetValue(FLD_BUCKET)
            End Get
        End Property

        Public MustOverride ReadOnly Property ObjType As CIObjectType

        Private ReadOnly Property IAccessFields_Fields As FieldDataCollection Implements IAccessFields.Fields
            Get
                Return Fields
            End Get
        End Property

        Private ReadOnly Property IAccessLinkSets_LinkSets As LinkSetCollection Implements IAccessLinkSets.LinkSets
            Get
                Return LinkSets
            End Get
        End Property

        ''' <summary>
        ''' The name shown for the item: the CI name (a version: stem name-version name).
        ''' </summary>
        Friend MustOverride ReadOnly Property DisplayName As String

        ''' <summary>
        ''' The status object ID ("" for stems).
        ''' </summary>
        Friend Overridable ReadOnly Property StatusID As String
            Get
                Return Fields.GetValue(FLD_STATUS)
            End Get
        End Property

        ''' <summary>
        ''' Sets the ID (on save) in the object and in its ID field.
        ''' </summary>
        Friend Sub SetObjectID(ByVal rstrObjectID As String)
            ObjectID = rstrObjectID
            If Fields.Exists(FLD_OBJID) Then Fields(FLD_OBJID).Value = rstrObjectID
        End Sub

        Public Function ToObjectSpec() As ObjectSpec
            Return New ObjectSpec(ObjectID, CIType, ObjType, StatusID, ToString)
        End Function

        ''' <summary>
        ''' "{type ID} [Name]": the type reference is resolved to its name by SessionCache.ResolveObjectReferences.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "{" & CIType & "} [" & DisplayName & "]"
        End Function

        ''' <summary>
        ''' The value of a list column as text (HtmlFormatted: HTML-encoded; linked items one per line).
        ''' The column is "ObjectSpec", a field ID or a valid link key.
        ''' </summary>
        Public Function GetValue(ByVal reFormat As LiveObject.Format, ByVal rzCache As SessionCache, ByVal rzGeneralCache As GeneralObjectCache, ByVal rstrFieldID As String, ByVal rstrDefault As String, ByVal rintMaxLength As Integer, ByVal rblnFormatValues As Boolean) As String
            If Not Fields.Exists(rstrFieldID) AndAlso LinkSets.Exists(rstrFieldID) Then
                Dim lzNames As New List(Of String)
                For Each lstrTarget As String In LinkSets(rstrFieldID).GetTargetIds
                    Dim lstrName As String = rzCache.ResolveObjectReferences(rzGeneralCache.GetObjectSpec(lstrTarget).ToString)
                    If reFormat = LiveObject.Format.HtmlFormatted Then lstrName = System.Net.WebUtility.HtmlEncode(lstrName)
                    lzNames.Add(lstrName)
                Next
                lzNames.Sort(StringComparer.CurrentCultureIgnoreCase)
                Return String.Join(If(reFormat = LiveObject.Format.HtmlFormatted, "<br/>", ", "), lzNames)
            End If
            Dim lstrText As String = GetDisplayValue(rzCache, rstrFieldID, rstrDefault, rintMaxLength, rblnFormatValues)
            If reFormat = LiveObject.Format.HtmlFormatted Then Return System.Net.WebUtility.HtmlEncode(lstrText)
            Return lstrText
        End Function

        ''' <summary>
        ''' The plain text of a column: the object spec, a field formatted by its display item (or a
        ''' cached object's name for reference fields), or rstrDefault.
        ''' </summary>
        Friend Function GetDisplayValue(ByVal rzCache As SessionCache, ByVal rstrFieldID As String, ByVal rstrDefault As String, ByVal rintMaxLength As Integer, ByVal rblnFormatValues As Boolean) As String
            If rstrFieldID = "ObjectSpec" Then Return rzCache.ResolveObjectReferences(ToString)
            Dim lstrRaw As String
            If Fields.Exists(rstrFieldID) Then
                lstrRaw = Fields(rstrFieldID).Value
            Else
                Dim lValue As Object = GetQueryValue(rstrFieldID)
                If lValue Is Nothing Then Return rstrDefault
                lstrRaw = CStr(lValue)
            End If
            If rblnFormatValues Then
                Dim lzDef As FieldDef = GetFieldDef(rzCache, rstrFieldID)
                Dim lzDisplayItems As FormDisplayItemCollection = Nothing
                If rzCache.CITypes.Exists(CIType) Then
                    lzDisplayItems = If(ObjType = CIObjectType.CIVersion, rzCache.CITypes(CIType).CIVDisplayItems, rzCache.CITypes(CIType).CIDisplayItems)
                End If
                If lzDef IsNot Nothing AndAlso lzDisplayItems IsNot Nothing AndAlso lzDisplayItems.Exists(rstrFieldID) Then
                    Return lzDisplayItems(rstrFieldID).GetFormattedString(lzDef.Type, lstrRaw, rstrDefault, rzCache, rintMaxLength, True)
                End If
                If lstrRaw <> "" AndAlso rstrFieldID.StartsWith("FLD:O$") AndAlso rzCache.Exists(lstrRaw) Then lstrRaw = rzCache.ToString(lstrRaw)
            End If
            If lstrRaw = "" Then Return rstrDefault
            If rintMaxLength > 0 AndAlso lstrRaw.Length > rintMaxLength Then lstrRaw = lstrRaw.Substring(0, rintMaxLength) & "..."
            Return lstrRaw
        End Function

        ''' <summary>
        ''' The definition of one of this item's fields (item or version fields of its type), Nothing when none.
        ''' </summary>
        Friend Function GetFieldDef(ByVal rzCache As SessionCache, ByVal rstrFieldID As String) As FieldDef
            If Not rzCache.CITypes.Exists(CIType) Then Return Nothing
            Dim lzDefs As FieldDefCollection = GetFieldDefs(rzCache.CITypes(CIType))
            If lzDefs.Exists(rstrFieldID) Then Return lzDefs(rstrFieldID)
            Return Nothing
        End Function

        ''' <summary>
        ''' The field definitions of this kind of item in its type: version fields for versions, else item fields.
        ''' </summary>
        Friend Function GetFieldDefs(ByVal rzItemType As ItemType) As FieldDefCollection
            If ObjType = CIObjectType.CIVersion Then Return rzItemType.CIVFields
            Return rzItemType.CIFields
        End Function

        ''' <summary>
        ''' True for the ID of any item (CI, stem or version).
        ''' </summary>
        Public Shared Function IsCI(ByVal rstrObjectID As String) As Boolean
            Return KindOfID(rstrObjectID) <> CIObjectType.None
        End Function

        Public Shared Function IsVersion(ByVal rstrObjectID As String) As Boolean
            Return KindOfID(rstrObjectID) = CIObjectType.CIVersion
        End Function

        ''' <summary>
        ''' The stored value of a field by its full ID, for query evaluation: the system fields (also
        ''' those the kind does not store, e.g. a version's name, a stem's own ID as FLD:A$CIVCIID) and
        ''' the item's own fields. Nothing when the item has no such field.
        ''' </summary>
        Friend Overridable Function GetQueryValue(ByVal rstrFieldID As String) As Object
            Select Case If(rstrFieldID, "").ToUpperInvariant
                Case FLD_OBJID
                    Return ObjectID
                Case FLD_NAME, FLD_NAME_O
                    Return Fields.GetValue(FLD_NAME)
                Case FLD_TYPE
                    Return CIType
                Case FLD_BUCKET
                    Return CIBucket
                Case FLD_STATUS
                    Return StatusID
            End Select
            If Fields.Exists(rstrFieldID) Then Return Fields(rstrFieldID).Value
            Return Nothing
        End Function

        ''' <summary>
        ''' A copy with the same ID and fields (field access set to reAccess), without link sets.
        ''' </summary>
        Friend Function CopyFields(ByVal reAccess As ge_AccessLevel) As CIObject
            Dim lzCopy As CIObject = NewOfKind(ObjType, ObjectID)
            For Each lzField As FieldData In Fields
                lzCopy.Fields.Add(lzField.Clone(If(IsSystemReadOnlyField(lzField.FieldObjectID), ge_AccessLevel.ReadOnly, reAccess)))
            Next
            Return lzCopy
        End Function

        ''' <summary>
        ''' Fields the library sets itself; they are never taken from a caller's object.
        ''' </summary>
        Friend Shared Function IsSystemReadOnlyField(ByVal rstrFieldID As String) As Boolean
            Select Case rstrFieldID.ToUpperInvariant
                Case FLD_OBJID, FLD_TYPE, FLD_CREATED, FLD_UPDATED, FLD_STEM
                    Return True
            End Select
            Return False
        End Function

    End Class

    ''' <summary>
    ''' The stem (identity) of a versionable CI.
    ''' </summary>
    Public Class CIStem
        Inherits CIObject

        Friend Sub New(ByVal rstrObjectID As String)
            MyBase.New(rstrObjectID)
        End Sub

        Public Overrides ReadOnly Property ObjType As CIObjectType
            Get
                Return CIObjectType.CIStem
            End Get
        End Property

        Public ReadOnly Property CIName As String
            Get
                Return Fields.GetValue(FLD_NAME)
            End Get
        End Property

        ''' <summary>
        ''' The object ID, "" while not saved.
        ''' </summary>
        Public ReadOnly Property CIObjID As String
            Get
                Return ObjectID
            End Get
        End Property

        Friend Overrides ReadOnly Property DisplayName As String
            Get
                Return CIName
            End Get
        End Property

        ''' <summary>
        ''' A stem has no status of its own; a non-versionable CI has.
        ''' </summary>
        Friend Overrides ReadOnly Property StatusID As String
            Get
                If ObjType = CIObjectType.CIStem Then Return ""
                Return MyBase.StatusID
            End Get
        End Property

        Friend Overrides Function GetQueryValue(ByVal rstrFieldID As String) As Object
            If ObjType = CIObjectType.CIStem AndAlso String.Equals(rstrFieldID, FLD_STEM, StringComparison.OrdinalIgnoreCase) Then Return ObjectID
            Return MyBase.GetQueryValue(rstrFieldID)
        End Function

    End Class

    ''' <summary>
    ''' A version of a versionable CI; CIStem names its stem.
    ''' </summary>
    Public Class CIVersion
        Inherits CIObject

        Friend Sub New(ByVal rstrObjectID As String)
            MyBase.New(rstrObjectID)
        End Sub

        Public Overrides ReadOnly Property ObjType As CIObjectType
            Get
                Return CIObjectType.CIVersion
            End Get
        End Property

        ''' <summary>
        ''' The stem's object ID.
        ''' </summary>
        Public ReadOnly Property CIStem As String
            Get
                Return Fields.GetValue(FLD_STEM)
            End Get
        End Property

        Public ReadOnly Property CIObjID As String
            Get
                Return ObjectID
            End Get
        End Property

        Public ReadOnly Property CIStatus As String
            Get
                Return Fields.GetValue(FLD_STATUS)
            End Get
        End Property

        Public ReadOnly Property CIVersionName As String
            Get
                Return Fields.GetValue(FLD_VERSIONNAME)
            End Get
        End Property

        ''' <summary>
        ''' The stem's name (from the store).
        ''' </summary>
        Friend ReadOnly Property StemName As String
            Get
                Dim lzStore As Store = Store.Current
                Dim lzStem As LiveObject = Nothing
                If lzStore IsNot Nothing AndAlso lzStore.Objects.TryGetValue(CIStem, lzStem) Then Return DirectCast(lzStem, CIObject).Fields.GetValue(FLD_NAME)
                Return ""
            End Get
        End Property

        Friend Overrides ReadOnly Property DisplayName As String
            Get
                Return StemName & "-" & CIVersionName
            End Get
        End Property

        Friend Overrides Function GetQueryValue(ByVal rstrFieldID As String) As Object
            Select Case If(rstrFieldID, "").ToUpperInvariant
                Case FLD_NAME, FLD_NAME_O
                    Return StemName
                Case FLD_UID
                    Dim lzStore As Store = Store.Current
                    Dim lzStem As LiveObject = Nothing
                    If Not Fields.Exists(FLD_UID) AndAlso lzStore IsNot Nothing AndAlso lzStore.Objects.TryGetValue(CIStem, lzStem) Then Return DirectCast(lzStem, CIObject).Fields.GetValue(FLD_UID)
            End Select
            Return MyBase.GetQueryValue(rstrFieldID)
        End Function

    End Class

    ''' <summary>
    ''' A CI of a non-versionable item type. The callers treat every CI that is not a version as a CIStem
    ''' (they cast "CI:" items to CIStem for CIType, CIBucket, CIName, CIObjID), so it is one, with a status.
    ''' </summary>
    Public Class NonVersionableCI
        Inherits CIStem

        Friend Sub New(ByVal rstrObjectID As String)
            MyBase.New(rstrObjectID)
        End Sub

        Public Overrides ReadOnly Property ObjType As CIObjectType
            Get
                Return CIObjectType.NonVersionable
            End Get
        End Property

        Public ReadOnly Property CIStatus As String
            Get
                Return Fields.GetValue(FLD_STATUS)
            End Get
        End Property

        Friend Overrides Function GetQueryValue(ByVal rstrFieldID As String) As Object
            If String.Equals(rstrFieldID, FLD_STEM, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return MyBase.GetQueryValue(rstrFieldID)
        End Function

    End Class

End Namespace
