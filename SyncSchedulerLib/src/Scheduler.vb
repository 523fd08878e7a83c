Imports MELRADEXEnumLib
Imports System.Threading
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports QuaroTo
Imports MELRADEXComServiceSetLib
Imports ValriRiaLib
Imports SyncCommonLib
Imports SyncLicenseLib
Imports System.Data.SqlClient
Imports ZendaTec
Imports MELRADEXLicenseLib4
Imports DorleTra
Imports MELRADEXDBLib4
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess.ServiceController
Imports System.IO

Partial Public Class Scheduler

#Region " Class Declarations "

    Const ModuleName As String = "Scheduler"

    ' The cAdoNet object accesses the SQL Server.
    Friend cAdoNet As MELRADEXAdoNet

    ' The cSyncDBAccess object is our database access object for sync.
    Friend cSyncDBAccess As SyncDBLib.SyncDBAccess

    '-- The cSyncCommon object is the common interface for all other VBServer classes
    '-- and the interface to other projects that is responsible for providing common
    '-- routines to all projects, disposing of all objects, etc.
    Friend cSyncCommon As SyncCommon


    '-- The ServerSet object contains the list of platform servers and the routines for
    '-- detecting when the primary domain controller changes as well as communications with the
    '-- platform service running on each server.
    Friend WithEvents ServerSet As MELRADEXServerSet

    '-- The ServiceSet object contains the list of service processes and the routines for
    '-- communications with the various Sure-Sync processes.
    Friend WithEvents ServiceSet As ComServiceSet

    '-- This is a pointer to the Status Service object for convenience.
    Friend StatusServer As ComServiceItem
#End Region
#Region " Module Constants "
    Private m_WakeServiceEvent As New ManualResetEvent(False)           '-- Signaled when an operation occurs that might require us to change the next alarm. Set to False as soon as the wait returns with Event Signaled
    Private m_NextScanTime As DateTime      '-- Next time to scan for critical components
    Private m_LockNextScanTime As New Object
    Private m_threadService As Thread

    '-- Module Level entry-point parameters
    Private paramTrace As Boolean
    Private paramTraceWrap As Boolean
    Private paramTraceAgent As Boolean
    Private paramInitialWait As Integer = 500

    '-- Control variables
    Private m_SchedInitialized As Boolean
    Private m_SchedInitException As Exception
    Private m_OurDBGUID As Guid         '-- This is our unique DBGUID - identifies the Service database
    Private m_Paused As Boolean
    Private m_ArgString As String
    Private m_NextRun As Date = #1/1/1900#   '-- Will be replaced when value is calculated.
    Private m_TerminationPending As Boolean
    ''' <summary>
    ''' Until the licence is read, monitors are effectively unlimited.
    ''' </summary>
    Private m_AllowedMonitors As Integer = Integer.MaxValue  '-- We replace this with actual value taken from our .licx file when we do our property bag
    Private m_AllowedSchedules As Integer   '-- We replace this with actual value taken from our .licx file when we do our property bag
    Private m_optMaxJobs As Integer         '-- We replace this with actual value taken from our .licx file when we process it.
    Private m_RequestorGroups As String     '-- String representation of Requestor Groups, to help us determine allowed access to licenses.

    Private m_LogPurgeTask As Tasks.Task

    Private m_CommandQueue As New Queue(Of CommandRequest)
    ''' <summary>
    ''' This object guards m_CommandQueue, because Queue(Of T) is not thread-safe.
    ''' </summary>
    Private m_LockCommandQueue As New Object

    '-- SPI License Manager and related controls.
    Private m_cSyncLicense As SyncLicense
    ''' <summary>
    ''' The mutex starts unowned. A Mutex must be released on the same thread that acquired it.
    ''' </summary>
    Private m_LockLicenses As New Mutex(False)
    Private m_NeedLicenseSave As Boolean    ' -- True if there are changes to be written to the SPIADONEt.xml file.
    Private m_NeedLicenseRefresh As Boolean = True   ' -- Let us know we need to update the next time we do a license check.

    '-- Class to handle trafice control to our Schedule Service for starting schedules, 
    '-- whether they are from the scheduled run time or a command from the UI
    Private m_StartedSchedules As New Dictionary(Of Integer, DateTime)

    '-- Machines using a Sync Key or Sync Endpoint (key) license
    Private m_SyncLockStatusMachines As New Dictionary(Of String, MELRADEXLicense.MELRADEX_ActiveMachine)
    Private m_SyncEndpointStatusMachines As New Dictionary(Of String, MELRADEXLicense.MELRADEX_ActiveMachine)

#End Region

#Region " NT Service control API "

    <DllImport("ADVAPI32.DLL", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetServiceStatus(ByVal hServiceStatus As IntPtr, ByVal lpServiceStatus As SERVICE_STATUS) As Boolean
    End Function

    Private myServiceStatus As SERVICE_STATUS
#End Region


#Region "Configuration"

    ''' <summary>
    ''' This constructor leaves cSPI and the database objects unassigned.
    ''' </summary>
    Public Sub New() 'Design-Time Only

    End Sub

    Public Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon, ByVal cSyncCommon As SyncCommon, ByVal cSyncDBAccess As SyncDBLib.SyncDBAccess, ByVal ServiceSet As ComServiceSet, ByVal ArgString As String)
        '-- Use this constructor for running debug/design


        '-- Load Sync Common Routines
        cMELRADEX = clsMELRADEX
        ' This runs before the Try, so a Nothing cSyncDBAccess fails without being attached or
        ' logged by the handler below.
        cAdoNet = cSyncDBAccess.cADONet
        Dim Enter_Time As Integer
        Const ErrorScope As String = "Scheduler.New"
        Try
            Enter_Time = cMELRADEX.MELRADEX_RoutinePush(ErrorScope, EnterExitOptions.DoDebug)
            Me.cSyncCommon = cSyncCommon
            Me.cSyncDBAccess = cSyncDBAccess
            Me.ServiceSet = ServiceSet
            m_ArgString = ArgString

            '-- Post a message to allow us to finish register if we need to
            MELRADEX_MsgToken(MELRADEXEnumLib.CurrentSyncModuleMsgs.Schedule_InitializationComplete, True)

            '-- Start our main processing thread
            m_threadService = New Thread(New ThreadStart(AddressOf ServiceThread))
            m_threadService.Start()

        Catch ex As Exception
            Call MELRADEX_AssertErrAttach(ex, "", "")
            ' Unlike OnStart, the constructor rethrows, so the caller sees the failure.
            Throw
        Finally
            ' The pop always runs, matching the push above, even when the body throws.
            cMELRADEX.MELRADEX_RoutinePop(Enter_Time)
        End Try

    End Sub

    Public Sub OnStart(ByVal args() As String)
        '-- Our SPICommonLib class needs to be created and linked to our cSPICommonLib reference
        '   that we have in this class to provide error-handling, debug/trace, and other common
        '   services for this class and all other classes we may create.
        cMELRADEX = New DorleTra.MELRADEXCommon("SureSync", DorleTra.MELRADEXCommon.ProductIds.SureSync, MELRADEX_ProductVersion, MELRADEX_AssemblyFileVersion, False, DorleTra.MELRADEXCommon.MELRADEXProgramIds.Scheduler)
        ' If MigratePro.exe sits beside the program, the product identity switches. This
        ' happens before the log file name prefix is set and logging starts.
        If File.Exists(AppPath & "MigratePro.exe") Then
            cMELRADEX.ProductName = "MigratePro"
            cMELRADEX.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.MigratePro
        End If
        cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False      '-- SPI_InitSPILog can set this to true depending on our current settings. We need it off so Status Service and Scheduler log to the same file each day.
        cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.ProductTracePrefix & ModuleName
        '-- Start our logging. 
        '   This can enable full debug if needed and logging of startup info modules is active.
        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)

        Dim Enter_Time As Integer
        Const ErrorScope As String = "Scheduler.OnStart"

        Try
            Enter_Time = cMELRADEX.MELRADEX_RoutinePush(ErrorScope, EnterExitOptions.DoDebug)
            cAdoNet = New MELRADEXAdoNet(cMELRADEX)

            '-- Load Sync Common Routines
            If cMELRADEX.MELRADEXProgramId = DorleTra.MELRADEXCommon.MELRADEXProgramIds.Scheduler Then
                ' The Scheduler keeps its own database settings file. When it is missing, it
                ' is seeded once from SPIAdoNet.xml, and later edits to either file are not
                ' copied across.
                cAdoNet.DBInfoFileName = "SchedulerDB.xml"
                '-- Make sure we have one. If we don't start with the SPIAdoNet.xml or just makde a blank one.
                If Not File.Exists(cAdoNet.DBInfoFolder & cAdoNet.DBInfoFileName) Then
                    Dim fi As String = cAdoNet.DBInfoFolder & "SPIAdoNet.xml"
                    If File.Exists(fi) Then
                        ' This runs only when the target is absent, so the copy never
                        ' overwrites an existing file.
                        File.Copy(fi, cAdoNet.DBInfoFolder & cAdoNet.DBInfoFileName)
                    Else
                        ' Startup continues without a database definition; only an event log
                        ' entry is written.
                        cMELRADEX.MELRADEX_LogEvent("No database definition was found for the Scheduler. ", EventLogEntryType.Error, 0)
                    End If
                End If
            End If
            '-- Read our Global Config file so items that we may need (like Prohibited Folders) will be always available.
            ServiceConfig.InitServiceConfig1(cMELRADEX)

            ' Order matters here: SyncDBAccess takes cAdoNet, and SyncCommon takes the
            ' SyncDBAccess just created.
            cSyncDBAccess = New SyncDBLib.SyncDBAccess(cMELRADEX, cAdoNet)
            cSyncCommon = New SyncCommon(cMELRADEX, True, cSyncDBAccess)

            ' Arguments are joined with single spaces, and no arguments gives an empty string.
            m_ArgString = Join(args)

            '-- Post a message to allow us to finish register if we need to
            MELRADEX_MsgToken(MELRADEXEnumLib.CurrentSyncModuleMsgs.Schedule_InitializationComplete, True)

            '-- Start our main processing thread
            m_threadService = New Thread(New ThreadStart(AddressOf ServiceThread))
            m_threadService.Start()

        Catch ex As Exception
            ' The exception is not rethrown here, so OnStart returns normally even when
            ' startup failed.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Enter_Time)
        End Try

    End Sub

    Public Sub OnStop()
        Dim Enter_Time As Integer
        Const ErrorScope As String = "Scheduler.OnStop"


        Try
            Enter_Time = cMELRADEX.MELRADEX_RoutinePush(ErrorScope, EnterExitOptions.DoDebug)
            If Not ServiceSet Is Nothing Then RemoveHandler ServiceSet.ConnectionLost, AddressOf ServiceSet_ConnectionLost
            m_TerminationPending = True
            If m_SchedInitialized Then
                ' The terminate flag is set before the event is signalled, so the woken thread
                ' already sees the request to stop.
                cMELRADEX.MELRADEX_TerminateProgram = True
                m_WakeServiceEvent.Set()
                '-- Signal our thread and wait
                If Not m_LogPurgeTask Is Nothing Then
                    ' The purge task is waited on only while it is Running; a task in any
                    ' other state is left as is. Wait returns after 15 s even if the task has
                    ' not finished.
                    If m_LogPurgeTask.Status = Tasks.TaskStatus.Running Then
                        m_LogPurgeTask.Wait(15000)
                        m_LogPurgeTask = Nothing
                    End If
                End If
                ' Together with the purge wait, stopping can take up to 45 s. Join returns
                ' after 30 s whether or not the thread has ended.
                m_threadService.Join(30000)
            Else
                ' No thread was signalled on this path; only the exception saved during
                ' startup is logged.
                cMELRADEX.MELRADEX_LogEvent(MELRADEXException.MELRADEX_ExceptionMessage(m_SchedInitException), EventLogEntryType.Error, 0)
            End If
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Enter_Time)
        End Try
    End Sub

#End Region

    Public Sub OnPause()
        Dim Enter_Time As Integer
        Const ErrorScope As String = "Scheduler.OnPause"

        Try
            Enter_Time = cMELRADEX.MELRADEX_RoutinePush(ErrorScope, EnterExitOptions.DoDebug)
            ' This only sets the flag. The event is not signalled, so the service thread sees
            ' the pause when it next wakes.
            m_Paused = True
            '-- Set to Paused State
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Enter_Time)
        End Try
    End Sub

    Public Sub OnContinue()
        Dim Enter_Time As Integer
        Const ErrorScope As String = "Scheduler.OnContinue"

        Try
            Enter_Time = cMELRADEX.MELRADEX_RoutinePush(ErrorScope, EnterExitOptions.DoDebug)
            '-- Set to Running Status
            m_Paused = False
            ' Passing the current time pulls the alarm forward, so scanning resumes at once
            ' instead of waiting for whatever alarm was set before the pause.
            SetNextScanTime(-1, DateTime.UtcNow)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Enter_Time)
        End Try
    End Sub

    ''' <summary>
    ''' This method sets the next scan alarm either from an interval or from an absolute UTC
    ''' time, then wakes the service thread.
    ''' </summary>
    Private Sub SetNextScanTime(Optional ByVal NewInterval As Integer = -1, Optional ByVal NewAlarmTime As DateTime = #1/1/1900#)
        Dim Enter_Time As Integer
        Const ErrorScope As String = "Scheduler.SetNextScanTime"

        Try
            Enter_Time = cMELRADEX.MELRADEX_RoutinePush(ErrorScope, EnterExitOptions.DoDebug)
            SyncLock m_LockNextScanTime
                ' A non-negative interval overrides NewAlarmTime and is counted in
                ' milliseconds from now, in UTC. An interval of 0 means scan now.
                If NewInterval >= 0 Then
                    NewAlarmTime = DateTime.UtcNow.AddMilliseconds(NewInterval)
                End If
                ' The alarm only ever moves earlier, never later, so the earliest pending
                ' request wins. For example, if the alarm is 10:05 UTC and a call at 10:00
                ' passes 60000 ms, the alarm becomes 10:01. A call that works out to 10:10 is
                ' ignored.
                If NewAlarmTime < m_NextScanTime OrElse m_NextScanTime = #1/1/1900# Then
                    m_NextScanTime = NewAlarmTime
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Next local scan time set to " & m_NextScanTime.ToLocalTime().ToString(), True, True)
                    End If
                    '-- Wake the service thread so it picks up the new alarm
                    m_WakeServiceEvent.Set()
                End If
            End SyncLock
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Enter_Time)
        End Try
    End Sub

End Class
