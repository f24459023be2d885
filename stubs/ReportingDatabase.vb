' Part of the stand-in for the Weltavel servers and their client library: the reporting database, a SQLite copy of the
' store that ReportingServer.vb runs SQL batches on.
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' The store as reporting tables, rebuilt in an in-memory SQLite database whenever the store has changed since the
    ''' last build: one table per item type (ReportingDbViewName: the items of the type and its descendants) and per
    ''' versionable type (ReportingDbViewNameVersionable: the versions, with the stem's fields the version form lacks),
    ''' one per valid link (ReportingDbViewName: ParentId/ChildId = source/target, also as SourceId/TargetId), and SYS
    ''' (SYSLastUpdated, UTC). Columns are named as the Reporting DB Assistant names them (field name made SQL-safe,
    ''' user fields split into _Userid and _UserName, group-and-user fields also _Group). The tables live in an
    ''' attached database named dbo, so SQL may name them plainly or as dbo.[name].
    ''' </summary>
    Friend Class ReportingDatabase

        ''' <summary>
        ''' One result set of a batch: column names, column types (Long, Double, Date or String) and the rows.
        ''' </summary>
        Friend Class ResultSet
            Friend ReadOnly Names As New List(Of String)
            Friend ReadOnly Types As New List(Of Type)
            Friend ReadOnly Rows As New List(Of Object())
        End Class

        ''' <summary>
        ''' A reporting column: the field it comes from, the part of a user or group-and-user value, whether a version
        ''' table takes it from the stem.
        ''' </summary>
        Private Class Column
            Friend Name As String
            Friend SqlType As String
            Friend FieldID As String
            Friend FieldType As FieldDef.FieldType
            Friend Part As String = ""
            Friend FromStem As Boolean
        End Class

        Private Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

        Private ReadOnly mzStore As Store
        Private ReadOnly mzLock As New Object
        Private mzConnection As SqliteConnection
        Private mstrStamp As String = ""

        Friend Sub New(ByVal rzStore As Store)
            mzStore = rzStore
        End Sub

        ''' <summary>
        ''' Runs SQL (one or more statements) on the up-to-date tables and returns the result sets of the statements
        ''' that return rows. SQL the database rejects throws SqliteException.
        ''' </summary>
        Friend Function Run(ByVal rstrSql As String) As List(Of ResultSet)
            SyncLock mzLock
                Refresh()
                Dim lzResults As New List(Of ResultSet)
                Using lzCommand As SqliteCommand = mzConnection.CreateCommand
                    lzCommand.CommandText = rstrSql
                    Using lzReader As SqliteDataReader = lzCommand.ExecuteReader
                        Do
                            If lzReader.FieldCount > 0 Then lzResults.Add(ReadSet(lzReader))
                        Loop While lzReader.NextResult
                    End Using
                End Using
                Return lzResults
            End SyncLock
        End Function

        ''' <summary>
        ''' Reads every row; a column whose values are all integers is Long, all numbers Double, all dates Date,
        ''' anything else String (a column without values takes the reader's type).
        ''' </summary>
        Private Shared Function ReadSet(ByVal rzReader As SqliteDataReader) As ResultSet
            Dim lzSet As New ResultSet
            For lintCol As Integer = 0 To rzReader.FieldCount - 1
                lzSet.Names.Add(rzReader.GetName(lintCol))
            Next
            While rzReader.Read
                Dim lzRow(rzReader.FieldCount - 1) As Object
                rzReader.GetValues(lzRow)
                lzSet.Rows.Add(lzRow)
            End While
            For lintCol As Integer = 0 To rzReader.FieldCount - 1
                Dim lzValueTypes As List(Of Type) = lzSet.Rows.Select(Function(r) r(lintCol)).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).Select(Function(v) KindOf(v.GetType)).Distinct.ToList
                Dim lzType As Type = If(lzValueTypes.Count = 0, KindOf(rzReader.GetFieldType(lintCol)), If(lzValueTypes.Count = 1, lzValueTypes(0), Nothing))
                If lzType Is Nothing Then lzType = If(lzValueTypes.All(Function(t) t Is GetType(Long) OrElse t Is GetType(Double)), GetType(Double), GetType(String))
                lzSet.Types.Add(lzType)
                For Each lzRow As Object() In lzSet.Rows
                    Dim lValue As Object = lzRow(lintCol)
                    If lValue Is Nothing OrElse TypeOf lValue Is DBNull Then Continue For
                    If lzType Is GetType(String) Then
                        lzRow(lintCol) = If(TypeOf lValue Is Date, CDate(lValue).ToString(DATE_FORMAT, CultureInfo.InvariantCulture), Convert.ToString(lValue, CultureInfo.InvariantCulture))
                    Else
                        lzRow(lintCol) = Convert.ChangeType(lValue, lzType, CultureInfo.InvariantCulture)
                    End If
                Next
            Next
            Return lzSet
        End Function

        Private Shared Function KindOf(ByVal rzType As Type) As Type
            If rzType Is Nothing Then Return GetType(String)
            If {GetType(Long), GetType(Integer), GetType(Short), GetType(Byte), GetType(Boolean)}.Contains(rzType) Then Return GetType(Long)
            If {GetType(Double), GetType(Single), GetType(Decimal)}.Contains(rzType) Then Return GetType(Double)
            If rzType Is GetType(Date) Then Return GetType(Date)
            Return GetType(String)
        End Function

#Region " Building the tables "

        ''' <summary>
        ''' Rebuilds the tables when the store's items, links or transaction log have changed since the last build.
        ''' </summary>
        Private Sub Refresh()
            Dim lzConnection As SqliteConnection
            SyncLock mzStore.SyncRoot
                Dim lstrStamp As String = $"{mzStore.Objects.Count}/{mzStore.TransactionLog.Count}"
                If mzConnection IsNot Nothing AndAlso lstrStamp = mstrStamp Then Exit Sub
                lzConnection = New SqliteConnection("Data Source=:memory:")
                lzConnection.Open()
                Execute(lzConnection, "ATTACH DATABASE ':memory:' AS dbo", Nothing)
                Using lzTransaction As SqliteTransaction = lzConnection.BeginTransaction
                    Dim lzCache As SessionCache = mzStore.Cache
                    Dim lzItems As List(Of CIObject) = mzStore.Objects.Values.OfType(Of CIObject).ToList
                    For Each lzType As ItemType In lzCache.CITypes
                        If lzType.Category = ItemType.CategoryType.Link Then Continue For
                        Dim lzTypeIDs As KeyList = lzCache.CITypes.GetDescendents(lzType.ObjectID)
                        Dim lzColumns As List(Of Column) = lzType.CIFields.SelectMany(Function(f) ColumnsOf(f, False)).ToList
                        CreateTable(lzConnection, lzType.ReportingDbViewName, lzColumns,
                                    lzItems.Where(Function(i) Not TypeOf i Is CIVersion AndAlso lzTypeIDs.Contains(i.CIType)), lzCache)
                        If Not lzType.IsVersionable Then Continue For
                        lzColumns = lzType.CIVFields.SelectMany(Function(f) ColumnsOf(f, False)).ToList
                        For Each lzField As FieldDef In lzType.CIFields
                            If lzType.CIVFields.Exists(lzField.ID) OrElse {CIObject.FLD_OBJID, CIObject.FLD_CREATED, CIObject.FLD_UPDATED}.Contains(lzField.ID) Then Continue For
                            lzColumns.AddRange(ColumnsOf(lzField, True))
                        Next
                        CreateTable(lzConnection, lzType.ReportingDbViewNameVersionable, lzColumns,
                                    lzItems.OfType(Of CIVersion).Where(Function(v) lzTypeIDs.Contains(v.CIType)), lzCache)
                    Next
                    For Each lzValidLink As ValidLink In lzCache.ValidLinks
                        CreateLinkTable(lzConnection, lzValidLink, lzCache)
                    Next
                    Execute(lzConnection, "CREATE TABLE dbo.[SYS] ([SYSLastUpdated] DATETIME)", Nothing)
                    Execute(lzConnection, "INSERT INTO dbo.[SYS] VALUES (@p0)", {Date.UtcNow.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)})
                    lzTransaction.Commit()
                End Using
                mstrStamp = lstrStamp
            End SyncLock
            If mzConnection IsNot Nothing Then mzConnection.Dispose()
            mzConnection = lzConnection
        End Sub

        ''' <summary>
        ''' The columns of a field as FieldCheckBoxSet names them.
        ''' </summary>
        Private Shared Function ColumnsOf(ByVal rzField As FieldDef, ByVal rblnFromStem As Boolean) As List(Of Column)
            Dim lstrName As String = rzField.Name.ToValidSqlObjectName
            Dim lzParts As String() = {""}
            If rzField.Type = FieldDef.FieldType.User Then lzParts = {"_Userid", "_UserName"}
            If rzField.Type = FieldDef.FieldType.GroupUser Then lzParts = {"_Group", "_Userid", "_UserName"}
            Dim lstrSqlType As String = "TEXT"
            Select Case rzField.Type
                Case FieldDef.FieldType.Integer, FieldDef.FieldType.Boolean : lstrSqlType = "INTEGER"
                Case FieldDef.FieldType.Float : lstrSqlType = "FLOAT"
                Case FieldDef.FieldType.Date, FieldDef.FieldType.DateTime : lstrSqlType = "DATETIME"
            End Select
            Return lzParts.Select(Function(p) New Column With {.Name = lstrName & p, .SqlType = lstrSqlType, .FieldID = rzField.ID, .FieldType = rzField.Type, .Part = p, .FromStem = rblnFromStem}).ToList
        End Function

        Private Sub CreateLinkTable(ByVal rzConnection As SqliteConnection, ByVal rzValidLink As ValidLink, ByVal rzCache As SessionCache)
            Dim lzColumns As New List(Of Column)
            If rzCache.Links.Exists(rzValidLink.LinkObjectID) Then lzColumns.AddRange(rzCache.Links(rzValidLink.LinkObjectID).Fields.SelectMany(Function(f) ColumnsOf(f, False)))
            lzColumns.Add(New Column With {.Name = "Created", .SqlType = "DATETIME", .FieldID = CILink.FLD_CREATED, .FieldType = FieldDef.FieldType.DateTime})
            lzColumns.Add(New Column With {.Name = "Updated", .SqlType = "DATETIME", .FieldID = CILink.FLD_UPDATED, .FieldType = FieldDef.FieldType.DateTime})
            For Each lzEnd As String() In {({"LinkId", CILink.FLD_LINKID}), ({"ParentId", CILink.FLD_SOURCE}), ({"ChildId", CILink.FLD_TARGET}), ({"SourceId", CILink.FLD_SOURCE}), ({"TargetId", CILink.FLD_TARGET})}
                lzColumns.Add(New Column With {.Name = lzEnd(0), .SqlType = "TEXT", .FieldID = lzEnd(1), .FieldType = FieldDef.FieldType.Alphanum})
            Next
            Dim lzLinks = mzStore.Objects.Values.OfType(Of CILink).Where(Function(l) String.Equals(l.ValidLinkObjectID, rzValidLink.ObjectID, StringComparison.OrdinalIgnoreCase))
            CreateTable(rzConnection, rzValidLink.ReportingDbViewName, lzColumns, lzLinks, rzCache)
        End Sub

        ''' <summary>
        ''' Creates a table (a column name that comes twice is kept once) and inserts a row per object.
        ''' </summary>
        Private Sub CreateTable(ByVal rzConnection As SqliteConnection, ByVal rstrName As String, ByVal rzColumns As List(Of Column), ByVal rzObjects As IEnumerable(Of LiveObject), ByVal rzCache As SessionCache)
            Dim lzColumns As List(Of Column) = rzColumns.GroupBy(Function(c) c.Name, StringComparer.OrdinalIgnoreCase).Select(Function(g) g.First).ToList
            Execute(rzConnection, $"CREATE TABLE dbo.[{rstrName}] ({String.Join(", ", lzColumns.Select(Function(c) $"[{c.Name}] {c.SqlType}"))})", Nothing)
            Dim lstrInsert As String = $"INSERT INTO dbo.[{rstrName}] VALUES ({String.Join(", ", lzColumns.Select(Function(c, i) "@p" & i))})"
            For Each lzObject As LiveObject In rzObjects
                Execute(rzConnection, lstrInsert, lzColumns.Select(Function(c) ValueOf(lzObject, c, rzCache)).ToArray)
            Next
        End Sub

        ''' <summary>
        ''' The column's value for an item, version or link: numbers, 0/1 for yes/no, dates as UTC text, names for
        ''' statuses, types, buckets and groups, user IDs and names for users, the stored text otherwise.
        ''' </summary>
        Private Function ValueOf(ByVal rzObject As LiveObject, ByVal rzColumn As Column, ByVal rzCache As SessionCache) As Object
            If rzColumn.FieldID = CIObject.FLD_OBJID Then Return rzObject.ObjectID
            Dim lzSource As LiveObject = rzObject
            If rzColumn.FromStem Then mzStore.Objects.TryGetValue(DirectCast(rzObject, CIVersion).CIStem, lzSource)
            If lzSource Is Nothing Then Return DBNull.Value
            Dim lstrRaw As String = lzSource.Fields.GetValue(rzColumn.FieldID)
            If lstrRaw = "" Then Return DBNull.Value
            Select Case rzColumn.FieldType
                Case FieldDef.FieldType.Integer
                    Dim llngValue As Long
                    If Long.TryParse(lstrRaw, NumberStyles.Integer, CultureInfo.InvariantCulture, llngValue) Then Return llngValue
                Case FieldDef.FieldType.Float
                    Dim ldblValue As Double
                    If Double.TryParse(lstrRaw, NumberStyles.Float, CultureInfo.InvariantCulture, ldblValue) Then Return ldblValue
                Case FieldDef.FieldType.Boolean
                    Return If(lstrRaw = "1" OrElse lstrRaw.Equals("true", StringComparison.OrdinalIgnoreCase), 1L, 0L)
                Case FieldDef.FieldType.Date, FieldDef.FieldType.DateTime
                    Dim ldtValue As Date
                    If WeltavelDateTime.TryParseStored(lstrRaw, ldtValue) Then Return ldtValue.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
                Case FieldDef.FieldType.Status, FieldDef.FieldType.ItemType, FieldDef.FieldType.Bucket, FieldDef.FieldType.Group
                    Return rzCache.ToString(lstrRaw)
                Case FieldDef.FieldType.User, FieldDef.FieldType.GroupUser
                    Dim lstrPrefix As String = If(rzColumn.Part = "_Group", "GRP:", "USR:")
                    Dim lstrID As String = lstrRaw.Split("/"c).FirstOrDefault(Function(s) s.StartsWith(lstrPrefix, StringComparison.OrdinalIgnoreCase))
                    If lstrID Is Nothing Then Return DBNull.Value
                    Dim lzUser As User = TryCast(rzCache.GetWeltavelObject(lstrID), User)
                    If rzColumn.Part = "_Userid" AndAlso lzUser IsNot Nothing Then Return lzUser.Userid
                    Return rzCache.ToString(lstrID)
            End Select
            Return lstrRaw
        End Function

        Private Shared Sub Execute(ByVal rzConnection As SqliteConnection, ByVal rstrSql As String, ByVal rzValues As Object())
            Using lzCommand As SqliteCommand = rzConnection.CreateCommand
                lzCommand.CommandText = rstrSql
                If rzValues IsNot Nothing Then
                    For lintIndex As Integer = 0 To rzValues.Length - 1
                        lzCommand.Parameters.AddWithValue("@p" & lintIndex, rzValues(lintIndex))
                    Next
                End If
                lzCommand.ExecuteNonQuery()
            End Using
        End Sub

#End Region

    End Class

End Namespace
