' Stand-in for the server and database objects of SQL Server Management Objects (SMO), whose served package does
' not load under Mono: each property is read from the instance's catalog views through System.Data.SqlClient.
Imports Microsoft.SqlServer.Management.Common

<Flags> Public Enum DatabaseStatus
    Normal = 1
    Restoring = 2
    Recovering = 4
    RecoveryPending = 8
    Suspect = 16
    EmergencyMode = 32
    Offline = 64
    Standby = 128
End Enum

Public Enum RecoveryModel
    Full = 1
    BulkLogged = 2
    Simple = 3
End Enum

Public Class Server
    Private m_Databases As DatabaseCollection

    Public Sub New(Connection As ServerConnection)
        ConnectionContext = Connection
    End Sub

    Public ReadOnly Property ConnectionContext As ServerConnection

    ''' <summary>The instance's databases, read on first use.</summary>
    Public ReadOnly Property Databases As DatabaseCollection
        Get
            ' The list is read once and then kept for this Server. Databases created or dropped
            ' later, and later changes of state or backup dates, don't show. There is no Refresh
            ' to read it again, as there is on SMO's collections.
            If m_Databases Is Nothing Then
                Dim Sql = "SELECT d.name, d.state, d.is_in_standby, d.recovery_model, " &
                    "(SELECT MAX(b.backup_finish_date) FROM msdb.dbo.backupset b WHERE b.database_name = d.name AND b.type = 'D') AS LastFull, " &
                    "(SELECT MAX(b.backup_finish_date) FROM msdb.dbo.backupset b WHERE b.database_name = d.name AND b.type = 'I') AS LastDiff, " &
                    "(SELECT MAX(b.backup_finish_date) FROM msdb.dbo.backupset b WHERE b.database_name = d.name AND b.type = 'L') AS LastLog " &
                    "FROM sys.databases d ORDER BY d.name"
                Dim Dbs As New DatabaseCollection
                For Each Row As DataRow In ConnectionContext.ExecuteWithResults(Sql, Nothing).Rows
                    Dbs.Add(New Database(Me, Row))
                Next
                m_Databases = Dbs
            End If
            Return m_Databases
        End Get
    End Property

    Public ReadOnly Property IsSingleUser As Boolean
        Get
            Return CInt(Scalar("SELECT CONVERT(int, SERVERPROPERTY('IsSingleUser'))")) = 1
        End Get
    End Property

    Public ReadOnly Property DefaultFile As String
        Get
            Return Scalar("SELECT CONVERT(nvarchar(260), SERVERPROPERTY('InstanceDefaultDataPath'))")
        End Get
    End Property

    Public ReadOnly Property DefaultLog As String
        Get
            Return Scalar("SELECT CONVERT(nvarchar(260), SERVERPROPERTY('InstanceDefaultLogPath'))")
        End Get
    End Property

    ''' <summary>Folder above the one that holds master's data file.</summary>
    Public ReadOnly Property RootDirectory As String
        Get
            Dim Master = Scalar("SELECT physical_name FROM sys.master_files WHERE database_id = 1 AND file_id = 1")
            Dim Parts = Master.Split("\"c)
            Return String.Join("\", Parts, 0, Math.Max(Parts.Length - 2, 0))
        End Get
    End Property

    Private Function Scalar(Sql As String) As String
        Dim Table = ConnectionContext.ExecuteWithResults(Sql, Nothing)
        If Table.Rows.Count = 0 OrElse IsDBNull(Table.Rows(0)(0)) Then Return ""
        Return Table.Rows(0)(0).ToString
    End Function
End Class

''' <summary>Databases by position, or by name compared as SQL Server compares them, without case; an unknown name gives Nothing.</summary>
Public Class DatabaseCollection : Inherits List(Of Database)
    Default Public Overloads ReadOnly Property Item(Name As String) As Database
        Get
            Return Find(Function(Db) String.Compare(Db.Name, Name, True) = 0)
        End Get
    End Property
End Class

Public Class DatabaseOptions
    Public Property RecoveryModel As RecoveryModel
End Class

Public Class Database
    Private ReadOnly m_Server As Server
    Private m_FileGroups As List(Of FileGroup)
    Private m_LogFiles As List(Of LogFile)

    Friend Sub New(Server As Server, Row As DataRow)
        m_Server = Server
        Name = CStr(Row("name"))
        Dim States() As DatabaseStatus = {DatabaseStatus.Normal, DatabaseStatus.Restoring, DatabaseStatus.Recovering, DatabaseStatus.RecoveryPending,
                                          DatabaseStatus.Suspect, DatabaseStatus.EmergencyMode, DatabaseStatus.Offline}
        Status = States(Math.Min(CInt(Row("state")), States.Length - 1))
        If CBool(Row("is_in_standby")) Then Status = Status Or DatabaseStatus.Standby
        DatabaseOptions = New DatabaseOptions With {.RecoveryModel = CType(CInt(Row("recovery_model")), RecoveryModel)}
        LastBackupDate = DateOf(Row("LastFull"))
        LastDifferentialBackupDate = DateOf(Row("LastDiff"))
        LastLogBackupDate = DateOf(Row("LastLog"))
    End Sub

    Private Shared Function DateOf(Value As Object) As Date
        Return If(IsDBNull(Value), Date.MinValue, CDate(Value))
    End Function

    Public ReadOnly Property Name As String
    Public ReadOnly Property Status As DatabaseStatus
    Public ReadOnly Property DatabaseOptions As DatabaseOptions
    Public ReadOnly Property LastBackupDate As Date
    Public ReadOnly Property LastDifferentialBackupDate As Date
    Public ReadOnly Property LastLogBackupDate As Date

    ''' <summary>Data files by filegroup, read on first use.</summary>
    Public ReadOnly Property FileGroups As List(Of FileGroup)
        Get
            If m_FileGroups Is Nothing Then ReadFiles()
            Return m_FileGroups
        End Get
    End Property

    Public ReadOnly Property LogFiles As List(Of LogFile)
        Get
            If m_LogFiles Is Nothing Then ReadFiles()
            Return m_LogFiles
        End Get
    End Property

    ''' <summary>
    ''' FileGroups and LogFiles are filled together by one query on first use of either, and then
    ''' kept. There is no Refresh to read them again, as SMO offers.
    ''' </summary>
    Private Sub ReadFiles()
        Dim Files = m_Server.ConnectionContext.ExecuteWithResults("SELECT f.name, f.physical_name, f.type, g.name AS group_name " &
            "FROM sys.database_files f LEFT JOIN sys.filegroups g ON g.data_space_id = f.data_space_id ORDER BY f.file_id", Name)
        Dim Groups As New List(Of FileGroup)
        Dim Logs As New List(Of LogFile)
        For Each Row As DataRow In Files.Rows
            If CInt(Row("type")) = 1 Then
                Logs.Add(New LogFile With {.Name = CStr(Row("name")), .FileName = CStr(Row("physical_name"))})
            Else
                Dim GroupName = If(IsDBNull(Row("group_name")), "", CStr(Row("group_name")))
                Dim Group = Groups.Find(Function(g) g.Name = GroupName)
                If Group Is Nothing Then
                    Group = New FileGroup With {.Name = GroupName}
                    Groups.Add(Group)
                End If
                Group.Files.Add(New DataFile With {.Name = CStr(Row("name")), .FileName = CStr(Row("physical_name"))})
            End If
        Next
        m_FileGroups = Groups
        m_LogFiles = Logs
    End Sub

    ''' <summary>The backup sets msdb records for this database, newest first.</summary>
    Public Function EnumBackupSets() As DataTable
        Return m_Server.ConnectionContext.ExecuteWithResults("SELECT * FROM msdb.dbo.backupset WHERE database_name = @Name ORDER BY backup_start_date DESC", Nothing, "@Name", Name)
    End Function

    ''' <summary>Runs a batch with this database as the current one.</summary>
    Public Sub ExecuteNonQuery(Sql As String)
        ' The text goes to SQL Server as one batch, so a GO separator line makes it fail, whereas
        ' SMO's ExecuteNonQuery splits the text at GO and runs each batch in turn.
        Using Cmd = m_Server.ConnectionContext.NewCommand(Sql, Name), Conn = Cmd.Connection
            Cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class

Public Class FileGroup
    Public Property Name As String
    Public ReadOnly Property Files As New List(Of DataFile)
End Class

Public Class DataFile
    Public Property Name As String
    Public Property FileName As String
End Class

Public Class LogFile
    Public Property Name As String
    Public Property FileName As String
End Class
