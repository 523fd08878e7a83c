Partial Public NotInheritable Class WinAPIs
    ''' <summary>A local group's name and comment (NetLocalGroupGetInfo level 1).</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure LOCALGROUP_INFO_1
        Public lgrpi1_name As String
        Public lgrpi1_comment As String
    End Structure
End Class
