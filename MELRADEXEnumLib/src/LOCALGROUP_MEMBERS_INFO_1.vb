Partial Public NotInheritable Class WinAPIs
    ''' <summary>A member of a local group (NetLocalGroupGetMembers level 1).</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure LOCALGROUP_MEMBERS_INFO_1
        Public lgrmi1_sid As IntPtr
        Public lgrmi1_sidusage As SID_NAME_USE
        Public lgrmi1_name As String
    End Structure
End Class
