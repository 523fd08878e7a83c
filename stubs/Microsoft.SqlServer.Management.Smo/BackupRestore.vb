' Stand-in for the backup and restore objects of SQL Server Management Objects (SMO), whose served package does
' not load under Mono: each operation is the matching BACKUP or RESTORE statement, run through System.Data.SqlClient.
Imports Microsoft.SqlServer.Management.Common

Public Enum DeviceType
    File
End Enum

Public Enum BackupActionType
    Database
    Log
End Enum

''' <summary>Truncate is the statement's own default, so it adds nothing to it.</summary>
Public Enum BackupTruncateLogType
    Truncate
End Enum

Public Enum RestoreActionType
    Database
    Log
End Enum

Public Class BackupDeviceItem
    Public Sub New(Name As String, DeviceType As DeviceType)
        Me.Name = Name
        Me.DeviceType = DeviceType
    End Sub
    Public ReadOnly Property Name As String
    Public ReadOnly Property DeviceType As DeviceType
End Class

Public Class BackupDeviceList : Inherits List(Of BackupDeviceItem)
    Public Sub AddDevice(Name As String, DeviceType As DeviceType)
        Add(New BackupDeviceItem(Name, DeviceType))
    End Sub
End Class

Public Class RelocateFile
    Public Sub New(LogicalFileName As String, PhysicalFileName As String)
        Me.LogicalFileName = LogicalFileName
        Me.PhysicalFileName = PhysicalFileName
    End Sub
    Public ReadOnly Property LogicalFileName As String
    Public ReadOnly Property PhysicalFileName As String
End Class

Public Class PercentCompleteEventArgs : Inherits EventArgs
    Public Sub New(Percent As Integer)
        Me.Percent = Percent
    End Sub
    Public ReadOnly Property Percent As Integer
End Class

Public Delegate Sub PercentCompleteEventHandler(sender As Object, e As PercentCompleteEventArgs)

Public Class AsyncStatus
    Public Property ExecutionStatus As ExecutionStatus = ExecutionStatus.Inactive
    Public Property LastException As Exception
End Class

''' <summary>What backup and restore share: devices, progress, and a statement run on a thread of its own.</summary>
Public MustInherit Class BackupRestoreBase
    Private m_Command As SqlClient.SqlCommand

    Public Property Database As String
    Public ReadOnly Property Devices As New BackupDeviceList
    ''' <summary>Step in percent between PercentComplete events; 0 raises none.</summary>
    Public Property PercentCompleteNotification As Integer
    Public ReadOnly Property AsyncStatus As New AsyncStatus

    Public Event PercentComplete As PercentCompleteEventHandler
    ''' <summary>Raised when the statement has succeeded; a failure shows only in AsyncStatus.</summary>
    Public Event Complete As ServerMessageEventHandler

    ''' <summary>The devices as "DISK = @d0, DISK = @d1", with their names added to Params.</summary>
    Protected Function DeviceList(Params As List(Of Object)) As String
        Dim Parts As New List(Of String)
        For Each Dev In Devices
            Parts.Add("DISK = " & AddParam(Params, Dev.Name))
        Next
        Return String.Join(", ", Parts)
    End Function

    Protected Shared Function AddParam(Params As List(Of Object), Value As Object) As String
        Dim Name = "@p" & (Params.Count \ 2)
        Params.Add(Name)
        Params.Add(Value)
        Return Name
    End Function

    Protected Shared Function QuoteName(Name As String) As String
        Return "[" & If(Name, "").Replace("]", "]]") & "]"
    End Function

    Protected Function StatsOption() As String
        Return If(PercentCompleteNotification > 0, "STATS = " & PercentCompleteNotification, "")
    End Function

    ''' <summary>Starts Sql on its own connection; SQL Server's "n percent processed" messages become PercentComplete.</summary>
    Protected Sub RunAsync(Srv As Server, Sql As String, Params As List(Of Object))
        AsyncStatus.ExecutionStatus = ExecutionStatus.InProgress
        AsyncStatus.LastException = Nothing
        Dim Cmd = Srv.ConnectionContext.NewCommand(Sql)
        For i = 0 To Params.Count - 2 Step 2
            Cmd.Parameters.AddWithValue(CStr(Params(i)), Params(i + 1))
        Next
        AddHandler Cmd.Connection.InfoMessage, Sub(s, e)
                                                   Dim Pct As Integer
                                                   If Integer.TryParse(e.Message.Split(" "c)(0), Pct) AndAlso e.Message.Contains("percent") Then
                                                       RaiseEvent PercentComplete(Me, New PercentCompleteEventArgs(Pct))
                                                   End If
                                               End Sub
        m_Command = Cmd
        Threading.Tasks.Task.Run(Sub()
                                     Try
                                         Cmd.ExecuteNonQuery()
                                         AsyncStatus.ExecutionStatus = ExecutionStatus.Succeeded
                                         RaiseEvent Complete(Me, New ServerMessageEventArgs)
                                     Catch ex As Exception
                                         AsyncStatus.LastException = ex
                                         AsyncStatus.ExecutionStatus = ExecutionStatus.Failed
                                     Finally
                                         Cmd.Connection.Dispose()
                                     End Try
                                 End Sub)
    End Sub

    Protected Function ReadTable(Srv As Server, Sql As String) As DataTable
        Dim Params As New List(Of Object)
        Return Srv.ConnectionContext.ExecuteWithResults(Sql & DeviceList(Params), Nothing, Params.ToArray)
    End Function

    ''' <summary>Cancels the running statement.</summary>
    Public Sub Abort()
        If m_Command IsNot Nothing Then m_Command.Cancel()
    End Sub
End Class

Public Class Backup : Inherits BackupRestoreBase
    Public Property Action As BackupActionType
    Public Property Incremental As Boolean
    Public Property BackupSetName As String
    Public Property BackupSetDescription As String
    Public Property ExpirationDate As Date
    Public Property LogTruncation As BackupTruncateLogType

    Public Sub SqlBackupAsync(Srv As Server)
        Dim Params As New List(Of Object)
        Dim Sql = "BACKUP " & If(Action = BackupActionType.Log, "LOG ", "DATABASE ") & QuoteName(Database) & " TO " & DeviceList(Params)
        Dim Options As New List(Of String)
        If Incremental Then Options.Add("DIFFERENTIAL")
        If BackupSetName IsNot Nothing Then Options.Add("NAME = " & AddParam(Params, BackupSetName))
        If BackupSetDescription IsNot Nothing Then Options.Add("DESCRIPTION = " & AddParam(Params, BackupSetDescription))
        If ExpirationDate <> Date.MinValue Then Options.Add("EXPIREDATE = " & AddParam(Params, ExpirationDate))
        If PercentCompleteNotification > 0 Then Options.Add(StatsOption)
        If Options.Count > 0 Then Sql &= " WITH " & String.Join(", ", Options)
        RunAsync(Srv, Sql, Params)
    End Sub
End Class

Public Class Restore : Inherits BackupRestoreBase
    Public Property Action As RestoreActionType
    Public Property ReplaceDatabase As Boolean
    ''' <summary>Leaves the database restoring, so that further log backups can be applied.</summary>
    Public Property NoRecovery As Boolean
    ''' <summary>When set, the database is left read-only with its undo actions kept in this file; this
    ''' takes the place of NoRecovery.</summary>
    Public Property StandbyFile As String
    Public ReadOnly Property RelocateFiles As New List(Of RelocateFile)

    Public Sub SqlRestoreAsync(Srv As Server)
        Dim Params As New List(Of Object)
        Dim Sql = "RESTORE " & If(Action = RestoreActionType.Log, "LOG ", "DATABASE ") & QuoteName(Database) & " FROM " & DeviceList(Params)
        Dim Options As New List(Of String)
        If ReplaceDatabase Then Options.Add("REPLACE")
        For Each Reloc In RelocateFiles
            Options.Add("MOVE " & AddParam(Params, Reloc.LogicalFileName) & " TO " & AddParam(Params, Reloc.PhysicalFileName))
        Next
        If Not String.IsNullOrEmpty(StandbyFile) Then
            Options.Add("STANDBY = " & AddParam(Params, StandbyFile))
        Else
            Options.Add(If(NoRecovery, "NORECOVERY", "RECOVERY"))
        End If
        If PercentCompleteNotification > 0 Then Options.Add(StatsOption)
        RunAsync(Srv, Sql & " WITH " & String.Join(", ", Options), Params)
    End Sub

    ''' <summary>Checks that the backup set is complete and readable, without restoring it.</summary>
    Public Sub SqlVerifyAsync(Srv As Server)
        Dim Params As New List(Of Object)
        Dim Sql = "RESTORE VERIFYONLY FROM " & DeviceList(Params)
        If PercentCompleteNotification > 0 Then Sql &= " WITH " & StatsOption()
        RunAsync(Srv, Sql, Params)
    End Sub

    ''' <summary>The data and log files held in the backup (LogicalName, PhysicalName, Type, FileGroupName, ...).</summary>
    Public Function ReadFileList(Srv As Server) As DataTable
        Return ReadTable(Srv, "RESTORE FILELISTONLY FROM ")
    End Function

    ''' <summary>One row per backup set in the devices (DatabaseName, BackupType, BackupFinishDate, FirstLSN, ...).</summary>
    Public Function ReadBackupHeader(Srv As Server) As DataTable
        Return ReadTable(Srv, "RESTORE HEADERONLY FROM ")
    End Function
End Class
