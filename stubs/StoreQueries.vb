' Part of the stand-in for the Weltavel servers and their client library: the query server's side of the store (query runs, full-text search, transaction log, publishable items).
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    Partial Friend Class Store

        Private ReadOnly mzPublishableItems As New Dictionary(Of String, PublishableItem)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mzTransactionLog As New List(Of Activity)

        ''' <summary>
        ''' Saved queries and dashboards by ObjectID ("Q:n"). These are the masters: callers get copies.
        ''' </summary>
        Friend ReadOnly Property PublishableItems As Dictionary(Of String, PublishableItem)
            Get
                Return mzPublishableItems
            End Get
        End Property

        ''' <summary>
        ''' Every recorded activity, oldest first.
        ''' </summary>
        Friend ReadOnly Property TransactionLog As List(Of Activity)
            Get
                Return mzTransactionLog
            End Get
        End Property

#Region " Publishable items "

        ''' <summary>
        ''' Loads the seed's &lt;PublishableItems&gt;: &lt;UserQuery&gt; elements (see UserQuery.FromXml) and
        ''' &lt;Dashboard id name category description owner&gt; elements (with &lt;PermittedGroup id&gt; children).
        ''' </summary>
        Friend Sub LoadPublishableItems()
            LogSeedItems()
            Dim lzItems As XElement = Seed.Element("PublishableItems")
            If lzItems Is Nothing Then Exit Sub
            For Each lzXml As XElement In lzItems.Elements
                Dim lzItem As PublishableItem
                Select Case lzXml.Name.LocalName
                    Case "UserQuery"
                        lzItem = UserQuery.FromXml(lzXml)
                    Case "Dashboard"
                        lzItem = New Dashboard(PublishableItem.OptionsFromXml(lzXml))
                        lzItem.SetID(If(lzXml.@id, ""))
                    Case Else
                        Continue For
                End Select
                If lzItem.ObjectID = "" Then lzItem.SetID(NewPublishableItemID())
                mzPublishableItems(lzItem.ObjectID) = lzItem
            Next
        End Sub

        ''' <summary>
        ''' Gives the seed's items and links their creation in the transaction log (dated at their created
        ''' value, by the first administrator, oldest first), so their audit history is not empty.
        ''' </summary>
        Friend Sub LogSeedItems()
            Dim lzAdmin As User = Cache.Users.FirstOrDefault(Function(u) u.IsAdministrator)
            Dim lstrUser As String = If(lzAdmin Is Nothing, "", lzAdmin.ObjectID)
            Dim lzCreated As New List(Of Tuple(Of Date, LiveObject))
            For Each lzObject As LiveObject In mzObjects.Values
                Dim lstrCreated As String = FieldValue(lzObject, If(TypeOf lzObject Is CILink, CILink.FLD_CREATED, CIObject.FLD_CREATED))
                Dim lzWhen As New WeltavelDateTime(lstrCreated)
                lzCreated.Add(Tuple.Create(If(lzWhen.IsNull, Date.UtcNow, lzWhen.ToDateAndTime()), lzObject))
            Next
            For Each lzEntry As Tuple(Of Date, LiveObject) In lzCreated.OrderBy(Function(t) t.Item1).ThenBy(Function(t) TypeOf t.Item2 Is CILink)
                RecordActivity(Nothing, ObjectAction.Create, lzEntry.Item2.ObjectID, Nothing, lzEntry.Item2, lzEntry.Item1, lstrUser, "SEED")
            Next
        End Sub

        ''' <summary>
        ''' A "Q:n" ID not used yet.
        ''' </summary>
        Friend Function NewPublishableItemID() As String
            Dim lstrID As String
            Do
                lstrID = NewObjectId("Q")
            Loop While mzPublishableItems.ContainsKey(lstrID)
            Return lstrID
        End Function

#End Region

#Region " Queries "

        ''' <summary>
        ''' The stored items a CIQuery finds (masters, in store order) that the context's session may read.
        ''' </summary>
        Friend Function RunCIQuery(ByVal rzQuery As CIQuery, ByVal rzContext As QueryContext) As List(Of CIObject)
            Dim lzResults As New List(Of CIObject)
            For Each lzItem As CIObject In mzObjects.Values.OfType(Of CIObject).ToList
                If Not IsKindInQuery(rzQuery.ObjType, lzItem.ObjType) Then Continue For
                If Not IsReadable(rzContext.Session, lzItem.ObjectID) Then Continue For
                If rzQuery.IgnoreItemsInFinalState AndAlso IsInFinalState(lzItem.ObjectID) Then Continue For
                If rzQuery.Where IsNot Nothing AndAlso Not rzQuery.Where.Matches(New QueryTarget(lzItem), rzContext) Then Continue For
                lzResults.Add(lzItem)
            Next
            Return lzResults
        End Function

        ''' <summary>
        ''' The link views (see GetLinkViews) a CILinkQuery finds whose ends the session may read.
        ''' </summary>
        Friend Function RunLinkQuery(ByVal rzQuery As CILinkQuery, ByVal rzContext As QueryContext) As List(Of CILink)
            Dim lzResults As New List(Of CILink)
            For Each lzView As CILink In GetLinkViews()
                If Not IsReadable(rzContext.Session, lzView.ObjectID) Then Continue For
                If rzQuery.IgnoreItemsInFinalState AndAlso IsInFinalState(lzView.TargetObjectID) Then Continue For
                If rzQuery.Where IsNot Nothing AndAlso Not rzQuery.Where.Matches(New QueryTarget(lzView), rzContext) Then Continue For
                lzResults.Add(lzView)
            Next
            Return lzResults
        End Function

        ''' <summary>
        ''' Every stored link seen from both ends: the stored (Forward) link and its reverse.
        ''' </summary>
        Friend Function GetLinkViews() As List(Of CILink)
            Dim lzViews As New List(Of CILink)
            For Each lzLink As CILink In mzObjects.Values.OfType(Of CILink).ToList
                lzViews.Add(lzLink)
                lzViews.Add(lzLink.ToReverse)
            Next
            Return lzViews
        End Function

        ''' <summary>
        ''' Query object kinds are flags: NonVersionable and CIStem both stand for items, CIVersion for
        ''' versions; no kind (or Composite) means any; eCIStemOnly means stems only.
        ''' </summary>
        Friend Shared Function IsKindInQuery(ByVal reQueryKind As CIObject.CIObjectType, ByVal reItemKind As CIObject.CIObjectType) As Boolean
            Dim lintQuery As Integer = CInt(reQueryKind)
            If (lintQuery And CInt(CIObject.CIObjectType.eCIStemOnly)) <> 0 Then Return reItemKind = CIObject.CIObjectType.CIStem
            Dim lintMask As Integer = lintQuery And CInt(CIObject.CIObjectType.anyCIType)
            If lintMask = 0 Then Return True
            Dim lintItems As Integer = CInt(CIObject.CIObjectType.NonVersionable) Or CInt(CIObject.CIObjectType.CIStem)
            If (lintMask And lintItems) <> 0 Then lintMask = lintMask Or lintItems
            Return (lintMask And CInt(reItemKind)) <> 0
        End Function

        ''' <summary>
        ''' True without a session, else when the session's user may read the item (or both ends of the link).
        ''' </summary>
        Friend Function IsReadable(ByVal rzSession As ZalvaRen.Weltavel.UI.Session, ByVal rstrObjectID As String) As Boolean
            If rzSession Is Nothing Then Return True
            Return rzSession.IsReadPermitted(rstrObjectID)
        End Function

        ''' <summary>
        ''' True when the stored object is an item with a status that is final.
        ''' </summary>
        Friend Function IsInFinalState(ByVal rstrObjectID As String) As Boolean
            Dim lzStored As LiveObject = Nothing
            If Not mzObjects.TryGetValue(rstrObjectID, lzStored) OrElse Not TypeOf lzStored Is CIObject Then Return False
            Dim lstrStatus As String = DirectCast(lzStored, CIObject).StatusID
            Return lstrStatus <> "" AndAlso Cache.Statuses.Exists(lstrStatus) AndAlso Cache.Statuses(lstrStatus).IsFinal
        End Function

#End Region

#Region " Full-text index "

        ''' <summary>
        ''' All items and links matching a full-text query, best first (most matching fields), each with
        ''' whether the session may read it.
        ''' </summary>
        Friend Function SearchFullText(ByVal rzQuery As FullTextQuery, ByVal rzSession As ZalvaRen.Weltavel.UI.Session) As List(Of Tuple(Of FullTextDocument, Boolean))
            Dim lzHits As New List(Of Tuple(Of FullTextDocument, Boolean, Integer))
            For Each lzObject As LiveObject In mzObjects.Values.ToList
                If Not (TypeOf lzObject Is CIObject OrElse TypeOf lzObject Is CILink) Then Continue For
                Dim lzDocument As New FullTextDocument(Me, lzObject)
                If Not rzQuery.Matches(lzDocument) Then Continue For
                Dim lintScore As Integer = lzDocument.Texts.Where(Function(t) rzQuery.MatchesField(t)).Count
                lzHits.Add(Tuple.Create(lzDocument, IsReadable(rzSession, lzObject.ObjectID), lintScore))
            Next
            Return lzHits.OrderByDescending(Function(h) h.Item3).Select(Function(h) Tuple.Create(h.Item1, h.Item2)).ToList
        End Function

        ''' <summary>
        ''' The result shown for a hit: the matching fields with fragments, attachments per field.
        ''' </summary>
        Friend Function ToIndexResult(ByVal rzQuery As FullTextQuery, ByVal rzDocument As FullTextDocument) As IndexQueryResult
            Dim lzPattern As Regex = rzQuery.GetHighlightPattern
            Dim lzMatches As New List(Of IndexQueryFieldMatch)
            For Each lzGroup In rzDocument.Texts.Where(Function(t) rzQuery.MatchesField(t)).GroupBy(Function(t) t.FieldID)
                Dim lzAttachments As New List(Of IndexQueryAttachmentMatch)
                Dim lzTexts As New List(Of String)
                For Each lzText As FullTextDocument.FieldText In lzGroup
                    If lzText.Attachment IsNot Nothing Then
                        lzAttachments.Add(New IndexQueryAttachmentMatch(lzText.Attachment.Name, FullTextQuery.GetFragments(lzText.Text, lzPattern), lzText.Attachment.ItemLibraryID))
                    Else
                        lzTexts.Add(lzText.Text)
                    End If
                Next
                If lzAttachments.Count > 0 Then lzMatches.Add(New IndexQueryFieldMatchAttachment(lzGroup.Key, lzAttachments))
                If lzTexts.Count > 0 Then lzMatches.Add(New IndexQueryFieldMatchNonAttachment(lzGroup.Key, String.Join(" ", lzTexts.Select(Function(t) FullTextQuery.GetFragments(t, lzPattern)))))
            Next

            If TypeOf rzDocument.Item Is CILink Then
                Dim lzLink As CILink = DirectCast(rzDocument.Item, CILink)
                Return New IndexQueryResult_Link(lzLink.ObjectID, lzMatches, ObjectText(lzLink.SourceObjectID), ObjectText(lzLink.TargetObjectID), lzLink.ValidLinkKey.ToString)
            End If
            Dim lzItem As CIObject = DirectCast(rzDocument.Item, CIObject)
            Dim lstrPath As String = ""
            If TypeOf lzItem Is CIVersion Then
                Dim lstrStem As String = DirectCast(lzItem, CIVersion).CIStem
                lstrPath = Cache.ResolveObjectReferences(ObjectText(lstrStem)) & "|" & lstrStem & "||" & Cache.ResolveObjectReferences(lzItem.ToString) & "|" & lzItem.ObjectID
            End If
            Return New IndexQueryResult_Item(lzItem.ObjectID, lzMatches, lzItem.CIType, lzItem.ToString, lstrPath)
        End Function

        ''' <summary>
        ''' The display spec of a stored object, or its ID.
        ''' </summary>
        Friend Function ObjectText(ByVal rstrObjectID As String) As String
            Dim lzObject As LiveObject = Nothing
            If rstrObjectID <> "" AndAlso mzObjects.TryGetValue(rstrObjectID, lzObject) Then Return SpecOf(lzObject)
            Return If(rstrObjectID, "")
        End Function

        ''' <summary>
        ''' The display spec of an object. While the store is being loaded (not yet Store.Current) versions and
        ''' links cannot look up their stems and ends themselves, so their spec is made here the same way.
        ''' </summary>
        Private Function SpecOf(ByVal rzObject As LiveObject) As String
            If Store.Current Is Me Then Return rzObject.ToString
            If TypeOf rzObject Is CIVersion Then
                Dim lzVersion As CIVersion = DirectCast(rzObject, CIVersion)
                Dim lzStem As LiveObject = Nothing
                Dim lstrStemName As String = ""
                If mzObjects.TryGetValue(lzVersion.CIStem, lzStem) AndAlso TypeOf lzStem Is CIObject Then lstrStemName = CStr(DirectCast(lzStem, CIObject).GetQueryValue(CIObject.FLD_NAME))
                Return "{" & lzVersion.CIType & "} [" & lstrStemName & "-" & lzVersion.CIVersionName & "]"
            End If
            If TypeOf rzObject Is CILink Then
                Dim lzLink As CILink = DirectCast(rzObject, CILink)
                Dim lstrText As String = lzLink.ValidLinkObjectID
                If Cache.ValidLinks.Exists(lzLink.ValidLinkObjectID) Then lstrText = Cache.Links(Cache.ValidLinks(lzLink.ValidLinkObjectID).LinkObjectID).GetLinkText(lzLink.Direction)
                Return ObjectText(lzLink.SourceObjectID) & " " & lstrText & " " & ObjectText(lzLink.TargetObjectID)
            End If
            Return rzObject.ToString
        End Function

        ''' <summary>
        ''' The readable item holding an attachment, Nothing when none.
        ''' </summary>
        Friend Function FindAttachmentOwner(ByVal rstrILMID As String, ByVal rzSession As ZalvaRen.Weltavel.UI.Session) As CIObject
            For Each lzItem As CIObject In mzObjects.Values.OfType(Of CIObject).ToList
                If Not IsReadable(rzSession, lzItem.ObjectID) Then Continue For
                If New FullTextDocument(Me, lzItem).Texts.Any(Function(t) t.Attachment IsNot Nothing AndAlso t.Attachment.ItemLibraryID.Equals(rstrILMID, StringComparison.OrdinalIgnoreCase)) Then Return lzItem
            Next
            Return Nothing
        End Function

#End Region

#Region " Transaction log "

        ''' <summary>
        ''' Logs a change of an item or link made through a session: one activity with one action holding
        ''' the changed field values (create when rBefore is Nothing, delete when rAfter is Nothing).
        ''' </summary>
        Friend Sub RecordActivity(ByVal rSession As ZalvaRen.Weltavel.UI.Session, ByVal rAction As ObjectAction, ByVal rObjectID As String, ByVal rBefore As LiveObject, ByVal rAfter As LiveObject)
            RecordActivity(rSession, rAction, rObjectID, rBefore, rAfter, Date.UtcNow, UserOf(rSession), SessionOf(rSession))
        End Sub

        Private Sub RecordActivity(ByVal rSession As ZalvaRen.Weltavel.UI.Session, ByVal rAction As ObjectAction, ByVal rObjectID As String, ByVal rBefore As LiveObject, ByVal rAfter As LiveObject,
                                   ByVal rdtUtc As Date, ByVal rstrUserObjectID As String, ByVal rstrSessionID As String)
            Dim lzObject As LiveObject = If(rAfter, rBefore)
            If lzObject Is Nothing Then Exit Sub
            Dim leActivity As Activity.ActivityType = ActivityTypeOf(rBefore IsNot Nothing, rAfter IsNot Nothing)
            Dim ldtNow As Date = rdtUtc
            Dim lzActivity As Activity
            Dim lzAction As Action

            If TypeOf lzObject Is CILink Then
                Dim lzLink As CILink = DirectCast(lzObject, CILink)
                Dim leType As Action.ActionType = Action.ActionType.Update
                If leActivity = Activity.ActivityType.Create Then leType = Action.ActionType.AddLink
                If leActivity = Activity.ActivityType.Delete Then leType = Action.ActionType.DeleteLink
                lzAction = New Action(leType, ldtNow, rObjectID, LinkTexts(lzLink), lzLink.SourceObjectID, ObjectText(lzLink.SourceObjectID), lzLink.TargetObjectID, ObjectText(lzLink.TargetObjectID))
                If leType = Action.ActionType.AddLink Then
                    ' The first five field actions of a new link are its own values (not shown by the web client).
                    lzAction.FieldActions.Add(New FieldAction("Source", "", lzLink.SourceObjectID))
                    lzAction.FieldActions.Add(New FieldAction("Target", "", lzLink.TargetObjectID))
                    lzAction.FieldActions.Add(New FieldAction("Valid link", "", lzLink.ValidLinkObjectID))
                    lzAction.FieldActions.Add(New FieldAction("Direction", "", lzLink.Direction.ToString))
                    lzAction.FieldActions.Add(New FieldAction("Link", "", rObjectID))
                End If
                lzActivity = New Activity(NewObjectId("ACT"), leActivity, ldtNow, rstrUserObjectID, rstrSessionID, rObjectID, SpecOf(lzLink))
            Else
                Dim leType As Action.ActionType = CType(CInt(leActivity), Action.ActionType)
                lzAction = New Action(leType, ldtNow, rObjectID, SpecOf(lzObject), "", "", "", "")
                lzActivity = New Activity(NewObjectId("ACT"), leActivity, ldtNow, rstrUserObjectID, rstrSessionID, rObjectID, SpecOf(lzObject))
            End If

            Dim lzIDs As New List(Of String)
            For Each lzSide As LiveObject In {rAfter, rBefore}
                If lzSide Is Nothing Then Continue For
                For Each lzField As FieldData In lzSide.Fields
                    If Not lzIDs.Contains(lzField.FieldObjectID, StringComparer.OrdinalIgnoreCase) Then lzIDs.Add(lzField.FieldObjectID)
                Next
            Next
            For Each lstrFieldID As String In lzIDs
                If IsUnloggedField(lstrFieldID) Then Continue For
                Dim lstrOld As String = FieldValue(rBefore, lstrFieldID)
                Dim lstrNew As String = FieldValue(rAfter, lstrFieldID)
                If lstrOld = lstrNew Then Continue For
                lzAction.FieldActions.Add(New FieldAction(FieldName(lzObject, lstrFieldID), LogText(lstrOld), LogText(lstrNew)))
            Next

            ' An update that changed nothing logged is not an activity.
            If leActivity = Activity.ActivityType.Update AndAlso lzAction.FieldActions.Count = 0 Then Exit Sub
            lzActivity.Actions.Add(lzAction)
            mzTransactionLog.Add(lzActivity)
        End Sub

        ''' <summary>
        ''' Logs a change of a publishable item.
        ''' </summary>
        Friend Sub RecordPublishableItemActivity(ByVal rSession As ZalvaRen.Weltavel.UI.Session, ByVal rzBefore As PublishableItem, ByVal rzAfter As PublishableItem)
            Dim lzItem As PublishableItem = If(rzAfter, rzBefore)
            Dim leActivity As Activity.ActivityType = ActivityTypeOf(rzBefore IsNot Nothing, rzAfter IsNot Nothing)
            Dim ldtNow As Date = Date.UtcNow
            Dim lzAction As New Action(CType(CInt(leActivity), Action.ActionType), ldtNow, lzItem.ObjectID, lzItem.ToString, "", "", "", "")
            Dim lzOld As Dictionary(Of String, String) = If(rzBefore Is Nothing, New Dictionary(Of String, String), rzBefore.GetLogValues)
            Dim lzNew As Dictionary(Of String, String) = If(rzAfter Is Nothing, New Dictionary(Of String, String), rzAfter.GetLogValues)
            For Each lstrName As String In lzNew.Keys.Union(lzOld.Keys).ToList
                Dim lstrOld As String = If(lzOld.ContainsKey(lstrName), lzOld(lstrName), "")
                Dim lstrNew As String = If(lzNew.ContainsKey(lstrName), lzNew(lstrName), "")
                If lstrOld <> lstrNew Then lzAction.FieldActions.Add(New FieldAction(lstrName, LogText(lstrOld), LogText(lstrNew)))
            Next
            Dim lzActivity As New Activity(NewObjectId("ACT"), leActivity, ldtNow, UserOf(rSession), SessionOf(rSession), lzItem.ObjectID, lzItem.ToString)
            lzActivity.Actions.Add(lzAction)
            mzTransactionLog.Add(lzActivity)
        End Sub

        ''' <summary>
        ''' The logged activities a log query finds (an activity matches when one of its actions does).
        ''' </summary>
        Friend Function QueryTransactionLog(ByVal rzQuery As TransactionLogQuery, ByVal rzContext As QueryContext) As ActivityCollection
            Dim lzResult As New ActivityCollection
            For Each lzActivity As Activity In mzTransactionLog.ToList
                Dim lblnMatch As Boolean
                If rzQuery.Where Is Nothing Then
                    lblnMatch = True
                ElseIf lzActivity.Actions.Count = 0 Then
                    lblnMatch = rzQuery.Where.Matches(New QueryTarget(lzActivity, Nothing), rzContext)
                Else
                    lblnMatch = lzActivity.Actions.Any(Function(a) rzQuery.Where.Matches(New QueryTarget(lzActivity, a), rzContext))
                End If
                If lblnMatch Then lzResult.Add(lzActivity.Copy(rzQuery.IncludeActions))
            Next
            Return lzResult
        End Function

        Private Shared Function ActivityTypeOf(ByVal rblnBefore As Boolean, ByVal rblnAfter As Boolean) As Activity.ActivityType
            If Not rblnBefore Then Return Activity.ActivityType.Create
            If Not rblnAfter Then Return Activity.ActivityType.Delete
            Return Activity.ActivityType.Update
        End Function

        Private Shared Function UserOf(ByVal rSession As ZalvaRen.Weltavel.UI.Session) As String
            If rSession Is Nothing OrElse rSession.User Is Nothing Then Return ""
            Return rSession.User.ObjectID
        End Function

        Private Shared Function SessionOf(ByVal rSession As ZalvaRen.Weltavel.UI.Session) As String
            If rSession Is Nothing Then Return ""
            Return rSession.SessionID
        End Function

        ''' <summary>
        ''' "forward text / backward text" of a link's link definition.
        ''' </summary>
        Private Function LinkTexts(ByVal rzLink As CILink) As String
            If Not Cache.ValidLinks.Exists(rzLink.ValidLinkObjectID) Then Return rzLink.ValidLinkObjectID & " / " & rzLink.ValidLinkObjectID
            Dim lzLink As Link = Cache.Links(Cache.ValidLinks(rzLink.ValidLinkObjectID).LinkObjectID)
            Return lzLink.ForwardText & " / " & lzLink.BackwardText
        End Function

        ''' <summary>
        ''' Timestamps and IDs set by the library itself, and a link's system values.
        ''' </summary>
        Private Shared Function IsUnloggedField(ByVal rstrFieldID As String) As Boolean
            Dim lstrID As String = rstrFieldID.ToUpperInvariant
            If lstrID.StartsWith("FLD:A$OLK") OrElse lstrID.StartsWith("FLD:A$LK") Then Return True
            Select Case lstrID
                Case CIObject.FLD_OBJID, CIObject.FLD_CREATED, CIObject.FLD_UPDATED
                    Return True
            End Select
            Return False
        End Function

        Private Shared Function FieldValue(ByVal rzObject As LiveObject, ByVal rstrFieldID As String) As String
            If rzObject Is Nothing OrElse Not rzObject.Fields.Exists(rstrFieldID) Then Return ""
            Return If(rzObject.Fields(rstrFieldID).Value, "")
        End Function

        ''' <summary>
        ''' The field's name in the item's type (or the link's definition), else its ID.
        ''' </summary>
        Private Function FieldName(ByVal rzObject As LiveObject, ByVal rstrFieldID As String) As String
            If TypeOf rzObject Is CIObject Then
                Dim lzDef As FieldDef = DirectCast(rzObject, CIObject).GetFieldDef(Cache, rstrFieldID)
                If lzDef IsNot Nothing Then Return lzDef.Name
            ElseIf TypeOf rzObject Is CILink Then
                Dim lzLinkObject As CILink = DirectCast(rzObject, CILink)
                If Cache.ValidLinks.Exists(lzLinkObject.ValidLinkObjectID) Then
                    Dim lzLink As Link = Cache.Links(Cache.ValidLinks(lzLinkObject.ValidLinkObjectID).LinkObjectID)
                    If lzLink.Fields.Exists(rstrFieldID) Then Return lzLink.Fields(rstrFieldID).Name
                End If
            End If
            Return rstrFieldID
        End Function

        ''' <summary>
        ''' A value as the log shows it: history as its entries' text, object IDs (also "group/user") as names.
        ''' </summary>
        Private Function LogText(ByVal rstrValue As String) As String
            If HistoryEntryList.IsHistoryValue(rstrValue) Then Return HistoryEntryList.PlainText(rstrValue)
            If rstrValue = "" OrElse Not Regex.IsMatch(rstrValue, "^[A-Z]{2,4}:[^/\s]+(/[A-Z]{2,4}:[^/\s]+)?$") Then Return rstrValue
            Return String.Join("/", rstrValue.Split("/"c).Select(Function(id) If(Cache.Exists(id), Cache.ToString(id), id)))
        End Function

#End Region

    End Class

End Namespace
