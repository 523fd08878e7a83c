' Runs the scheduler service's startup, main loop, shutdown and status-service messaging.
' ServiceThread calls ProcessCommandLine, which parses switches, validates and opens the database
' with retries, and chooses tracing. It then calls InitializeScheduler and loops: it waits for the
' next scan time or a wake signal, hands queued status commands to background tasks, and runs
' ScanScheduler when the scan time has passed. ServiceSet_StatusCommand fills that queue under
' m_LockCommandQueue and sets m_WakeServiceEvent. OnShutdown sets the termination flags, wakes the
' loop and joins the thread before disposing cMELRADEX.
Option Compare Binary
Option Explicit On
Option Strict On
Imports System.Threading

Imports ZendaTec.CommandRequest
Imports ZendaTec.SubscribeRequest
Imports ZendaTec.PublisherInfo
Imports System.Diagnostics
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncDBLib.SyncDBAccess
Imports SyncCommonLib.SyncCommon
Imports DorleTra
Imports DorleTra.MachineName
Imports MELRADEXComServiceSetLib.ComServiceItem
Imports ZendaTec

Partial Public Class Scheduler

  ''' <summary>
  ''' Returns True only when every switch parsed, the database validated and opened, and tracing was
  ''' set up. Any other outcome leaves the method through Exit Try or the outer Catch with Success
  ''' still False, so ServiceThread stops.
  ''' </summary>
  Private Function ProcessCommandLine(ByVal CmdOperands As String) As Boolean
    Dim Rtn As Integer
    Dim DBRtn As Integer
    Dim RetryCount As Integer
    Dim Success As Boolean
    Dim Token As String
    Dim Operand As String
    Dim Switch As String
    Dim JetPath As String = ""
    Dim DBName As String = ""
    Dim ServerName As String = ""
    Dim PartnerName As String = ""
    Dim Register1 As String = ""
    Dim Register2 As String = ""
    Dim LogFolder As String = ""
    ' Switch errors are collected here rather than thrown, so that all bad switches are reported
    ' together once logging has started.
    Dim ErrMsgs As New System.Text.StringBuilder(512)
    Dim OrigCmdLine As String = CmdOperands
    Success = False
    Try
      Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ProcessCommandLine", -2)
      Dim SyncUtil As SyncUtilLib.MELRADEXSyncUtil
      Dim ValidateMsg As String
      ' The loop stops only once CmdOperands is empty, so each parse must take a token off its
      ' front.
      Do While Len(CmdOperands) <> 0
        Token = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(CmdOperands, " "))
        If Len(Token) <> 0 Then
          ' A switch is the first two characters and the operand is the rest, cut at the next
          ' space. For example, "/dSales" gives Switch "/D" and Operand "Sales", and "/T" alone
          ' gives an empty Operand.
          Switch = UCase(Left(Token, 2))
          If Len(Token) > 2 Then
            Operand = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(Mid(Token, 3), " "))
          Else
            Operand = ""
          End If
          Select Case Switch
            ' "/TW" turns on wrapping trace, "/TA" turns on trace plus agent trace, and a bare
            ' "/T" turns on plain trace. Any other operand is an error.
            Case "/T"
              If UCase(Operand) = "W" Then
                paramTraceWrap = True
              ElseIf UCase(Operand) = "A" Then
                paramTrace = True
                paramTraceAgent = True
              ElseIf Len(Operand) = 0 Then
                paramTrace = True
              Else
                ErrMsgs.Append(String.Format(MELRADEX_Msg(2825), Switch, Operand))
                ErrMsgs.Append(vbCrLf)
              End If
            Case "/J"
              ' /J and /D are mutually exclusive, and each may appear only once. Whichever comes
              ' second is rejected.
              If Len(JetPath) > 0 Then
                ErrMsgs.Append(String.Format(MELRADEX_Msg(2838), Switch))
                ErrMsgs.Append(vbCrLf)
              ElseIf Len(DBName) > 0 Then
                ErrMsgs.Append(MELRADEX_Msg(2839))
                ErrMsgs.Append(vbCrLf)
              Else
                JetPath = cMELRADEX.MELRADEX_UNCPath(Operand)
              End If
            Case "/D"
              If Len(DBName) > 0 Then
                ErrMsgs.Append(String.Format(MELRADEX_Msg(2838), Switch))
                ErrMsgs.Append(vbCrLf)
              ElseIf Len(JetPath) > 0 Then
                ErrMsgs.Append(MELRADEX_Msg(2839))
                ErrMsgs.Append(vbCrLf)
              ElseIf Len(Operand) = 0 Then
                ErrMsgs.Append(MELRADEX_Msg(2840))
                ErrMsgs.Append(vbCrLf)
              Else
                DBName = Operand
              End If
            Case "/I"
              If Len(ServerName) > 0 Then
                ErrMsgs.Append(String.Format(MELRADEX_Msg(2838), Switch))
                ErrMsgs.Append(vbCrLf)
              Else
                ServerName = Operand
              End If
            Case "/H"
              If Len(PartnerName) > 0 Then
                ErrMsgs.Append(String.Format(MELRADEX_Msg(2838), Switch))
                ErrMsgs.Append(vbCrLf)
              Else
                PartnerName = Operand
              End If
            Case "/P"
              If Len(LogFolder) > 0 Then
                ErrMsgs.Append(String.Format(MELRADEX_Msg(2838), Switch))
                ErrMsgs.Append(vbCrLf)
              Else
                LogFolder = Operand
              End If
            Case "/W"
              ' /W must be numeric. For example, "/W5000" sets paramInitialWait to 5000, which is
              ' slept below in the same units as the 10000 retry pause.
              If Len(Operand) = 0 OrElse Not IsNumeric(Operand) Then
                ErrMsgs.Append(String.Format(MELRADEX_Msg(3813), Switch))
                ErrMsgs.Append(vbCrLf)
              Else
                paramInitialWait = CInt(Operand)
              End If
            Case "/$"
              ' An operand starting with "*" is stored as given. Any other operand is passed
              ' through TranslateTo with key 1 (or 2 for /#).
              If Operand.StartsWith("*") Then
                Register1 = Operand
              Else
                Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Operand, 1)
              End If
            Case "/#"
              If Operand.StartsWith("*") Then
                Register2 = Operand
              Else
                Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(Operand, 2)
              End If
            Case Else
              ErrMsgs.Append(String.Format(MELRADEX_Msg(2841), Token))
              ErrMsgs.Append(vbCrLf)
          End Select
        End If
      Loop
      ' The initial wait and log setup happen before the error check, so the raw command line is
      ' always logged, even when a switch was bad.
      cMELRADEX.MELRADEX_Sleep(paramInitialWait, False)
      cMELRADEX.cMELRADEXLog.LogFolder = LogFolder
      ' Wrapping trace takes precedence over plain trace; the third LogStart argument is 1000 for
      ' wrapping and 0 otherwise.
      If paramTraceWrap Then
        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
      ElseIf paramTrace Then
        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
      End If
      cMELRADEX.cMELRADEXLog.InsertMsg("Command Line: " & OrigCmdLine, True, True)
      If ErrMsgs.Length > 0 Then
        Err.Clear()
        cMELRADEX.MELRADEX_DebugNotify(ErrMsgs.ToString(), MsgBoxStyle.Exclamation, True)
        Exit Try
      End If
      ' A database name given without /I defaults the server to the local computer's name.
      If Len(DBName) > 0 AndAlso Len(ServerName) = 0 Then
        ServerName = DorleTra.MachineName.LocalMachine.ComputerName
      End If
      cAdoNet.Register1 = Register1
      cAdoNet.Register2 = Register2
      ' Connection settings are saved first because validation and OpenDatabase read them back
      ' through the cAdoNet properties.
      cAdoNet.SaveConnectionInfo("", PartnerName, JetPath, ServerName, DBName)
      SyncUtil = New SyncUtilLib.MELRADEXSyncUtil(cMELRADEX)
      ValidateMsg = ""
      Dim ValidateRtn As Integer = SyncUtil.ValidateDB(ValidateMsg, cAdoNet.JetPath, cAdoNet.SQLServerName, cAdoNet.SQLFailoverPartner, cAdoNet.SQLDBName, cAdoNet.Register1, cAdoNet.Register2, "", 0, SyncUtilLib.MELRADEXSyncUtil.PromptOptions.None)
      ' A failed validation throws, so the outer Catch reports ValidateMsg together with the path,
      ' database and server that were tried.
      If ValidateRtn <> 0 Then
        SyncUtil.Dispose()
        SyncUtil = Nothing
        Throw New ApplicationException(MELRADEX_Msg(5498) & ValidateMsg & vbCrLf & String.Format(MELRADEX_Msg(5499), cAdoNet.JetPath, cAdoNet.SQLDBName, cAdoNet.SQLServerName))
      End If
      SyncUtil.Dispose()
      SyncUtil = Nothing
      Try
        DBRtn = cAdoNet.OpenDatabase("", False, True)
      Catch exSql As System.Data.SqlClient.SqlException
        Dim Retry As Boolean
        Dim GiveUpTime As DateTime = DateTime.UtcNow.AddMinutes(5)
        Do
          Retry = False
          RetryCount += 1
          cMELRADEX.MELRADEX_Sleep(10000, False)
          Try
            DBRtn = cAdoNet.OpenDatabase("", False, True)
            Exit Do
          Catch exRetry As System.Data.SqlClient.SqlException
            ' For this number and class, extra text is appended to the error description. The
            ' error is then rethrown by the Else branch below, because class 11 matches no retry
            ' rule.
            If exRetry.Number = 18456 AndAlso exRetry.Class = 11 Then
              If Not cMELRADEX.MELRADEXErr_Description.EndsWith(" ") Then
                cMELRADEX.MELRADEXErr_Description &= " "
              End If
              cMELRADEX.MELRADEXErr_Description &= MELRADEX_Msg(4128)
            End If
            ' Error number 2 at severity 20 or more is retried every 10 seconds with no deadline.
            ' Other severity-20+ errors, and 18456 at severity 14, are retried only until
            ' GiveUpTime, which is 5 minutes after the first failure. Everything else is rethrown
            ' at once.
            ' Once termination is pending, nothing is retried and the error is rethrown.
            If m_TerminationPending Then
              Throw
            ElseIf exRetry.Class >= 20 AndAlso exRetry.Number = 2 Then
              Retry = True
            ElseIf exRetry.Class >= 20 OrElse (exRetry.Number = 18456 AndAlso exRetry.Class = 14) Then
              If DateTime.UtcNow < GiveUpTime Then
                Retry = True
              Else
                Throw
              End If
            Else
              Throw
            End If
          Catch exOther As Exception
            ' A non-SQL failure during a retry is logged and ends the retries at once.
            cMELRADEX.cMELRADEXLog.InsertMsg("DatabaseOpen retry failed with something other than a SQL exception. ex.gettype = " & exOther.GetType().ToString(), True, True)
            Throw
          End Try
        Loop While Retry
      Catch ex As Exception
        cMELRADEX.cMELRADEXLog.InsertMsg("DatabaseOpen failed with something other than a SQL exception. ex.gettype = " & ex.GetType().ToString(), True, True)
        Throw
      End Try
      ' A nonzero return without an exception is a refused open. It is reported with the product
      ' name and ends the method with Success False.
      If DBRtn <> 0 Then
        cMELRADEX.MELRADEX_ErrClear()
        cMELRADEX.MELRADEX_DebugNotify(String.Format(MELRADEX_Msg(2827), cMELRADEX.ProductName), MsgBoxStyle.Exclamation, True)
        Exit Try
      End If
      ' Once the database is open, the trace folder stored in its control values replaces any /P
      ' folder.
      cMELRADEX.cMELRADEXLog.LogFolder = cSyncDBAccess.ControlValueGet("TraceFolder", "")
      ' The database trace setting applies only when the command line asked for no trace. A value
      ' of 1 gives plain trace, 2 gives wrapping trace, and anything else stops logging.
      If Not paramTrace AndAlso Not paramTraceWrap Then
        Dim TraceSetting As Integer = cSyncDBAccess.ControlValueGet("SchedTrace", 0)
        If TraceSetting = 1 Then
          cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
        ElseIf TraceSetting = 2 Then
          cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
        Else
          cMELRADEX.cMELRADEXLog.LogStop()
        End If
      End If
      Success = True
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)
    End Try
    cMELRADEX.MELRADEX_RoutinePop(Rtn)
    Return Success
  End Function

  ''' <summary>
  ''' Runs for the service's whole life. The Finally always calls Terminate, including when
  ''' command-line processing fails and the method returns early.
  ''' </summary>
  Private Sub ServiceThread()
    Dim Rtn As Integer
    Dim CurTime As DateTime
    Dim NextScan As DateTime
    Dim WaitTime As TimeSpan
    Try
      Thread.CurrentThread.Name = "Main Thread"
      Thread.Sleep(1000)
      Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ServiceThread", -2)
      cMELRADEX.MELRADEX_Sleep(2000, False)
      If Not ProcessCommandLine(m_ArgString) Then
        cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(3814), EventLogEntryType.Error, 0)
        If cAdoNet IsNot Nothing Then
          cAdoNet.Dispose()
          cAdoNet = Nothing
        End If
        Return
      End If
      InitializeScheduler()
      ' A date far in the past makes the first pass skip the wait and scan at once.
      m_NextScanTime = #1/1/1900#
      Do
        ' The next scan time is read under its lock, because other threads may change
        ' m_NextScanTime.
        SyncLock m_LockNextScanTime
          CurTime = DateTime.UtcNow
          NextScan = m_NextScanTime
        End SyncLock
        If CurTime < NextScan Then
          ' A 15 ms margin lets the wait outlast the scan time, so that the UtcNow >= NextScan
          ' check below passes after a timeout. For example, at 11:59:59.500 with a scan at
          ' 12:00:00.000, the wait is 515 ms.
          WaitTime = NextScan.AddMilliseconds(15) - CurTime
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg("Waiting duration=" & WaitTime.ToString(), True, True)
          End If
          m_WakeServiceEvent.WaitOne(WaitTime)
        End If
        ' The event is reset before the queue is drained. A command enqueued after this point sets
        ' it again, so the next wait returns at once instead of stranding that command.
        m_WakeServiceEvent.Reset()
        Do
          Dim Request As ZendaTec.CommandRequest
          SyncLock m_LockCommandQueue
            If m_CommandQueue.Count = 0 Then
              Exit Do
            End If
            Request = m_CommandQueue.Dequeue()
          End SyncLock
          ' Each command runs on its own task, which is not awaited, so a slow command does not
          ' hold up scanning. Request is declared inside the loop, so each lambda captures its own
          ' value.
          Task.Factory.StartNew(Sub() ProcessCommand(Request))
        Loop
        If cMELRADEX.MELRADEX_TerminateProgram Then
          Exit Do
        End If
        ' A wake caused only by a command comes before NextScan, so no scan runs. The comparison
        ' uses the copy read under the lock.
        If DateTime.UtcNow >= NextScan Then
          ScanScheduler()
        End If
      Loop
    Catch ex As Exception
      cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
    Finally
      Terminate()
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try
  End Sub

  ''' <summary>
  ''' Runs on the caller's thread, not the service thread, and ends by disposing cMELRADEX, which
  ''' the service thread also uses.
  ''' </summary>
  Public Sub OnShutdown()
    Dim Rtn As Integer
    Try
      Thread.CurrentThread.Name = "Service Thread"
      If IsMELRADEXCommonInitialized Then   'Only true if the common program support ( cSPI ) class is Initialized.
        Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.OnShutdown")
        cMELRADEX.MELRADEX_TerminateProgram = True
      End If
      ' This flag makes ProcessCommandLine's database retry loop rethrow instead of sleeping
      ' again.
      m_TerminationPending = True
      If m_SchedInitialized Then
        cMELRADEX.MELRADEX_TerminateProgram = True
        ' Wakes ServiceThread from its wait so that it sees MELRADEX_TerminateProgram and leaves
        ' its loop before the 30-second join runs out.
        m_WakeServiceEvent.Set()
        If m_LogPurgeTask IsNot Nothing Then
          If m_LogPurgeTask.Status <> Threading.Tasks.TaskStatus.RanToCompletion Then
            ' The log purge task is given up to 15 seconds before the service thread is joined.
            m_LogPurgeTask.Wait(15000)
            m_LogPurgeTask = Nothing
          End If
        End If
        m_threadService.Join(30000)
      ElseIf m_threadService IsNot Nothing Then
        ' A service thread not yet initialised may still be opening the database; it is waited
        ' for too, so that cMELRADEX is not disposed in Finally under it.
        m_threadService.Join(30000)
      End If
    Catch ex As Exception
      If IsMELRADEXCommonInitialized Then 'Only true if the common program support ( cSPI ) class is Initialized.
        MELRADEX_AssertErrAttach(ex)
      End If
    Finally
      If IsMELRADEXCommonInitialized Then
        cMELRADEX.MELRADEX_RoutinePop(Rtn)
        cMELRADEX.Dispose()
        cMELRADEX = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Folds the event into one exception before logging. Severity is only ever raised, never
  ''' lowered; the category is filled in only when it is None; and a non-empty description is added
  ''' as a message. The result is logged as Information, whatever its severity.
  ''' </summary>
  Private Sub ServerSet_ServerSet_LogEvent(ByVal EventSeverity As DorleTra.MELRADEXCommon.EventSeverity, ByVal EventCategory As DorleTra.MELRADEXCommon.EventCategory, ByVal EventDesc As String, ByVal FileName As String, ByVal ForceEntry As Boolean, ByVal AgentName As String, ByVal MELRADEXException As DorleTra.MELRADEXException) Handles ServerSet.ServerSet_LogEvent
    If MELRADEXException Is Nothing Then
      MELRADEXException = New DorleTra.MELRADEXException(cMELRADEX, MELRADEXException, 0, EventDesc, EventSeverity, EventCategory, "")
    Else
      If MELRADEXException.EventSeverity < EventSeverity Then
        MELRADEXException.EventSeverity = EventSeverity
      End If
      If MELRADEXException.EventCategory = DorleTra.MELRADEXCommon.EventCategory.None Then
        MELRADEXException.EventCategory = EventCategory
      End If
      If Len(EventDesc) > 0 Then
        MELRADEXException.AddMessage(EventDesc)
      End If
    End If
    cMELRADEX.MELRADEX_LogEvent(String.Format("Error from {0}: ", AgentName) & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(MELRADEXException), EventLogEntryType.Information, 0)
  End Sub

  ''' <summary>
  ''' Returns at once when already connected, and subscribes only on a fresh connection.
  ''' StatusWasConnected is static and starts True, so the first failure logs a warning, and a
  ''' recovery message is logged only after a failure.
  ''' </summary>
  Private Function ConnectToStatusService() As Boolean
    Dim Rtn As Integer
    Static StatusWasConnected As Boolean = True
    Dim Connected As Boolean
    If StatusServer.StatusConnected Then
      Connected = True
    Else
      Connected = False
      Try
        Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ConnectToStatusService", -2)
        Dim exMELRADEX As DorleTra.MELRADEXException = Nothing
        If Not StatusServer.StatusConnectToService(exMELRADEX) Then
          StatusWasConnected = False
          exMELRADEX.AddMessagePrefix(MELRADEX_Msg(5500))
          cMELRADEX.MELRADEX_LogEvent(DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(exMELRADEX), EventLogEntryType.Warning, 0)
        Else
          If Not StatusWasConnected Then
            cMELRADEX.MELRADEX_LogEvent(MELRADEX_Msg(5501), EventLogEntryType.Information, 0)
          End If
          StatusWasConnected = True
        End If
        Connected = StatusWasConnected
        If StatusWasConnected Then
          Dim Request As New ZendaTec.SubscribeRequest()
          Request.DBGuid = m_OurDBGUID
          ' The subscription covers job and scheduler status for this database only, with an empty
          ' JobId.
          Request.DetailsNeeded = StatusDetailFlags.JobStatus Or StatusDetailFlags.SchedulerStatus
          Request.JobId = Guid.Empty
          Request.RequestorGroups = m_RequestorGroups
          Try
            StatusServer.StatusSubscribe(Request)
          Catch ex As Exception
            MELRADEX_AssertNotify(ex, "Error attempting to communicate with the Status service. ", "", MsgBoxStyle.Critical)
            StatusWasConnected = False
          End Try
        End If
      Catch ex As Exception
        MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
      Finally
        cMELRADEX.MELRADEX_RoutinePop(Rtn)
      End Try
    End If
    Return Connected
  End Function

  ''' <summary>
  ''' Records that this process holds the scheduler by storing its process id in the local server
  ''' row. It then announces the change to status subscribers.
  ''' </summary>
  Private Sub MarkSchedulerAsBusyInDB()
    Dim Rtn As Integer
    Try
      Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.MarkSchedulerAsBusyInDB", -2)
      ServerSet.LocalServer.HasScheduler = True
      ServerSet.LocalServer.SchedBusyProcessId = Process.GetCurrentProcess().Id
      ServerSet.UpdateDatabase()
      PublishSchedulerStatusChanged()
    Catch ex As Exception
      cSyncCommon.DebugNotify(ex, MELRADEX_Msg(2876), MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try
  End Sub

  ''' <summary>
  ''' Callers are serialised on the LockTables mutex, so two increments cannot return the same
  ''' number. The mutex is released in Finally even when the increment throws.
  ''' </summary>
  Friend Function GetNewControlNum(ByVal ItemName As String, Optional ByVal Increment As Integer = 1) As Integer
    Try
      cSyncCommon.LockTables.WaitOne()
      GetNewControlNum = cSyncDBAccess.ControlNumIncrement(ItemName, Increment)
      cMELRADEX.cMELRADEXLog.InsertMsg("ItemName =" & ItemName & ", GetNewControlNum=" & GetNewControlNum)
    Catch ex As Exception
      Throw
    Finally
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Function

  ''' <summary>
  ''' Only a Jet database draws a fresh "Token" control number for the change. For SQL Server,
  ''' JetToken stays 0.
  ''' </summary>
  Private Sub PublishSchedulerStatusChanged()
    Dim Rtn As Integer
    Try
      Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.PublishSchedulerStatusChanged", -2)
      Dim JetToken As Integer = 0
      If cAdoNet.IsJet Then
        JetToken = GetNewControlNum("Token", 1)
      End If
      Dim PubInfo As New ZendaTec.PublisherInfo()
      PubInfo.DBGuid = m_OurDBGUID
      PubInfo.JobId = ServiceSet.JobId
      PubInfo.ObjectChange = New ZendaTec.ObjectChange()
      PubInfo.StatusChange = StatusChangeFlags.ObjectChange
      ' Only DBGuid, Flags, JobId and JetToken carry information here. The other fields are fixed
      ' empty values, with 1900 as the empty date.
      With PubInfo.ObjectChange
        .DBGuid = m_OurDBGUID
        .Flags = ZendaTec.ObjectChange.ObjChangeFlags.SchedulerStatus
        .FolderId = 0
        .JetToken = JetToken
        .JobId = ServiceSet.JobId
        .JobName = ""
        .NewStatus = JobObjectStatus.None
        .NextExecution = #1/1/1900#
        .PropertyType = PropertyPageTypes.Scheduler
        .RelationId = 0
        .RuleNumber = 0
        .ScheduleId = 0
      End With
      ' When the status service cannot be reached, the publish is skipped without error.
      If ConnectToStatusService() Then
        StatusServer.StatusPublish(PubInfo)
      End If
    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      ' The error is rethrown after context is attached, so the Mark…InDB callers report it
      ' through DebugNotify.
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try
  End Sub

  ''' <summary>
  ''' Clears the busy process id but leaves HasScheduler set, then publishes the change just as
  ''' MarkSchedulerAsBusyInDB does.
  ''' </summary>
  Public Sub MarkSchedulerAsStoppedInDB()
    Dim Rtn As Integer
    Try
      Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.MarkSchedulerAsStoppedInDB", -2)
      ServerSet.LocalServer.SchedBusyProcessId = 0
      ServerSet.UpdateDatabase()
      PublishSchedulerStatusChanged()
    Catch ex As Exception
      cSyncCommon.DebugNotify(ex, MELRADEX_Msg(2876), MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try
  End Sub

  ''' <summary>
  ''' A lost connection is only logged here. Reconnecting is left to ConnectToStatusService on its
  ''' next call.
  ''' </summary>
  Private Sub ServiceSet_ConnectionLost(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, ByVal exMELRADEX As DorleTra.MELRADEXException, ByVal ServiceName As String) Handles ServiceSet.ConnectionLost
    Dim Rtn As Integer
    Try
      Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ServiceSet_ConnectionLost", -2)
      If exMELRADEX IsNot Nothing Then
        cMELRADEX.cMELRADEXLog.InsertMsg(exMELRADEX.ToString(), True, True)
      End If
    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try
  End Sub

  ''' <summary>
  ''' Runs on the status service's callback thread, so it only enqueues the command. Setting the
  ''' event wakes ServiceThread to run the command without waiting for the next scan time.
  ''' </summary>
  Private Sub ServiceSet_StatusCommand(ByVal CommandRequest As ZendaTec.CommandRequest, ByVal ComServiceId As Guid) Handles ServiceSet.StatusCommand
    Dim Rtn As Integer
    Try
      Rtn = cMELRADEX.MELRADEX_RoutinePush("Scheduler.ServiceSet_StatusCommand", -2)
      SyncLock m_LockCommandQueue
        m_CommandQueue.Enqueue(CommandRequest)
      End SyncLock
      m_WakeServiceEvent.Set()
    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try
  End Sub

End Class
