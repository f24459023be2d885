' Part of the stand-in for the Weltavel servers and their client library: string lists and keyed collections.
Imports System.Collections
Imports System.Collections.Generic

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' A 0-based list of strings with join helpers. It is an ArrayList, so callers may treat it as one.
    ''' </summary>
    Public Class Strings
        Inherits ArrayList
        Implements IEnumerable(Of String)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A list of one element.
        ''' </summary>
        Public Sub New(ByVal rstrValue As String)
            MyBase.Add(rstrValue)
        End Sub

        ''' <summary>
        ''' Splits rstrText at any of the separators, optionally trimming and dropping empty parts.
        ''' </summary>
        Public Sub New(ByVal rstrText As String, ByVal rSeparators As Char(), ByVal rblnTrim As Boolean, ByVal rblnRemoveEmpty As Boolean)
            If rstrText Is Nothing Then Exit Sub
            For Each lstrPart As String In rstrText.Split(rSeparators)
                If rblnTrim Then lstrPart = lstrPart.Trim
                If rblnRemoveEmpty AndAlso lstrPart = "" Then Continue For
                MyBase.Add(lstrPart)
            Next
        End Sub

        Public Sub New(ByVal rzValues As IEnumerable(Of String))
            For Each lstrValue As String In rzValues
                MyBase.Add(lstrValue)
            Next
        End Sub

        Public Overloads Sub Add(ByVal rstrValue As String)
            MyBase.Add(rstrValue)
        End Sub

        Public Overloads Sub Add(ByVal rzValues As Strings)
            For Each lstrValue As String In rzValues
                MyBase.Add(lstrValue)
            Next
        End Sub

        Public Sub AddIfNotPresent(ByVal rstrValue As String)
            If Not Contains(rstrValue) Then MyBase.Add(rstrValue)
        End Sub

        Public Overloads Function Contains(ByVal rstrValue As String) As Boolean
            Return MyBase.Contains(rstrValue)
        End Function

        Public Overloads Sub Insert(ByVal rintIndex As Integer, ByVal rstrValue As String)
            MyBase.Insert(rintIndex, rstrValue)
        End Sub

        Public Overloads Sub Remove(ByVal rstrValue As String)
            MyBase.Remove(rstrValue)
        End Sub

        Default Public Shadows Property Item(ByVal rintIndex As Integer) As String
            Get
                Return CStr(MyBase.Item(rintIndex))
            End Get
            Set(ByVal value As String)
                MyBase.Item(rintIndex) = value
            End Set
        End Property

        ''' <summary>
        ''' The elements joined with ",".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ToString("", ",")
        End Function

        Public Overloads Function ToString(ByVal rstrDelimiter As String) As String
            Return ToString("", rstrDelimiter)
        End Function

        ''' <summary>
        ''' The elements, each wrapped in rstrQuote, joined with rstrDelimiter: ToString("'", ",") gives 'a','b'.
        ''' </summary>
        Public Overloads Function ToString(ByVal rstrQuote As String, ByVal rstrDelimiter As String) As String
            Return String.Join(rstrDelimiter, Me.Select(Function(s) rstrQuote & s & rstrQuote))
        End Function

        Public Function ToStringCRLF() As String
            Return ToString("", vbCrLf)
        End Function

        Public Function ToKeylist() As KeyList
            Return New KeyList(DirectCast(Me, IEnumerable(Of String)))
        End Function

        Public Shadows Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            Return Elements.GetEnumerator
        End Function

        Private Iterator Function Elements() As IEnumerable(Of String)
            For lintIndex As Integer = 0 To Count - 1
                Yield CStr(MyBase.Item(lintIndex))
            Next
        End Function

    End Class

    ''' <summary>
    ''' An ordered list of keys (object IDs), 0-based.
    ''' </summary>
    Public Class KeyList
        Inherits Strings

        Public Sub New()
        End Sub

        ''' <summary>
        ''' One key, or the keys of a comma list ("CI:1,CI:2"); IDs hold no commas.
        ''' </summary>
        Public Sub New(ByVal rstrKeys As String)
            MyBase.New(rstrKeys, {","c}, True, True)
        End Sub

        Public Sub New(ByVal rzKeys As IEnumerable(Of String))
            MyBase.New(rzKeys)
        End Sub

        Public Function Exists(ByVal rstrKey As String) As Boolean
            Return Contains(rstrKey)
        End Function

        ''' <summary>
        ''' True when any of rzKeys is in this list.
        ''' </summary>
        Public Overloads Function Contains(ByVal rzKeys As KeyList) As Boolean
            For Each lstrKey As String In rzKeys
                If Contains(lstrKey) Then Return True
            Next
            Return False
        End Function

        Public Function GetSubset_StartsWith(ByVal rstrPrefix As String) As KeyList
            Return New KeyList(Me.Where(Function(s) s.StartsWith(rstrPrefix, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>
        ''' Compares with another list: Additions are the keys of rzOther missing here.
        ''' </summary>
        Public Function Compare(ByVal rzOther As KeyList) As StringsListComparisonResults
            Return New StringsListComparisonResults(Me, rzOther)
        End Function

    End Class

    ''' <summary>
    ''' Result of KeyList.Compare.
    ''' </summary>
    Public Class StringsListComparisonResults

        Private mzAdditions As New Strings
        Private mzRemovals As New Strings

        Friend Sub New(ByVal rzBase As KeyList, ByVal rzOther As KeyList)
            For Each lstrKey As String In rzOther
                If Not rzBase.Contains(lstrKey) Then mzAdditions.Add(lstrKey)
            Next
            For Each lstrKey As String In rzBase
                If Not rzOther.Contains(lstrKey) Then mzRemovals.Add(lstrKey)
            Next
        End Sub

        Public ReadOnly Property IsSame As Boolean
            Get
                Return mzAdditions.Count = 0 AndAlso mzRemovals.Count = 0
            End Get
        End Property

        Public ReadOnly Property Additions As Strings
            Get
                Return mzAdditions
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A string key and value.
    ''' </summary>
    Public Class KeyValuePair

        Public ReadOnly Key As String
        Public ReadOnly Value As String

        Public Sub New(ByVal rstrKey As String, ByVal rstrValue As String)
            Key = rstrKey
            Value = rstrValue
        End Sub

    End Class

    ''' <summary>
    ''' Base of the list collections: the items in order, their number and For Each over them. Finding an
    ''' item (0- or 1-based position, ID) is each collection's own.
    ''' </summary>
    Public MustInherit Class ListCollectionBase(Of T)
        Implements IEnumerable(Of T)

        Protected ReadOnly mzList As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return mzList.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return mzList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mzList.GetEnumerator
        End Function

    End Class

    ''' <summary>
    ''' Base of keyed collections: objects in insertion order, each with a unique key; positions are 1-based.
    ''' </summary>
    Public Class KeyedCollectionBase
        Implements IEnumerable

        ''' <summary>
        ''' How SortByKey compares keys.
        ''' </summary>
        Public Enum ge_CollectionKeyType
            CaseSensitive
            CaseInsensitive
        End Enum

        Protected mzKeys As New List(Of String)
        Protected mzItems As New List(Of Object)

        Public Sub New()
        End Sub

        Public Sub AddItem(ByVal rzItem As Object, ByVal rstrKey As String)
            If mzKeys.Contains(rstrKey) Then Throw New ArgumentException("Key already present: " & rstrKey)
            mzKeys.Add(rstrKey)
            mzItems.Add(rzItem)
        End Sub

        ''' <summary>
        ''' By key, or by 1-based position when rKey is a number; Nothing when the key is absent.
        ''' </summary>
        Public Function GetItem(ByVal rKey As Object) As Object
            If TypeOf rKey Is String Then
                Dim lintIndex As Integer = mzKeys.IndexOf(CStr(rKey))
                If lintIndex < 0 Then Return Nothing
                Return mzItems(lintIndex)
            End If
            Return mzItems(CInt(rKey) - 1)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mzItems.Count
            End Get
        End Property

        Public Function Exists(ByVal rstrKey As String) As Boolean
            Return mzKeys.Contains(rstrKey)
        End Function

        Public Sub SortByKey(ByVal reKeyType As ge_CollectionKeyType, ByVal rblnDescending As Boolean)
            Dim lzComparer As StringComparer = If(reKeyType = ge_CollectionKeyType.CaseInsensitive, StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal)
            Dim lzOrder = Enumerable.Range(0, mzKeys.Count).OrderBy(Function(i) mzKeys(i), lzComparer).ToList
            If rblnDescending Then lzOrder.Reverse()
            Dim lzKeys = lzOrder.Select(Function(i) mzKeys(i)).ToList
            Dim lzItems = lzOrder.Select(Function(i) mzItems(i)).ToList
            mzKeys = lzKeys
            mzItems = lzItems
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mzItems.GetEnumerator
        End Function

    End Class

    ''' <summary>
    ''' Ordered keyed collection of objects; Item takes a key or a 1-based position.
    ''' </summary>
    Public Class KeyedCollection
        Inherits KeyedCollectionBase

        Public Sub Add(ByVal rzItem As Object, ByVal rstrKey As String)
            AddItem(rzItem, rstrKey)
        End Sub

        ''' <summary>
        ''' Adds, or replaces the item already held under the key.
        ''' </summary>
        Public Sub AddReplace(ByVal rzItem As Object, ByVal rstrKey As String)
            Dim lintIndex As Integer = mzKeys.IndexOf(rstrKey)
            If lintIndex < 0 Then
                AddItem(rzItem, rstrKey)
            Else
                mzItems(lintIndex) = rzItem
            End If
        End Sub

        Default Public ReadOnly Property Item(ByVal rKey As Object) As Object
            Get
                Return GetItem(rKey)
            End Get
        End Property

        ''' <summary>
        ''' The key at a 1-based position.
        ''' </summary>
        Public Function Key(ByVal rintIndex As Integer) As String
            Return mzKeys(rintIndex - 1)
        End Function

        Public ReadOnly Property Keys As IEnumerable(Of String)
            Get
                Return mzKeys.ToList
            End Get
        End Property

        Public Sub Remove(ByVal rstrKey As String)
            Dim lintIndex As Integer = mzKeys.IndexOf(rstrKey)
            If lintIndex < 0 Then Exit Sub
            mzKeys.RemoveAt(lintIndex)
            mzItems.RemoveAt(lintIndex)
        End Sub

    End Class

    ''' <summary>
    ''' Strings, each with a sort key; used to build sorted lists of text.
    ''' </summary>
    Public Class StringCollection

        Private mzPairs As New List(Of KeyValuePair)

        Public Sub New()
        End Sub

        Public Sub Add(ByVal rstrValue As String, ByVal rstrKey As String)
            mzPairs.Add(New KeyValuePair(rstrKey, rstrValue))
        End Sub

        Public Sub Add(ByVal rzPair As KeyValuePair)
            mzPairs.Add(rzPair)
        End Sub

        Public Sub SortByKey(ByVal reKeyType As KeyedCollectionBase.ge_CollectionKeyType, ByVal rblnDescending As Boolean)
            Dim lzComparer As StringComparer = If(reKeyType = KeyedCollectionBase.ge_CollectionKeyType.CaseInsensitive, StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal)
            Dim lzSorted = mzPairs.OrderBy(Function(p) p.Key, lzComparer).ToList
            If rblnDescending Then lzSorted.Reverse()
            mzPairs = lzSorted
        End Sub

        Public Function ToStringDelim(ByVal rstrDelimiter As String) As String
            Return String.Join(rstrDelimiter, mzPairs.Select(Function(p) p.Value))
        End Function

        ''' <summary>
        ''' The value held under a key, "" when absent (string table lookups of the evaluator).
        ''' </summary>
        Friend Function GetValue(ByVal rstrKey As String) As String
            For Each lzPair As KeyValuePair In mzPairs
                If String.Equals(lzPair.Key, rstrKey, StringComparison.OrdinalIgnoreCase) Then Return lzPair.Value
            Next
            Return ""
        End Function

    End Class

End Namespace
