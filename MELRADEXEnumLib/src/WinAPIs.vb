Option Explicit On

''' <summary>Declarations of the Windows functions the project calls (kernel32, advapi32, netapi32),
''' with their structures and constants, written as on Windows.</summary>
Public NotInheritable Class WinAPIs
    ''' <summary>
    ''' Values passed to CreateWellKnownSid; the domain admins type also needs the domain's SID as
    ''' DomainSid, while the builtin one does not.
    ''' </summary>
    Public Enum WELL_KNOWN_SID_TYPE
        WinBuiltinAdministratorsSid = 26
        WinAccountDomainAdminsSid = 41
    End Enum

    ''' <summary>
    ''' Server type bits; a server can carry several at once, so test each with And rather than
    ''' comparing for equality.
    ''' </summary>
    <Flags>
    Public Enum SV_101_TYPES
        SV_TYPE_WORKSTATION = &H1
        SV_TYPE_SERVER = &H2
        SV_TYPE_NT = &H1000
    End Enum

    ''' <summary>
    ''' Only one value is named, but as a ByRef output of the lookups the variable still receives
    ''' whatever account type Windows reports.
    ''' </summary>
    Public Enum SID_NAME_USE
        SidTypeInvalid = 7
    End Enum

    ''' <summary>
    ''' Both pointers refer into the buffer NetUserModalsGet returns, so they are only valid until
    ''' that buffer is passed to NetApiBufferFree.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure USER_MODALS_INFO_2
        Public ptrDomainName As IntPtr
        Public ptrDomainId As IntPtr
    End Structure

    ''' <summary>An account found from a well-known SID.</summary>
    Public Class WellKnownSidInfo
        ''' <summary>
        ''' Properties start as empty strings, so a lookup that fills nothing leaves "" rather than
        ''' Nothing.
        ''' </summary>
        Public Property UserName As String = ""
        Public Property RefDomainName As String = ""
        Public Property SIDString As String = ""
        Public Property PeUse As SID_NAME_USE
    End Class

    ''' <summary>
    ''' A zero result means success; Buffer then points to the controller's name in a buffer the
    ''' caller frees with NetApiBufferFree.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetGetDCName(ServerName As String, DomainName As String, ByRef Buffer As IntPtr) As Integer
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetUserModalsGet(ServerName As String, Level As Integer, ByRef Buffer As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Releases every buffer the netapi32 functions allocate on the caller's behalf; LocalFree is
    ''' the wrong call for these.
    ''' </summary>
    <DllImport("netapi32.dll")>
    Public Shared Function NetApiBufferFree(Buffer As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' pSid is a caller-allocated buffer of cbSid bytes; if it is too small the call returns False
    ''' and cbSid is set to the size it needs.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CreateWellKnownSid(WellKnownSidType As WELL_KNOWN_SID_TYPE, DomainSid As IntPtr, pSid As IntPtr, ByRef cbSid As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The cch arguments pass the StringBuilder capacities in and come back as the lengths written,
    ''' or as the sizes needed when the call fails for lack of room.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LookupAccountSid(SystemName As String, Sid As IntPtr, Name As System.Text.StringBuilder, ByRef cchName As Integer,
                                           ReferencedDomainName As System.Text.StringBuilder, ByRef cchReferencedDomainName As Integer, ByRef peUse As SID_NAME_USE) As Boolean
    End Function

    ''' <summary>
    ''' StringSid receives a string Windows allocates; read it with Marshal.PtrToStringUni, then
    ''' release it with LocalFree.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function ConvertSidToStringSid(Sid As IntPtr, ByRef StringSid As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The SID written to Sid is allocated by Windows and must also be released with LocalFree.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function ConvertStringSidToSid(StringSid As String, ByRef Sid As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Public Shared Function LocalFree(Memory As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Each short name repeats a LOGON32 value, so Network and LOGON32_LOGON_NETWORK are the same
    ''' number and compare equal.
    ''' </summary>
    Public Enum LogonType
        LOGON32_LOGON_INTERACTIVE = 2
        LOGON32_LOGON_NETWORK = 3
        LOGON32_LOGON_BATCH = 4
        LOGON32_LOGON_SERVICE = 5
        Interactive = 2
        Network = 3
        Batch = 4
        Service = 5
    End Enum

    Public Enum LogonProvider
        LOGON32_PROVIDER_DEFAULT = 0
        StandardProvider = 0
    End Enum

    ''' <summary>
    ''' The file size spans two fields: nFileSizeHigh shifted left 32 and Or'd with nFileSizeLow;
    ''' high 1 and low 0 give 4,294,967,296 bytes.
    ''' </summary>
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
        ''' <summary>
        ''' ByValTStr with the Unicode layout stores the names inline as fixed arrays of 260 and 14
        ''' characters, which fixes the structure's size.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
    End Structure

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function FindFirstFile(lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As MELRADEXSafeFindHandle
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function FindNextFile(hFindFile As MELRADEXSafeFindHandle, ByRef lpFindFileData As WIN32_FIND_DATA) As Boolean
    End Function

    ''' <summary>
    ''' FindClose takes the raw handle rather than the handle class FindFirstFile returns.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function FindClose(hFindFile As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' On success phToken holds a token the caller owns and must close with CloseHandle.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LogonUser(lpszUsername As String, lpszDomain As String, lpszPassword As String, dwLogonType As LogonType,
                                     dwLogonProvider As LogonProvider, ByRef phToken As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Short names and FILE_ATTRIBUTE_ names alias the same bits. BackupSemantics and Overlapped
    ''' are CreateFile flags kept in this enum because OpenFileById takes this type for
    ''' dwFlagsAndAttributes.
    ''' </summary>
    <Flags> Public Enum FileAttributes As Integer
        None = 0
        [ReadOnly] = &H1
        FILE_ATTRIBUTE_READONLY = &H1
        Hidden = &H2
        FILE_ATTRIBUTE_HIDDEN = &H2
        System = &H4
        FILE_ATTRIBUTE_SYSTEM = &H4
        Directory = &H10
        FILE_ATTRIBUTE_DIRECTORY = &H10
        Archive = &H20
        Device = &H40
        Normal = &H80
        FILE_ATTRIBUTE_NORMAL = &H80
        SparseFile = &H200
        ReparsePoint = &H400
        FILE_ATTRIBUTE_REPARSE_POINT = &H400
        Compressed = &H800
        FILE_ATTRIBUTE_COMPRESSED = &H800
        FILE_ATTRIBUTE_OFFLINE = &H1000
        FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = &H2000
        Encrypted = &H4000
        FILE_ATTRIBUTE_ENCRYPTED = &H4000
        BackupSemantics = &H2000000
        ''' <summary>CreateFile: the handle's I/O completes asynchronously (FILE_FLAG_OVERLAPPED).</summary>
        Overlapped = &H40000000
    End Enum
    ''' <summary>CryptoAPI (advapi32): a provider context, an MD5 hash, an RC4 key derived from it, decryption.</summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CryptAcquireContext(ByRef hProv As IntPtr, pszContainer As String, pszProvider As String, dwProvType As Integer, dwFlags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' hProv comes from CryptAcquireContext. The hash handle this returns is what CryptDeriveKey
    ''' takes as hBaseData, so the context and hash must exist before the key.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CryptCreateHash(hProv As IntPtr, Algid As Integer, hKey As IntPtr, dwFlags As Integer, ByRef phHash As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CryptDeriveKey(hProv As IntPtr, Algid As Integer, hBaseData As IntPtr, dwFlags As Integer, ByRef phKey As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' With the Ansi setting, the StringBuilder is marshaled as single-byte characters and
    ''' decrypted in place. pdwDataLen passes the cipher length in and returns the plain length.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function CryptDecrypt(hKey As IntPtr, hHash As IntPtr, Final As Boolean, dwFlags As Integer, pbData As Text.StringBuilder, ByRef pdwDataLen As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Releases a key from CryptDeriveKey; the key handle is not closed any other way.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Shared Function CryptDestroyKey(hKey As IntPtr) As Boolean
    End Function

    ''' <summary>Flags of a file system (GetVolumeInformation).</summary>
    <Flags> Public Enum FileSystemFeature As Integer
        None = 0
        ''' <summary>
        ''' Test with And against the lpFileSystemFlags value GetVolumeInformation returns; a zero
        ''' result means the volume has no change journal.
        ''' </summary>
        SupportsUsnJournal = &H2000000
    End Enum

    ''' <summary>
    ''' The buffer size arguments are in characters, normally the capacities of the two
    ''' StringBuilders passed beside them.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetVolumeInformation(lpRootPathName As String, lpVolumeNameBuffer As System.Text.StringBuilder, nVolumeNameSize As Integer,
                                                ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer,
                                                ByRef lpFileSystemFlags As FileSystemFeature, lpFileSystemNameBuffer As System.Text.StringBuilder,
                                                nFileSystemNameSize As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Seven 64-bit fields with no padding, 56 bytes in all.
    ''' </summary>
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

    ''' <summary>
    ''' The two Integers together fill 8 bytes, so Timeout starts at offset 16 with no padding and
    ''' the structure totals 40 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure READ_USN_JOURNAL_DATA
        Public StartUsn As Long
        Public ReasonMask As Integer
        Public ReturnOnlyOnClose As Integer
        Public Timeout As Long
        Public BytesToWaitFor As Long
        Public UsnJournalID As Long
    End Structure

    ''' <summary>
    ''' Two Longs, 16 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure CREATE_USN_JOURNAL_DATA
        Public MaximumSize As Long
        Public AllocationDelta As Long
    End Structure

    ''' <summary>
    ''' With bWait True the call blocks until the overlapped operation finishes; with False an
    ''' unfinished operation makes it return False.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function GetOverlappedResult(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpOverlapped As IntPtr,
                                               ByRef lpNumberOfBytesTransferred As Integer, bWait As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' An lpOverlapped of IntPtr.Zero cancels every pending I/O the process has issued on the
    ''' handle, not just one request.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CancelIoEx(hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>FILE_ID_DESCRIPTOR of a 64-bit file reference number (Type 0).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FILE_ID_DESCRIPTOR
        ''' <summary>
        ''' FileId and Reserved together cover 16 bytes, so the structure is 24 bytes long, the
        ''' value dwSize must hold.
        ''' </summary>
        Public dwSize As Integer
        Public Type As Integer
        Public FileId As Long
        Public Reserved As Long
    End Structure

    ''' <summary>
    ''' On failure the returned handle is invalid rather than Nothing; check IsInvalid and read
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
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

    ''' <summary>
    ''' Returns a pseudo-handle that refers to the calling process and needs no CloseHandle.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Public Shared Function GetCurrentProcess() As IntPtr
    End Function

    ''' <summary>A file opened through a share of this server (NetFileEnum level 3).</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure FILE_INFO_3
        Public fi3_id As Integer
        Public fi3_permissions As Integer
        Public fi3_num_locks As Integer
        ''' <summary>
        ''' The strings are marshaled from pointers inside the NetFileEnum buffer, so read entries
        ''' before that buffer is freed.
        ''' </summary>
        Public fi3_pathname As String
        Public fi3_username As String
    End Structure

    ''' <summary>
    ''' resume_handle goes by value, so IntPtr.Zero asks for no resumption. A prefmaxlen of -1 lets
    ''' the function allocate enough for all entries at once.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetFileEnum(servername As String, basepath As String, username As String, level As Integer, ByRef bufptr As IntPtr,
                                       prefmaxlen As Integer, ByRef entriesread As Integer, ByRef totalentries As Integer, resume_handle As IntPtr) As Integer
    End Function
End Class
