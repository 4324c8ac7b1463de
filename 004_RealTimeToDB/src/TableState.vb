''' <summary>
''' What a table's worker does next or has done last.
''' </summary>
Public Enum TableState
    NotInitialized
    Loading
    Loaded
    Saving
    Saved
    Reconnecting
    Terminating
    Terminated
End Enum
