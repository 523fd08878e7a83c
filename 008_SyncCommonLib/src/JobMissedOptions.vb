Partial Public Class SyncCommon
    ''' <summary>
    ''' What a scheduler does with a run that was missed, as the control value RunMissedJobs holds it.
    ''' The options screen and the scheduler name the same values each in their own words.
    ''' </summary>
    Public Enum JobMissedOptions
        ''' <summary>The missed run is not made; the schedule is set to its next time.</summary>
        DoNotRun = 0
        Cancel = 0
        ''' <summary>The missed run is made now.</summary>
        RunNext = 1
        Run = 1
        ''' <summary>The missed run is made now if it is no older than RunMissedJobsMax minutes, else set to its next time.</summary>
        RunImmediately = 2
        RunIfWithin = 2
        ''' <summary>Missed runs are left as they are.</summary>
        Disabled = 3
        ''' <summary>Missed runs are left as they are while several schedulers share the schedules.</summary>
        SkipAndResetBusy = 4
    End Enum
End Class
