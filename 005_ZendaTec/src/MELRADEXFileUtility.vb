Imports System.Runtime.Serialization
''' <summary>
''' A utility action on a file a file I/O service holds open (reposition, close, hash, set times),
''' and its result. Times are Windows file times.
''' </summary>
<DataContract>
Public Class MELRADEXFileUtility

    ''' <summary>Flags bits: the close comes from the close of the primary file, or of its backup.</summary>
    Public Const CloseFromPrimaryClose As Integer = &H100
    Public Const CloseFromBackup As Integer = &H200

    <Flags>
    Public Enum MELRADEX_File_Utility_Req As Integer
        None = 0
        CloseFile = &H1
        DigestProcess = &H2
        GetStats = &H4
        MELRADEX_FS_Utility_Close_File = &H8
        MELRADEX_File_Utility_Req_CalcChecksum = &H10
        ReReadForCRC = &H20
        ReadData = &H40
        Reposition = &H80
        SetFilePosition = &H100
        SetFileTime = &H200
    End Enum

    <Flags>
    Public Enum MELRADEX_File_Utility_Flags As Integer
        None = 0
        MELRADEX_FS_Utility_Delete = &H1
        MELRADEX_File_Util_Archive_Odd = &H2
        MELRADEX_File_Util_Copy_Success = &H4
        WriteData = &H8
    End Enum

    <DataMember(Order:=1)> Public Property Request As MELRADEX_File_Utility_Req
    <DataMember(Order:=2)> Public Property Flags As MELRADEX_File_Utility_Flags
    <DataMember(Order:=3)> Public Property FileOffset As Long
    ''' <summary>Where FileOffset counts from: 0 the start, 1 the current position, 2 the end.</summary>
    <DataMember(Order:=10)> Public Property MoveMethod As Integer
    <DataMember(Order:=4)> Public Property CreationTime As Long
    <DataMember(Order:=5)> Public Property LastAccessTime As Long
    <DataMember(Order:=6)> Public Property LastWriteTime As Long
    <DataMember(Order:=7)> Public Property HashValue As Byte()
    <DataMember(Order:=8)> Public Property ErrorCode As Integer
    <DataMember(Order:=9)> Public Property EventCategory As DorleTra.MELRADEXCommon.EventCategory
End Class
