Imports System.Globalization

''' <summary>
''' Text forms of the date and time boxes' values as exchanged with the browser (ISO 8601:
''' "yyyy-MM-dd", "HH:mm:ss", "yyyy-MM-ddTHH:mm:ss"; "" = no value).
''' </summary>
Friend Module DateText

    Private ReadOnly mFormats As String() = {"yyyy-MM-dd", "yyyy-MM-ddTHH:mm", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff",
                                             "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "HH:mm", "HH:mm:ss"}

    ''' <summary>
    ''' rValue in the format rFormat, "" for Nothing.
    ''' </summary>
    Friend Function Format(rValue As Date?, rFormat As String) As String
        If Not rValue.HasValue Then Return ""
        Return rValue.Value.ToString(rFormat, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The date/time in rText (one of the ISO forms), Nothing for "" or an unreadable text.
    ''' A time without a date is on 1970-01-01.
    ''' </summary>
    Friend Function Parse(rText As String) As Date?
        If String.IsNullOrWhiteSpace(rText) Then Return Nothing
        Dim ldtValue As Date
        If Not Date.TryParseExact(rText.Trim, mFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, ldtValue) Then Return Nothing
        If rText.Trim.Length <= 8 Then ldtValue = New Date(1970, 1, 1, ldtValue.Hour, ldtValue.Minute, ldtValue.Second)
        Return ldtValue
    End Function

End Module
