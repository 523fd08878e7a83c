''' <summary>The Windows file, backup-stream and security declarations the file I/O service uses (kernel32, advapi32), written as on Windows.</summary>
Partial Public NotInheritable Class WinAPIs
    Public Const ERROR_SUCCESS As Integer = 0
    Public Const ERROR_FILE_NOT_FOUND As Integer = 2
    Public Const ERROR_PATH_NOT_FOUND As Integer = 3
    Public Const ERROR_SHARING_VIOLATION As Integer = 32
    Public Const ERROR_INVALID_NAME As Integer = 123
    Public Const ERROR_DIR_NOT_EMPTY As Integer = 145

    ''' <summary>Windows error codes (GetLastError), under both spellings the callers use.</summary>
    Public Enum APIErrors As Integer
        NoError = 0
        ERROR_SUCCESS = 0
        ERROR_INVALID_FUNCTION = 1
        ERROR_FILE_NOT_FOUND = 2
        ErrorFileNotFound = 2
        ERROR_PATH_NOT_FOUND = 3
        ErrorPathNotFound = 3
        ERROR_ACCESS_DENIED = 5
        ERROR_INVALID_DATA = 13
        ERROR_INVALID_DRIVE = 15
        ErrorInvalidDrive = 15
        ERROR_NO_MORE_FILES = 18
        ERROR_NOT_READY = 21
        ErrorNotReady = 21
        ERROR_SHARING_VIOLATION = 32
        ERROR_LOCK_VIOLATION = 33
        ERROR_NOT_SUPPORTED = 50
        ERROR_BAD_NETPATH = 53
        ErrorBadNetPath = 53
        ERROR_NETNAME_DELETED = 64
        ErrorNetNameDeleted = 64
        ERROR_DEV_NOT_EXIST = 55
        ErrorDevNotExist = 55
        ErrorBadNetName = 67
        ERROR_FILE_EXISTS = 80
        ERROR_ALREADY_EXISTS = 183
        ERROR_PRIVILEGE_NOT_HELD = 1314
        ERROR_CANCELLED = 1223
        ErrorNetworkUnreachable = 1231
        ERROR_NETWORK_UNREACHABLE = 1231
        ErrorBadDevice = 1200
        ErrorConnectionUnavail = 1201
        ErrorNoNetwork = 1222
        ERROR_NO_NET_OR_BAD_PATH = 1203
        ErrorNoNetOrBadPath = 1203
        ERROR_JOURNAL_ENTRY_DELETED = 1181
    End Enum

    ''' <summary>The parts of a security descriptor to read or write.</summary>
    <Flags> Public Enum SECURITY_INFORMATION As Integer
        OWNER_SECURITY_INFORMATION = 1
        DACL_SECURITY_INFORMATION = 4
        SACL_SECURITY_INFORMATION = 8
    End Enum

    ''' <summary>The kind of a stream in the data of BackupRead and BackupWrite.</summary>
    Public Enum StreamIds As Integer
        Data = 1
        SecurityData = 3
        AlternateDataStreams = 4
        ObjectId = 7
        SparseBlock = 9
        TxfsData = 10
        TransactedData = 10
    End Enum

    <Flags> Public Enum StreamAttributes As Integer
        Normal = 0
        SecurityDataAttribute = 2
    End Enum

    ''' <summary>The header of each stream in the data of BackupRead and BackupWrite.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Public Structure WIN32_STREAM_ID
        Public dwStreamId As StreamIds
        Public dwStreamAttributes As StreamAttributes
        Public Size As Long
        Public dwStreamNameSize As Integer
    End Structure
End Class
