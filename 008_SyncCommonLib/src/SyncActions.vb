Partial Public Class SyncCommon
    ''' <summary>What the engine does with a file or folder on one root (FileHistory.FileAction,
    ''' FileActions.Action); eNone is no action.</summary>
    Public Enum SyncActions
        eNone = 0
        NoAction = eNone
        Undefined = eNone
        actNone = eNone
        eSkip = 1
        eNoOp
        eCopyToDestNl
        eCopyToDestGt
        eCopySrcToDst
        eReplace
        eDeleteDest
        eDelete
        eDeleteFile
        eRemoveFromSrc
        eChgAttributes
        eSetAttrs
        eChgFileName
        eRestoreFile
        eRestoreDir
        eArchive
        eDirMoveToSrc
        eResume
        eRecord
        eMismatch
        eNothing
        eIgnore
        eInvalidSrc
        eInvalid
        eUnprocessObjects
        UpdateDates
        actErrors
        actNoneExist
        actProcessChildrenOnly
        actRetrieveFileAtts
        Add
        AddingDir
        ArchDirCreate
        Archived
        ArchTo
        AutoResurrect9
        cChangeLogged
        cChangeNoChange
        CollisionDelete
        CopyFrom
        CopyTo
        CreatePassiveCopy
        CreateTargetCopy
        Del
        Delete4
        DeleteAndSecure
        Deleted
        DeleteFolder
        DeleteKeepFileAndAttributes
        DeleteKeepFileOldENAttributes
        DeleteObject
        DeleteOriginalFileAndAttributes
        DirCopy
        DirCopyTo
        DirDelete
        DirMatch
        DirMove
        DirSetAttributes
        DirSetTime
        DirTimeChg
        DirTruncate
        eSkipPriorityUp
        FileCopy
        ForceCreateDeletedDir
        ForceDirectoryDelete
        Inactive
        KeepBothFiles
        KeepInSynch
        LinkCopy
        Mov
        MoveToDest
        NotInCriteria
        ObjectDeleted
        OverWriteFrom
        PassiveRenameTarget
        PlaceholderWithNoChange
        RenameOriginalFileAndAttributes
        RenameTarget
        Replaced
        ReScan12
        ResurrectDir17
        sbrokenconn
        ScanDeleteTreeBreak7
        ScanDeleteTreeNoBreak8
        ScanOnlyDelete10
        Skip2
        SkipDoNotProcess
        SkipFileFilterExcluded
        SkipFlagged
        SkipNoAction
        SyncAction_NoChange
        SyncAction_Update
        UpdateFromSource
        UpdateTarget
        VerAddNew
        VerAddNewUp
        VerFaildAddLongName
        VerPurgeAdd
        VerTrimPurgeOlder
        XferNoFeedback
        XferReplaceOlderFile
        XferToDest
    End Enum
End Class
