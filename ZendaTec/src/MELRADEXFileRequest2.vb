Imports System.Runtime.Serialization
''' <summary>
''' The open parameters of a file that travel with its action path: its size, times and attributes
''' as found (Cur) and as they are to be (New), its security, and the product's flags for the open.
''' Times are Windows file times.
''' </summary>
<DataContract>
Public Class MELRADEXFileRequest2

    <Flags>
    Public Enum MELRADEX_File_Request_Flags2 As Long
        None = &H0
        BackupSecurity = &H1
        CopySecurity = &H2
        CopySourceOwnership = &H4
        CreateComputedTargetAttr = &H8
        DeltaModeOn = &H10
        DestinationDeleted = &H20
        DestinationExists = &H40
        DoNotAddSecurity = &H80
        DoReplace = &H100
        IsVolumeSizeQuotaRestricted = &H200
        LocalDeltaCopy = &H400
        MELRADEX_File_Request_Flags2_Beyond_Set_Null_Last_Write_Time = &H800
        MELRADEX_File_Request_Flags2_Do_Not_Apply_NO_ACL_Flag_When_Get_Security_Fails = &H1000
        MELRADEX_File_Request_Flags2_ForceDelete = &H2000
        MELRADEX_File_Request_Flags2_Include_Atts = &H4000
        MELRADEX_File_Request_Flags2_Lock_File_During_Copy = &H8000
        MELRADEX_File_Request_Flags2_Modify_DACL_Only = &H10000
        MELRADEX_File_Request_Flags2_Preserve_Atts = &H20000
        MELRADEX_File_Request_Flags2_Preserve_DACL = &H40000
        MELRADEX_File_Request_Flags2_Set_All_TimeStamps = &H80000
        MELRADEX_File_Request_Flags2_Set_Parent_Created_TimeStamp = &H100000
        MELRADEX_File_Request_Flags2_SetStdInfoAfter = &H200000
        MELRADEX_File_Request_Flags2_Truncate_When_File_Too_Big = &H400000
        MELRADEX_File_Request_MinVSSAge = &H800000
        MustCreateFile = &H1000000
        MustDeleteFirst = &H2000000
        OpenForBackup = &H4000000
        RemoveShareDeny = &H8000000
        UseArchiveAttrFile = &H10000000
        UseBackupAPI = &H20000000
        UseDirectIO = &H40000000
        UseEFSAPI = &H80000000L
        UseHardLink = &H100000000L
        UseOplockRequest = &H200000000L
    End Enum

    <DataMember(Order:=1)> Public Property Flags As MELRADEX_File_Request_Flags2
    <DataMember(Order:=2)> Public Property CurFileSize As Long
    <DataMember(Order:=3)> Public Property CurLastWriteTime As Long
    <DataMember(Order:=4)> Public Property CurAttributes As Integer
    <DataMember(Order:=5)> Public Property NewFileSize As Long
    <DataMember(Order:=6)> Public Property NewLastWriteTime As Long
    <DataMember(Order:=7)> Public Property NewCreationTime As Long
    <DataMember(Order:=8)> Public Property NewLastAccessTime As Long
    <DataMember(Order:=9)> Public Property NewAttributes As Integer
    <DataMember(Order:=10)> Public Property SecurityDescriptor As Byte()
    ''' <summary>The parts of the security descriptor to read or write (SECURITY_INFORMATION bits).</summary>
    <DataMember(Order:=11)> Public Property SecInfo As MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION
    <DataMember(Order:=12)> Public Property SecFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags
    ''' <summary>The kind of network file system the path is on.</summary>
    <DataMember(Order:=13)> Public Property NetType As Integer
    ''' <summary>The creation time of the backup copy of a replaced file, as a Windows file time.</summary>
    <DataMember(Order:=14)> Public Property BkupFileCreateDate As Long

    Public Function Clone() As MELRADEXFileRequest2
        Dim Copy As MELRADEXFileRequest2 = DirectCast(MemberwiseClone(), MELRADEXFileRequest2)
        If SecurityDescriptor IsNot Nothing Then Copy.SecurityDescriptor = DirectCast(SecurityDescriptor.Clone, Byte())
        Return Copy
    End Function
End Class
