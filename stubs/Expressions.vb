' Part of the stand-in for the Weltavel servers and their client library: the rule expression evaluator.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' Evaluates the expressions of field rules, thresholds and form conditions.
    ''' Grammar: OR, AND, NOT; = &lt;&gt; &lt; &gt; &lt;= &gt;= (numeric when both sides are numbers, else text without case);
    ''' &amp; joins text; + - * / on numbers (an empty value counts 0); literals 12, 1.5, 'text' or "text", TRUE, FALSE;
    ''' [FLD:...] or [Field name] is the raw value of a field, [ME] the current user's ID; $KEY$ a value of the string table
    ''' (e.g. $MODE$ = CREATE, UPDATE or DISPLAY); functions LEN(x) and ISBLANK(x); parentheses.
    ''' </summary>
    Public Class ExpressionEvaluator
        Implements IDisposable

        Private mzUser As User
        Private mzStringTable As StringCollection

        Public Sub New(ByVal rzCalendar As WorkingCalendar, ByVal rzUser As User, ByVal rzStringTable As StringCollection)
            mzUser = rzUser
            mzStringTable = rzStringTable
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mzStringTable = Nothing
        End Sub

        ''' <summary>
        ''' True when the expression holds; an empty expression is False.
        ''' </summary>
        Friend Function IsTrue(ByVal rstrExpression As String, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection) As Boolean
            If rstrExpression Is Nothing OrElse rstrExpression.Trim = "" Then Return False
            Return ToBoolean(Evaluate(rstrExpression, rzFieldDefs, rzFieldData))
        End Function

        Friend Function Evaluate(ByVal rstrExpression As String, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection, Optional ByVal rzExtraTokens As Dictionary(Of String, String) = Nothing) As Object
            Return New Parser(rstrExpression, Function(id) FieldValue(id, rzFieldDefs, rzFieldData), AddressOf TokenValue, rzExtraTokens).Run
        End Function

        ''' <summary>
        ''' Evaluates with field values given by rzFieldValue (field ID to raw value).
        ''' </summary>
        Friend Function Evaluate(ByVal rstrExpression As String, ByVal rzFieldValue As Func(Of String, String)) As Object
            Return New Parser(rstrExpression, Function(id) If(id.Equals("ME", StringComparison.OrdinalIgnoreCase), UserID, rzFieldValue(id)), AddressOf TokenValue, Nothing).Run
        End Function

        Private ReadOnly Property UserID As String
            Get
                Return If(mzUser Is Nothing, "", mzUser.ObjectID)
            End Get
        End Property

        Private Function FieldValue(ByVal rstrRef As String, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection) As String
            Return ResolveReference(rstrRef, rzFieldDefs, rzFieldData, UserID, "")
        End Function

        Private Function TokenValue(ByVal rstrToken As String) As String
            If mzStringTable Is Nothing Then Return ""
            Return mzStringTable.GetValue(rstrToken)
        End Function

        ''' <summary>
        ''' The raw value of a reference: a field ID, a field name, or ME; rstrDefault when the field has no value object.
        ''' </summary>
        Friend Shared Function ResolveReference(ByVal rstrRef As String, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection, ByVal rstrUserID As String, ByVal rstrDefault As String) As String
            If rstrRef.Equals("ME", StringComparison.OrdinalIgnoreCase) Then Return rstrUserID
            Dim lstrID As String = rstrRef
            If Not lstrID.StartsWith("FLD:", StringComparison.OrdinalIgnoreCase) AndAlso rzFieldDefs IsNot Nothing Then
                Dim lzDef As FieldDef = rzFieldDefs.FirstOrDefault(Function(d) d.Name.Equals(rstrRef, StringComparison.OrdinalIgnoreCase))
                If lzDef IsNot Nothing Then lstrID = lzDef.ID
            End If
            If rzFieldData Is Nothing OrElse Not rzFieldData.Exists(lstrID) Then Return rstrDefault
            Return If(rzFieldData(lstrID).Value, "")
        End Function

#Region " Value conversions "

        Friend Shared Function ToNumber(ByVal rzValue As Object) As Double
            If TypeOf rzValue Is Double Then Return CDbl(rzValue)
            If TypeOf rzValue Is Boolean Then Return If(CBool(rzValue), 1, 0)
            Dim lstrText As String = ToText(rzValue).Trim
            If lstrText = "" Then Return 0
            Dim ldblValue As Double
            If Double.TryParse(lstrText, NumberStyles.Float, CultureInfo.InvariantCulture, ldblValue) Then Return ldblValue
            Return Double.NaN
        End Function

        Friend Shared Function ToBoolean(ByVal rzValue As Object) As Boolean
            If TypeOf rzValue Is Boolean Then Return CBool(rzValue)
            If TypeOf rzValue Is Double Then Return CDbl(rzValue) <> 0 AndAlso Not Double.IsNaN(CDbl(rzValue))
            Select Case ToText(rzValue).Trim.ToUpperInvariant
                Case "TRUE", "1", "YES", "Y" : Return True
            End Select
            Return False
        End Function

        Friend Shared Function ToText(ByVal rzValue As Object) As String
            If rzValue Is Nothing Then Return ""
            If TypeOf rzValue Is Double Then Return CDbl(rzValue).ToString(CultureInfo.InvariantCulture)
            If TypeOf rzValue Is Boolean Then Return If(CBool(rzValue), "TRUE", "FALSE")
            Return rzValue.ToString
        End Function

        Private Shared Function IsNumber(ByVal rzValue As Object, ByRef rdblValue As Double) As Boolean
            If TypeOf rzValue Is Double Then
                rdblValue = CDbl(rzValue)
                Return True
            End If
            If TypeOf rzValue Is Boolean Then Return False
            Return Double.TryParse(ToText(rzValue).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, rdblValue)
        End Function

#End Region

        ''' <summary>
        ''' Recursive-descent parser that evaluates while it reads.
        ''' </summary>
        Private Class Parser

            Private mstrText As String
            Private mintPos As Integer
            Private mzField As Func(Of String, String)
            Private mzToken As Func(Of String, String)
            Private mzExtra As Dictionary(Of String, String)

            Public Sub New(ByVal rstrText As String, ByVal rzField As Func(Of String, String), ByVal rzToken As Func(Of String, String), ByVal rzExtra As Dictionary(Of String, String))
                mstrText = If(rstrText, "")
                mzField = rzField
                mzToken = rzToken
                mzExtra = rzExtra
            End Sub

            Public Function Run() As Object
                If mstrText.Trim = "" Then Return ""
                Dim lzValue As Object = ParseOr()
                SkipSpace()
                If mintPos < mstrText.Length Then Throw Fail("unexpected text")
                Return lzValue
            End Function

            Private Function Fail(ByVal rstrWhat As String) As ArgumentException
                Return New ArgumentException($"Expression error ({rstrWhat}) at position {mintPos + 1}: {mstrText}")
            End Function

            Private Sub SkipSpace()
                While mintPos < mstrText.Length AndAlso Char.IsWhiteSpace(mstrText(mintPos))
                    mintPos += 1
                End While
            End Sub

            ''' <summary>
            ''' Consumes rstrSymbol (a word must not run on into letters) and returns True when it was there.
            ''' </summary>
            Private Function Accept(ByVal rstrSymbol As String) As Boolean
                SkipSpace()
                If String.Compare(mstrText, mintPos, rstrSymbol, 0, rstrSymbol.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
                Dim lintEnd As Integer = mintPos + rstrSymbol.Length
                If Char.IsLetter(rstrSymbol(0)) AndAlso lintEnd < mstrText.Length AndAlso (Char.IsLetterOrDigit(mstrText(lintEnd)) OrElse mstrText(lintEnd) = "_"c) Then Return False
                mintPos = lintEnd
                Return True
            End Function

            Private Function ParseOr() As Object
                Dim lzLeft As Object = ParseAnd()
                While Accept("OR")
                    Dim lzRight As Object = ParseAnd()
                    lzLeft = ToBoolean(lzLeft) OrElse ToBoolean(lzRight)
                End While
                Return lzLeft
            End Function

            Private Function ParseAnd() As Object
                Dim lzLeft As Object = ParseNot()
                While Accept("AND")
                    Dim lzRight As Object = ParseNot()
                    lzLeft = ToBoolean(lzLeft) AndAlso ToBoolean(lzRight)
                End While
                Return lzLeft
            End Function

            Private Function ParseNot() As Object
                If Accept("NOT") Then Return Not ToBoolean(ParseNot())
                Return ParseCompare()
            End Function

            Private Function ParseCompare() As Object
                Dim lzLeft As Object = ParseConcat()
                For Each lstrOp As String In {"<=", ">=", "<>", "=", "<", ">"}
                    If Accept(lstrOp) Then
                        Dim lzRight As Object = ParseConcat()
                        Dim lintCmp As Integer
                        Dim ldblLeft, ldblRight As Double
                        If IsNumber(lzLeft, ldblLeft) AndAlso IsNumber(lzRight, ldblRight) Then
                            lintCmp = ldblLeft.CompareTo(ldblRight)
                        Else
                            lintCmp = String.Compare(ToText(lzLeft), ToText(lzRight), StringComparison.OrdinalIgnoreCase)
                        End If
                        Select Case lstrOp
                            Case "<=" : Return lintCmp <= 0
                            Case ">=" : Return lintCmp >= 0
                            Case "<>" : Return lintCmp <> 0
                            Case "=" : Return lintCmp = 0
                            Case "<" : Return lintCmp < 0
                            Case Else : Return lintCmp > 0
                        End Select
                    End If
                Next
                Return lzLeft
            End Function

            Private Function ParseConcat() As Object
                Dim lzLeft As Object = ParseAdd()
                While Accept("&")
                    lzLeft = ToText(lzLeft) & ToText(ParseAdd())
                End While
                Return lzLeft
            End Function

            Private Function ParseAdd() As Object
                Dim lzLeft As Object = ParseMul()
                Do
                    If Accept("+") Then
                        lzLeft = ToNumber(lzLeft) + ToNumber(ParseMul())
                    ElseIf Accept("-") Then
                        lzLeft = ToNumber(lzLeft) - ToNumber(ParseMul())
                    Else
                        Return lzLeft
                    End If
                Loop
            End Function

            Private Function ParseMul() As Object
                Dim lzLeft As Object = ParseUnary()
                Do
                    If Accept("*") Then
                        lzLeft = ToNumber(lzLeft) * ToNumber(ParseUnary())
                    ElseIf Accept("/") Then
                        lzLeft = ToNumber(lzLeft) / ToNumber(ParseUnary())
                    Else
                        Return lzLeft
                    End If
                Loop
            End Function

            Private Function ParseUnary() As Object
                If Accept("-") Then Return -ToNumber(ParseUnary())
                Return ParsePrimary()
            End Function

            Private Function ParsePrimary() As Object
                SkipSpace()
                If mintPos >= mstrText.Length Then Throw Fail("value expected")
                Dim lchFirst As Char = mstrText(mintPos)
                If Accept("(") Then
                    Dim lzValue As Object = ParseOr()
                    If Not Accept(")") Then Throw Fail(") expected")
                    Return lzValue
                End If
                If lchFirst = "'"c OrElse lchFirst = """"c Then Return ReadUntil(lchFirst, 1)
                If lchFirst = "["c Then Return mzField(ReadUntil("]"c, 1).Trim)
                If lchFirst = "$"c Then
                    Dim lstrKey As String = "$" & ReadUntil("$"c, 1) & "$"
                    If mzExtra IsNot Nothing AndAlso mzExtra.ContainsKey(lstrKey) Then Return mzExtra(lstrKey)
                    Return mzToken(lstrKey)
                End If
                If Char.IsDigit(lchFirst) OrElse lchFirst = "."c Then
                    Dim lintStart As Integer = mintPos
                    While mintPos < mstrText.Length AndAlso (Char.IsDigit(mstrText(mintPos)) OrElse mstrText(mintPos) = "."c)
                        mintPos += 1
                    End While
                    Return Double.Parse(mstrText.Substring(lintStart, mintPos - lintStart), CultureInfo.InvariantCulture)
                End If
                If Accept("TRUE") Then Return True
                If Accept("FALSE") Then Return False
                For Each lstrFunction As String In {"LEN", "ISBLANK"}
                    If Accept(lstrFunction) Then
                        If Not Accept("(") Then Throw Fail("( expected")
                        Dim lstrArg As String = ToText(ParseOr())
                        If Not Accept(")") Then Throw Fail(") expected")
                        If lstrFunction = "LEN" Then Return CDbl(lstrArg.Length)
                        Return lstrArg.Trim = ""
                    End If
                Next
                Throw Fail("unknown word")
            End Function

            ''' <summary>
            ''' Reads from after the opening character up to rchEnd and moves past it.
            ''' </summary>
            Private Function ReadUntil(ByVal rchEnd As Char, ByVal rintSkip As Integer) As String
                Dim lintStart As Integer = mintPos + rintSkip
                Dim lintEnd As Integer = mstrText.IndexOf(rchEnd, lintStart)
                If lintEnd < 0 Then Throw Fail(rchEnd & " expected")
                mintPos = lintEnd + 1
                Return mstrText.Substring(lintStart, lintEnd - lintStart)
            End Function

        End Class

    End Class

    ''' <summary>
    ''' Fills field references into custom-action expressions.
    ''' </summary>
    Public Class ReferenceResolver

        ''' <summary>
        ''' Replaces each [FLD:...] or [Field name] in the expression by the field's raw value (rstrDefault when the item
        ''' has no such field) and [ME] by the user's ID. rblnUrlEncode encodes the values for use inside URLs.
        ''' </summary>
        Public Shared Function ResolveRawValues(ByVal rstrExpression As String, ByVal rzFieldDefs As FieldDefCollection, ByVal rstrDefault As String, ByVal rblnUrlEncode As Boolean,
                                                ByVal rzCalendar As WorkingCalendar, ByVal rzUser As User, ByVal rzFieldData As FieldDataCollection) As String
            Dim lzResult As New StringBuilder
            Dim lintPos As Integer = 0
            While lintPos < rstrExpression.Length
                Dim lintOpen As Integer = rstrExpression.IndexOf("["c, lintPos)
                Dim lintClose As Integer = If(lintOpen < 0, -1, rstrExpression.IndexOf("]"c, lintOpen))
                If lintClose < 0 Then
                    lzResult.Append(rstrExpression.Substring(lintPos))
                    Exit While
                End If
                lzResult.Append(rstrExpression.Substring(lintPos, lintOpen - lintPos))
                Dim lstrValue As String = ExpressionEvaluator.ResolveReference(rstrExpression.Substring(lintOpen + 1, lintClose - lintOpen - 1).Trim, rzFieldDefs, rzFieldData,
                                                                               If(rzUser Is Nothing, "", rzUser.ObjectID), rstrDefault)
                lzResult.Append(If(rblnUrlEncode, Uri.EscapeDataString(lstrValue), lstrValue))
                lintPos = lintClose + 1
            End While
            Return lzResult.ToString
        End Function

    End Class

    ''' <summary>
    ''' The working-days calendar of the database; the stand-in's expressions do no working-day arithmetic.
    ''' </summary>
    Public Class WorkingCalendar
    End Class

End Namespace
