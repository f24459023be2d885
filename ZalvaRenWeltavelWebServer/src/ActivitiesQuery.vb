''' <summary>
''' Time windows an activities query can select, numbered from zero in declared order.
''' </summary>
Public Enum ActivitiesQuery
    thissession
    today
    lastweek
    last60days
    lastyear
End Enum
