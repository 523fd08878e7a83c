Partial Public NotInheritable Class WinAPIs
    ''' <summary>The drive types of GetDriveType.</summary>
    Public Enum DriveTypes
        ''' <summary>
        ''' These are the values GetDriveType returns; NO_ROOT_DIR means the path given has no valid
        ''' root.
        ''' </summary>
        UNKNOWN = 0
        NO_ROOT_DIR = 1
        REMOVABLE = 2
        FIXED = 3
        REMOTE = 4
        CDROM = 5
        RAMDISK = 6
    End Enum
End Class
