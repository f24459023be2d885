' Five packing values numbered 0 to 4, with End bracketed as a keyword.
Imports System

Public Enum LayoutPack
    start
    center
    [End]
    space_between
    space_around
End Enum
