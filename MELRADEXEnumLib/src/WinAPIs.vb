Option Explicit On

''' <summary>Declarations of the Windows functions the project calls (kernel32, advapi32, netapi32),
''' with their structures and constants, written as on Windows.</summary>
Public NotInheritable Class WinAPIs
    Public Enum WELL_KNOWN_SID_TYPE
        WinBuiltinAdministratorsSid = 26
        WinAccountDomainAdminsSid = 41
    End Enum

    <Flags>
    Public Enum SV_101_TYPES
        SV_TYPE_WORKSTATION = &H1
        SV_TYPE_SERVER = &H2
        SV_TYPE_NT = &H1000
    End Enum

    Public Enum SID_NAME_USE
        SidTypeInvalid = 7
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Public Structure USER_MODALS_INFO_2
        Public ptrDomainName As IntPtr
        Public ptrDomainId As IntPtr
    End Structure

    ''' <summary>An account found from a well-known SID.</summary>
    Public Class WellKnownSidInfo
        Public Property UserName As String = ""
        Public Property RefDomainName As String = ""
        Public Property SIDString As String = ""
        Public Property PeUse As SID_NAME_USE
    End Class

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetGetDCName(ServerName As String, DomainName As String, ByRef Buffer As IntPtr) As Integer
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetUserModalsGet(ServerName As String, Level As Integer, ByRef Buffer As IntPtr) As Integer
    End Function

    <DllImport("netapi32.dll")>
    Public Shared Function NetApiBufferFree(Buffer As IntPtr) As Integer
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CreateWellKnownSid(WellKnownSidType As WELL_KNOWN_SID_TYPE, DomainSid As IntPtr, pSid As IntPtr, ByRef cbSid As Integer) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LookupAccountSid(SystemName As String, Sid As IntPtr, Name As System.Text.StringBuilder, ByRef cchName As Integer,
                                           ReferencedDomainName As System.Text.StringBuilder, ByRef cchReferencedDomainName As Integer, ByRef peUse As SID_NAME_USE) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function ConvertSidToStringSid(Sid As IntPtr, ByRef StringSid As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function ConvertStringSidToSid(StringSid As String, ByRef Sid As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Public Shared Function LocalFree(Memory As IntPtr) As IntPtr
    End Function

    Public Enum LogonType
        LOGON32_LOGON_INTERACTIVE = 2
        LOGON32_LOGON_NETWORK = 3
        LOGON32_LOGON_BATCH = 4
        LOGON32_LOGON_SERVICE = 5
    End Enum

    Public Enum LogonProvider
        LOGON32_PROVIDER_DEFAULT = 0
    End Enum

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure WIN32_FIND_DATA
        Public dwFileAttributes As UInteger
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        Public nFileSizeHigh As UInteger
        Public nFileSizeLow As UInteger
        Public dwReserved0 As UInteger
        Public dwReserved1 As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
    End Structure

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function FindFirstFile(lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As MELRADEXSafeFindHandle
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function FindNextFile(hFindFile As MELRADEXSafeFindHandle, ByRef lpFindFileData As WIN32_FIND_DATA) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function FindClose(hFindFile As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LogonUser(lpszUsername As String, lpszDomain As String, lpszPassword As String, dwLogonType As LogonType,
                                     dwLogonProvider As LogonProvider, ByRef phToken As IntPtr) As Boolean
    End Function
    <Flags> Public Enum FileAttributes As Integer
        None = 0
        Hidden = &H2
        System = &H4
        Directory = &H10
        Normal = &H80
        ''' <summary>CreateFile: open a folder, or a file for backup.</summary>
        BackupSemantics = &H2000000
        ''' <summary>CreateFile: the handle's I/O completes asynchronously (FILE_FLAG_OVERLAPPED).</summary>
        Overlapped = &H40000000
    End Enum
    ''' <summary>CryptoAPI (advapi32): a provider context, an MD5 hash, an RC4 key derived from it, decryption.</summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CryptAcquireContext(ByRef hProv As IntPtr, pszContainer As String, pszProvider As String, dwProvType As Integer, dwFlags As Integer) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CryptCreateHash(hProv As IntPtr, Algid As Integer, hKey As IntPtr, dwFlags As Integer, ByRef phHash As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CryptDeriveKey(hProv As IntPtr, Algid As Integer, hBaseData As IntPtr, dwFlags As Integer, ByRef phKey As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CryptDecrypt(hKey As IntPtr, hHash As IntPtr, Final As Boolean, dwFlags As Integer, pbData As Text.StringBuilder, ByRef pdwDataLen As Integer) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CryptDestroyKey(hKey As IntPtr) As Boolean
    End Function

    Public Enum APIErrors As Integer
        ERROR_SUCCESS = 0
        ERROR_FILE_NOT_FOUND = 2
        ERROR_PATH_NOT_FOUND = 3
        ERROR_INVALID_DRIVE = 15
        ERROR_NOT_READY = 21
        ERROR_BAD_NETPATH = 53
        ERROR_DEV_NOT_EXIST = 55
        ERROR_NETNAME_DELETED = 64
        ERROR_OPERATION_ABORTED = 995
        ERROR_IO_PENDING = 997
        ERROR_JOURNAL_NOT_ACTIVE = 1179
        ERROR_JOURNAL_ENTRY_DELETED = 1181
        ERROR_NO_NET_OR_BAD_PATH = 1203
        ERROR_NETWORK_UNREACHABLE = 1231
        ERROR_PRIVILEGE_NOT_HELD = 1314
    End Enum

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CreateFile(lpFileName As String, dwDesiredAccess As MELRADEXEnums.AccessFlags, dwShareMode As MELRADEXEnums.ShareFlags,
                                      lpSecurityAttributes As IntPtr, dwCreationDisposition As MELRADEXEnums.CreationFlags,
                                      dwFlagsAndAttributes As FileAttributes, hTemplateFile As IntPtr) As Microsoft.Win32.SafeHandles.SafeFileHandle
    End Function

    ''' <summary>Flags of a file system (GetVolumeInformation).</summary>
    <Flags> Public Enum FileSystemFeature As Integer
        None = 0
        SupportsUsnJournal = &H2000000
    End Enum

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetVolumeInformation(lpRootPathName As String, lpVolumeNameBuffer As System.Text.StringBuilder, nVolumeNameSize As Integer,
                                                ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer,
                                                ByRef lpFileSystemFlags As FileSystemFeature, lpFileSystemNameBuffer As System.Text.StringBuilder,
                                                nFileSystemNameSize As Integer) As Boolean
    End Function

    Public Enum GET_FILEEX_INFO_LEVELS
        Standard = 0
    End Enum

    ''' <summary>The file times are Windows file times (FILETIME).</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Public Structure WIN32_FILE_ATTRIBUTE_DATA
        Public dwFileAttributes As FileAttributes
        Public ftCreationTime As Long
        Public ftLastAccessTime As Long
        Public ftLastWriteTime As Long
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
    End Structure

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetFileAttributesEx(lpFileName As String, fInfoLevelId As GET_FILEEX_INFO_LEVELS, ByRef lpFileInformation As WIN32_FILE_ATTRIBUTE_DATA) As Boolean
    End Function

    Public Enum SE_OBJECT_TYPE
        SE_FILE_OBJECT = 1
    End Enum

    <Flags> Public Enum SECURITY_INFORMATION As Integer
        OWNER_SECURITY_INFORMATION = &H1
        DACL_SECURITY_INFORMATION = &H4
        SACL_SECURITY_INFORMATION = &H8
    End Enum

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function GetNamedSecurityInfo(pObjectName As String, ObjectType As SE_OBJECT_TYPE, SecurityInfo As SECURITY_INFORMATION,
                                                ppsidOwner As IntPtr, ppsidGroup As IntPtr, ppDacl As IntPtr, ppSacl As IntPtr,
                                                ByRef ppSecurityDescriptor As IntPtr) As Integer
    End Function

    <DllImport("advapi32.dll")>
    Public Shared Function GetSecurityDescriptorLength(pSecurityDescriptor As IntPtr) As Integer
    End Function

    ''' <summary>Control codes of a volume's change journal (DeviceIoControl).</summary>
    Public Const FSCTL_READ_USN_JOURNAL As Integer = &H900BB
    Public Const FSCTL_CREATE_USN_JOURNAL As Integer = &H900E7
    Public Const FSCTL_QUERY_USN_JOURNAL As Integer = &H900F4

    <StructLayout(LayoutKind.Sequential)>
    Public Structure USN_JOURNAL_DATA
        Public UsnJournalID As Long
        Public FirstUsn As Long
        Public NextUsn As Long
        Public LowestValidUsn As Long
        Public MaxUsn As Long
        Public MaximumSize As Long
        Public AllocationDelta As Long
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure READ_USN_JOURNAL_DATA
        Public StartUsn As Long
        Public ReasonMask As Integer
        Public ReturnOnlyOnClose As Integer
        Public Timeout As Long
        Public BytesToWaitFor As Long
        Public UsnJournalID As Long
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure CREATE_USN_JOURNAL_DATA
        Public MaximumSize As Long
        Public AllocationDelta As Long
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function DeviceIoControl(hDevice As Microsoft.Win32.SafeHandles.SafeFileHandle, dwIoControlCode As Integer,
                                           lpInBuffer As IntPtr, nInBufferSize As Integer, lpOutBuffer As IntPtr, nOutBufferSize As Integer,
                                           ByRef lpBytesReturned As Integer, lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function GetOverlappedResult(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpOverlapped As IntPtr,
                                               ByRef lpNumberOfBytesTransferred As Integer, bWait As Boolean) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CancelIoEx(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>FILE_ID_DESCRIPTOR of a 64-bit file reference number (Type 0).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FILE_ID_DESCRIPTOR
        Public dwSize As Integer
        Public Type As Integer
        Public FileId As Long
        Public Reserved As Long
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function OpenFileById(hVolumeHint As Microsoft.Win32.SafeHandles.SafeFileHandle, ByRef lpFileId As FILE_ID_DESCRIPTOR,
                                        dwDesiredAccess As Integer, dwShareMode As MELRADEXEnums.ShareFlags, lpSecurityAttributes As IntPtr,
                                        dwFlagsAndAttributes As FileAttributes) As Microsoft.Win32.SafeHandles.SafeFileHandle
    End Function

    ''' <summary>dwFlags VOLUME_NAME_NONE (2) gives the path without its volume, such as \Data\Sub.</summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetFinalPathNameByHandle(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpszFilePath As System.Text.StringBuilder,
                                                    cchFilePath As Integer, dwFlags As Integer) As Integer
    End Function

    ''' <summary>TOKEN_PRIVILEGES with one privilege and its LUID.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Public Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        Public Luid As Long
        Public Attributes As Integer
    End Structure

    Public Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
    Public Const TOKEN_QUERY As Integer = &H8
    Public Const SE_PRIVILEGE_ENABLED As Integer = &H2

    <DllImport("kernel32.dll")>
    Public Shared Function GetCurrentProcess() As IntPtr
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function OpenProcessToken(ProcessHandle As IntPtr, DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LookupPrivilegeValue(lpSystemName As String, lpName As String, ByRef lpLuid As Long) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function AdjustTokenPrivileges(TokenHandle As IntPtr, DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES,
                                                 BufferLength As Integer, PreviousState As IntPtr, ReturnLength As IntPtr) As Boolean
    End Function

    ''' <summary>A file opened through a share of this server (NetFileEnum level 3).</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure FILE_INFO_3
        Public fi3_id As Integer
        Public fi3_permissions As Integer
        Public fi3_num_locks As Integer
        Public fi3_pathname As String
        Public fi3_username As String
    End Structure

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetFileEnum(servername As String, basepath As String, username As String, level As Integer, ByRef bufptr As IntPtr,
                                       prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, resume_handle As IntPtr) As Integer
    End Function
End Class
