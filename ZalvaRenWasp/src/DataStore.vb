Imports System.Data
Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Rows and columns that a WebGrid (or WebChart) shows. The key column's value identifies a row
''' (GetRow, RemoveRow, a grid's selection). Changes to a store bound to a grid are sent to the
''' browser through that grid. A value sent to the browser as {key, columns, rows, sort}.
''' </summary>
Public Class DataStore : Implements IClientValue

    Private ReadOnly mColumns As List(Of DataStoreColumn)
    Private ReadOnly mKeyColumn As String
    Private ReadOnly mKeyColumnIndex As Integer
    Private mRows As New List(Of DataStoreRow)
    Private mSortColumn As String = ""
    Private mSortOrder As SortOrder = SortOrder.ASC
    Private mGrid As WebGrid
    Private mLastRowNumber As Integer

    ''' <summary>
    ''' Creates an empty store with rColumns; rKeyColumn names the column whose values identify
    ''' the rows.
    ''' </summary>
    Public Sub New(rColumns As List(Of DataStoreColumn), rKeyColumn As String)
        mColumns = New List(Of DataStoreColumn)(rColumns)
        mKeyColumn = If(rKeyColumn, "")
        mKeyColumnIndex = mColumns.FindIndex(Function(c) c.Name = mKeyColumn)
    End Sub

    ''' <summary>
    ''' Creates a store holding rTable's columns and rows (values as invariant-culture text, dates
    ''' as "yyyy-MM-dd HH:mm:ss", DBNull as "").
    ''' </summary>
    Public Sub New(rTable As DataTable, rKeyColumn As String)
        Me.New(rTable.Columns.Cast(Of DataColumn).Select(Function(c) New DataStoreColumn(c)).ToList, rKeyColumn)
        For Each lzDataRow As DataRow In rTable.Rows
            Dim lValues As New List(Of String)
            For Each lValue As Object In lzDataRow.ItemArray
                If lValue Is Nothing OrElse IsDBNull(lValue) Then
                    lValues.Add("")
                ElseIf TypeOf lValue Is Date Then
                    lValues.Add(CDate(lValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                Else
                    lValues.Add(Convert.ToString(lValue, CultureInfo.InvariantCulture))
                End If
            Next
            AddRow(New DataStoreRow(lValues))
        Next
    End Sub

    ''' <summary>
    ''' Appends rRow; a bound grid shows it.
    ''' </summary>
    Public Sub AddRow(rRow As DataStoreRow)
        If rRow.Store IsNot Nothing AndAlso rRow.Store IsNot Me Then rRow.Store.RemoveRow(rRow)
        If mRows.Contains(rRow) Then Return
        mRows.Add(rRow)
        rRow.Store = Me
        mLastRowNumber += 1
        rRow.RowNumber = mLastRowNumber
        If mGrid IsNot Nothing Then mGrid.OnRowAdded(rRow, mRows.Count - 1)
    End Sub

    ''' <summary>
    ''' Appends a row of rValues in column order.
    ''' </summary>
    Public Sub AddRow(rValues As String())
        AddRow(New DataStoreRow(rValues))
    End Sub

    ''' <summary>
    ''' Removes rRow; a bound grid drops it (and from its selection).
    ''' </summary>
    Public Sub RemoveRow(rRow As DataStoreRow)
        If rRow Is Nothing OrElse Not mRows.Remove(rRow) Then Return
        If mGrid IsNot Nothing Then mGrid.OnRowRemoved(rRow)
        rRow.Store = Nothing
    End Sub

    ''' <summary>
    ''' Removes the row whose key-column value is rKey (nothing when there is none).
    ''' </summary>
    Public Sub RemoveRow(rKey As String)
        RemoveRow(GetRow(rKey))
    End Sub

    ''' <summary>
    ''' The columns in order.
    ''' </summary>
    Public Function GetColumns() As IReadOnlyList(Of DataStoreColumn)
        Return mColumns.AsReadOnly
    End Function

    ''' <summary>
    ''' A copy of the rows in their current order.
    ''' </summary>
    Public Function GetRows() As List(Of DataStoreRow)
        Return New List(Of DataStoreRow)(mRows)
    End Function

    ''' <summary>
    ''' The first row whose key-column value is rKey; Nothing when there is none.
    ''' </summary>
    Public Function GetRow(rKey As String) As DataStoreRow
        Return mRows.FirstOrDefault(Function(r) r.Key = rKey)
    End Function

    ''' <summary>
    ''' Number of rows.
    ''' </summary>
    Public ReadOnly Property RowCount As Integer
        Get
            Return mRows.Count
        End Get
    End Property

    ''' <summary>
    ''' Orders the rows by column rColumn (numbers, dates and booleans by value, text by its
    ''' visible part ignoring case; empty values first in ascending order); rows with equal
    ''' values keep their order. The sort is remembered (WebGrid.Sort() applies it again) and a
    ''' bound grid shows the new order. An unknown column leaves the rows as they are.
    ''' </summary>
    Public Sub Sort(rColumn As String, rOrder As SortOrder)
        Dim intColumn As Integer = mColumns.FindIndex(Function(c) c.Name = rColumn)
        If intColumn < 0 Then Return
        mSortColumn = rColumn
        mSortOrder = rOrder
        Dim leType As DataStoreColumnType = mColumns(intColumn).Type
        Dim lKeys As List(Of Object) = mRows.Select(Function(r) SortKey(r.GetValue(intColumn), leType)).ToList
        Dim lIndexes As IEnumerable(Of Integer) = Enumerable.Range(0, mRows.Count)
        If rOrder = SortOrder.DESC Then
            lIndexes = lIndexes.OrderByDescending(Function(i) lKeys(i), New SortKeyComparer)
        Else
            lIndexes = lIndexes.OrderBy(Function(i) lKeys(i), New SortKeyComparer)
        End If
        mRows = lIndexes.Select(Function(i) mRows(i)).ToList
        If mGrid IsNot Nothing Then mGrid.OnStoreChanged()
    End Sub

    ''' <summary>
    ''' The value a cell is ordered by: Double, DateTimeOffset or Boolean when the text parses as
    ''' the column's type, else the text without HTML tags; Nothing for an empty cell.
    ''' </summary>
    Private Shared Function SortKey(rValue As String, rType As DataStoreColumnType) As Object
        If String.IsNullOrWhiteSpace(rValue) Then Return Nothing
        Select Case rType
            Case DataStoreColumnType.Integer, DataStoreColumnType.Float
                Dim dblValue As Double
                If Double.TryParse(rValue, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, dblValue) Then Return dblValue
            Case DataStoreColumnType.Date, DataStoreColumnType.DateTime
                Dim dtoValue As DateTimeOffset
                If DateTimeOffset.TryParse(rValue, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, dtoValue) Then Return dtoValue
            Case DataStoreColumnType.Boolean
                Dim blnValue As Boolean
                If Boolean.TryParse(rValue, blnValue) Then Return blnValue
        End Select
        Return WebUtility.HtmlDecode(Regex.Replace(rValue, "<[^>]*>", "")).Trim
    End Function

    ''' <summary>
    ''' Orders sort keys: Nothing first, then values of one kind by their own order, text by
    ''' the current culture ignoring case, and text after other kinds.
    ''' </summary>
    Private Class SortKeyComparer : Implements IComparer(Of Object)
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
            If x Is Nothing OrElse y Is Nothing Then Return If(x Is Nothing, 0, 1) - If(y Is Nothing, 0, 1)
            If TypeOf x Is String AndAlso TypeOf y Is String Then Return String.Compare(CStr(x), CStr(y), StringComparison.CurrentCultureIgnoreCase)
            If TypeOf x Is String Then Return 1
            If TypeOf y Is String Then Return -1
            Return DirectCast(x, IComparable).CompareTo(y)
        End Function
    End Class

    ''' <summary>
    ''' Index of the key column; -1 when the store has none.
    ''' </summary>
    Friend ReadOnly Property KeyColumnIndex As Integer
        Get
            Return mKeyColumnIndex
        End Get
    End Property

    ''' <summary>
    ''' Column of the last Sort ("" = never sorted).
    ''' </summary>
    Friend ReadOnly Property SortColumn As String
        Get
            Return mSortColumn
        End Get
    End Property

    ''' <summary>
    ''' Order of the last Sort.
    ''' </summary>
    Friend ReadOnly Property SortOrder As SortOrder
        Get
            Return mSortOrder
        End Get
    End Property

    ''' <summary>
    ''' The grid showing the store (WebGrid.SetStore), Nothing when none.
    ''' </summary>
    Friend Property Grid As WebGrid
        Get
            Return mGrid
        End Get
        Set(value As WebGrid)
            mGrid = value
        End Set
    End Property

    ''' <summary>
    ''' A row of the store changed (its text colour): a bound grid shows it again.
    ''' </summary>
    Friend Sub NotifyRowChanged(rRow As DataStoreRow)
        If mGrid IsNot Nothing Then mGrid.OnRowChanged(rRow)
    End Sub

    ''' <summary>
    ''' {key, columns, rows, sortColumn, sortOrder}.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return New Dictionary(Of String, Object) From {
            {"key", mKeyColumn}, {"columns", mColumns}, {"rows", mRows},
            {"sortColumn", mSortColumn}, {"sortOrder", mSortOrder}}
    End Function

End Class
