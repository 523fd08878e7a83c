Partial Public NotInheritable Class MFTEnums
    ''' <summary>Values of Schedules.ScheduleType.</summary>
    Public Enum ScheduleTypes
        SyncSchedule = 0
    End Enum
End Class
