Imports System
''' <summary>
''' Provides constants used to represent the keyboard modifier keys.
''' </summary>
<FlagsAttribute()>
Public Enum ModifierKeys
    ''' <summary>
    ''' No Modifier
    ''' </summary>
    None = 0

    ''' <summary>
    ''' Ctrl Modifier
    ''' </summary>
    Ctrl = 1

    ''' <summary>
    ''' Shift Modifier
    ''' </summary>
    Shift = 2

    ''' <summary>
    ''' Alt Modifier
    ''' </summary>
    Alt = 4
End Enum
