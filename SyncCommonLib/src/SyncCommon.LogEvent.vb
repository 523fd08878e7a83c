Option Explicit On

Partial Public Class SyncCommon
    ''' <summary>Writes an error as an event, with its severity, category and message.</summary>
    Public Sub LogEvent(Ex As DorleTra.MELRADEXException)
        LogEvent(Ex.EventSeverity, Ex.EventCategory, DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(Ex))
    End Sub
End Class
