Partial Public Class SyncCommon
    ''' <summary>Reschedules a schedule of two linked parts as the form without ForceFullSQLBackup does;
    ''' with ForceFullSQLBackup the schedule's next run takes a full backup, its differential and log
    ''' marks cleared.</summary>
    Public Sub RescheduleSQL(ByRef Severity As DorleTra.MELRADEXCommon.EventSeverity, ByRef Category As DorleTra.MELRADEXCommon.EventCategory, ByRef EventMsg As String,
                             Schedule As SyncDBLib.DBTables.SchedulesRow, SrcSchedule As SyncDBLib.DBTables.SchedulesRow,
                             DstSchedule As SyncDBLib.DBTables.SchedulesRow, ForceFullSQLBackup As Boolean, FromNow As Boolean)
        If ForceFullSQLBackup Then Schedule.Flags = Schedule.Flags And Not (MELRADEXEnumLib.MELRADEXEnums.ScheduleFlags.ForceDifferentialBackup Or MELRADEXEnumLib.MELRADEXEnums.ScheduleFlags.ForceLogBackup)
        RescheduleSQL(Severity, Category, EventMsg, Schedule, SrcSchedule, DstSchedule, FromNow)
    End Sub
End Class
