Partial Public NotInheritable Class WinAPIs
    ''' <summary>A local group a user belongs to (NetUserGetLocalGroups level 0).</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure LOCALGROUP_USERS_INFO_0
        ''' <summary>
        ''' Each entry of the buffer NetUserGetLocalGroups returns is one pointer, and marshaling
        ''' turns it into this string.
        ''' </summary>
        Public lgrui0_name As String
    End Structure

    ''' <summary>A member of a local group by its SID (NetLocalGroupAddMembers level 0).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LOCALGROUP_MEMBERS_INFO_0
        ''' <summary>
        ''' The SID is not copied into the structure, so the memory behind this pointer belongs to
        ''' the caller and must stay valid until the NetLocalGroup call returns.
        ''' </summary>
        Public lgrmi0_sid As IntPtr
    End Structure

    ''' <summary>The security descriptor of a share (NetShareSetInfo level 1501).</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SHARE_INFO_1501
        Public shi1501_reserved As Integer
        Public shi1501_security_descriptor As IntPtr
        ''' <summary>
        ''' Sets both fields back to zero, the same state a newly declared structure has, so a
        ''' reused value carries no stale descriptor pointer.
        ''' </summary>
        Public Sub Init()
            shi1501_reserved = 0
            shi1501_security_descriptor = IntPtr.Zero
        End Sub
    End Structure

    ''' <summary>
    ''' BufPtr receives a buffer allocated by the function and released with NetApiBufferFree.
    ''' EntriesRead counts what it holds and TotalEntries what exists, and while the result is
    ''' ERROR_MORE_DATA, ResumeHandle lets the next call continue.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetShareEnum(ServerName As String, Level As Integer, ByRef BufPtr As IntPtr, PrefMaxLen As Integer, ByRef EntriesRead As Integer, ByRef TotalEntries As Integer, ByRef ResumeHandle As Integer) As Integer
    End Function

    ''' <summary>
    ''' When the result is ERROR_INVALID_PARAMETER, ParmErr names the member of the SHARE_INFO_502
    ''' value it rejected.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetShareAdd(ServerName As String, Level As Integer, ByRef Buf As SHARE_INFO_502, ByRef ParmErr As Integer) As Integer
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetShareDel(ServerName As String, NetName As String, Reserved As Integer) As Integer
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetShareGetInfo(ServerName As String, NetName As String, Level As Integer, ByRef BufPtr As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Buf is a raw pointer, so a SHARE_INFO_1501 has to be marshaled into unmanaged memory first
    ''' and freed by the caller afterwards.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetShareSetInfo(ServerName As String, NetName As String, Level As Integer, Buf As IntPtr, ByRef ParmErr As Integer) As Integer
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetUserGetInfo(ServerName As String, UserName As String, Level As Integer, ByRef BufPtr As IntPtr) As Integer
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetUserGetGroups(ServerName As String, UserName As String, Level As Integer, ByRef BufPtr As IntPtr, PrefMaxLen As Integer, ByRef EntriesRead As Integer, ByRef TotalEntries As Integer) As Integer
    End Function

    ''' <summary>
    ''' Replaces the user's whole list of global groups with the NumEntries entries at Buf, rather
    ''' than adding to it.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetUserSetGroups(ServerName As String, UserName As String, Level As Integer, Buf As IntPtr, NumEntries As Integer) As Integer
    End Function

    ''' <summary>
    ''' Unlike NetUserGetGroups, this call takes Flags, which can ask for groups the user belongs to
    ''' indirectly as well.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetUserGetLocalGroups(ServerName As String, UserName As String, Level As Integer, Flags As Integer, ByRef BufPtr As IntPtr, PrefMaxLen As Integer, ByRef EntriesRead As Integer, ByRef TotalEntries As Integer) As Integer
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetLocalGroupGetInfo(ServerName As String, GroupName As String, Level As Integer, ByRef BufPtr As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The resume handle here is pointer-sized and passed by reference, unlike NetShareEnum's
    ''' Integer; keep calling with it while the result is ERROR_MORE_DATA.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetLocalGroupGetMembers(ServerName As String, LocalGroupName As String, Level As Integer, ByRef BufPtr As IntPtr, PrefMaxLen As Integer, ByRef EntriesRead As Integer, ByRef TotalEntries As Integer, ByRef ResumeHandle As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Sets the group's full membership to exactly the TotalEntries entries at Buf;
    ''' NetLocalGroupAddMembers below only adds them.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetLocalGroupSetMembers(ServerName As String, GroupName As String, Level As Integer, Buf As IntPtr, TotalEntries As Integer) As Integer
    End Function

    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetLocalGroupAddMembers(ServerName As String, GroupName As String, Level As Integer, Buf As IntPtr, TotalEntries As Integer) As Integer
    End Function

    ''' <summary>
    ''' Only one structure is passed by reference, so TotalEntries has to be 1; a larger count would
    ''' read past it.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetLocalGroupDelMembers(ServerName As String, GroupName As String, Level As Integer, ByRef Buf As LOCALGROUP_MEMBERS_INFO_0, TotalEntries As Integer) As Integer
    End Function

    ''' <summary>
    ''' The caller allocates Sid and the domain buffer. A first call with IntPtr.Zero and zero sizes
    ''' fails but returns the needed cbSid and cchReferencedDomainName for the real call.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LookupAccountName(SystemName As String, AccountName As String, Sid As IntPtr, ByRef cbSid As Integer,
                                             ReferencedDomainName As Text.StringBuilder, ByRef cchReferencedDomainName As Integer, ByRef peUse As SID_NAME_USE) As Boolean
    End Function

    <DllImport("advapi32.dll")>
    Public Shared Function IsValidSid(Sid As IntPtr) As Boolean
    End Function
End Class
