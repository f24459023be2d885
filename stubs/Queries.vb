' Part of the stand-in for the Weltavel servers and their client library: query trees (blocks, conditions, CIQuery, CILinkQuery) and their evaluation.
Imports System.Collections
Imports System.Globalization
Imports System.Text

Namespace ZalvaRen.Weltavel.Common

#Region " Serialized text "

    ''' <summary>
    ''' Serialized object text (queries, field data); ToString gives the text, as for SerializedData.
    ''' </summary>
    Public Class SerializedObject
        Inherits SerializedData

        Public Sub New(ByVal rstrText As String)
            MyBase.New(rstrText)
        End Sub

    End Class

    ''' <summary>
    ''' Writes and reads the bracketed text of serialized queries: every token is "[text]" with \ [ ] escaped
    ''' by a backslash, and a group is "[" followed by its tokens and "]". For example a condition writes
    ''' [QueryCondition][0][FLD:O$CITYPE][0][[Strings][][TYP:$ROOT]].
    ''' </summary>
    Friend Class QueryText

        Private ReadOnly mstrText As String
        Private mintPos As Integer

        Friend Sub New(ByVal rstrText As String)
            mstrText = rstrText
        End Sub

        Friend Shared Sub WriteText(ByVal rzOut As StringBuilder, ByVal rstrValue As String)
            rzOut.Append("["c)
            For Each lchChar As Char In If(rstrValue, "")
                If lchChar = "["c OrElse lchChar = "]"c OrElse lchChar = "\"c Then rzOut.Append("\"c)
                rzOut.Append(lchChar)
            Next
            rzOut.Append("]"c)
        End Sub

        ''' <summary>
        ''' True when the next token is a group (its "[" is followed by another "[").
        ''' </summary>
        Friend Function NextIsGroup() As Boolean
            Return mintPos + 1 < mstrText.Length AndAlso mstrText(mintPos) = "["c AndAlso mstrText(mintPos + 1) = "["c
        End Function

        Friend ReadOnly Property AtGroupEnd As Boolean
            Get
                Return mintPos >= mstrText.Length OrElse mstrText(mintPos) = "]"c
            End Get
        End Property

        Friend Function ReadText() As String
            Expect("["c)
            Dim lzValue As New StringBuilder
            Do
                If mintPos >= mstrText.Length Then Throw New FormatException("Unterminated token in serialized query")
                Dim lchChar As Char = mstrText(mintPos)
                mintPos += 1
                If lchChar = "\"c AndAlso mintPos < mstrText.Length Then
                    lzValue.Append(mstrText(mintPos))
                    mintPos += 1
                ElseIf lchChar = "]"c Then
                    Exit Do
                Else
                    lzValue.Append(lchChar)
                End If
            Loop
            Return lzValue.ToString
        End Function

        Friend Function ReadInteger() As Integer
            Return Integer.Parse(ReadText(), CultureInfo.InvariantCulture)
        End Function

        Friend Function ReadBoolean() As Boolean
            Return ReadText() = "1"
        End Function

        Friend Sub BeginGroup()
            Expect("["c)
        End Sub

        Friend Sub EndGroup()
            Expect("]"c)
        End Sub

        Private Sub Expect(ByVal rchChar As Char)
            If mintPos >= mstrText.Length OrElse mstrText(mintPos) <> rchChar Then
                Throw New FormatException(String.Format("Serialized query: '{0}' expected at position {1}", rchChar, mintPos))
            End If
            mintPos += 1
        End Sub

    End Class

#End Region

#Region " Exceptions "

    ''' <summary>
    ''' CQL syntax error; the message is shown to the user.
    ''' </summary>
    Public Class CQLParserException
        Inherits Exception

        Public Sub New(ByVal rstrMessage As String)
            MyBase.New(rstrMessage)
        End Sub

    End Class

    ''' <summary>
    ''' Unknown or invalid field in a query. It is a CQLParserException too, so callers of the parser
    ''' that catch CQLParserException also see unknown field names.
    ''' </summary>
    Public Class QueryFieldException
        Inherits CQLParserException

        Public Sub New(ByVal rstrMessage As String)
            MyBase.New(rstrMessage)
        End Sub

    End Class

    ''' <summary>
    ''' The query needs data held by the servers (linked items, sub-queries) and cannot be evaluated
    ''' against a single item on the client.
    ''' </summary>
    Public Class CannotEvaluateQueryException
        Inherits Exception

        Public Sub New(ByVal rstrMessage As String)
            MyBase.New(rstrMessage)
        End Sub

    End Class

#End Region

#Region " Query blocks "

    ''' <summary>
    ''' Base of query expression nodes: conditions, AND/OR blocks, linked-item and stem-of-version blocks.
    ''' A block can be negated, evaluated against a CI and serialized.
    ''' </summary>
    Public MustInherit Class QueryBlock

        Public Property [NOT] As Boolean

        ''' <summary>
        ''' Client-side match test of one item (used for live updates of lists). Blocks that need the
        ''' servers' data throw CannotEvaluateQueryException.
        ''' </summary>
        Public Function Evaluate(ByVal rzCI As CIObject) As Boolean
            Return Matches(New QueryTarget(rzCI), New QueryContext(Store.Current, Nothing, False))
        End Function

        Public Function SerializeObject() As SerializedObject
            Dim lzOut As New StringBuilder
            Serialize(lzOut)
            Return New SerializedObject(lzOut.ToString)
        End Function

        ''' <summary>
        ''' Test including the NOT flag.
        ''' </summary>
        Friend Function Matches(ByVal rzTarget As QueryTarget, ByVal rzContext As QueryContext) As Boolean
            Return Test(rzTarget, rzContext) Xor Me.NOT
        End Function

        Friend MustOverride Function Test(ByVal rzTarget As QueryTarget, ByVal rzContext As QueryContext) As Boolean

        Friend MustOverride Sub Serialize(ByVal rzOut As StringBuilder)

        ''' <summary>
        ''' Reads one block written by Serialize (the group brackets included).
        ''' </summary>
        Friend Shared Function Deserialize(ByVal rzIn As QueryText) As QueryBlock
            rzIn.BeginGroup()
            Dim lstrKind As String = rzIn.ReadText()
            Dim lblnNot As Boolean = rzIn.ReadBoolean()
            Dim lzBlock As QueryBlock
            Select Case lstrKind
                Case "QueryCondition"
                    lzBlock = QueryCondition.ReadBody(rzIn)
                Case "QueryAND", "QueryOR"
                    Dim lzBlocks As New List(Of QueryBlock)
                    Do While Not rzIn.AtGroupEnd
                        lzBlocks.Add(Deserialize(rzIn))
                    Loop
                    If lstrKind = "QueryAND" Then
                        lzBlock = New QueryAND(lzBlocks.ToArray)
                    Else
                        lzBlock = New QueryOR(lzBlocks.ToArray)
                    End If
                Case "QueryLinkedItems"
                    Dim lstrObjID As String = rzIn.ReadText()
                    lzBlock = New QueryLinkedItems(lstrObjID, New ValidLinkKey(rzIn.ReadText()))
                Case "QueryStemsOfVersions"
                    lzBlock = New QueryStemsOfVersions(New KeyList(QueryCondition.ReadValues(rzIn).Values))
                Case Else
                    Throw New FormatException("Unknown query block in serialized query: " & lstrKind)
            End Select
            lzBlock.NOT = lblnNot
            rzIn.EndGroup()
            Return lzBlock
        End Function

        Friend Sub WriteHeader(ByVal rzOut As StringBuilder, ByVal rstrKind As String)
            QueryText.WriteText(rzOut, rstrKind)
            QueryText.WriteText(rzOut, If(Me.NOT, "1", "0"))
        End Sub

    End Class

    ''' <summary>
    ''' A condition "field operator value(s)". Values are strings, or a sub-query (CILinkQuery: the items at
    ''' the far end of the matching links; CIQuery: the matching items).
    ''' </summary>
    Public Class QueryCondition
        Inherits QueryBlock

        ''' <summary>
        ''' Condition operators. The numbers are stored in serialized queries (eqEqualTo = 0, eqIsNotBlank = 13).
        ''' </summary>
        Public Enum QueryOperator
            eqEqualTo = 0
            eqNotEqualTo = 1
            eqGreaterThan = 2
            eqGreaterThanOrEqualTo = 3
            eqLessThan = 4
            eqLessThanOrEqualTo = 5
            ''' <summary>Contains the text.</summary>
            eqMatches = 6
            ''' <summary>Begins with the text.</summary>
            eqOnOrBefore = 7
            ''' <summary>Ends with the text.</summary>
            eqOnOrAfter = 8
            ''' <summary>Matches a pattern with % (any text) and _ (one character).</summary>
            [Like] = 9
            eqIsIn = 10
            eqIsNotIn = 11
            eqIsBlank = 12
            eqIsNotBlank = 13
            ''' <summary>Matches one of several patterns, e.g. "GRP:1/%" or "%/USR:2" on owner and assignee fields.</summary>
            ContainsOneOf = 14
            eqIsNotBetween = 15
        End Enum

        Private ReadOnly mstrFieldID As String
        Private ReadOnly meOperator As QueryOperator
        Private ReadOnly mzValues As New List(Of String)
        Private mzSubQuery As Object

        Public Sub New(ByVal rstrFieldID As String, ByVal reOperator As QueryOperator)
            If String.IsNullOrWhiteSpace(rstrFieldID) Then Throw New QueryFieldException("A query condition needs a field")
            mstrFieldID = rstrFieldID
            meOperator = reOperator
        End Sub

        ''' <summary>
        ''' rValue: a String, any list of strings (KeyList, Strings, Keys), or a CILinkQuery / CIQuery sub-query.
        ''' </summary>
        Public Sub New(ByVal rstrFieldID As String, ByVal reOperator As QueryOperator, ByVal rValue As Object)
            Me.New(rstrFieldID, reOperator)
            Select Case True
                Case rValue Is Nothing
                Case TypeOf rValue Is CILinkQuery, TypeOf rValue Is CIQuery
                    mzSubQuery = rValue
                Case TypeOf rValue Is String
                    mzValues.Add(CStr(rValue))
                Case TypeOf rValue Is IEnumerable
                    For Each lValue As Object In DirectCast(rValue, IEnumerable)
                        mzValues.Add(If(lValue Is Nothing, "", lValue.ToString))
                    Next
                Case Else
                    mzValues.Add(rValue.ToString)
            End Select
        End Sub

        Public Sub AddValue(ByVal rstrValue As String)
            mzValues.Add(If(rstrValue, ""))
        End Sub

        Public Function GetValues() As Strings
            Return New Strings(mzValues)
        End Function

        Public ReadOnly Property ValueCount As Integer
            Get
                Return mzValues.Count
            End Get
        End Property

        Public ReadOnly Property FieldName As String
            Get
                Return mstrFieldID
            End Get
        End Property

        Public ReadOnly Property [Operator] As QueryOperator
            Get
                Return meOperator
            End Get
        End Property

        ''' <summary>
        ''' Label of an operator for combo boxes.
        ''' </summary>
        Public Shared Function OperatorToString(ByVal reOperator As QueryOperator) As String
            Select Case reOperator
                Case QueryOperator.eqEqualTo : Return "="
                Case QueryOperator.eqNotEqualTo : Return "<>"
                Case QueryOperator.eqGreaterThan : Return ">"
                Case QueryOperator.eqGreaterThanOrEqualTo : Return ">="
                Case QueryOperator.eqLessThan : Return "<"
                Case QueryOperator.eqLessThanOrEqualTo : Return "<="
                Case QueryOperator.eqMatches : Return "Contains"
                Case QueryOperator.eqOnOrBefore : Return "Begins with"
                Case QueryOperator.eqOnOrAfter : Return "Ends with"
                Case QueryOperator.Like : Return "Like"
                Case QueryOperator.eqIsIn : Return "Is one of"
                Case QueryOperator.eqIsNotIn : Return "Is not one of"
                Case QueryOperator.eqIsBlank : Return "Is blank"
                Case QueryOperator.eqIsNotBlank : Return "Is not blank"
                Case QueryOperator.ContainsOneOf : Return "Matches one of"
                Case QueryOperator.eqIsNotBetween : Return "Matches none of"
                Case Else : Return reOperator.ToString
            End Select
        End Function

        Friend Overrides Function Test(ByVal rzTarget As QueryTarget, ByVal rzContext As QueryContext) As Boolean
            Dim lzFieldValues As List(Of String) = QueryTarget.ToStrings(rzTarget.GetValue(mstrFieldID))
            Dim lzValues As IEnumerable(Of String) = mzValues
            If mzSubQuery IsNot Nothing Then lzValues = rzContext.GetSubQueryIDs(mzSubQuery)

            ' An item type matches its own ID and the IDs of the types it inherits from.
            If mstrFieldID.Equals("FLD:O$CITYPE", StringComparison.OrdinalIgnoreCase) AndAlso rzContext.Store IsNot Nothing Then
                Select Case meOperator
                    Case QueryOperator.eqEqualTo, QueryOperator.eqNotEqualTo, QueryOperator.eqIsIn, QueryOperator.eqIsNotIn, QueryOperator.ContainsOneOf, QueryOperator.eqIsNotBetween
                        Dim lzLineage As New List(Of String)
                        For Each lstrTypeID As String In lzFieldValues
                            lzLineage.Add(lstrTypeID)
                            If rzContext.Store.Cache.CITypes.Exists(lstrTypeID) Then
                                For Each lstrAncestor As String In rzContext.Store.Cache.CITypes.GetAncestors(lstrTypeID)
                                    If Not lzLineage.Contains(lstrAncestor) Then lzLineage.Add(lstrAncestor)
                                Next
                            End If
                        Next
                        lzFieldValues = lzLineage
                End Select
            End If

            Select Case meOperator
                Case QueryOperator.eqIsBlank
                    Return IsBlank(lzFieldValues)
                Case QueryOperator.eqIsNotBlank
                    Return Not IsBlank(lzFieldValues)
                Case QueryOperator.eqEqualTo
                    If Not lzValues.Any Then Return IsBlank(lzFieldValues)
                    Return lzFieldValues.Any(Function(f) lzValues.Any(Function(v) CompareValues(f, v) = 0))
                Case QueryOperator.eqNotEqualTo
                    If Not lzValues.Any Then Return Not IsBlank(lzFieldValues)
                    Return Not lzFieldValues.Any(Function(f) lzValues.Any(Function(v) CompareValues(f, v) = 0))
                Case QueryOperator.eqIsIn
                    Return SplitParts(lzFieldValues).Any(Function(f) lzValues.Any(Function(v) CompareValues(f, v) = 0))
                Case QueryOperator.eqIsNotIn
                    Return Not SplitParts(lzFieldValues).Any(Function(f) lzValues.Any(Function(v) CompareValues(f, v) = 0))
                Case QueryOperator.eqGreaterThan, QueryOperator.eqGreaterThanOrEqualTo, QueryOperator.eqLessThan, QueryOperator.eqLessThanOrEqualTo
                    If IsBlank(lzFieldValues) OrElse Not lzValues.Any Then Return False
                    Dim lintCompare As Integer = CompareValues(lzFieldValues(0), lzValues.First)
                    Select Case meOperator
                        Case QueryOperator.eqGreaterThan : Return lintCompare > 0
                        Case QueryOperator.eqGreaterThanOrEqualTo : Return lintCompare >= 0
                        Case QueryOperator.eqLessThan : Return lintCompare < 0
                        Case Else : Return lintCompare <= 0
                    End Select
                Case QueryOperator.eqMatches
                    Return lzFieldValues.Any(Function(f) lzValues.Any(Function(v) f.IndexOf(v, StringComparison.OrdinalIgnoreCase) >= 0))
                Case QueryOperator.eqOnOrBefore
                    Return lzFieldValues.Any(Function(f) lzValues.Any(Function(v) f.StartsWith(v, StringComparison.OrdinalIgnoreCase)))
                Case QueryOperator.eqOnOrAfter
                    Return lzFieldValues.Any(Function(f) lzValues.Any(Function(v) f.EndsWith(v, StringComparison.OrdinalIgnoreCase)))
                Case QueryOperator.Like
                    Return lzFieldValues.Any(Function(f) lzValues.Any(Function(v) IsGroupUserLike(f, v)))
                Case QueryOperator.ContainsOneOf
                    Return SplitParts(lzFieldValues).Any(Function(f) lzValues.Any(Function(v) IsGroupUserLike(f, v)))
                Case QueryOperator.eqIsNotBetween
                    Return Not SplitParts(lzFieldValues).Any(Function(f) lzValues.Any(Function(v) IsGroupUserLike(f, v)))
                Case Else
                    Throw New UnexpectedEnumValueException(Of QueryOperator)(meOperator)
            End Select
        End Function

        Friend Overrides Sub Serialize(ByVal rzOut As StringBuilder)
            rzOut.Append("["c)
            WriteHeader(rzOut, "QueryCondition")
            QueryText.WriteText(rzOut, mstrFieldID)
            QueryText.WriteText(rzOut, CInt(meOperator).ToString(CultureInfo.InvariantCulture))
            WriteValues(rzOut, mzValues, mzSubQuery)
            rzOut.Append("]"c)
        End Sub

        ''' <summary>
        ''' Values group: [[Strings][sub-query or empty][value]...].
        ''' </summary>
        Friend Shared Sub WriteValues(ByVal rzOut As StringBuilder, ByVal rzValues As IEnumerable(Of String), ByVal rzSubQuery As Object)
            rzOut.Append("["c)
            QueryText.WriteText(rzOut, "Strings")
            If rzSubQuery Is Nothing Then
                QueryText.WriteText(rzOut, "")
            ElseIf TypeOf rzSubQuery Is CIQuery Then
                DirectCast(rzSubQuery, CIQuery).Serialize(rzOut)
            Else
                DirectCast(rzSubQuery, CILinkQuery).Serialize(rzOut)
            End If
            For Each lstrValue As String In rzValues
                QueryText.WriteText(rzOut, lstrValue)
            Next
            rzOut.Append("]"c)
        End Sub

        Friend Class ValuesRead
            Friend Values As New List(Of String)
            Friend SubQuery As Object
        End Class

        Friend Shared Function ReadValues(ByVal rzIn As QueryText) As ValuesRead
            Dim lzRead As New ValuesRead
            rzIn.BeginGroup()
            rzIn.ReadText() ' "Strings"
            If rzIn.NextIsGroup Then
                lzRead.SubQuery = ReadSubQuery(rzIn)
            ElseIf Not rzIn.AtGroupEnd Then
                rzIn.ReadText()
            End If
            Do While Not rzIn.AtGroupEnd
                lzRead.Values.Add(rzIn.ReadText())
            Loop
            rzIn.EndGroup()
            Return lzRead
        End Function

        Private Shared Function ReadSubQuery(ByVal rzIn As QueryText) As Object
            rzIn.BeginGroup()
            Dim lstrKind As String = rzIn.ReadText()
            Dim lzQuery As Object
            If lstrKind = "CIQuery" Then
                lzQuery = CIQuery.ReadBody(rzIn)
            Else
                lzQuery = CILinkQuery.ReadBody(rzIn)
            End If
            rzIn.EndGroup()
            Return lzQuery
        End Function

        Friend Shared Function ReadBody(ByVal rzIn As QueryText) As QueryCondition
            Dim lstrField As String = rzIn.ReadText()
            Dim leOperator As QueryOperator = CType(rzIn.ReadInteger(), QueryOperator)
            Dim lzRead As ValuesRead = ReadValues(rzIn)
            If lzRead.SubQuery IsNot Nothing Then Return New QueryCondition(lstrField, leOperator, lzRead.SubQuery)
            Return New QueryCondition(lstrField, leOperator, lzRead.Values)
        End Function

#Region " Value comparison "

        Private Shared Function IsBlank(ByVal rzValues As List(Of String)) As Boolean
            Return rzValues.All(Function(v) v.Trim = "")
        End Function

        ''' <summary>
        ''' The values and, for list fields, their parts (separated by line breaks, commas, semicolons or bars).
        ''' </summary>
        Private Shared Function SplitParts(ByVal rzValues As List(Of String)) As List(Of String)
            Dim lzParts As New List(Of String)(rzValues)
            For Each lstrValue As String In rzValues
                For Each lstrPart As String In lstrValue.Split(New String() {vbCrLf, vbLf, ",", ";", "|"}, StringSplitOptions.RemoveEmptyEntries)
                    If lstrPart.Trim <> lstrValue Then lzParts.Add(lstrPart.Trim)
                Next
            Next
            Return lzParts
        End Function

        ''' <summary>
        ''' Compares as numbers when both values are numbers (True/False count as 1/0), as dates when both
        ''' are dates, else as text ignoring case.
        ''' </summary>
        Friend Shared Function CompareValues(ByVal rstrA As String, ByVal rstrB As String) As Integer
            Dim lstrA As String = NormaliseBoolean(rstrA.Trim)
            Dim lstrB As String = NormaliseBoolean(rstrB.Trim)
            Dim ldblA, ldblB As Double
            If Double.TryParse(lstrA, NumberStyles.Float, CultureInfo.InvariantCulture, ldblA) AndAlso Double.TryParse(lstrB, NumberStyles.Float, CultureInfo.InvariantCulture, ldblB) Then
                Return ldblA.CompareTo(ldblB)
            End If
            Dim ldtA, ldtB As Date
            If TryParseDate(lstrA, ldtA) AndAlso TryParseDate(lstrB, ldtB) Then
                Return ldtA.CompareTo(ldtB)
            End If
            Return String.Compare(lstrA, lstrB, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function NormaliseBoolean(ByVal rstrValue As String) As String
            If rstrValue.Equals("True", StringComparison.OrdinalIgnoreCase) Then Return "1"
            If rstrValue.Equals("False", StringComparison.OrdinalIgnoreCase) Then Return "0"
            Return rstrValue
        End Function

        Private Shared Function TryParseDate(ByVal rstrValue As String, ByRef rdtValue As Date) As Boolean
            If rstrValue.Length < 6 OrElse Not rstrValue.Any(Function(c) Char.IsDigit(c)) Then Return False
            If Date.TryParseExact(rstrValue, {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, rdtValue) Then Return True
            Return Date.TryParse(rstrValue, CultureInfo.CurrentCulture, DateTimeStyles.None, rdtValue)
        End Function

        ''' <summary>
        ''' IsLike for group/user values: against a "group/user" pattern a bare group ID counts as "group/"
        ''' and a bare user ID as "/user" or as that user in any group ("group/user" with no wildcard).
        ''' </summary>
        Private Shared Function IsGroupUserLike(ByVal rstrValue As String, ByVal rstrPattern As String) As Boolean
            If IsLike(rstrValue, rstrPattern) Then Return True
            If rstrPattern.IndexOf("/"c) < 0 OrElse rstrValue.IndexOf("/"c) >= 0 OrElse rstrValue = "" Then Return False
            If IsLike(rstrValue & "/", rstrPattern) OrElse IsLike("/" & rstrValue, rstrPattern) Then Return True
            ' A user on their own (no group) is that user in any group.
            Return rstrValue.StartsWith("USR:", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(rstrValue, rstrPattern.Substring(rstrPattern.IndexOf("/"c) + 1), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Pattern match ignoring case: % is any text, _ one character (* and ? as well).
        ''' </summary>
        Friend Shared Function IsLike(ByVal rstrValue As String, ByVal rstrPattern As String) As Boolean
            Dim lzRegex As New StringBuilder("^")
            For Each lchChar As Char In rstrPattern
                Select Case lchChar
                    Case "%"c, "*"c : lzRegex.Append(".*")
                    Case "_"c, "?"c : lzRegex.Append(".")
                    Case Else : lzRegex.Append(System.Text.RegularExpressions.Regex.Escape(lchChar.ToString))
                End Select
            Next
            lzRegex.Append("$")
            Return System.Text.RegularExpressions.Regex.IsMatch(rstrValue, lzRegex.ToString, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Base of QueryAND and QueryOR: the blocks they join, serialized under the kind's name.
    ''' </summary>
    Public MustInherit Class QueryBlockList
        Inherits QueryBlock

        Private ReadOnly mstrKind As String
        Private ReadOnly mzBlocks As New List(Of QueryBlock)

        Protected Sub New(ByVal rstrKind As String, ByVal rzBlocks() As QueryBlock)
            mstrKind = rstrKind
            mzBlocks.AddRange(rzBlocks.Where(Function(b) b IsNot Nothing))
        End Sub

        Public ReadOnly Property QueryBlocks As List(Of QueryBlock)
            Get
                Return mzBlocks
            End Get
        End Property

        Friend Overrides Sub Serialize(ByVal rzOut As StringBuilder)
            rzOut.Append("["c)
            WriteHeader(rzOut, mstrKind)
            For Each lzBlock As QueryBlock In mzBlocks
                lzBlock.Serialize(rzOut)
            Next
            rzOut.Append("]"c)
        End Sub

    End Class

    ''' <summary>
    ''' AND of query blocks (an empty AND matches everything).
    ''' </summary>
    Public Class QueryAND
        Inherits QueryBlockList

        Public Sub New(ByVal ParamArray rzBlocks() As QueryBlock)
            MyBase.New("QueryAND", rzBlocks)
        End Sub

        Friend Overrides Function Test(ByVal rzTarget As QueryTarget, ByVal rzContext As QueryContext) As Boolean
            Return QueryBlocks.All(Function(b) b.Matches(rzTarget, rzContext))
        End Function

    End Class

    ''' <summary>
    ''' OR of query blocks (an empty OR matches nothing).
    ''' </summary>
    Public Class QueryOR
        Inherits QueryBlockList

        Public Sub New(ByVal ParamArray rzBlocks() As QueryBlock)
            MyBase.New("QueryOR", rzBlocks)
        End Sub

        Friend Overrides Function Test(ByVal rzTarget As QueryTarget, ByVal rzContext As QueryContext) As Boolean
            Return QueryBlocks.Any(Function(b) b.Matches(rzTarget, rzContext))
        End Function

    End Class

    ''' <summary>
    ''' Matches the items linked to an item through a valid link key (the far ends of its links).
    ''' </summary>
    Public Class QueryLinkedItems
        Inherits QueryBlock

        Private ReadOnly mstrObjID As String
        Private ReadOnly mzValidLinkKey As ValidLinkKey

        Public Sub New(ByVal rstrObjID As String, ByVal rzValidLinkKey As ValidLinkKey)
            mstrObjID = rstrObjID
            mzValidLinkKey = rzValidLinkKey
        End Sub

        Friend Overrides Function Test(ByVal rzTarget As QueryTarget, ByVal rzContext As QueryContext) As Boolean
            Return rzContext.GetLinkedItemIDs(mstrObjID, mzValidLinkKey).Contains(rzTarget.ObjectID)
        End Function

        Friend Overrides Sub Serialize(ByVal rzOut As StringBuilder)
            rzOut.Append("["c)
            WriteHeader(rzOut, "QueryLinkedItems")
            QueryText.WriteText(rzOut, mstrObjID)
            QueryText.WriteText(rzOut, mzValidLinkKey.ToString)
            rzOut.Append("]"c)
        End Sub

    End Class

    ''' <summary>
    ''' Matches the stems of the given versions.
    ''' </summary>
    Public Class QueryStemsOfVersions
        Inherits QueryBlock

        Private ReadOnly mzVersionObjIDs As New List(Of String)

        Public Sub New(ByVal rzVersionObjIDs As KeyList)
            mzVersionObjIDs.AddRange(rzVersionObjIDs)
        End Sub

        Friend Overrides Function Test(ByVal rzTarget As QueryTarget, ByVal rzContext As QueryContext) As Boolean
            Return rzContext.GetStemIDs(mzVersionObjIDs).Contains(rzTarget.ObjectID)
        End Function

        Friend Overrides Sub Serialize(ByVal rzOut As StringBuilder)
            rzOut.Append("["c)
            WriteHeader(rzOut, "QueryStemsOfVersions")
            QueryCondition.WriteValues(rzOut, mzVersionObjIDs, Nothing)
            rzOut.Append("]"c)
        End Sub

    End Class

#End Region

#Region " Queries "

    ''' <summary>
    ''' A query for items (CIs, stems, versions): object kind, detail levels, a where block and the final
    ''' state flag; or rebuilt from its serialized text.
    ''' </summary>
    Public Class CIQuery

        Private meObjType As CIObject.CIObjectType
        Private meCIDetail As ge_CIDetail
        Private meCIVDetail As ge_CIDetail
        Private meStemDetail As ge_CIDetail
        Private mzWhere As QueryBlock
        Private mblnFlag2 As Boolean
        Private mblnFlag4 As Boolean

        Public Property IgnoreItemsInFinalState As Boolean

        ''' <summary>
        ''' rExtra is always Nothing in callers and is not kept.
        ''' </summary>
        Public Sub New(ByVal reObjType As CIObject.CIObjectType, ByVal reCIDetail As ge_CIDetail, ByVal reCIVDetail As ge_CIDetail, ByVal reStemDetail As ge_CIDetail, ByVal rzWhere As QueryBlock, ByVal rblnIgnoreItemsInFinalState As Boolean, ByVal rblnFlag2 As Boolean, ByVal rExtra As Object, ByVal rblnFlag4 As Boolean)
            meObjType = reObjType
            meCIDetail = reCIDetail
            meCIVDetail = reCIVDetail
            meStemDetail = reStemDetail
            mzWhere = rzWhere
            Me.IgnoreItemsInFinalState = rblnIgnoreItemsInFinalState
            mblnFlag2 = rblnFlag2
            mblnFlag4 = rblnFlag4
        End Sub

        Public Sub New(ByVal rzSerialized As SerializedObject)
            Dim lzIn As New QueryText(rzSerialized.ToString)
            lzIn.BeginGroup()
            If lzIn.ReadText() <> "CIQuery" Then Throw New FormatException("Not a serialized CIQuery")
            CopyFrom(ReadBody(lzIn))
            lzIn.EndGroup()
        End Sub

        Public Function SerializeObject() As SerializedObject
            Dim lzOut As New StringBuilder
            Serialize(lzOut)
            Return New SerializedObject(lzOut.ToString)
        End Function

        Friend ReadOnly Property ObjType As CIObject.CIObjectType
            Get
                Return meObjType
            End Get
        End Property

        Friend ReadOnly Property Where As QueryBlock
            Get
                Return mzWhere
            End Get
        End Property

        ''' <summary>
        ''' A query for versions only that reads items above identity (CI detail basic or more) also
        ''' returns the stems of the versions it finds, at that level, after the versions.
        ''' </summary>
        Friend ReadOnly Property IncludesStemsOfVersions As Boolean
            Get
                Return meObjType = CIObject.CIObjectType.CIVersion AndAlso meCIDetail >= ge_CIDetail.basicAttributes
            End Get
        End Property

        ''' <summary>
        ''' The detail level results of a kind are read at: versions at the version level, every other item
        ''' at the CI level. A query always gives items (callers read its results with GetCIObject /
        ''' GetCIVersion), so None and IdentityOnly read basic attributes. In a query that also gives the stems
        ''' of its versions (IncludesStemsOfVersions) the CI level covers the versions' item part too: they are
        ''' read at the higher of the two levels.
        ''' </summary>
        Friend Function DetailFor(ByVal reKind As CIObject.CIObjectType) As ge_CIDetail
            Dim leDetail As ge_CIDetail = If(reKind = CIObject.CIObjectType.CIVersion, meCIVDetail, meCIDetail)
            If reKind = CIObject.CIObjectType.CIVersion AndAlso IncludesStemsOfVersions AndAlso meCIDetail > leDetail Then leDetail = meCIDetail
            If leDetail <= ge_CIDetail.IdentityOnly Then leDetail = ge_CIDetail.basicAttributes
            Return leDetail
        End Function

        Private Sub CopyFrom(ByVal rzOther As CIQuery)
            meObjType = rzOther.meObjType
            meCIDetail = rzOther.meCIDetail
            meCIVDetail = rzOther.meCIVDetail
            meStemDetail = rzOther.meStemDetail
            mzWhere = rzOther.mzWhere
            Me.IgnoreItemsInFinalState = rzOther.IgnoreItemsInFinalState
            mblnFlag2 = rzOther.mblnFlag2
            mblnFlag4 = rzOther.mblnFlag4
        End Sub

        Friend Sub Serialize(ByVal rzOut As StringBuilder)
            rzOut.Append("["c)
            QueryText.WriteText(rzOut, "CIQuery")
            For Each lintValue As Integer In {CInt(meObjType), CInt(meCIDetail), CInt(meCIVDetail), CInt(meStemDetail)}
                QueryText.WriteText(rzOut, lintValue.ToString(CultureInfo.InvariantCulture))
            Next
            For Each lblnValue As Boolean In {Me.IgnoreItemsInFinalState, mblnFlag2, mblnFlag4}
                QueryText.WriteText(rzOut, If(lblnValue, "1", "0"))
            Next
            If mzWhere Is Nothing Then QueryText.WriteText(rzOut, "") Else mzWhere.Serialize(rzOut)
            rzOut.Append("]"c)
        End Sub

        ''' <summary>
        ''' Reads the part after the "[CIQuery]" token.
        ''' </summary>
        Friend Shared Function ReadBody(ByVal rzIn As QueryText) As CIQuery
            Dim leObjType As CIObject.CIObjectType = CType(rzIn.ReadInteger(), CIObject.CIObjectType)
            Dim leCIDetail As ge_CIDetail = CType(rzIn.ReadInteger(), ge_CIDetail)
            Dim leCIVDetail As ge_CIDetail = CType(rzIn.ReadInteger(), ge_CIDetail)
            Dim leStemDetail As ge_CIDetail = CType(rzIn.ReadInteger(), ge_CIDetail)
            Dim lblnIgnoreFinal As Boolean = rzIn.ReadBoolean()
            Dim lblnFlag2 As Boolean = rzIn.ReadBoolean()
            Dim lblnFlag4 As Boolean = rzIn.ReadBoolean()
            Dim lzWhere As QueryBlock = Nothing
            If rzIn.NextIsGroup Then lzWhere = QueryBlock.Deserialize(rzIn) Else rzIn.ReadText()
            Return New CIQuery(leObjType, leCIDetail, leCIVDetail, leStemDetail, lzWhere, lblnIgnoreFinal, lblnFlag2, Nothing, lblnFlag4)
        End Function

    End Class

    ''' <summary>
    ''' A query for links, for Session.Query and as a sub-query value of a condition. Its where block sees each
    ''' link from both ends: FLD:A$OLKOBJ1ID is the near end, FLD:A$OLKOBJ2ID the far end and FLD:A$OLKDIR the
    ''' direction as seen from the near end.
    ''' </summary>
    Public Class CILinkQuery

        Private ReadOnly meDetail As ge_CILinkDetail
        Private ReadOnly mzWhere As QueryBlock
        Private ReadOnly mblnFlag As Boolean
        Private ReadOnly mblnIgnoreItemsInFinalState As Boolean

        Public Sub New(ByVal reDetail As ge_CILinkDetail, ByVal rzWhere As QueryBlock, ByVal rblnFlag As Boolean, ByVal rblnIgnoreItemsInFinalState As Boolean)
            meDetail = reDetail
            mzWhere = rzWhere
            mblnFlag = rblnFlag
            mblnIgnoreItemsInFinalState = rblnIgnoreItemsInFinalState
        End Sub

        Friend ReadOnly Property Where As QueryBlock
            Get
                Return mzWhere
            End Get
        End Property

        ''' <summary>
        ''' Links whose far end is in a final state are left out.
        ''' </summary>
        Friend ReadOnly Property IgnoreItemsInFinalState As Boolean
            Get
                Return mblnIgnoreItemsInFinalState
            End Get
        End Property

        Friend Sub Serialize(ByVal rzOut As StringBuilder)
            rzOut.Append("["c)
            QueryText.WriteText(rzOut, "CILinkQuery")
            QueryText.WriteText(rzOut, CInt(meDetail).ToString(CultureInfo.InvariantCulture))
            QueryText.WriteText(rzOut, If(mblnFlag, "1", "0"))
            QueryText.WriteText(rzOut, If(mblnIgnoreItemsInFinalState, "1", "0"))
            If mzWhere Is Nothing Then QueryText.WriteText(rzOut, "") Else mzWhere.Serialize(rzOut)
            rzOut.Append("]"c)
        End Sub

        Friend Shared Function ReadBody(ByVal rzIn As QueryText) As CILinkQuery
            Dim leDetail As ge_CILinkDetail = CType(rzIn.ReadInteger(), ge_CILinkDetail)
            Dim lblnFlag As Boolean = rzIn.ReadBoolean()
            Dim lblnIgnoreFinal As Boolean = rzIn.ReadBoolean()
            Dim lzWhere As QueryBlock = Nothing
            If rzIn.NextIsGroup Then lzWhere = QueryBlock.Deserialize(rzIn) Else rzIn.ReadText()
            Return New CILinkQuery(leDetail, lzWhere, lblnFlag, lblnIgnoreFinal)
        End Function

    End Class

#End Region

End Namespace
