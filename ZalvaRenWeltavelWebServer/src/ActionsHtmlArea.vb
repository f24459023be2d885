''' <summary>
''' Renders the change history of an object as an HTML table. It starts either from one activity id,
''' which is queried from the transaction log, or from an activity collection already loaded plus
''' the id of the object the history is viewed from. Activities and their actions are walked in
''' reverse collection order. Each action gets a header row with its local time, its user and a
''' description from GetActionText, followed by rows of old and new field values formatted by
''' GetFormattedFieldValue. Descriptions embed "SHOW:" and "HISTORY:" links from the Get...Link
''' helpers, and clicks on them return through the LinkClick handler, which opens the object or its
''' history. The finished table is merged into a report template and assigned to Html.
''' </summary>
Public Class ActionsHtmlArea
    Inherits Wasp.WebHtmlArea

    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow, False)
    End Sub
    ''' <summary>
    ''' Looks up a single activity by id, then hands over to the two-argument overload, using that
    ''' activity's primary object as the viewing context.
    ''' </summary>
    Public Sub Initialise(ByVal rActivityId As String)

        'This is used to get an activity when needed for populating the UI, it should have no other purpose
        Dim _zQueryCondition As New Common.QueryCondition("FLD:A$ACVID", Common.QueryCondition.QueryOperator.eqEqualTo, rActivityId)
        Dim _zActivityQuery As New Common.TransactionLogQuery(True, _zQueryCondition)
        Dim _zActivities As Common.ActivityCollection = Nothing
        Dim _zEI As New Common.ErrorInfo
        ' Any error code above zero is shown to the user. Codes 1 to 4 are treated as non-fatal
        ' and rendering goes on with whatever collection came back, while codes of 5 or more blank
        ' the area and stop.
        Dim _intError As Integer = gzSession.QueryTransactionLog(_zActivityQuery, _zActivities, _zEI)
        If _intError > 0 Then
            Call Form_ErrorDisplay.DisplayModal(BrowserWindow, _zEI)
            If _intError > 4 Then
                Me.Html = ""
                Exit Sub
            End If
        End If

        ' The collection is indexed here by the activity id string itself, and the whole returned
        ' collection is then rendered, not just that one activity.
        Initialise(_zActivities(rActivityId).PrimaryObjectID, _zActivities)
    End Sub

    ''' <summary>
    ''' Builds the history table for rActivities as seen from rPrimaryObject. The context id only
    ''' changes how GetActionText words each action; for example, a link action reads differently
    ''' depending on which of its ends is being viewed.
    ''' </summary>
    Public Sub Initialise(ByVal rPrimaryObject As String, ByVal rActivities As Common.ActivityCollection)

        Dim _sbText As New Text.StringBuilder
        _sbText.Append("<table>")
        ' Activities are 1-based and walked from last to first. Actions inside each activity are
        ' 0-based and are also walked backwards, so the last recorded entries end up at the top of
        ' the table.
        For _intActivityIndex As Integer = rActivities.Count To 1 Step -1

            Dim _zActivity As Common.Activity = rActivities(_intActivityIndex)
            ' The user name is resolved and HTML-encoded once per activity, because every action
            ' in that activity shares the same user.
            Dim _strUsername As String = Net.WebUtility.HtmlEncode(gzSession.Cache.ToString(_zActivity.UserObjectID))
            For _intActionIndex As Integer = _zActivity.Actions.Count - 1 To 0 Step -1
                Dim _zActionDetailString As String
                Dim _zAction As Common.Action = _zActivity.Actions(_intActionIndex)
                ' The text from GetActionText already holds markup and encoded object names, and
                ' ResolveObjectReferences is then run over that whole HTML string.
                _zActionDetailString = gzSession.Cache.ResolveObjectReferences(GetActionText(_zAction, rPrimaryObject))

                ' The header row shows the action time converted to the user's time zone, the
                ' encoded user name, and the description spanning the last two columns.
                _sbText.Append(String.Format("<tr><td class=HistoryHeader>{0}</td><td Class=HistoryHeader>{1}</td><td colspan=2 Class=HistoryHeader>{2}</td>",
                                          TimeZoneInfo.ConvertTime(_zAction.DateTime, ZalvaRen.Utilities.Globals.GetUsersTimeZone()).ToString("dd MMM yyyy HH:mm"), _strUsername, _zActionDetailString))
                ' An empty row acts as a spacer between the header and the field rows.
                _sbText.Append("<tr></tr>")

                ' For AddLink and AddUnlink the first five field actions are skipped; every other
                ' type shows all of its fields. For example, an AddLink with 7 field actions
                ' displays only indices 5 and 6.
                Dim _intFieldStart As Integer = 0
                Select Case _zAction.Type
                    Case Common.Action.ActionType.AddLink
                        _intFieldStart = 5
                    Case Common.Action.ActionType.AddUnlink
                        _intFieldStart = 5
                End Select

                For _intFieldIndex As Integer = _intFieldStart To _zAction.FieldActions.Count - 1
                    ' A field whose old and new values are both empty produces no row at all.
                    If _zAction.FieldActions.Item(_intFieldIndex).OldValue = "" AndAlso _zAction.FieldActions.Item(_intFieldIndex).NewValue = "" Then Continue For

                    Dim _strOldValue As String = GetFormattedFieldValue(_zAction.FieldActions.Item(_intFieldIndex).OldValue)
                    Dim _strNewValue As String = GetFormattedFieldValue(_zAction.FieldActions.Item(_intFieldIndex).NewValue)
                    ' With an old value, the field name sits beside the deleted value, and any new
                    ' value follows on a second row with an empty name cell. Otherwise a single
                    ' row pairs the name with the added value, which is then non-empty because
                    ' both values were not empty.
                    If _strOldValue <> "" Then
                        ' Only the field name is encoded here; the values have already been
                        ' encoded or formatted by GetFormattedFieldValue.
                        _sbText.Append(String.Format("<tr><td></td><td></td><td Class=HistoryFieldName>{0}</td><td class=HistoryDeletedValue>{1}</td></tr>",
                                                  Net.WebUtility.HtmlEncode(_zAction.FieldActions.Item(_intFieldIndex).FieldName), _strOldValue))
                        If _strNewValue <> "" Then _sbText.Append(String.Format("<tr><td></td><td></td><td></td><td class=HistoryAddedValue>{0}</td></tr>",
                                                                             _strNewValue))
                    Else
                        _sbText.Append(String.Format("<tr><td></td><td></td><td class=HistoryFieldName>{0}</td><td class=HistoryAddedValue>{1}</td></tr>",
                                                  Net.WebUtility.HtmlEncode(_zAction.FieldActions.Item(_intFieldIndex).FieldName), _strNewValue))
                    End If
                Next
                _sbText.Append("<tr></tr>")
            Next
        Next

        _sbText.Append("</table>")
        ' The table is passed to HTMLReport together with the history template path, and the
        ' generated page replaces the area's current content.
        Dim _zHTMLReport = New HTMLReport("History\History_Template.htm", _sbText.ToString, "")
        Me.Html = _zHTMLReport.GenerateHtml

    End Sub

    ''' <summary>
    ''' Turns a stored field value into display HTML. A value of 16 or 19 characters with '-' at
    ''' positions 4 and 7, a space at 10 and ':' at 13 is parsed as a WeltavelDateTime, converted to
    ''' the user's time zone and shown in general format with " (local)". A 10-character value with
    ''' dashes at 4 and 7 becomes a short date. Any other value, or one that fails to parse, is
    ''' HTML-encoded as text.
    ''' </summary>
    Private Function GetFormattedFieldValue(rawValue As String) As String
        ' Empty stays empty, so the caller can test for "" when deciding which rows to emit.
        If rawValue = "" Then Return ""
        If rawValue.Length = 16 OrElse rawValue.Length = 19 Then
            If rawValue(4) = "-"c AndAlso rawValue(7) = "-"c AndAlso rawValue(10) = " "c AndAlso rawValue(13) = ":"c Then
                ' A parse or conversion failure falls through to the plain-text encoding below
                ' instead of raising.
                Try
                    Return TimeZoneInfo.ConvertTime(New Common.WeltavelDateTime(rawValue).ToDateAndTime(), ZalvaRen.Utilities.Globals.GetUsersTimeZone()).ToString("G") & " (local)"
                Catch ex As Exception
                    'do nothing
                End Try
            End If
        End If
        If rawValue.Length = 10 Then
            If rawValue(4) = "-"c AndAlso rawValue(7) = "-"c Then
                Try
                    Return New Common.WeltavelDate(rawValue).ToDate().ToString("d")
                Catch ex As Exception
                    'do nothing
                End Try
            End If
        End If
        ' Encoding happens before CRLF is replaced, so the inserted <br/> tags are not escaped
        ' themselves.
        Return Net.WebUtility.HtmlEncode(rawValue).Replace(vbCrLf, "<br/>")
    End Function

    ''' <summary>
    ''' Handles the links built by the Get...Link helpers. The "SHOW:" prefix opens the object whose
    ''' id follows it, and "HISTORY:" opens that object's history; any other link is ignored.
    ''' Exceptions go to a modal error display rather than propagating.
    ''' </summary>
    Private Sub HistoryBrowser_LinkClicked(ByVal sender As Object, ByVal e As Wasp.LinkClickedEventArgs) Handles MyBase.LinkClick

        Try
            If e.Link.StartsWith("SHOW:") Then
                ' Stripping the prefix leaves the bare object id; for example, "SHOW:CI123" passes
                ' "CI123".
                Call WeltavelCommonFunctions.DisplayWeltavelObject(BrowserWindow, e.Link.Substring("SHOW:".Length))
            ElseIf e.Link.StartsWith("HISTORY:") Then
                Call GetDesktop(BrowserWindow).DisplayHistory(e.Link.Substring("HISTORY:".Length))
            End If
        Catch ex As Exception
            Call Form_ErrorDisplay.DisplayModal(BrowserWindow, Common.WeltavelError.CIM001(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Builds the HTML description of one action. The wording depends on which of the action's ids
    ''' (primary, secondary 1 or secondary 2) matches the context id, compared case-insensitively.
    ''' For Assign, Unassign and the permission types, a context matching none of the three ids
    ''' falls through to the final empty return.
    ''' </summary>
    Public Function GetActionText(rAction As Common.Action, rstrContextObjID As String) As String

        Select Case rAction.Type
            Case Common.Action.ActionType.AddLink, Common.Action.ActionType.DeleteLink, Common.Action.ActionType.AddUnlink

                ' Case expressions are tested in order and the first match wins. If the context
                ' equals both the primary and a secondary id, the primary wording is used.
                Select Case rstrContextObjID.ToUpper
                    Case rAction.PrimaryObjectID.ToUpper
                        'Action was taken to add/remove/addunlink link to/from current object
                        If rAction.Type = Common.Action.ActionType.AddLink Then
                            Return String.Format("<b>Create link</b> {0} {1} {2}</a>",
                                                 GetSecondary1Link(rAction),
                                                 EncodeObjectText(rAction.PrimaryObjectSpec.Split("/"c)(0).Trim), GetSecondary2Link(rAction))
                        End If
                        ' Seen from the primary object, DeleteLink and AddUnlink return only the
                        ' plain type name, with no bold and no links.
                        Return Common.Action.ToString(rAction.Type) 'Delete link / AddUnlink

                    Case rAction.SecondaryObjectID1.ToUpper
                        'Action was taken to add/remove/addunlink link from secondary object 2 to current object
                        Return String.Format("<b>{0}</b> {1} {2}",
                                             Common.Action.ToString(rAction.Type),
                                             EncodeObjectText(rAction.PrimaryObjectSpec.Split("/"c)(0).Trim), GetSecondary2Link(rAction))

                    Case rAction.SecondaryObjectID2.ToUpper
                        'Action was taken to add/remove/addunlink link from secondary object 1 to current object
                        Return String.Format("<b>{0}</b> {1} {2}",
                                             Common.Action.ToString(rAction.Type),
                                             EncodeObjectText(rAction.PrimaryObjectSpec.Split("/"c)(1).Trim), GetSecondary1Link(rAction))

                    ' When the context matches none of the ids, both ends and the linked object
                    ' are spelled out in full.
                    Case Else
                        Return String.Format("<b>{0}</b> {1} {2} {3}",
                                             Common.Action.ToString(rAction.Type),
                                             GetSecondary1Link(rAction),
                                             EncodeObjectText(rAction.PrimaryObjectSpec.Split("/"c)(0).Trim), GetSecondary2Link(rAction))

                End Select
            ' Assign and Unassign describe a role between the primary, the group in secondary 1
            ' and the role in secondary 2, linking the two ids other than the context.
            Case Common.Action.ActionType.Assign
                Select Case rstrContextObjID.ToUpper
                    Case rAction.PrimaryObjectID.ToUpper
                        'Action was taken to assign user to group
                        Return String.Format("<b>Assign</b> {0} role on group {1}", GetSecondary2Link(rAction), GetSecondary1Link(rAction))

                    Case rAction.SecondaryObjectID1.ToUpper
                        'Action was taken to assign user to group
                        Return String.Format("<b>Assign</b> {0} role to {1}", GetSecondary2Link(rAction), GetPrimaryLink(rAction))

                    Case rAction.SecondaryObjectID2.ToUpper
                        Return String.Format("<b>Assign</b> role to {0} on group {1}", GetPrimaryLink(rAction), GetSecondary1Link(rAction))
                End Select
            Case Common.Action.ActionType.Unassign
                Select Case rstrContextObjID.ToUpper
                    Case rAction.PrimaryObjectID.ToUpper
                        Return String.Format("<b>Remove</b> {0} role on group {1}", GetSecondary2Link(rAction), GetSecondary1Link(rAction))

                    Case rAction.SecondaryObjectID1.ToUpper
                        Return String.Format("<b>Remove</b> {0} role from {1}", GetSecondary2Link(rAction), EncodeObjectText(rAction.PrimaryObjectSpec))

                    Case rAction.SecondaryObjectID2.ToUpper
                        'Action was taken to remove group membership
                        Return String.Format("<b>Remove</b> role from {0} on group {1}", EncodeObjectText(rAction.PrimaryObjectSpec), GetSecondary1Link(rAction))

                End Select
            Case Common.Action.ActionType.AuthorisePermission, Common.Action.ActionType.DeauthorisePermission

                ' The permissee comes from secondary 1: "GRP:" reads as a group and "FLD:" as a
                ' group field, while an empty id means any group. Any other prefix leaves the text
                ' empty.
                Dim _strListPermissee As String = ""
                If rAction.SecondaryObjectID1 <> "" Then
                    If rAction.SecondaryObjectID1.StartsWith("GRP:") Then
                        _strListPermissee = "Group " & GetSecondary1Link(rAction)
                    ElseIf rAction.SecondaryObjectID1.StartsWith("FLD:") Then
                        _strListPermissee = "Group field " & GetSecondary1Link(rAction)
                    End If
                Else
                    _strListPermissee = "any Group"
                End If

                Dim _strListItemPermission As String = ""
                ' The permitted item comes from secondary 2, using the prefixes "USR:", "ROL:" and
                ' "FLD:", with an empty id meaning any user.
                If rAction.SecondaryObjectID2 <> "" Then
                    If rAction.SecondaryObjectID2.StartsWith("USR:") Then
                        _strListItemPermission = "User " & GetSecondary2Link(rAction)
                    ElseIf rAction.SecondaryObjectID2.StartsWith("ROL:") Then
                        _strListItemPermission = "Role " & GetSecondary2Link(rAction)
                    ElseIf rAction.SecondaryObjectID2.StartsWith("FLD:") Then
                        _strListItemPermission = "User field " & GetSecondary2Link(rAction)
                    End If
                Else
                    _strListItemPermission = "any User"
                End If

                Dim _strSubjectPermission As String = ""
                ' The first field action named ACCESS, matched case-insensitively, supplies the
                ' subject as its encoded new value followed by its old value. Without one, the
                ' subject stays empty.
                For Each _zFA As Common.FieldAction In rAction.FieldActions
                    If _zFA.FieldName.ToUpper = "ACCESS" Then
                        _strSubjectPermission = String.Format("{0} {1}", Net.WebUtility.HtmlEncode(_zFA.NewValue), Net.WebUtility.HtmlEncode(_zFA.OldValue))
                        Exit For
                    End If
                Next

                If rAction.Type = Common.Action.ActionType.AuthorisePermission Then
                    Select Case rstrContextObjID.ToUpper
                        Case rAction.PrimaryObjectID.ToUpper
                            Return String.Format("<b>Permit</b> {0} access by {1} In {2}", _strSubjectPermission, _strListItemPermission, _strListPermissee)
                        Case rAction.SecondaryObjectID1.ToUpper
                            Return String.Format("<b>Permit</b> {0} access (for {1}) to {2}", _strSubjectPermission, _strListItemPermission, GetPrimaryLink(rAction))
                        Case rAction.SecondaryObjectID2.ToUpper
                            Return String.Format("<b>Permit</b> {0} access (for {1}) to {2}", _strSubjectPermission, _strListPermissee, GetPrimaryLink(rAction))
                    End Select
                Else
                    Select Case rstrContextObjID.ToUpper
                        Case rAction.PrimaryObjectID.ToUpper
                            Return String.Format("<b>Remove</b> {0} access by {1} in {2}", _strSubjectPermission, _strListItemPermission, _strListPermissee)
                        Case rAction.SecondaryObjectID1.ToUpper
                            Return String.Format("<b>Remove</b> {0} access (for {1}) from {2}", _strSubjectPermission, _strListItemPermission, GetPrimaryLink(rAction))
                        Case rAction.SecondaryObjectID2.ToUpper
                            Return String.Format("<b>Remove</b> {0} access (for {1}) from {2}", _strSubjectPermission, _strListPermissee, GetPrimaryLink(rAction))
                    End Select
                End If

            Case Else
                Return String.Format("<b>{0}</b>", Common.Action.ToString(rAction.Type))
        End Select
        ' This is reached only when a nested Select matched no id.
        Return ""

    End Function

    ''' <summary>
    ''' References are resolved before HTML encoding, so the resolved names are escaped too.
    ''' </summary>
    Private Function EncodeObjectText(ByVal rText As String) As String
        Return Net.WebUtility.HtmlEncode(gzSession.Cache.ResolveObjectReferences(rText))
    End Function

    ''' <summary>
    ''' Produces the bold encoded object spec followed by [open] and [history] links. Their "SHOW:"
    ''' and "HISTORY:" targets are handled by HistoryBrowser_LinkClicked, and the open link shows
    ''' "Fetching item..." while it loads. The two secondary helpers below follow the same pattern
    ''' for secondary ids 1 and 2.
    ''' </summary>
    Private Function GetPrimaryLink(ByVal rAction As Common.Action) As String
        Return String.Format("<b>{0}</b>&nbsp;{1}&nbsp;{2}", _
                             EncodeObjectText(rAction.PrimaryObjectSpec),
                             MyBase.CreateLink("[open]", "SHOW:" & rAction.PrimaryObjectID, "History", , "Fetching item..."),
                             MyBase.CreateLink("[history]", "HISTORY:" & rAction.PrimaryObjectID, "History"))
    End Function
    Private Function GetSecondary1Link(ByVal rAction As Common.Action) As String
        Return String.Format("<b>{0}</b>&nbsp;{1}&nbsp;{2}", _
                             EncodeObjectText(rAction.SecondaryObjectSpec1),
                             MyBase.CreateLink("[open]", "SHOW:" & rAction.SecondaryObjectID1, "History", , "Fetching item..."),
                             MyBase.CreateLink("[history]", "HISTORY:" & rAction.SecondaryObjectID1, "History"))
    End Function
    Private Function GetSecondary2Link(ByVal rAction As Common.Action) As String
        Return String.Format("<b>{0}</b>&nbsp;{1}&nbsp;{2}", _
                             EncodeObjectText(rAction.SecondaryObjectSpec2),
                             MyBase.CreateLink("[open]", "SHOW:" & rAction.SecondaryObjectID2, "History", , "Fetching item..."),
                             MyBase.CreateLink("[history]", "HISTORY:" & rAction.SecondaryObjectID2, "History"))
    End Function

End Class
