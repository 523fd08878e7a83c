''' <summary>Short names of the event categories of copies and compares.</summary>
Public Enum MELRADEXEventCategory
    Agent = DorleTra.MELRADEXCommon.EventCategory.AgentConnect
    Compare = DorleTra.MELRADEXCommon.EventCategory.Compare
    Copy = DorleTra.MELRADEXCommon.EventCategory.RequestCopy
    Transaction = DorleTra.MELRADEXCommon.EventCategory.DataTransmissionError
End Enum
