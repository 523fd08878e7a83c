''' <summary>Bits of a path's flags in SQL Server backups and restores.</summary>
<Flags>
Public Enum PathFlags
    None = 0
    ''' <summary>Check the backup once it is written.</summary>
    DoVerify = &H10
    ''' <summary>The last restore of the set: the database is recovered after it.</summary>
    FinalRecover = &H20
End Enum
