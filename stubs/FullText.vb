' Part of the stand-in for the Weltavel servers and their client library: the full-text index search over field text and attachment text.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace ZalvaRen.Weltavel.Common

#Region " Results "

    ''' <summary>
    ''' One page of full-text search results.
    ''' </summary>
    Public Class IndexQueryPage

        Private ReadOnly mzResults As New List(Of IndexQueryResult)
        Private ReadOnly mintHiddenResultsCount As Integer
        Private ReadOnly mintTotalHits As Integer

        Friend Sub New(ByVal rzResults As IEnumerable(Of IndexQueryResult), ByVal rintHidden As Integer, ByVal rintTotalHits As Integer)
            mzResults.AddRange(rzResults)
            mintHiddenResultsCount = rintHidden
            mintTotalHits = rintTotalHits
        End Sub

        Public ReadOnly Property Results As List(Of IndexQueryResult)
            Get
                Return mzResults
            End Get
        End Property

        ''' <summary>
        ''' Hits on this page the user may not read (not shown).
        ''' </summary>
        Public ReadOnly Property HiddenResultsCount As Integer
            Get
                Return mintHiddenResultsCount
            End Get
        End Property

        Public ReadOnly Property TotalHits As Integer
            Get
                Return mintTotalHits
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A full-text hit (item or link) with its field matches.
    ''' </summary>
    Public MustInherit Class IndexQueryResult

        Private ReadOnly mstrObjectID As String
        Private ReadOnly mzFieldMatches As New List(Of IndexQueryFieldMatch)

        Protected Sub New(ByVal rstrObjectID As String, ByVal rzFieldMatches As IEnumerable(Of IndexQueryFieldMatch))
            mstrObjectID = rstrObjectID
            mzFieldMatches.AddRange(rzFieldMatches)
        End Sub

        Public ReadOnly Property ObjectID As String
            Get
                Return mstrObjectID
            End Get
        End Property

        Public ReadOnly Property FieldMatches As List(Of IndexQueryFieldMatch)
            Get
                Return mzFieldMatches
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A hit on an item.
    ''' </summary>
    Public Class IndexQueryResult_Item
        Inherits IndexQueryResult

        Private ReadOnly mstrItemType As String
        Private ReadOnly mstrObjectSpec As String
        Private ReadOnly mstrPath As String

        Friend Sub New(ByVal rstrObjectID As String, ByVal rzFieldMatches As IEnumerable(Of IndexQueryFieldMatch), ByVal rstrItemType As String, ByVal rstrObjectSpec As String, ByVal rstrPath As String)
            MyBase.New(rstrObjectID, rzFieldMatches)
            mstrItemType = rstrItemType
            mstrObjectSpec = rstrObjectSpec
            mstrPath = rstrPath
        End Sub

        ''' <summary>
        ''' Item type ID.
        ''' </summary>
        Public ReadOnly Property ItemType As String
            Get
                Return mstrItemType
            End Get
        End Property

        Public ReadOnly Property ObjectSpec As String
            Get
                Return mstrObjectSpec
            End Get
        End Property

        ''' <summary>
        ''' "text|ID||text|ID" from the stem down to the hit (versions; text as shown, references resolved); "" when none.
        ''' </summary>
        Public ReadOnly Property Path As String
            Get
                Return mstrPath
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A hit on a link.
    ''' </summary>
    Public Class IndexQueryResult_Link
        Inherits IndexQueryResult

        Private ReadOnly mstrSourceSpec As String
        Private ReadOnly mstrTargetSpec As String
        Private ReadOnly mstrValidLinkKey As String

        Friend Sub New(ByVal rstrObjectID As String, ByVal rzFieldMatches As IEnumerable(Of IndexQueryFieldMatch), ByVal rstrSourceSpec As String, ByVal rstrTargetSpec As String, ByVal rstrValidLinkKey As String)
            MyBase.New(rstrObjectID, rzFieldMatches)
            mstrSourceSpec = rstrSourceSpec
            mstrTargetSpec = rstrTargetSpec
            mstrValidLinkKey = rstrValidLinkKey
        End Sub

        Public ReadOnly Property SourceItemObjectSpec As String
            Get
                Return mstrSourceSpec
            End Get
        End Property

        Public ReadOnly Property TargetItemObjectSpec As String
            Get
                Return mstrTargetSpec
            End Get
        End Property

        Public ReadOnly Property ValidLinkKey As String
            Get
                Return mstrValidLinkKey
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Matches in one field of a hit.
    ''' </summary>
    Public MustInherit Class IndexQueryFieldMatch

        Private ReadOnly mstrFieldID As String

        Protected Sub New(ByVal rstrFieldID As String)
            mstrFieldID = rstrFieldID
        End Sub

        Public ReadOnly Property FieldID As String
            Get
                Return mstrFieldID
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Matches inside the files attached in a field.
    ''' </summary>
    Public Class IndexQueryFieldMatchAttachment
        Inherits IndexQueryFieldMatch

        Private ReadOnly mzMatches As New List(Of IndexQueryAttachmentMatch)

        Friend Sub New(ByVal rstrFieldID As String, ByVal rzMatches As IEnumerable(Of IndexQueryAttachmentMatch))
            MyBase.New(rstrFieldID)
            mzMatches.AddRange(rzMatches)
        End Sub

        Public ReadOnly Property Matches As List(Of IndexQueryAttachmentMatch)
            Get
                Return mzMatches
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Matching text fragments (HTML, matches in bold) of a field.
    ''' </summary>
    Public Class IndexQueryFieldMatchNonAttachment
        Inherits IndexQueryFieldMatch

        Private ReadOnly mstrFragments As String

        Friend Sub New(ByVal rstrFieldID As String, ByVal rstrFragments As String)
            MyBase.New(rstrFieldID)
            mstrFragments = rstrFragments
        End Sub

        Public ReadOnly Property Fragments As String
            Get
                Return mstrFragments
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One matching attachment (ILMID: its item library ID "FIL:...").
    ''' </summary>
    Public Class IndexQueryAttachmentMatch

        Private ReadOnly mstrAttachmentName As String
        Private ReadOnly mstrFragments As String
        Private ReadOnly mstrILMID As String

        Friend Sub New(ByVal rstrAttachmentName As String, ByVal rstrFragments As String, ByVal rstrILMID As String)
            mstrAttachmentName = rstrAttachmentName
            mstrFragments = rstrFragments
            mstrILMID = rstrILMID
        End Sub

        Public ReadOnly Property AttachmentName As String
            Get
                Return mstrAttachmentName
            End Get
        End Property

        ''' <summary>
        ''' The file name as HTML.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                Return WebUtility.HtmlEncode(mstrAttachmentName)
            End Get
        End Property

        Public ReadOnly Property Fragments As String
            Get
                Return mstrFragments
            End Get
        End Property

        Public ReadOnly Property ILMID As String
            Get
                Return mstrILMID
            End Get
        End Property

    End Class

#End Region

#Region " Search "

    ''' <summary>
    ''' The index query language (as the web client resolves it): words (trailing * for a prefix), "phrases",
    ''' FIELD:term or FIELD:(terms) with the field ID without "FLD:" (\: for a colon in a value), AND (the
    ''' default), OR, NOT or a leading - to exclude, and brackets. Words match whole words ignoring case in
    ''' the text of the fields and of attached text files; a field term also matches the whole field value.
    ''' </summary>
    Friend Class FullTextQuery

        Private MustInherit Class Node
            Friend MustOverride Function Matches(ByVal rzDocument As FullTextDocument) As Boolean
            Friend Overridable Sub CollectTerms(ByVal rzTerms As List(Of Term))
            End Sub
        End Class

        Private Class Term
            Inherits Node
            Friend FieldID As String = ""
            Friend Pattern As Regex
            Friend Whole As String

            Friend Overrides Function Matches(ByVal rzDocument As FullTextDocument) As Boolean
                If FieldID = "" Then Return rzDocument.Texts.Any(Function(t) Not t.IsSystem AndAlso Pattern.IsMatch(t.Text))
                Return rzDocument.Texts.Any(Function(t) t.FieldID.Equals(FieldID, StringComparison.OrdinalIgnoreCase) AndAlso
                                                         (Pattern.IsMatch(t.Text) OrElse t.Text.Equals(Whole, StringComparison.OrdinalIgnoreCase)))
            End Function

            Friend Overrides Sub CollectTerms(ByVal rzTerms As List(Of Term))
                rzTerms.Add(Me)
            End Sub
        End Class

        Private Class AndNode
            Inherits Node
            Friend Parts As New List(Of Node)
            Friend Overrides Function Matches(ByVal rzDocument As FullTextDocument) As Boolean
                Return Parts.All(Function(p) p.Matches(rzDocument))
            End Function
            Friend Overrides Sub CollectTerms(ByVal rzTerms As List(Of Term))
                For Each lzPart As Node In Parts
                    lzPart.CollectTerms(rzTerms)
                Next
            End Sub
        End Class

        Private Class OrNode
            Inherits AndNode
            Friend Overrides Function Matches(ByVal rzDocument As FullTextDocument) As Boolean
                Return Parts.Any(Function(p) p.Matches(rzDocument))
            End Function
        End Class

        Private Class NotNode
            Inherits Node
            Friend Part As Node
            Friend Overrides Function Matches(ByVal rzDocument As FullTextDocument) As Boolean
                Return Not Part.Matches(rzDocument)
            End Function
        End Class

        Private ReadOnly mzTokens As New List(Of String)
        Private mintIndex As Integer
        Private ReadOnly mzRoot As Node
        Private ReadOnly mzTerms As New List(Of Term)

        ''' <summary>
        ''' Throws FormatException for a query that cannot be read or holds no words.
        ''' </summary>
        Friend Sub New(ByVal rstrQuery As String)
            Tokenise(If(rstrQuery, ""))
            mzRoot = ParseOr("")
            If mintIndex < mzTokens.Count Then Throw New FormatException("Unexpected '" & mzTokens(mintIndex) & "' in the search text")
            mzRoot.CollectTerms(mzTerms)
            If mzTerms.Count = 0 Then Throw New FormatException("The search text holds no words")
        End Sub

        Friend Function Matches(ByVal rzDocument As FullTextDocument) As Boolean
            Return mzRoot.Matches(rzDocument)
        End Function

        ''' <summary>
        ''' All positive terms that match somewhere in the text (for fragments), as one pattern.
        ''' </summary>
        Friend Function GetHighlightPattern() As Regex
            Return New Regex(String.Join("|", mzTerms.Select(Function(t) "(?:" & t.Pattern.ToString & ")")), RegexOptions.IgnoreCase)
        End Function

        ''' <summary>
        ''' True when a term (of this field or without a field) matches the text of a field.
        ''' </summary>
        Friend Function MatchesField(ByVal rzText As FullTextDocument.FieldText) As Boolean
            Return mzTerms.Any(Function(t) (t.FieldID = "" AndAlso Not rzText.IsSystem AndAlso t.Pattern.IsMatch(rzText.Text)) OrElse
                                           (t.FieldID.Equals(rzText.FieldID, StringComparison.OrdinalIgnoreCase) AndAlso t.Pattern.IsMatch(rzText.Text)))
        End Function

        Private Sub Tokenise(ByVal rstrQuery As String)
            Dim lintPos As Integer = 0
            Do While lintPos < rstrQuery.Length
                Dim lchChar As Char = rstrQuery(lintPos)
                If Char.IsWhiteSpace(lchChar) Then
                    lintPos += 1
                ElseIf lchChar = "("c OrElse lchChar = ")"c Then
                    mzTokens.Add(lchChar)
                    lintPos += 1
                ElseIf lchChar = """"c Then
                    Dim lintEnd As Integer = rstrQuery.IndexOf(""""c, lintPos + 1)
                    If lintEnd < 0 Then Throw New FormatException("Missing closing quote in the search text")
                    mzTokens.Add(rstrQuery.Substring(lintPos, lintEnd - lintPos + 1))
                    lintPos = lintEnd + 1
                Else
                    Dim lzWord As New StringBuilder
                    Do While lintPos < rstrQuery.Length
                        lchChar = rstrQuery(lintPos)
                        If lchChar = "\"c AndAlso lintPos + 1 < rstrQuery.Length Then
                            lzWord.Append(rstrQuery(lintPos + 1))
                            lintPos += 2
                            Continue Do
                        End If
                        If Char.IsWhiteSpace(lchChar) OrElse lchChar = "("c OrElse lchChar = ")"c Then Exit Do
                        If lchChar = """"c AndAlso Not lzWord.ToString.EndsWith(":") Then Exit Do
                        lzWord.Append(lchChar)
                        lintPos += 1
                        ' FIELD:"phrase" keeps the phrase with its field.
                        If lchChar = ":"c AndAlso lintPos < rstrQuery.Length AndAlso rstrQuery(lintPos) = """"c Then
                            Dim lintEnd As Integer = rstrQuery.IndexOf(""""c, lintPos + 1)
                            If lintEnd < 0 Then Throw New FormatException("Missing closing quote in the search text")
                            lzWord.Append(rstrQuery.Substring(lintPos, lintEnd - lintPos + 1))
                            lintPos = lintEnd + 1
                            Exit Do
                        End If
                    Loop
                    ' A field name followed by a bracketed group: "FIELD:" then "(".
                    mzTokens.Add(lzWord.ToString)
                End If
            Loop
        End Sub

        Private ReadOnly Property CurrentToken As String
            Get
                If mintIndex < mzTokens.Count Then Return mzTokens(mintIndex)
                Return Nothing
            End Get
        End Property

        Private Function ParseOr(ByVal rstrFieldID As String) As Node
            Dim lzOr As New OrNode
            lzOr.Parts.Add(ParseAnd(rstrFieldID))
            Do While CurrentToken = "OR"
                mintIndex += 1
                lzOr.Parts.Add(ParseAnd(rstrFieldID))
            Loop
            Return If(lzOr.Parts.Count = 1, lzOr.Parts(0), lzOr)
        End Function

        Private Function ParseAnd(ByVal rstrFieldID As String) As Node
            Dim lzAnd As New AndNode
            Do While CurrentToken IsNot Nothing AndAlso CurrentToken <> ")" AndAlso CurrentToken <> "OR"
                If CurrentToken = "AND" Then
                    mintIndex += 1
                    Continue Do
                End If
                lzAnd.Parts.Add(ParseUnary(rstrFieldID))
            Loop
            If lzAnd.Parts.Count = 0 Then Throw New FormatException("A search word is missing")
            Return If(lzAnd.Parts.Count = 1, lzAnd.Parts(0), lzAnd)
        End Function

        Private Function ParseUnary(ByVal rstrFieldID As String) As Node
            Dim lstrToken As String = CurrentToken
            If lstrToken = "NOT" Then
                mintIndex += 1
                Return New NotNode With {.Part = ParseUnary(rstrFieldID)}
            End If
            If lstrToken.Length > 1 AndAlso lstrToken.StartsWith("-") Then
                mzTokens(mintIndex) = lstrToken.Substring(1)
                Return New NotNode With {.Part = ParseUnary(rstrFieldID)}
            End If
            If lstrToken.Length > 1 AndAlso lstrToken.StartsWith("+") Then
                mzTokens(mintIndex) = lstrToken.Substring(1)
                lstrToken = mzTokens(mintIndex)
            End If
            mintIndex += 1
            If lstrToken = "(" Then
                Dim lzGroup As Node = ParseOr(rstrFieldID)
                If CurrentToken <> ")" Then Throw New FormatException("Missing ')' in the search text")
                mintIndex += 1
                Return lzGroup
            End If
            ' FIELD:value or FIELD:( ... ) (a colon inside a value is escaped, so the first colon ends the field).
            Dim lintColon As Integer = lstrToken.IndexOf(":"c)
            If lintColon > 0 AndAlso Not lstrToken.StartsWith("""") Then
                Dim lstrField As String = "FLD:" & lstrToken.Substring(0, lintColon)
                Dim lstrRest As String = lstrToken.Substring(lintColon + 1)
                If lstrRest = "" Then
                    If CurrentToken <> "(" Then Throw New FormatException("A value is missing after " & lstrToken)
                    mintIndex += 1
                    Dim lzGroup As Node = ParseOr(lstrField)
                    If CurrentToken <> ")" Then Throw New FormatException("Missing ')' in the search text")
                    mintIndex += 1
                    Return lzGroup
                End If
                Return MakeTerm(lstrField, lstrRest)
            End If
            Return MakeTerm(rstrFieldID, lstrToken)
        End Function

        Private Shared Function MakeTerm(ByVal rstrFieldID As String, ByVal rstrText As String) As Term
            Dim lstrText As String = rstrText
            Dim lstrPattern As String
            If lstrText.Length >= 2 AndAlso lstrText.StartsWith("""") AndAlso lstrText.EndsWith("""") Then
                lstrText = lstrText.Substring(1, lstrText.Length - 2)
                lstrPattern = String.Join("\s+", lstrText.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).Select(Function(w) Regex.Escape(w)))
            Else
                lstrPattern = Regex.Escape(lstrText).Replace("\*", "\w*").Replace("\?", "\w")
            End If
            If lstrPattern = "" Then Throw New FormatException("Empty search word")
            Return New Term With {.FieldID = rstrFieldID, .Whole = lstrText,
                                  .Pattern = New Regex("(?<![\w])" & lstrPattern & "(?![\w])", RegexOptions.IgnoreCase)}
        End Function

        ''' <summary>
        ''' Up to three fragments of the text around matches, HTML-encoded with the matches in bold.
        ''' </summary>
        Friend Shared Function GetFragments(ByVal rstrText As String, ByVal rzPattern As Regex) As String
            Dim lzFragments As New List(Of String)
            Dim lintLastEnd As Integer = -1
            For Each lzMatch As Match In rzPattern.Matches(rstrText)
                If lzMatch.Index < lintLastEnd Then Continue For
                Dim lintStart As Integer = Math.Max(0, lzMatch.Index - 60)
                Dim lintEnd As Integer = Math.Min(rstrText.Length, lzMatch.Index + lzMatch.Length + 60)
                Dim lstrPiece As String = rstrText.Substring(lintStart, lintEnd - lintStart)
                Dim lstrHtml As String = Highlight(lstrPiece, rzPattern).Replace(vbCrLf, " ").Replace(vbLf, " ")
                lzFragments.Add(If(lintStart > 0, "...", "") & lstrHtml & If(lintEnd < rstrText.Length, "...", ""))
                lintLastEnd = lintEnd
                If lzFragments.Count = 3 Then Exit For
            Next
            Return String.Join(" ", lzFragments)
        End Function

        ''' <summary>
        ''' The text HTML-encoded with the matches in bold.
        ''' </summary>
        Friend Shared Function Highlight(ByVal rstrText As String, ByVal rzPattern As Regex) As String
            Dim lzOut As New StringBuilder
            Dim lintPos As Integer = 0
            For Each lzMatch As Match In rzPattern.Matches(rstrText)
                If lzMatch.Length = 0 Then Continue For
                lzOut.Append(WebUtility.HtmlEncode(rstrText.Substring(lintPos, lzMatch.Index - lintPos)))
                lzOut.Append("<b>").Append(WebUtility.HtmlEncode(lzMatch.Value)).Append("</b>")
                lintPos = lzMatch.Index + lzMatch.Length
            Next
            lzOut.Append(WebUtility.HtmlEncode(rstrText.Substring(lintPos)))
            Return lzOut.ToString
        End Function

    End Class

    ''' <summary>
    ''' The searchable text of an item or link: its field values (history fields as their entries' text) and
    ''' the text of its attached text files.
    ''' </summary>
    Friend Class FullTextDocument

        Friend Class FieldText
            Friend FieldID As String
            Friend Text As String
            ''' <summary>System values (IDs, timestamps): only found by a term naming the field.</summary>
            Friend IsSystem As Boolean
            ''' <summary>For attachment text: the attachment.</summary>
            Friend Attachment As FileAttachmentsEntry
        End Class

        Friend ReadOnly Item As LiveObject
        Friend ReadOnly Texts As New List(Of FieldText)

        Friend Sub New(ByVal rzStore As Store, ByVal rzItem As LiveObject)
            Item = rzItem
            For Each lzField As FieldData In rzItem.Fields
                Dim lstrValue As String = If(lzField.Value, "")
                If lstrValue = "" Then Continue For
                Dim leType As FieldDef.FieldType = FieldDef.FieldType.Alphanum
                If TypeOf rzItem Is CIObject Then
                    Dim lzDef As FieldDef = DirectCast(rzItem, CIObject).GetFieldDef(rzStore.Cache, lzField.FieldObjectID)
                    If lzDef IsNot Nothing Then leType = lzDef.Type
                End If
                Select Case leType
                    Case FieldDef.FieldType.FileAttachments
                        For Each lzEntry As FileAttachmentsEntry In New FileAttachmentCollection(New SerializedData(lstrValue))
                            ' The file's name is searched with its text.
                            Texts.Add(New FieldText With {.FieldID = lzField.FieldObjectID, .Text = lzEntry.Name & vbCrLf & ReadAttachmentText(rzStore, lzEntry.ItemLibraryID), .Attachment = lzEntry})
                        Next
                    Case FieldDef.FieldType.History
                        Texts.Add(New FieldText With {.FieldID = lzField.FieldObjectID, .Text = HistoryEntryList.PlainText(lstrValue)})
                    Case Else
                        Texts.Add(New FieldText With {.FieldID = lzField.FieldObjectID, .Text = lstrValue, .IsSystem = IsSystemField(lzField.FieldObjectID)})
                End Select
            Next
        End Sub

        Private Shared Function IsSystemField(ByVal rstrFieldID As String) As Boolean
            Dim lstrID As String = rstrFieldID.ToUpperInvariant
            If lstrID.StartsWith("FLD:O$") OrElse lstrID.StartsWith("FLD:A$OLK") OrElse lstrID.StartsWith("FLD:A$LK") Then Return True
            Select Case lstrID
                Case CIObject.FLD_OBJID, CIObject.FLD_STEM, CIObject.FLD_CREATED, CIObject.FLD_UPDATED
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' The text of a file of the item library ("" when it is not a text file or is missing). HTML and XML
        ''' files give their text without tags.
        ''' </summary>
        Friend Shared Function ReadAttachmentText(ByVal rzStore As Store, ByVal rstrILMID As String) As String
            Dim lstrName As String = If(rstrILMID, "")
            If lstrName.StartsWith("FIL:", StringComparison.OrdinalIgnoreCase) Then lstrName = lstrName.Substring(4)
            If lstrName = "" OrElse lstrName.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 Then Return ""
            Dim lstrPath As String = Path.Combine(rzStore.ItemLibraryDirectory, lstrName)
            If Not File.Exists(lstrPath) Then Return ""
            Dim lzBytes() As Byte = File.ReadAllBytes(lstrPath)
            ' Binary files (a NUL byte near the start) have no text preview.
            For lintIndex As Integer = 0 To Math.Min(lzBytes.Length, 8000) - 1
                If lzBytes(lintIndex) = 0 Then Return ""
            Next
            Dim lstrText As String
            Using lzReader As New StreamReader(New MemoryStream(lzBytes), Encoding.UTF8, True)
                lstrText = lzReader.ReadToEnd
            End Using
            Select Case Path.GetExtension(lstrName).ToLowerInvariant
                Case ".htm", ".html", ".xml", ".xhtml"
                    lstrText = WebUtility.HtmlDecode(Regex.Replace(lstrText, "<[^>]*>", " "))
            End Select
            Return lstrText.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        End Function

    End Class

#End Region

End Namespace
