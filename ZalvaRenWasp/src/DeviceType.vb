''' <summary>
''' Device form values numbered 0 to 3, Unknown being 3.
''' </summary>
Public Enum DeviceType
    Phone
    Tablet
    Desktop
    Unknown
End Enum
