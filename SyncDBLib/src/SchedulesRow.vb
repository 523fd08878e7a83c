Partial Public Class DBTables
    Partial Public Class SchedulesRow
        ''' <summary>Values of ScheduleType.</summary>
        Public Enum ScheduleTypeEnum
            Schedule = 0
            Monitor = 1
        End Enum

        ''' <summary>Bits of Flags.</summary>
        <Flags>
        Public Enum FlagsDef
            ''' <summary>Another scheduler may run the schedule when the scheduler of its SchedServer is not running.</summary>
            PreferredServerReq = &H10000000
            ''' <summary>The job runs as the 64-bit engine where it can.</summary>
            Is64BitJob = &H20000000
            ''' <summary>The schedule waits for a change of its items to be saved.</summary>
            ChangeItemReq = &H80000000
            ''' <summary>The schedule waits for a change of its passwords to be saved.</summary>
            ChangePwdReq = &H8000
            ''' <summary>The schedule is marked for deletion.</summary>
            DeleteReq = &H40000000
        End Enum
    End Class
End Class
