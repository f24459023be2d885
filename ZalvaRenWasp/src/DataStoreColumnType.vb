''' <summary>
''' Column value kinds; the brackets let names like String and Integer reuse type keywords.
''' </summary>
Public Enum DataStoreColumnType
    [String]
    [Integer]
    [Float]
    [Boolean]
    [Date]
    [DateTime]
End Enum
