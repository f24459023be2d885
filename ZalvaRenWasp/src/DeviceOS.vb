''' <summary>
''' Eight operating system values numbered 0 to 7, with Other last.
''' </summary>
Public Enum DeviceOS
    iOS
    Android
    WebOS
    BlackBerry
    MacOS
    Windows
    Linux
    Other
End Enum
