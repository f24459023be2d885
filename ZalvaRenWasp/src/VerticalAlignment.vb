''' <summary>
''' Only two vertical positions with no middle: top 0 and bottom 1.
''' </summary>
Public Enum VerticalAlignment
    top
    bottom
End Enum
