' Part of the stand-in for the Weltavel servers and their client library: the CQL parser (CQL text into a CIQuery).
Imports System.Text

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' Parses CQL into a CIQuery and the item type it selects. The CQL the web client writes:
    ''' <code>
    ''' FIND type [VERSION] [WHERE condition]
    ''' condition := condition OR condition | condition AND condition | NOT condition | ( condition )
    '''            | field op values | field [NOT] IN ( values ) | field [NOT] LIKE value
    '''            | field CONTAINS value | field BEGINS [WITH] value | field ENDS [WITH] value
    '''            | field IS [NOT] BLANK | link ( FIND type [VERSION] [WHERE condition] )
    ''' op := = | &lt;&gt; | != | &gt; | &gt;= | &lt; | &lt;=        values := value [, value ...]
    ''' </code>
    ''' Types, fields and links are named by name or ID, in [brackets] when they hold other characters than
    ''' letters, digits and . : $ @ _ -; values are 'quoted' ('' for a quote) or plain words and numbers.
    ''' Buckets, statuses and item types may be given by name. A link condition holds for items linked with
    ''' that link text to an item the inner FIND finds. Keywords ignore case.
    ''' </summary>
    Public Class CQLParser

        ''' <summary>
        ''' A parse result: the query.
        ''' </summary>
        Public Class ParseResult

            Private ReadOnly mzQuery As CIQuery

            Friend Sub New(ByVal rzQuery As CIQuery)
                mzQuery = rzQuery
            End Sub

            Public ReadOnly Property Query As CIQuery
                Get
                    Return mzQuery
                End Get
            End Property

        End Class

        ''' <summary>
        ''' The query and the item type it selects.
        ''' </summary>
        Public Class CiQueryAndItemType
            Inherits ParseResult

            Private ReadOnly mzItemType As ItemType

            Friend Sub New(ByVal rzQuery As CIQuery, ByVal rzItemType As ItemType)
                MyBase.New(rzQuery)
                mzItemType = rzItemType
            End Sub

            Public ReadOnly Property ItemType As ItemType
                Get
                    Return mzItemType
                End Get
            End Property

        End Class

        Private Enum TokenKind
            Word
            Name
            Text
            Symbol
            [End]
        End Enum

        Private Class Token
            Friend Kind As TokenKind
            Friend Value As String
            Friend Position As Integer
        End Class

        Private ReadOnly mzCache As SessionCache
        Private ReadOnly mstrCql As String
        Private ReadOnly mzTokens As New List(Of Token)
        Private mintIndex As Integer

        Private Sub New(ByVal rstrCql As String, ByVal rzCache As SessionCache)
            mstrCql = If(rstrCql, "")
            mzCache = rzCache
            Tokenise()
        End Sub

        ''' <summary>
        ''' Parses CQL text; throws CQLParserException (QueryFieldException for unknown fields) on bad text.
        ''' </summary>
        Public Shared Function Parse(ByVal rstrCql As String, ByVal rzCache As SessionCache) As CiQueryAndItemType
            Dim lzParser As New CQLParser(rstrCql, rzCache)
            Dim lzItemType As ItemType = Nothing
            Dim lzQuery As CIQuery = lzParser.ParseFind(lzItemType)
            If lzParser.Current.Kind <> TokenKind.End Then lzParser.Fail("Unexpected '" & lzParser.Current.Value & "'")
            Return New CiQueryAndItemType(lzQuery, lzItemType)
        End Function

#Region " Tokens "

        Private Sub Tokenise()
            Dim lintPos As Integer = 0
            Do
                Do While lintPos < mstrCql.Length AndAlso Char.IsWhiteSpace(mstrCql(lintPos))
                    lintPos += 1
                Loop
                If lintPos >= mstrCql.Length Then Exit Do
                Dim lchChar As Char = mstrCql(lintPos)
                Dim lzToken As New Token With {.Position = lintPos}
                Select Case True
                    Case lchChar = "["c
                        Dim lintEnd As Integer = mstrCql.IndexOf("]"c, lintPos + 1)
                        If lintEnd < 0 Then Throw New CQLParserException(String.Format("Missing ']' for the name at position {0}", lintPos + 1))
                        lzToken.Kind = TokenKind.Name
                        lzToken.Value = mstrCql.Substring(lintPos + 1, lintEnd - lintPos - 1).Trim
                        lintPos = lintEnd + 1
                    Case lchChar = "'"c OrElse lchChar = """"c
                        Dim lzText As New StringBuilder
                        lintPos += 1
                        Do
                            If lintPos >= mstrCql.Length Then Throw New CQLParserException(String.Format("Missing closing quote for the value at position {0}", lzToken.Position + 1))
                            If mstrCql(lintPos) = lchChar Then
                                If lintPos + 1 < mstrCql.Length AndAlso mstrCql(lintPos + 1) = lchChar Then
                                    lzText.Append(lchChar)
                                    lintPos += 2
                                    Continue Do
                                End If
                                lintPos += 1
                                Exit Do
                            End If
                            lzText.Append(mstrCql(lintPos))
                            lintPos += 1
                        Loop
                        lzToken.Kind = TokenKind.Text
                        lzToken.Value = lzText.ToString
                    Case "(),=".IndexOf(lchChar) >= 0
                        lzToken.Kind = TokenKind.Symbol
                        lzToken.Value = lchChar
                        lintPos += 1
                    Case lchChar = "<"c OrElse lchChar = ">"c OrElse lchChar = "!"c
                        lzToken.Kind = TokenKind.Symbol
                        Dim lstrTwo As String = If(lintPos + 1 < mstrCql.Length, mstrCql.Substring(lintPos, 2), lchChar.ToString)
                        If lstrTwo = "<>" OrElse lstrTwo = "<=" OrElse lstrTwo = ">=" OrElse lstrTwo = "!=" Then
                            lzToken.Value = lstrTwo
                            lintPos += 2
                        ElseIf lchChar = "!"c Then
                            Throw New CQLParserException(String.Format("Unexpected '!' at position {0}", lintPos + 1))
                        Else
                            lzToken.Value = lchChar
                            lintPos += 1
                        End If
                    Case IsWordChar(lchChar)
                        Dim lintStart As Integer = lintPos
                        Do While lintPos < mstrCql.Length AndAlso IsWordChar(mstrCql(lintPos))
                            lintPos += 1
                        Loop
                        lzToken.Kind = TokenKind.Word
                        lzToken.Value = mstrCql.Substring(lintStart, lintPos - lintStart)
                    Case Else
                        Throw New CQLParserException(String.Format("Unexpected '{0}' at position {1}", lchChar, lintPos + 1))
                End Select
                mzTokens.Add(lzToken)
            Loop
            mzTokens.Add(New Token With {.Kind = TokenKind.End, .Value = "end of query", .Position = mstrCql.Length})
        End Sub

        Private Shared Function IsWordChar(ByVal rchChar As Char) As Boolean
            Return Char.IsLetterOrDigit(rchChar) OrElse ".:$@_-+/%*?".IndexOf(rchChar) >= 0
        End Function

        Private ReadOnly Property Current As Token
            Get
                Return mzTokens(mintIndex)
            End Get
        End Property

        Private Function PeekAt(ByVal rintOffset As Integer) As Token
            Return mzTokens(Math.Min(mintIndex + rintOffset, mzTokens.Count - 1))
        End Function

        Private Function IsKeyword(ByVal rzToken As Token, ByVal ParamArray rstrWords() As String) As Boolean
            Return rzToken.Kind = TokenKind.Word AndAlso rstrWords.Any(Function(w) w.Equals(rzToken.Value, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function IsSymbol(ByVal rzToken As Token, ByVal rstrSymbol As String) As Boolean
            Return rzToken.Kind = TokenKind.Symbol AndAlso rzToken.Value = rstrSymbol
        End Function

        Private Function Accept(ByVal ParamArray rstrWords() As String) As Boolean
            If IsKeyword(Current, rstrWords) Then
                mintIndex += 1
                Return True
            End If
            Return False
        End Function

        Private Sub ExpectKeyword(ByVal rstrWord As String)
            If Not Accept(rstrWord) Then Fail(String.Format("'{0}' expected", rstrWord.ToUpper))
        End Sub

        Private Sub ExpectSymbol(ByVal rstrSymbol As String)
            If Not IsSymbol(Current, rstrSymbol) Then Fail(String.Format("'{0}' expected", rstrSymbol))
            mintIndex += 1
        End Sub

        Private Sub Fail(ByVal rstrMessage As String)
            Dim lzToken As Token = Current
            Dim lstrNear As String = If(lzToken.Kind = TokenKind.End, "at the end of the query", String.Format("at position {0} ('{1}')", lzToken.Position + 1, lzToken.Value))
            Throw New CQLParserException(rstrMessage & " " & lstrNear)
        End Sub

#End Region

#Region " Grammar "

        ''' <summary>
        ''' FIND type [VERSION] [WHERE condition]
        ''' </summary>
        Private Function ParseFind(ByRef rzItemType As ItemType) As CIQuery
            ExpectKeyword("FIND")
            If Current.Kind <> TokenKind.Word AndAlso Current.Kind <> TokenKind.Name Then Fail("Item type expected")
            rzItemType = FindItemType(Current.Value)
            If rzItemType Is Nothing Then Fail("Unknown item type '" & Current.Value & "'")
            mintIndex += 1
            Dim lblnVersion As Boolean = Accept("VERSION", "VERSIONS")
            If lblnVersion AndAlso Not rzItemType.IsVersionable Then Fail("Item type '" & rzItemType.Name & "' has no versions")

            Dim lzWhere As New QueryAND(New QueryCondition(CIObject.FLD_TYPE, QueryCondition.QueryOperator.eqEqualTo, rzItemType.ObjectID))
            If Accept("WHERE") Then lzWhere.QueryBlocks.Add(ParseOr(rzItemType, lblnVersion))

            Dim leKind As CIObject.CIObjectType
            If lblnVersion Then
                leKind = CIObject.CIObjectType.CIVersion
            ElseIf rzItemType.IsVersionable Then
                leKind = CIObject.CIObjectType.CIStem
            Else
                leKind = CIObject.CIObjectType.NonVersionable
            End If
            ' A version query gives the versions alone (CI detail IdentityOnly: no stems with them).
            Return New CIQuery(leKind, If(lblnVersion, ge_CIDetail.IdentityOnly, ge_CIDetail.allAttributes), ge_CIDetail.allAttributes, ge_CIDetail.allAttributes, lzWhere, False, False, Nothing, False)
        End Function

        Private Function ParseOr(ByVal rzItemType As ItemType, ByVal rblnVersion As Boolean) As QueryBlock
            Dim lzFirst As QueryBlock = ParseAnd(rzItemType, rblnVersion)
            If Not IsKeyword(Current, "OR") Then Return lzFirst
            Dim lzOr As New QueryOR(lzFirst)
            Do While Accept("OR")
                lzOr.QueryBlocks.Add(ParseAnd(rzItemType, rblnVersion))
            Loop
            Return lzOr
        End Function

        Private Function ParseAnd(ByVal rzItemType As ItemType, ByVal rblnVersion As Boolean) As QueryBlock
            Dim lzFirst As QueryBlock = ParseNot(rzItemType, rblnVersion)
            If Not IsKeyword(Current, "AND") Then Return lzFirst
            Dim lzAnd As New QueryAND(lzFirst)
            Do While Accept("AND")
                lzAnd.QueryBlocks.Add(ParseNot(rzItemType, rblnVersion))
            Loop
            Return lzAnd
        End Function

        Private Function ParseNot(ByVal rzItemType As ItemType, ByVal rblnVersion As Boolean) As QueryBlock
            If Accept("NOT") Then
                Dim lzBlock As QueryBlock = ParseNot(rzItemType, rblnVersion)
                lzBlock.NOT = Not lzBlock.NOT
                Return lzBlock
            End If
            If IsSymbol(Current, "(") Then
                mintIndex += 1
                Dim lzBlock As QueryBlock = ParseOr(rzItemType, rblnVersion)
                ExpectSymbol(")")
                ' Wrapped, so a NOT in front of the brackets negates the whole group.
                Return New QueryAND(lzBlock)
            End If
            If Current.Kind <> TokenKind.Word AndAlso Current.Kind <> TokenKind.Name Then Fail("Field or link name expected")
            If IsSymbol(PeekAt(1), "(") AndAlso IsKeyword(PeekAt(2), "FIND") Then Return ParseLink()
            Return ParseCondition(rzItemType, rblnVersion)
        End Function

        ''' <summary>
        ''' link ( FIND ... ): the items linked with that link text to an item the inner query finds.
        ''' </summary>
        Private Function ParseLink() As QueryBlock
            Dim lstrLinkText As String = Current.Value
            mintIndex += 1
            ExpectSymbol("(")
            Dim lzInnerType As ItemType = Nothing
            Dim lzInner As CIQuery = ParseFind(lzInnerType)
            ExpectSymbol(")")

            ' Seen from the inner item, the link runs the other way.
            Dim lzKeys As New QueryOR
            For Each lzValidLink As ValidLink In mzCache.ValidLinks
                Dim lzLink As Link = mzCache.Links(lzValidLink.LinkObjectID)
                If lzLink Is Nothing Then Continue For
                For Each leDirection As ValidLink.Direction In [Enum].GetValues(GetType(ValidLink.Direction)).Cast(Of ValidLink.Direction).Distinct
                    If Not String.Equals(lzLink.GetLinkText(leDirection), lstrLinkText, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim lzInnerKey As ValidLinkKey = New ValidLinkKey(lzValidLink.ObjectID, leDirection).ToReverseKey
                    lzKeys.QueryBlocks.Add(New QueryAND(New QueryCondition(CILink.FLD_VALIDLINK, QueryCondition.QueryOperator.eqEqualTo, lzValidLink.ObjectID),
                                                        New QueryCondition(CILink.FLD_DIRECTION, QueryCondition.QueryOperator.eqEqualTo, lzInnerKey.Direction.ToString)))
                Next
            Next
            If lzKeys.QueryBlocks.Count = 0 Then Throw New CQLParserException("Unknown link '" & lstrLinkText & "'")

            Dim lzLinkQuery As New CILinkQuery(ge_CILinkDetail.idOnly, New QueryAND(lzKeys, New QueryCondition(CILink.FLD_SOURCE, QueryCondition.QueryOperator.eqIsIn, lzInner)), False, False)
            Return New QueryCondition(CIObject.FLD_OBJID, QueryCondition.QueryOperator.eqIsIn, lzLinkQuery)
        End Function

        Private Function ParseCondition(ByVal rzItemType As ItemType, ByVal rblnVersion As Boolean) As QueryBlock
            Dim lstrFieldID As String = FindFieldID(rzItemType, rblnVersion, Current.Value)
            mintIndex += 1

            Dim lblnNot As Boolean = False
            Dim leOperator As QueryCondition.QueryOperator
            Dim lblnList As Boolean = True
            If Current.Kind = TokenKind.Symbol Then
                Select Case Current.Value
                    Case "=" : leOperator = QueryCondition.QueryOperator.eqEqualTo
                    Case "<>", "!=" : leOperator = QueryCondition.QueryOperator.eqNotEqualTo
                    Case ">" : leOperator = QueryCondition.QueryOperator.eqGreaterThan : lblnList = False
                    Case ">=" : leOperator = QueryCondition.QueryOperator.eqGreaterThanOrEqualTo : lblnList = False
                    Case "<" : leOperator = QueryCondition.QueryOperator.eqLessThan : lblnList = False
                    Case "<=" : leOperator = QueryCondition.QueryOperator.eqLessThanOrEqualTo : lblnList = False
                    Case Else : Fail("Operator expected")
                End Select
                mintIndex += 1
            ElseIf Accept("IS") Then
                lblnNot = Accept("NOT")
                If Not Accept("BLANK", "NULL", "EMPTY") Then Fail("'BLANK' expected")
                Dim lzBlank As New QueryCondition(lstrFieldID, If(lblnNot, QueryCondition.QueryOperator.eqIsNotBlank, QueryCondition.QueryOperator.eqIsBlank))
                Return lzBlank
            Else
                lblnNot = Accept("NOT")
                If Accept("IN") Then
                    leOperator = QueryCondition.QueryOperator.eqIsIn
                ElseIf Accept("LIKE") Then
                    leOperator = QueryCondition.QueryOperator.Like : lblnList = False
                ElseIf Accept("CONTAINS") Then
                    leOperator = QueryCondition.QueryOperator.eqMatches
                ElseIf Accept("BEGINS", "STARTS") Then
                    Accept("WITH")
                    leOperator = QueryCondition.QueryOperator.eqOnOrBefore
                ElseIf Accept("ENDS") Then
                    Accept("WITH")
                    leOperator = QueryCondition.QueryOperator.eqOnOrAfter
                Else
                    Fail("Operator expected after the field")
                End If
            End If

            Dim lzValues As List(Of String) = ParseValues(lblnList)
            Dim lzCondition As New QueryCondition(lstrFieldID, leOperator, lzValues.Select(Function(v) ResolveValue(lstrFieldID, v)).ToList)
            lzCondition.NOT = lblnNot
            Return lzCondition
        End Function

        ''' <summary>
        ''' value [, value ...], optionally in brackets.
        ''' </summary>
        Private Function ParseValues(ByVal rblnList As Boolean) As List(Of String)
            Dim lzValues As New List(Of String)
            Dim lblnBracketed As Boolean = IsSymbol(Current, "(")
            If lblnBracketed Then mintIndex += 1
            Do
                If Current.Kind <> TokenKind.Text AndAlso Current.Kind <> TokenKind.Word Then Fail("Value expected")
                lzValues.Add(Current.Value)
                mintIndex += 1
                If Not (rblnList OrElse lblnBracketed) OrElse Not IsSymbol(Current, ",") Then Exit Do
                mintIndex += 1
            Loop
            If lblnBracketed Then ExpectSymbol(")")
            Return lzValues
        End Function

#End Region

#Region " Names "

        Private Function FindItemType(ByVal rstrName As String) As ItemType
            If mzCache.CITypes.Exists(rstrName) Then Return mzCache.CITypes(rstrName)
            For Each lzType As ItemType In mzCache.CITypes
                If lzType.Name.Equals(rstrName, StringComparison.OrdinalIgnoreCase) Then Return lzType
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' A field of the type (a version's fields, then the item's) by ID or name.
        ''' </summary>
        Private Function FindFieldID(ByVal rzItemType As ItemType, ByVal rblnVersion As Boolean, ByVal rstrName As String) As String
            Dim lzFieldSets As New List(Of FieldDefCollection)
            If rblnVersion Then lzFieldSets.Add(rzItemType.CIVFields)
            lzFieldSets.Add(rzItemType.CIFields)
            For Each lzFields As FieldDefCollection In lzFieldSets
                If lzFields Is Nothing Then Continue For
                If lzFields.Exists(rstrName) Then Return lzFields(rstrName).ID
                For Each lzField As FieldDef In lzFields
                    If lzField.Name.Equals(rstrName, StringComparison.OrdinalIgnoreCase) Then Return lzField.ID
                Next
            Next
            If rstrName.StartsWith("FLD:", StringComparison.OrdinalIgnoreCase) AndAlso FieldDef.IsSystemField(rstrName) Then Return rstrName.ToUpperInvariant
            Throw New QueryFieldException(String.Format("Unknown field '{0}' for item type '{1}' at position {2}", rstrName, rzItemType.Name, Current.Position + 1))
        End Function

        ''' <summary>
        ''' Bucket, status and item type values may be names; they become IDs.
        ''' </summary>
        Private Function ResolveValue(ByVal rstrFieldID As String, ByVal rstrValue As String) As String
            Select Case rstrFieldID.ToUpperInvariant
                Case CIObject.FLD_BUCKET
                    For Each lzBucket As Bucket In mzCache.Buckets
                        If lzBucket.Name.Equals(rstrValue, StringComparison.OrdinalIgnoreCase) Then Return lzBucket.ObjectID
                    Next
                Case CIObject.FLD_STATUS
                    For Each lzStatus As Status In mzCache.Statuses
                        If lzStatus.Name.Equals(rstrValue, StringComparison.OrdinalIgnoreCase) Then Return lzStatus.ObjectID
                    Next
                Case CIObject.FLD_TYPE
                    Dim lzType As ItemType = FindItemType(rstrValue)
                    If lzType IsNot Nothing Then Return lzType.ObjectID
            End Select
            Return rstrValue
        End Function

#End Region

    End Class

End Namespace
