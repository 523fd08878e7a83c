Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>The kind of an archived version or history entry (FileHistory.ArchiveType). The
    ''' codes eFailure to ePreDelete are the type letters F, A, D, C, B, R and P of an archive file
    ''' name; None (0) is no archive version.</summary>
    Public Enum ArchInternalTypes
        None = 0
        ArchInternalNone = None
        Not_Set = None
        NotArchived = None
        Not_Archived = None
        eNotArchive = None
        eFailure = 1
        eAddDel
        eDelete
        eChange
        eBefore
        eRestore
        ePreDelete
        MELRADEX_ProvisionalArchVerType
        IntArchDir
        Added
        Closed
        Deleted
        Moved
        Opened
        Others
        RefreshPrior
        Renamed
        ArchVersionCopy
        ArchiveOutersection
        BackupDisk
        BackupTape
        CAStub
        CAStubFolder
        Copied_Dest
        Current
        eFromArchive
        Full_Cp
        Full_Renamed
        HistoryCopy
        IgnoreFile
        KeepEntry
        Partial_Cp
        PassiveVersionCopy
        Selected
        VerDeleteBackup
        VerNew
        VerPurge
    End Enum
End Class
