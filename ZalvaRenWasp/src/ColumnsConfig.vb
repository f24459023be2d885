''' <summary>
''' A user's column layout of a grid: the columns in display order with their width and whether
''' they are hidden. ToString gives the text to keep in the user's settings, New(text) reads it
''' back. A grid given a ColumnsConfig (WebGrid.SetStore) shows its columns that way and records
''' the user's changes (moving, resizing, hiding columns) in it. A value sent to the browser as
''' an array of {name, width, hidden}.
''' </summary>
Public Class ColumnsConfig : Implements IClientValue

    ''' <summary>
    ''' One column's layout; Width 0 = sized to content.
    ''' </summary>
    Friend Class Entry
        Friend Name As String
        Friend Width As Integer
        Friend Hidden As Boolean
    End Class

    Private ReadOnly mEntries As New List(Of Entry)

    ''' <summary>
    ''' An empty layout (every column as the store defines it).
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The layout kept as rSerialized (a ToString result); "" or unreadable text gives an empty
    ''' layout.
    ''' </summary>
    Public Sub New(rSerialized As String)
        If String.IsNullOrWhiteSpace(rSerialized) Then Return
        Try
            Load(Json.Decode(rSerialized))
        Catch ex As FormatException
            mEntries.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Adds an entry for each of rColumns that the layout lacks, after the others, with the
    ''' column's own width and hidden state.
    ''' </summary>
    Public Sub EnsureColumnListComplete(rColumns As IReadOnlyList(Of DataStoreColumn))
        For Each lzColumn As DataStoreColumn In rColumns
            If FindEntry(lzColumn.Name) Is Nothing Then
                mEntries.Add(New Entry With {.Name = lzColumn.Name, .Width = lzColumn.Width, .Hidden = lzColumn.Hidden})
            End If
        Next
    End Sub

    ''' <summary>
    ''' The layout as text (a JSON array of {name, width, hidden}) for New(rSerialized).
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Json.Encode(Me)
    End Function

    ''' <summary>
    ''' The entries in display order.
    ''' </summary>
    Friend ReadOnly Property Entries As List(Of Entry)
        Get
            Return mEntries
        End Get
    End Property

    ''' <summary>
    ''' The entry of column rName, or Nothing.
    ''' </summary>
    Friend Function FindEntry(rName As String) As Entry
        Return mEntries.FirstOrDefault(Function(e) e.Name = rName)
    End Function

    ''' <summary>
    ''' Replaces the layout with rDecoded, a decoded JSON array of {name, width, hidden} (as the
    ''' browser sends it with Grid_Columns_Changed); items without a name are skipped.
    ''' </summary>
    Friend Sub Load(rDecoded As Object)
        mEntries.Clear()
        Dim lItems As List(Of Object) = TryCast(rDecoded, List(Of Object))
        If lItems Is Nothing Then Return
        For Each lItem As Object In lItems
            Dim lValues As Dictionary(Of String, Object) = TryCast(lItem, Dictionary(Of String, Object))
            If lValues Is Nothing OrElse Not lValues.ContainsKey("name") OrElse lValues("name") Is Nothing Then Continue For
            Dim lzEntry As New Entry With {.Name = CStr(lValues("name"))}
            If lValues.ContainsKey("width") AndAlso TypeOf lValues("width") Is Double Then lzEntry.Width = CInt(lValues("width"))
            If lValues.ContainsKey("hidden") AndAlso TypeOf lValues("hidden") Is Boolean Then lzEntry.Hidden = CBool(lValues("hidden"))
            mEntries.Add(lzEntry)
        Next
    End Sub

    ''' <summary>
    ''' [{name, width, hidden}, ...] in display order.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return mEntries.Select(Function(e) New Dictionary(Of String, Object) From {{"name", e.Name}, {"width", e.Width}, {"hidden", e.Hidden}}).ToList
    End Function

End Class
