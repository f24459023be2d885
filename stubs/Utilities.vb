' Part of the stand-in for the Weltavel servers and their client library: the ZalvaRen.Utilities helpers.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Namespace ZalvaRen.Utilities

    Public Module Globals

        ''' <summary>
        ''' The time zone of the user making the current call (the browser window's), else the server's.
        ''' </summary>
        Public Function GetUsersTimeZone() As TimeZoneInfo
            Return If(ZalvaRen.Wasp.UserCallContext.TimeZone, TimeZoneInfo.Local)
        End Function

    End Module

    ''' <summary>
    ''' DataTable helpers for charts.
    ''' </summary>
    Public Class DataSetHelper

        ''' <summary>
        ''' Groups rzBase by rstrGroupBy1 (and rstrGroupBy2). rzCountTable gets one row per value of the first field: the value,
        ''' then the count of rows (the sum of rstrSumField when one is named) as column "Count", or, with a second field,
        ''' one column per value of the second field. rzKeysTable gets the first field's value and, in column "Keys",
        ''' the comma list of the rows' ObjectIDKey values. Values are compared as text.
        ''' </summary>
        Public Shared Sub CreateSummaryCountTable(ByVal rzBase As DataTable, ByVal rstrGroupBy1 As String, ByVal rstrGroupBy2 As String, ByVal rstrSumField As String,
                                                  ByVal rintOption As Integer, ByRef rzCountTable As DataTable, ByRef rzKeysTable As DataTable)
            Dim lzValues1 As New List(Of String)
            Dim lzValues2 As New List(Of String)
            Dim lzTotals As New Dictionary(Of String, Double)
            Dim lzKeys As New Dictionary(Of String, List(Of String))
            Dim lblnHasKeys As Boolean = rzBase.Columns.Contains("ObjectIDKey")
            For Each lzRow As DataRow In rzBase.Rows
                Dim lstrValue1 As String = TextOf(lzRow(rstrGroupBy1))
                Dim lstrValue2 As String = If(rstrGroupBy2 = "", "Count", TextOf(lzRow(rstrGroupBy2)))
                If Not lzValues1.Contains(lstrValue1) Then
                    lzValues1.Add(lstrValue1)
                    lzKeys(lstrValue1) = New List(Of String)
                End If
                If Not lzValues2.Contains(lstrValue2) Then lzValues2.Add(lstrValue2)
                Dim ldblAmount As Double = 1
                If rstrSumField <> "" Then Double.TryParse(TextOf(lzRow(rstrSumField)), ldblAmount)
                Dim lstrCell As String = lstrValue1 & vbNullChar & lstrValue2
                lzTotals(lstrCell) = If(lzTotals.ContainsKey(lstrCell), lzTotals(lstrCell), 0) + ldblAmount
                If lblnHasKeys Then lzKeys(lstrValue1).Add(TextOf(lzRow("ObjectIDKey")))
            Next
            If rstrGroupBy2 = "" AndAlso lzValues2.Count = 0 Then lzValues2.Add("Count")

            rzCountTable = New DataTable("Count")
            rzCountTable.Columns.Add(rstrGroupBy1, GetType(String))
            For Each lstrValue2 As String In lzValues2
                rzCountTable.Columns.Add(lstrValue2, If(rstrSumField = "", GetType(Integer), GetType(Double)))
            Next
            rzKeysTable = New DataTable("Keys")
            rzKeysTable.Columns.Add(rstrGroupBy1, GetType(String))
            rzKeysTable.Columns.Add("Keys", GetType(String))
            For Each lstrValue1 As String In lzValues1
                Dim lzCountRow As DataRow = rzCountTable.NewRow
                lzCountRow(0) = lstrValue1
                For lintIndex As Integer = 0 To lzValues2.Count - 1
                    Dim lstrCell As String = lstrValue1 & vbNullChar & lzValues2(lintIndex)
                    lzCountRow(lintIndex + 1) = If(lzTotals.ContainsKey(lstrCell), lzTotals(lstrCell), 0)
                Next
                rzCountTable.Rows.Add(lzCountRow)
                rzKeysTable.Rows.Add(lstrValue1, String.Join(",", lzKeys(lstrValue1)))
            Next
        End Sub

        Private Shared Function TextOf(ByVal rzValue As Object) As String
            If rzValue Is Nothing OrElse IsDBNull(rzValue) Then Return ""
            Return rzValue.ToString
        End Function

        ''' <summary>
        ''' A copy of rzSource named rstrTableName whose rows come in the order of rstrValuesInOrder in column rstrColumnName;
        ''' rows with other values follow in their old order. With rblnIncludeZeroRows a value without rows gets a row
        ''' with zeros (empty text in text columns).
        ''' </summary>
        Public Shared Function Copy_SortRowsSpecifiedOrder(ByVal rstrTableName As String, ByVal rzSource As DataTable, ByVal rstrValuesInOrder As String(),
                                                           ByVal rstrColumnName As String, ByVal rblnIncludeZeroRows As Boolean) As DataTable
            Dim lzResult As DataTable = rzSource.Clone
            lzResult.TableName = rstrTableName
            Dim lzRows As List(Of DataRow) = rzSource.Rows.Cast(Of DataRow).ToList
            For Each lstrValue As String In rstrValuesInOrder
                Dim lzMatches = lzRows.Where(Function(r) TextOf(r(rstrColumnName)) = lstrValue).ToList
                For Each lzRow As DataRow In lzMatches
                    lzResult.ImportRow(lzRow)
                    lzRows.Remove(lzRow)
                Next
                If lzMatches.Count = 0 AndAlso rblnIncludeZeroRows Then
                    Dim lzZero As DataRow = lzResult.NewRow
                    For Each lzColumn As DataColumn In lzResult.Columns
                        lzZero(lzColumn) = If(lzColumn.DataType Is GetType(String), CObj(""), Convert.ChangeType(0, lzColumn.DataType))
                    Next
                    lzZero(rstrColumnName) = lstrValue
                    lzResult.Rows.Add(lzZero)
                End If
            Next
            For Each lzRow As DataRow In lzRows
                lzResult.ImportRow(lzRow)
            Next
            Return lzResult
        End Function

        ''' <summary>
        ''' A sorted copy; rstrSort is a DataView sort expression ("[col] ASC , [col2] DESC").
        ''' </summary>
        Public Shared Function SortTable(ByVal rzTable As DataTable, ByVal rstrSort As String) As DataTable
            Dim lzView As New DataView(rzTable)
            lzView.Sort = rstrSort
            Return lzView.ToTable
        End Function

    End Class

    Public Class AssemblyInformationExtract

        ''' <summary>
        ''' One line per loaded assembly: name, version and location.
        ''' </summary>
        Public Shared Function AssemblyInfo() As String
            Dim lzText As New StringBuilder
            For Each lzAssembly In AppDomain.CurrentDomain.GetAssemblies.OrderBy(Function(a) a.FullName)
                Dim lzName = lzAssembly.GetName
                Dim lstrLocation As String = ""
                Try
                    lstrLocation = lzAssembly.Location
                Catch ex As Exception
                End Try
                lzText.AppendLine($"{lzName.Name} {lzName.Version} {lstrLocation}")
            Next
            Return lzText.ToString
        End Function

    End Class

    Public Class FileOperations

        ''' <summary>
        ''' The name with every character that Windows or Linux forbids in a file name replaced by rstrReplaceChar;
        ''' with rblnPreserveSlashAsSubDirIndicator "\" and "/" stay (as folder separators).
        ''' </summary>
        Public Shared Function RemoveIllegalFileNameChars(ByVal rstrFileName As String, ByVal rstrReplaceChar As String, ByVal rblnPreserveSlashAsSubDirIndicator As Boolean) As String
            Dim lzResult As New StringBuilder
            For Each lchChar As Char In If(rstrFileName, "")
                Dim lblnSlash As Boolean = (lchChar = "\"c OrElse lchChar = "/"c)
                If (lblnSlash AndAlso rblnPreserveSlashAsSubDirIndicator) OrElse Not (lblnSlash OrElse "<>:""|?*".Contains(lchChar) OrElse Char.IsControl(lchChar)) Then
                    lzResult.Append(lchChar)
                Else
                    lzResult.Append(rstrReplaceChar)
                End If
            Next
            Return lzResult.ToString
        End Function

    End Class

End Namespace
