''' <summary>
''' Three text positions numbered left 0, center 1 and right 2.
''' </summary>
Public Enum TextAlignment
    left
    center
    right
End Enum
