''' <summary>
''' Periods for grouping chart dates; values step by ten, with None as zero.
''' </summary>
Public Enum ChartDateGroupingPeriod
    None = 0
    Day = 10
    Week = 20
    Month = 30
    Year = 40
End Enum
