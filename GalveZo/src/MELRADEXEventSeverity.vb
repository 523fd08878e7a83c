''' <summary>Short names of the event severities.</summary>
Public Enum MELRADEXEventSeverity
    INFORM = DorleTra.MELRADEXCommon.EventSeverity.Information
    WARN = DorleTra.MELRADEXCommon.EventSeverity.Warning
    ERR = DorleTra.MELRADEXCommon.EventSeverity.Error
End Enum
