' Part of the stand-in for the Weltavel servers and their client library: the transaction (audit) log.
Imports System.Collections

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' A query on the transaction log. The where block sees the activity fields FLD:A$ACVID, FLD:A$ACVSESSION,
    ''' FLD:A$ACVUSER, FLD:A$ACVDATETIME, FLD:I$ACVTYPE and the action fields FLD:A$ACTPRIMARYOBJID,
    ''' FLD:A$ACTSECONDARYOBJID1, FLD:A$ACTSECONDARYOBJID2; an activity matches when one of its
    ''' actions matches.
    ''' </summary>
    Public Class TransactionLogQuery

        Private ReadOnly mblnIncludeActions As Boolean
        Private ReadOnly mzWhere As QueryBlock

        Public Sub New(ByVal rblnIncludeActions As Boolean, ByVal rzWhere As QueryBlock)
            mblnIncludeActions = rblnIncludeActions
            mzWhere = rzWhere
        End Sub

        ''' <summary>
        ''' When False the activities are returned without their actions.
        ''' </summary>
        Friend ReadOnly Property IncludeActions As Boolean
            Get
                Return mblnIncludeActions
            End Get
        End Property

        Friend ReadOnly Property Where As QueryBlock
            Get
                Return mzWhere
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One logged user activity (one change made through a session) with its actions.
    ''' </summary>
    Public Class Activity

        ''' <summary>
        ''' Kind of activity.
        ''' </summary>
        Public Enum ActivityType
            SystemEvent = 0
            Create = 1
            Update = 2
            Delete = 3
        End Enum

        Private ReadOnly mstrID As String
        Private ReadOnly meType As ActivityType
        Private ReadOnly mdtDateTime As Date
        Private ReadOnly mstrUserObjectID As String
        Private ReadOnly mstrSessionID As String
        Private ReadOnly mstrPrimaryObjectID As String
        Private ReadOnly mstrPrimaryObjectSpec As String
        Private ReadOnly mzActions As New List(Of Action)

        Friend Sub New(ByVal rstrID As String, ByVal reType As ActivityType, ByVal rdtUtc As Date, ByVal rstrUserObjectID As String, ByVal rstrSessionID As String, ByVal rstrPrimaryObjectID As String, ByVal rstrPrimaryObjectSpec As String)
            mstrID = rstrID
            meType = reType
            mdtDateTime = Date.SpecifyKind(rdtUtc, DateTimeKind.Utc)
            mstrUserObjectID = If(rstrUserObjectID, "")
            mstrSessionID = If(rstrSessionID, "")
            mstrPrimaryObjectID = If(rstrPrimaryObjectID, "")
            mstrPrimaryObjectSpec = If(rstrPrimaryObjectSpec, "")
        End Sub

        Public ReadOnly Property ID As String
            Get
                Return mstrID
            End Get
        End Property

        Public ReadOnly Property Type As ActivityType
            Get
                Return meType
            End Get
        End Property

        ''' <summary>
        ''' When the activity happened (UTC).
        ''' </summary>
        Public ReadOnly Property DateTime As Date
            Get
                Return mdtDateTime
            End Get
        End Property

        Public ReadOnly Property UserObjectID As String
            Get
                Return mstrUserObjectID
            End Get
        End Property

        Public ReadOnly Property PrimaryObjectID As String
            Get
                Return mstrPrimaryObjectID
            End Get
        End Property

        Public ReadOnly Property PrimaryObjectSpec As String
            Get
                Return mstrPrimaryObjectSpec
            End Get
        End Property

        ''' <summary>
        ''' The actions, 0-based.
        ''' </summary>
        Public ReadOnly Property Actions As List(Of Action)
            Get
                Return mzActions
            End Get
        End Property

        Public Overloads Shared Function ToString(ByVal reType As ActivityType) As String
            Select Case reType
                Case ActivityType.SystemEvent : Return "System event"
                Case ActivityType.Create : Return "Create"
                Case ActivityType.Update : Return "Update"
                Case ActivityType.Delete : Return "Delete"
                Case Else : Return reType.ToString
            End Select
        End Function

        ''' <summary>
        ''' The number stored in FLD:I$ACVTYPE.
        ''' </summary>
        Public Shared Function ActivityTypeToInteger(ByVal reType As ActivityType) As Integer
            Return CInt(reType)
        End Function

        ''' <summary>
        ''' A copy with or without the actions, as a log query returns it.
        ''' </summary>
        Friend Function Copy(ByVal rblnIncludeActions As Boolean) As Activity
            Dim lzCopy As New Activity(mstrID, meType, mdtDateTime, mstrUserObjectID, mstrSessionID, mstrPrimaryObjectID, mstrPrimaryObjectSpec)
            If rblnIncludeActions Then lzCopy.Actions.AddRange(mzActions)
            Return lzCopy
        End Function

        ''' <summary>
        ''' Value of an activity field or, with rzAction, of an action field.
        ''' </summary>
        Friend Function GetQueryValue(ByVal rstrFieldID As String, ByVal rzAction As Action) As Object
            Select Case rstrFieldID.ToUpperInvariant
                Case "FLD:A$ACVID" : Return mstrID
                Case "FLD:A$ACVSESSION" : Return mstrSessionID
                Case "FLD:A$ACVUSER" : Return mstrUserObjectID
                Case "FLD:A$ACVDATETIME" : Return New WeltavelDateTime(mdtDateTime).ToString
                Case "FLD:I$ACVTYPE" : Return ActivityTypeToInteger(meType).ToString
            End Select
            If rzAction Is Nothing Then Return Nothing
            Select Case rstrFieldID.ToUpperInvariant
                Case "FLD:A$ACTPRIMARYOBJID" : Return rzAction.PrimaryObjectID
                Case "FLD:A$ACTSECONDARYOBJID1" : Return rzAction.SecondaryObjectID1
                Case "FLD:A$ACTSECONDARYOBJID2" : Return rzAction.SecondaryObjectID2
            End Select
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Activities keyed by activity ID; Item takes a 1-based index or an activity ID.
    ''' </summary>
    Public Class ActivityCollection
        Inherits ListCollectionBase(Of Activity)

        Friend Sub Add(ByVal rzActivity As Activity)
            mzList.Add(rzActivity)
        End Sub

        Default Public ReadOnly Property Item(ByVal rKey As Object) As Activity
            Get
                If TypeOf rKey Is String Then
                    Dim lzFound As Activity = mzList.FirstOrDefault(Function(a) a.ID.Equals(CStr(rKey), StringComparison.OrdinalIgnoreCase))
                    If lzFound Is Nothing Then Throw New KeyNotFoundException("No activity " & CStr(rKey))
                    Return lzFound
                End If
                Return mzList(CInt(rKey) - 1)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One action of an activity (add/update/delete of an object, link, role...) with its field changes.
    ''' For links the primary object is the link (spec "forward text / backward text") and the secondary
    ''' objects are its source and target.
    ''' </summary>
    Public Class Action

        ''' <summary>
        ''' Kind of action.
        ''' </summary>
        Public Enum ActionType
            Create = 1
            Update = 2
            Delete = 3
            AddLink = 4
            DeleteLink = 5
            AddUnlink = 6
            Assign = 7
            Unassign = 8
            AuthorisePermission = 9
            DeauthorisePermission = 10
        End Enum

        Private ReadOnly meType As ActionType
        Private ReadOnly mdtDateTime As Date
        Private ReadOnly mstrPrimaryObjectID As String
        Private ReadOnly mstrPrimaryObjectSpec As String
        Private ReadOnly mstrSecondaryObjectID1 As String
        Private ReadOnly mstrSecondaryObjectID2 As String
        Private ReadOnly mstrSecondaryObjectSpec1 As String
        Private ReadOnly mstrSecondaryObjectSpec2 As String
        Private ReadOnly mzFieldActions As New List(Of FieldAction)

        Friend Sub New(ByVal reType As ActionType, ByVal rdtUtc As Date, ByVal rstrPrimaryObjectID As String, ByVal rstrPrimaryObjectSpec As String, ByVal rstrSecondaryObjectID1 As String, ByVal rstrSecondaryObjectSpec1 As String, ByVal rstrSecondaryObjectID2 As String, ByVal rstrSecondaryObjectSpec2 As String)
            meType = reType
            mdtDateTime = Date.SpecifyKind(rdtUtc, DateTimeKind.Utc)
            mstrPrimaryObjectID = If(rstrPrimaryObjectID, "")
            mstrPrimaryObjectSpec = If(rstrPrimaryObjectSpec, "")
            mstrSecondaryObjectID1 = If(rstrSecondaryObjectID1, "")
            mstrSecondaryObjectSpec1 = If(rstrSecondaryObjectSpec1, "")
            mstrSecondaryObjectID2 = If(rstrSecondaryObjectID2, "")
            mstrSecondaryObjectSpec2 = If(rstrSecondaryObjectSpec2, "")
        End Sub

        Public ReadOnly Property Type As ActionType
            Get
                Return meType
            End Get
        End Property

        ''' <summary>
        ''' When the action happened (UTC).
        ''' </summary>
        Public ReadOnly Property DateTime As Date
            Get
                Return mdtDateTime
            End Get
        End Property

        Public ReadOnly Property PrimaryObjectID As String
            Get
                Return mstrPrimaryObjectID
            End Get
        End Property

        Public ReadOnly Property PrimaryObjectSpec As String
            Get
                Return mstrPrimaryObjectSpec
            End Get
        End Property

        Public ReadOnly Property SecondaryObjectID1 As String
            Get
                Return mstrSecondaryObjectID1
            End Get
        End Property

        Public ReadOnly Property SecondaryObjectID2 As String
            Get
                Return mstrSecondaryObjectID2
            End Get
        End Property

        Public ReadOnly Property SecondaryObjectSpec1 As String
            Get
                Return mstrSecondaryObjectSpec1
            End Get
        End Property

        Public ReadOnly Property SecondaryObjectSpec2 As String
            Get
                Return mstrSecondaryObjectSpec2
            End Get
        End Property

        ''' <summary>
        ''' The field changes, 0-based. For AddLink and AddUnlink the first five are the link's own
        ''' system values (source, target, valid link, direction, link ID).
        ''' </summary>
        Public ReadOnly Property FieldActions As List(Of FieldAction)
            Get
                Return mzFieldActions
            End Get
        End Property

        Public Overloads Shared Function ToString(ByVal reType As ActionType) As String
            Select Case reType
                Case ActionType.Create : Return "Create"
                Case ActionType.Update : Return "Update"
                Case ActionType.Delete : Return "Delete"
                Case ActionType.AddLink : Return "Create link"
                Case ActionType.DeleteLink : Return "Delete link"
                Case ActionType.AddUnlink : Return "Create and unlink"
                Case ActionType.Assign : Return "Assign"
                Case ActionType.Unassign : Return "Remove"
                Case ActionType.AuthorisePermission : Return "Permit"
                Case ActionType.DeauthorisePermission : Return "Remove permission"
                Case Else : Return reType.ToString
            End Select
        End Function

    End Class

    ''' <summary>
    ''' One field change of an action.
    ''' </summary>
    Public Class FieldAction

        Private ReadOnly mstrFieldName As String
        Private ReadOnly mstrOldValue As String
        Private ReadOnly mstrNewValue As String

        Friend Sub New(ByVal rstrFieldName As String, ByVal rstrOldValue As String, ByVal rstrNewValue As String)
            mstrFieldName = If(rstrFieldName, "")
            mstrOldValue = If(rstrOldValue, "")
            mstrNewValue = If(rstrNewValue, "")
        End Sub

        Public ReadOnly Property FieldName As String
            Get
                Return mstrFieldName
            End Get
        End Property

        Public ReadOnly Property OldValue As String
            Get
                Return mstrOldValue
            End Get
        End Property

        Public ReadOnly Property NewValue As String
            Get
                Return mstrNewValue
            End Get
        End Property

    End Class

End Namespace
