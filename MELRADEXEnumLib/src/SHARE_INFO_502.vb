Partial Public NotInheritable Class WinAPIs
    ''' <summary>A network share with its security descriptor (NetShareGetInfo level 502).</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHARE_INFO_502
        ''' <summary>
        ''' Sequential marshaling needs these fields in this order with these types. With CharSet
        ''' Unicode, each String is read from a wide-string pointer.
        ''' </summary>
        Public shi502_netname As String
        Public shi502_type As Integer
        Public shi502_remark As String
        Public shi502_permissions As Integer
        Public shi502_max_uses As Integer
        Public shi502_current_uses As Integer
        Public shi502_path As String
        Public shi502_passwd As String
        Public shi502_reserved As Integer
        ''' <summary>
        ''' This is a raw pointer to the share's security descriptor, which
        ''' IsValidSecurityDescriptor and GetSecurityDescriptorLength can take.
        ''' </summary>
        Public shi502_security_descriptor As IntPtr
    End Structure
End Class
