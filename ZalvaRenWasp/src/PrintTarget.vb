''' <summary>
''' Two output targets; Printer is 0 and so is the default of any unset field.
''' </summary>
Public Enum PrintTarget
    Printer
    Screen
End Enum
