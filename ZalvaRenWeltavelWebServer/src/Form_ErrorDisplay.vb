Imports System.Text
Imports System.IO
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

''' <summary>
''' Modal web form that lists one or more WeltavelError entries. Each entry gets a row with a
''' severity icon, its HTML-encoded message and a +/- button that shows a hidden detail table. A
''' toolbar button downloads a full plain-text report that combines the errors, cached system
''' information, assembly information and environment variables.
''' </summary>
Public Class Form_ErrorDisplay
    Inherits WebForm

    ''' <summary>
    ''' Held so that GetFullErrorText can rebuild the downloadable report from every error long
    ''' after Initialise has returned.
    ''' </summary>
    Private mErrInfo As ErrorInfo       'Keep a cermanent reference to error that generated this window.
    ''' <summary>
    ''' Filled once in Initialise and reused for every download, so it describes the session as it
    ''' was when the form opened, not when the text file is requested.
    ''' </summary>
    Private mCachedSystemInfo As String

    ''' <summary>
    ''' Separates the major report sections and follows each error. Because the constant already
    ''' ends in CRLF, AppendLine of it leaves a blank line after the tildes.
    ''' </summary>
    Private Const DELIM_FULL = "~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~" & vbCrLf
    ''' <summary>
    ''' Shorter separator placed between the individual log-history blocks inside the system
    ''' information section.
    ''' </summary>
    Private Const DELIM_HALF = "~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~" & vbCrLf

    ''' <summary>
    ''' Builds only the fixed frame and toolbar. Rows are added later by Initialise, which both
    ''' shared DisplayModal methods call before ShowDialog. The vbox layout stacks the rows and
    ''' detail panes top to bottom in the order they are added.
    ''' </summary>
    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' WithEvents is required for the Handles clauses on CloseButton_Clicked and
    ''' TextFileButton_Clicked to wire their clicks.
    ''' </summary>
    Friend WithEvents ButtonsBar As WebToolbar
    Friend WithEvents TextFileButton As WebButton
    Friend WithEvents CloseButton As WebButton

    Private Sub InitializeComponent()

        Modal = True
        IsClosable = True
        Maximizable = True

        ResizableEdges = PanelEdge.North Or PanelEdge.West Or PanelEdge.East Or PanelEdge.South
        Scrollable = True
        TopMost = True
        IconCls = "weltavel-icon-alert"

        MinWidth = Width.Absolute(500)
        MinHeight = Height.Absolute(200)
        Width = Width.Absolute(500)


        ButtonsBar = New WebToolbar(BrowserWindow, LayoutType.hbox)
        ButtonsBar.Dock = DockArea.Bottom
        Controls.Add(ButtonsBar)


        TextFileButton = New WebButton(BrowserWindow, Nothing)
        TextFileButton.IconUrl = FileManagement.GetFileExtensionIconUrl("text.txt")
        TextFileButton.ToolTipText = "Download errors as text file"
        TextFileButton.Dock = DockArea.Left
        TextFileButton.Margins = New Margin(5)
        ButtonsBar.Controls.Add(TextFileButton)

        CloseButton = New WebButton(BrowserWindow, Nothing)
        CloseButton.Text = "Close"
        CloseButton.UI = "button-cancel"
        CloseButton.Dock = DockArea.Right
        CloseButton.Margins = New Margin(5)
        ButtonsBar.Controls.Add(CloseButton)

    End Sub

    ''' <summary>
    ''' Caches the error set and system information first, then adds two controls per error and
    ''' tracks the highest RC for the title. For example, RCs 0, 4 and 12 give a maximum of 12 and
    ''' the title "Error". RCs 0 and 4 give "Warning". An empty Errors collection adds no rows,
    ''' leaves the maximum at 0 and gives "Information".
    ''' </summary>
    Private Sub Initialise(ByVal rErrorInfo As ErrorInfo)

        mErrInfo = rErrorInfo
        mCachedSystemInfo = GetSystemInfo()

        ' Starting at 0 means any negative RC can never raise the maximum, so such errors only
        ' ever yield "Information".
        Dim lHighestRC As Integer = 0
        For Each lError As WeltavelError In rErrorInfo.Errors
            AddError(lError)

            lHighestRC = Math.Max(lHighestRC, lError.RC)
        Next

        'Set title:
        Select Case lHighestRC
            ' Uses the same thresholds as the per-row icons in AddError, so the title always
            ' matches the most severe icon shown.
            Case Is >= 8
                Title = "Error"
            Case Is >= 4
                Title = "Warning"
            Case Else
                Title = "Information"
        End Select

    End Sub

    ''' <summary>
    ''' Wraps a single error in a fresh ErrorInfo so that both entry points share one setup path and
    ''' the download covers that error too.
    ''' </summary>
    Private Sub Initialise(ByVal rError As WeltavelError)

        Dim lErrInfo As New ErrorInfo
        lErrInfo.AddError(rError)

        Initialise(lErrInfo)

    End Sub

    ''' <summary>
    ''' Adds a horizontal bar (icon, text, expand button) and then, directly beneath it, a hidden
    ''' detail pane. The pane must follow its bar in Controls so the vbox places them together.
    ''' </summary>
    Private Sub AddError(ByVal rError As WeltavelError)

        Dim lBar As New WebContainer(BrowserWindow, LayoutType.hbox)
        lBar.Margins = New Margin(0, 5, 0, 5)
        lBar.Width = Width.Percentage(100)

        Dim lErrorLevelIconUrl As String = ""
        ' RC 8 and above selects error.png, 4 to 7 selects alert.png, and anything below 4 selects
        ' info.png. For example, RC 5 shows the alert icon.
        Select Case rError.RC     'RC severity level
            Case Is >= 8
                lErrorLevelIconUrl = FileManagement.GetIconUrl("error.png")
            Case Is >= 4
                lErrorLevelIconUrl = FileManagement.GetIconUrl("alert.png")
            Case Else
                lErrorLevelIconUrl = FileManagement.GetIconUrl("info.png")
        End Select

        'Error level icon, also left side of holder bar.
        Dim lErrorLevelIcon As New WebContainer(BrowserWindow, LayoutType.auto)
        ' The fixed 20-pixel width keeps the icon column aligned across all rows.
        lErrorLevelIcon.Width = Width.Absolute(20)
        lErrorLevelIcon.Margins = New Margin(5, 3, 0, 0)
        lErrorLevelIcon.Html = String.Format("<img src='{0}'/>", lErrorLevelIconUrl)
        lBar.Controls.Add(lErrorLevelIcon)

        'Text:
        Dim lErrorText As New WebContainer(BrowserWindow, LayoutType.auto)
        ' Flex 1 gives the text whatever width remains between the fixed icon and the button.
        lErrorText.Flex = 1
        ' The message is encoded because it is assigned to Html, so any markup characters in it
        ' display literally.
        lErrorText.Html = System.Net.WebUtility.HtmlEncode(rError.MessageText)
        lErrorText.Margins = New Margin(0, 3, 0, 0)
        lBar.Controls.Add(lErrorText)

        'Expand / Collapse Button:
        Dim lExpandButton As New WebButton(BrowserWindow, Nothing)
        lExpandButton.Height = Height.Absolute(20)
        lExpandButton.Margins = New Margin(5, 0, 5, 0)
        lExpandButton.Text = "+"
        lExpandButton.ToolTipText = "Expand to show full details"
        ' Every row's button shares one handler, which finds the pane it controls through Tag.
        AddHandler lExpandButton.Clicked, AddressOf ExpandCollapse
        lBar.Controls.Add(lExpandButton)

        Controls.Add(lBar)

        'Extended error info
        Dim lErrDetailPane As New WebContainer(BrowserWindow, LayoutType.auto)
        lBar.Width = Width.Percentage(100)
        ' The detail HTML is built once here, when the row is created, rather than on each expand.
        lErrDetailPane.Html = GetErrorInfoHtml(rError)
        lErrDetailPane.Margins = New Margin(5)
        lErrDetailPane.BackColour = Theme.GetThemeColor(Theme.ThemeElement.LightBackground)
        ' The pane starts collapsed, which matches the "+" text given to its button above.
        lErrDetailPane.Visible = False
        Controls.Add(lErrDetailPane)

        ' ExpandCollapse casts Tag back to WebContainer, so this link is what lets each button
        ' toggle its own pane. Without it, the cast fails and the catch there opens another error
        ' form instead.
        lExpandButton.Tag = lErrDetailPane

    End Sub

    ''' <summary>
    ''' Creates a new form for each call and fills it before ShowDialog, so the content exists when
    ''' the dialog appears.
    ''' </summary>
    Public Shared Sub DisplayModal(ByVal rBrowserWindow As WebBrowserWindow, ByVal rzErr As ErrorInfo)

        Dim lForm As New Form_ErrorDisplay(rBrowserWindow)

        lForm.Initialise(rzErr)
        lForm.ShowDialog(Nothing)

    End Sub

    ''' <summary>
    ''' Single-error overload. Initialise wraps the error in an ErrorInfo, so the title and download
    ''' behave exactly as for a collection.
    ''' </summary>
    Public Shared Sub DisplayModal(ByVal rBrowserWindow As WebBrowserWindow, ByVal rError As WeltavelError)

        Dim lForm As New Form_ErrorDisplay(rBrowserWindow)

        lForm.Initialise(rError)
        lForm.ShowDialog(Nothing)

    End Sub

    ''' <summary>
    ''' Builds a fixed-layout two-column table with a 110-wide label column. Diagnostics is the one
    ''' value that is HTML-encoded and has its CRLF pairs turned into &lt;br&gt;, so multi-line text
    ''' keeps its breaks. Its row is left out entirely when Diagnostics is empty.
    ''' </summary>
    Private Function GetErrorInfoHtml(ByVal rErr As WeltavelError) As String

        Dim lStr As New StringBuilder
        lStr.Append("<table style='width:100%;table-layout:fixed'>")

        lStr.Append(String.Format("<tr><td width=110>Message ID</td><td>{0}</td></tr>", rErr.MessageID))

        lStr.Append(String.Format("<tr><td width=110>RC</td><td>{0}</td></tr>", rErr.RC))
        lStr.Append(String.Format("<tr><td width=110>Reason</td><td>{0}</td></tr>", rErr.Reason))
        lStr.Append(String.Format("<tr><td width=110>Created</td><td>{0}</td></tr>", rErr.CreatedDateTimeToString))
        lStr.Append(String.Format("<tr><td width=110>On Machine</td><td>{0}</td></tr>", rErr.CreatedOnMachine))

        lStr.Append(String.Format("<tr><td width=110>Method</td><td>{0}::{1}</td></tr>", rErr.ClassName, rErr.MethodName))

        If rErr.Diagnostics <> "" Then
            ' word-break: break-all lets long unbroken tokens wrap inside the fixed column instead
            ' of widening the table.
            lStr.Append(String.Format("<tr><td width=110 style='vertical-align:top'>Diagnostics</td><td style='word-break: break-all'>{0}</td></tr>", System.Net.WebUtility.HtmlEncode(rErr.Diagnostics).Replace(vbCrLf, "<br>")))
        End If

        lStr.Append("</table>")

        Return lStr.ToString

    End Function

    ''' <summary>
    ''' Changes visibility and button text together, so "+" always means collapsed and "-" means
    ''' expanded.
    ''' </summary>
    Private Sub ExpandCollapse(ByVal sender As Object, ByVal e As EventArgs)

        Try

            Dim lExpandButton As WebButton = DirectCast(sender, WebButton)
            Dim lDetailPane As WebContainer = DirectCast(lExpandButton.Tag, WebContainer)

            If lDetailPane.Visible = True Then
                lDetailPane.Visible = False
                lExpandButton.Text = "+"
            Else
                lDetailPane.Visible = True
                lExpandButton.Text = "-"
            End If

        Catch ex As Exception
            ' Any failure is shown in a new modal instance of this same form, built from the
            ' exception through WeltavelError.CIM001.
            DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Closing the dialog drops the form. Errors raised while closing are reported through a new
    ''' error form.
    ''' </summary>
    Private Sub CloseButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButton.Clicked
        Try
            Close()
        Catch ex As Exception
            DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the report to a generated file name inside the application temp directory, then asks
    ''' the browser window to download that name from the "TEMP" area. Only the bare file name is
    ''' passed to DownloadFile, so the file must sit in that temp directory.
    ''' </summary>
    Private Sub TextFileButton_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles TextFileButton.Clicked
        Try
            Dim lFilename As String = WeltavelCommonFunctions.GetWeltavelTempFileName("Errorlog", "txt")
            Dim lFilePath As String = System.IO.Path.Combine(WeltavelAppManager.GetTempFilesFilepath(), lFilename)

            Dim lSW As StreamWriter = File.CreateText(lFilePath)
            lSW.WriteLine(GetFullErrorText())
            ' Closing flushes the writer's buffer, so the file holds the complete text before the
            ' download is requested.
            lSW.Close()

            BrowserWindow.DownloadFile("TEMP", lFilename, "", False)

        Catch ex As Exception
            DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Report order: the current time, then each error's fields followed by DELIM_FULL, then the
    ''' cached system information, assembly information and environment variables, and finally the
    ''' closing "Ends" marker.
    ''' </summary>
    Private Function GetFullErrorText() As String

        Dim lOut As New StringBuilder

        ' Now is the time of the download, which can be later than the time the cached system
        ' information was gathered.
        lOut.AppendLine(Now.ToString())
        lOut.AppendLine()
        For Each lError As WeltavelError In mErrInfo.Errors


            lOut.AppendLine("Message ID    " & vbTab & lError.MessageID)
            lOut.AppendLine("Message Text  " & vbTab & lError.MessageText)
            lOut.AppendLine("RC            " & vbTab & lError.RC)
            lOut.AppendLine("Reason        " & vbTab & lError.Reason)
            lOut.AppendLine("Created       " & vbTab & lError.CreatedDateTimeToString)
            lOut.AppendLine("On Machine    " & vbTab & lError.CreatedOnMachine)
            lOut.AppendLine("Method        " & vbTab & lError.ClassName & "::" & lError.MethodName)
            ' The label is followed by CRLF so that Diagnostics, which may span several lines,
            ' starts on its own line.
            lOut.AppendLine("Diagnostics   " & vbCrLf & lError.Diagnostics)
            lOut.AppendLine(DELIM_FULL)

        Next

        ' Reuses the text cached at Initialise instead of querying the servers again on each
        ' download.
        lOut.AppendLine(mCachedSystemInfo & DELIM_FULL)

        'Add Version Numbers etc.
        Dim lAssemblyInfo As String = ""
        ' A failure here is caught locally, so the report is still produced, with the exception
        ' text in place of the assembly details.
        Try
            lAssemblyInfo = Utilities.AssemblyInformationExtract.AssemblyInfo()
        Catch ex As Exception
            lAssemblyInfo = "Error collating Assembly information:" & vbCrLf & ex.ToString
        End Try
        lOut.AppendLine(lAssemblyInfo)
        lOut.AppendLine()

        lOut.AppendLine(DELIM_FULL & vbCrLf & "Environment Variables" & vbCrLf)
        ' GetEnvironmentVariables returns a dictionary whose entries enumerate as DictionaryEntry.
        ' Each entry is written as key, two tabs, value.
        For Each lEnvVar As DictionaryEntry In Environment.GetEnvironmentVariables

            lOut.AppendLine(CStr(lEnvVar.Key) & vbTab & vbTab & CStr(lEnvVar.Value))

        Next

        lOut.AppendLine(DELIM_FULL & "Ends")
        Return lOut.ToString

    End Function


    ''' <summary>
    ''' Builds the system-information text in stages: server names, database details, then a server
    ''' query for full details. It returns the partial text early when the session is not usable or
    ''' the query's RC exceeds 4. An exception anywhere replaces all gathered text with a message
    ''' plus the exception.
    ''' </summary>
    Private Function GetSystemInfo() As String

        Try

            Dim lOut As New StringBuilder

            lOut.AppendLine("System Information")
            lOut.AppendLine()

            lOut.AppendLine("Servers:")
            lOut.AppendLine(vbTab & gzSession.ServerDisplayName)
            lOut.AppendLine(vbTab & gzSession.QueryServerDisplayName)
            lOut.AppendLine(vbTab & gzSession.IndexingServerDisplayName)
            lOut.AppendLine(vbTab & gzSession.ReportingServerDisplayName)
            lOut.AppendLine()

            'CimDBRec:
            Dim lzCimDB As WeltavelDb = gzSession.WeltavelDb
            ' The whole database block is skipped when the session has no WeltavelDb, and later
            ' sections recheck this.
            If lzCimDB IsNot Nothing Then

                lOut.AppendLine("Database: " & lzCimDB.DBID)
                lOut.AppendLine(vbTab & "Description: " & lzCimDB.Description)
                lOut.AppendLine(vbTab & "DBType: " & lzCimDB.MainDb.DBType.ToString)
                lOut.AppendLine(vbTab & "ConnectionType: " & lzCimDB.MainDb.ConnectionType.ToString)
                lOut.AppendLine(vbTab & "ConnectionString: " & lzCimDB.MainDb.ConnectionString)
                lOut.AppendLine(vbTab & "Is Unicode: " & lzCimDB.MainDb.Unicode)
                lOut.AppendLine(vbTab & "Is Indexed: " & lzCimDB.IsIndexed)
                lOut.AppendLine(vbTab & "Index Directory: " & lzCimDB.GetIndexDir)
                lOut.AppendLine(vbTab & "ItemLibrary: " & lzCimDB.ItemLibrary)
                lOut.AppendLine(vbTab & "PluginsMasterDir: " & lzCimDB.PluginsMasterDir)
                lOut.AppendLine(vbTab & "Schema Level: " & WeltavelDb.GetSchemaLevel().ToString)
                lOut.AppendLine()

                ' The reporting database is listed only when it is both enabled and present.
                If lzCimDB.IsReportingDbEnabled AndAlso lzCimDB.ReportingDb IsNot Nothing Then

                    lOut.AppendLine("SQL Server Reporting Database:")
                    lOut.AppendLine(vbTab & "ConnectionString: " & lzCimDB.ReportingDb.ConnectionString)
                    lOut.AppendLine(vbTab & "Is Unicode: " & lzCimDB.ReportingDb.Unicode)
                    lOut.AppendLine()

                End If

            End If

            ' The server query needs a connected, logged-in session. Otherwise a note is appended
            ' and the text gathered so far is returned.
            If gzSession Is Nothing OrElse gzSession.IsConnected = False OrElse gzSession.IsLoggedIn = False Then
                'Can't get gzSession - maybe not logged in?
                lOut.AppendLine("Unable to collect detailed system information")
                lOut.AppendLine()

                Return lOut.ToString
            Else
                'Get system into using gzSession
                Dim lSysInfo As WeltavelSystemInfo = Nothing
                Dim lError As New ErrorInfo

                'GetSystemInfo gets info from all servers.
                Dim lResult As Integer = gzSession.GetSystemInfo(lSysInfo, lError)

                ' An RC of 4 or below is accepted, so warnings still let the details through. For
                ' example, 4 continues, while 8 stops and reports the first error's ID and text.
                If lResult > 4 Then
                    lOut.AppendLine("Unable to collect detailed system information:")
                    lOut.AppendLine(lError.Errors(0).MessageID)
                    lOut.AppendLine(lError.Errors(0).MessageText)
                    lOut.AppendLine()

                    Return lOut.ToString
                End If

                lOut.AppendLine("WeltavelDB.Config File: " & lSysInfo.DBInfo_ConfigFilePath)

                lOut.AppendLine()

                ' A non-empty error string replaces the whole indexing configuration listing with
                ' the error and its details.
                If lSysInfo.IndexingManagerError <> "" Then
                    lOut.AppendLine("Indexing Information:")
                    lOut.AppendLine(lSysInfo.IndexingManagerError)
                    lOut.AppendLine(lSysInfo.IndexingManagerErrorDetails)
                Else
                    lOut.AppendLine("Indexing Server Information:")
                    lOut.AppendLine(vbTab & "Status: " & lSysInfo.IndexingServerStatus.ToString)
                    lOut.AppendLine(vbTab & "Update Server Poll Period (Seconds): " & lSysInfo.IndexingServerConfig.UpdateServerPollPeriodSec)
                    lOut.AppendLine(vbTab & "Update Server Address: " & lSysInfo.IndexingServerConfig.UpdateServerAddress)
                    lOut.AppendLine(vbTab & "Update Server Port: " & lSysInfo.IndexingServerConfig.UpdateServerPort)
                    lOut.AppendLine(vbTab & "Update Server URI: " & lSysInfo.IndexingServerConfig.UpdateServerUri)
                    lOut.AppendLine()
                    lOut.AppendLine("Indexing Manager Information:")
                    lOut.AppendLine(vbTab & "Status: " & lSysInfo.IndexingManagerStatus.ToString)
                    lOut.AppendLine(vbTab & "Index Directory: " & lzCimDB.GetIndexDir)
                    lOut.AppendLine(vbTab & "Log File Path: " & lSysInfo.IndexingManagerConfig.LogFilePath)
                    lOut.AppendLine(vbTab & "Email Log file path: " & lSysInfo.IndexingManagerConfig.EmailLogFilePath)
                    lOut.AppendLine(vbTab & "Log actions: " & lSysInfo.IndexingManagerConfig.LogActions)
                    lOut.AppendLine(vbTab & "Email Information messages to: " & lSysInfo.IndexingManagerConfig.EmailAddressNotifyOnInformation)
                    lOut.AppendLine(vbTab & "Email Warning messages to: " & lSysInfo.IndexingManagerConfig.EmailAddressNotifyOnWarning)
                    lOut.AppendLine(vbTab & "Email Error to: " & lSysInfo.IndexingManagerConfig.EmailAddressNotifyOnError)
                    lOut.AppendLine(vbTab & "Email send from address: " & lSysInfo.IndexingManagerConfig.EmailAddressFrom)
                    lOut.AppendLine(vbTab & "Email SMTP Server: " & lSysInfo.IndexingManagerConfig.SMTPServer)
                    ' Milliseconds divided by 60000 give minutes, and CInt rounds half to even.
                    ' For example, 90000 ms gives 1.5 and shows 2, while 150000 ms gives 2.5 and
                    ' also shows 2.
                    lOut.AppendLine(vbTab & "Indexing Sleep Period: " & CInt(lSysInfo.IndexingManagerConfig.SleepPeriodMs / 60000) & " Minutes")
                    lOut.AppendLine(vbTab & "Indexing Optimise Period: " & lSysInfo.IndexingManagerConfig.OptimizePeriodMins & " Minutes")
                    lOut.AppendLine(vbTab & "Item Batch Count: " & lSysInfo.IndexingManagerConfig.ItemBatchCount)
                    lOut.AppendLine(vbTab & "Stop Word List: " & lSysInfo.IndexingManagerConfig.StopWordList)
                    lOut.AppendLine(vbTab & "Text Extensions: " & lSysInfo.IndexingManagerConfig.TextExtensionToString)
                End If

                lOut.AppendLine()

                ' Same pattern as indexing: a reporting manager error replaces the configuration
                ' listing.
                If lSysInfo.ReportingManagerError <> "" Then
                    lOut.AppendLine("Reporting DB Information:")
                    lOut.AppendLine(lSysInfo.ReportingManagerError)
                    lOut.AppendLine(lSysInfo.ReportingManagerErrorDetails)
                Else
                    lOut.AppendLine("Reporting Server Information:")
                    lOut.AppendLine(vbTab & "Status: " & lSysInfo.ReportingServerStatus.ToString)
                    lOut.AppendLine(vbTab & "Update Server Poll Period (Seconds): " & lSysInfo.ReportingServerConfig.UpdateServerPollPeriodSec)
                    lOut.AppendLine(vbTab & "Update Server Address: " & lSysInfo.ReportingServerConfig.UpdateServerAddress)
                    lOut.AppendLine(vbTab & "Update Server Port: " & lSysInfo.ReportingServerConfig.UpdateServerPort)
                    lOut.AppendLine(vbTab & "Update Server URI: " & lSysInfo.ReportingServerConfig.UpdateServerUri)
                    lOut.AppendLine()

                    lOut.AppendLine("Reporting Manager Information:")
                    lOut.AppendLine(vbTab & "Status: " & lSysInfo.ReportingManagerStatus.ToString)
                    lOut.AppendLine(vbTab & "SQL Timeout: " & lSysInfo.ReportingManagerConfig.SqlTimeoutSecs)
                    lOut.AppendLine(vbTab & "Log File Path: " & lSysInfo.ReportingManagerConfig.LogFilePath)
                    lOut.AppendLine(vbTab & "Email Log file path: " & lSysInfo.ReportingManagerConfig.EmailLogFilePath)
                    lOut.AppendLine(vbTab & "Email Information messages to: " & lSysInfo.ReportingManagerConfig.EmailAddressNotifyOnInformation)
                    lOut.AppendLine(vbTab & "Email Warning messages to: " & lSysInfo.ReportingManagerConfig.EmailAddressNotifyOnWarning)
                    lOut.AppendLine(vbTab & "Email Error to: " & lSysInfo.ReportingManagerConfig.EmailAddressNotifyOnError)
                    lOut.AppendLine(vbTab & "Email send from address: " & lSysInfo.ReportingManagerConfig.EmailAddressFrom)
                    lOut.AppendLine(vbTab & "Email SMTP Server: " & lSysInfo.ReportingManagerConfig.SMTPServer)
                    lOut.AppendLine(vbTab & "Reporting Sleep Periond: " & CInt(lSysInfo.ReportingManagerConfig.SleepPeriodMs / 60000) & " Minutes")
                End If

                lOut.AppendLine()

                lOut.AppendLine("Messaging Information:")
                lOut.AppendLine(vbTab & "Status: " & lSysInfo.MessagingStatus.ToString)
                lOut.AppendLine(vbTab & "SMTP Server: " & lSysInfo.MessagingConfig.SMTPServer)
                lOut.AppendLine(vbTab & "Email Address: " & lSysInfo.MessagingConfig.EmailAddress)
                lOut.AppendLine(vbTab & "Log File: " & lSysInfo.MessagingConfig.LogFilePath)
                ' Dividing by 1000 gives seconds, rounded half to even by CInt. For example, 2500
                ' ms shows as 2 seconds.
                lOut.AppendLine(vbTab & "Poll period: " & CInt(lSysInfo.MessagingConfig.SleepPeriodMs / 1000) & " seconds")
                lOut.AppendLine(vbTab & "Max retry period: " & CInt(lSysInfo.MessagingConfig.RetryPeriodMs / 1000) & " seconds")
                lOut.AppendLine(vbTab & "Max Failures: " & lSysInfo.MessagingConfig.MaxFailures)


                lOut.AppendLine()

                Dim lSchedulerUser As String = ""
                ' The scheduler account is shown by full name when it is in the session's user
                ' cache, otherwise by its raw user ID.
                If Globals.gzSession.Cache.Users.Exists(lSysInfo.SchedulerConfig.Userid) Then
                    lSchedulerUser = Globals.gzSession.Cache.Users.Item(lSysInfo.SchedulerConfig.Userid).FullName
                Else
                    lSchedulerUser = lSysInfo.SchedulerConfig.Userid
                End If

                lOut.AppendLine("Scheduling Information:")
                lOut.AppendLine(vbTab & "Status: " & lSysInfo.SchedulerStatus.ToString)
                lOut.AppendLine(vbTab & "Scheduler Userid: " & lSchedulerUser)
                lOut.AppendLine(vbTab & "Poll Period: " & CInt(lSysInfo.SchedulerConfig.SleepPeriodMs / 1000) & " seconds")
                lOut.AppendLine(vbTab & "Log File: " & lSysInfo.SchedulerConfig.LogFilePath)

                lOut.AppendLine()
                lOut.AppendLine(DELIM_FULL)
                lOut.AppendLine("Log Information:")
                lOut.AppendLine()

                lOut.AppendLine("Index Manager Recent Log History:")
                lOut.AppendLine()
                lOut.AppendLine(lSysInfo.IndexingManagerLogRecentHistory)

                lOut.AppendLine(DELIM_HALF)

                lOut.AppendLine("Index Manager Recent Email Log History")
                lOut.AppendLine()
                lOut.AppendLine(lSysInfo.IndexingManagerEmailLogRecentHistory)

                lOut.AppendLine(DELIM_HALF)

                lOut.AppendLine("Scheduling Manager Recent Log History")
                lOut.AppendLine()
                lOut.AppendLine(lSysInfo.SchedulerLogRecentHistory)
                lOut.AppendLine()

                ' Uses the same condition as the earlier reporting database block. The null check
                ' is repeated because that block is skipped when the session has no WeltavelDb.
                If lzCimDB IsNot Nothing AndAlso lzCimDB.IsReportingDbEnabled AndAlso lzCimDB.ReportingDb IsNot Nothing Then
                    lOut.AppendLine(DELIM_HALF)

                    lOut.AppendLine("Reporting DB Manager Recent Log History")
                    lOut.AppendLine()
                    lOut.AppendLine(lSysInfo.ReportingManagerLogRecentHistory)
                    lOut.AppendLine()
                End If

                Return lOut.ToString
            End If

        Catch ex As Exception
            ' Partial text built before the exception is discarded, and the caller caches this
            ' message instead.
            Return "Unable to collect detailed system information:" & vbCrLf & ex.ToString & vbCrLf
        End Try

    End Function

End Class
