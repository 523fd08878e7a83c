Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>What an archive entry or a version of a file is: how it came to be (added, moved, renamed...), its kind and the archive events.</summary>
    Public Enum ArchInternalTypes As Integer
        None = 0
        ArchInternalNone = 0
        Not_Set = 0
        Added = 1
        ArchVersionCopy = 2
        ArchiveOutersection = 3
        BackupDisk = 4
        BackupTape = 5
        CAStub = 6
        CAStubFolder = 7
        Closed = 8
        Copied_Dest = 9
        Current = 10
        Deleted = 11
        Full_Cp = 12
        Full_Renamed = 13
        HistoryCopy = 14
        IgnoreFile = 15
        IntArchDir = 16
        KeepEntry = 17
        MELRADEX_ProvisionalArchVerType = 18
        Moved = 19
        NotArchived = 20
        Not_Archived = 20
        Opened = 21
        Others = 22
        Partial_Cp = 23
        PassiveVersionCopy = 24
        RefreshPrior = 25
        Renamed = 26
        Selected = 27
        VerDeleteBackup = 28
        VerNew = 29
        VerPurge = 30
        eAddDel = 31
        eBefore = 32
        eChange = 33
        eDelete = 34
        eFailure = 35
        eFromArchive = 36
        eNotArchive = 37
        ePreDelete = 38
        eRestore = 39
    End Enum
End Class
