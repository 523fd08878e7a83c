Partial Public NotInheritable Class MFTEnums
    ''' <summary>Bits of JobsRelations.Flags and RelationRoots.Flags.</summary>
    <Flags>
    Public Enum RelationFlags
        ''' <summary>
        ''' Each option has its own bit, so a value combines options with Or and tests one with And.
        ''' For example, ReplicateACLs Or ForceDeleteOfFiles is &amp;HC00, and (value And
        ''' ReplicateACLs) &lt;&gt; 0 finds the first option in it.
        ''' </summary>
        FirstTimeUse = &H1
        ''' <summary>
        ''' FirstUse is a second name for bit &amp;H1, so either name matches the same rows.
        ''' </summary>
        FirstUse = FirstTimeUse
        UntrimmedFile = &H2
        ComputeRsyncDeltas = &H4
        NoBackupUntilChange = &H8
        HasProfiles = &H10
        SQLDBProtectionJob = &H20
        ForceForRescan = &H40
        LPJobPending = &H80
        ArchiveFileVersions = &H100
        AllowDeltaAcrossServers = &H200
        ReplicateACLs = &H400
        ForceDeleteOfFiles = &H800
        eAllowSubDirs = &H1000
        ArchiveOption = &H2000
        SecCopyChanges = &H4000
        DisableChangeJournal = &H8000
        UseNewFileIdForCompare = &H10000
        ForceFirstRootScan = &H20000
        DelFromSource = &H40000
        ''' <summary>The relation restores files.</summary>
        Restore = &H80000
    End Enum
End Class
