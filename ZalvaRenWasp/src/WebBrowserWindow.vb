''' <summary>
''' One browser tab or window of a session. Its components queue ClientCommands here; the reply to
''' each NotifyEvent carries the queued commands to the browser script. Window-level commands use
''' Id "" and are all "call"s.
''' </summary>
Public Class WebBrowserWindow

    ''' <summary>
    ''' The button that closed a confirm box.
    ''' </summary>
    Public Enum ConfirmButton
        Yes
        No
        Cancel
    End Enum

    ''' <summary>
    ''' The buttons a confirm box shows.
    ''' </summary>
    Public Enum ConfirmButtons
        YesNo
        YesNoCancel
    End Enum

    ''' <summary>
    ''' Called when the user closes a confirm box, with the button pressed.
    ''' </summary>
    Public Delegate Sub ConfirmBoxClosed(rButton As ConfirmButton)

    Private ReadOnly mSession As WebSession
    Private ReadOnly mId As String
    Private ReadOnly mWindowInfo As WindowInfo
    Private ReadOnly mUserData As New UserDataCollection
    Private ReadOnly mComponentManager As New ComponentManager
    Private ReadOnly mCommands As New List(Of ClientCommand)
    Private ReadOnly mConfirmCallbacks As New Dictionary(Of String, ConfirmBoxClosed)
    Private mLastConfirmId As Integer
    Private mControls As WebControlCollection
    Private mDebug As Boolean

    ''' <summary>
    ''' Creates the window and queues windowId [rId] as its first command.
    ''' </summary>
    Friend Sub New(rSession As WebSession, rId As String, rWindowInfo As WindowInfo)
        mSession = rSession
        mId = rId
        mWindowInfo = rWindowInfo
        LastCall = Now
        QueueWindowCall("windowId", rId)
        mControls = New WebControlCollection(Me)
    End Sub

    ''' <summary>
    ''' The window id the browser sends as winId.
    ''' </summary>
    Public ReadOnly Property Id As String
        Get
            Return mId
        End Get
    End Property

    ''' <summary>
    ''' Local time of the window's latest event.
    ''' </summary>
    Public Property LastCall As Date
        Get
            Return mLastCall
        End Get
        Friend Set(value As Date)
            mLastCall = value
        End Set
    End Property
    Private mLastCall As Date

    ''' <summary>
    ''' The session the window belongs to.
    ''' </summary>
    Friend ReadOnly Property Session As WebSession
        Get
            Return mSession
        End Get
    End Property

    ''' <summary>
    ''' The browser's time zone as of its latest event; Nothing when unknown.
    ''' </summary>
    Friend Property TimeZone As TimeZoneInfo

    ''' <summary>
    ''' Keyed application data of the window; reading a missing key gives Nothing.
    ''' </summary>
    Public ReadOnly Property UserData As UserDataCollection
        Get
            Return mUserData
        End Get
    End Property

    ''' <summary>
    ''' The root controls of the window; adding one shows it (addRoot).
    ''' </summary>
    Public ReadOnly Property Controls As WebControlCollection
        Get
            Return mControls
        End Get
    End Property

    ''' <summary>
    ''' Every live component of the window by Id.
    ''' </summary>
    Public ReadOnly Property ComponentManager As ComponentManager
        Get
            Return mComponentManager
        End Get
    End Property

    ''' <summary>
    ''' What is known about the browser (device type).
    ''' </summary>
    Public ReadOnly Property WindowInfo As WindowInfo
        Get
            Return mWindowInfo
        End Get
    End Property

    ''' <summary>
    ''' Debug mode of the browser script (debug [bool]).
    ''' </summary>
    Public Property Debug As Boolean
        Get
            Return mDebug
        End Get
        Set(value As Boolean)
            mDebug = value
            QueueWindowCall("debug", value)
        End Set
    End Property

    ''' <summary>
    ''' The current time in the browser's time zone (server local time when it is unknown).
    ''' </summary>
    Public ReadOnly Property LocalDateTime As Date
        Get
            If TimeZone Is Nothing Then Return Now
            Return TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, TimeZone)
        End Get
    End Property

    ''' <summary>
    ''' Shows a modal message box (msgBox [title, message]).
    ''' </summary>
    Public Sub MsgBox(rTitle As String, rMessage As String)
        QueueWindowCall("msgBox", rTitle, rMessage)
    End Sub

    ''' <summary>
    ''' Shows a confirm box (confirm [title, message, "YesNo"|"YesNoCancel", confirmId]); the
    ''' browser answers with Yes_Pressed / No_Pressed / Cancel_Pressed and evtData confirmId, and
    ''' rCallback then receives the button.
    ''' </summary>
    Public Sub ConfirmBox(rTitle As String, rMessage As String, rButtons As ConfirmButtons, rCallback As ConfirmBoxClosed)
        mLastConfirmId += 1
        Dim strConfirmId As String = "k" & mLastConfirmId
        mConfirmCallbacks(strConfirmId) = rCallback
        QueueWindowCall("confirm", rTitle, rMessage, rButtons.ToString, strConfirmId)
    End Sub

    ''' <summary>
    ''' Shows a notification that closes itself after rDurationMs (notify [title, message, ms]).
    ''' </summary>
    Public Sub Notify(rTitle As String, rMessage As String, rDurationMs As Integer)
        QueueWindowCall("notify", rTitle, rMessage, rDurationMs)
    End Sub

    ''' <summary>
    ''' Prints an HTML document (print [html, "Printer"|"Screen"]): Printer opens the browser's
    ''' print dialog, Screen shows the document in a new window.
    ''' </summary>
    Public Sub Print(rHtml As String, rTarget As PrintTarget)
        QueueWindowCall("print", rHtml, rTarget.ToString)
    End Sub

    ''' <summary>
    ''' Changes the address bar (history entry) without navigating (setUrl [url]).
    ''' </summary>
    Public Sub SetUrl(rUrl As String)
        QueueWindowCall("setUrl", rUrl)
    End Sub

    ''' <summary>
    ''' Opens rUrl in another browser window (openWindow [url, target]).
    ''' </summary>
    Public Sub OpenNewWindow(rUrl As String, rTarget As String)
        QueueWindowCall("openWindow", rUrl, rTarget)
    End Sub

    ''' <summary>
    ''' Opens the mail program for rAddress (email [address]).
    ''' </summary>
    Public Sub SendEmail(rAddress As String)
        QueueWindowCall("email", rAddress)
    End Sub

    ''' <summary>
    ''' Puts rText on the client clipboard and shows rMessage (clipboard [message, text]).
    ''' </summary>
    Public Sub CopyToClipboard(rMessage As String, rText As String)
        QueueWindowCall("clipboard", rMessage, rText)
    End Sub

    ''' <summary>
    ''' Lets the browser fetch a file of the session's file store rFileStore (download [url]) with
    ''' the URL /download?filestore=..&amp;filename=..&amp;downloadas=..&amp;open=true|false.
    ''' </summary>
    ''' <param name="rFileStore">File store name ("IL", "TEMP").</param>
    ''' <param name="rFileName">Name of the file in the store.</param>
    ''' <param name="rDownloadAs">Name offered to the user; "" = rFileName.</param>
    ''' <param name="rOpen">True shows the file inline, False saves it (attachment).</param>
    Public Sub DownloadFile(rFileStore As String, rFileName As String, rDownloadAs As String, rOpen As Boolean)
        QueueWindowCall("download", GetDownloadUrl(rFileStore, rFileName, rDownloadAs, rOpen))
    End Sub

    ''' <summary>
    ''' The URL that downloads rFileName from file store rFileStore.
    ''' </summary>
    Friend Shared Function GetDownloadUrl(rFileStore As String, rFileName As String, rDownloadAs As String, rOpen As Boolean) As String
        Return String.Format("/download?filestore={0}&filename={1}&downloadas={2}&open={3}",
                             EncodeUrlComponent(rFileStore), EncodeUrlComponent(rFileName), EncodeUrlComponent(If(rDownloadAs, "")), If(rOpen, "true", "false"))
    End Function

    ''' <summary>
    ''' Asks the browser to upload the client file rFileName that rComponent (a file picker or
    ''' paste box) holds into file store rFileStore under rServerName: queues
    ''' {c:"call", id:rComponent.Id, n:"upload", v:[fileName, serverName, "/upload?fileref=.."]}.
    ''' The browser POSTs the raw bytes there and then sends File_Uploaded for rComponent.
    ''' </summary>
    ''' <exception cref="FileTooLargeToUploadException">rSize is above WebApplication.MaxFileUploadSize.</exception>
    Public Sub UploadFile(rComponent As WebComponent, rFileStore As String, rFileName As String, rServerName As String, rSize As Long)
        Dim lngMax As Long = Globals.WebApp.MaxFileUploadSize
        If rSize > lngMax Then Throw New FileTooLargeToUploadException(rFileName, lngMax)
        mSession.AddPendingUpload(rServerName, rFileStore)
        rComponent.CallMethod("upload", rFileName, rServerName, "/upload?fileref=" & EncodeUrlComponent(rServerName))
    End Sub

    ''' <summary>
    ''' Logs the session off: clears its file stores, forgets its windows and tells the browser
    ''' (logout []), which reloads and so shows the logon page.
    ''' </summary>
    Public Sub Logout()
        mSession.LogOff()
        QueueWindowCall("logout")
    End Sub

    ''' <summary>
    ''' URL-encodes one path or query component (spaces as %20).
    ''' </summary>
    Public Shared Function EncodeUrlComponent(rText As String) As String
        Return Uri.EscapeDataString(If(rText, ""))
    End Function

    ''' <summary>
    ''' Adds a command for the browser to the window's queue.
    ''' </summary>
    Friend Sub QueueCommand(rCommand As ClientCommand)
        SyncLock mCommands
            mCommands.Add(rCommand)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the queued commands in order and empties the queue.
    ''' </summary>
    Friend Function TakeCommands() As List(Of ClientCommand)
        SyncLock mCommands
            Dim lCommands As New List(Of ClientCommand)(mCommands)
            mCommands.Clear()
            Return lCommands
        End SyncLock
    End Function

    ''' <summary>
    ''' Queues a window-level call: {c:"call", id:"", n:rName, v:[rArgs]}.
    ''' </summary>
    Friend Sub QueueWindowCall(rName As String, ParamArray rArgs() As Object)
        QueueCommand(New ClientCommand("call", "", rName, Json.Encode(If(rArgs, New Object() {}))))
    End Sub

    ''' <summary>
    ''' An event for the window itself (elmId ""): Yes_Pressed / No_Pressed / Cancel_Pressed /
    ''' Ok_Pressed answer the confirm box whose id is rData (Ok counts as Yes); Closed forgets the
    ''' window.
    ''' </summary>
    Friend Sub HandleWindowEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Yes_Pressed, EventType.No_Pressed, EventType.Cancel_Pressed, EventType.Ok_Pressed
                Dim lCallback As ConfirmBoxClosed = Nothing
                If rData Is Nothing OrElse Not mConfirmCallbacks.TryGetValue(rData, lCallback) Then Return
                mConfirmCallbacks.Remove(rData)
                Dim lButton As ConfirmButton
                Select Case rEvent
                    Case EventType.No_Pressed : lButton = ConfirmButton.No
                    Case EventType.Cancel_Pressed : lButton = ConfirmButton.Cancel
                    Case Else : lButton = ConfirmButton.Yes
                End Select
                If lCallback IsNot Nothing Then lCallback(lButton)
            Case EventType.Closed
                SyncLock mSession.BrowserWindowManager.BrowserWindows
                    mSession.BrowserWindowManager.BrowserWindows.Remove(mId)
                End SyncLock
        End Select
    End Sub

End Class
