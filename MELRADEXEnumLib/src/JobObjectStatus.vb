Partial Public Class MELRADEXEnums
    ''' <summary>The state of a job, schedule or relation, as the status packages and object changes carry it.</summary>
    Public Enum JobObjectStatus
        None = 0
        Unknown = 1
        Undefined = 2
        Idle = 3
        Ready = 4
        Running = 5
        Busy = 6
        Queued = 7
        Scheduled = 8
        Initializing = 9
        Waiting = 10
        IntervalWait = 11
        BetweenIntervals = 12
        Monitoring = 13
        Suspended = 14
        NotRunning = 15
        Hold = 16
        Bad = 17
        Disabled = 18
        Missed = 19
        Failed = 20
        [Error] = 21
        JobBusy = 22
        JobDone = 23
        JobError = 24
        JobManualSyncActive = 25
        JobStopped = 26
        JobWarning = 27
        jsHalted = 28
        jsPaused = 29
        jsReady = 30
    End Enum
End Class
