''' <summary>
''' Chart of a DataStore: the first column holds the segment (category) labels, the other
''' columns the values of each series.
''' </summary>
Public Class WebChart : Inherits WebControl

    Private mType As WebChartType
    Private mStore As DataStore

    ''' <summary>
    ''' The user double-clicked a segment; e.SegmentId is its label (first-column value).
    ''' </summary>
    Public Event SegmentDoubleClicked(sender As Object, e As ChartSegmentEventArgs)

    ''' <summary>
    ''' An empty chart of kind rType.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, rType As WebChartType)
        MyBase.New(rBrowserWindow, "Chart")
        mType = rType
        SetProperty("chartType", rType)
    End Sub

    ''' <summary>
    ''' Shows rStore: sent as "data" {"columns": [{"name", "header"}, ...], "rows": [[values], ...]}.
    ''' </summary>
    Public Sub SetStore(rStore As DataStore)
        mStore = rStore
        Dim lzColumns As New List(Of Object)
        For Each lzColumn As DataStoreColumn In rStore.GetColumns
            lzColumns.Add(New Dictionary(Of String, Object) From {{"name", lzColumn.Name}, {"header", lzColumn.HeaderText}})
        Next
        Dim lzRows As New List(Of Object)
        For Each lzRow As DataStoreRow In rStore.GetRows
            lzRows.Add(lzRow.GetValues)
        Next
        SetProperty("data", New Dictionary(Of String, Object) From {{"columns", lzColumns}, {"rows", lzRows}})
    End Sub

    ''' <summary>
    ''' Reads Double_Click (evtData = the segment's label, the first-column value of its row);
    ''' raises SegmentDoubleClicked.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Double_Click
                RaiseEvent SegmentDoubleClicked(Me, New ChartSegmentEventArgs(rData))
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
