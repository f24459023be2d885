''' <summary>
''' Five thread states; Stopped is 0, so an unassigned value reads as Stopped.
''' </summary>
Public Enum ThreadStatus
    Stopped
    Stopping
    Starting
    Started
    Unknown
End Enum
