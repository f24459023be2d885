Imports System.Globalization
Imports System.Text

''' <summary>
''' A value that the browser receives in another form than the object itself (Width, Height,
''' Margin, Padding give their CSS text).
''' </summary>
Friend Interface IClientValue
    ''' <summary>
    ''' The value to encode in place of this object.
    ''' </summary>
    Function ToClientValue() As Object
End Interface

''' <summary>
''' Plain JSON text for the values sent to and read from the browser script.
''' </summary>
Friend Module Json

    ''' <summary>
    ''' Encodes a value as JSON text: Nothing gives null, Date an ISO 8601 string, an Enum its
    ''' declared name, a WebComponent its Id, IDictionary an object and IEnumerable an array.
    ''' </summary>
    Public Function Encode(rValue As Object) As String
        ' Encode and Decode are the two entry points here; Encode hands one StringBuilder to
        ' EncodeValue, which recurses into it, so nested dictionaries and lists all write into
        ' that single buffer.
        Dim lBuilder As New StringBuilder
        EncodeValue(lBuilder, rValue)
        Return lBuilder.ToString
    End Function

    ''' <summary>
    ''' The order of the TypeOf tests matters: String is tested before IEnumerable so text is not
    ''' written as an array of characters, IClientValue before IDictionary and IEnumerable, and
    ''' IDictionary before IEnumerable so a dictionary is not written as an array of entries.
    ''' </summary>
    Private Sub EncodeValue(rBuilder As StringBuilder, rValue As Object)
        ' DBNull is encoded as null, the same as Nothing.
        If rValue Is Nothing OrElse TypeOf rValue Is DBNull Then
            rBuilder.Append("null")
        ElseIf TypeOf rValue Is String Then
            EncodeString(rBuilder, CStr(rValue))
        ElseIf TypeOf rValue Is Char Then
            ' A Char is encoded as a one-character string.
            EncodeString(rBuilder, CStr(rValue))
        ElseIf TypeOf rValue Is Boolean Then
            rBuilder.Append(If(CBool(rValue), "true", "false"))
        ElseIf TypeOf rValue Is [Enum] Then
            ' Flags combinations without a single declared name fall back to the ToString text.
            EncodeString(rBuilder, rValue.ToString)
        ElseIf TypeOf rValue Is Double OrElse TypeOf rValue Is Single Then
            ' Single is widened to Double first, so 0.1F is written as 0.10000000149011612 and not
            ' as 0.1.
            Dim dblValue As Double = Convert.ToDouble(rValue)
            ' JSON has no form for NaN or infinity, so they become null.
            If Double.IsNaN(dblValue) OrElse Double.IsInfinity(dblValue) Then
                rBuilder.Append("null")
            Else
                ' The "R" format round-trips the value, and the invariant culture keeps the
                ' decimal point as "." whatever the thread culture is.
                rBuilder.Append(dblValue.ToString("R", CultureInfo.InvariantCulture))
            End If
        ElseIf TypeOf rValue Is Integer OrElse TypeOf rValue Is Long OrElse TypeOf rValue Is Short OrElse TypeOf rValue Is Byte OrElse
               TypeOf rValue Is UInteger OrElse TypeOf rValue Is ULong OrElse TypeOf rValue Is UShort OrElse TypeOf rValue Is SByte OrElse
               TypeOf rValue Is Decimal Then
            ' The integer types and Decimal are written with no format string and the invariant
            ' culture, so there are no group separators, and a Decimal keeps its scale (1.50D
            ' gives 1.50).
            rBuilder.Append(DirectCast(rValue, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture))
        ElseIf TypeOf rValue Is Date Then
            ' Milliseconds always have three digits. Utc values get a trailing Z, and Local and
            ' Unspecified values get nothing.
            Dim dtValue As Date = CDate(rValue)
            ' UTC values carry a Z; others are the browser's local time.
            EncodeString(rBuilder, dtValue.ToString("yyyy-MM-dd\THH:mm:ss.fff", CultureInfo.InvariantCulture) & If(dtValue.Kind = DateTimeKind.Utc, "Z", ""))
        ElseIf TypeOf rValue Is IClientValue Then
            ' The substitute value goes through EncodeValue again, so it may be any value this
            ' method handles.
            EncodeValue(rBuilder, DirectCast(rValue, IClientValue).ToClientValue)
        ElseIf TypeOf rValue Is WebComponent Then
            ' Only the component's Id is sent, as a string.
            EncodeString(rBuilder, DirectCast(rValue, WebComponent).Id)
        ElseIf TypeOf rValue Is IDictionary Then
            rBuilder.Append("{"c)
            Dim blnFirst As Boolean = True
            For Each lEntry As DictionaryEntry In DirectCast(rValue, IDictionary)
                ' A comma is written before every entry except the first, so an empty dictionary
                ' gives {}.
                If Not blnFirst Then rBuilder.Append(","c)
                blnFirst = False
                ' Keys of any type become their ToString text, because JSON property names must be
                ' strings.
                EncodeString(rBuilder, CStr(lEntry.Key.ToString))
                rBuilder.Append(":"c)
                EncodeValue(rBuilder, lEntry.Value)
            Next
            rBuilder.Append("}"c)
        ElseIf TypeOf rValue Is IEnumerable Then
            ' This branch takes any other enumerable that the earlier tests did not catch. An
            ' empty one gives [].
            rBuilder.Append("["c)
            Dim blnFirst As Boolean = True
            For Each lItem As Object In DirectCast(rValue, IEnumerable)
                If Not blnFirst Then rBuilder.Append(","c)
                blnFirst = False
                EncodeValue(rBuilder, lItem)
            Next
            rBuilder.Append("]"c)
        ElseIf TypeOf rValue Is Color Then
            Dim lColor As Color = DirectCast(rValue, Color)
            ' Only R, G and B are written, as two lowercase hex digits each, and alpha is dropped:
            ' R=255, G=0, B=128 gives "#ff0080".
            EncodeString(rBuilder, String.Format("#{0:x2}{1:x2}{2:x2}", lColor.R, lColor.G, lColor.B))
        Else
            ' Any other type is sent as its ToString text in quotes.
            EncodeString(rBuilder, rValue.ToString)
        End If
    End Sub

    ''' <summary>
    ''' The text is written in quotes, with backslash escapes for the quote, the backslash and the
    ''' named control characters.
    ''' </summary>
    Private Sub EncodeString(rBuilder As StringBuilder, rText As String)
        rBuilder.Append(""""c)
        For Each chrChar As Char In rText
            Select Case chrChar
                Case """"c : rBuilder.Append("\""")
                Case "\"c : rBuilder.Append("\\")
                Case ControlChars.Lf : rBuilder.Append("\n")
                Case ControlChars.Cr : rBuilder.Append("\r")
                Case ControlChars.Tab : rBuilder.Append("\t")
                Case ControlChars.Back : rBuilder.Append("\b")
                Case ControlChars.FormFeed : rBuilder.Append("\f")
                Case Else
                    ' Other control characters and the line separators JavaScript rejects in
                    ' string literals are escaped as \uXXXX.
                    If AscW(chrChar) < 32 OrElse AscW(chrChar) = &H2028 OrElse AscW(chrChar) = &H2029 Then
                        rBuilder.Append("\u").Append(AscW(chrChar).ToString("x4"))
                    Else
                        rBuilder.Append(chrChar)
                    End If
            End Select
        Next
        rBuilder.Append(""""c)
    End Sub

    ''' <summary>
    ''' Decodes JSON text into Dictionary(Of String, Object), List(Of Object), String, Double,
    ''' Boolean or Nothing. Empty text gives Nothing; malformed text throws FormatException.
    ''' </summary>
    Public Function Decode(rText As String) As Object
        ' Nothing, empty and all-whitespace text give Nothing, the same as the literal null.
        If String.IsNullOrWhiteSpace(rText) Then Return Nothing
        ' intPos is one cursor passed ByRef through every parse function, and each function leaves
        ' it just past what it consumed.
        Dim intPos As Integer = 0
        Dim lValue As Object = ParseValue(rText, intPos)
        SkipSpace(rText, intPos)
        ' Only one top-level value is allowed: "1 2" throws at position 2.
        If intPos <> rText.Length Then Throw New FormatException("Unexpected text after JSON value at " & intPos)
        Return lValue
    End Function

    Private Sub SkipSpace(rText As String, ByRef rPos As Integer)
        ' Char.IsWhiteSpace accepts more characters than JSON's four whitespace characters, for
        ' example a no-break space.
        Do While rPos < rText.Length AndAlso Char.IsWhiteSpace(rText(rPos))
            rPos += 1
        Loop
    End Sub

    Private Function ParseValue(rText As String, ByRef rPos As Integer) As Object
        SkipSpace(rText, rPos)
        If rPos >= rText.Length Then Throw New FormatException("Unexpected end of JSON text")
        Select Case rText(rPos)
            Case "{"c
                ' When a key repeats, the indexer assignment below keeps the later value.
                Dim lObject As New Dictionary(Of String, Object)
                rPos += 1
                SkipSpace(rText, rPos)
                ' This empty-object test comes before the loop so that {} does not fail the
                ' property-name check.
                If rPos < rText.Length AndAlso rText(rPos) = "}"c Then
                    rPos += 1
                    Return lObject
                End If
                Do
                    SkipSpace(rText, rPos)
                    If rPos >= rText.Length OrElse rText(rPos) <> """"c Then Throw New FormatException("Expected a property name at " & rPos)
                    Dim strKey As String = ParseString(rText, rPos)
                    SkipSpace(rText, rPos)
                    Expect(rText, rPos, ":"c)
                    lObject(strKey) = ParseValue(rText, rPos)
                    SkipSpace(rText, rPos)
                    ' A comma goes on to the next property; anything else must be the closing
                    ' brace. {"a":1,} therefore fails at the property-name check.
                    If rPos < rText.Length AndAlso rText(rPos) = ","c Then
                        rPos += 1
                    Else
                        Expect(rText, rPos, "}"c)
                        Return lObject
                    End If
                Loop
            Case "["c
                Dim lArray As New List(Of Object)
                rPos += 1
                SkipSpace(rText, rPos)
                ' As with objects, [] is handled before the loop. [1,] fails because ParseValue
                ' then sees "]", which is no literal and no number.
                If rPos < rText.Length AndAlso rText(rPos) = "]"c Then
                    rPos += 1
                    Return lArray
                End If
                Do
                    lArray.Add(ParseValue(rText, rPos))
                    SkipSpace(rText, rPos)
                    If rPos < rText.Length AndAlso rText(rPos) = ","c Then
                        rPos += 1
                    Else
                        Expect(rText, rPos, "]"c)
                        Return lArray
                    End If
                Loop
            Case """"c
                Return ParseString(rText, rPos)
            Case Else
                ' CompareOrdinal compares at most the characters that remain, so a short tail such
                ' as "tru" simply does not match. The literal is matched as a prefix, so in
                ' "trueX" the X is left for the caller's Expect to reject.
                If String.CompareOrdinal(rText, rPos, "true", 0, 4) = 0 Then
                    rPos += 4
                    Return True
                ElseIf String.CompareOrdinal(rText, rPos, "false", 0, 5) = 0 Then
                    rPos += 5
                    Return False
                ElseIf String.CompareOrdinal(rText, rPos, "null", 0, 4) = 0 Then
                    rPos += 4
                    Return Nothing
                End If
                Dim intStart As Integer = rPos
                ' Any run of these characters is collected. Double.Parse then decides whether it
                ' is valid and throws FormatException on text such as "1-2". Every number comes
                ' back as a Double, so 3 decodes as 3.0.
                Do While rPos < rText.Length AndAlso "+-0123456789.eE".IndexOf(rText(rPos)) >= 0
                    rPos += 1
                Loop
                If rPos = intStart Then Throw New FormatException("Unexpected character in JSON text at " & rPos)
                Return Double.Parse(rText.Substring(intStart, rPos - intStart), NumberStyles.Float, CultureInfo.InvariantCulture)
        End Select
    End Function

    Private Sub Expect(rText As String, ByRef rPos As Integer, rChar As Char)
        ' Exactly the one required character is consumed; otherwise the position appears in the
        ' message.
        If rPos >= rText.Length OrElse rText(rPos) <> rChar Then Throw New FormatException("Expected '" & rChar & "' at " & rPos)
        rPos += 1
    End Sub

    Private Function ParseString(rText As String, ByRef rPos As Integer) As String
        Dim lBuilder As New StringBuilder
        ' On entry rPos is at the opening quote, and on return it is just past the closing quote.
        rPos += 1 ' opening quote
        Do
            If rPos >= rText.Length Then Throw New FormatException("Unterminated JSON string")
            Dim chrChar As Char = rText(rPos)
            rPos += 1
            If chrChar = """"c Then Return lBuilder.ToString
            If chrChar <> "\"c Then
                lBuilder.Append(chrChar)
            Else
                If rPos >= rText.Length Then Throw New FormatException("Unterminated JSON string")
                Dim chrEscape As Char = rText(rPos)
                rPos += 1
                Select Case chrEscape
                    Case "n"c : lBuilder.Append(ControlChars.Lf)
                    Case "r"c : lBuilder.Append(ControlChars.Cr)
                    Case "t"c : lBuilder.Append(ControlChars.Tab)
                    Case "b"c : lBuilder.Append(ControlChars.Back)
                    Case "f"c : lBuilder.Append(ControlChars.FormFeed)
                    Case "u"c
                        If rPos + 4 > rText.Length Then Throw New FormatException("Bad \u escape in JSON string")
                        lBuilder.Append(ChrW(Integer.Parse(rText.Substring(rPos, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture)))
                        rPos += 4
                    ' Any other escaped character is kept as it is, so \q gives q.
                    Case Else
                        ' \" \\ \/ stand for the character itself.
                        lBuilder.Append(chrEscape)
                End Select
            End If
        Loop
    End Function

End Module
