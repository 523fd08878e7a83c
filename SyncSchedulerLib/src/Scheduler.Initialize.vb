' Starts and stops the scheduler. InitializeScheduler runs once: a member flag stops repeat runs
' after success, and a static flag stops re-entry while it is running. It resets schedule status
' rows, loads the requestor groups, builds the service and server sets from the database, and
' refuses to go on unless the local server has a scheduler. It then builds the Schedules data
' adapter for either SqlClient or OleDb and prepares the Queue adapter. Last, it marks the
' scheduler busy and reads the log level. Failures are recorded in m_SchedInitialized and
' m_SchedInitException rather than thrown. Terminate undoes this: it marks the scheduler stopped,
' disposes the server and service sets, closes the database, may stop the Windows service, and
' stops the log, with both methods bracketed by a routine push and pop.
Imports System.Security
Imports System.ServiceProcess
Imports MELRADEXEnumLib
Imports ValriRiaLib
Imports System.IO.Compression
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.ComponentModel
Imports SyncDBLib
Imports SyncCommonLib
Imports MELRADEXComServiceSetLib
Imports QuaroTo

Partial Public Class Scheduler

#Region "Initialize/Terminate"
    ''' <summary>
    ''' Initializes the scheduler program
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeScheduler()
        ' A Static local keeps its value between calls, so it is True only while an initialization
        ' is under way; a nested call during that time falls through without doing anything. After
        ' a failure m_SchedInitialized stays False, so a later call retries the whole sequence.
        Static bInitializingScheduler As Boolean = False

        ' Token from RoutinePush, handed back to RoutinePop in the Finally block; it stays 0 if
        ' the push itself throws.
        Dim lInitRoutine As Integer


        If Not (m_SchedInitialized) AndAlso Not (bInitializingScheduler) Then
            Try
                lInitRoutine = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Scheduler.InitializeScheduler")
                bInitializingScheduler = True

                ' The Guid constructor throws on text that is not a valid GUID; the Catch below
                ' turns that into a failed initialization.
                m_OurDBGUID = New Guid(cSyncCommon.GetDatabaseGUID())

                ' Schedule rows still in status 'S' are set to 'W' before anything else runs, so
                ' the adapter built below loads the reset values.
                cAdoNet.ExecuteCmd(" UPDATE Schedules SET Status = 'W' WHERE Status = 'S'",
                                   CommandType.Text)

                ' The security object is used only to read the user groups and is disposed
                ' straight away.
                Dim cGroups As New SyncObjSecurityLib.SyncObjSecurity(MELRADEXMsgManager4.cMELRADEX, cSyncCommon)
                m_RequestorGroups = cGroups.GetUserGroups
                cGroups.Dispose()
                cGroups = Nothing

                ' An existing ServiceSet is reused, but ServerSet is always rebuilt, from that
                ' ServiceSet and the open database, and then loaded from the database.
                If ServiceSet Is Nothing Then ServiceSet = New MELRADEXComServiceSetLib.ComServiceSet(MELRADEXMsgManager4.cMELRADEX)
                ServerSet = New MELRADEXServerSet(MELRADEXMsgManager4.cMELRADEX, ServiceSet, cAdoNet)
                ServerSet.InitializeFromDatabase()

                ' StatusServer is assigned from the local service item before
                ' ConnectToStatusService is called.
                StatusServer = ServiceSet.LocalServiceItem
                ConnectToStatusService()

                ' Initialization fails with a catalog message when the database has no entry for
                ' the local server or that server has no scheduler. The Catch below stores the
                ' exception, and MarkSchedulerAsBusyInDB is never reached.
                If ServerSet.LocalServer Is Nothing OrElse Not ServerSet.LocalServer.HasScheduler Then
                    Throw New ApplicationException(MELRADEXMsgManager4.MELRADEX_Msg(5495))
                End If

                ' Hand-built adapter for the Schedules table. All four commands end up sharing the
                ' single SqlConnection created for the delete command.
                Dim da1 As New SqlClient.SqlDataAdapter
                Dim da1_DeleteCmd As New SqlClient.SqlCommand
                Dim da1_InsertCmd As New SqlClient.SqlCommand
                Dim da1_SelectCmd As New SqlClient.SqlCommand
                Dim da1_UpdateCmd As New SqlClient.SqlCommand

                da1.DeleteCommand = da1_DeleteCmd
                da1.InsertCommand = da1_InsertCmd
                da1.SelectCommand = da1_SelectCmd
                ' Maps the default result table name "Table" to a DataTable named "Schedules",
                ' with each column mapped to the same name, so Fill and Update work against that
                ' table.
                da1.TableMappings.AddRange(New System.Data.Common.DataTableMapping() {New System.Data.Common.DataTableMapping("Table", "Schedules", New System.Data.Common.DataColumnMapping() {New System.Data.Common.DataColumnMapping("AlertThreshold", "AlertThreshold"), New System.Data.Common.DataColumnMapping("AlertUserId", "AlertUserId"), New System.Data.Common.DataColumnMapping("BusyAgentId", "BusyAgentId"), New System.Data.Common.DataColumnMapping("BusyMachine", "BusyMachine"), New System.Data.Common.DataColumnMapping("BusyProcessId", "BusyProcessId"), New System.Data.Common.DataColumnMapping("Days", "Days"), New System.Data.Common.DataColumnMapping("Description", "Description"), New System.Data.Common.DataColumnMapping("DesktopFolderId", "DesktopFolderId"), New System.Data.Common.DataColumnMapping("EventLogLevel", "EventLogLevel"), New System.Data.Common.DataColumnMapping("ExecId", "ExecId"), New System.Data.Common.DataColumnMapping("FailCount", "FailCount"), New System.Data.Common.DataColumnMapping("FilterFileSize", "FilterFileSize"), New System.Data.Common.DataColumnMapping("Flags", "Flags"), New System.Data.Common.DataColumnMapping("LastAlterDate", "LastAlterDate"), New System.Data.Common.DataColumnMapping("LastAlterUser", "LastAlterUser"), New System.Data.Common.DataColumnMapping("LastBytesPerSecond", "LastBytesPerSecond"), New System.Data.Common.DataColumnMapping("LastCompleted", "LastCompleted"), New System.Data.Common.DataColumnMapping("LastDuration", "LastDuration"), New System.Data.Common.DataColumnMapping("LastNumFiles", "LastNumFiles"), New System.Data.Common.DataColumnMapping("LastNumFilesScanned", "LastNumFilesScanned"), New System.Data.Common.DataColumnMapping("LastStarted", "LastStarted"), New System.Data.Common.DataColumnMapping("LoggingLevel", "LoggingLevel"), New System.Data.Common.DataColumnMapping("LogPath", "LogPath"), New System.Data.Common.DataColumnMapping("MaxErrorForScript", "MaxErrorForScript"), New System.Data.Common.DataColumnMapping("Months", "Months"), New System.Data.Common.DataColumnMapping("NextExecution", "NextExecution"), New System.Data.Common.DataColumnMapping("NextSchedExec", "NextSchedExec"), New System.Data.Common.DataColumnMapping("NextSecurityId", "NextSecurityId"), New System.Data.Common.DataColumnMapping("PriorityId", "PriorityId"), New System.Data.Common.DataColumnMapping("Repeat", "Repeat"), New System.Data.Common.DataColumnMapping("RepeatInterval", "RepeatInterval"), New System.Data.Common.DataColumnMapping("RepeatUntil", "RepeatUntil"), New System.Data.Common.DataColumnMapping("RetryCount", "RetryCount"), New System.Data.Common.DataColumnMapping("RetryWait", "RetryWait"), New System.Data.Common.DataColumnMapping("RunTime", "RunTime"), New System.Data.Common.DataColumnMapping("SchedInterval", "SchedInterval"), New System.Data.Common.DataColumnMapping("SchedServer", "SchedServer"), New System.Data.Common.DataColumnMapping("ScheduleId", "ScheduleId"), New System.Data.Common.DataColumnMapping("ScheduleName", "ScheduleName"), New System.Data.Common.DataColumnMapping("SchedulerUsed", "SchedulerUsed"), New System.Data.Common.DataColumnMapping("ScheduleType", "ScheduleType"), New System.Data.Common.DataColumnMapping("ScriptOnFinish", "ScriptOnFinish"), New System.Data.Common.DataColumnMapping("ScriptOnStart", "ScriptOnStart"), New System.Data.Common.DataColumnMapping("ScriptWait", "ScriptWait"), New System.Data.Common.DataColumnMapping("StatsResetInterval", "StatsResetInterval"), New System.Data.Common.DataColumnMapping("Status", "Status"), New System.Data.Common.DataColumnMapping("Terminate", "Terminate"), New System.Data.Common.DataColumnMapping("UserId", "UserId"), New System.Data.Common.DataColumnMapping("Weekdays", "Weekdays"), New System.Data.Common.DataColumnMapping("Weeks", "Weeks")})})
                da1.UpdateCommand = da1_UpdateCmd

                ' Binds to the Original row version of ScheduleId, so the stored row is deleted
                ' even if the key was edited in memory.
                da1_DeleteCmd.CommandText = "DELETE FROM Schedules" & vbCrLf &
        "WHERE     (ScheduleId = @OriginalScheduleId)"
                ' This connection object is shared with the insert, select and update commands.
                ' Both branches below later bind the adapter's commands to cAdoNet's connections
                ' instead.
                da1_DeleteCmd.Connection = New SqlClient.SqlConnection()
                da1_DeleteCmd.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@OriginalScheduleId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing)})
                da1_DeleteCmd.Connection.ConnectionString = "Data Source=dbserver.example\SQLExpress;Initial Catalog=SureSync;Integrated Security=Tru" &
            "e"
                ' With this False, SQL Server user errors raise a SqlException instead of arriving
                ' as InfoMessage events.
                da1_DeleteCmd.Connection.FireInfoMessageEventOnUserErrors = False

                ' The insert writes every mapped column, including ScheduleId, so the caller must
                ' supply the key value on new rows.
                da1_InsertCmd.CommandText = "INSERT INTO [Schedules] ([AlertThreshold], [AlertUserId], [BusyAgentId], [BusyMach" &
            "ine], [BusyProcessId], [Days], [Description], [DesktopFolderId], [EventLogLevel" &
            "], [ExecId], [FailCount], [FilterFileSize], [Flags], [LastAlterDate], [LastAlter" &
            "User], [LastBytesPerSecond], [LastCompleted], [LastDuration], [LastNumFiles], [" &
            "LastNumFilesScanned], [LastStarted], [LoggingLevel], [LogPath], [MaxErrorForScri" &
            "pt], [Months], [NextExecution], [NextSchedExec], [NextSecurityId], [PriorityId]," &
            " [Repeat], [RepeatInterval], [RepeatUntil], [RetryCount], [RetryWait], [RunTime]" &
            ", [SchedInterval], [SchedServer], [ScheduleId], [ScheduleName], [SchedulerUsed]," &
            " [ScheduleType], [ScriptOnFinish], [ScriptOnStart], [ScriptWait], [StatsResetInte" &
            "rval], [Status], [Terminate], [UserId], [Weekdays], [Weeks]) VALUES (@AlertThresh" &
            "old, @AlertUserId, @BusyAgentId, @BusyMachine, @BusyProcessId, @Days, @Descripti" &
            "on, @DesktopFolderId, @EventLogLevel, @ExecId, @FailCount, @FilterFileSize, @Fla" &
            "gs, @LastAlterDate, @LastAlterUser, @LastBytesPerSecond, @LastCompleted, @LastDu" &
            "ration, @LastNumFiles, @LastNumFilesScanned, @LastStarted, @LoggingLevel, @LogPa" &
            "th, @MaxErrorForScript, @Months, @NextExecution, @NextSchedExec, @NextSecurityId" &
            ", @PriorityId, @Repeat, @RepeatInterval, @RepeatUntil, @RetryCount, @RetryWait, " &
            "@RunTime, @SchedInterval, @SchedServer, @ScheduleId, @ScheduleName, @SchedulerUs" &
            "ed, @ScheduleType, @ScriptOnFinish, @ScriptOnStart, @ScriptWait, @StatsResetInte" &
            "rval, @Status, @Terminate, @UserId, @Weekdays, @Weeks)"
                da1_InsertCmd.Connection = da1_DeleteCmd.Connection
                ' A size of 0 lets SqlClient infer the size from each value. Each parameter reads
                ' the current version of the same-named column.
                da1_InsertCmd.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@AlertThreshold", System.Data.SqlDbType.SmallInt, 0, "AlertThreshold"), New System.Data.SqlClient.SqlParameter("@AlertUserId", System.Data.SqlDbType.NVarChar, 0, "AlertUserId"), New System.Data.SqlClient.SqlParameter("@BusyAgentId", System.Data.SqlDbType.NVarChar, 0, "BusyAgentId"), New System.Data.SqlClient.SqlParameter("@BusyMachine", System.Data.SqlDbType.NVarChar, 0, "BusyMachine"), New System.Data.SqlClient.SqlParameter("@BusyProcessId", System.Data.SqlDbType.Int, 0, "BusyProcessId"), New System.Data.SqlClient.SqlParameter("@Days", System.Data.SqlDbType.NVarChar, 0, "Days"), New System.Data.SqlClient.SqlParameter("@Description", System.Data.SqlDbType.NText, 0, "Description"), New System.Data.SqlClient.SqlParameter("@DesktopFolderId", System.Data.SqlDbType.Int, 0, "DesktopFolderId"), New System.Data.SqlClient.SqlParameter("@EventLogLevel", System.Data.SqlDbType.SmallInt, 0, "EventLogLevel"), New System.Data.SqlClient.SqlParameter("@ExecId", System.Data.SqlDbType.Int, 0, "ExecId"), New System.Data.SqlClient.SqlParameter("@FailCount", System.Data.SqlDbType.SmallInt, 0, "FailCount"), New System.Data.SqlClient.SqlParameter("@FilterFileSize", System.Data.SqlDbType.Money, 0, "FilterFileSize"), New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 0, "Flags"), New System.Data.SqlClient.SqlParameter("@LastAlterDate", System.Data.SqlDbType.DateTime, 0, "LastAlterDate"), New System.Data.SqlClient.SqlParameter("@LastAlterUser", System.Data.SqlDbType.NVarChar, 0, "LastAlterUser"), New System.Data.SqlClient.SqlParameter("@LastBytesPerSecond", System.Data.SqlDbType.Float, 0, "LastBytesPerSecond"), New System.Data.SqlClient.SqlParameter("@LastCompleted", System.Data.SqlDbType.DateTime, 0, "LastCompleted"), New System.Data.SqlClient.SqlParameter("@LastDuration", System.Data.SqlDbType.Float, 0, "LastDuration"), New System.Data.SqlClient.SqlParameter("@LastNumFiles", System.Data.SqlDbType.Int, 0, "LastNumFiles"), New System.Data.SqlClient.SqlParameter("@LastNumFilesScanned", System.Data.SqlDbType.Int, 0, "LastNumFilesScanned"), New System.Data.SqlClient.SqlParameter("@LastStarted", System.Data.SqlDbType.DateTime, 0, "LastStarted"), New System.Data.SqlClient.SqlParameter("@LoggingLevel", System.Data.SqlDbType.SmallInt, 0, "LoggingLevel"), New System.Data.SqlClient.SqlParameter("@LogPath", System.Data.SqlDbType.NVarChar, 0, "LogPath"), New System.Data.SqlClient.SqlParameter("@MaxErrorForScript", System.Data.SqlDbType.SmallInt, 0, "MaxErrorForScript"), New System.Data.SqlClient.SqlParameter("@Months", System.Data.SqlDbType.NVarChar, 0, "Months"), New System.Data.SqlClient.SqlParameter("@NextExecution", System.Data.SqlDbType.DateTime, 0, "NextExecution"), New System.Data.SqlClient.SqlParameter("@NextSchedExec", System.Data.SqlDbType.DateTime, 0, "NextSchedExec"), New System.Data.SqlClient.SqlParameter("@NextSecurityId", System.Data.SqlDbType.Int, 0, "NextSecurityId"), New System.Data.SqlClient.SqlParameter("@PriorityId", System.Data.SqlDbType.Int, 0, "PriorityId"), New System.Data.SqlClient.SqlParameter("@Repeat", System.Data.SqlDbType.TinyInt, 0, "Repeat"), New System.Data.SqlClient.SqlParameter("@RepeatInterval", System.Data.SqlDbType.Float, 0, "RepeatInterval"), New System.Data.SqlClient.SqlParameter("@RepeatUntil", System.Data.SqlDbType.Float, 0, "RepeatUntil"), New System.Data.SqlClient.SqlParameter("@RetryCount", System.Data.SqlDbType.SmallInt, 0, "RetryCount"), New System.Data.SqlClient.SqlParameter("@RetryWait", System.Data.SqlDbType.Float, 0, "RetryWait"), New System.Data.SqlClient.SqlParameter("@RunTime", System.Data.SqlDbType.Float, 0, "RunTime"), New System.Data.SqlClient.SqlParameter("@SchedInterval", System.Data.SqlDbType.TinyInt, 0, "SchedInterval"), New System.Data.SqlClient.SqlParameter("@SchedServer", System.Data.SqlDbType.NVarChar, 0, "SchedServer"), New System.Data.SqlClient.SqlParameter("@ScheduleId", System.Data.SqlDbType.Int, 0, "ScheduleId"), New System.Data.SqlClient.SqlParameter("@ScheduleName", System.Data.SqlDbType.NVarChar, 0, "ScheduleName"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 0, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@ScheduleType", System.Data.SqlDbType.TinyInt, 0, "ScheduleType"), New System.Data.SqlClient.SqlParameter("@ScriptOnFinish", System.Data.SqlDbType.NVarChar, 0, "ScriptOnFinish"), New System.Data.SqlClient.SqlParameter("@ScriptOnStart", System.Data.SqlDbType.NVarChar, 0, "ScriptOnStart"), New System.Data.SqlClient.SqlParameter("@ScriptWait", System.Data.SqlDbType.Float, 0, "ScriptWait"), New System.Data.SqlClient.SqlParameter("@StatsResetInterval", System.Data.SqlDbType.Float, 0, "StatsResetInterval"), New System.Data.SqlClient.SqlParameter("@Status", System.Data.SqlDbType.NVarChar, 0, "Status"), New System.Data.SqlClient.SqlParameter("@Terminate", System.Data.SqlDbType.DateTime, 0, "Terminate"), New System.Data.SqlClient.SqlParameter("@UserId", System.Data.SqlDbType.NVarChar, 0, "UserId"), New System.Data.SqlClient.SqlParameter("@Weekdays", System.Data.SqlDbType.NVarChar, 0, "Weekdays"), New System.Data.SqlClient.SqlParameter("@Weeks", System.Data.SqlDbType.NVarChar, 0, "Weeks")})

                ' Selects every column; the table mapping above routes them into the Schedules
                ' DataTable.
                da1_SelectCmd.CommandText = "SELECT     Schedules.*" & vbCrLf &
        "FROM         Schedules"
                da1_SelectCmd.Connection = da1_DeleteCmd.Connection

                ' The update writes only these ten columns, keyed on the original ScheduleId.
                ' Changes to any other column in a Schedules row are not saved by this adapter's
                ' Update.
                da1_UpdateCmd.CommandText = "UPDATE Schedules SET Flags = @Flags, NextExecution = @NextExecution, NextSchedExe" &
            "c = @NextSchedExec, Status = @Status, Repeat = @Repeat, SchedInterval = @SchedI" &
            "nterval, Terminate = @Terminate, LastNumFilesScanned = @LastNumFilesScanned, Las" &
            "tStarted = @LastStarted, SchedulerUsed = @SchedulerUsed WHERE (ScheduleId = @Ori" &
            "ginal_ScheduleId) "
                da1_UpdateCmd.Connection = da1_DeleteCmd.Connection
                ' Explicit sizes apply here, so SqlClient sends at most 1 character of Status and
                ' 254 of SchedulerUsed. Changing the column widths means changing these sizes too.
                da1_UpdateCmd.Parameters.AddRange(New System.Data.SqlClient.SqlParameter() {New System.Data.SqlClient.SqlParameter("@Flags", System.Data.SqlDbType.Int, 4, "Flags"), New System.Data.SqlClient.SqlParameter("@NextExecution", System.Data.SqlDbType.DateTime, 8, "NextExecution"), New System.Data.SqlClient.SqlParameter("@NextSchedExec", System.Data.SqlDbType.DateTime, 8, "NextSchedExec"), New System.Data.SqlClient.SqlParameter("@Status", System.Data.SqlDbType.NVarChar, 1, "Status"), New System.Data.SqlClient.SqlParameter("@Repeat", System.Data.SqlDbType.TinyInt, 1, "Repeat"), New System.Data.SqlClient.SqlParameter("@SchedInterval", System.Data.SqlDbType.TinyInt, 1, "SchedInterval"), New System.Data.SqlClient.SqlParameter("@Terminate", System.Data.SqlDbType.DateTime, 8, "Terminate"), New System.Data.SqlClient.SqlParameter("@LastNumFilesScanned", System.Data.SqlDbType.Int, 4, "LastNumFilesScanned"), New System.Data.SqlClient.SqlParameter("@LastStarted", System.Data.SqlDbType.DateTime, 8, "LastStarted"), New System.Data.SqlClient.SqlParameter("@SchedulerUsed", System.Data.SqlDbType.NVarChar, 254, "SchedulerUsed"), New System.Data.SqlClient.SqlParameter("@Original_ScheduleId", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.Input, False, CType(0, Byte), CType(0, Byte), "ScheduleId", System.Data.DataRowVersion.Original, Nothing)})

                ' The SqlClient adapter is stored in both branches; the OleDb adapter exists only
                ' when the database is not SQL Server.
                cSyncDBAccess.daSQLSchedules = da1
                ' On SQL Server, every command is moved onto cAdoNet's shared connection,
                ' replacing the connection object built above.
                If cAdoNet.IsSqlServer Then
                    cSyncDBAccess.daSQLSchedules.SelectCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSchedules.UpdateCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSchedules.InsertCommand.Connection = cAdoNet.SQLDBConnection
                    cSyncDBAccess.daSQLSchedules.DeleteCommand.Connection = cAdoNet.SQLDBConnection
                Else
                    ' For a non-SQL Server database, OleCmdFromSQLCmd derives OleDb commands from
                    ' the SqlClient ones, which are then bound to cAdoNet's OleDb connection.
                    ' daSQLSchedules keeps its own connection in this case.
                    cSyncDBAccess.daOleSchedules = New OleDbDataAdapter
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSchedules.SelectCommand, cSyncDBAccess.daSQLSchedules.SelectCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSchedules.UpdateCommand, cSyncDBAccess.daSQLSchedules.UpdateCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSchedules.InsertCommand, cSyncDBAccess.daSQLSchedules.InsertCommand)
                    cAdoNet.OleCmdFromSQLCmd(cSyncDBAccess.daOleSchedules.DeleteCommand, cSyncDBAccess.daSQLSchedules.DeleteCommand)
                    cSyncDBAccess.daOleSchedules.SelectCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSchedules.UpdateCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSchedules.InsertCommand.Connection = cAdoNet.OleDBConnection
                    cSyncDBAccess.daOleSchedules.DeleteCommand.Connection = cAdoNet.OleDBConnection
                End If

                If cAdoNet.IsSqlServer Then
                    ' Set before DataAdapterInit is called for the Queue table, and only on SQL
                    ' Server; other backends keep the column's existing MaxLength.
                    cSyncDBAccess.Tables.Queue.Columns("QItemSubPath").MaxLength = 400
                End If
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Queue)

                ' The busy mark is reached only after every step above has succeeded.
                MarkSchedulerAsBusyInDB()

                ' Passes 70 as the fallback value for the NTLogLevel control setting.
                cSyncCommon.NTLogLevel = cSyncDBAccess.ControlValueGet("NTLogLevel", 70)

                ' Set last, so it is True only when the whole sequence completed without an
                ' exception.
                m_SchedInitialized = True
            Catch ex As Exception
                ' The error is attached and kept rather than rethrown. Callers must check
                ' m_SchedInitialized or m_SchedInitException to learn that initialization failed.
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)

                m_SchedInitialized = False
                m_SchedInitException = ex
            Finally
                ' Clearing the re-entry flag here, even after a failure, lets a later call try
                ' again. The pop matches the push made at the start of the Try.
                bInitializingScheduler = False
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lInitRoutine)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Terminates the scheduler
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Terminate()
        ' Token from RoutinePush, released in the Finally block.
        Dim lTerminateRoutine As Integer

        Dim sch As ServiceController

        Try
            lTerminateRoutine = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("Scheduler.Terminate")

            ' Terminate may run after a failed or partial initialization, so the database is
            ' touched only when the data layer exists.
            If Not cAdoNet Is Nothing Then
                MarkSchedulerAsStoppedInDB()
            End If

            ' MELRADEX_TerminateProgram reads False while ServerSet is disposed and is set True
            ' right after.
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_TerminateProgram = False

            If Not ServerSet Is Nothing Then
                ServerSet.Dispose()
                ServerSet = Nothing
            End If
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_TerminateProgram = True

            If Not ServiceSet Is Nothing Then
                ServiceSet.Dispose()
                ServiceSet = Nothing
            End If

            ' The database is closed only after both sets are disposed. The reference is cleared
            ' so a later Terminate call skips this step and the stopped mark.
            If Not (cAdoNet Is Nothing) Then
                cAdoNet.CloseDB(False)
                cAdoNet = Nothing
            End If

            ' The service is stopped only when m_TerminationPending is False. The Finally block
            ' clears the flag, so the next Terminate call attempts the stop again.
            If Not m_TerminationPending Then
                'Try to stop the Scheduler service
                Try
                    sch = New ServiceController()
                    ' Targets the service on the local machine, named from the product name plus
                    ' "Scheduler8". Refresh loads the current status before it is tested.
                    sch.MachineName = DorleTra.MachineName.LocalMachine.ComputerName
                    sch.ServiceName = MELRADEXMsgManager4.cMELRADEX.ProductName & "Scheduler8"
                    sch.Refresh()
                    ' A stop is requested only for a running service that accepts stop requests.
                    ' ServiceController.Stop does not wait for the service to reach the Stopped
                    ' state.
                    If ServiceControllerStatus.Running = sch.Status Then
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Attempting to stop the Scheduler service.", True, True)
                        End If
                        If sch.CanStop Then
                            sch.Stop()
                        End If
                    End If
                Catch ex As Exception
                    ' A failure to stop the service is attached and logged but does not abort
                    ' Terminate, so the log is still stopped below.
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(, , , , , , , , ex)
                End Try
            End If

            ' The log is stopped last, after the service-stop message above may have been written.
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()
        Catch ex As Exception
            ' Any other failure is reported through DebugNotify, and the remaining steps are
            ' skipped. For example, if ServerSet.Dispose throws, ServiceSet and the database stay
            ' open.
            cSyncCommon.DebugNotify(ex, , MsgBoxStyle.Critical)
        Finally
            ' Reset here on every path, so each Terminate call starts with the service-stop
            ' attempt enabled.
            m_TerminationPending = False
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(lTerminateRoutine)
        End Try
    End Sub

#End Region    ' Initialize/Terminate
End Class
