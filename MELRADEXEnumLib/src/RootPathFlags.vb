Partial Public NotInheritable Class MFTEnums
    ''' <summary>Bits of RootPaths.Flags: the options of a root path.</summary>
    <Flags>
    Public Enum RootPathFlags
        ''' <summary>
        ''' CreateRoot through BackupPath take the 25 bits &amp;H1 to &amp;H1000000 in order, one
        ''' option each. For example, SqlIntegratedSecurity Or SQLVerifyBackup is &amp;H4800.
        ''' </summary>
        CreateRoot = &H1
        NoDates = &H2
        IgnoreCase = &H4
        Permissions = &H8
        SuprsVolCheck = &H10
        DateCreated = &H20
        FirstUse = &H40
        ArchiveRoot = &H80
        ArchiveCleanURFiles = &H100
        FtpPathIsAbsolute = &H200
        SQLProtectionPath = &H400
        SqlIntegratedSecurity = &H800
        SqlUserNamePassword = &H1000
        FileSecurSet = &H2000
        SQLVerifyBackup = &H4000
        SQLReopenExisting = &H8000
        SQLSmartRestoreType = &H10000
        SQLRestoreAllFiles = &H20000
        SQLPreserveLiveFiles = &H40000
        BackupMFT = &H80000
        CleanCompletedFullScan = &H100000
        Encrypt = &H200000
        Master = &H400000
        DirectoryHardLinks = &H800000
        BackupPath = &H1000000
        ''' <summary>
        ''' Archive is ArchiveRoot's bit (&amp;H80) under a second name, so setting or testing
        ''' either name touches the same option.
        ''' </summary>
        Archive = ArchiveRoot
    End Enum
End Class
