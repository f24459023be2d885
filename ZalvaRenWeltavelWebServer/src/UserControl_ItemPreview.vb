' A collapsible web panel that shows a read-only HTML preview of one item. DisplayItem records an
' id, and PreviewItem fetches the item through the session and renders it with GetPreviewHtml,
' either at once or when the panel is next expanded. GetPreviewHtml walks the item type's form
' sections, formatting values through GetFieldValue, GetLinkedItemList, GetLinkFields and
' ListOfKVPToSortedString, then wraps the table in an HTML template. Every clickable element
' carries a link string whose prefix PreviewHtml_LinkClick decodes to open the item, download an
' attachment, go back, or preview a linked item. Items left behind by link navigation are kept on
' a stack, which is reset when a preview starts from DisplayItem or expansion.
Imports ZalvaRen.Weltavel
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI
Imports ZalvaRen.Wasp

Imports ZalvaRen.Utilities


Public Class UserControl_ItemPreview
    Inherits WebPanel

    ''' <summary>
    ''' Id waiting to be previewed. PreviewItem only acts on values starting with "CI", so the empty
    ''' default and non-item link targets are ignored.
    ''' </summary>
    Private mItemIdToPreview As String = ""
    ''' <summary>
    ''' Object currently rendered. PreviewItem compares against it to skip refetching, and link
    ''' navigation pushes it onto mHistory.
    ''' </summary>
    Private mCurrentItem As CIObject
    ''' <summary>
    ''' Items to return to with the "Previous Item" link, most recent on top. PreviewItem(True)
    ''' replaces it with an empty stack.
    ''' </summary>
    Private mHistory As New Stack(Of CIObject)

    ''' <summary>
    ''' Link targets built here are decoded by prefix in PreviewHtml_LinkClick; any other target is
    ''' treated as an item id.
    ''' </summary>
    Private Const LINK_PREVIOUS = "PREVIOUS"
    Private Const LINK_OPEN_ITEM = "OPEN:"
    Private Const LINK_ATTACHMENT = "ATT:"

    ''' <summary>
    ''' Limits the History field to its newest 5 entries and every sorted list to its first 20, each
    ''' with a trailing note when cut.
    ''' </summary>
    Public Const MAX_HISTORY_ENTRIES = 5
    Public Const MAX_LIST_LENGTH = 20


    Private WithEvents PreviewHtml As WebHtmlArea
    Private WithEvents NothingSelectedLabel As WebToolbar


    ''' <summary>
    ''' The vertical layout stacks the "nothing selected" toolbar above the HTML area.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.Vbox)
        InitializeComponent()
    End Sub


    Private Sub InitializeComponent()
        IconCls = "x-fa fa-eye"
        Scrollable = True

        NothingSelectedLabel = New WebToolbar(BrowserWindow, LayoutType.Center)
        NothingSelectedLabel.UI = "toolbar-info"
        NothingSelectedLabel.Title = "Select an item to preview"
        NothingSelectedLabel.Height = Height.Absolute(100)
        Controls.Add(NothingSelectedLabel)

        PreviewHtml = New WebHtmlArea(BrowserWindow, False)
        PreviewHtml.Padding = New Padding(4)
        PreviewHtml.TextSelectable = True
        PreviewHtml.AllowBrowserContextMenu = True
        Controls.Add(PreviewHtml)
    End Sub


    ''' <summary>
    ''' While the panel is collapsed only the id is stored; OnExpand renders it later, so hidden
    ''' panels make no fetch.
    ''' </summary>
    Public Sub DisplayItem(rItemId As String)
        mItemIdToPreview = rItemId
        If Not IsCollapsed Then PreviewItem()
    End Sub


    ''' <summary>
    ''' Shows caller-supplied HTML in place of an item. With the id cleared, any later PreviewItem
    ''' call, such as from OnExpand, returns without replacing this HTML, and the next DisplayItem
    ''' of any item refetches because mCurrentItem is Nothing.
    ''' </summary>
    Public Sub DisplayHtml(rHtml As String)
        PreviewHtml.Html = rHtml
        NothingSelectedLabel.Visible = False
        mItemIdToPreview = ""
        mCurrentItem = Nothing
        If IsCollapsed Then IsCollapsed = False
    End Sub


    Protected Overrides Sub OnExpand()
        PreviewItem()
    End Sub


    ''' <summary>
    ''' Entry point for DisplayItem and OnExpand: a fresh preview drops any back-navigation history.
    ''' </summary>
    Private Sub PreviewItem()
        PreviewItem(True)
    End Sub

    Private Sub PreviewItem(rClearHistory As Boolean)
        ' Skips ids that do not start with "CI", including the empty id left by DisplayHtml.
        If Not mItemIdToPreview.StartsWith("CI") Then Exit Sub
        ' Expanding again, or selecting the item already shown, keeps the current page and history
        ' without another fetch.
        If (Not mCurrentItem Is Nothing) AndAlso (mCurrentItem.ObjectID = mItemIdToPreview) Then Exit Sub

        Dim lItem As CIObject = Nothing
        Dim lError As New ErrorInfo()
        Dim lResult As Integer = gzSession.GetCI(mItemIdToPreview, lItem, lError, ge_CIDetail.AttributesAndLinks, False, Globals.IsHideItemsInFinalState, Nothing)
        ' Any positive result shows the error; results 1 to 4 still render whatever item came
        ' back, while larger results stop here, leaving the previous page and history untouched.
        If lResult > 0 Then
            Form_ErrorDisplay.DisplayModal(BrowserWindow, lError)
        End If

        If lResult > 4 Then Exit Sub

        ' Cleared only after a successful fetch, so a failed fetch keeps the old history.
        If rClearHistory Then mHistory = New Stack(Of CIObject)

        PreviewHtml.Html = GetPreviewHtml(lItem)
        NothingSelectedLabel.Visible = False
        mCurrentItem = lItem
    End Sub


    ''' <summary>
    ''' Builds the full preview page. Labels are HTML-encoded here, but values are inserted as
    ''' returned because GetFieldValue and GetLinkedItemList already produce HTML.
    ''' </summary>
    Private Function GetPreviewHtml(rItem As CIObject) As String
        Dim lItemType As ItemType = gzSession.Cache.CITypes(rItem.CIType)

        Dim lFields As FieldDefCollection = lItemType.CIFields
        Dim lDISPLAYITEMs As FormDisplayItemCollection = lItemType.CIDisplayItems
        Dim lSECTIONs As FormSectionCollection = lItemType.CISections

        ' Version objects have their own field, display item and section definitions on the same
        ' item type.
        If rItem.ObjType = CIObject.CIObjectType.CIVersion Then
            lFields = lItemType.CIVFields
            lDISPLAYITEMs = lItemType.CIVDisplayItems
            lSECTIONs = lItemType.CIVSections
        End If

        Dim lHtml As New Text.StringBuilder

        ' After the "Previous" link pops the stack, this count decides whether a further "Previous
        ' Item" link is offered.
        If mHistory.Count > 0 Then
            lHtml.Append(PreviewHtml.CreateLink("Previous Item", LINK_PREVIOUS, "", "", ""))
            lHtml.Append("<BR>")
        End If

        lHtml.Append($"<table class='ItemPreview-Title'><tr><td>{PreviewHtml.CreateLink(Globals.GetColouredObjectSpec(rItem.ToString(), DisplayMode.Display), LINK_OPEN_ITEM & rItem.ObjectID, "ItemPreview-Title", "", "Fetching item...")}</td></tr></table>")
        lHtml.Append("<table class='ItemPreview'>")
        For Each lFORMSECTION As FormSection In lSECTIONs
            lHtml.Append($"<tr><td colspan=2 class='ItemPreview-SectionHeader'>{Net.WebUtility.HtmlEncode(lFORMSECTION.Name)}</td></tr>")

            ' Restarts at 1 in each section, so the 2nd, 4th, … rows of every section get the
            ' alternate-row class.
            Dim lRow As Integer = 1
            For Each lFormDisplayItem As FormDisplayItem In lDISPLAYITEMs.Find(lFORMSECTION.ID)
                If lFormDisplayItem.DisplaysACustomAction Then Continue For

                Dim lLabel As String = lFormDisplayItem.DisplayItemLabelTextOrLabelText
                Dim lValue As String = ""

                ' Display items that are not fields are treated as link sets; either kind missing
                ' on the item leaves an empty value cell.
                If lFormDisplayItem.DisplaysAField Then
                    If rItem.Fields.Exists(lFormDisplayItem.ObjectID) Then
                        lValue = GetFieldValue(lFields(lFormDisplayItem.ObjectID), lFormDisplayItem, rItem.Fields(lFormDisplayItem.ObjectID).Value)
                    End If

                ElseIf rItem.LinkSets.Exists(lFormDisplayItem.ObjectID) Then
                    lValue = GetLinkedItemList(rItem.LinkSets(lFormDisplayItem.ObjectID))
                End If

                lHtml.AppendLine($"<tr{If(lRow Mod 2 = 0, " class='ItemPreview-AlternateRow'", "")}><td class='ItemPreview-FieldHeader'>{Net.WebUtility.HtmlEncode(lLabel)}</td><td>{lValue}</td></tr>")
                lRow += 1
            Next
        Next
        lHtml.Append("</table>")

        Dim lReport = New HTMLReport("Item Display\ItemPreview_Template.htm", lHtml.ToString().ToHtmlWithLinks(), "")
        Return lReport.GenerateHtml()
    End Function


    ''' <summary>
    ''' Returns HTML for one value. Numeric formats convert only numeric text, e.g. "10" gives
    ''' "1010" for Binary and "A" for Hex; non-numeric text, and other types under those formats,
    ''' fall through to the final return unchanged.
    ''' </summary>
    Private Function GetFieldValue(rField As FieldDef, rFdi As FormDisplayItem, rValue As String) As String
        Select Case rField.Format
            Case FieldDef.FieldFormat.IntegerSeparator, FieldDef.FieldFormat.DisplayAsBinaryOrHex
                If IsNumeric(rValue) Then
                    Select Case rField.Type
                        Case FieldDef.FieldType.Binary
                            Return Convert.ToString(Convert.ToInt64(rValue), 2)
                        Case FieldDef.FieldType.Hex
                            Return Convert.ToInt64(rValue).ToString("X")
                        Case Else
                            Return rValue
                    End Select
                End If

            Case Else
                Select Case rField.Type
                    Case FieldDef.FieldType.CIReference
                        ' An empty reference has no item to look up or link to.
                        If rValue = "" Then Return ""
                        ' The link target is the raw referenced id, which PreviewHtml_LinkClick
                        ' handles in its fallback branch by pushing history and previewing that
                        ' item.
                        Return PreviewHtml.CreateLink(gzSession.Cache.ResolveObjectReferences(gzSession.Cache.GetGeneralObjectCache.GetObjectSpec(rValue).ToString()), rValue, "ItemPreview-Link", "", "")

                    Case FieldDef.FieldType.History
                        If rValue = "" Then Return ""

                        Dim lHistoryEntryList As New HistoryEntryList(rValue)

                        Dim lPreviewHtml As New Text.StringBuilder
                        ' Walks newest first. With 8 entries the index runs 7 down to 3, giving 5
                        ' entries; with 3 it runs 2 down to 0.
                        For lHistoryEntryIndex As Integer = lHistoryEntryList.Count - 1 To Math.Max(lHistoryEntryList.Count - MAX_HISTORY_ENTRIES, 0) Step -1
                            Dim lHistoryEntry As HistoryEntry = lHistoryEntryList(lHistoryEntryIndex)
                            If lPreviewHtml.Length > 0 Then lPreviewHtml.Append("<br>")

                            ' Timestamps are converted to the user's time zone before formatting.
                            Dim lTimestamp As Date = lHistoryEntry.GetOriginalTimestamp(Utilities.Globals.GetUsersTimeZone())
                            lPreviewHtml.Append($"<b>{Net.WebUtility.HtmlEncode(lHistoryEntry.OriginalUserName)}</b> {lTimestamp.ToString("dd MMM yyyy HH:mm")}<br>")

                            If lHistoryEntry.EditedTimestamp.IsNotNull Then
                                Dim lEditedTimestamp As Date = lHistoryEntry.GetEditedTimestamp(Utilities.Globals.GetUsersTimeZone())
                                lPreviewHtml.Append($"Edited: {Net.WebUtility.HtmlEncode(lHistoryEntry.EditedUserName)} {lEditedTimestamp.ToString("dd MMM yyyy HH:mm")}<br>")
                            End If

                            If lHistoryEntry.Text <> "" Then
                                ' Text is encoded before CR-LF becomes "<br>", so only the
                                ' inserted breaks act as markup.
                                lPreviewHtml.Append($"{Net.WebUtility.HtmlEncode(lHistoryEntry.Text).Replace(vbCrLf, "<br>")}<br>")
                            End If

                            If lHistoryEntry.Attachments.Count > 0 Then
                                lPreviewHtml.Append(GetAttachmentsList(lHistoryEntry.Attachments))
                                lPreviewHtml.Append("<br>")
                            End If
                        Next

                        If lHistoryEntryList.Count > MAX_HISTORY_ENTRIES Then
                            lPreviewHtml.Append($"<br>...only last {MAX_HISTORY_ENTRIES} entries shown<br>")
                        End If

                        Return lPreviewHtml.ToString()

                    Case FieldDef.FieldType.Date
                        ' "d" and "g" are the .NET short date and short date-time patterns.
                        Return rFdi.GetFieldValueFormatted_Date(rValue, "d")

                    Case FieldDef.FieldType.DateTime
                        Return rFdi.GetFieldValueFormatted_DateTime(rValue, "g")

                    Case FieldDef.FieldType.Integer, FieldDef.FieldType.Float
                        Return rFdi.GetFormattedString(rField.Type, rValue, "", gzSession.Cache, 0, False)

                    Case FieldDef.FieldType.FileAttachments
                        Return GetAttachmentsList(New FileAttachmentCollection(New SerializedData(rValue)))

                    Case Else
                        ' Encoding happens before the formatter, and line breaks become "<BR>" so
                        ' multi-line text keeps its shape.
                        Return rFdi.GetFormattedString(rField.Type, Net.WebUtility.HtmlEncode(rValue).Replace(vbCrLf, "<BR>"), "", gzSession.Cache, 0, False)
                End Select
        End Select

        Return rValue
    End Function


    ''' <summary>
    ''' Lists linked items sorted by display text, adding each link's own fields when its link type
    ''' has more fields than the $ROOT link.
    ''' </summary>
    Private Function GetLinkedItemList(rLinkset As LinkSet) As String
        ' Despite the local names, lRootLink holds this link set's own link type and lLink the
        ' $ROOT link; passed in that order, GetLinkFields receives the own type as rLink and $ROOT
        ' as rRootLink.
        Dim lRootLink As Link = gzSession.Cache.Links.GetInheritedLink(gzSession.Cache.ValidLinks(rLinkset.ValidLinkKey.Id).LinkObjectID)
        Dim lLink As Link = gzSession.Cache.Links("LNK:$ROOT")

        Dim lItemList As New List(Of KeyValuePair(Of String, String))
        For Each lLinkedItem As CILinkData In rLinkset.CILinks
            Dim lItemSpec As ObjectSpec = gzSession.Cache.GetGeneralObjectCache.GetObjectSpec(lLinkedItem.CILink.TargetObjectID)
            Dim lDisplay As String = gzSession.Cache.ResolveObjectReferences(lItemSpec.ToString())
            Dim lListItemHtml As String = PreviewHtml.CreateLink(lDisplay, lItemSpec.ObjectID, "ItemPreview-Link", "", "")

            ' If the link has fields in the CI_LINKS table (other than just FromObjectID/ToObjectID) then show them:
            If lRootLink.Fields.Count > lLink.Fields.Count Then
                lListItemHtml &= "<BR>" & GetLinkFields(lLinkedItem.CILink, lRootLink, lLink)
            End If

            lItemList.Add(New KeyValuePair(Of String, String)(lDisplay, lListItemHtml))
        Next

        Return ListOfKVPToSortedString(lItemList)
    End Function


    Private Function GetAttachmentsList(rAttachments As FileAttachmentCollection) As String
        Dim lList As New List(Of KeyValuePair(Of String, String))
        For Each lAttachment As FileAttachmentsEntry In rAttachments
            Dim lItemLibraryId As String = lAttachment.ItemLibraryID
            ' Strips the "FIL:" prefix so the download receives the bare library id.
            If lItemLibraryId.StartsWith("FIL:") Then lItemLibraryId = lItemLibraryId.Substring(4)

            ' The target packs "ATT:", the id, "|" and the file name; PreviewHtml_LinkClick splits
            ' on "|" and passes the first two parts to the download.
            Dim lHtml = PreviewHtml.CreateLink($"<img src='{Net.WebUtility.HtmlEncode(FileManagement.GetFileExtensionIconUrl(lAttachment.Name))}' />&nbsp;&nbsp;{Net.WebUtility.HtmlEncode(lAttachment.Name)}", $"{LINK_ATTACHMENT}{lItemLibraryId}|{lAttachment.Name}", "ItemPreview-Attachment", "", "")
            lList.Add(New KeyValuePair(Of String, String)(lAttachment.Name, lHtml))
        Next

        Return ListOfKVPToSortedString(lList)
    End Function


    ''' <summary>
    ''' Sorts by key and joins the HTML values with blank lines. With 25 items, indices 0 to 19 are
    ''' shown, each followed by a separator because more items remain, then the "only first 20"
    ''' note; an empty list gives "".
    ''' </summary>
    Private Function ListOfKVPToSortedString(rList As List(Of KeyValuePair(Of String, String))) As String
        Dim lSortedList = From lItem In rList Order By lItem.Key
        Dim lHtml As New Text.StringBuilder

        For lIndex As Integer = 0 To Math.Min(MAX_LIST_LENGTH, lSortedList.Count) - 1
            lHtml.Append(lSortedList(lIndex).Value)
            If lIndex < lSortedList.Count - 1 Then lHtml.Append("<BR><BR>")
        Next

        If lSortedList.Count > MAX_LIST_LENGTH Then
            lHtml.Append($"... only first {MAX_LIST_LENGTH} shown")
        End If

        Return lHtml.ToString()
    End Function


    ''' <summary>
    ''' Shows fields of one link, skipping display items that the $ROOT link also defines so only
    ''' fields specific to this link type appear.
    ''' </summary>
    Private Function GetLinkFields(rCiLink As CILink, rLink As Link, rRootLink As Link) As String
        Dim lHtml As New Text.StringBuilder

        lHtml.Append("<table class='ItemPreview-LinkFields'>")
        For Each lSection As FormSection In rLink.Sections
            For Each lFormDisplayItem As FormDisplayItem In rLink.DisplayItems.Find(lSection.ID)
                If rRootLink.DisplayItems.Exists(lFormDisplayItem.ObjectID) Then Continue For
                If lFormDisplayItem.DisplaysACustomAction Then Continue For

                Dim lLabel As String = lFormDisplayItem.DisplayItemLabelTextOrLabelText
                Dim lValue As String = ""

                If rCiLink.Fields.Exists(lFormDisplayItem.ObjectID) Then
                    lValue = GetFieldValue(rLink.Fields(lFormDisplayItem.ObjectID), lFormDisplayItem, rCiLink.Fields(lFormDisplayItem.ObjectID).Value)
                End If

                lHtml.AppendLine($"<tr><td class='ItemPreview-FieldHeader'>{Net.WebUtility.HtmlEncode(lLabel)}</td><td>{lValue}</td></tr>")
            Next
        Next
        lHtml.Append("</table>")

        Return lHtml.ToString()
    End Function


    Private Sub PreviewHtml_LinkClick(sender As Object, e As LinkClickedEventArgs) Handles PreviewHtml.LinkClick
        Try
            ' Prefixes are checked before the fallback, which treats any other target as an item
            ' id.
            If e.Link.StartsWith(LINK_OPEN_ITEM) Then
                ' Opens the item on the desktop rather than inside this panel.
                Globals.GetDesktop(BrowserWindow).DisplayItem(e.Link.Substring(LINK_OPEN_ITEM.Length))

            ElseIf e.Link = LINK_PREVIOUS Then
                ' Re-renders the stored object rather than refetching it, so it shows the data as
                ' fetched earlier.
                Dim lItem As CIObject = mHistory.Pop()
                PreviewHtml.Html = GetPreviewHtml(lItem)
                mCurrentItem = lItem
                mItemIdToPreview = lItem.ObjectID

            ElseIf e.Link.StartsWith(LINK_ATTACHMENT) Then
                Dim lParts As String() = e.Link.Substring(LINK_ATTACHMENT.Length).Split("|"c)
                BrowserWindow.DownloadFile("IL", lParts(0), lParts(1), True)

            Else
                ' The item being left is pushed before navigating, and PreviewItem(False) keeps
                ' the stack.
                mHistory.Push(mCurrentItem)
                mItemIdToPreview = e.Link
                PreviewItem(False)
            End If

        Catch ex As Exception
            ' Any exception from a branch, such as a failed download, is shown as a modal error
            ' instead of escaping the event handler.
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub


End Class
