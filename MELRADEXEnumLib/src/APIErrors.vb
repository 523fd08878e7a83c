Partial Public NotInheritable Class WinAPIs
    ''' <summary>The Windows system error codes the callers test (winerror.h).</summary>
    Public Enum APIErrors
        ERROR_SUCCESS = 0
        NoError = ERROR_SUCCESS
        ERROR_INVALID_FUNCTION = 1
        ERROR_FILE_NOT_FOUND = 2
        ErrorFileNotFound = ERROR_FILE_NOT_FOUND
        ERROR_PATH_NOT_FOUND = 3
        ErrorPathNotFound = ERROR_PATH_NOT_FOUND
        ERROR_ACCESS_DENIED = 5
        ERROR_INVALID_DRIVE = 15
        ErrorInvalidDrive = ERROR_INVALID_DRIVE
        ERROR_NO_MORE_FILES = 18
        ERROR_NOT_READY = 21
        ErrorNotReady = ERROR_NOT_READY
        ERROR_SHARING_VIOLATION = 32
        ERROR_LOCK_VIOLATION = 33
        ERROR_NOT_SUPPORTED = 50
        ERROR_BAD_NETPATH = 53
        ErrorBadNetPath = ERROR_BAD_NETPATH
        ERROR_DEV_NOT_EXIST = 55
        ErrorDevNotExist = ERROR_DEV_NOT_EXIST
        ERROR_NETNAME_DELETED = 64
        ErrorNetNameDeleted = ERROR_NETNAME_DELETED
        ERROR_BAD_NET_NAME = 67
        ErrorBadNetName = ERROR_BAD_NET_NAME
        ERROR_FILE_EXISTS = 80
        ERROR_ALREADY_EXISTS = 183
        ERROR_INVALID_DATA = 13
        ERROR_BAD_DEVICE = 1200
        ErrorBadDevice = ERROR_BAD_DEVICE
        ERROR_CONNECTION_UNAVAIL = 1201
        ErrorConnectionUnavail = ERROR_CONNECTION_UNAVAIL
        ERROR_NO_NET_OR_BAD_PATH = 1203
        ErrorNoNetOrBadPath = ERROR_NO_NET_OR_BAD_PATH
        ERROR_NO_NETWORK = 1222
        ErrorNoNetwork = ERROR_NO_NETWORK
        ERROR_CANCELLED = 1223
        ERROR_NETWORK_UNREACHABLE = 1231
        ErrorNetworkUnreachable = ERROR_NETWORK_UNREACHABLE
        ERROR_PRIVILEGE_NOT_HELD = 1314
        ERROR_JOURNAL_ENTRY_DELETED = 1181
        FILE_NOTFOUND = ERROR_FILE_NOT_FOUND
        FILE_PATHNOTFOUND = ERROR_PATH_NOT_FOUND
    End Enum
End Class
