' Part of the stand-in for the Weltavel servers and their client library: enums of items, links and actions.

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' The change made to an object, passed with Session.WeltavelObjectUpdate and the update handlers.
    ''' </summary>
    Public Enum ObjectAction
        Undefined = -1
        Create = 0
        Update = 1
        Delete = 2
    End Enum

    ''' <summary>
    ''' The kind of object, as told by the prefix of its ObjectID. CI, CIStem and CIVersion come
    ''' first (callers test the range 0 to CIVersion for items). Model to KnownError are categories
    ''' that no ID prefix yields.
    ''' </summary>
    Public Enum WeltavelObjectType
        Unknown = -1
        CI = 0
        CIStem = 1
        CIVersion = 2
        Link = 3
        User = 4
        Group = 5
        UserQuery = 6
        Model = 7
        Person = 8
        Location = 9
        Incidents = 10
        ChangeRequests = 11
        KnownError = 12
    End Enum

    ''' <summary>
    ''' How much of an item a read returns (ordered). IdentityOnly gives an ObjectSpec; every higher
    ''' level a CIObject with all its fields; link sets are filled from SimpleWithFields up.
    ''' </summary>
    Public Enum ge_CIDetail
        None = 0
        IdentityOnly = 1
        basicAttributes = 2
        SimpleWithFields = 3
        allAttributes = 4
        AttributesAndLinks = 5
    End Enum

    ''' <summary>
    ''' How much of a link a link query returns.
    ''' </summary>
    Public Enum ge_CILinkDetail
        idOnly = 1
        coreAttributes = 2
    End Enum

    ''' <summary>
    ''' Item or version side of an item type (StandardItem: both forms of a standard type).
    ''' </summary>
    Public Enum ge_BasicObjectType
        Item = 1
        Version = 2
        StandardItem = 3
        CompositeMaster = 4
    End Enum

    ''' <summary>
    ''' Access to a link set or field (ordered: ReadOnly &lt; CreateAndLink &lt; Full).
    ''' </summary>
    Public Enum ge_AccessLevel
        [ReadOnly] = 1
        CreateAndLink = 2
        Full = 3
    End Enum

    ''' <summary>
    ''' Access state of one field value (same values as ge_AccessLevel).
    ''' </summary>
    Public Enum geObjectAccessState
        geObjectAccessState_ReadOnly = 1
        geObjectAccessState_Full = 3
    End Enum

    ''' <summary>
    ''' Yes / No / not decided, as stored in Boolean fields ("1", "0", anything else).
    ''' </summary>
    Public Enum ge_TriState
        Undecided = -1
        [False] = 0
        [True] = 1
    End Enum

    ''' <summary>
    ''' Shared helpers.
    ''' </summary>
    Public Class GeneralWeltavelFunctions

        ''' <summary>
        ''' "1"/"TRUE" is True, "0"/"FALSE" is False, anything else (blank, "-1") is Undecided.
        ''' </summary>
        Public Shared Function CTriState(ByVal rstrValue As String) As ge_TriState
            Select Case If(rstrValue, "").Trim.ToUpperInvariant
                Case "1", "TRUE"
                    Return ge_TriState.True
                Case "0", "FALSE"
                    Return ge_TriState.False
                Case Else
                    Return ge_TriState.Undecided
            End Select
        End Function

    End Class

End Namespace
