' Part of the stand-in for the Weltavel servers and their client library: the store's items and links.
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    Partial Friend Class Store

        Private ReadOnly mzObjects As New Dictionary(Of String, LiveObject)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mzLocks As New Dictionary(Of String, ItemLock)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' How long a lock taken by GetCIForUpdate holds when its session neither saves nor logs out.
        ''' </summary>
        Private Shared ReadOnly mzLockTimeout As TimeSpan = TimeSpan.FromMinutes(15)

        ''' <summary>
        ''' Every stored non-versionable CI, stem, version (CIObject) and link (CILink, seen in the
        ''' Forward direction) by ObjectID. These are the masters: callers get copies.
        ''' </summary>
        Friend ReadOnly Property Objects As Dictionary(Of String, LiveObject)
            Get
                Return mzObjects
            End Get
        End Property

        ''' <summary>
        ''' Loads the seed's &lt;Items&gt;: &lt;Item id="CI:n|CIS:n|CIV:n"&gt; and &lt;Link id="OLK:n" validLink source target&gt;
        ''' elements, each with &lt;Field id="FLD:..."&gt;value&lt;/Field&gt; children. The kind comes from the ID prefix;
        ''' ID, created and updated are filled in when the seed leaves them out.
        ''' </summary>
        Friend Sub LoadItems()
            Dim lzItems As XElement = Seed.Element("Items")
            If lzItems Is Nothing Then Exit Sub
            Dim lstrNow As String = WeltavelDateTime.Now.ToString
            For Each lzXml As XElement In lzItems.Elements("Item")
                Dim lstrID As String = lzXml.@id
                Dim lzItem As CIObject = CIObject.NewOfKind(CIObject.KindOfID(lstrID), lstrID)
                lzItem.Fields.Add(New FieldData(CIObject.FLD_OBJID, lstrID, ge_AccessLevel.ReadOnly, Nothing))
                For Each lzField As XElement In lzXml.Elements("Field")
                    lzItem.Fields.SetValue(lzField.@id, lzField.Value, ge_AccessLevel.Full)
                Next
                For Each lstrDate As String In {CIObject.FLD_CREATED, CIObject.FLD_UPDATED}
                    If lzItem.Fields.GetValue(lstrDate) = "" Then lzItem.Fields.SetValue(lstrDate, lstrNow, ge_AccessLevel.ReadOnly)
                Next
                For Each lzField As FieldData In lzItem.Fields
                    lzField.AcceptValue()
                Next
                mzObjects(lstrID) = lzItem
            Next
            For Each lzXml As XElement In lzItems.Elements("Link")
                Dim lzLink As New CILink(lzXml.@id, ge_CILinkDetail.coreAttributes, New ValidLinkKey(lzXml.@validLink, ValidLink.Direction.Forward),
                                         lzXml.@source, lzXml.@target, If(lzXml.@created, lstrNow), If(lzXml.@updated, lstrNow))
                For Each lzField As XElement In lzXml.Elements("Field")
                    lzLink.Fields.Add(New FieldData(lzField.@id, lzField.Value, ge_AccessLevel.Full, Nothing))
                Next
                mzObjects(lzLink.ObjectID) = lzLink
            Next
        End Sub

        ''' <summary>
        ''' The stored links that touch an item, each seen from that item (reversed where the item is the target).
        ''' </summary>
        Friend Function GetLinksFrom(ByVal rstrObjectID As String) As List(Of CILink)
            Dim lzViews As New List(Of CILink)
            For Each lzObject As LiveObject In mzObjects.Values
                If Not TypeOf lzObject Is CILink Then Continue For
                Dim lzLink As CILink = DirectCast(lzObject, CILink)
                If String.Equals(lzLink.SourceObjectID, rstrObjectID, StringComparison.OrdinalIgnoreCase) Then lzViews.Add(lzLink.Copy(ge_AccessLevel.Full))
                If String.Equals(lzLink.TargetObjectID, rstrObjectID, StringComparison.OrdinalIgnoreCase) Then lzViews.Add(lzLink.ToReverse)
            Next
            Return lzViews
        End Function

        ''' <summary>
        ''' The stored versions of a stem, oldest first.
        ''' </summary>
        Friend Function GetVersions(ByVal rstrStemID As String) As List(Of CIVersion)
            Return mzObjects.Values.OfType(Of CIVersion).Where(Function(v) String.Equals(v.CIStem, rstrStemID, StringComparison.OrdinalIgnoreCase)) _
                                   .OrderBy(Function(v) v.Fields.GetValue(CIObject.FLD_CREATED)).ThenBy(Function(v) IDNumber(v.ObjectID)).ToList
        End Function

        ''' <summary>
        ''' The number after the ID prefix ("CIV:12" gives 12), 0 when there is none.
        ''' </summary>
        Private Shared Function IDNumber(ByVal rstrObjectID As String) As Integer
            Dim lintNumber As Integer
            Integer.TryParse(rstrObjectID.Substring(rstrObjectID.IndexOf(":"c) + 1), lintNumber)
            Return lintNumber
        End Function

#Region " Locks "

        ''' <summary>
        ''' A lock taken by GetCIForUpdate.
        ''' </summary>
        Private Class ItemLock
            Friend SessionID As String
            Friend UserObjectID As String
            Friend Taken As Date
        End Class

        ''' <summary>
        ''' Locks an item for a session; False (and the holder's user ID) when another session holds a live lock.
        ''' </summary>
        Friend Function TryLock(ByVal rstrObjectID As String, ByVal rstrSessionID As String, ByVal rstrUserObjectID As String, ByRef rstrHolderUserID As String) As Boolean
            Dim lzLock As ItemLock = Nothing
            If mzLocks.TryGetValue(rstrObjectID, lzLock) AndAlso lzLock.SessionID <> rstrSessionID AndAlso Date.UtcNow - lzLock.Taken < mzLockTimeout Then
                rstrHolderUserID = lzLock.UserObjectID
                Return False
            End If
            mzLocks(rstrObjectID) = New ItemLock With {.SessionID = rstrSessionID, .UserObjectID = rstrUserObjectID, .Taken = Date.UtcNow}
            Return True
        End Function

        ''' <summary>
        ''' The user ID of another session's live lock on the item, "" when it is free for this session.
        ''' </summary>
        Friend Function GetLockHolder(ByVal rstrObjectID As String, ByVal rstrSessionID As String) As String
            Dim lzLock As ItemLock = Nothing
            If mzLocks.TryGetValue(rstrObjectID, lzLock) AndAlso lzLock.SessionID <> rstrSessionID AndAlso Date.UtcNow - lzLock.Taken < mzLockTimeout Then Return lzLock.UserObjectID
            Return ""
        End Function

        Friend Sub ReleaseLock(ByVal rstrObjectID As String)
            mzLocks.Remove(rstrObjectID)
        End Sub

        ''' <summary>
        ''' Drops every lock of a session (A: call at Logout).
        ''' </summary>
        Friend Sub ReleaseLocks(ByVal rstrSessionID As String)
            For Each lstrID As String In mzLocks.Where(Function(p) p.Value.SessionID = rstrSessionID).Select(Function(p) p.Key).ToList
                mzLocks.Remove(lstrID)
            Next
        End Sub

#End Region

    End Class

End Namespace
