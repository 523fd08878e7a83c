Partial Public Class SyncCommon
    ''' <summary>The method of a rule (RelationRules.Method): what the engine does with the files the
    ''' rule selects. The sync engine's rule definitions are indexed by it.</summary>
    Public Enum RuleMethods
        ''' <summary>
        ''' Several names share one value here and below, so a stored Method reads the same under
        ''' any of them; for a shared value Enum.ToString may return any one of its names.
        ''' </summary>
        NoRule = 0
        None0 = NoRule
        eSkip = NoRule
        Mirror = 1
        eMirror = Mirror
        SyncMirror = Mirror
        eMirrorSourceToDest = Mirror
        Refresh = 2
        MultiWay = 3
        MultiWayFirst = 4
        MultiWayLast = 5
        RecentMaster = 6
        Archive = 7
        RuleMethodArchive = Archive
        ArchReplace = 8
        ArchiveReplace = 9
        ArchDelete = 10
        CopyAll = 11
        CopyAllButPreserve = 12
        Journal = 13
        DeleteSelection = 14
        DelDupFiles = 15
        Delete = 16
        Migrate = 17
        eMigrateCopy = Migrate
        ''' <summary>
        ''' eMigrateMove is the only migrate variant with its own value; eMigrateCopy is Migrate,
        ''' 17.
        ''' </summary>
        eMigrateMove = 18
        ''' <summary>
        ''' From here each member without an initializer takes the previous value plus one:
        ''' ArchAction is 19 after eMigrateMove's 18, and so on to eUpdateFromSource at 48, so
        ''' inserting a member above shifts every later value.
        ''' </summary>
        ArchAction
        ArchToBin
        ArchiveFolders
        CleanupArchive
        CloudToLocal
        Compare
        CopyToIfDifferent
        CopyToIfNewer
        ExactPath
        FO_BackupAndTrim
        FO_BackupOnly
        ForcedMaster
        MigrateAlways
        MigrateOnReadOnly
        RuleMethodArchiveAfterAge
        RuleMethodBackupDeleteArchive
        RuleMethodBackupDeleteArchiveAfterAge
        RuleMethodIncludeRootPath
        SQLBackup
        ServerCustomMerge
        ServerMergeOption
        ShadowCopyChange
        ShadowCopyDiff
        SyncFilesByContentAndAttributesAndSecurity
        SyncFolders
        SyncFoldersAndSecurity
        Truncate
        eMirrorDestToSource
        eMoveFilesToOneFolder
        eUpdateFromSource
    End Enum
End Class
