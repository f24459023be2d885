Imports System.Globalization

''' <summary>
''' A file on the user's computer that a file picker or paste box holds: its name, size, last
''' change (UTC) and, once uploading was asked for, the name it gets on the server. A value sent
''' to the browser as {name, serverName, size, lastModified}.
''' </summary>
Public Class WebFileInfo : Implements IClientValue

    Private ReadOnly mName As String
    Private ReadOnly mServerName As String
    Private ReadOnly mSize As Long
    Private ReadOnly mLastModified As Date

    ''' <summary>
    ''' Describes a client file; rLastModified is UTC.
    ''' </summary>
    Friend Sub New(rName As String, rServerName As String, rSize As Long, rLastModified As Date)
        mName = rName
        mServerName = rServerName
        mSize = rSize
        mLastModified = rLastModified
    End Sub

    ''' <summary>
    ''' The file's name on the client (no folder).
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' Size in bytes.
    ''' </summary>
    Public ReadOnly Property Size As Long
        Get
            Return mSize
        End Get
    End Property

    ''' <summary>
    ''' Name of the file in the server's file store ("" before an upload).
    ''' </summary>
    Public ReadOnly Property ServerName As String
        Get
            Return mServerName
        End Get
    End Property

    ''' <summary>
    ''' Last change of the client file, UTC.
    ''' </summary>
    Public ReadOnly Property LastModified As Date
        Get
            Return mLastModified
        End Get
    End Property

    ''' <summary>
    ''' The file described by the browser's decoded JSON {name, serverName, size, lastModified};
    ''' lastModified is milliseconds since 1970-01-01 UTC (File.lastModified) or an ISO 8601
    ''' text. Missing values give "", 0 and 1970-01-01.
    ''' </summary>
    Friend Shared Function FromClient(rDecoded As Object) As WebFileInfo
        Dim lValues As Dictionary(Of String, Object) = If(TryCast(rDecoded, Dictionary(Of String, Object)), New Dictionary(Of String, Object))
        Dim lValue As Object = Nothing
        Dim strName As String = If(lValues.TryGetValue("name", lValue) AndAlso lValue IsNot Nothing, lValue.ToString, "")
        Dim strServerName As String = If(lValues.TryGetValue("serverName", lValue) AndAlso lValue IsNot Nothing, lValue.ToString, "")
        Dim lngSize As Long = 0
        If lValues.TryGetValue("size", lValue) AndAlso TypeOf lValue Is Double Then lngSize = CLng(lValue)
        Dim dtModified As Date = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        If lValues.TryGetValue("lastModified", lValue) Then
            If TypeOf lValue Is Double Then
                dtModified = dtModified.AddMilliseconds(CDbl(lValue))
            ElseIf TypeOf lValue Is String Then
                Dim dtoValue As DateTimeOffset
                If DateTimeOffset.TryParse(CStr(lValue), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, dtoValue) Then dtModified = dtoValue.UtcDateTime
            End If
        End If
        Return New WebFileInfo(strName, strServerName, lngSize, dtModified)
    End Function

    ''' <summary>
    ''' {name, serverName, size, lastModified (ISO 8601 UTC)}.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return New Dictionary(Of String, Object) From {
            {"name", mName}, {"serverName", mServerName}, {"size", mSize}, {"lastModified", mLastModified}}
    End Function

End Class
