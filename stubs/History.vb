' Part of the stand-in for the Weltavel servers and their client library: history (journal) field entries.
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' One entry of a history field: text, attachments, who wrote it and when (and who edited it last).
    ''' Stored in the field value as &lt;Entry&gt; elements of a &lt;History&gt; element.
    ''' </summary>
    Public Class HistoryEntry

        Private mstrText As String = ""
        Private ReadOnly mzAttachments As FileAttachmentCollection
        Private mstrOriginalUserName As String = ""
        Private mzOriginalTimestamp As New WeltavelDateTime("")
        Private mstrEditedUserName As String = ""
        Private mzEditedTimestamp As New WeltavelDateTime("")
        Private ReadOnly mstrTimeZoneName As String

        ''' <summary>
        ''' A new entry written in the given time zone (stamped with user and time when saved).
        ''' </summary>
        Public Sub New(ByVal rstrTimeZoneName As String)
            mstrTimeZoneName = If(rstrTimeZoneName, "")
            mzAttachments = New FileAttachmentCollection
        End Sub

        Private Sub New(ByVal rzElement As XElement)
            mstrTimeZoneName = CStr(rzElement.Attribute("timeZone"))
            mstrText = If(CStr(rzElement.Element("Text")), "")
            mstrOriginalUserName = If(CStr(rzElement.Attribute("user")), "")
            mzOriginalTimestamp = New WeltavelDateTime(If(CStr(rzElement.Attribute("time")), ""))
            mstrEditedUserName = If(CStr(rzElement.Attribute("editedUser")), "")
            mzEditedTimestamp = New WeltavelDateTime(If(CStr(rzElement.Attribute("editedTime")), ""))
            Dim lstrAttachments As String = If(CStr(rzElement.Element("Attachments")), "")
            If lstrAttachments = "" Then
                mzAttachments = New FileAttachmentCollection
            Else
                mzAttachments = New FileAttachmentCollection(New SerializedData(lstrAttachments))
            End If
        End Sub

        Public Property Text As String
            Get
                Return mstrText
            End Get
            Set(ByVal value As String)
                mstrText = If(value, "")
            End Set
        End Property

        Public ReadOnly Property Attachments As FileAttachmentCollection
            Get
                Return mzAttachments
            End Get
        End Property

        Public ReadOnly Property OriginalUserName As String
            Get
                Return mstrOriginalUserName
            End Get
        End Property

        Public ReadOnly Property EditedUserName As String
            Get
                Return mstrEditedUserName
            End Get
        End Property

        ''' <summary>
        ''' When the entry was last edited (null when never).
        ''' </summary>
        Public ReadOnly Property EditedTimestamp As WeltavelDateTime
            Get
                Return mzEditedTimestamp
            End Get
        End Property

        Public Function GetOriginalTimestamp(ByVal rzTimeZone As TimeZoneInfo) As Date
            Return ToZone(mzOriginalTimestamp, rzTimeZone)
        End Function

        Public Function GetEditedTimestamp(ByVal rzTimeZone As TimeZoneInfo) As Date
            Return ToZone(mzEditedTimestamp, rzTimeZone)
        End Function

        Private Shared Function ToZone(ByVal rzTimestamp As WeltavelDateTime, ByVal rzTimeZone As TimeZoneInfo) As Date
            If rzTimestamp.IsNull Then Return Date.MinValue
            Return TimeZoneInfo.ConvertTimeFromUtc(Date.SpecifyKind(rzTimestamp.ToDateAndTime(), DateTimeKind.Utc), If(rzTimeZone, TimeZoneInfo.Utc))
        End Function

        ''' <summary>
        ''' No text and no attachments.
        ''' </summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return mstrText.Trim = "" AndAlso mzAttachments.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' Not yet saved (no author stamped).
        ''' </summary>
        Friend ReadOnly Property IsNew As Boolean
            Get
                Return mstrOriginalUserName = "" AndAlso mzOriginalTimestamp.IsNull
            End Get
        End Property

        ''' <summary>
        ''' Stamps a new entry with its author and the current time (done when the item is saved).
        ''' </summary>
        Friend Sub Stamp(ByVal rstrUserName As String)
            mstrOriginalUserName = If(rstrUserName, "")
            mzOriginalTimestamp = New WeltavelDateTime(Date.UtcNow)
        End Sub

        Friend Function ToXml() As XElement
            Dim lzElement As New XElement("Entry",
                New XAttribute("user", mstrOriginalUserName),
                New XAttribute("time", mzOriginalTimestamp.ToString),
                New XAttribute("editedUser", mstrEditedUserName),
                New XAttribute("editedTime", mzEditedTimestamp.ToString),
                New XAttribute("timeZone", mstrTimeZoneName),
                New XElement("Text", mstrText))
            If mzAttachments.Count > 0 Then lzElement.Add(New XElement("Attachments", mzAttachments.SerializeData.ToString))
            Return lzElement
        End Function

        Friend Shared Function FromXml(ByVal rzElement As XElement) As HistoryEntry
            Return New HistoryEntry(rzElement)
        End Function

    End Class

    ''' <summary>
    ''' The entries of a history field value, oldest first; Item is 0-based.
    ''' </summary>
    Public Class HistoryEntryList

        Private ReadOnly mzEntries As New List(Of HistoryEntry)

        Public Sub New(ByVal rstrFieldValue As String)
            mzEntries.AddRange(Parse(rstrFieldValue))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mzEntries.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As HistoryEntry
            Get
                Return mzEntries(rintIndex)
            End Get
        End Property

        Friend Shared Function Parse(ByVal rstrValue As String) As List(Of HistoryEntry)
            Dim lzEntries As New List(Of HistoryEntry)
            If String.IsNullOrWhiteSpace(rstrValue) Then Return lzEntries
            Dim lzRoot As XElement
            Try
                lzRoot = XElement.Parse(rstrValue)
            Catch ex As System.Xml.XmlException
                ' A plain text value (e.g. from a seed or an import) is one entry.
                Dim lzEntry As New HistoryEntry("")
                lzEntry.Text = rstrValue
                lzEntries.Add(lzEntry)
                Return lzEntries
            End Try
            For Each lzElement As XElement In lzRoot.Elements("Entry")
                lzEntries.Add(HistoryEntry.FromXml(lzElement))
            Next
            Return lzEntries
        End Function

        Friend Shared Function Serialize(ByVal rzEntries As IEnumerable(Of HistoryEntry)) As String
            Dim lzRoot As New XElement("History")
            For Each lzEntry As HistoryEntry In rzEntries
                lzRoot.Add(lzEntry.ToXml)
            Next
            Return lzRoot.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' The value to store when a history field is saved: the stored entries followed by the new
        ''' entries of rstrChanges (a HistoryEntryListChanges value), stamped with the user and the time.
        ''' </summary>
        Friend Shared Function MergeChanges(ByVal rstrStoredValue As String, ByVal rstrChanges As String, ByVal rstrUserName As String) As String
            Dim lzEntries As List(Of HistoryEntry) = Parse(rstrStoredValue)
            Dim lintStored As Integer = lzEntries.Count
            For Each lzEntry As HistoryEntry In Parse(rstrChanges)
                If lzEntry.IsEmpty Then Continue For
                If lzEntry.IsNew Then
                    lzEntry.Stamp(rstrUserName)
                    lzEntries.Add(lzEntry)
                End If
            Next
            If lzEntries.Count = lintStored Then Return If(rstrStoredValue, "")
            Return Serialize(lzEntries)
        End Function

        ''' <summary>
        ''' The text of all entries (for full-text search and the transaction log).
        ''' </summary>
        Friend Shared Function PlainText(ByVal rstrValue As String) As String
            Return String.Join(vbCrLf, Parse(rstrValue).Select(Function(e) e.Text))
        End Function

        ''' <summary>
        ''' True when the value is a serialized history.
        ''' </summary>
        Friend Shared Function IsHistoryValue(ByVal rstrValue As String) As Boolean
            Return If(rstrValue, "").StartsWith("<History", StringComparison.Ordinal)
        End Function

    End Class

    ''' <summary>
    ''' New history entries to be saved into a history field (the field value sent with UpdateCI).
    ''' </summary>
    Public Class HistoryEntryListChanges

        Private ReadOnly mzEntries As New List(Of HistoryEntry)

        Public Sub New()
        End Sub

        Public Sub Add(ByVal rzEntry As HistoryEntry)
            mzEntries.Add(rzEntry)
        End Sub

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return mzEntries.All(Function(e) e.IsEmpty)
            End Get
        End Property

        Public Function SerializeData() As SerializedData
            Return New SerializedData(HistoryEntryList.Serialize(mzEntries.Where(Function(e) Not e.IsEmpty)))
        End Function

    End Class

End Namespace
