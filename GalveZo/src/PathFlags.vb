''' <summary>Bits of a path's flags that the copy, archive and SQL Server backup and restore code reads.</summary>
<Flags>
Public Enum PathFlags
    None = 0
    ''' <summary>Make the folders above the destination that are missing.</summary>
    MakeNestedDest = &H8
    ''' <summary>Check the backup once it is written.</summary>
    DoVerify = &H10
    ''' <summary>The last restore of the set: the database is recovered after it.</summary>
    FinalRecover = &H20
    ''' <summary>Restore with recovery.</summary>
    Recovery = &H40
    SqlNoRecovery = &H80
    SqlSkipTailLogBak = &H100
    SqlOverWriteDb = &H200
    ''' <summary>Keep a new archive version of the file the copy replaces.</summary>
    CopyNewArchive = &H400
    ''' <summary>Open the source only, to check it can be read.</summary>
    InitalOpenOnly = &H800
End Enum
