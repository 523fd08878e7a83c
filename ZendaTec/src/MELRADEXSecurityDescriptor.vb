Imports System.Security.AccessControl

''' <summary>
''' The security descriptor of a file or folder as a task reads or writes it: where it comes from (the path, or a
''' security stream kept beside the data), which parts (SecInfo) and the descriptor itself.
''' </summary>
Public Class MELRADEXSecurityDescriptor
    ''' <summary>Where a descriptor comes from and how it is treated.</summary>
    <Flags>
    Public Enum MELRADEX_SecurityDescriptor_Flags As Integer
        None = 0
        ''' <summary>Read from a backup's security stream, record by record.</summary>
        MELRADEXSecurityDescriptor_FromQwic = &H1
        ''' <summary>Read from the ~MELRADEXSecur alternate data stream of the file.</summary>
        MELRADEXSecurityDescriptor_SimName = &H2
        ''' <summary>Take the record that carries the system access list.</summary>
        MELRADEXSecurityDescriptor_UseSacl = &H4
        MELRADEX_DACL_IS_BACKUP = &H8
        MELRADEX_DACL_IS_CLEAN = &H10
        SecRootPath = &H20
        SecSourcePath = &H40
        IsNetware = &H80
        ''' <summary>The file is encrypted (EFS).</summary>
        EFS = &H100
        MELRADEX_SD_Flag_Copy_Plain_Text = &H200
    End Enum

    Public Property FilePath As MELRADEXPathInfo
    Public Property Flags As MELRADEX_SecurityDescriptor_Flags
    Public Property SecInfo As MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION
    ''' <summary>The WNet resource type of the path.</summary>
    Public Property NetType As Integer
    Public Property SecurityDescriptor As CommonSecurityDescriptor
    ''' <summary>The Windows error of the last read or write, 0 when none.</summary>
    Public Property ErrorCode As Integer

    ''' <summary>The parts of Descriptor as SDDL text, for the trace.</summary>
    Public Shared Function TraceSecurityDescriptor(Descriptor As CommonSecurityDescriptor) As String
        If Descriptor Is Nothing Then Return "(no security descriptor)"
        Return Descriptor.GetSddlForm(AccessControlSections.All)
    End Function

    ''' <summary>True when Other has the same parts, those SecInfo names, as this descriptor.</summary>
    Public Function CompareSecurity(Other As CommonSecurityDescriptor) As Boolean
        If SecurityDescriptor Is Nothing OrElse Other Is Nothing Then Return SecurityDescriptor Is Other
        Dim Sections As AccessControlSections = AccessControlSections.None
        If (SecInfo And MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or AccessControlSections.Owner
        If (SecInfo And MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or AccessControlSections.Access
        If (SecInfo And MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or AccessControlSections.Audit
        Return SecurityDescriptor.GetSddlForm(Sections) = Other.GetSddlForm(Sections)
    End Function
End Class
