' Part of the stand-in for the Weltavel servers and their client library: the reporting database server, a plain
' TDS listener that System.Data.SqlClient connects to and that runs each SQL batch on the reporting database
' (ReportingDatabase.vb, SQLite).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' Speaks just enough TDS 7.4 for SqlClient (Mono's corefx managed SNI): PRELOGIN is answered with encryption not
    ''' supported, LOGIN7 (any user) with LOGINACK, ENVCHANGE and DONE, an SQL batch with COLMETADATA, ROW and DONE
    ''' tokens per result set (nvarchar(max), bigint, float, datetime) or with an ERROR token, an attention with DONE.
    ''' One per process, started by Session.Connect on the reporting server's host and port.
    ''' </summary>
    Friend Class ReportingServer

        Private Const PACKET_SIZE As Integer = 4096
        Private Const DATABASE_NAME As String = "WeltavelReporting"

        ' Packet types.
        Private Const PKT_SQLBATCH As Byte = &H1
        Private Const PKT_REPLY As Byte = &H4
        Private Const PKT_ATTENTION As Byte = &H6
        Private Const PKT_LOGIN7 As Byte = &H10
        Private Const PKT_PRELOGIN As Byte = &H12

        ' Tokens and data types.
        Private Const TOK_COLMETADATA As Byte = &H81
        Private Const TOK_ERROR As Byte = &HAA
        Private Const TOK_LOGINACK As Byte = &HAD
        Private Const TOK_ROW As Byte = &HD1
        Private Const TOK_ENVCHANGE As Byte = &HE3
        Private Const TOK_DONE As Byte = &HFD
        Private Const TYP_INTN As Byte = &H26
        Private Const TYP_FLTN As Byte = &H6D
        Private Const TYP_DATETIMN As Byte = &H6F
        Private Const TYP_NVARCHAR As Byte = &HE7
        Private Const DONE_MORE As Short = &H1
        Private Const DONE_ERROR As Short = &H2
        Private Const DONE_COUNT As Short = &H10
        Private Const DONE_ATTN As Short = &H20

        ''' <summary>Latin1_General_CI_AS (LCID 1033, case-insensitive, accent-sensitive), for nvarchar columns.</summary>
        Private Shared ReadOnly COLLATION As Byte() = {&H9, &H4, &HD0, &H0, &H0}

        Private Shared mzCurrent As ReportingServer
        Private Shared ReadOnly mzStartLock As New Object

        Private ReadOnly mzListener As TcpListener
        Private ReadOnly mzDatabase As ReportingDatabase
        Private ReadOnly mstrHost As String
        Private ReadOnly mintPort As Integer

        ''' <summary>
        ''' The running server of the process, Nothing when none runs.
        ''' </summary>
        Friend Shared ReadOnly Property Current As ReportingServer
            Get
                Return mzCurrent
            End Get
        End Property

        ''' <summary>
        ''' Starts the server on the first call with a host and a port (later calls return it); Nothing when no reporting
        ''' server is configured or the port cannot be opened (the message goes to the console).
        ''' </summary>
        Friend Shared Function Start(ByVal rstrHost As String, ByVal rintPort As Integer, ByVal rzStore As Store) As ReportingServer
            SyncLock mzStartLock
                If mzCurrent IsNot Nothing Then Return mzCurrent
                If String.IsNullOrWhiteSpace(rstrHost) OrElse rintPort <= 0 Then Return Nothing
                Try
                    mzCurrent = New ReportingServer(rstrHost, rintPort, rzStore)
                Catch ex As Exception
                    Console.WriteLine($"Reporting server {rstrHost}:{rintPort} not started: {ex.Message}")
                End Try
                Return mzCurrent
            End SyncLock
        End Function

        Private Sub New(ByVal rstrHost As String, ByVal rintPort As Integer, ByVal rzStore As Store)
            mstrHost = rstrHost
            mintPort = rintPort
            Dim lzAddresses As IPAddress() = Dns.GetHostAddresses(rstrHost)
            Dim lzAddress As IPAddress = If(lzAddresses.FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork), lzAddresses.First)
            mzListener = New TcpListener(lzAddress, rintPort)
            mzListener.Start()
            mzDatabase = New ReportingDatabase(rzStore)
            Dim lzThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "Reporting server"}
            lzThread.Start()
        End Sub

        ''' <summary>
        ''' The SqlClient connection string of the reporting database.
        ''' </summary>
        Friend ReadOnly Property ConnectionString As String
            Get
                Return $"Data Source=tcp:{mstrHost},{mintPort};Initial Catalog={DATABASE_NAME};User ID=weltavel;Password=weltavel;Encrypt=false"
            End Get
        End Property

        Private Sub AcceptLoop()
            Do
                Dim lzClient As TcpClient
                Try
                    lzClient = mzListener.AcceptTcpClient()
                Catch ex As Exception
                    Exit Sub
                End Try
                Dim lzThread As New Thread(Sub() Serve(lzClient)) With {.IsBackground = True, .Name = "Reporting connection"}
                lzThread.Start()
            Loop
        End Sub

        ''' <summary>
        ''' Answers one client's messages until it closes the connection.
        ''' </summary>
        Private Sub Serve(ByVal rzClient As TcpClient)
            Try
                Using rzClient
                    Dim lzStream As NetworkStream = rzClient.GetStream
                    Do
                        Dim lbytType As Byte
                        Dim lzMessage As Byte() = ReadMessage(lzStream, lbytType)
                        If lzMessage Is Nothing Then Exit Do
                        Select Case lbytType
                            Case PKT_PRELOGIN
                                WriteMessage(lzStream, PreLoginReply)
                            Case PKT_LOGIN7
                                WriteMessage(lzStream, LoginReply)
                            Case PKT_SQLBATCH
                                WriteMessage(lzStream, BatchReply(lzMessage))
                            Case PKT_ATTENTION
                                WriteMessage(lzStream, Done(DONE_ATTN, 0))
                            Case Else
                                Exit Do
                        End Select
                    Loop
                End Using
            Catch ex As IOException
                ' The client went away.
            Catch ex As SocketException
            Catch ex As Exception
                ' Anything else ends this connection only (the client sees it broken).
                Console.WriteLine("Reporting server: " & ex.ToString)
            End Try
        End Sub

#Region " Packets "

        ''' <summary>
        ''' The payload of the next message (its packets joined up to the one marked end-of-message), Nothing at the end
        ''' of the stream.
        ''' </summary>
        Private Shared Function ReadMessage(ByVal rzStream As Stream, ByRef rbytType As Byte) As Byte()
            Dim lzPayload As New MemoryStream
            Dim lzHeader(7) As Byte
            Do
                If Not ReadExactly(rzStream, lzHeader, 8) Then Return Nothing
                rbytType = lzHeader(0)
                Dim lintLength As Integer = (CInt(lzHeader(2)) << 8) Or lzHeader(3)
                Dim lzBody(Math.Max(lintLength - 8, 0) - 1) As Byte
                If Not ReadExactly(rzStream, lzBody, lzBody.Length) Then Return Nothing
                lzPayload.Write(lzBody, 0, lzBody.Length)
                If (lzHeader(1) And 1) = 1 Then Return lzPayload.ToArray
            Loop
        End Function

        Private Shared Function ReadExactly(ByVal rzStream As Stream, ByVal rzBuffer As Byte(), ByVal rintCount As Integer) As Boolean
            Dim lintRead As Integer = 0
            While lintRead < rintCount
                Dim lintGot As Integer = rzStream.Read(rzBuffer, lintRead, rintCount - lintRead)
                If lintGot = 0 Then Return False
                lintRead += lintGot
            End While
            Return True
        End Function

        ''' <summary>
        ''' Sends a reply message in packets of at most PACKET_SIZE bytes, the last marked end-of-message.
        ''' </summary>
        Private Shared Sub WriteMessage(ByVal rzStream As Stream, ByVal rzPayload As Byte())
            Dim lintOffset As Integer = 0
            Dim lbytPacketID As Byte = 1
            Do
                Dim lintChunk As Integer = Math.Min(PACKET_SIZE - 8, rzPayload.Length - lintOffset)
                Dim lblnLast As Boolean = (lintOffset + lintChunk = rzPayload.Length)
                Dim lintLength As Integer = lintChunk + 8
                Dim lzHeader As Byte() = New Byte() {PKT_REPLY, CByte(If(lblnLast, 1, 0)), CByte(lintLength >> 8), CByte(lintLength And &HFF), 0, 0, lbytPacketID, 0}
                rzStream.Write(lzHeader, 0, 8)
                rzStream.Write(rzPayload, lintOffset, lintChunk)
                lintOffset += lintChunk
                lbytPacketID = CByte((lbytPacketID + 1) And &HFF)
                If lblnLast Then Exit Do
            Loop
            rzStream.Flush()
        End Sub

#End Region

#Region " Replies "

        ''' <summary>
        ''' PRELOGIN options VERSION (14.0), ENCRYPTION (not supported), INSTOPT (ok), THREADID (none), MARS (off).
        ''' </summary>
        Private Shared Function PreLoginReply() As Byte()
            Dim lzOptions As Byte()() = {New Byte() {0, 14, 0, 3, &HE8, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3}, New Byte() {4, 0}}
            Dim lzResult As New MemoryStream
            Dim lintDataOffset As Integer = lzOptions.Length * 5 + 1
            For Each lzOption As Byte() In lzOptions
                Dim lintLength As Integer = lzOption.Length - 1
                lzResult.Write(New Byte() {lzOption(0), CByte(lintDataOffset >> 8), CByte(lintDataOffset And &HFF), CByte(lintLength >> 8), CByte(lintLength And &HFF)}, 0, 5)
                lintDataOffset += lintLength
            Next
            lzResult.WriteByte(&HFF)
            For Each lzOption As Byte() In lzOptions
                lzResult.Write(lzOption, 1, lzOption.Length - 1)
            Next
            Return lzResult.ToArray
        End Function

        ''' <summary>
        ''' ENVCHANGE database and packet size, LOGINACK (TDS 7.4), DONE.
        ''' </summary>
        Private Shared Function LoginReply() As Byte()
            Dim lzReply As New TokenWriter
            lzReply.EnvChange(1, DATABASE_NAME, "master")
            lzReply.EnvChange(4, PACKET_SIZE.ToString, PACKET_SIZE.ToString)
            Dim lzAck As New TokenWriter
            lzAck.Byte(1)
            lzAck.Bytes(New Byte() {&H74, 0, 0, &H4})
            lzAck.BVarChar("Weltavel reporting stand-in")
            lzAck.Bytes(New Byte() {14, 0, 3, &HE8})
            lzReply.Byte(TOK_LOGINACK)
            lzReply.Word(lzAck.Length)
            lzReply.Bytes(lzAck.ToArray)
            lzReply.Bytes(Done(0, 0))
            Return lzReply.ToArray
        End Function

        ''' <summary>
        ''' Runs the batch's SQL (after its ALL_HEADERS) and returns its result sets, or an ERROR token (class 16) for
        ''' SQL the database rejects.
        ''' </summary>
        Private Function BatchReply(ByVal rzMessage As Byte()) As Byte()
            Dim lintHeaders As Integer = BitConverter.ToInt32(rzMessage, 0)
            Dim lstrSql As String = Encoding.Unicode.GetString(rzMessage, lintHeaders, rzMessage.Length - lintHeaders)
            Dim lzReply As New TokenWriter
            Dim lzResults As List(Of ReportingDatabase.ResultSet)
            Try
                lzResults = mzDatabase.Run(lstrSql)
            Catch ex As Exception
                ' Mono's SQLite message is "SQLite error" and then SQLite's own text on the next line.
                Dim lstrMessage As String = If(TypeOf ex Is Mono.Data.Sqlite.SqliteException, ex.Message.Split({vbLf}, 2, StringSplitOptions.None).Last.Trim, ex.Message)
                lzReply.ErrorToken(50000, 16, lstrMessage, DATABASE_NAME)
                lzReply.Bytes(Done(DONE_ERROR, 0))
                Return lzReply.ToArray
            End Try
            For lintSet As Integer = 0 To lzResults.Count - 1
                lzReply.ResultSet(lzResults(lintSet))
                lzReply.Bytes(Done(DONE_COUNT Or If(lintSet < lzResults.Count - 1, DONE_MORE, 0S), lzResults(lintSet).Rows.Count))
            Next
            If lzResults.Count = 0 Then lzReply.Bytes(Done(0, 0))
            Return lzReply.ToArray
        End Function

        Private Shared Function Done(ByVal rintStatus As Short, ByVal rlngRows As Long) As Byte()
            Dim lzDone As New TokenWriter
            lzDone.Byte(TOK_DONE)
            lzDone.Word(rintStatus)
            lzDone.Word(&HC1)
            lzDone.Bytes(BitConverter.GetBytes(rlngRows))
            Return lzDone.ToArray
        End Function

#End Region

        ''' <summary>
        ''' Writes TDS tokens (little-endian numbers, UTF-16 text).
        ''' </summary>
        Private Class TokenWriter

            Private ReadOnly mzStream As New MemoryStream

            Friend ReadOnly Property Length As Integer
                Get
                    Return CInt(mzStream.Length)
                End Get
            End Property

            Friend Function ToArray() As Byte()
                Return mzStream.ToArray
            End Function

            Friend Sub [Byte](ByVal rbytValue As Byte)
                mzStream.WriteByte(rbytValue)
            End Sub

            Friend Sub Bytes(ByVal rzValue As Byte())
                mzStream.Write(rzValue, 0, rzValue.Length)
            End Sub

            ''' <summary>Two bytes, little-endian.</summary>
            Friend Sub Word(ByVal rintValue As Integer)
                Bytes(BitConverter.GetBytes(CUShort(rintValue And &HFFFF)))
            End Sub

            ''' <summary>Text with a one-byte length in characters.</summary>
            Friend Sub BVarChar(ByVal rstrText As String)
                [Byte](CByte(rstrText.Length))
                Bytes(Encoding.Unicode.GetBytes(rstrText))
            End Sub

            ''' <summary>Text with a two-byte length in characters.</summary>
            Friend Sub USVarChar(ByVal rstrText As String)
                Word(rstrText.Length)
                Bytes(Encoding.Unicode.GetBytes(rstrText))
            End Sub

            Friend Sub EnvChange(ByVal rbytType As Byte, ByVal rstrNew As String, ByVal rstrOld As String)
                Dim lzBody As New TokenWriter
                lzBody.Byte(rbytType)
                lzBody.BVarChar(rstrNew)
                lzBody.BVarChar(rstrOld)
                [Byte](TOK_ENVCHANGE)
                Word(lzBody.Length)
                Bytes(lzBody.ToArray)
            End Sub

            Friend Sub ErrorToken(ByVal rintNumber As Integer, ByVal rbytClass As Byte, ByVal rstrMessage As String, ByVal rstrServer As String)
                If rstrMessage.Length > 4000 Then rstrMessage = rstrMessage.Substring(0, 4000)
                Dim lzBody As New TokenWriter
                lzBody.Bytes(BitConverter.GetBytes(rintNumber))
                lzBody.Byte(1)
                lzBody.Byte(rbytClass)
                lzBody.USVarChar(rstrMessage)
                lzBody.BVarChar(rstrServer)
                lzBody.BVarChar("")
                lzBody.Bytes(BitConverter.GetBytes(1))
                [Byte](TOK_ERROR)
                Word(lzBody.Length)
                Bytes(lzBody.ToArray)
            End Sub

            ''' <summary>
            ''' COLMETADATA and one ROW token per row. Integers go as bigint, other numbers as float, dates as datetime,
            ''' everything else as nvarchar(max) text.
            ''' </summary>
            Friend Sub ResultSet(ByVal rzSet As ReportingDatabase.ResultSet)
                [Byte](TOK_COLMETADATA)
                Word(rzSet.Names.Count)
                For lintCol As Integer = 0 To rzSet.Names.Count - 1
                    Bytes(BitConverter.GetBytes(0))
                    Word(&H1)
                    Select Case rzSet.Types(lintCol)
                        Case GetType(Long)
                            Bytes(New Byte() {TYP_INTN, 8})
                        Case GetType(Double)
                            Bytes(New Byte() {TYP_FLTN, 8})
                        Case GetType(Date)
                            Bytes(New Byte() {TYP_DATETIMN, 8})
                        Case Else
                            [Byte](TYP_NVARCHAR)
                            Word(&HFFFF)
                            Bytes(COLLATION)
                    End Select
                    BVarChar(rzSet.Names(lintCol))
                Next
                For Each lzRow As Object() In rzSet.Rows
                    [Byte](TOK_ROW)
                    For lintCol As Integer = 0 To lzRow.Length - 1
                        Value(rzSet.Types(lintCol), lzRow(lintCol))
                    Next
                Next
            End Sub

            Private Sub Value(ByVal rzType As Type, ByVal rValue As Object)
                Dim lblnNull As Boolean = rValue Is Nothing OrElse TypeOf rValue Is DBNull
                Select Case rzType
                    Case GetType(Long), GetType(Double)
                        If lblnNull Then [Byte](0) : Exit Sub
                        [Byte](8)
                        Bytes(If(rzType Is GetType(Long), BitConverter.GetBytes(CLng(rValue)), BitConverter.GetBytes(CDbl(rValue))))
                    Case GetType(Date)
                        If lblnNull Then [Byte](0) : Exit Sub
                        ' Days since 1900-01-01 and the time of day in 1/300 seconds.
                        Dim ldtValue As Date = CDate(rValue)
                        [Byte](8)
                        Bytes(BitConverter.GetBytes(CInt((ldtValue.Date - New Date(1900, 1, 1)).TotalDays)))
                        Bytes(BitConverter.GetBytes(CUInt(Math.Round(ldtValue.TimeOfDay.TotalMilliseconds * 0.3))))
                    Case Else
                        ' nvarchar(max) goes as partially length-prefixed bytes: the total length, one chunk, a zero chunk.
                        If lblnNull Then Bytes(BitConverter.GetBytes(ULong.MaxValue)) : Exit Sub
                        Dim lzText As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(rValue, Globalization.CultureInfo.InvariantCulture))
                        Bytes(BitConverter.GetBytes(CULng(lzText.Length)))
                        If lzText.Length > 0 Then
                            Bytes(BitConverter.GetBytes(lzText.Length))
                            Bytes(lzText)
                        End If
                        Bytes(BitConverter.GetBytes(0))
                End Select
            End Sub

        End Class

    End Class

End Namespace
