' Part of the stand-in for the Weltavel servers and their client library: extension methods.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' Extensions on String.
    ''' </summary>
    Public Module StringExtensions

        ''' <summary>
        ''' The kind of object an ID names, from its prefix: CI:, CIS:, CIV:, OLK:, USR:, GRP:, Q:.
        ''' </summary>
        <Extension>
        Public Function GetWeltavelObjectTypeFromObjectId(ByVal rstrObjectID As String) As WeltavelObjectType
            Dim lstrID As String = If(rstrObjectID, "")
            Dim lintColon As Integer = lstrID.IndexOf(":"c)
            If lintColon < 0 Then Return WeltavelObjectType.Unknown
            Select Case lstrID.Substring(0, lintColon).ToUpperInvariant
                Case "CI" : Return WeltavelObjectType.CI
                Case "CIS" : Return WeltavelObjectType.CIStem
                Case "CIV" : Return WeltavelObjectType.CIVersion
                Case "OLK" : Return WeltavelObjectType.Link
                Case "USR" : Return WeltavelObjectType.User
                Case "GRP" : Return WeltavelObjectType.Group
                Case "Q" : Return WeltavelObjectType.UserQuery
            End Select
            Return WeltavelObjectType.Unknown
        End Function

        <Extension>
        Public Function IsWeltavelObjectType(ByVal rstrObjectID As String, ByVal reType As WeltavelObjectType) As Boolean
            Return rstrObjectID.GetWeltavelObjectTypeFromObjectId = reType
        End Function

        ''' <summary>
        ''' The text cut to rintMaxLength characters, the last three being "..." when it was longer.
        ''' </summary>
        <Extension>
        Public Function TruncateWithEllipses(ByVal rstrText As String, ByVal rintMaxLength As Integer) As String
            If rstrText Is Nothing OrElse rstrText.Length <= rintMaxLength Then Return rstrText
            If rintMaxLength <= 3 Then Return rstrText.Substring(0, rintMaxLength)
            Return rstrText.Substring(0, rintMaxLength - 3) & "..."
        End Function

        ''' <summary>
        ''' Makes the web addresses (http://, https://, www.) in already HTML-encoded text into links opening a new window.
        ''' </summary>
        <Extension>
        Public Function ToHtmlWithLinks(ByVal rstrText As String) As String
            If rstrText Is Nothing Then Return ""
            Return Regex.Replace(rstrText, "(?<![""'=>])\b((?:https?://|www\.)[^\s<>""']+)", Function(m)
                                                                                              Dim lstrHref As String = m.Value
                                                                                              If lstrHref.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then lstrHref = "http://" & lstrHref
                                                                                              Return $"<a href=""{lstrHref}"" target=""_blank"">{m.Value}</a>"
                                                                                          End Function, RegexOptions.IgnoreCase)
        End Function

        ''' <summary>
        ''' A name usable as a SQL column or view name: letters, digits and underscores, not starting with a digit.
        ''' </summary>
        <Extension>
        Public Function ToValidSqlObjectName(ByVal rstrText As String) As String
            Dim lstrName As String = Regex.Replace(If(rstrText, ""), "[^A-Za-z0-9_]", "_")
            If lstrName = "" OrElse Char.IsDigit(lstrName(0)) Then lstrName = "_" & lstrName
            Return lstrName
        End Function

        ''' <summary>
        ''' String.Replace with a comparison (net48 has only the ordinal one).
        ''' </summary>
        <Extension>
        Public Function Replace(ByVal rstrText As String, ByVal rstrOld As String, ByVal rstrNew As String, ByVal reComparison As StringComparison) As String
            If String.IsNullOrEmpty(rstrText) OrElse String.IsNullOrEmpty(rstrOld) Then Return rstrText
            Dim lzResult As New System.Text.StringBuilder
            Dim lintPos As Integer = 0
            Do
                Dim lintFound As Integer = rstrText.IndexOf(rstrOld, lintPos, reComparison)
                If lintFound < 0 Then Exit Do
                lzResult.Append(rstrText, lintPos, lintFound - lintPos).Append(rstrNew)
                lintPos = lintFound + rstrOld.Length
            Loop
            Return lzResult.Append(rstrText, lintPos, rstrText.Length - lintPos).ToString
        End Function

        ''' <summary>
        ''' Microsoft.VisualBasic's Replace: this module's Replace would otherwise hide it from files importing this namespace.
        ''' </summary>
        Public Function Replace(ByVal rstrText As String, ByVal rstrFind As String, ByVal rstrReplacement As String) As String
            Return Microsoft.VisualBasic.Strings.Replace(rstrText, rstrFind, rstrReplacement)
        End Function

        ''' <summary>
        ''' String.Contains with a comparison (net48 has only the ordinal one).
        ''' </summary>
        <Extension>
        Public Function Contains(ByVal rstrText As String, ByVal rstrValue As String, ByVal reComparison As StringComparison) As Boolean
            Return rstrText.IndexOf(rstrValue, reComparison) >= 0
        End Function

    End Module

    ''' <summary>
    ''' Extensions on enum values.
    ''' </summary>
    Public Module EnumExtensions

        ''' <summary>
        ''' The value's Description attribute, else its name.
        ''' </summary>
        <Extension>
        Public Function GetDescription(ByVal reValue As [Enum]) As String
            Dim lzField = reValue.GetType.GetField(reValue.ToString)
            If lzField Is Nothing Then Return reValue.ToString
            Dim lzAttribute = DirectCast(Attribute.GetCustomAttribute(lzField, GetType(DescriptionAttribute)), DescriptionAttribute)
            Return If(lzAttribute Is Nothing, reValue.ToString, lzAttribute.Description)
        End Function

    End Module

    ''' <summary>
    ''' Extensions on colours.
    ''' </summary>
    Public Module ColorExtensions

        ''' <summary>
        ''' "#RRGGBB" for HTML and CSS.
        ''' </summary>
        <Extension>
        Public Function ToHtmlCode(ByVal rzColour As Color) As String
            Return $"#{rzColour.R:X2}{rzColour.G:X2}{rzColour.B:X2}"
        End Function

    End Module

End Namespace
