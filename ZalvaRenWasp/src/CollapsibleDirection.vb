''' <summary>
''' None plus four sides, numbered implicitly so none is 0 and right is 4.
''' </summary>
Public Enum CollapsibleDirection
    [none]
    [top]
    [bottom]
    [left]
    [right]
End Enum
