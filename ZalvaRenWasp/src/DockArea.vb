''' <summary>
''' The same five members in the same order as CollapsibleDirection, so their numeric values line
''' up.
''' </summary>
Public Enum DockArea
    [none]
    [top]
    [bottom]
    [left]
    [right]
End Enum
