Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports ZalvaRen.Wasp

''' <summary>
''' Test helper: talks to the running web application over HTTP as the browser script does (logon form,
''' NotifyEvent), and keeps what the server told the browser: each component's type, properties and children;
''' finds components and drives them as a user does (buttons, menus, grid rows, form fields, tree nodes).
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

    ''' <summary>A property the browser was given for a component, as text ("" when never set or the component is gone).</summary>
    Public Function Prop(rId As String, rName As String) As String
        Dim lProperties As Dictionary(Of String, Object) = Nothing
        Dim lValue As Object = Nothing
        If Components.TryGetValue(rId, lProperties) Then lProperties.TryGetValue(rName, lValue)
        Return Convert.ToString(lValue)
    End Function

    ''' <summary>The live children of a component (none when it is gone).</summary>
    Public Function Children(rId As String) As List(Of String)
        If Not Components.ContainsKey(rId) Then Return New List(Of String)
        Return CType(Components(rId)("children"), List(Of String)).Where(Function(id) Components.ContainsKey(id)).ToList
    End Function

    ''' <summary>The component holding this one.</summary>
    Public Function Parent(rId As String) As String
        Return Components.Last(Function(p) CType(p.Value("children"), List(Of String)).Contains(rId)).Key
    End Function

    ''' <summary>True when rId is rRoot or lies below it.</summary>
    Public Function Under(rId As String, rRoot As String) As Boolean
        Return rId = rRoot OrElse Children(rRoot).Any(Function(strChild) Under(rId, strChild))
    End Function

    ''' <summary>The arguments of the last window call of that name (msgBox, confirm, setUrl, download ...), Nothing when none.</summary>
    Public Function LastCall(rName As String) As Object()
        Dim lCalls = WindowCalls.Where(Function(c) c.Key = rName).ToList
        If lCalls.Count = 0 Then Return Nothing
        Return CType(mJson.DeserializeObject(lCalls.Last.Value), Object())
    End Function

    ''' <summary>The URL the browser was last told to show.</summary>
    Public Function LastUrl() As String
        Return CStr(LastCall("setUrl")(0))
    End Function

    ''' <summary>Answers the last confirm box (Yes_Pressed, No_Pressed ...).</summary>
    Public Sub Answer(rEvent As EventType)
        Send("", rEvent, CStr(LastCall("confirm")(3)))
    End Sub

    ''' <summary>Fetches the file the browser was last told to download.</summary>
    Public Function Download() As String
        Dim intStatus As Integer
        Dim strUrl As String = CStr(LastCall("download")(0))
        Dim strBody As String = GetPage(strUrl, intStatus)
        If intStatus <> 200 Then Throw New InvalidOperationException(strUrl & " " & intStatus & ": " & strBody)
        Return strBody
    End Function

    ''' <summary>
    ''' The details (tags removed) of the error boxes the window shows, warnings and information too unless rWarnings is
    ''' False, and its "Error" messages, one a line; "" when none.
    ''' </summary>
    Public Function Errors(Optional rWarnings As Boolean = True) As String
        Dim lText As New StringBuilder
        Dim lErrorBoxes As List(Of String) = FindAll("Form", "titleHtml", "Error")
        For Each strId As String In Components.Keys
            Dim strHtml As String = Prop(strId, "html")
            If strHtml.Contains("Message ID") AndAlso (rWarnings OrElse lErrorBoxes.Any(Function(f) Under(strId, f))) Then
                lText.AppendLine(WebUtility.HtmlDecode(Regex.Replace(strHtml, "<[^>]*>", " ")))
            End If
        Next
        For Each lCall In WindowCalls.Where(Function(c) c.Key = "msgBox" AndAlso c.Value.StartsWith("[""Error"""))
            lText.AppendLine(lCall.Value)
        Next
        Return lText.ToString
    End Function

    ''' <summary>The last shown, enabled component of the type whose text (or other property) is rText.</summary>
    Private Function Clickable(rText As String, Optional rType As String = "Button", Optional rProperty As String = "text") As String
        Return FindAll(rType, rProperty, rText).Last(Function(id) Prop(id, "visible") <> "False" AndAlso Prop(id, "enabled") <> "False")
    End Function

    ''' <summary>Clicks the last shown, enabled component of the type whose text (or other property) is rText.</summary>
    Public Sub Click(rText As String, Optional rType As String = "Button", Optional rProperty As String = "text")
        Send(Clickable(rText, rType, rProperty), EventType.Click, "")
    End Sub

    ''' <summary>The last shown entry of a menu with the text.</summary>
    Public Function MenuEntry(rMenuId As String, rText As String) As String
        Return Children(rMenuId).Last(Function(id) Prop(id, "text") = rText AndAlso Prop(id, "visible") <> "False")
    End Function

    ''' <summary>Clicks the entries of a menu along the path (each but the last opening its submenu).</summary>
    Private Sub ClickPath(rMenuId As String, ParamArray rPath As String())
        If rPath.Length = 0 Then Return
        Dim strEntry As String = MenuEntry(rMenuId, rPath(0))
        For intStep As Integer = 1 To rPath.Length - 1
            strEntry = MenuEntry(Prop(strEntry, "subMenu"), rPath(intStep))
        Next
        Send(strEntry, EventType.Click, "")
    End Sub

    ''' <summary>Drops a context menu down on a row / node key and clicks along the path; returns the menu.</summary>
    Public Function ContextMenu(rMenuId As String, rKey As String, ParamArray rPath As String()) As String
        Send(rMenuId, EventType.Before_Dropdown, rKey)
        ClickPath(rMenuId, rPath)
        Return rMenuId
    End Function

    ''' <summary>Selects rows of a grid, drops its row menu down on the first and clicks along the path; returns the menu.</summary>
    Public Function RowMenu(rGridId As String, rKeys As String(), ParamArray rPath As String()) As String
        Send(rGridId, EventType.Selection_Changed, mJson.Serialize(rKeys))
        Return ContextMenu(Prop(rGridId, "contextMenu"), rKeys(0), rPath)
    End Function

    ''' <summary>Drops the menu of the last shown button with the text down and clicks along the path; returns the menu.</summary>
    Public Function ButtonMenu(rButtonText As String, ParamArray rPath As String()) As String
        Dim strButton As String = Clickable(rButtonText)
        Send(strButton, EventType.Before_Dropdown, "")
        ClickPath(Prop(strButton, "menu"), rPath)
        Return Prop(strButton, "menu")
    End Function

    ''' <summary>Picks the entry with that key or text in the last (or first) combo box offering it.</summary>
    Public Sub Choose(rEntry As String, Optional rFirst As Boolean = False)
        Dim lCombos As List(Of String) = FindAll("ComboBox", "type", "ComboBox")
        If Not rFirst Then lCombos.Reverse()
        For Each strCombo As String In lCombos
            Dim lItems As Object = Nothing
            Components(strCombo).TryGetValue("items", lItems)
            If TypeOf lItems IsNot Object() Then Continue For
            For Each lItem As Dictionary(Of String, Object) In CType(lItems, Object())
                If CStr(lItem("key")) = rEntry OrElse CStr(lItem("text")) = rEntry Then
                    Send(strCombo, EventType.Selection_Changed, mJson.Serialize({lItem("key")}))
                    Return
                End If
            Next
        Next
        Throw New KeyNotFoundException("combo entry " & rEntry)
    End Sub

    ''' <summary>
    ''' A field of the item form by its label: without a type its input (the first control in the box beside the label),
    ''' else the last shown control of the type (and text or tooltip) in the label's row.
    ''' </summary>
    Public Function Field(rLabel As String, Optional rType As String = Nothing, Optional rText As String = Nothing) As String
        Dim strLabel As String = Find("Label", "html", rLabel)
        Dim strRow As String = Parent(strLabel)
        If rType Is Nothing Then
            Dim lRow As List(Of String) = Children(strRow)
            Return Children(lRow(lRow.IndexOf(strLabel) + 1))(0)
        End If
        Return Components.Keys.Last(Function(id) Prop(id, "type") = rType AndAlso (rText Is Nothing OrElse Prop(id, "text") = rText OrElse Prop(id, "toolTipText") = rText) AndAlso
                                               Prop(id, "visible") <> "False" AndAlso Under(id, strRow))
    End Function

    ''' <summary>Types a value into a form field and leaves it, as the browser reports it.</summary>
    Public Sub TypeIn(rLabel As String, rText As String)
        Send(Field(rLabel), EventType.Leave, rText)
    End Sub

    ''' <summary>
    ''' The rows a grid shows now, in order (key -> cell texts), replayed from the calls it got: setStore, setRows,
    ''' load (a super grid's rows, keyed by position), addRow, updateRow, removeRow.
    ''' </summary>
    Public Function GridRows(rGridId As String) As Dictionary(Of String, String())
        Dim lRows As New List(Of KeyValuePair(Of String, String()))
        Dim lRow = Function(rValue As Object) As KeyValuePair(Of String, String())
                       Dim lValue = CType(rValue, Dictionary(Of String, Object))
                       Return New KeyValuePair(Of String, String())(CStr(lValue("key")), CType(lValue("values"), Object()).Select(Function(v) Convert.ToString(v)).ToArray)
                   End Function
        For Each lCall In ComponentCalls.Where(Function(c) c(0) = rGridId)
            Dim lArgs = CType(mJson.DeserializeObject(lCall(2)), Object())
            Select Case lCall(1)
                Case "setStore"
                    lRows = CType(CType(lArgs(0), Dictionary(Of String, Object))("rows"), Object()).Select(lRow).ToList
                Case "setRows"
                    lRows = CType(lArgs(0), Object()).Select(lRow).ToList
                Case "load"
                    lRows = CType(lArgs(1), Object()).Select(lRow).ToList
                Case "addRow"
                    Dim intAt As Integer = If(lArgs.Length > 1 AndAlso TypeOf lArgs(1) Is Integer, CInt(lArgs(1)), lRows.Count)
                    lRows.Insert(Math.Max(0, Math.Min(intAt, lRows.Count)), lRow(lArgs(0)))
                Case "updateRow"
                    Dim intAt As Integer = lRows.FindIndex(Function(r) r.Key = CStr(lArgs(0)))
                    If intAt >= 0 Then lRows(intAt) = lRow(lArgs(1))
                Case "removeRow"
                    lRows.RemoveAll(Function(r) r.Key = CStr(lArgs(0)))
            End Select
        Next
        Dim lResult As New Dictionary(Of String, String())
        For Each lPair In lRows
            lResult(lPair.Key) = lPair.Value
        Next
        Return lResult
    End Function

    ''' <summary>The live grids (components given rows), the one given rows last first.</summary>
    Public Function Grids() As List(Of String)
        Return (From lCall In ComponentCalls
                Where (lCall(1) = "setStore" OrElse lCall(1) = "setRows" OrElse lCall(1) = "load") AndAlso Components.ContainsKey(lCall(0))
                Select lCall(0)).Reverse.Distinct.ToList
    End Function

    ''' <summary>The live grid last given rows that now shows rows with all the keys; Nothing when none.</summary>
    Public Function GridWith(ParamArray rKeys As String()) As String
        Return GridWithin(Nothing, rKeys)
    End Function

    ''' <summary>As GridWith, among the grids below rRoot (a component, or a label's row).</summary>
    Public Function GridWithin(rRoot As String, ParamArray rKeys As String()) As String
        If rRoot IsNot Nothing AndAlso Prop(rRoot, "type") = "Label" Then rRoot = Parent(rRoot)
        Return Grids.FirstOrDefault(Function(g) (rRoot Is Nothing OrElse Under(g, rRoot)) AndAlso rKeys.All(AddressOf GridRows(g).ContainsKey))
    End Function

    ''' <summary>The browser id of a tree node (or diagram node) the server sent with this key (case-insensitive).</summary>
    Public Function NodeId(rKey As String) As String
        Return FindNode(rKey)(1)
    End Function

    ''' <summary>Sends an event for the node with this key to the component it was sent to (a selection as a list of node ids).</summary>
    Public Sub SendNode(rKey As String, rEvent As EventType)
        Dim lNode As String() = FindNode(rKey)
        Send(lNode(0), rEvent, If(rEvent = EventType.Selection_Changed, mJson.Serialize({lNode(1)}), lNode(1)))
    End Sub

    ''' <summary>The component and the node id of the last call holding a node with this key.</summary>
    Private Function FindNode(rKey As String) As String()
        For intCall As Integer = ComponentCalls.Count - 1 To 0 Step -1
            Dim strId As String = FindKeyed(mJson.DeserializeObject(ComponentCalls(intCall)(2)), rKey)
            If strId IsNot Nothing Then Return {ComponentCalls(intCall)(0), strId}
        Next
        Throw New KeyNotFoundException("node " & rKey)
    End Function

    Private Shared Function FindKeyed(rValue As Object, rKey As String) As String
        Dim lChildren As IEnumerable(Of Object) = TryCast(rValue, Object())
        Dim lValue = TryCast(rValue, Dictionary(Of String, Object))
        If lValue IsNot Nothing Then
            If lValue.ContainsKey("key") AndAlso lValue.ContainsKey("id") AndAlso String.Equals(CStr(lValue("key")), rKey, StringComparison.OrdinalIgnoreCase) Then Return CStr(lValue("id"))
            lChildren = lValue.Values
        End If
        If lChildren Is Nothing Then Return Nothing
        Return lChildren.Select(Function(c) FindKeyed(c, rKey)).FirstOrDefault(Function(id) id IsNot Nothing)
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
