Option Strict On

Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.UI

''' <summary>
''' Runs a full-text search in a desktop tab and renders one page of hits at a time as HTML, with a
''' pager to move between pages. Initialise runs a search when it is given text. Search rewrites
''' keyword expressions such as Field(value) into index syntax through the nested resolver, then
''' DisplayPage(Integer) queries the session and hands the page to DisplayPage(IndexQueryPage) for
''' rendering. Clicks inside the results area come back through Results.LinkClick as pipe-separated
''' commands that page, open items or links, download attachments or preview them. Search must set
''' mResolvedQueryString and mintResultsPerPage before any page is shown, because paging reuses
''' them.
''' </summary>
Public Class TabPanel_FullTextSearch
	Inherits DesktopTabPanel

	Private mintPageNumber As Integer
	''' <summary>
	''' 1-based number of the page last rendered. The Previous and Next commands step from it, and
	''' it is set only after a query has not failed hard.
	''' </summary>
	Private mintCurrentPage As Integer
	Private mzHelperValues As SerializedData
	''' <summary>
	''' Trimmed text of the last search. It is used in the tab title, in the "nothing found" message
	''' and as input to the resolver.
	''' </summary>
	Private mSearchText As String
	''' <summary>
	''' Scope prefix that is placed before the search text when resolving, and that is appended as a
	''' second URL segment when not empty.
	''' </summary>
	Private mSearchWithin As String
	''' <summary>
	''' Resolved index query kept from the last Search, so changing page does not parse the text
	''' again.
	''' </summary>
	Private mResolvedQueryString As String
	''' <summary>
	''' Captured from the combo at search time, so a new selection affects paging only from the next
	''' Search onward.
	''' </summary>
	Private mintResultsPerPage As Integer

	Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, LayoutType.hbox, "/")

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	''' <summary>
	''' The tab is laid out as a left toolbar holding the header label, a centre panel with the
	''' search bar and a hidden results panel, and a collapsed "Syntax" helper panel on the right.
	''' </summary>
	Friend WithEvents Toolbar As WebToolbar
	Friend WithEvents HeaderLabel As WebHtmlArea
	Friend WithEvents SearchPanel As WebPanel
	Friend WithEvents SearchBar As WebToolbar
	Friend WithEvents SearchText As WebTextBox
	Friend WithEvents SearchButton As WebButton
	Friend WithEvents ResultsPerPage As WebComboBox
	Friend WithEvents ResultsPanel As WebPanel
	Friend WithEvents Results As WebHtmlArea
	Friend WithEvents HelperPanel As WebPanel
	Friend WithEvents HelperHtml As WebHtmlArea
	' Required for WebGUI support
	Private Sub InitializeComponent()
		' NOTE: The following procedure is required for the layout of WebControls
		' It can be modified using the layout editor.
		Me.Title = "New Search"
		Me.IconCls = "x-fa fa-search"
		Me.Toolbar = New WebToolbar(Me.BrowserWindow, LayoutType.vbox)
		Me.Toolbar.UI = "toolbar-tabpanels"
		Me.HeaderLabel = New WebHtmlArea(MyBase.BrowserWindow, False)
		Me.HeaderLabel.UserClass = "weltavel-header-label"
		Me.Toolbar.Controls.Add(Me.HeaderLabel)
		Me.Toolbar.Dock = DockArea.Left
		Me.Controls.Add(Me.Toolbar)
		Me.SearchPanel = New WebPanel(Me.BrowserWindow, LayoutType.vbox)
		Me.SearchPanel.Padding = New Padding(5)
		Me.SearchPanel.Flex = 1
		Me.SearchBar = New WebToolbar(Me.BrowserWindow, LayoutType.vbox)
		Me.SearchText = New WebTextBox(Me.BrowserWindow, WebTextBox.TextboxType.Standard)
		Me.SearchText.Flex = 1
		Me.SearchText.MaxWidth = Width.Absolute(400)
		Me.SearchBar.Controls.Add(Me.SearchText)
		Me.SearchButton = New WebButton(Me.BrowserWindow, Nothing)
		Me.SearchButton.Text = "Search"
		Me.SearchButton.Height = Height.Percentage(100)
		Me.SearchBar.Controls.Add(Me.SearchButton)
		Me.SearchText.EnterButton = Me.SearchButton
		Me.ResultsPerPage = New WebComboBox(Me.BrowserWindow, True)
		Me.ResultsPerPage.AddItem("10", "10 results/page", Nothing)
		Me.ResultsPerPage.AddItem("20", "20 results/page", Nothing)
		Me.ResultsPerPage.AddItem("50", "50 results/page", Nothing)
		Me.ResultsPerPage.AddItem("100", "100 results/page", Nothing)
		Me.ResultsPerPage.Select(Settings_GetString("FullTextQuery_ResultsPerPage", "10"))
		Me.ResultsPerPage.Margins = New Margin(0, 5)
		Me.ResultsPerPage.Dock = DockArea.Right
		Me.SearchBar.Controls.Add(Me.ResultsPerPage)
		Me.SearchPanel.Controls.Add(Me.SearchBar)
		Me.ResultsPanel = New WebPanel(Me.BrowserWindow, LayoutType.vbox)
		Me.ResultsPanel.Flex = 1
		Me.ResultsPanel.Width = Width.Percentage(100)
		Me.ResultsPanel.Title = "Search Results"
		Me.ResultsPanel.UI = "panel-section"
		Me.ResultsPanel.Border = True
		Me.ResultsPanel.Visible = False
		Me.ResultsPanel.BackColour = System.Drawing.Color.White
		Me.Results = New WebHtmlArea(Me.BrowserWindow, False)
		Me.Results.Padding = New Padding(5)
		Me.Results.Scrollable = True
		Me.Results.Width = Width.Percentage(100)
		Me.Results.Flex = 1
		Me.ResultsPanel.Controls.Add(Me.Results)
		Me.SearchPanel.Controls.Add(Me.ResultsPanel)
		Me.Controls.Add(Me.SearchPanel)
		Me.HelperPanel = New WebPanel(Me.BrowserWindow, LayoutType.vbox)
		Me.HelperPanel.IconCls = "weltavel-icon-dictionaryWhite"
		Me.HelperPanel.Dock = DockArea.Right
		Me.HelperPanel.IsCollapsible = CollapsibleDirection.Left
		Me.HelperPanel.UI = "panel-red"
		Me.HelperPanel.MaxWidth = Width.Absolute(500)
		Me.HelperPanel.Width = Width.Percentage(50)
		Me.HelperPanel.Title = "Syntax"
		Me.HelperPanel.IsCollapsed = True
		Me.HelperHtml = New WebHtmlArea(Me.BrowserWindow, False)
		Me.HelperHtml.Margins = New Margin(5)
		Me.HelperHtml.Width = Width.Percentage(100)
		Me.HelperHtml.Flex = 1
		Me.HelperHtml.Scrollable = True
		Me.HelperPanel.Controls.Add(Me.HelperHtml)
		Me.Controls.Add(Me.HelperPanel)
	End Sub

	''' <summary>
	''' Parts 1 and 2 of the URL carry the encoded search text and scope, matching the
	''' /search/{text}/{within} path that Search sets. They are decoded here before use.
	''' </summary>
	Public Shared Function GetInitialisedControl(rBrowserWindow As WebBrowserWindow, rUrl As UrlRequest) As TabPanel_FullTextSearch
		Dim lControl As New TabPanel_FullTextSearch(rBrowserWindow)
		lControl.Initialise(Net.WebUtility.UrlDecode(rUrl.GetPart(1)), Net.WebUtility.UrlDecode(rUrl.GetPart(2)))
		Return lControl
	End Function

	''' <summary>
	''' With the default empty text, the new tab just focuses the text box and runs no query.
	''' </summary>
	Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As WebBrowserWindow, Optional ByVal rSearchText As String = "", Optional ByVal rSearchWithin As String = "") As TabPanel_FullTextSearch
		Dim lControl As New TabPanel_FullTextSearch(rBrowserWindow)
		lControl.Initialise(rSearchText, rSearchWithin)
		Return lControl
	End Function

	''' <summary>
	''' Both arguments are trimmed, so passing Nothing throws. The syntax help is read from a file
	''' under the application's bin directory on every initialisation. If text is present, a search
	''' runs straight away; otherwise the text box takes focus.
	''' </summary>
	Private Sub Initialise(rSearchText As String, rSearchWithin As String)
		Me.SearchText.Text = rSearchText.Trim
		mSearchWithin = rSearchWithin.Trim

		If mSearchWithin = "" Then
			Me.HeaderLabel.Html = "Search"
		Else
			Me.HeaderLabel.Html = String.Format("Search within: {0}", System.Net.WebUtility.HtmlEncode(mSearchWithin))
		End If

		Me.HelperHtml.Html = System.IO.File.ReadAllText(IO.Path.Combine(Wasp.Globals.WebApp.BinDirectory, "Full Text Search\Full_Text_Search_Syntax.htm"))

		If Me.SearchText.Text = "" Then
			SearchText.Focus()
		Else
			Search()
		End If
	End Sub

	''' <summary>
	''' Enter in the text box also fires this, because the box's EnterButton is the search button.
	''' Any exception is shown as a modal error rather than escaping the event.
	''' </summary>
	Private Sub Search_Requested(sender As Object, e As System.EventArgs) Handles SearchButton.Clicked
		Try
			Search()
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' Text that is blank after trimming skips the query but still copies the current title into
	''' the tooltip.
	''' </summary>
	Private Sub Search()
		Dim lstrSearchText As String = Me.SearchText.Text.Trim

		If lstrSearchText <> "" Then
			Search(lstrSearchText)
		End If

		Me.TabTooltip = Me.Title
	End Sub

	''' <summary>
	''' The title and URL are updated before parsing. A query that fails to parse therefore still
	''' renames the tab and changes its URL, then stops without touching the results.
	''' </summary>
	Private Sub Search(ByVal rSearchText As String)

		mSearchText = rSearchText.Trim
		Me.Title = String.Format("Search: {0}", mSearchText)

		Dim lstrURL As String = String.Format("/search/{0}", WebBrowserWindow.EncodeUrlComponent(mSearchText))
		If mSearchWithin <> "" Then lstrURL = String.Format("{0}/{1}", lstrURL, WebBrowserWindow.EncodeUrlComponent(mSearchWithin))
		SetUrl(lstrURL)

		' An empty string here means the resolver failed and the user has already seen the parse
		' message.
		mResolvedQueryString = ResolveQueryString()
		If mResolvedQueryString = "" Then Exit Sub

		' The combo keys are "10", "20", "50" and "100", so CInt always gets a number.
		mintResultsPerPage = CInt(Me.ResultsPerPage.SelectedItem.Key)
		DisplayPage(1)
	End Sub

	''' <summary>
	''' The scope is placed before the text, so a TYPE(...) in the scope sets the resolver's item
	''' type before any field keywords in the text are looked up. An empty scope just leaves a
	''' leading space.
	''' </summary>
	Private Function ResolveQueryString() As String
		Dim lResolver As New FullTextSearchKeywordResolver(mSearchWithin & " " & mSearchText)

		Try
			Return lResolver.Resolve
		Catch lEx As FullTextSearchKeywordResolver.KeywordParseException
			MyBase.BrowserWindow.MsgBox("Invalid Query", String.Format("Could not parse query: {0}", lEx.Message))
			Return ""
		End Try
	End Function

	''' <summary>
	''' The offset is (page − 1) × per-page; for example, page 3 at 20 per page asks for 20 hits
	''' starting at offset 40. Error codes 1 to 4 show the error and still render whatever page came
	''' back, while codes above 4 stop before mintCurrentPage changes.
	''' </summary>
	Public Sub DisplayPage(ByVal rintPageNumber As Integer)
		Dim lzPage As IndexQueryPage = Nothing
		Dim lzErrorInfo As New ErrorInfo
		Dim lintErrorCode As Integer

		lintErrorCode = gzSession.QueryFullTextIndex(mResolvedQueryString, (rintPageNumber - 1) * mintResultsPerPage, mintResultsPerPage, lzPage, lzErrorInfo)
		If lintErrorCode > 0 Then
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lzErrorInfo)
			If lintErrorCode > 4 Then Exit Sub
		End If

		mintCurrentPage = rintPageNumber
		DisplayPage(lzPage)

		If lzPage IsNot Nothing Then Me.Results.Focus()
	End Sub

	''' <summary>
	''' A Nothing page renders the "did not match" message. Otherwise each result becomes its own
	''' table and a pager is appended when more than one page exists.
	''' </summary>
	Public Sub DisplayPage(ByVal rzPage As IndexQueryPage)
		Dim lstrHTML As New System.Text.StringBuilder
		Dim lintFirstIndex As Integer
		Dim lintLastIndex As Integer
		Dim lintPages As Integer

		If rzPage Is Nothing Then
			Me.ResultsPanel.Title = "Search Results: 0"

			lstrHTML.Append("<br><p class='NothingFound'>Your search - <strong>")
			lstrHTML.Append(System.Net.WebUtility.HtmlEncode(mSearchText))
			lstrHTML.Append("</strong> - did not match any items, links or attachments</p>")
		Else
			lintFirstIndex = (mintCurrentPage - 1) * mintResultsPerPage + 1
			' Hidden results count toward the range but are not rendered. For example, page 2 at
			' 10 per page with 8 shown and 2 hidden gives "11 to 20".
			lintLastIndex = (mintCurrentPage - 1) * mintResultsPerPage + rzPage.Results.Count + rzPage.HiddenResultsCount

			Me.ResultsPanel.Title = String.Format("Search Results: {0} to {1} of {2}", lintFirstIndex, lintLastIndex, rzPage.TotalHits())

			' Each new page starts scrolled to the top.
			Me.Results.ScrollTo(New System.Drawing.Point(0, 0))

			For Each lzResult As IndexQueryResult In rzPage.Results
				Dim lBuilder As New System.Text.StringBuilder
				Dim lstrResultDescription As String = ""
				Dim lstrID As String = ""
				Dim lzFieldDefs As FormDisplayItemCollection = Nothing
				Dim lzFields As FieldDefCollection
				Dim lstrPath As String = ""
				Dim lstrIconUrl As String = ""

				Select Case True
					Case TypeOf lzResult Is IndexQueryResult_Item
						Dim lzResultItem As IndexQueryResult_Item = CType(lzResult, IndexQueryResult_Item)

						lstrIconUrl = FileManagement.GetIconUrl("item.png")
						lstrID = lzResultItem.ObjectID
						Dim lzType As ItemType = gzSession.Cache.CITypes.Item(lzResultItem.ItemType)

						' Object IDs starting with "CIV" take their labels from the type's CIV
						' display items; all others use the CI ones.
						If lzResult.ObjectID.StartsWith("CIV") Then
							lzFieldDefs = lzType.CIVDisplayItems
							lzFields = lzType.CIVFields
						Else
							lzFieldDefs = lzType.CIDisplayItems
							lzFields = lzType.CIFields
						End If

						' Item path
						If lzResultItem.Path <> "" Then
							Dim lOutput As Common.Strings = New Common.Strings
							' The path is made of "||"-separated sections, each holding
							' "label|id". For "A|CI1||B|CI2||Self|CI3", the loop makes the crumbs
							' A / B and skips the final section, which is the item itself.
							Dim lPathSections() As String = Split(lzResultItem.Path, "||")

							' Stop before the last section because we don't want the Item being displayed
							For llngIndex As Integer = 0 To lPathSections.Length - 2
								Dim lKeyPair() As String = lPathSections(llngIndex).Split("|"c)
								' Each crumb links as "DISPLAY|id", which the LinkClick handler
								' routes by the id's prefix.
								lOutput.Add(Results.CreateLink(lKeyPair(0), "DISPLAY" & "|" & (lKeyPair(1)), "ItemPathCrumb", "Display Item", "Fetching item..."))
							Next
							lstrPath = "<TR><TD></TD><TD Class='ItemPath' colspan=2>" & lOutput.ToString("&nbsp;/&nbsp;") & "</TD></TR>"
						End If

						lstrResultDescription = Globals.GetColouredObjectSpec(lzResultItem.ObjectSpec, DisplayMode.Display)

					Case TypeOf lzResult Is IndexQueryResult_Link
						Dim lzResultLink As IndexQueryResult_Link = CType(lzResult, IndexQueryResult_Link)

						lstrIconUrl = FileManagement.GetIconUrl("link.png")
						lstrID = lzResultLink.ObjectID

						' The result's key is parsed to get the valid-link id and its direction.
						' The cached link definition then supplies the field labels and the verb
						' placed between source and target.
						Dim lzVLKEY As New ValidLinkKey(lzResultLink.ValidLinkKey)
						Dim lzValidLink As ValidLink = gzSession.Cache.ValidLinks.Item(lzVLKEY.Id)

						Dim lzLink As Link = gzSession.Cache.Links.Item(lzValidLink.LinkObjectID)
						lzFieldDefs = lzLink.DisplayItems
						lzFields = lzLink.Fields

						lstrResultDescription = Globals.GetColouredObjectSpec(lzResultLink.SourceItemObjectSpec, DisplayMode.Display)
						' A backward key reads with the link's backward text, so the sentence
						' still runs source, verb, target.
						If lzVLKEY.Direction = ValidLink.Direction.Backward Then
							lstrResultDescription &= " " & lzLink.BackwardText
						Else
							lstrResultDescription &= " " & lzLink.ForwardText
						End If
						lstrResultDescription &= " " & Globals.GetColouredObjectSpec(lzResultLink.TargetItemObjectSpec, DisplayMode.Display)

				End Select

				lBuilder.Append("<TABLE class='Result'>")

				lBuilder.Append("<TR>")
				lBuilder.Append(String.Format("<TD class='Icon'><IMG src='{0}'></IMG></TD>", lstrIconUrl))
				' The header links "DISPLAY|id", so a click opens the item or link.
				lBuilder.Append(String.Format("<TD class='ResultHeader' colspan=2>{0}</TD>", Results.CreateLink(lstrResultDescription, "DISPLAY|" & lstrID, "ResultHeader", "Display Item", "Fetching item...")))
				lBuilder.Append("</TD></TR>")
				If lstrPath <> "" Then lBuilder.Append(lstrPath)

				' Each matched field gets its own row. The label comes from the chosen display
				' items, or is the raw field ID when no label exists.
				For Each lFieldMatch As IndexQueryFieldMatch In lzResult.FieldMatches
					lBuilder.Append("<TR Class='ResultFields'>")
					lBuilder.Append("<TD></TD>")
					lBuilder.Append("<TD Class='ResultFieldName'>")
					lBuilder.Append(GetFieldLabel(lzFieldDefs, lFieldMatch.FieldID))

					' Field data - field heading first
					lBuilder.Append("<TD Class='ResultFragments'>")
					' Attachment matches expand into a nested table. The display name is
					' HTML-encoded, while fragments are appended as they arrive.
					If TypeOf lFieldMatch Is IndexQueryFieldMatchAttachment Then
						lBuilder.Append("<TABLE Class='AttachmentData' Width=100%>")
						For Each lzAttachmentMatch As IndexQueryAttachmentMatch In CType(lFieldMatch, IndexQueryFieldMatchAttachment).Matches
							lBuilder.Append("<TR Class='AttachmentName'>")
							lBuilder.Append("<TD Class='AttachmentName'>")
							lBuilder.Append(System.Net.WebUtility.HtmlEncode(lzAttachmentMatch.DisplayName))
							lBuilder.Append(String.Format("&nbsp;{0}", Results.CreateLink("[Preview]", "PREVIEW|" & lzAttachmentMatch.ILMID, "AttachmentPreview", "Display attachment preview (highlighting matches)", "")))
							' Open sends three parts, id and attachment name, which the LinkClick
							' handler needs to start the download.
							lBuilder.Append(String.Format("&nbsp;{0}", Results.CreateLink("[Open]", "DISPLAY|" & lzAttachmentMatch.ILMID & "|" & lzAttachmentMatch.AttachmentName, "AttachmentPreview", "Open original attachment (no highlighting)", "")))
							lBuilder.Append("</TD></TR>")
							If lzAttachmentMatch.Fragments <> "" Then
								lBuilder.Append(String.Format("<TR><TD Class='AttachmentFragments'>{0}</TD></TR>", lzAttachmentMatch.Fragments))
							End If
						Next
						lBuilder.Append("</TABLE>")
					Else
						' Rich-text fragments go through the cache's ToString conversion. If that
						' throws, the raw fragments are used instead, inside the same highlight
						' span.
						If FieldDef.GetFieldFormat(lFieldMatch.FieldID) = FieldDef.FieldFormat.RichText Then
							lBuilder.Append("<span class='highlight'>")
							Try
								lBuilder.Append(gzSession.Cache.ToString(CType(lFieldMatch, IndexQueryFieldMatchNonAttachment).Fragments))
							Catch ex As Exception
								lBuilder.Append(CType(lFieldMatch, IndexQueryFieldMatchNonAttachment).Fragments)
							End Try
							lBuilder.Append("</span>")
						Else
							lBuilder.Append(CType(lFieldMatch, IndexQueryFieldMatchNonAttachment).Fragments)
						End If
					End If

					lBuilder.Append("</TD></TR>")
				Next

				lBuilder.Append("</TABLE>")

				lstrHTML.Append(lBuilder)
			Next

			' VB's "/" divides as Double, so Ceiling works as intended: 45 hits at 10 per page
			' gives 4.5, which rounds up to 5 pages.
			lintPages = CInt(Math.Ceiling(rzPage.TotalHits / mintResultsPerPage))

			If lintPages > 1 Then
				Dim lintPageNumber As Integer
				Dim lintFromPageNumber As Integer
				Dim lintToPageNumber As Integer

				' Navigation bar:
				lstrHTML.Append("<TABLE Class='NavBar'>")
				lstrHTML.Append("<TR>")
				lstrHTML.Append("<TD Class='NavBar'>Result pages:&nbsp;")

				' The window runs from five pages back up to at least page 10, capped at the last
				' page. For example, page 3 of 30 shows 1 to 10, page 20 of 30 shows 15 to 25, and
				' page 2 of 7 shows 1 to 7.
				lintFromPageNumber = Math.Max(1, mintCurrentPage - 5)
				lintToPageNumber = Math.Min(Math.Max(10, mintCurrentPage + 5), lintPages)


				' First appears only when page 1 is outside the window, and Previous only when a
				' lower page exists.
				If lintFromPageNumber > 1 Then
					lstrHTML.Append(String.Format("{0}&nbsp;", Results.CreateLink("First", "PAGE|1", "NavBar", "", "")))
				End If
				If mintCurrentPage > 1 Then
					lstrHTML.Append(String.Format("{0}&nbsp;", Results.CreateLink("Previous", "PREVIOUS", "NavBar", "", "")))
				End If

				For lintPageNumber = lintFromPageNumber To lintToPageNumber
					If lintPageNumber = mintCurrentPage Then
						' The current page is coloured text rather than a link.
						lstrHTML.Append(String.Format("<font color='#E5584C'>{0}</font>&nbsp;", lintPageNumber))
					Else
						lstrHTML.Append(String.Format("{0}&nbsp;", Results.CreateLink(lintPageNumber.ToString, "PAGE|" & lintPageNumber, "NavBar", "", "")))
					End If
				Next
				' Next appears only before the last page. This is what keeps NEXT from requesting
				' a page past the end.
				If mintCurrentPage < lintPages Then
					lstrHTML.Append(Results.CreateLink("Next", "NEXT", "NavBar", "", ""))
				End If
				lstrHTML.Append("</TD></TR>")
				lstrHTML.Append("</TABLE>")
			End If
		End If

		' The built HTML is wrapped in a template file. The results panel starts hidden and is
		' shown here after the first render.
		Dim lrpt As New HTMLReport("Full Text Search\Search_Results_Template.htm", lstrHTML.ToString(), "")
		Me.Results.Html = lrpt.GenerateHtml
		Me.ResultsPanel.Visible = True
	End Sub

	''' <summary>
	''' Builds a highlighted, text-only preview of one attachment.
	''' </summary>
	Private Sub DisplayAttachmentPreview(rstrILMID As String)
		Dim lstrText As String = ""
		Dim lzErrorInfo As New ErrorInfo
		Dim lintErrorCode As Integer

		' A fresh resolver is built from the current scope and text, so highlighting follows the
		' last search. Error codes are treated as in DisplayPage: 1 to 4 show the error and
		' continue, above 4 stop.
		lintErrorCode = gzSession.GetAttachmentPreview(ResolveQueryString(), rstrILMID, lstrText, lzErrorInfo)
		If lintErrorCode > 0 Then
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lzErrorInfo)
			If lintErrorCode > 4 Then Exit Sub
		End If

		If lstrText = "" Then lstrText = "Text-only preview is not available for this file. Open the file to view it"

		Dim lstrHTML As New System.Text.StringBuilder

		' The injected script disables the right-click menu in the preview.
		lstrHTML.Append("<script>")
		lstrHTML.Append("document.oncontextmenu=new Function(""return false"")")
		lstrHTML.Append("</script>")

		lstrHTML.Append("<P>")
		' Only CRLF pairs become line breaks; lone LF or CR characters are left as they are.
		lstrHTML.Append(lstrText.Replace(vbCrLf, "<BR>"))

		lstrHTML.Append("</P>")

		Dim lRPT As New HTMLReport("Full Text Search\Attachment_Preview_Template.htm", lstrHTML.ToString(), "")
		Globals.GetDesktop(MyBase.BrowserWindow).PreviewHtml(lRPT.GenerateHtml())
	End Sub

	''' <summary>
	''' Returns the display label for a field, falling back to the field ID so that unlabelled
	''' matches still show something.
	''' </summary>
	Private Function GetFieldLabel(ByVal rzDisplayItems As FormDisplayItemCollection, ByVal rstrFieldID As String) As String
		If rzDisplayItems.Exists(rstrFieldID) Then
			Return rzDisplayItems.Item(rstrFieldID).LabelText
		Else
			Return rstrFieldID
		End If
	End Function

	''' <summary>
	''' Link payloads are pipe-separated, and the command name is matched case-insensitively; for
	''' example, "PAGE|4" shows page 4. Unknown commands are ignored, and any exception, such as a
	''' missing part, is shown as a modal error.
	''' </summary>
	Private Sub WebBrowser1_RequestData(sender As Object, e As LinkClickedEventArgs) Handles Results.LinkClick
		Try
			Dim lCommand() As String = e.Link.Split("|"c)

			Select Case lCommand(0).ToUpper
				Case "PREVIOUS"
					DisplayPage(mintCurrentPage - 1)

				Case "NEXT"
					DisplayPage(mintCurrentPage + 1)

				Case "PAGE"
					DisplayPage(CInt(lCommand(1)))

				Case "DISPLAY"
					' A "CI" prefix also covers "CIV" IDs, and "OLK:" marks link objects. Anything
					' else is treated as an attachment, with its name in part 2 and "%20" turned
					' back into spaces.
					If lCommand(1).StartsWith("CI") Then
						DisplayCI(Me.BrowserWindow, lCommand(1), False)

					ElseIf lCommand(1).StartsWith("OLK:") Then
						DisplayLink(Me.BrowserWindow, lCommand(1), Nothing)

					Else
						DisplayAttachment(lCommand(2).Replace("%20", " "), lCommand(1).Replace("%20", " "))
					End If

				Case "PREVIEW"
					DisplayAttachmentPreview(lCommand(1).Replace("%20", " "))

				Case Else
					' Do Nothing
			End Select
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' A leading "FIL:" is stripped from the id before the download is requested.
	''' </summary>
	Private Sub DisplayAttachment(ByVal rName As String, ByVal rFileId As String)
		If rFileId.StartsWith("FIL:") Then rFileId = rFileId.Substring(4)
		MyBase.BrowserWindow.DownloadFile("IL", rFileId, rName, False)
	End Sub

	''' <summary>
	''' Saves the choice under the key that InitializeComponent reads as its default. The current
	''' results are not rerun.
	''' </summary>
	Private Sub ResultsPerPage_ValueChanged(sender As Object, e As EventArgs) Handles ResultsPerPage.SelectionChanged
		Try
			Settings_SetString("FullTextQuery_ResultsPerPage", ResultsPerPage.SelectedItem.Key)
		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
		End Try
	End Sub

	''' <summary>
	''' Rewrites a user query into index syntax by replacing each keyword(value) with field, type,
	''' bucket or status references, and raises KeywordParseException with a user-facing message
	''' when a name cannot be resolved uniquely.
	''' </summary>
	Private Class FullTextSearchKeywordResolver
		Private mstrQueryString As String
		''' <summary>
		''' Set by the first TYPE(...) resolved. It then narrows later field and status lookups, and
		''' a second TYPE throws.
		''' </summary>
		Private mzType As ItemType

		Public Sub New(ByVal rstrQueryString As String)
			MyBase.new()

			mstrQueryString = rstrQueryString
		End Sub

		''' <summary>
		''' Scans the query one character at a time. Text inside quotes or brackets is copied
		''' verbatim, parentheses and spaces included. Outside them, a space flushes the current
		''' word, a "(" after a word makes that word a keyword, and ")" appends the resolved
		''' reference. For example, `Type(Server) "a b" x` becomes an O$CITYPE reference, then ` "a
		''' b" x`.
		''' </summary>
		Public Function Resolve() As String
			Dim lstrResolvedQuery As String = ""
			Dim lstrKeywordToken As String = ""
			Dim lstrKeywordValue As String = ""
			Dim lblnInKeyword As Boolean = False
			Dim lblnInQuotes As Boolean = False
			Dim lblnInSquareBrackets As Boolean = False

			For Each lchChar As Char In mstrQueryString.ToCharArray
				Select Case True
					Case lchChar = """"c
						If lblnInQuotes Then
							lblnInQuotes = False
						Else
							lblnInQuotes = True
						End If

						lstrKeywordValue &= """"

					Case lchChar = "["c
						If Not lblnInSquareBrackets Then lblnInSquareBrackets = True
						lstrKeywordValue &= "["

					Case lchChar = "]"c
						If lblnInSquareBrackets Then lblnInSquareBrackets = False
						lstrKeywordValue &= "]"

					Case lblnInQuotes OrElse lblnInSquareBrackets
						lstrKeywordValue &= lchChar

					Case Else
						Select Case lchChar
							Case " "c
								' Inside a keyword, spaces stay part of the value, so "Status(In
								' Progress)" keeps both words.
								If lblnInKeyword Then
									lstrKeywordValue &= lchChar
								Else
									lstrResolvedQuery = lstrResolvedQuery & lstrKeywordValue & " "
									lstrKeywordValue = ""
								End If

							Case "("c
								' A "(" with no word before it is ordinary grouping and passes
								' through unchanged, as does an unmatched ")".
								If lstrKeywordValue <> "" Then
									lstrKeywordToken = lstrKeywordValue
									lstrKeywordValue = ""
									lblnInKeyword = True
								Else
									lstrKeywordValue &= "("
								End If

							Case ")"c
								If lblnInKeyword Then
									lstrResolvedQuery &= ResolveFieldRef(lstrKeywordToken, lstrKeywordValue)
									lblnInKeyword = False
									lstrKeywordValue = ""
								Else
									lstrKeywordValue &= ")"
								End If

							Case Else
								lstrKeywordValue &= lchChar
						End Select
				End Select
			Next

			If lstrKeywordValue <> "" Then lstrResolvedQuery &= lstrKeywordValue

			Return lstrResolvedQuery
		End Function

		''' <summary>
		''' TYPE, BUCKET and STATUS map to fixed O$CI prefixes. Any other keyword must name a field,
		''' and the output is the field ID after its first four characters, upper-cased, followed by
		''' ":(value)".
		''' </summary>
		Private Function ResolveFieldRef(rstrKeyword As String, rstrValue As String) As String
			Dim lstrKeyword As String = rstrKeyword.ToUpper
			rstrValue = rstrValue.Trim

			Select Case lstrKeyword

				Case "TYPE"
					Return "O$CITYPE:" & ResolveFieldValue(FieldDef.FieldType.ItemType, rstrValue)

				Case "BUCKET"
					Return "O$CIBUCKET:" & ResolveFieldValue(FieldDef.FieldType.Bucket, rstrValue)

				Case "STATUS"
					Return "O$CISTATUS:" & ResolveFieldValue(FieldDef.FieldType.Status, rstrValue)

				Case Else

					' Must be a field name. We need to find a field with that name, with CI scope, or in the specified type, if specified:
					Dim lzFieldDef As FieldDef = Nothing
					If mzType Is Nothing Then
						' We don't currently have a type. Therefore we run through all of them looking for matching fields.
						Dim lintLoop As Integer = gzSession.Cache.CITypes.Count
						' Without a type, every item type is searched. The same field ID found in
						' several types is accepted, but two different IDs under one name throw.
						For lintIndex As Integer = 1 To lintLoop
							Dim lzFieldDefInType As FieldDef = FindFieldInType(gzSession.Cache.CITypes.Item(lintIndex), rstrKeyword)

							If lzFieldDefInType IsNot Nothing Then
								If lzFieldDef IsNot Nothing AndAlso lzFieldDef.ID <> lzFieldDefInType.ID Then
									Throw New KeywordParseException("Multiple fields with name '" & rstrKeyword & "' found. Try specifying an Item Type")
								Else
									lzFieldDef = lzFieldDefInType
								End If
							End If
						Next

					Else
						' We have a type - so we can just check it for matching fields
						lzFieldDef = FindFieldInType(mzType, rstrKeyword)
					End If

					If lzFieldDef IsNot Nothing Then
						Return lzFieldDef.ID.Substring(4).ToUpper & ":(" & ResolveFieldValue(lzFieldDef.Type, rstrValue) & ")"
					Else
						If mzType Is Nothing Then
							Throw New KeywordParseException("Field '" & rstrKeyword & "' could not be found")
						Else
							Throw New KeywordParseException("Field '" & rstrKeyword & "' could not be found or is not applicable to the specified Item Type")
						End If
					End If

			End Select
		End Function

		''' <summary>
		''' Searches the CI labels and then the CIV labels of one type. Two different field IDs
		''' whose simplified labels match the name throw.
		''' </summary>
		Private Function FindFieldInType(ByVal rzType As ItemType, ByVal rstrFieldName As String) As FieldDef
			Dim lzResult As FieldDef = Nothing
			Dim lstrFieldName As String = rstrFieldName.ToUpper

			For Each lzFieldDisplay As FormDisplayItem In rzType.CIDisplayItems
				If SimplifyFieldName(lzFieldDisplay.LabelText) = lstrFieldName Then
					If lzResult IsNot Nothing AndAlso lzResult.ID <> lzFieldDisplay.ObjectID Then
						Throw New KeywordParseException("Multiple fields with name '" & rstrFieldName & "' found. Try specifying an Item Type")
					Else
						lzResult = rzType.CIFields.Item(lzFieldDisplay.ObjectID)
					End If
				End If
			Next

			For Each lzFieldDisplay As FormDisplayItem In rzType.CIVDisplayItems
				If SimplifyFieldName(lzFieldDisplay.LabelText) = lstrFieldName Then
					If lzResult IsNot Nothing AndAlso lzResult.ID <> lzFieldDisplay.ObjectID Then
						Throw New KeywordParseException("Multiple fields with name '" & rstrFieldName & "' found. Try specifying an Item Type")
					Else
						lzResult = rzType.CIVFields.Item(lzFieldDisplay.ObjectID)
					End If
				End If
			Next

			Return lzResult
		End Function

		''' <summary>
		''' Upper-cases the label and keeps only A–Z, so "Due Date" and "Due-Date 2" both become
		''' "DUEDATE". Because a space ends a keyword, this lets users write DueDate(...) for a
		''' label that contains spaces.
		''' </summary>
		Private Function SimplifyFieldName(ByVal rstrValue As String) As String
			Dim lstrValue As String = rstrValue.ToUpper

			Dim lzBuf As New System.Text.StringBuilder
			For Each lchChar As Char In lstrValue.ToCharArray
				If CStr(lchChar) >= "A" AndAlso CStr(lchChar) <= "Z" Then lzBuf.Append(lchChar)
			Next

			Return lzBuf.ToString
		End Function


		''' <summary>
		''' Names are turned into their object IDs after the first four characters, with the colon
		''' escaped as "\:". Field types not listed here return the value unchanged.
		''' </summary>
		Private Function ResolveFieldValue(ReFieldType As FieldDef.FieldType, ByVal rstrValue As String) As String
			Select Case ReFieldType
				Case FieldDef.FieldType.Group

					Dim lzGroup As Group = FindMatchingGroup(rstrValue)
					If lzGroup IsNot Nothing Then
						Return "GRP\:" & lzGroup.ObjectID.Substring(4)
					Else
						Throw New KeywordParseException("No Group matching name '" & rstrValue & "' found.")
					End If

				Case FieldDef.FieldType.User

					Dim lzUser As User = FindMatchingUser(rstrValue)
					If lzUser IsNot Nothing Then
						Return "USR\:" & lzUser.ObjectID.Substring(4)
					Else
						Throw New KeywordParseException("No User matching name or userid '" & rstrValue & "' found.")
					End If

				Case FieldDef.FieldType.GroupUser

					' A group is tried first, so a group name hides a user with the same name.
					Dim lzGroup As Group = FindMatchingGroup(rstrValue)
					If lzGroup IsNot Nothing Then
						Return "GRP\:" & lzGroup.ObjectID.Substring(4)
					Else
						Dim lzUser As User = FindMatchingUser(rstrValue)
						If lzUser IsNot Nothing Then
							Return "USR\:" & lzUser.ObjectID.Substring(4)
						Else
							Throw New KeywordParseException("No Group or User matching name or userid '" & rstrValue & "' found.")
						End If
					End If

				Case FieldDef.FieldType.Bucket

					Dim lzBucket As Bucket = FindMatchingBucket(rstrValue)
					If lzBucket IsNot Nothing Then
						Return "BKT\:" & lzBucket.ObjectID.Substring(4)
					Else
						Throw New KeywordParseException("No Bucket matching name '" & rstrValue & "' found.")
					End If

				Case FieldDef.FieldType.Status

					Dim lzStatus As Status = FindMatchingStatus(rstrValue)
					If lzStatus IsNot Nothing Then
						Return "STA\:" & lzStatus.ObjectID.Substring(4)
					ElseIf mzType Is Nothing Then
						Throw New KeywordParseException("No Status matching name '" & rstrValue & "' found.")
					Else
						Throw New KeywordParseException("No Status matching name '" & rstrValue & "' found or is not applicable to the specified Item Type")
					End If

				Case FieldDef.FieldType.ItemType

					If mzType IsNot Nothing Then
						Throw New KeywordParseException("You may only specify one Item Type in a query string.")
					End If

					Dim lzType As ItemType = FindMatchingType(rstrValue)
					If lzType IsNot Nothing Then
						' Recording the type here is what scopes later fields and statuses. Such
						' keywords must therefore come after TYPE(...) in the combined query.
						mzType = lzType
						Return "TYP\:" & lzType.ObjectID.Substring(4)
					Else
						Throw New KeywordParseException("No Item Type matching name '" & rstrValue & "' found.")
					End If

				Case Else

					' Assume Text/String/Number field or something:
					Return rstrValue

			End Select
		End Function

		''' <summary>
		''' Case-insensitive exact match; the first group found wins.
		''' </summary>
		Private Function FindMatchingGroup(ByVal rstrGroupName As String) As Group
			Dim lstrGroupName As String = rstrGroupName.ToUpper

			For Each lzGroup As Group In gzSession.Cache.Groups
				If lzGroup.Name.ToUpper = lstrGroupName Then Return lzGroup
			Next

			Return Nothing
		End Function

		''' <summary>
		''' Matches either the full name or the user id, case-insensitively; the first user found
		''' wins.
		''' </summary>
		Private Function FindMatchingUser(ByVal rstrUserName As String) As User
			Dim lstrUserName As String = rstrUserName.ToUpper

			For Each lzUser As User In gzSession.Cache.Users
				If lzUser.FullName.ToUpper = lstrUserName OrElse lzUser.Userid.ToUpper = lstrUserName Then Return lzUser
			Next

			Return Nothing
		End Function

		Private Function FindMatchingType(ByVal rstrTypeName As String) As ItemType
			Dim lstrTypeName As String = rstrTypeName.ToUpper
			Dim lzType As ItemType

			Dim lintLoop As Integer = gzSession.Cache.CITypes.Count
			For lintIndex As Integer = 1 To lintLoop
				lzType = gzSession.Cache.CITypes.Item(lintIndex)
				If lzType.Name.ToUpper = lstrTypeName Then
					' A name match on a type that cannot be created throws rather than returning
					' it.
					If Not lzType.IsCreatable Then
						Throw New KeywordParseException("Item Type '" & lzType.Name & "' is not creatable. You must specify a creatable Item Type")
					End If
					Return lzType
				End If
			Next

			Return Nothing
		End Function

		Private Function FindMatchingBucket(ByVal rstrBucketName As String) As Bucket
			Dim lstrBucketName As String = rstrBucketName.ToUpper

			For Each lzBucket As Bucket In gzSession.Cache.Buckets
				If lzBucket.Name.ToUpper = lstrBucketName Then Return lzBucket
			Next

			Return Nothing
		End Function

		Private Function FindMatchingStatus(ByVal rstrStatusName As String) As Status
			Dim lstrStatusName As String = rstrStatusName.ToUpper

			Dim lzStatusList As StatusCollection
			' With a known type, only statuses in that type's lifecycle are candidates. A name
			' that occurs twice among the candidates throws.
			If mzType Is Nothing Then
				lzStatusList = gzSession.Cache.Statuses
			Else
				lzStatusList = mzType.GetStatusesInLifecycle(gzSession.Cache)
			End If

			Dim lzMatchingStatus As Status = Nothing
			For Each lzStatus As Status In lzStatusList
				If lzStatus.Name.ToUpper = lstrStatusName Then
					If lzMatchingStatus IsNot Nothing Then
						' Multiple Status objects with the same name found. 
						Throw New KeywordParseException("Multiple Statuses with name '" & rstrStatusName & "' found. Try specifying an Item Type")
					End If
					lzMatchingStatus = lzStatus
				End If
			Next

			If lzMatchingStatus IsNot Nothing Then
				Return lzMatchingStatus
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Carries the text shown in the "Invalid Query" message box. ResolveQueryString catches it
		''' and returns an empty string.
		''' </summary>
		Public Class KeywordParseException
			Inherits System.Exception

			Public Sub New(ByVal rstrMsg As String)
				MyBase.new(rstrMsg)
			End Sub
		End Class
	End Class

End Class
