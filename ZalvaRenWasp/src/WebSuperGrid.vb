Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A grid of loaded rows (client type SuperGrid) whose columns the caller shows, hides and pins
''' (pinned columns stay at the left while the rest scrolls), and whose data the user can
''' export. Rows are addressed by their 0-based position in the list given to Load (the key the
''' browser gets). Calls: load [columns, rows], showColumn/hideColumn/pinColumn/unpinColumn
''' [name], showAllColumns [], hideAllColumns [], autosizeColumns [].
''' </summary>
Public Class WebSuperGrid : Inherits WebControl

    ''' <summary>
    ''' File type of ExportData.
    ''' </summary>
    Public Enum ExportFormat
        ''' <summary>Comma-separated values, UTF-8.</summary>
        Csv
        ''' <summary>Excel workbook (SpreadsheetML 2003).</summary>
        Xls
    End Enum

    Private mColumns As New List(Of DataStoreColumn)
    Private mRows As New List(Of DataStoreRow)
    Private ReadOnly mHiddenColumns As New HashSet(Of String)
    Private ReadOnly mPinnedColumns As New List(Of String)
    Private mSelectedRowIndex As Integer = -1
    Private mContextMenu As WebContextMenu
    Private mDblClickMaskMessage As String = ""

    ''' <summary>
    ''' The user changed the selected row (SelectedRowIndex).
    ''' </summary>
    Public Event SelectionChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The user double-clicked a row (it is the selected row).
    ''' </summary>
    Public Event DoubleClicked(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Creates an empty grid.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "SuperGrid")
    End Sub

    ''' <summary>
    ''' The menu opened by right-clicking a row; its Before_Dropdown gets the row's key (its
    ''' position as text).
    ''' </summary>
    Public Property ContextMenu As WebContextMenu
        Get
            Return mContextMenu
        End Get
        Set(value As WebContextMenu)
            mContextMenu = value
            SetProperty("contextMenu", value)
        End Set
    End Property

    ''' <summary>
    ''' Text of the busy mask the browser shows after a double click until the reply; "" = none.
    ''' </summary>
    Public Property DblClickMaskMessage As String
        Get
            Return mDblClickMaskMessage
        End Get
        Set(value As String)
            mDblClickMaskMessage = If(value, "")
            SetProperty("dblClickMaskMessage", mDblClickMaskMessage)
        End Set
    End Property

    ''' <summary>
    ''' Position of the selected row in the rows given to Load; -1 when nothing is selected.
    ''' </summary>
    Public ReadOnly Property SelectedRowIndex As Integer
        Get
            Return mSelectedRowIndex
        End Get
    End Property

    ''' <summary>
    ''' Shows rColumns and rRows, clearing the selection. Columns hidden or pinned before stay so
    ''' when a column of that name is loaded again.
    ''' </summary>
    Public Sub Load(rColumns As List(Of DataStoreColumn), rRows As List(Of DataStoreRow))
        mColumns = New List(Of DataStoreColumn)(rColumns)
        mRows = New List(Of DataStoreRow)(rRows)
        mSelectedRowIndex = -1
        Dim lColumns As New List(Of Object)
        For Each lzColumn As DataStoreColumn In mColumns
            Dim lValue As Dictionary(Of String, Object) = DirectCast(lzColumn.ToClientValue, Dictionary(Of String, Object))
            lValue("hidden") = lzColumn.Hidden OrElse mHiddenColumns.Contains(lzColumn.Name)
            lValue("pinned") = mPinnedColumns.Contains(lzColumn.Name)
            lColumns.Add(lValue)
        Next
        Dim lRows As New List(Of Object)
        For intRow As Integer = 0 To mRows.Count - 1
            Dim lValue As Dictionary(Of String, Object) = DirectCast(mRows(intRow).ToClientValue, Dictionary(Of String, Object))
            lValue("key") = intRow.ToString(CultureInfo.InvariantCulture)
            lRows.Add(lValue)
        Next
        CallMethod("load", lColumns, lRows)
    End Sub

    ''' <summary>
    ''' Sizes each visible column to its content.
    ''' </summary>
    Public Sub AutosizeColumns()
        CallMethod("autosizeColumns")
    End Sub

    ''' <summary>
    ''' Writes the visible columns (pinned first, as shown) and all rows to a file in the
    ''' session's TEMP file store and lets the browser download it as Export.csv or Export.xls.
    ''' </summary>
    Public Sub ExportData(rFormat As ExportFormat)
        Dim lzStore As FileStore = BrowserWindow.Session.GetFileStore("TEMP")
        If lzStore Is Nothing Then Throw New InvalidOperationException("The session has no TEMP file store to export into.")
        Dim strExtension As String = If(rFormat = ExportFormat.Xls, ".xls", ".csv")
        Dim strFileName As String = "Export_" & Guid.NewGuid.ToString("N") & strExtension
        Dim lColumns As List(Of Integer) = GetExportColumns()
        Directory.CreateDirectory(lzStore.Path)
        Using lStream As New FileStream(Path.Combine(lzStore.Path, strFileName), FileMode.CreateNew, FileAccess.Write)
            If rFormat = ExportFormat.Xls Then
                WriteXls(lStream, lColumns)
            Else
                WriteCsv(lStream, lColumns)
            End If
        End Using
        BrowserWindow.DownloadFile("TEMP", strFileName, "Export_" & BrowserWindow.LocalDateTime.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & strExtension, False)
    End Sub

    ''' <summary>
    ''' Shows every column.
    ''' </summary>
    Public Sub ShowAllColumns()
        mHiddenColumns.Clear()
        CallMethod("showAllColumns")
    End Sub

    ''' <summary>
    ''' Hides every column.
    ''' </summary>
    Public Sub HideAllColumns()
        For Each lzColumn As DataStoreColumn In mColumns
            mHiddenColumns.Add(lzColumn.Name)
        Next
        CallMethod("hideAllColumns")
    End Sub

    ''' <summary>
    ''' Shows column rName.
    ''' </summary>
    Public Sub ShowColumn(rName As String)
        mHiddenColumns.Remove(rName)
        CallMethod("showColumn", rName)
    End Sub

    ''' <summary>
    ''' Hides column rName.
    ''' </summary>
    Public Sub HideColumn(rName As String)
        mHiddenColumns.Add(rName)
        CallMethod("hideColumn", rName)
    End Sub

    ''' <summary>
    ''' Pins column rName at the left, after the columns pinned before it.
    ''' </summary>
    Public Sub PinColumn(rName As String)
        If Not mPinnedColumns.Contains(rName) Then mPinnedColumns.Add(rName)
        CallMethod("pinColumn", rName)
    End Sub

    ''' <summary>
    ''' Puts pinned column rName back among the scrolling columns.
    ''' </summary>
    Public Sub UnpinColumn(rName As String)
        mPinnedColumns.Remove(rName)
        CallMethod("unpinColumn", rName)
    End Sub

    ''' <summary>
    ''' Indexes of the visible columns in the order shown: pinned ones in pin order, then the
    ''' others in load order.
    ''' </summary>
    Private Function GetExportColumns() As List(Of Integer)
        Dim lVisible As List(Of Integer) = Enumerable.Range(0, mColumns.Count).Where(Function(i) Not mColumns(i).Hidden AndAlso Not mHiddenColumns.Contains(mColumns(i).Name)).ToList
        Dim lOrdered As New List(Of Integer)
        For Each strPinned As String In mPinnedColumns
            lOrdered.AddRange(lVisible.Where(Function(i) mColumns(i).Name = strPinned))
        Next
        lOrdered.AddRange(lVisible.Where(Function(i) Not lOrdered.Contains(i)))
        Return lOrdered
    End Function

    ''' <summary>
    ''' Header line and one line per row, UTF-8 with a byte order mark (so Excel reads it as
    ''' UTF-8), fields quoted where they hold commas, quotes, line breaks or edge spaces.
    ''' </summary>
    Private Sub WriteCsv(rStream As Stream, rColumns As List(Of Integer))
        Using lWriter As New StreamWriter(rStream, New UTF8Encoding(True))
            lWriter.Write(String.Join(",", rColumns.Select(Function(i) CsvField(mColumns(i).HeaderText))) & vbCrLf)
            For Each lzRow As DataStoreRow In mRows
                lWriter.Write(String.Join(",", rColumns.Select(Function(i) CsvField(lzRow.GetValue(i)))) & vbCrLf)
            Next
        End Using
    End Sub

    Private Shared Function CsvField(rValue As String) As String
        If rValue.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 OrElse rValue <> rValue.Trim Then
            Return """" & rValue.Replace("""", """""") & """"
        End If
        Return rValue
    End Function

    ''' <summary>
    ''' An Excel 2003 XML workbook (SpreadsheetML) with one sheet: a bold header row and one row
    ''' per grid row; values of Integer and Float columns that are numbers become Number cells.
    ''' </summary>
    Private Sub WriteXls(rStream As Stream, rColumns As List(Of Integer))
        Const strNs As String = "urn:schemas-microsoft-com:office:spreadsheet"
        Using lWriter As XmlWriter = XmlWriter.Create(rStream, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True})
            lWriter.WriteStartDocument()
            lWriter.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
            lWriter.WriteStartElement("", "Workbook", strNs)
            lWriter.WriteAttributeString("xmlns", "ss", Nothing, strNs)
            lWriter.WriteStartElement("", "Styles", strNs)
            lWriter.WriteStartElement("", "Style", strNs)
            lWriter.WriteAttributeString("ss", "ID", strNs, "header")
            lWriter.WriteStartElement("", "Font", strNs)
            lWriter.WriteAttributeString("ss", "Bold", strNs, "1")
            lWriter.WriteEndElement()
            lWriter.WriteEndElement()
            lWriter.WriteEndElement()
            lWriter.WriteStartElement("", "Worksheet", strNs)
            lWriter.WriteAttributeString("ss", "Name", strNs, "Export")
            lWriter.WriteStartElement("", "Table", strNs)
            lWriter.WriteStartElement("", "Row", strNs)
            For Each intColumn As Integer In rColumns
                WriteXlsCell(lWriter, strNs, mColumns(intColumn).HeaderText, False, "header")
            Next
            lWriter.WriteEndElement()
            For Each lzRow As DataStoreRow In mRows
                lWriter.WriteStartElement("", "Row", strNs)
                For Each intColumn As Integer In rColumns
                    Dim strValue As String = lzRow.GetValue(intColumn)
                    Dim dblValue As Double
                    Dim blnNumber As Boolean = (mColumns(intColumn).Type = DataStoreColumnType.Integer OrElse mColumns(intColumn).Type = DataStoreColumnType.Float) AndAlso
                        Double.TryParse(strValue, NumberStyles.Float, CultureInfo.InvariantCulture, dblValue)
                    WriteXlsCell(lWriter, strNs, If(blnNumber, dblValue.ToString("R", CultureInfo.InvariantCulture), strValue), blnNumber, "")
                Next
                lWriter.WriteEndElement()
            Next
            lWriter.WriteEndElement()
            lWriter.WriteEndElement()
            lWriter.WriteEndElement()
            lWriter.WriteEndDocument()
        End Using
    End Sub

    Private Shared Sub WriteXlsCell(rWriter As XmlWriter, rNs As String, rValue As String, rNumber As Boolean, rStyle As String)
        rWriter.WriteStartElement("", "Cell", rNs)
        If rStyle <> "" Then rWriter.WriteAttributeString("ss", "StyleID", rNs, rStyle)
        rWriter.WriteStartElement("", "Data", rNs)
        rWriter.WriteAttributeString("ss", "Type", rNs, If(rNumber, "Number", "String"))
        ' Characters XML cannot hold (control characters other than tab and line breaks) are dropped.
        rWriter.WriteString(New String(rValue.Where(Function(c) c >= " "c OrElse c = ControlChars.Tab OrElse c = ControlChars.Lf OrElse c = ControlChars.Cr).ToArray))
        rWriter.WriteEndElement()
        rWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Reads Selection_Changed (evtData: JSON array of the selected rows' keys, i.e. positions as
    ''' text) and raises SelectionChanged; Double_Click (evtData: the row's key, or "" for the
    ''' selected row) and raises DoubleClicked.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Selection_Changed
                mSelectedRowIndex = -1
                Dim lKeys As List(Of Object) = TryCast(Json.Decode(rData), List(Of Object))
                If lKeys IsNot Nothing AndAlso lKeys.Count > 0 AndAlso lKeys(0) IsNot Nothing Then mSelectedRowIndex = RowIndex(lKeys(0).ToString)
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Case EventType.Double_Click
                Dim intRow As Integer = RowIndex(rData)
                If intRow >= 0 Then mSelectedRowIndex = intRow
                RaiseEvent DoubleClicked(Me, EventArgs.Empty)
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

    ''' <summary>
    ''' The row position rKey names; -1 when it names none.
    ''' </summary>
    Private Function RowIndex(rKey As String) As Integer
        Dim intRow As Integer
        If Integer.TryParse(rKey, NumberStyles.None, CultureInfo.InvariantCulture, intRow) AndAlso intRow < mRows.Count Then Return intRow
        Return -1
    End Function

End Class
