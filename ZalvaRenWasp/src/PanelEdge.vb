Imports System
''' <summary>
''' Provides constants used to represent various edges of a rectangular area (e.g. PANEL)or line.
''' </summary>
<FlagsAttribute()>
Public Enum PanelEdge
    ''' <summary>
    ''' None
    ''' </summary>
    None = 0

    ''' <summary>
    ''' North/Top Edge
    ''' </summary>
    North = 1

    ''' <summary>
    ''' East/Right Edge
    ''' </summary>
    East = 2

    ''' <summary>
    ''' South/Bottom Edge
    ''' </summary>
    South = 4

    ''' <summary>
    ''' West/Left Edge
    ''' </summary>
    West = 8

    ''' <summary>
    ''' Northeast corner
    ''' </summary>
    Northeast = 3


    ''' <summary>
    ''' Northwest corner
    ''' </summary>
    Northwest = 9

    ''' <summary>
    ''' Southeast corner
    ''' </summary>
    Southeast = 6

    ''' <summary>
    ''' Southwest corner
    ''' </summary>
    Southwest = 12

    ''' <summary>
    ''' All edges.
    ''' </summary>
    All = 15

End Enum
