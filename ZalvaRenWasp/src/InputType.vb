''' <summary>
''' Five input kinds; the brackets escape names such as date, which is a keyword.
''' </summary>
Public Enum InputType
    [text]
    [password]
    [date]
    [time]
    [color]
End Enum
