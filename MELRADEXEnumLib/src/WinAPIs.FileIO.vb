''' <summary>The Windows file, backup-stream and security declarations the file I/O service uses (kernel32, advapi32), written as on Windows.</summary>
Partial Public NotInheritable Class WinAPIs
    ''' <summary>
    ''' These plain Integer constants repeat values in APIErrors. They compare directly with
    ''' Marshal.GetLastWin32Error without a cast to the enum.
    ''' </summary>
    Public Const ERROR_SUCCESS As Integer = 0
    Public Const ERROR_FILE_NOT_FOUND As Integer = 2
    Public Const ERROR_PATH_NOT_FOUND As Integer = 3
    Public Const ERROR_SHARING_VIOLATION As Integer = 32
    Public Const ERROR_INVALID_NAME As Integer = 123
    ''' <summary>
    ''' RemoveDirectory reports this code when the folder still holds entries.
    ''' </summary>
    Public Const ERROR_DIR_NOT_EMPTY As Integer = 145

    ''' <summary>Windows error codes (GetLastError), under both spellings the callers use.</summary>
    Public Enum APIErrors As Integer
        ''' <summary>
        ''' APIErrors is not a Flags enum, and many members share a value. ToString on such a value
        ''' may give any of its names, so compare numbers rather than names.
        ''' </summary>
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
        ''' <summary>
        ''' ErrorBadNetName has no upper-case twin here. ERROR_BAD_NET_NAME further down takes its
        ''' value from this member, so changing 67 here changes both names.
        ''' </summary>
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
        ''' <summary>
        ''' These upper-case aliases are defined from the mixed-case members, so each pair always
        ''' holds one value.
        ''' </summary>
        ERROR_BAD_NET_NAME = ErrorBadNetName
        ERROR_BAD_DEVICE = ErrorBadDevice
        ERROR_CONNECTION_UNAVAIL = ErrorConnectionUnavail
        ERROR_NO_NETWORK = ErrorNoNetwork
        FILE_NOTFOUND = ERROR_FILE_NOT_FOUND
        FILE_PATHNOTFOUND = ERROR_PATH_NOT_FOUND
        ''' <summary>
        ''' ERROR_IO_PENDING (997) means an overlapped call was started and has not finished yet; it
        ''' is not a failure. ERROR_OPERATION_ABORTED (995) is reported when such a call is
        ''' cancelled.
        ''' </summary>
        ERROR_OPERATION_ABORTED = 995
        ERROR_IO_PENDING = 997
    End Enum

    ''' <summary>How a path was opened, as its open flags tell: OPEN_FOR_STREAMS is their bit CanWriteStreams.</summary>
    Public Enum dwCreationDisposition As Long
        ''' <summary>
        ''' Unlike the other enums here, this one is backed by Long. Its only value is bit 30
        ''' (&amp;H40000000), a bit to test with And. It is not one of CreationFlags' disposition
        ''' numbers 1 to 4.
        ''' </summary>
        OPEN_FOR_STREAMS = &H40000000
    End Enum

    ''' <summary>The parts of a security descriptor to read or write.</summary>
    <Flags> Public Enum SECURITY_INFORMATION As Integer
        ''' <summary>
        ''' These bits combine with Or: owner, group and DACL together are 1 Or 2 Or 4 = 7. Reading
        ''' or writing the SACL part also needs SeSecurityPrivilege.
        ''' </summary>
        OWNER_SECURITY_INFORMATION = 1
        GROUP_SECURITY_INFORMATION = 2
        DACL_SECURITY_INFORMATION = 4
        SACL_SECURITY_INFORMATION = 8
    End Enum

    ''' <summary>The kind of a stream in the data of BackupRead and BackupWrite.</summary>
    Public Enum StreamIds As Integer
        ''' <summary>
        ''' These are the BACKUP_* stream ids of Windows. Each header carries exactly one id, so
        ''' this is not a Flags enum. TxfsData and TransactedData both name 10.
        ''' </summary>
        Data = 1
        SecurityData = 3
        AlternateDataStreams = 4
        ObjectId = 7
        SparseBlock = 9
        TxfsData = 10
        TransactedData = 10
    End Enum

    ''' <summary>
    ''' SecurityDataAttribute (2) marks a stream that carries security data; Normal means no
    ''' attribute bits are set.
    ''' </summary>
    <Flags> Public Enum StreamAttributes As Integer
        Normal = 0
        SecurityDataAttribute = 2
    End Enum

    ''' <summary>The header of each stream in the data of BackupRead and BackupWrite.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Public Structure WIN32_STREAM_ID
        ''' <summary>
        ''' Pack 4 puts the 8-byte Size at offset 8 with no padding, so this header is 4+4+8+4 = 20
        ''' bytes. The stream's name (dwStreamNameSize bytes) follows it, then Size bytes of data,
        ''' then the next header.
        ''' </summary>
        Public dwStreamId As StreamIds
        Public dwStreamAttributes As StreamAttributes
        ''' <summary>
        ''' Size is the native LARGE_INTEGER read as one 64-bit number.
        ''' </summary>
        Public Size As Long
        Public dwStreamNameSize As Integer
    End Structure

    ''' <summary>
    ''' These are token access rights for OpenThreadToken and OpenProcessToken.
    ''' AdjustTokenPrivileges needs TOKEN_ADJUST_PRIVILEGES. SE_PRIVILEGE_ENABLED goes in
    ''' TOKEN_PRIVILEGES.Attributes to turn a privilege on.
    ''' </summary>
    Public Const TOKEN_QUERY As Integer = &H8
    Public Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
    Public Const SE_PRIVILEGE_ENABLED As Integer = &H2

    ''' <summary>Bits of a task path's flags: copy the security with the file.</summary>
    <Flags> Public Enum TaskActionFlags As Integer
        ACTION_FLAG_NONE = 0
        ACTION_FLAG_COPY_FILE_SECURITY = &H1
    End Enum

    ''' <summary>Bits of a task path's flags under the names the rename and alter code read: the same security bit, and acting on a folder's contents too.</summary>
    <Flags> Public Enum dwPathActionFlags As Integer
        ''' <summary>
        ''' CopyFileSecurity takes its value from TaskActionFlags, so both enums test the same bit
        ''' 1. MELRADEXEnums.FileActionFlags.ACT_FILTER_RECURSIVE is defined from Recursive, so
        ''' changing 2 here changes it too.
        ''' </summary>
        CopyFileSecurity = TaskActionFlags.ACTION_FLAG_COPY_FILE_SECURITY
        Recursive = &H2
        OpenFilePathUpdtDirAttribs = &H4
    End Enum

    ''' <summary>
    ''' These values repeat MELRADEXEnums.FileFlags. Backup semantics is what lets CreateFile open a
    ''' directory. CreateFile takes dwFlagsAndAttributes as Integer, so either enum is passed after
    ''' conversion.
    ''' </summary>
    <Flags> Public Enum CreateFileFlags As Integer
        FILE_FLAG_BACKUP_SEMANTICS = &H2000000
        FILE_FLAG_SEQUENTIAL_SCAN = &H8000000
    End Enum

    <Flags> Public Enum MoveFileOptions As Integer
        ''' <summary>
        ''' Without this bit, MoveFileEx fails when the target name already exists instead of
        ''' replacing it.
        ''' </summary>
        MOVEFILE_REPLACE_EXISTING = &H1
    End Enum

    Public Enum GET_FILEEX_INFO_LEVELS As Integer
        ''' <summary>
        ''' Standard is the only info level. With it, GetFileAttributesEx fills a
        ''' WIN32_FILE_ATTRIBUTE_DATA.
        ''' </summary>
        GetFileExInfoStandard = 0
        Standard = 0
    End Enum

    Public Enum SE_OBJECT_TYPE As Integer
        ''' <summary>
        ''' SE_FILE_OBJECT tells GetNamedSecurityInfo that the name is a file or directory path.
        ''' </summary>
        SE_FILE_OBJECT = 1
    End Enum

    Public Enum FILE_INFO_BY_HANDLE_CLASS As Integer
        ''' <summary>
        ''' The SetFileInformationByHandle declaration takes FILE_IO_PRIORITY_HINT_INFO by
        ''' reference, so this class is the one it can send, with a buffer size of 4 bytes.
        ''' </summary>
        FileIoPriorityHintInfo = 12
    End Enum

    Public Enum PRIORITY_HINT As Integer
        ''' <summary>
        ''' Setting either hint on a handle lowers the I/O priority of its reads and writes.
        ''' </summary>
        IoPriorityHintVeryLow = 0
        IoPriorityHintLow = 1
    End Enum

    Public Enum EIOControlCode As Integer
        ''' <summary>
        ''' These control codes go to DeviceIoControl. The three journal codes act on a volume
        ''' handle, not on a file.
        ''' </summary>
        FSCTL_SET_SPARSE = &H900C4
        FSCTL_SET_COMPRESSION = &H9C040
        ''' <summary>The change journal of a volume: read its records, create or resize it, query its state.</summary>
        FSCTL_READ_USN_JOURNAL = &H900BB
        FSCTL_CREATE_USN_JOURNAL = &H900E7
        FSCTL_QUERY_USN_JOURNAL = &H900F4
    End Enum

    ''' <summary>
    ''' The single Integer-backed field makes this structure 4 bytes long.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FILE_IO_PRIORITY_HINT_INFO
        Public PriorityHint As PRIORITY_HINT
    End Structure

    ''' <summary>File times are FILETIMEs (UTC) read as one number.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Public Structure BY_HANDLE_FILE_INFORMATION
        ''' <summary>
        ''' Without Pack 4, ftCreationTime would be padded from offset 4 to 8 and every later field
        ''' would shift. With it, the layout matches the native 52 bytes (4 + 3×8 + 6×4). Each time
        ''' converts with DateTime.FromFileTimeUtc.
        ''' </summary>
        Public dwFileAttributes As Integer
        Public ftCreationTime As Long
        Public ftLastAccessTime As Long
        Public ftLastWriteTime As Long
        Public dwVolumeSerialNumber As Integer
        ''' <summary>
        ''' The size is rebuilt as (CLng(high) &lt;&lt; 32) Or (low And &amp;HFFFFFFFFL). The mask
        ''' matters because low is signed: a low half of -1 must count as 4294967295. The file index
        ''' halves combine the same way.
        ''' </summary>
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public nNumberOfLinks As Integer
        Public nFileIndexHigh As Integer
        Public nFileIndexLow As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Public Structure WIN32_FILE_ATTRIBUTE_DATA
        ''' <summary>
        ''' As with BY_HANDLE_FILE_INFORMATION, Pack 4 keeps the times at offsets 4, 12 and 20,
        ''' giving 36 bytes in all.
        ''' </summary>
        Public dwFileAttributes As FileAttributes
        Public ftCreationTime As Long
        Public ftLastAccessTime As Long
        Public ftLastWriteTime As Long
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Public Structure TOKEN_PRIVILEGES
        ''' <summary>
        ''' This holds one privilege inline, so PrivilegeCount must be 1. With Pack 4 the structure
        ''' is 16 bytes, with the LUID at offset 4.
        ''' </summary>
        Public PrivilegeCount As Integer
        Public TheLuid As Long
        Public Attributes As Integer
    End Structure

    ''' <summary>
    ''' On failure the returned SafeFileHandle has IsInvalid set. SetLastError:=True keeps the cause
    ''' for Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CreateFile(lpFileName As String, dwDesiredAccess As MELRADEXEnums.AccessFlags, dwShareMode As MELRADEXEnums.ShareFlags, lpSecurityAttributes As IntPtr,
                                      dwCreationDisposition As MELRADEXEnums.CreationFlags, dwFlagsAndAttributes As Integer, hTemplateFile As IntPtr) As Microsoft.Win32.SafeHandles.SafeFileHandle
    End Function

    ''' <summary>
    ''' Pass IntPtr.Zero as lpOverlapped for a synchronous read. On a synchronous read, True with 0
    ''' bytes read means end of file.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function ReadFile(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpBuffer As IntPtr, nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The SeekOrigin values Begin, Current and End (0, 1, 2) match FILE_BEGIN, FILE_CURRENT and
    ''' FILE_END, so they pass straight through as dwMoveMethod.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function SetFilePointerEx(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, liDistanceToMove As Long, ByRef lpNewFilePointer As Long, dwMoveMethod As IO.SeekOrigin) As Boolean
    End Function

    ''' <summary>
    ''' SetEndOfFile cuts or extends the file at the current pointer, so SetFilePointerEx must move
    ''' the pointer to the wanted length first.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function SetEndOfFile(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function SetFileInformationByHandle(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, FileInformationClass As FILE_INFO_BY_HANDLE_CLASS, ByRef lpFileInformation As FILE_IO_PRIORITY_HINT_INFO, dwBufferSize As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function GetFileInformationByHandle(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, ByRef lpFileInformation As BY_HANDLE_FILE_INFORMATION) As Boolean
    End Function

    ''' <summary>
    ''' The caller allocates and frees both buffers. lpBytesReturned reports how much of lpOutBuffer
    ''' was filled.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function DeviceIoControl(hDevice As Microsoft.Win32.SafeHandles.SafeFileHandle, dwIoControlCode As EIOControlCode, lpInBuffer As IntPtr, nInBufferSize As Integer,
                                           lpOutBuffer As IntPtr, nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Public Shared Sub SetLastError(dwErrCode As Integer)
    End Sub

    ''' <summary>
    ''' Each FILETIME splits a 64-bit time into dwLowDateTime and dwHighDateTime.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function SetFileTime(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, ByRef lpCreationTime As ComTypes.FILETIME, ByRef lpLastAccessTime As ComTypes.FILETIME, ByRef lpLastWriteTime As ComTypes.FILETIME) As Boolean
    End Function

    ''' <summary>
    ''' This returns -1 on failure, which is INVALID_FILE_ATTRIBUTES (&amp;HFFFFFFFF) read as a
    ''' signed Integer.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetFileAttributes(lpFileName As String) As Integer
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetFileAttributesEx(lpFileName As String, fInfoLevelId As GET_FILEEX_INFO_LEVELS, ByRef lpFileInformation As WIN32_FILE_ATTRIBUTE_DATA) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function SetFileAttributes(lpFileName As String, dwFileAttributes As FileAttributes) As Boolean
    End Function

    ''' <summary>
    ''' CreateDirectory fails with ERROR_ALREADY_EXISTS (183) if the folder exists, and with
    ''' ERROR_PATH_NOT_FOUND (3) if its parent is missing. It creates one level at a time.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CreateDirectory(lpPathName As String, lpSecurityAttributes As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The new folder takes its attributes from lpTemplateDirectory.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CreateDirectoryEx(lpTemplateDirectory As String, lpNewDirectory As String, lpSecurityAttributes As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' RemoveDirectory only removes an empty folder; otherwise it reports ERROR_DIR_NOT_EMPTY
    ''' (145).
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function RemoveDirectory(lpPathName As String) As Boolean
    End Function

    ''' <summary>
    ''' GetCurrentThread returns a pseudo-handle that is valid only on the calling thread and is not
    ''' closed.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Public Shared Function GetCurrentThread() As IntPtr
    End Function

    ''' <summary>
    ''' OpenThreadToken fails when the thread is not impersonating. TokenHandle is a raw IntPtr, so
    ''' nothing releases it automatically.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function OpenThreadToken(ThreadHandle As IntPtr, DesiredAccess As Integer, OpenAsSelf As Boolean, ByRef TokenHandle As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function OpenProcessToken(ProcessHandle As IntPtr, DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' This turns a privilege name such as SeBackupPrivilege into the LUID for
    ''' TOKEN_PRIVILEGES.TheLuid. Pass Nothing as lpSystemName for the local computer.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LookupPrivilegeValue(lpSystemName As String, lpName As String, ByRef lpLuid As Long) As Boolean
    End Function

    ''' <summary>
    ''' This can return True without granting the privilege. Marshal.GetLastWin32Error then reports
    ''' ERROR_NOT_ALL_ASSIGNED (1300), so check it after a successful call too.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function AdjustTokenPrivileges(TokenHandle As IntPtr, DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, BufferLength As Integer, PreviousState As IntPtr, ReturnLength As IntPtr) As Boolean
    End Function

    ''' <summary>Returns the Windows error (0 on success); the descriptor is freed with LocalFree.</summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function GetNamedSecurityInfo(pObjectName As String, ObjectType As SE_OBJECT_TYPE, SecurityInfo As SECURITY_INFORMATION, ppsidOwner As IntPtr, ppsidGroup As IntPtr,
                                                ppDacl As IntPtr, ppSacl As IntPtr, ByRef ppSecurityDescriptor As IntPtr) As APIErrors
    End Function

    ''' <summary>
    ''' Check the descriptor with IsValidSecurityDescriptor before GetSecurityDescriptorLength. The
    ''' length gives how many bytes to copy out before the descriptor is freed with LocalFree.
    ''' </summary>
    <DllImport("advapi32.dll")>
    Public Shared Function IsValidSecurityDescriptor(pSecurityDescriptor As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll")>
    Public Shared Function GetSecurityDescriptorLength(pSecurityDescriptor As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' lpContext starts as IntPtr.Zero and must be passed back unchanged on every call for the same
    ''' handle. A last call with bAbort True frees it. The data read is a chain of WIN32_STREAM_ID
    ''' headers, and True with 0 bytes read means the end.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function BackupRead(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpBuffer As Byte(), nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer,
                                      bAbort As Boolean, bProcessSecurity As Boolean, ByRef lpContext As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' This follows the same context rule as BackupRead, and the data written must be in the same
    ''' header-then-name-then-data layout.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function BackupWrite(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpBuffer As Byte(), nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer,
                                       bAbort As Boolean, bProcessSecurity As Boolean, ByRef lpContext As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The byte count is split into 32-bit halves. For example, skipping 5,000,000,000 bytes means
    ''' passing low 705032704 and high 1. The seek stops at the end of the current stream.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function BackupSeek(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, dwLowBytesToSeek As Integer, dwHighBytesToSeek As Integer,
                                      ByRef lpdwLowByteSeeked As Integer, ByRef lpdwHighByteSeeked As Integer, ByRef lpContext As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' DeleteFile refuses a read-only file with ERROR_ACCESS_DENIED (5). Clearing
    ''' FILE_ATTRIBUTE_READONLY with SetFileAttributes first lets it succeed.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function DeleteFile(lpFileName As String) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function MoveFileEx(lpExistingFileName As String, lpNewFileName As String, dwFlags As MoveFileOptions) As Boolean
    End Function
End Class
