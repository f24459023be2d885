''' <summary>
''' Four side values numbered implicitly from zero: top 0, right 1, bottom 2, left 3.
''' </summary>
Public Enum Alignment
    top
    right
    bottom
    left
End Enum
