''' <summary>
''' Status of a measurement (clsMeasurement.status). The queue measures only running items and
''' moves an overdue one to paused when the user is to be notified. Finished shares 0 with none:
''' the queue marks a one-shot measurement complete with 0, and a finished channel is free again.
''' </summary>
Public Enum eStatus
    none = 0
    running = 1
    paused = 2
    finished = 0
End Enum
