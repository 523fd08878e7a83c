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
    <Flags> Public Enum FileAttributes As Integer
        None = 0
    End Enum
End Class
