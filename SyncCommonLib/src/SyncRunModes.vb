Partial Public Class SyncCommon
    ''' <summary>How the sync engine runs its job. smRun is a plain run; smDryRun (/XP) previews
    ''' and then runs from the stored preview (OverlayRun); smPreviewInvokesRun (/XT) writes the
    ''' trial-run log of what a run would do. The other modes are their own values.</summary>
    Public Enum SyncRunModes
        smRun = 0
        smDryRun = 1
        Preview = smDryRun
        smPreviewInvokesRun = 2
        PreviewRun = smPreviewInvokesRun
        UserTrialRun = smPreviewInvokesRun
        OverlayRun = 3
        FromPreview = OverlayRun
        Interrupt = 4
        History = 5
        Synchronize = 6
        NormalJob = 7
        ArchiveByAge
        BackupArchive
        CheckDuplicates
        Continuous
        ContinuousSync
        CreateLog
        CustomCall
        DbCheck
        Diagnostic
        EmulateSend
        EventPreview
        GatherCollect
        InitializeOffline
        Interactive
        JobReset
        MirrorRunning
        Monitor
        PreCheckpointsOnly
        PreparationMode
        PreviewClear
        QueueSync
        ReadFiles
        RealTime
        RemoveDuplicates
        RepairToday
        ReportAlerts
        Restore
        RestoreFiles
        RunModeCheckForFiles
        RunOnce
        Scanning
        SchedSync
        Schedule
        Setup
        StorageFee
        SyncDiag
        SyncMode
        TestMode
        TestScript
        UserPrimaryReconcile
        UserReconcile
        VerifyArchive
        eInformation
        SyncTestMode
        SyncDebugToolTestMode
        SyncFileCompTestMode
        DBUpgradePrepRunMode
    End Enum
End Class
