' Part of the stand-in for the Weltavel servers and their client library: what a query is evaluated against.

Imports System.Collections

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' One thing a query block is tested on: an item, a link seen from one of its ends, or an activity with
    ''' one of its actions. GetValue gives the stored value of a field by its full ID.
    ''' </summary>
    Friend Class QueryTarget

        Private ReadOnly mzItem As CIObject
        Private ReadOnly mzLink As CILink
        Private ReadOnly mzActivity As Activity
        Private ReadOnly mzAction As Action

        Friend Sub New(ByVal rzItem As CIObject)
            mzItem = rzItem
        End Sub

        ''' <summary>
        ''' A link as seen from its source end (the store's links and their reverses): FLD:A$OLKOBJ1ID is
        ''' the near end, FLD:A$OLKOBJ2ID the far end, FLD:A$OLKDIR the direction seen from the near end.
        ''' </summary>
        Friend Sub New(ByVal rzLink As CILink)
            mzLink = rzLink
        End Sub

        Friend Sub New(ByVal rzActivity As Activity, ByVal rzAction As Action)
            mzActivity = rzActivity
            mzAction = rzAction
        End Sub

        Friend ReadOnly Property ObjectID As String
            Get
                If mzItem IsNot Nothing Then Return mzItem.ObjectID
                If mzLink IsNot Nothing Then Return mzLink.ObjectID
                Return mzActivity.ID
            End Get
        End Property

        Friend Function GetValue(ByVal rstrFieldID As String) As Object
            If mzItem IsNot Nothing Then Return mzItem.GetQueryValue(rstrFieldID)
            If mzLink IsNot Nothing Then Return mzLink.GetQueryValue(rstrFieldID)
            Return mzActivity.GetQueryValue(rstrFieldID, mzAction)
        End Function

        ''' <summary>
        ''' A stored value as a list of strings: Nothing gives an empty list, a list gives its elements.
        ''' </summary>
        Friend Shared Function ToStrings(ByVal rValue As Object) As List(Of String)
            Dim lzList As New List(Of String)
            If rValue Is Nothing Then Return lzList
            If TypeOf rValue Is String Then
                lzList.Add(CStr(rValue))
            ElseIf TypeOf rValue Is IEnumerable Then
                For Each lValue As Object In DirectCast(rValue, IEnumerable)
                    If lValue IsNot Nothing Then lzList.Add(lValue.ToString)
                Next
            Else
                lzList.Add(rValue.ToString)
            End If
            Return lzList
        End Function

    End Class

    ''' <summary>
    ''' State of one query run: the store, the session whose read permissions apply, and the results of
    ''' sub-queries (each run once). Without server side (QueryBlock.Evaluate on the client) blocks that need
    ''' other stored objects throw CannotEvaluateQueryException.
    ''' </summary>
    Friend Class QueryContext

        Friend ReadOnly Store As Store
        Friend ReadOnly Session As ZalvaRen.Weltavel.UI.Session
        Private ReadOnly mblnServerSide As Boolean
        Private ReadOnly mzResults As New Dictionary(Of Object, HashSet(Of String))
        Private ReadOnly mzKeyedResults As New Dictionary(Of String, HashSet(Of String))

        Friend Sub New(ByVal rzStore As Store, ByVal rzSession As ZalvaRen.Weltavel.UI.Session, ByVal rblnServerSide As Boolean)
            Store = rzStore
            Session = rzSession
            mblnServerSide = rblnServerSide
        End Sub

        Private Sub CheckServerSide(ByVal rstrWhat As String)
            If Not mblnServerSide OrElse Store Is Nothing Then Throw New CannotEvaluateQueryException("A query using " & rstrWhat & " can only be evaluated by the query server")
        End Sub

        ''' <summary>
        ''' IDs given by a sub-query: the matching items of a CIQuery, the far ends of the matching links of a
        ''' CILinkQuery.
        ''' </summary>
        Friend Function GetSubQueryIDs(ByVal rzQuery As Object) As HashSet(Of String)
            CheckServerSide("a sub-query")
            Dim lzIDs As HashSet(Of String) = Nothing
            If mzResults.TryGetValue(rzQuery, lzIDs) Then Return lzIDs
            lzIDs = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If TypeOf rzQuery Is CIQuery Then
                For Each lzItem As CIObject In Store.RunCIQuery(DirectCast(rzQuery, CIQuery), Me)
                    lzIDs.Add(lzItem.ObjectID)
                Next
            Else
                For Each lzView As CILink In Store.RunLinkQuery(DirectCast(rzQuery, CILinkQuery), Me)
                    lzIDs.Add(lzView.TargetObjectID)
                Next
            End If
            mzResults(rzQuery) = lzIDs
            Return lzIDs
        End Function

        ''' <summary>
        ''' Far ends of the stored links of an item through one valid link key.
        ''' </summary>
        Friend Function GetLinkedItemIDs(ByVal rstrObjID As String, ByVal rzKey As ValidLinkKey) As HashSet(Of String)
            CheckServerSide("linked items")
            Dim lstrCacheKey As String = "LNK|" & rstrObjID & "|" & rzKey.ToString
            Dim lzIDs As HashSet(Of String) = Nothing
            If mzKeyedResults.TryGetValue(lstrCacheKey, lzIDs) Then Return lzIDs
            lzIDs = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each lzView As CILink In Store.GetLinkViews()
                If lzView.SourceObjectID.Equals(rstrObjID, StringComparison.OrdinalIgnoreCase) AndAlso lzView.ValidLinkKey.ToString = rzKey.ToString Then
                    lzIDs.Add(lzView.TargetObjectID)
                End If
            Next
            mzKeyedResults(lstrCacheKey) = lzIDs
            Return lzIDs
        End Function

        ''' <summary>
        ''' Stems of the given versions.
        ''' </summary>
        Friend Function GetStemIDs(ByVal rzVersionIDs As IEnumerable(Of String)) As HashSet(Of String)
            CheckServerSide("stems of versions")
            Dim lzIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each lstrVersionID As String In rzVersionIDs
                Dim lzObject As LiveObject = Nothing
                If Store.Objects.TryGetValue(lstrVersionID, lzObject) AndAlso TypeOf lzObject Is CIVersion Then
                    lzIDs.Add(DirectCast(lzObject, CIVersion).CIStem)
                End If
            Next
            Return lzIDs
        End Function

    End Class

End Namespace
