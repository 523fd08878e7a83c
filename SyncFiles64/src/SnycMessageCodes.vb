''' <summary>The catalogue numbers of the scheduling messages.</summary>
Friend Enum SnycMessageCodes
    SchedTerminate = 7211
End Enum
