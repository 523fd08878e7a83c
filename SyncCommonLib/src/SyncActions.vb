Partial Public Class SyncCommon
    ''' <summary>What the engine does with a file or folder on one root (FileHistory.FileAction,
    ''' FileActions.Action); eNone is no action. The name the rule step gives an action and the name
    ''' the queue step, the trial run or its log reads it under share one value.</summary>
    Public Enum SyncActions
        ''' <summary>
        ''' Not a Flags enum: each action is one value compared whole, and many names are aliases of
        ''' one value, such as eNone, NoAction, Undefined, actNone and eNothing, all 0.
        ''' </summary>
        eNone = 0
        NoAction = eNone
        Undefined = eNone
        actNone = eNone
        eSkip = 1
        eNoOp
        eCopyToDestNl
        eCopyToDestGt
        eCopySrcToDst = eNoOp
        eReplace = eCopyToDestGt
        eDeleteDest = 7
        eDelete = eDeleteDest
        ''' <summary>
        ''' eDeleteFile refers forward to eRemoveFromSrc and so is 10, not the 8 that would follow
        ''' eDelete's 7.
        ''' </summary>
        eDeleteFile = eRemoveFromSrc
        eRemoveFromSrc = 10
        eChgAttributes
        eSetAttrs = eChgAttributes
        eChgFileName = 13
        eRestoreFile
        eRestoreDir
        eArchive
        eDirMoveToSrc
        eResume
        eRecord
        eMismatch
        eNothing = eNone
        ''' <summary>
        ''' The explicit 22, like 44, 52, 79 and 95 below, restarts the count after an alias;
        ''' without it eIgnore would follow eNothing's 0 and take 1, clashing with eSkip.
        ''' </summary>
        eIgnore = 22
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
        CreateTargetCopy = eCopyToDestNl
        Del = 44
        Delete4
        DeleteAndSecure
        Deleted
        DeleteFolder
        DeleteKeepFileAndAttributes
        DeleteKeepFileOldENAttributes
        DeleteObject = eDeleteDest
        DeleteOriginalFileAndAttributes = 52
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
        ''' <summary>
        ''' Traced from DeleteOriginalFileAndAttributes at 52, RenameOriginalFileAndAttributes comes
        ''' to 77, while RenameTarget below is an alias of 11 and Replaced restarts at 79, so no
        ''' name holds 78.
        ''' </summary>
        RenameOriginalFileAndAttributes
        RenameTarget = eChgAttributes
        Replaced = 79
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
        SkipNoAction = eSkip
        SyncAction_NoChange = eNoOp
        SyncAction_Update = eChgAttributes
        UpdateFromSource = eChgFileName
        UpdateTarget = eCopyToDestGt
        VerAddNew = 95
        VerAddNewUp
        VerFaildAddLongName
        VerPurgeAdd
        VerTrimPurgeOlder
        ''' <summary>
        ''' XferNoFeedback ends the counted run at 100, following VerAddNew's 95; the Xfer aliases
        ''' after it reuse 4 and 3.
        ''' </summary>
        XferNoFeedback
        XferReplaceOlderFile = eCopyToDestGt
        XferToDest = eCopyToDestNl
    End Enum
End Class
