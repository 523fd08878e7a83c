Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>
    ''' The reasons of a change journal record (the USN_REASON bits of Windows, some under a second,
    ''' shorter name), and the product's own reasons in bits Windows leaves unused. Signed, as the
    ''' journal service reads a record's reasons: CLOSE is the sign bit.
    ''' </summary>
    <Flags>
    Public Enum USN_ReasonCodes As Integer
        None = 0
        USN_REASON_FILE_CREATE = &H100
        USN_REASON_FILE_DELETE = &H200
        USN_REASON_SECURITY_CHANGE = &H800
        USN_REASON_RENAME_OLD_NAME = &H1000
        USN_REASON_RENAME_NEW_NAME = &H2000
        USN_REASON_BASIC_INFO_CHANGE = &H8000
        USN_REASON_CLOSE = &H80000000
        SECURITY = USN_REASON_SECURITY_CHANGE
        RENAME_OLD_NAME = USN_REASON_RENAME_OLD_NAME
        RENAME_NEW_NAME = USN_REASON_RENAME_NEW_NAME
        RenameOldName = USN_REASON_RENAME_OLD_NAME
        RenameNewName = USN_REASON_RENAME_NEW_NAME
        ''' <summary>Either half of a rename.</summary>
        RenameEvent = USN_REASON_RENAME_OLD_NAME Or USN_REASON_RENAME_NEW_NAME
        BASIC_INFO_CHANGE = USN_REASON_BASIC_INFO_CHANGE
        BasicInfoChange = USN_REASON_BASIC_INFO_CHANGE
        CLOSE = USN_REASON_CLOSE
        FileClosed = USN_REASON_CLOSE
        ''' <summary>The reasons that make a name new on the volume.</summary>
        NewFileMask = USN_REASON_FILE_CREATE Or USN_REASON_RENAME_NEW_NAME
        ''' <summary>A folder changed because a file in it did.</summary>
        FolderModify = &H1000000
        DirectorySubFileChange = FolderModify
        ''' <summary>The record was made when the monitor started.</summary>
        RcdMonitorStartup = &H2000000
        ''' <summary>The record asks for a scan after the program restarted.</summary>
        USN_AutoScanAppRestart = &H4000000
        ''' <summary>The record comes from a command that cancels the event's processing.</summary>
        CommandCancel = &H8000000
        ''' <summary>The user interface asked for the folder's processing or for a check of its cloud copy.</summary>
        RequestProcessingFromUI = &H10000000
        RequestVerifyCloudUI = &H20000000
        ''' <summary>Every reason above but CommandCancel.</summary>
        AllKnownEventsExcludingErrors = USN_REASON_FILE_CREATE Or USN_REASON_FILE_DELETE Or USN_REASON_SECURITY_CHANGE Or RenameEvent Or USN_REASON_BASIC_INFO_CHANGE Or
            USN_REASON_CLOSE Or FolderModify Or RcdMonitorStartup Or USN_AutoScanAppRestart
    End Enum
End Class
