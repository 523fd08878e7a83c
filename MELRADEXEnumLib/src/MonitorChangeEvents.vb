Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>What changed, as the sync engine's monitor records a change event.</summary>
    Public Enum MonitorChangeEvents As Integer
        ''' <summary>
        ''' This is not a Flags enum, because its values run from 0 to &amp;H17 as plain codes.
        ''' Combining two with Or gives a different member, not both: Changed (1) Or
        ''' ChangeTimeChanged (2) is 3, which reads as Created. Compare values with = instead.
        ''' </summary>
        None = &H0
        Changed = &H1
        ChangeTimeChanged = &H2
        Created = &H3
        Deleted = &H4
        FileChangeTime = &H5
        FileCreation = &H6
        FileDeleted = &H7
        FileModified = &H8
        FileNameChanged = &H9
        FileRenameNewName = &HA
        ForcedDelete = &HB
        ForcedScan = &HC
        FullQueue = &HD
        ItemCreate = &HE
        JrnlTimer = &HF
        MELRADEX_FileChanged = &H10
        MELRADEX_FileExists = &H11
        MELRADEX_RenameOldNames = &H12
        RcdDeleted = &H13
        Recreated = &H14
        Renamed = &H15
        RenameNew = &H16
        RenameOld = &H17
    End Enum
End Class
