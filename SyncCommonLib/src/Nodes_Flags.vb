Partial Public Class SyncCommon
    ''' <summary>Bits of Nodes.Flags: the scan and backup state of a folder.</summary>
    <Flags>
    Public Enum Nodes_Flags
        ScanPending = &H1
        ScanSubfolders = &H2
        SubTree = ScanSubfolders
        ''' <summary>The backup thinning also looks for the subfolders of the folder.</summary>
        ScanBackup = &H4
        Modified_ScanPending = &H8
        Modified_ScanComplete = &H10
        BackupPending = &H20
        BackupTriggered = &H40
        ''' <summary>The folder is no longer synchronised.</summary>
        Deactivated = &H80
    End Enum
End Class
