Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp

''' <summary>
''' Test helper: talks to the running web application over HTTP as the browser script does (logon form,
''' NotifyEvent), and keeps what the server told the browser: each component's type, properties and children.
''' </summary>
Public Class WaspClient
    Private ReadOnly mCookies As New CookieContainer
    Private ReadOnly mJson As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public ReadOnly Property BaseUrl As String
    Public Property WindowId As String = ""
    ''' <summary>Component id -> properties as last set ("type" = client type, "children" = child ids).</summary>
    Public ReadOnly Property Components As New Dictionary(Of String, Dictionary(Of String, Object))
    ''' <summary>Window-level calls (msgBox, confirm, setUrl, download ...) as "name" + JSON args.</summary>
    Public ReadOnly Property WindowCalls As New List(Of KeyValuePair(Of String, String))
    ''' <summary>Component calls as "id", "name", JSON args.</summary>
    Public ReadOnly Property ComponentCalls As New List(Of String())

    Public Sub New(rBaseUrl As String)
        BaseUrl = rBaseUrl
    End Sub

    ''' <summary>GET a path; returns status and body, following no redirect.</summary>
    Public Function GetPage(rPath As String, ByRef rStatus As Integer) As String
        Return Request("GET", rPath, Nothing, Nothing, rStatus)
    End Function

    ''' <summary>POSTs a file's bytes to /upload?fileref= as the browser does after an "upload" call; returns the status.</summary>
    Public Function Upload(rServerName As String, rBytes As Byte()) As Integer
        Dim lStatus As Integer
        Request("POST", "/upload?fileref=" & Uri.EscapeDataString(rServerName), rBytes, "application/octet-stream", lStatus)
        Return lStatus
    End Function

    ''' <summary>Posts the logon form; returns the status (303 = logged on) and fills rBody.</summary>
    Public Function Logon(rUser As String, rPassword As String, ByRef rBody As String, Optional rNextUrl As String = "/") As Integer
        Dim lStatus As Integer
        Dim lForm As String = "user=" & Uri.EscapeDataString(rUser) & "&password=" & Uri.EscapeDataString(rPassword) & "&nexturl=" & Uri.EscapeDataString(rNextUrl)
        rBody = Request("POST", "/logon", Encoding.UTF8.GetBytes(lForm), "application/x-www-form-urlencoded", lStatus)
        Return lStatus
    End Function

    ''' <summary>Opens a new browser window on a URL path and applies the commands it gets back.</summary>
    Public Function OpenWindow(rPath As String) As List(Of Dictionary(Of String, Object))
        Components.Clear()
        WindowCalls.Clear()
        ComponentCalls.Clear()
        WindowId = ""
        Return Send("", EventType.Start, rPath)
    End Function

    ''' <summary>Posts one event to NotifyEvent and applies the reply.</summary>
    Public Function Send(rElementId As String, rEvent As EventType, rData As String) As List(Of Dictionary(Of String, Object))
        Dim lBody As New Dictionary(Of String, Object) From {
            {"winId", WindowId}, {"elmId", rElementId}, {"evtId", CInt(rEvent)},
            {"evtTimeStamp", "/Date(" & CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalMilliseconds) & ")/"},
            {"evtTimeZone", "Europe/London"}, {"evtData", rData}, {"masked", ""}}
        Dim lStatus As Integer
        Dim lText As String = Request("POST", "/NotifyEvent", Encoding.UTF8.GetBytes(mJson.Serialize(lBody)), "application/json", lStatus)
        If lStatus <> 200 Then Throw New InvalidOperationException("NotifyEvent " & lStatus & ": " & lText)
        Dim lReply = mJson.Deserialize(Of Dictionary(Of String, Object))(lText)
        Dim lCommands As New List(Of Dictionary(Of String, Object))
        For Each lItem As Object In CType(lReply("NotifyEventResult"), ArrayList)
            lCommands.Add(CType(lItem, Dictionary(Of String, Object)))
        Next
        For Each lCommand In lCommands
            Apply(CStr(lCommand("c")), CStr(lCommand("id")), CStr(lCommand("n")), CStr(lCommand("v")))
        Next
        Return lCommands
    End Function

    Private Sub Apply(rCmd As String, rId As String, rName As String, rValue As String)
        Dim lValue As Object
        Try
            lValue = If(rValue = "null", Nothing, mJson.DeserializeObject(rValue))
        Catch ex As ArgumentException
            Throw New ArgumentException(rCmd & " " & rId & " " & rName & ": " & rValue, ex)
        End Try
        Select Case rCmd
            Case "create"
                Components(rId) = New Dictionary(Of String, Object) From {{"type", rName}, {"children", New List(Of String)}}
            Case "set"
                If Components.ContainsKey(rId) Then Components(rId)(rName) = lValue
            Case "remove"
                Components.Remove(rId)
            Case "call"
                If rId = "" Then
                    If rName = "windowId" Then WindowId = CStr(CType(lValue, Object())(0))
                    WindowCalls.Add(New KeyValuePair(Of String, String)(rName, rValue))
                Else
                    ComponentCalls.Add({rId, rName, rValue})
                    If rName = "add" AndAlso Components.ContainsKey(rId) Then
                        CType(Components(rId)("children"), List(Of String)).Add(CStr(CType(lValue, Object())(0)))
                    ElseIf rName = "detach" AndAlso Components.ContainsKey(rId) Then
                        CType(Components(rId)("children"), List(Of String)).Remove(CStr(CType(lValue, Object())(0)))
                    End If
                End If
        End Select
    End Sub

    ''' <summary>Ids of live components of a client type whose property equals the value (case-insensitive).</summary>
    Public Function FindAll(rType As String, rProperty As String, rValue As String) As List(Of String)
        Return (From lPair In Components
                Where (rType Is Nothing OrElse CStr(lPair.Value("type")) = rType) AndAlso lPair.Value.ContainsKey(rProperty) AndAlso
                      String.Equals(Convert.ToString(lPair.Value(rProperty)), rValue, StringComparison.OrdinalIgnoreCase)
                Select lPair.Key).ToList
    End Function

    ''' <summary>The last created live component of a type whose property equals the value.</summary>
    Public Function Find(rType As String, rProperty As String, rValue As String) As String
        Dim lIds = FindAll(rType, rProperty, rValue)
        If lIds.Count = 0 Then Throw New KeyNotFoundException(rType & " with " & rProperty & "=" & rValue)
        Return lIds(lIds.Count - 1)
    End Function

    ''' <summary>Every text the browser was told to show, joined (titles, texts, HTML, grid rows, messages).</summary>
    Public Function AllText() As String
        Dim lText As New StringBuilder
        For Each lComponent In Components.Values
            For Each lPair In lComponent
                If lPair.Key <> "children" Then lText.AppendLine(mJson.Serialize(lPair.Value))
            Next
        Next
        For Each lCall In ComponentCalls
            lText.AppendLine(lCall(2))
        Next
        For Each lCall In WindowCalls
            lText.AppendLine(lCall.Value)
        Next
        Return lText.ToString
    End Function

    Private Function Request(rMethod As String, rPath As String, rBody As Byte(), rContentType As String, ByRef rStatus As Integer) As String
        Dim lRequest = CType(WebRequest.Create(BaseUrl & rPath), HttpWebRequest)
        lRequest.Method = rMethod
        lRequest.CookieContainer = mCookies
        lRequest.AllowAutoRedirect = False
        lRequest.Timeout = 120000
        If rBody IsNot Nothing Then
            lRequest.ContentType = rContentType
            Using lStream = lRequest.GetRequestStream
                lStream.Write(rBody, 0, rBody.Length)
            End Using
        End If
        Dim lResponse As HttpWebResponse
        Try
            lResponse = CType(lRequest.GetResponse, HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            lResponse = CType(ex.Response, HttpWebResponse)
        End Try
        Using lResponse
            rStatus = CInt(lResponse.StatusCode)
            Using lReader As New StreamReader(lResponse.GetResponseStream)
                Return lReader.ReadToEnd
            End Using
        End Using
    End Function
End Class
