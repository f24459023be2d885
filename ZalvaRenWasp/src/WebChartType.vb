''' <summary>
''' Ten chart kinds that pair each flat type with a 3d variant, so flat types take even numbers from
''' Pie 0 and 3d types odd ones up to Line3d 9.
''' </summary>
Public Enum WebChartType
    Pie
    Pie3d
    Donut
    Donut3d
    Bar
    Bar3d
    Column
    Column3d
    Line
    Line3d
End Enum
