Imports System.Runtime.Serialization

''' <summary>
''' A folder listing: the entries a find in one folder reports, asked for and returned in blocks (FindFirst,
''' FindNext, FindClose) or at once (GetFindData).
''' </summary>
<DataContract>
Public Class MELRADEXFindData
    Public Enum MELRADEXFindData_Requests As Integer
        FindFirst = 0
        FindNext = 1
        FindClose = 2
        GetFindData = 3
        GetAllFiles = 4
        Request_INIT = 5
        Request_NEXT = 6
        Request_CLOSEHANDLE = 7
    End Enum

    <Flags>
    Public Enum MELRADEXFindData_Flags As Integer
        None = 0
        ''' <summary>The folder has no entries.</summary>
        Empty = 1
        Backup = 2
        UDF = 4
    End Enum

    Public Enum ErrorCodes As Integer
        None = 0
        ''' <summary>The path's share could not be connected with the account given.</summary>
        SyncVerifyPathDisconnected = 1
    End Enum

    ''' <summary>The bytes a listing takes on the wire besides its entries, to size the blocks.</summary>
    Public Const ClassSizeWithoutDataMembers As Integer = 1024

    <DataMember(Order:=1)> Public Property RequestType As MELRADEXFindData_Requests
    <DataMember(Order:=2)> Public Property Flags As MELRADEXFindData_Flags
    ''' <summary>The item the listing is kept in between blocks.</summary>
    <DataMember(Order:=3)> Public Property FileIOGuid As Guid
    <DataMember(Order:=4)> Private Property SearchPathName As String
    <DataMember(Order:=5)> Public Property FilesToReturn As Integer
    <DataMember(Order:=6)> Public Property FindDataMembers As MELRADEXFindDataMember()
    ''' <summary>The Windows error of the find; 0 when it succeeded.</summary>
    <DataMember(Order:=7)> Public Property ErrorCode As Integer
    <DataMember(Order:=8)> Public Property IsFTPPath As Boolean
    <DataMember(Order:=9)> Public Property FtpProperties As MELRADEXFtpProperties
    ''' <summary>The account to connect the path's share as (encoded stored form); empty uses the service's.</summary>
    <DataMember(Order:=10)> Public Property PathUserName As String
    <DataMember(Order:=11)> Public Property PathPassword As String
    <DataMember(Order:=12)> Public Property ServerName As String
    <DataMember(Order:=13)> Public Property NetType As Integer
    <DataMember(Order:=14)> Public Property StorageType As MELRADEXFileRequest.MELRADEX_FILE_Storage_Type
    <DataMember(Order:=15)> Public Property RequiredPrivileges As MELRADEXEnumLib.MELRADEXEnums.TokenPrivileges
    ''' <summary>The parts of each entry's security descriptor to return with it; 0 returns none.</summary>
    <DataMember(Order:=16)> Public Property SecurityToReturn As MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION
    ''' <summary>The folder is in an archive root, whose entries carry their version in their names.</summary>
    <DataMember(Order:=17)> Public Property IsArchivePath As Boolean

    ''' <summary>The folder and file mask searched ("C:\Data\*.doc").</summary>
    Public Property SearchPath As MELRADEXPathInfo
        Get
            Return New MELRADEXPathInfo(SearchPathName)
        End Get
        Set(value As MELRADEXPathInfo)
            SearchPathName = If(value Is Nothing, Nothing, value.FullPath)
        End Set
    End Property
End Class
