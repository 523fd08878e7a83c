Imports System.Runtime.Serialization

''' <summary>
''' A utility request on a file a task holds open: reposition, close, set its times, read its statistics or
''' compute its hash. The agent answers in the same object (ErrorCode, EventCategory, HashValue).
''' </summary>
<DataContract>
Public Class MELRADEXFileUtility
    Public Enum MELRADEX_File_Utility_Req As Integer
        None = 0
        SetFilePosition = 1
        Reposition = 1
        CloseFile = 2
        MELRADEX_FS_Utility_Close_File = 2
        SetFileTime = 3
        GetStats = 4
        ''' <summary>Reread the file to compute its hash.</summary>
        ReReadForCRC = 5
        MELRADEX_File_Utility_Req_CalcChecksum = 5
        DigestProcess = &H100
        ReadData = &H200
    End Enum

    <Flags>
    Public Enum MELRADEX_File_Utility_Flags As Integer
        None = 0
        ''' <summary>Delete the file as it is closed.</summary>
        MELRADEX_FS_Utility_Delete = &H1
        ''' <summary>The copy succeeded: the close sets the file's times and keeps it.</summary>
        MELRADEX_File_Util_Copy_Success = &H2
        MELRADEX_File_Util_Archive_Odd = &H4
        WriteData = &H8
        SetCreationTime = &H10
        SetLastAccessTime = &H20
        SetLastWriteTime = &H40
    End Enum

    ''' <summary>The names the file item reads the close and time flags by.</summary>
    Public Const CloseFromBackup As MELRADEX_File_Utility_Flags = MELRADEX_File_Utility_Flags.MELRADEX_File_Util_Copy_Success
    Public Const CloseFromPrimaryClose As MELRADEX_File_Utility_Flags = MELRADEX_File_Utility_Flags.MELRADEX_FS_Utility_Delete
    Public Const SetCreationTime As MELRADEX_File_Utility_Flags = MELRADEX_File_Utility_Flags.SetCreationTime
    Public Const SetLastAccessTime As MELRADEX_File_Utility_Flags = MELRADEX_File_Utility_Flags.SetLastAccessTime
    Public Const SetLastWriteTime As MELRADEX_File_Utility_Flags = MELRADEX_File_Utility_Flags.SetLastWriteTime

    <DataMember(Order:=1)> Public Property Request As MELRADEX_File_Utility_Req
    <DataMember(Order:=2)> Public Property Flags As MELRADEX_File_Utility_Flags
    <DataMember(Order:=3)> Public Property FileOffset As Long
    <DataMember(Order:=4)> Public Property MoveMethod As IO.SeekOrigin
    ''' <summary>FILETIMEs (UTC) to set.</summary>
    <DataMember(Order:=5)> Public Property CreationTime As Long
    <DataMember(Order:=6)> Public Property LastAccessTime As Long
    <DataMember(Order:=7)> Public Property LastWriteTIme As Long
    <DataMember(Order:=8)> Public Property HashValue As Byte()
    ''' <summary>The Windows error of the request, 0 when it succeeded.</summary>
    <DataMember(Order:=9)> Public Property ErrorCode As Integer
    <DataMember(Order:=10)> Public Property EventCategory As DorleTra.MELRADEXCommon.EventCategory
End Class
