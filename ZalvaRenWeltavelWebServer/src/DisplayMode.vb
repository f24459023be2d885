''' <summary>
''' Integer-backed modes that start at one, so zero matches no named mode.
''' </summary>
Public Enum DisplayMode As Integer
    [Display] = 1
    [Update] = 2
    Create = 3
End Enum
