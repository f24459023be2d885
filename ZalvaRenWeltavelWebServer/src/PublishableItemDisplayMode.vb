''' <summary>
''' Modes for a publishable item; unnumbered, so New is zero, Edit one, Run two.
''' </summary>
Public Enum PublishableItemDisplayMode
    [New]
    Edit
    Run
End Enum
