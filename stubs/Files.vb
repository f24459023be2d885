' Part of the stand-in for the Weltavel servers and their client library: file attachments of items.
Imports System.Collections.Generic
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' A stored field payload (attachment lists, history) as its text.
    ''' </summary>
    Public Class SerializedData

        Private mstrValue As String

        Public Sub New(ByVal rstrValue As String)
            mstrValue = If(rstrValue, "")
        End Sub

        Public Overrides Function ToString() As String
            Return mstrValue
        End Function

    End Class

    ''' <summary>
    ''' One attached file: the name shown, the item library ID ("FIL:" + the file name in the item library folder),
    ''' the path it was uploaded from, its size and last change.
    ''' </summary>
    Public Class FileAttachmentsEntry

        Private mstrItemLibraryID As String
        Private mstrFilePath As String
        Private mlngFileSize As Long
        Private mzLastUpdated As WeltavelDateTime

        Public Sub New(ByVal rstrName As String, ByVal rstrItemLibraryID As String, ByVal rstrFilePath As String, ByVal rlngFileSize As Long, ByVal rzLastUpdated As WeltavelDateTime)
            Name = rstrName
            mstrItemLibraryID = rstrItemLibraryID
            mstrFilePath = rstrFilePath
            mlngFileSize = rlngFileSize
            mzLastUpdated = rzLastUpdated
        End Sub

        Public Property Name As String

        Public ReadOnly Property ItemLibraryID As String
            Get
                Return mstrItemLibraryID
            End Get
        End Property

        Public ReadOnly Property FilePath As String
            Get
                Return mstrFilePath
            End Get
        End Property

        Public ReadOnly Property FileSize As Long
            Get
                Return mlngFileSize
            End Get
        End Property

        Public ReadOnly Property LastUpdated As WeltavelDateTime
            Get
                Return mzLastUpdated
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The attachments of a file-attachments field, 1-based. Stored as
    ''' &lt;Files&gt;&lt;File Name ILM Path Size Updated/&gt;...&lt;/Files&gt;.
    ''' </summary>
    Public Class FileAttachmentCollection
        Inherits ListCollectionBase(Of FileAttachmentsEntry)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The attachments of a stored field value ("" = none).
        ''' </summary>
        Public Sub New(ByVal rzData As SerializedData)
            Dim lstrText As String = rzData.ToString
            If lstrText.Trim = "" Then Exit Sub
            For Each lzXml As XElement In XElement.Parse(lstrText).Elements("File")
                mzList.Add(New FileAttachmentsEntry(lzXml.@Name, lzXml.@ILM, If(lzXml.@Path, ""), CLng(If(lzXml.@Size, "0")), New WeltavelDateTime(If(lzXml.@Updated, ""))))
            Next
        End Sub

        Public Sub Add(ByVal rzEntry As FileAttachmentsEntry)
            mzList.Add(rzEntry)
        End Sub

        ''' <summary>
        ''' By 1-based position or by item library ID (Nothing when absent).
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal rKey As Object) As FileAttachmentsEntry
            Get
                If TypeOf rKey Is String Then Return mzList.FirstOrDefault(Function(e) String.Equals(e.ItemLibraryID, CStr(rKey), StringComparison.OrdinalIgnoreCase))
                Return mzList(CInt(rKey) - 1)
            End Get
        End Property

        Public Sub Remove(ByVal rstrItemLibraryID As String)
            mzList.RemoveAll(Function(e) String.Equals(e.ItemLibraryID, rstrItemLibraryID, StringComparison.OrdinalIgnoreCase))
        End Sub

        ''' <summary>
        ''' The stored form; an empty collection gives "".
        ''' </summary>
        Public Function SerializeData() As SerializedData
            If mzList.Count = 0 Then Return New SerializedData("")
            Return New SerializedData(New XElement("Files", mzList.Select(Function(e) New XElement("File",
                New XAttribute("Name", If(e.Name, "")), New XAttribute("ILM", If(e.ItemLibraryID, "")), New XAttribute("Path", If(e.FilePath, "")),
                New XAttribute("Size", e.FileSize), New XAttribute("Updated", If(e.LastUpdated Is Nothing, "", e.LastUpdated.ToString))))).ToString(SaveOptions.DisableFormatting))
        End Function

    End Class

End Namespace
