' Part of the stand-in for the Weltavel servers and their client library: the session's query, full-text, audit and publishing calls.
Imports ZalvaRen.Weltavel.Common

Namespace ZalvaRen.Weltavel.UI

    Partial Public Class Session

#Region " Queries "

        ''' <summary>
        ''' Runs an item query: the items of the query's kinds the user may read that match its where block,
        ''' read at the query's detail levels (and, for some version queries, their stems: IncludesStemsOfVersions).
        ''' </summary>
        Public Function Query(ByVal rzQuery As CIQuery, ByRef rzResults As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            rzResults = New LiveObjects
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("Query"))
            Try
                SyncLock Store.SyncRoot
                    For Each lzItem As CIObject In Store.RunCIQuery(rzQuery, New QueryContext(Store, Me, True))
                        Dim lzCopy As LiveObject = ReadItem(lzItem.ObjectID, rzQuery.DetailFor(lzItem.ObjType), rzQuery.IgnoreItemsInFinalState)
                        If lzCopy IsNot Nothing Then rzResults.AddIfNotPresent(lzCopy)
                    Next
                    If rzQuery.IncludesStemsOfVersions Then
                        For Each lzVersion As CIVersion In rzResults.OfType(Of CIVersion).ToList
                            If rzResults.Exists(lzVersion.CIStem) Then Continue For
                            Dim lzStem As LiveObject = ReadItem(lzVersion.CIStem, rzQuery.DetailFor(CIObject.CIObjectType.CIStem), rzQuery.IgnoreItemsInFinalState)
                            If lzStem IsNot Nothing Then rzResults.Add(lzStem)
                        Next
                    End If
                End SyncLock
            Catch ex As Exception
                rzResults = New LiveObjects
                Return rzErr.AddError(WeltavelError.CIM001(ex))
            End Try
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' Runs a link query: the links (seen from the end FLD:A$OLKOBJ1ID names) whose ends the user may read.
        ''' </summary>
        Public Function Query(ByVal rzQuery As CILinkQuery, ByRef rzResults As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            rzResults = New LiveObjects
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("Query"))
            Try
                SyncLock Store.SyncRoot
                    For Each lzView As CILink In Store.RunLinkQuery(rzQuery, New QueryContext(Store, Me, True))
                        If rzResults.Exists(lzView.ObjectID) Then Continue For
                        Dim lzStored As LiveObject = Nothing
                        If Store.Objects.TryGetValue(lzView.ObjectID, lzStored) AndAlso lzStored Is lzView Then
                            ' The stored link itself: the caller gets a copy.
                            rzResults.Add(ReadItem(lzView.ObjectID, ge_CIDetail.allAttributes, False))
                        Else
                            rzResults.Add(lzView)
                        End If
                    Next
                End SyncLock
            Catch ex As Exception
                rzResults = New LiveObjects
                Return rzErr.AddError(WeltavelError.CIM001(ex))
            End Try
            Return rzErr.RC
        End Function

#End Region

#Region " Full-text index "

        ''' <summary>
        ''' One page of full-text hits (firstHit 0-based). No hit gives Nothing; hits the user may not read
        ''' count in the page's HiddenResultsCount.
        ''' </summary>
        Public Function QueryFullTextIndex(ByVal rstrQuery As String, ByVal rintFirstHit As Integer, ByVal rintHitsPerPage As Integer, ByRef rzPage As IndexQueryPage, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            rzPage = Nothing
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("QueryFullTextIndex"))
            Dim lzQuery As FullTextQuery
            Try
                lzQuery = New FullTextQuery(rstrQuery)
            Catch ex As FormatException
                Return rzErr.AddError(WeltavelError.CIS005("Invalid search text: " & ex.Message, "Query: " & rstrQuery))
            End Try
            Try
                SyncLock Store.SyncRoot
                    Dim lzHits As List(Of Tuple(Of FullTextDocument, Boolean)) = Store.SearchFullText(lzQuery, Me)
                    If lzHits.Count = 0 Then Return rzErr.RC
                    Dim lzPageHits As List(Of Tuple(Of FullTextDocument, Boolean)) = lzHits.Skip(Math.Max(0, rintFirstHit)).Take(Math.Max(1, rintHitsPerPage)).ToList
                    Dim lzResults As New List(Of IndexQueryResult)
                    For Each lzHit As Tuple(Of FullTextDocument, Boolean) In lzPageHits.Where(Function(h) h.Item2)
                        lzResults.Add(Store.ToIndexResult(lzQuery, lzHit.Item1))
                    Next
                    rzPage = New IndexQueryPage(lzResults, lzPageHits.Count - lzResults.Count, lzHits.Count)
                End SyncLock
            Catch ex As Exception
                Return rzErr.AddError(WeltavelError.CIM001(ex))
            End Try
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' The text of an attached file as HTML with the search matches in bold ("" when the file has no
        ''' text).
        ''' </summary>
        Public Function GetAttachmentPreview(ByVal rstrQuery As String, ByVal rstrILMID As String, ByRef rstrText As String, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            rstrText = ""
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("GetAttachmentPreview"))
            Try
                SyncLock Store.SyncRoot
                    If Store.FindAttachmentOwner(rstrILMID, Me) Is Nothing Then Return rzErr.AddError(WeltavelError.CIS003(rstrILMID))
                    Dim lstrText As String = FullTextDocument.ReadAttachmentText(Store, rstrILMID)
                    If lstrText = "" Then Return rzErr.RC
                    Try
                        rstrText = FullTextQuery.Highlight(lstrText, New FullTextQuery(rstrQuery).GetHighlightPattern)
                    Catch ex As FormatException
                        rstrText = System.Net.WebUtility.HtmlEncode(lstrText)
                    End Try
                End SyncLock
            Catch ex As Exception
                Return rzErr.AddError(WeltavelError.CIM001(ex))
            End Try
            Return rzErr.RC
        End Function

#End Region

#Region " Transaction log "

        ''' <summary>
        ''' The logged activities matching a transaction log query, oldest first.
        ''' </summary>
        Public Function QueryTransactionLog(ByVal rzQuery As TransactionLogQuery, ByRef rzActivities As ActivityCollection, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            rzActivities = New ActivityCollection
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("QueryTransactionLog"))
            Try
                SyncLock Store.SyncRoot
                    rzActivities = Store.QueryTransactionLog(rzQuery, New QueryContext(Store, Me, True))
                End SyncLock
            Catch ex As Exception
                Return rzErr.AddError(WeltavelError.CIM001(ex))
            End Try
            Return rzErr.RC
        End Function

#End Region

#Region " Publishable items "

        Public Function GetUserQuery(ByVal rstrQueryObjID As String, ByRef rzQuery As UserQuery, ByRef rzErr As ErrorInfo) As Integer
            Dim lzItem As PublishableItem = Nothing
            Dim lintRC As Integer = GetPublishableItem(rstrQueryObjID, lzItem, rzErr)
            If lintRC > WeltavelError.RC_Warning Then Return lintRC
            rzQuery = TryCast(lzItem, UserQuery)
            If rzQuery Is Nothing Then Return rzErr.AddError(WeltavelError.CIS003(rstrQueryObjID))
            Return lintRC
        End Function

        ''' <summary>
        ''' A copy of a saved query or dashboard the user may see.
        ''' </summary>
        Public Function GetPublishableItem(ByVal rstrObjID As String, ByRef rzItem As PublishableItem, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("GetPublishableItem"))
            SyncLock Store.SyncRoot
                Dim lzStored As PublishableItem = Nothing
                If rstrObjID Is Nothing OrElse Not Store.PublishableItems.TryGetValue(rstrObjID, lzStored) Then Return rzErr.AddError(WeltavelError.CIS003(rstrObjID))
                If Not CanSee(lzStored) Then Return rzErr.AddError(WeltavelError.CIS004("You may not see this query", rstrObjID))
                rzItem = lzStored.Copy
            End SyncLock
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' The items of the kinds owned by one of the owners (an empty owner list: every owner).
        ''' </summary>
        Public Function GetPublishableItemsByOwner(ByVal reTypes As PublishableItemTypeFlags, ByVal rzOwnerIDs As KeyList, ByRef rzItems As PublishableItemCollection, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            rzItems = New PublishableItemCollection
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("GetPublishableItemsByOwner"))
            SyncLock Store.SyncRoot
                For Each lzStored As PublishableItem In Store.PublishableItems.Values
                    If (lzStored.TypeFlag And reTypes) = 0 Then Continue For
                    If rzOwnerIDs IsNot Nothing AndAlso rzOwnerIDs.Count > 0 AndAlso Not rzOwnerIDs.Contains(lzStored.PublishingOptions.Owner) Then Continue For
                    If Not CanSee(lzStored) Then Continue For
                    rzItems.Add(lzStored.Copy)
                Next
            End SyncLock
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' The items of the kinds visible to a user in the given groups.
        ''' </summary>
        Public Function GetVisiblePublishableItems(ByVal reTypes As PublishableItemTypeFlags, ByVal rstrUserObjID As String, ByVal rzGroupIDs As KeyList, ByRef rzItems As PublishableItemCollection, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            rzItems = New PublishableItemCollection
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("GetVisiblePublishableItems"))
            SyncLock Store.SyncRoot
                For Each lzStored As PublishableItem In Store.PublishableItems.Values
                    If (lzStored.TypeFlag And reTypes) = 0 Then Continue For
                    If Not lzStored.IsVisibleToUser(rstrUserObjID, rzGroupIDs) Then Continue For
                    rzItems.Add(lzStored.Copy)
                Next
            End SyncLock
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' Saves a new item; it gets its ObjectID ("Q:n"). The owner must be the user or a group the user
        ''' may publish to.
        ''' </summary>
        Public Function CreatePublishableItem(ByVal rzItem As PublishableItem, ByVal rzReason As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("CreatePublishableItem"))
            Dim lzCopy As PublishableItem
            SyncLock Store.SyncRoot
                If Not CanPublishAs(rzItem.PublishingOptions.Owner) Then Return rzErr.AddError(WeltavelError.CIS004("You may not publish for this owner", rzItem.PublishingOptions.Owner))
                If rzItem.PublishingOptions.Name.Trim = "" Then Return rzErr.AddError(WeltavelError.CIS005("A name is needed", ""))
                rzItem.SetID(Store.NewPublishableItemID())
                Store.PublishableItems(rzItem.ObjectID) = rzItem.Copy
                Store.RecordPublishableItemActivity(Me, Nothing, rzItem)
                lzCopy = rzItem.Copy
            End SyncLock
            RaiseObjectUpdate(ObjectAction.Create, lzCopy.ObjectID, lzCopy)
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' Saves a changed item; "CIS003E" when it was never saved (or was deleted).
        ''' </summary>
        Public Function UpdatePublishableItem(ByVal rzItem As PublishableItem, ByVal rzReason As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("UpdatePublishableItem"))
            Dim lzCopy As PublishableItem
            SyncLock Store.SyncRoot
                Dim lzStored As PublishableItem = Nothing
                If Not Store.PublishableItems.TryGetValue(rzItem.ObjectID, lzStored) Then Return rzErr.AddError(WeltavelError.CIS003(rzItem.ObjectID))
                If Not CanPublishAs(lzStored.PublishingOptions.Owner) OrElse Not CanPublishAs(rzItem.PublishingOptions.Owner) Then Return rzErr.AddError(WeltavelError.CIS004("You may not change this item", rzItem.ObjectID))
                If rzItem.PublishingOptions.Name.Trim = "" Then Return rzErr.AddError(WeltavelError.CIS005("A name is needed", rzItem.ObjectID))
                Store.PublishableItems(rzItem.ObjectID) = rzItem.Copy
                Store.RecordPublishableItemActivity(Me, lzStored, rzItem)
                lzCopy = rzItem.Copy
            End SyncLock
            RaiseObjectUpdate(ObjectAction.Update, lzCopy.ObjectID, lzCopy)
            Return rzErr.RC
        End Function

        Public Function DeletePublishableItem(ByVal rstrObjID As String, ByVal rzReason As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("DeletePublishableItem"))
            Dim lzStored As PublishableItem = Nothing
            SyncLock Store.SyncRoot
                If rstrObjID Is Nothing OrElse Not Store.PublishableItems.TryGetValue(rstrObjID, lzStored) Then Return rzErr.AddError(WeltavelError.CIS003(rstrObjID))
                If Not CanPublishAs(lzStored.PublishingOptions.Owner) Then Return rzErr.AddError(WeltavelError.CIS004("You may not delete this item", rstrObjID))
                Store.PublishableItems.Remove(rstrObjID)
                Store.RecordPublishableItemActivity(Me, lzStored, Nothing)
            End SyncLock
            RaiseObjectUpdate(ObjectAction.Delete, lzStored.ObjectID, lzStored)
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' Administrators see everything; others what is visible to them and their groups.
        ''' </summary>
        Private Function CanSee(ByVal rzItem As PublishableItem) As Boolean
            If User.IsAdministrator Then Return True
            Return rzItem.IsVisibleToUser(User.ObjectID, MyGroupIDs)
        End Function

        ''' <summary>
        ''' The user, a group the user may publish to, or (administrators) any owner but the system.
        ''' </summary>
        Private Function CanPublishAs(ByVal rstrOwner As String) As Boolean
            If rstrOwner.Equals(PublishingOptions.SYSTEM_OWNER, StringComparison.OrdinalIgnoreCase) Then Return False
            If User.IsAdministrator Then Return True
            If rstrOwner.Equals(User.ObjectID, StringComparison.OrdinalIgnoreCase) Then Return True
            Return GetGroupsICanPublishTo().Exists(rstrOwner)
        End Function

        ''' <summary>
        ''' The groups the user is a member of.
        ''' </summary>
        Private ReadOnly Property MyGroupIDs As KeyList
            Get
                Dim lzIDs As New KeyList
                For Each lzMembership As GroupMembership In MemberPrivileges.GroupMemberships
                    lzIDs.AddIfNotPresent(lzMembership.GroupObjectID)
                Next
                Return lzIDs
            End Get
        End Property

#End Region

    End Class

End Namespace
