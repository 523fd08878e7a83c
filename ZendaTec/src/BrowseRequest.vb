Imports System.Runtime.Serialization

''' <summary>
''' A browse of SQL Server instances, databases or backup staging folders, answered in blocks: a Get...Block
''' request starts a listing, GetNext... continues it, End... closes it; the last block carries LastRange.
''' Results and errors travel back in the same object.
''' </summary>
<DataContract, KnownType(GetType(MELRADEXSQLServer)), KnownType(GetType(MELRADEXSqlDatabase)), KnownType(GetType(MELRADEXSqlBackupFile)), KnownType(GetType(MELRADEXFindDataMember))>
Public Class BrowseRequest
    Public Enum RequestTypes
        GetSQLSrvBlock
        GetNextSQLSrv
        EndSQLSrvBlock
        GetSqlDbBlock
        GetNextSqlDb
        EndSqlDbBlock
        GetStagingBlock
        GetNextStaging
        EndStagingBlock
        ''' <summary>A one-pass browse of instances has ended; its results are in this reply.</summary>
        InstancesCompleted
        ''' <summary>A one-pass browse of databases has ended; its results are in this reply.</summary>
        RecordsCompleted
        ''' <summary>A file browse: list the folder Path (or the drives, with no Path).</summary>
        FileStarted
        ''' <summary>A file browse has ended; its results are in this reply.</summary>
        FileCompleted
    End Enum

    <Flags>
    Public Enum BrowseFlags
        None = 0
        ''' <summary>Set on the reply that ends a listing.</summary>
        LastRange = 1
        ''' <summary>List only the instances of the machine that answers.</summary>
        LocalOnly = 2
        ''' <summary>SQLReg1 and SQLReg2 hold a SQL Server login; otherwise Windows authentication is used.</summary>
        SqlAuth = 4
    End Enum

    <DataMember(Order:=1)> Public Property RequestType As RequestTypes
    <DataMember(Order:=2)> Public Property Flags As BrowseFlags
    ''' <summary>Identifies the browse object that keeps the listing's place between requests.</summary>
    <DataMember(Order:=3)> Public Property BrowseClassId As Guid
    ''' <summary>Instance to connect to, as "server" or "server\instance".</summary>
    <DataMember(Order:=4)> Public Property SQLServer As String
    ''' <summary>Database whose backups a staging listing keeps; empty keeps all.</summary>
    <DataMember(Order:=5)> Public Property SQLDb As String
    ''' <summary>SQL Server login name and password, in their encoded stored form.</summary>
    <DataMember(Order:=6)> Public Property SQLReg1 As String
    <DataMember(Order:=7)> Public Property SQLReg2 As String
    ''' <summary>Windows account and password to browse as, in their encoded stored form; empty browses as the service.</summary>
    <DataMember(Order:=8)> Public Property AgentReg1 As String
    <DataMember(Order:=9)> Public Property AgentReg2 As String
    ''' <summary>A database name (details of that database only) or a staging folder.</summary>
    <DataMember(Order:=10)> Public Property Path As String
    ''' <summary>Most objects one reply carries.</summary>
    <DataMember(Order:=11)> Public Property NumberToReturn As Integer
    <DataMember(Order:=12)> Public Property EnumeratedObjects As Object()
    <DataMember(Order:=13)> Public Property ExceptionData As DorleTra.MELRADEXExceptionData
    ''' <summary>The service set and computer that asked; the reply goes back to them.</summary>
    <DataMember(Order:=14)> Public Property SourceId As Guid
    <DataMember(Order:=15)> Public Property SourceMachine As String
    ''' <summary>A computer whose shares a file browse lists, with the account to list them as (encoded stored form); Nothing browses Path here.</summary>
    <DataMember(Order:=16)> Public Property BrowseComputerName As String
    <DataMember(Order:=17)> Public Property BrowseShared As Boolean
    <DataMember(Order:=18)> Public Property BrowseDomainName As String
    <DataMember(Order:=19)> Public Property BrowseUserName As String
    <DataMember(Order:=20)> Public Property BrowsePassword As String
    <DataMember(Order:=21)> Public Property BrowseDecryptionKeyId As Integer

    Public Overrides Function ToString() As String
        Return String.Format("BrowseRequest RequestType={0}, Flags={1}, BrowseClassId={2}, SQLServer={3}, SQLDb={4}, Path={5}, NumberToReturn={6}",
                             RequestType, Flags, BrowseClassId, SQLServer, SQLDb, Path, NumberToReturn)
    End Function
End Class
