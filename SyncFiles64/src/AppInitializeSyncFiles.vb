Imports System.Text
Imports MELRADEXDBLib4.MELRADEXAdoNet
Imports SyncDBLib.DBTables
Imports System.IO

''' <summary>
''' Start-up for the job process. Reads the switches, opens the database, loads settings, marks the
''' relation, schedule or watch job busy and builds the job set; on failure it reports the reason
''' and releases what was built.
''' </summary>
Class AppInitializeSyncFiles
    Private Const ModuleName As String = "AppInitializeSyncFiles"
    ''' <summary>
    ''' The lock stream from JobMakeBusy for a stand-alone relation; it stays Nothing for schedules
    ''' and watch jobs.
    ''' </summary>
    Private m_LockStream As FileStream
    ''' <summary>
    ''' Guid.Empty means no /6 switch was given.
    ''' </summary>
    Private m_paramJobId As Guid = Guid.Empty
    Private m_paramRelation As String = ""
    Private m_paramSchedule As String = ""
    Private m_paramMonitor As String = ""
    ''' <summary>
    ''' True once /P names a log folder; this stops AppInit moving the folder to the TraceFolder
    ''' control value.
    ''' </summary>
    Private m_LogFolderParam As Boolean
    Private m_paramJetPath As String = ""
    Private m_paramSQLDB As String = ""
    Private m_paramSQLServer As String = ""
    Private m_paramSQLFailServer As String = ""
    Private m_paramReg1 As String = ""
    Private m_paramReg2 As String = ""
    ''' <summary>
    ''' RtypeNull means no trace of that kind was requested; /T switches set the others.
    ''' </summary>
    Private m_TraceJob As ZendaTec.RequestTrace.RequestTypes = ZendaTec.RequestTrace.RequestTypes.RtypeNull
    Private m_TraceIOServices As ZendaTec.RequestTrace.RequestTypes = ZendaTec.RequestTrace.RequestTypes.RtypeNull
    Private m_TraceJrnlServices As ZendaTec.RequestTrace.RequestTypes = ZendaTec.RequestTrace.RequestTypes.RtypeNull
    Private m_TraceStatusServices As ZendaTec.RequestTrace.RequestTypes = ZendaTec.RequestTrace.RequestTypes.RtypeNull
    Private m_TraceIOJob As ZendaTec.RequestTrace.RequestTypes = ZendaTec.RequestTrace.RequestTypes.RtypeNull
    Private m_TraceJrnlJob As ZendaTec.RequestTrace.RequestTypes = ZendaTec.RequestTrace.RequestTypes.RtypeNull
    Private m_TraceMemory As Boolean
    Private m_TraceJrnlSkipped As Boolean
    Private m_TraceImmed As Boolean
    Private m_TraceDetails As Boolean

    Private Const SEM_FAILCRITICALERRORS As Integer = &H1
    Private Const SEM_NOOPENFILEERRORBOX As Integer = &H8000

    ''' <summary>
    ''' Runs start-up in order: tracing, command line, database, servers, licences, busy state and
    ''' job set. Returns True only when every step passes and SyncStatus is not ssError1. On failure
    ''' it logs events, tells the user unless /Q was given, and releases what was created.
    ''' </summary>
    Function AppInit() As Boolean
        Dim nErrProc As Integer
        Dim ErrMessage As String = ""

        ' cSPI must exist first, because every later step logs or reports through it.
        MELRADEXMsgManager4.cMELRADEX = New DorleTra.MELRADEXCommon("SureSync", DorleTra.MELRADEXCommon.ProductIds.SureSync,
            MELRADEXMsgManager4.MELRADEX_ProductVersion(), MELRADEXMsgManager4.MELRADEX_AssemblyFileVersion, False, DorleTra.MELRADEXCommon.MELRADEXProgramIds.SyncFiles)
        'MigratePro.exe can run SyncFiles64.exe.  If we detect that the SureSync64 service is not installed and MigratePro
        'is installed, then this is being run in MigratePro's sandbox.  It uses the same core tech as SureSync and expects
        'the same object model. It has a different logo and different service and product names.
        If IO.File.Exists(MELRADEXMsgManager4.AppPath & "MigratePro.exe") Then
            ' Must change product to display MigratePro names and use MigratePro's logo in message boxes.
            MELRADEXMsgManager4.cMELRADEX.ProductName = "MigratePro"
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.MigratePro
        End If

        Dim abort As Boolean

        AppInit = False

        Try
            ' bracket dumps of SPI_Trace messages and SPI_Assert stack dumps
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
            ' ExecId is not known yet, so tracing starts under the placeholder id 00000; the
            ' prefix is renamed once ExecId is read from the database.
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = MELRADEXMsgManager4.cMELRADEX.ProductTracePrefix & " 00000 SyncFiles"
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 2000)
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Wrap trace started. ", True, True)

            AppInit = False
            nErrProc = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("AppInitializeSyncFiles.AppInit", DorleTra.MELRADEXCommon.MELRADEXTraceControl.Normal)
            ' On False the rest is skipped and the failure block below runs with an empty
            ' ErrMessage, since ProcessCommandLine has already shown its errors.
            If ProcessCommandLine() = False Then Exit Try

            'SPI_Trace sets flag to disable direct execution of SPI_Trace commands within modules
            MELRADEXMsgManager4.MELRADEX_MsgToken(-387161690195978674L, True)

            ' Now make the connection to the database (existing ODBC system DSN)
            Globals.cAdoNet = New MELRADEXDBLib4.MELRADEXAdoNet(MELRADEXMsgManager4.cMELRADEX)

            Globals.cAdoNet.Register1 = m_paramReg1
            Globals.cAdoNet.Register2 = m_paramReg2
            Globals.cAdoNet.SaveConnectionInfo("", m_paramSQLFailServer, m_paramJetPath, m_paramSQLServer, m_paramSQLDB)

            Globals.cSyncDBAccess = New SyncDBLib.SyncDBAccess(MELRADEXMsgManager4.cMELRADEX, Globals.cAdoNet)
            Globals.cSyncCommon = New SyncCommonLib.SyncCommon(MELRADEXMsgManager4.cMELRADEX, False, Globals.cSyncDBAccess)

            ' Starts at -1; success at the end only requires SyncStatus to differ from ssError1.
            Globals.cSyncCommon.SyncStatus = -1

            Globals.RuleDefs = New RuleDefinitions

            ' the Hidden Form is initialized to blank and hidden
            Globals.Hidden = New HiddenForm
            Globals.Hidden.Opacity = 0
            Globals.Hidden.ShowInTaskbar = False
            Globals.Hidden.Hide()

            ' always display Warning on stop if job stopped due to broken connection
            Globals.HistX.DirAction = SyncCommonLib.SyncCommon.SyncActions.sbrokenconn
            Globals.HistX.FileAction = SyncCommonLib.SyncCommon.SyncActions.sbrokenconn

            'Open the Communication Services Set object which is a collection
            'of the application level service objects implementing Listen services.
            Globals.ServiceSet = New MELRADEXComServiceSetLib.ComServiceSet(MELRADEXMsgManager4.cMELRADEX)

            ' override the new job id with the original/generated One
            If m_paramJobId <> System.Guid.Empty Then Globals.ServiceSet.JobId = m_paramJobId

            ' Detail bits are built by OR starting from zero; each trace switch adds its bits.
            Globals.ServiceSet.LogDetailLevel = MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TraceNull

            If m_TraceJrnlSkipped Then
                Globals.ServiceSet.LogDetailLevel = Globals.ServiceSet.LogDetailLevel Or MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TraceServicesJournal
            End If
            If m_TraceMemory = True Then
                Globals.ServiceSet.LogDetailLevel = Globals.ServiceSet.LogDetailLevel Or MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TraceMemory
            End If
            If m_TraceDetails Then
                Globals.ServiceSet.LogDetailLevel = Globals.ServiceSet.LogDetailLevel Or MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TraceSvcRequestTypes _
                    Or MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TraceSvcTransReqRep Or MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TraceSvcProgressMessages _
                    Or MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TraceServicesJournal
            End If
            ' Set the detail level in case we are executed as a process
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DetailLevel = CInt(Globals.ServiceSet.LogDetailLevel)
            ''18.1.0.4233, user feedback asked for way to force trace of io for one (maybe more) file
            ' ok to request Io for only one service ... also allow immed trace request Io for all services
            If m_TraceImmed Then
                Globals.ServiceSet.TraceIOJob = m_TraceIOJob
                Globals.ServiceSet.TraceIOServices = m_TraceIOServices
                Globals.ServiceSet.TraceJrnlJob = m_TraceJrnlJob
                Globals.ServiceSet.TraceJrnlServices = m_TraceJrnlServices
            End If

            Globals.cProgress = New Progress

            ' Register this object with the progress object so the progress object can receive
            ' status requests.  For simplicity the Progress object is a singleton and
            ' interested parties subscribe to its events.

            ' Manually create the JOB TASK object to track job start and end times.
            ' The DisplayList--which tracks all the activity of the job and is in charge
            ' of status reporting to connected views as well as database merging--is deactivated
            ' until the job config info has been read from the database.

            If Len(m_paramMonitor) > 0 Then
                Globals.cProgress.InitializeJob(m_paramMonitor, MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stMonitor)
            ElseIf System.String.IsNullOrEmpty(m_paramSchedule) = False Then
                Globals.cProgress.InitializeJob(m_paramSchedule, MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stSchedule)
            Else
                Globals.cProgress.InitializeJob(m_paramRelation, MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stRelation)
            End If
            ' Only a dry run (/XP) sets this; preview-invokes-run does not.
            If Globals.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.smDryRun Then
                Globals.cProgress.WaitingForPreview = True
            End If

            Dim paramRetPath As String = ""
            Dim SyncUtil As New SyncUtilLib.MELRADEXSyncUtil(MELRADEXMsgManager4.cMELRADEX)
            Dim nStatus As Integer = SyncUtil.ValidateDB(paramRetPath, m_paramJetPath, m_paramSQLServer, m_paramSQLFailServer, m_paramSQLDB,
                m_paramReg1, m_paramReg2, "", 0, SyncUtilLib.MELRADEXSyncUtil.PromptOptions.poInvalidDBNoPrompt)
            ' Disposed before the status test so it is released on both paths.
            SyncUtil.Dispose()
            ' Any nonzero status fails the start. For example, status 3 appends "Error=3, " and
            ' paramRetPath after message 2827.
            If nStatus Then
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                ErrMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(2827) & "Error={1}, {2}", MELRADEXMsgManager4.cMELRADEX.ProductName, nStatus, paramRetPath)
                Exit Try
            End If

            Globals.ServiceSet.MinTimeOutForRequest = Globals.cSyncDBAccess.ControlValueGet("SPIAgent_MinTimeOut", 0)

            ' read in config parameters, load db file into arrays
            Globals.cProgress.SaveDBInfo()
            Globals.LoadDBTables()
            ' The second argument is the value used when the control value is not set, so a
            ' missing row leaves the current global in effect.
            Globals.AdjTime = Globals.cSyncDBAccess.ControlValueGet("1HrDifferential", Globals.AdjTime)

            Globals.cSyncCommon.LogEventFilter = Globals.cSyncDBAccess.ControlValueGet("JobLogLevel", 10)
            Globals.cSyncCommon.NTLogLevel = Globals.cSyncDBAccess.ControlValueGet("NTLogLevel", 70)
            Globals.MaxPerformanceWarns = Globals.cSyncDBAccess.ControlValueGet("MaxPerformanceWarns", Globals.MaxPerformanceWarns)
            Globals.PerfLimitBytesSec = Globals.cSyncDBAccess.ControlValueGet("PerfLimitBytesSec", Globals.PerfLimitBytesSec)
            Globals.g_MinTimeToReportPathLoss = Globals.cSyncDBAccess.ControlValueGet("MinTimeToReportPathLoss", Globals.g_MinTimeToReportPathLoss)
            Dim TraceFolder As String
            TraceFolder = Globals.cSyncDBAccess.ControlValueGet("TraceFolder", MELRADEXMsgManager4.cMELRADEX.SharedDataFolderForProductVersion & "Traces\")
            ' The trace folder moves to TraceFolder when none is set, when it is the bare root
            ' "\", or when /P was not given and it differs. A valid /P folder is kept; an invalid
            ' /P left the folder empty, so it is replaced here too.
            If Len(MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder) = 0 OrElse
              (m_LogFolderParam = False AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder <> TraceFolder) OrElse
              MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder = "\" Then
                ' An open log is stopped and restarted so later output goes to the new folder; the
                ' inserted message records the folder it left.
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsOpen Then
                    Dim priorLogFolder As String = MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder = TraceFolder
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Trace restarted because location changed from path=" & priorLogFolder, True, True)
                Else
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder = TraceFolder
                End If
            End If

            Globals.cSyncCommon.SyncOptionsGet()

            'This is a copy of the InitializeRun stuff
            If m_TraceImmed Then
                If m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeWrap Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                ElseIf m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                End If
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Immediate trace start requested. ", True, True)
            End If
            ' Only when no /T switch chose a job trace do the FileSyncTrace and TraceWrap control
            ' values pick one. This runs after the immediate-start block above, so a trace chosen
            ' here is not started there, but it does drive the dump and the LogStop test below.
            If m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeNull Then
                Dim FileSyncTrace As Boolean = False
                FileSyncTrace = Globals.cSyncDBAccess.ControlValueGet("FileSyncTrace", FileSyncTrace)
                If FileSyncTrace Then
                    Dim TraceWrap As Boolean = False
                    TraceWrap = Globals.cSyncDBAccess.ControlValueGet("TraceWrap", TraceWrap)
                    If TraceWrap Then
                        m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeWrap
                    Else
                        m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                    End If
                End If
            End If

            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Command line: " & Command(), True, True)
            If Globals.cAdoNet.IsJet Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Jet Database with JetPath=" & Globals.cAdoNet.JetPath, True, True)
            Else
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("SQL Database with SQLDBName=" & Globals.cAdoNet.SQLDBName _
                    & ", SQLServerName=" & Globals.cAdoNet.SQLServerName _
                    & ", IsSqlServer2005=" & Globals.cAdoNet.IsSqlServer2005, True, True)
            End If

            'Open the Server Set object which will be a collection
            'of Server objects implementing basic server properties
            'and Volume objects representing the volumes for each server
            ' Use the database mode to set the xxxServiceSet.LocalServerId read from the control table
            ' prior to calling ServerSet.InitializeFromDatabase()
            Globals.ServerSet = New QuaroTo.MELRADEXServerSet(MELRADEXMsgManager4.cMELRADEX, Globals.ServiceSet, Globals.cAdoNet)

            ' Must run before SetLocalStatusService and the LocalServer test, which need the local
            ' server read from the database.
            Globals.ServerSet.InitializeFromDatabase()
            ' Set Local Status Service now after we know the LocalServerId
            Globals.cProgress.SetLocalStatusService()

            ' The SyncDBLib and the SyncObjSecurityLib objects do not remember the LocalAgent object, hence
            ' the following line.
            Globals.cSyncCommon.LocalAgent = Globals.ServiceSet.LocalServiceItem

            ' MakeJobBusy uses LocalServer.ServerId, so a machine missing from the server set
            ' fails here, showing its display name.
            If Globals.ServerSet.LocalServer Is Nothing Then
                Throw New ApplicationException(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(6663), DorleTra.MachineName.LocalMachine.DisplayName))
            End If

            'Runs a whole license audit on all installed SPI product licenses. Get # of SPI servers and seats for SyncFiles
            ' The cSPILic keeps the results as internal properties for later use.
            Globals.cSyncLicense = New SyncLicenseLib.SyncLicense(MELRADEXMsgManager4.cMELRADEX, Globals.cSyncCommon, Globals.ServiceSet, Globals.ServerSet, Nothing)
            Globals.cSyncLicense.LoadLicenses(Globals.cAdoNet.JetPath, Globals.cAdoNet.SQLServerName, Globals.cAdoNet.SQLFailoverPartner, Globals.cAdoNet.SQLDBName, Globals.cAdoNet.Register1, Globals.cAdoNet.Register2)

            ' Update th JOB xref and start a JOB INIT task

            Globals.cProgress.StartInitTask(MELRADEXMsgManager4.MELRADEX_Msg(658), True, True)

            'interface to the COM+ queue service
            ' Enable computer-level Queuing Features
            GC.AddMemoryPressure(40 * 1024 * 1024)   ' tell garbage collector that we are using a lot of memory
            Globals.cQueueMgr = New SyncQMgrLib.TaskQueueManager(MELRADEXMsgManager4.cMELRADEX, Globals.ServiceSet, True)

            ' should we do delta processing or not? if installation/machine specific option is not turned off
            'defined by DB control value DeltaOption
            Globals.DeltaOption = UCase(Globals.cSyncDBAccess.ControlValueGet("DeltaOption", "Y"))
            ' defaults to 1MB unless the MinFileSizeForDelta control value is set in the DB
            Globals.MinFileSizeForDelta = Globals.cSyncDBAccess.ControlValueGet("MinFileSizeForDelta", 1048576)

            ' Become busy or fail the JOB if not allowed
            ' read in all previous history for the job
            Globals.cSyncCommon.ExecId = Globals.GetNewControlNum("ExecId", 1)
            ' We want this name to be the same as the Service Set's JobDisplayId
            Globals.ServiceSet.JobDisplayId = String.Format(MELRADEXMsgManager4.cMELRADEX.ProductTracePrefix & " {0:00000}", Globals.cSyncCommon.ExecId)
            ' ExecId is only known now, so the trace prefix changes from the placeholder to the
            ' real id. Example: ExecId 42 gives JobDisplayId "<trace prefix> 00042" and the prefix
            ' "<trace prefix> 00042 SyncFiles".
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFileNamePrefix = Globals.ServiceSet.JobDisplayId & " SyncFiles"
            ' dump the tracewrap entries collected after the Init routine, 
            ' because of the limit in the size of the cSPILog.LogBuffer
            If m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DumpWrapTrace(True)

            ' Initialize the Trace flags for service start fro scheduled jobs
            Globals.ServiceSet.LogDetailLevel = Globals.ServiceSet.LogDetailLevel Or MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DetailLevel
            If m_TraceMemory = True Then
                Globals.ServiceSet.LogDetailLevel = Globals.ServiceSet.LogDetailLevel Or MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TraceMemory
            End If
            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DetailLevel = CInt(Globals.ServiceSet.LogDetailLevel)

            ' Copied whether or not /TN was given; this is the only place TraceStatusServices is
            ' set.
            Globals.ServiceSet.TraceIOJob = m_TraceIOJob
            Globals.ServiceSet.TraceIOServices = m_TraceIOServices
            Globals.ServiceSet.TraceJrnlJob = m_TraceJrnlJob
            Globals.ServiceSet.TraceJrnlServices = m_TraceJrnlServices
            Globals.ServiceSet.TraceStatusServices = m_TraceStatusServices

            ' Connect to self to transfer trace settings
            Dim connectException As DorleTra.MELRADEXException = Nothing
            ' Connecting to this process's own service carries the trace settings above, so they
            ' must be set first.
            If Globals.ServiceSet.LocalServiceItem.FileIOConnectToService(connectException) = False Then _
                Throw connectException

            ' query the data base to set values for RelationRootsRow, ScheduleRow object instances
            ' and determine job security while testing whether the JOB can become busy
            ' on retries: again, jobs with non-null ScheduleID fields are premature.
            Dim RelationRootsRow As RelationRootsRow = Nothing
            Dim ScheduleRow As SchedulesRow = Nothing
            ' On False ErrMessage holds the reason, and the failure block below reports it.
            If MakeJobBusy(RelationRootsRow, ScheduleRow, ErrMessage) = False Then Exit Try

            ' Archive history from DB into local ramfile unless pending webEvent status
            '  resume flag=yes or no export occurred
            ' actually the job entry and end entries are added to the persistant Ramfile at run end.
            ' SyncMain will save the entire HISTORYPATH periodically as needed before SyncApp BusyMsg.
            Globals.SaveHistoryTables(False, True, 0)

            ' Update the Relation: ScheduleId is set if the parent is a schedule JOB
            If Globals.cSyncCommon.ScheduleId > 0 Then
                ' Progress to update Parent Status, start a concurrent JobTask DB update 
                ' Send new Relation-type job to syncdb
                Globals.cProgress.SendRecScheduleChanged(ScheduleRow)
            Else
                Globals.cProgress.SendRecRelationChanged(RelationRootsRow)
            End If

            ' determine if status update timer is needed and send out first status update
            Globals.cProgress.CheckIfStatusTimerIsNeeded()
            ' Send STATUS: write to disk and if festatus object, to SyncDB
            ' Emitting STATUS to the service root will force the local status service
            ' to send status report to suresync.exe if active.
            Globals.cProgress.SendStatus()

            ' Update the JOB xref and complete the JOB INIT task
            ' Check to see if total relation initialization took too long and issue alert if necessary
            Globals.cProgress.StartInitTask(MELRADEXMsgManager4.MELRADEX_Msg(658), True, True)

            ' Initialize an object of class SyncDirObj for each directory defined in the relation
            ' which is linked to the directory tree created by the service GetFlatNode() object methods.
            Globals.cSyncWatch = New SyncWatch

            ' Explicit function call creates the first instance of this object only
            Globals.JobSet = New JobItemsSet
            ' populate it from JobDefinitions table is a schedule or Relations table is a relation
            Dim bSaveExecId As Boolean
            ' Only relations pass the lock stream from MakeJobBusy; schedules and watch jobs pass
            ' Nothing.
            If Globals.SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stRelation Then
                ' For standalone relations (stRelations), the relation's lock stream is passed in
                If Globals.JobSet.InitializeRelSet(Globals.StandAloneRelId, True, bSaveExecId, m_LockStream) = False Then
                    ErrMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4693), Globals.SyncObjTypeName)
                    Exit Try
                End If
            ElseIf Globals.JobSet.InitializeRelSet(Globals.cSyncCommon.ScheduleId, _
                    Globals.SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stMonitor, _
                    bSaveExecId, Nothing) = False Then
                ' A FileStream object is not passed in for schedules and monitors
                ErrMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4693), Globals.SyncObjTypeName)
                Exit Try
            End If
            Globals.SaveHistoryTables(False, True, 0)

            ' Now make sure we have the license needed to run a monitor job.
            If Globals.SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stMonitor AndAlso _
                MELRADEXMsgManager4.cMELRADEX.ProductCategory <> DorleTra.MELRADEXCommon.ProductCategories.Services Then
                ' watch job requires a FSW public or premium license
                Dim licSummary As MELRADEXLicenseLib4.MELRADEXLicense.MELRADEX_LicenseSummary
                licSummary = Globals.cSyncLicense.cMELRADEXLicense.LicenseSummary( _
                  DorleTra.MELRADEXCommon.ProductIds.FileSystemWatcher)
                If licSummary.Servers + licSummary.Workstations = 0 Then
                    ErrMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4694), Globals.SyncObjTypeName) _
                        & MELRADEXMsgManager4.MELRADEX_Msg(4695)
                    Exit Try
                End If
                licSummary = Nothing
            End If

            ' Set the JobXref's appropriate flag to start immediate traces...the task is already executing
            ' Start the Immediate request tracing trace if requested and not canceling job
            ' This will start tracing for processing the config file
            If bSaveExecId = False AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsOpen = False _
                AndAlso m_TraceJob <> ZendaTec.RequestTrace.RequestTypes.RtypeWrap Then
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()
            End If

            ' determine if status update timer is needed 
            Globals.cProgress.CheckIfStatusTimerIsNeeded()
            ' SyncWatch should have been cancelled by JobSet object if connection could not be made.
            If Globals.IsJobCanceling(SyncCommonLib.SyncCommon.SyncStsTypes.ssCancel) Then
                ErrMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5662), Globals.SyncObjTypeName)
                Exit Try
            End If
            ' ReDim takes the upper bound, so MaxPaths = 3 gives four entries, indexes 0 to 3.
            ReDim Globals.Hist(Globals.JobSet.MaxPaths())
            ReDim Globals.Destinations(Globals.JobSet.MaxPaths())

            ' If status does not show an error, then the job is ready to start
            If Globals.cSyncCommon.SyncStatus <> SyncCommonLib.SyncCommon.SyncStsTypes.ssError1 Then
                'success!!
                AppInit = True
            End If

        Catch ex As Exception
            ' The exception flag is set in the error trap of the SPI_RoutinePop function
            ' No assert dump file is created.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            ' Pending wrap messages are written only when logging is active but no log file is
            ' open.
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive = True AndAlso MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsOpen = False Then
                ' dump pending wrap msgs
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DumpWrapTrace(True)
            End If
        End Try

        If abort Then
            AppInit = False
        Else
            Try
                'See also the function SyncFiles.SyncCloseJob(), which performs the same
                'steps as the code block under here

                ' reply to the waiting suresync.exe process with the failure status
                ' report the error into the event log
                If IsNothing(Globals.cSyncDBAccess) = False Then
                    Globals.SaveHistoryTables(False, True, 0)
                End If

                If AppInit = False Then

                    ' cProgress is Nothing when start-up failed before it was created, for example
                    ' on a command-line error.
                    If Globals.cProgress IsNot Nothing Then
                        Globals.cProgress.SetLocalStatusService()
                    End If
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("SyncFiles failed to initialize. ", True, True)

                    ' Without a JobSet there is no job to cancel, so only the warning event is
                    ' written; dry runs use their own message.
                    If Globals.JobSet Is Nothing Then
                        If Globals.cSyncCommon IsNot Nothing Then Globals.cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.ssError1
                        If Globals.cProgress IsNot Nothing Then
                            ' Log NT event for starting Relation/Schedule/Monitor
                            If Globals.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.smDryRun Then
                                Globals.cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.Warning,
                                    DorleTra.MELRADEXCommon.EventCategory.JobStart,
                                    String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4696) _
                                    & MELRADEXMsgManager4.MELRADEX_Msg(4697),
                                    Globals.cProgress.JobName,
                                    Environment.UserDomainName & "\" & Environment.UserName,
                                    DorleTra.MachineName.LocalMachine.ComputerName,
                                    CStr(MELRADEXEnumLib.WinAPIs.GetCurrentProcessId()),
                                    MELRADEXMsgManager4.MELRADEX_ProductVersion() & "." & FileVersionInfo.GetVersionInfo( _
                                    Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart),
                                    #12/30/1899#, "", True, "", False, 0L, 0.0, -1, False, True, -1, -1, 0, "",
                                    MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.None)
                            Else
                                Globals.cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.Warning,
                                    DorleTra.MELRADEXCommon.EventCategory.JobStart,
                                    String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4698) _
                                    & MELRADEXMsgManager4.MELRADEX_Msg(4699),
                                    Globals.SyncObjTypeName,
                                    Globals.cProgress.JobName,
                                    Environment.UserDomainName & "\" & Environment.UserName,
                                    DorleTra.MachineName.LocalMachine.ComputerName,
                                    CStr(MELRADEXEnumLib.WinAPIs.GetCurrentProcessId()),
                                    MELRADEXMsgManager4.MELRADEX_ProductVersion() & "." & FileVersionInfo.GetVersionInfo( _
                                    Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart),
                                    #12/30/1899#, "", True, "", False, 0L, 0.0, -1, False, True, -1, -1, 0, "",
                                    MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.None)
                            End If
                        End If

                    Else
                        ' With a JobSet, the cancel goes through SyncWatch with the error status.
                        Globals.cSyncWatch.CancelJob(SyncCommonLib.SyncCommon.SyncStsTypes.ssError1)
                    End If

                    ' CloseRamFile apparently sends the final ExitCode message
                    ' send final progress messages

                    ' Job or schedule job
                    If Globals.cProgress IsNot Nothing Then
                        ' An empty ErrMessage means no step set a message, as after an exception;
                        ' then only the completion is recorded.
                        If Len(ErrMessage) > 0 Then
                            ' failed status in history entry
                            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                            ' Log NT event for EndOfJob
                            Globals.cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.Error,
                                DorleTra.MELRADEXCommon.EventCategory.JobRun, ErrMessage,
                                #12/30/1899#, "", False, "", False, 0L, 0.0, -1, False, False, -1, -1, 0, "",
                                MELRADEXEnumLib.MFTEnums.AlertFilter_FilterTypes.JobErrors)
                            Globals.cProgress.JobCompleted(#12/30/1899#, ErrMessage)
                            ' The message box appears only when /Q was not given.
                            If MELRADEXMsgManager4.cMELRADEX.NoUserInterface = False Then
                                MELRADEXMsgManager4.cMELRADEX.MELRADEXMsgBox(ErrMessage, MsgBoxStyle.Exclamation, "", MsgBoxResult.Cancel)
                            End If
                        Else
                            Globals.cProgress.JobCompleted(#12/30/1899#, "")
                        End If

                        If Not Globals.JobSet Is Nothing Then
                            Try
                                ' this also sets cancel completed to complete States for the JobSet'ed JOB.
                                ' reply to suresync.exe prior to releasing NT mutex.
                                ' it needed to be done before any json msgs get sent by task destructors.
                                SyncFiles.SyncCloseJob()
                            Catch ex As Exception
                                MELRADEXMsgManager4.cMELRADEX.MELRADEX_DebugNotify(ex, "", MsgBoxStyle.Critical)
                            End Try
                        Else
                            ' set the terminate flag
                            MELRADEXMsgManager4.cMELRADEX.MELRADEX_TerminateProgram = True

                            ' If we failed to laod more than xref values 
                            If Globals.cQueueMgr Is Nothing = False Then
                                Globals.cQueueMgr.Dispose()
                                Globals.cQueueMgr = Nothing
                            End If
                            If IsNothing(Globals.ServiceSet) = False Then
                                Globals.ServiceSet.Dispose()
                                Globals.ServiceSet = Nothing
                            End If

                            If IsNothing(Globals.ServerSet) = False Then
                                'clean up the network connects
                                For Each MELRADEXServerItem As QuaroTo.MELRADEXServerItem In Globals.ServerSet.Servers
                                    If IsNothing(MELRADEXServerItem.Volumes) = False Then
                                        ' Each server's volume set is disposed before the
                                        ' ServerSet itself.
                                        CType(MELRADEXServerItem.Volumes, VolumeSet).Dispose()
                                    End If
                                    MELRADEXServerItem = Nothing
                                Next

                                Globals.ServerSet.Dispose()
                                Globals.ServerSet = Nothing
                            End If

                            If IsNothing(Globals.cAdoNet) = False Then
                                Globals.cAdoNet.CloseDB(False)
                                Globals.cAdoNet = Nothing
                            End If
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogStop()

                        End If
                    End If

                Else
                    ' Job successful..connect to Service Object and when ready report busy state
                    ' and seed the monitor events into the queue
                    ' do a final merge to xsync.db
                    ' the end of run progress messages are dispatched at the end of the module and at application shutdown
                    ' the status object is still active at app termination. The app needs to send another progress msg.
                End If

            Catch ex As Exception
                MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
            Finally
                ' Pairs with the push near the start of the first Try so the routine stack stays
                ' balanced.
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(nErrProc)

            End Try

        End If

    End Function

    ''' <summary>
    ''' Parses Command() into the m_param fields and globals. Problems are collected into one
    ''' message and shown together. Returns False on any problem and on /?, which only shows help.
    ''' </summary>
    Private Function ProcessCommandLine() As Boolean
        Dim nErrProc As Integer
        Dim sCommand As String
        Dim sParam As String
        Dim TempSParam As String
        Dim sSwitch As String
        Dim TempSSwitch As String
        Dim objErrMsg As New StringBuilder(512)

        Try
            'Automatically inserted entry tracking code

            nErrProc = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("AppInitializeSyncFiles.ProcessCommandLine", DorleTra.MELRADEXCommon.MELRADEXTraceControl.Normal)

            sCommand = Command()

            ' The default mode is set before parsing so that /X can change it.
            Globals.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.smRun

            Do While Len(sCommand) <> 0
                ' Tokens are split at spaces. The first two characters, upper-cased, are the
                ' switch, and the rest of the token is its parameter. Example: "/tw" gives switch
                ' "/T" and parameter "w"; "/RDaily" gives "/R" and "Daily".
                TempSSwitch = MELRADEXMsgManager4.cMELRADEX.MELRADEX_ParseDelimitedString(sCommand, " ")
                sSwitch = Trim(TempSSwitch)

                ' Consecutive spaces give empty tokens, which are skipped.
                If Len(sSwitch) = 0 Then GoTo NextSwitch

                TempSSwitch = Left(sSwitch, 2)
                TempSSwitch = TempSSwitch.ToUpperInvariant()


                If Len(sSwitch) > 2 Then
                    TempSParam = Mid$(sSwitch, 3)
                    sParam = Trim(MELRADEXMsgManager4.cMELRADEX.MELRADEX_ParseDelimitedString(TempSParam, " "))
                Else
                    sParam = ""
                End If

                Select Case TempSSwitch
                    Case "/?"
                        MELRADEXMsgManager4.cMELRADEX.NoUserInterface = False

                        ' IsMsg need this block for online help msgs
                        objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2810), MELRADEXMsgManager4.cMELRADEX.MELRADEX_ProgramName)
                        objErrMsg.Append(vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2831))
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2811))
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2812))
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2813))
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2814))
                        objErrMsg.Append(vbCrLf)
                        objErrMsg.Append(vbCrLf)
                        objErrMsg.Append("/?" & vbTab & MELRADEXMsgManager4.MELRADEX_Msg(2815) & vbCrLf)
                        objErrMsg.Append(vbTab & MELRADEXMsgManager4.MELRADEX_Msg(3425) & vbCrLf)
                        objErrMsg.Append("/Q" & vbTab & MELRADEXMsgManager4.MELRADEX_Msg(3491) & vbCrLf)
                        objErrMsg.Append("/T" & vbTab & MELRADEXMsgManager4.MELRADEX_Msg(3426) & vbCrLf)
                        objErrMsg.Append("/TA" & vbTab & "Trace all communication services for Job Package. " & vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(5663))
                        objErrMsg.Append(vbTab & MELRADEXMsgManager4.MELRADEX_Msg(2822))
                        objErrMsg.Append(vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2829) & vbCrLf)
                        objErrMsg.Append(vbTab & MELRADEXMsgManager4.MELRADEX_Msg(3430) & vbCrLf)
                        objErrMsg.Append(vbTab & MELRADEXMsgManager4.MELRADEX_Msg(3431) & vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2830) & vbCrLf)
                        objErrMsg.Append(vbTab & MELRADEXMsgManager4.MELRADEX_Msg(3431) & vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(4445) & vbCrLf)
                        objErrMsg.Append(vbTab & MELRADEXMsgManager4.MELRADEX_Msg(2837) & vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(6318) & vbCrLf)
                        objErrMsg.Append(vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(4700) & vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(3558) & vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(4701) & vbCrLf)
                        objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(6130) & vbCrLf)
                        objErrMsg.Append(vbCrLf)

                        MELRADEXMsgManager4.cMELRADEX.MELRADEXMsgBox(objErrMsg.ToString, MsgBoxStyle.OkOnly, "", MsgBoxResult.Cancel)
                        ' Leaves with the default False, so the job is not started after the help
                        ' is shown.
                        Exit Try
                    Case "/Q"
                        ' /Q and /F take no parameter; anything after them is reported as an
                        ' error.
                        If Len(sParam) = 0 Then
                            MELRADEXMsgManager4.cMELRADEX.NoUserInterface = True
                        Else
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2825), TempSSwitch, sParam)
                            objErrMsg.Append(vbCrLf)
                        End If

                    Case "/F"
                        'SyncFiles always refreshed Access by Filepath tree, Default=Yes_only
                        If Len(sParam) = 0 Then
                            Globals.optForceFullScan = True
                        ElseIf Len(sParam) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2825), TempSSwitch, sParam)
                            objErrMsg.Append(vbCrLf)
                        End If

                    Case "/T"
                        ' Upper-cased so that "/tjw" and "/TJW" reach the same case.
                        Dim traceParam As String = sParam.ToUpperInvariant()

                        Select Case traceParam
                            ' A bare /T means an immediate job trace; the W variants choose a wrap
                            ' trace instead.
                            Case ""
                                m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                            Case "W"
                                m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeWrap
                            Case "D"
                                m_TraceDetails = True
                            Case "J"
                                m_TraceJrnlJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed  'services also
                                m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                            Case "JW"
                                m_TraceJrnlJob = ZendaTec.RequestTrace.RequestTypes.RtypeWrap   'services also
                            Case "JK"
                                m_TraceJrnlSkipped = True
                            Case "JS"
                                m_TraceJrnlServices = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                            Case "JSW"
                                m_TraceJrnlServices = ZendaTec.RequestTrace.RequestTypes.RtypeWrap
                            Case "SS"
                                m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                            Case "SSW"
                                m_TraceStatusServices = ZendaTec.RequestTrace.RequestTypes.RtypeWrap
                            Case "I"
                                m_TraceIOJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed  'services also
                                m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                            Case "IW"
                                m_TraceIOJob = ZendaTec.RequestTrace.RequestTypes.RtypeWrap  'services also
                            Case "IS"
                                m_TraceIOServices = ZendaTec.RequestTrace.RequestTypes.RtypeImmed  'job also
                            Case "ISW"
                                m_TraceIOServices = ZendaTec.RequestTrace.RequestTypes.RtypeWrap  'job also
                            Case "A"
                                m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                                m_TraceJrnlJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                                m_TraceIOJob = ZendaTec.RequestTrace.RequestTypes.RtypeImmed
                            Case "AW"
                                m_TraceJob = ZendaTec.RequestTrace.RequestTypes.RtypeWrap
                                m_TraceJrnlJob = ZendaTec.RequestTrace.RequestTypes.RtypeWrap
                                m_TraceIOJob = ZendaTec.RequestTrace.RequestTypes.RtypeWrap
                            Case "M"
                                'For this to work, SPITrace must be set by Launch Service to trace all services
                                m_TraceMemory = True
                                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                            Case "N"
                                ' /TN makes AppInit push the I/O and journal trace settings to
                                ' ServiceSet early and restart the log in the /T mode at once.
                                m_TraceImmed = True
                            Case Else
                                objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2825), TempSSwitch, sParam)
                                objErrMsg.Append(vbCrLf)
                        End Select

                    Case "/P"
                        ' override the suresync.ini definition of log folder
                        m_LogFolderParam = True
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder = sParam
                        ' A missing folder is reported and the log folder emptied; AppInit then
                        ' replaces the empty folder with TraceFolder.
                        If Directory.Exists(MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder) = False Then
                            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                            MELRADEXMsgManager4.cMELRADEX.MELRADEX_DebugNotify(
                                String.Format(MELRADEXMsgManager4.MELRADEX_Msg(3706), sParam) & vbCrLf _
                                , MsgBoxStyle.Information, True)
                            ' empty string log folder signals wrap msg file to use My Documents intead
                            MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogFolder = ""
                        End If

                    Case "/J"
                        ' /J and /D exclude each other; a repeat of either, or one after the
                        ' other, is an error. /D also needs a name.
                        If Len(m_paramJetPath) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        ElseIf Len(m_paramSQLDB) > 0 Then
                            objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2839) & vbCrLf)
                        Else
                            m_paramJetPath = sParam
                        End If

                    Case "/D"
                        If Len(m_paramSQLDB) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        ElseIf Len(m_paramJetPath) > 0 Then
                            objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2839) & vbCrLf)
                        Else
                            If Len(sParam) = 0 Then
                                objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(2840) & vbCrLf)
                            Else
                                m_paramSQLDB = sParam
                            End If
                        End If

                    Case "/I"
                        If Len(m_paramSQLServer) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        Else
                            m_paramSQLServer = sParam
                        End If

                    Case "/H" 'Always SQLServer Option
                        If Len(m_paramSQLFailServer) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        Else
                            m_paramSQLFailServer = sParam
                        End If

                    Case "/R"
                        ' Only one of /R, /S and /M may be given, and each only once.
                        If Len(m_paramRelation) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        ElseIf (Len(m_paramSchedule) > 0) Or (Len(m_paramMonitor) > 0) Then
                            objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(3352) & vbCrLf)
                        Else
                            m_paramRelation = sParam
                        End If

                    Case "/S"
                        If Len(m_paramSchedule) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        ElseIf (Len(m_paramRelation) > 0) Or (Len(m_paramMonitor) > 0) Then
                            objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(3352) & vbCrLf)
                        Else
                            m_paramSchedule = sParam
                        End If

                    Case "/M"
                        If Len(m_paramMonitor) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        ElseIf (Len(m_paramRelation) > 0) Or (Len(m_paramSchedule) > 0) Then
                            objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(3352) & vbCrLf)
                        Else
                            m_paramMonitor = sParam
                        End If

                    Case "/C"
                        If Len(Globals.ClientComputer) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        Else
                            Globals.ClientComputer = sParam
                        End If

                    Case "/U"
                        If Len(Globals.UserId) > 0 Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        Else
                            Globals.UserId = sParam
                        End If

                    Case "/X"
                        'New for SPIAgent
                        If Len(sParam) > 1 AndAlso sParam.Substring(0, 1).ToUpperInvariant() = "P" Then
                            Try
                                Globals.g_PreviewJobId = New Guid(sParam.Substring(1))
                                Globals.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.smDryRun
                            Catch ex As Exception
                                objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(4702), sParam)
                                objErrMsg.Append(vbCrLf)
                            End Try
                        ElseIf sParam.ToUpperInvariant() = "T" Then
                            Globals.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.smPreviewInvokesRun
                        Else
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2841), sSwitch)
                            objErrMsg.Append(vbCrLf)
                        End If

                    ' Accepted and ignored so that they do not reach the unknown-switch error.
                    Case "/2", "/3", "/4"
                        'Reserved for SyncFiles, SyncDB, SyncQMgrApp,

                    Case "/6"
                        ' The job id may be given once; a value Guid cannot parse is reported
                        ' rather than thrown.
                        If m_paramJobId <> System.Guid.Empty Then
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2838), TempSSwitch)
                            objErrMsg.Append(vbCrLf)
                        Else
                            Try
                                m_paramJobId = New Guid(sParam)
                            Catch ex As Exception
                                objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(4703), sParam)
                                objErrMsg.Append(vbCrLf)
                            End Try
                        End If

                    Case "/Z"
                        Try
                            ' An unknown culture name throws and is reported. On success only this
                            ' thread's UI culture changes.
                            Dim nCulture As New Globalization.CultureInfo(sParam)
                            Threading.Thread.CurrentThread.CurrentUICulture = nCulture
                        Catch ex As Exception
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2865), sParam)
                            objErrMsg.Append(DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex))
                        End Try

                    Case "/B"
                        Try
                            Dim nBackupId As Integer = Integer.Parse(sParam)
                            ' Only the three listed backup types are accepted; a non-integer
                            ' parameter is reported by the Catch.
                            Select Case nBackupId
                                Case DorleTra.MELRADEXCommon.BackupTypes.Original,
                                     DorleTra.MELRADEXCommon.BackupTypes.Recommended,
                                     DorleTra.MELRADEXCommon.BackupTypes.Stronger
                                    ' overriding restore's begin transaction's 'with RestrictionPath' option
                                    Globals.OverrideSQLBkupType = nBackupId
                                Case Else
                                    objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(6131), sParam)
                            End Select
                        Catch ex As Exception
                            objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(6132), sParam)
                            objErrMsg.Append(DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex))
                        End Try

                    Case "/$"
                        ' A parameter starting with "*" is kept as given; any other is passed
                        ' through TranslateTo with 1 here and 2 for /#.
                        If sParam.StartsWith("*") Then
                            m_paramReg1 = sParam
                        Else
                            m_paramReg1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(sParam, 1)
                        End If

                    Case "/#"
                        If sParam.StartsWith("*") Then
                            m_paramReg2 = sParam
                        Else
                            m_paramReg2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(sParam, 2)
                        End If

                    Case Else
                        objErrMsg.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(2841), sSwitch)
                        objErrMsg.Append(vbCrLf)

                End Select

NextSwitch:
            Loop

            'Check and compare set of MUST SPECIFY switches
            If Len(m_paramRelation) = 0 AndAlso Len(m_paramSchedule) = 0 _
             AndAlso Len(m_paramMonitor) = 0 Then
                objErrMsg.Append(MELRADEXMsgManager4.MELRADEX_Msg(3354) _
                 & MELRADEXMsgManager4.MELRADEX_Msg(3355) & vbCrLf)
            End If

            ' Any collected error ends parsing with False, and AppInit then stops before
            ' connecting to the database.
            If objErrMsg.Length > 0 Then
                ' Set globals for shutdown
                Err.Clear()
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_DebugNotify(objErrMsg.ToString, MsgBoxStyle.Critical, True)
                ' Allow the initialization process to get to End Function
                Exit Try
            Else

                'Set global defaults for missing parameters
                Globals.ServerComputer = DorleTra.MachineName.LocalMachine.ComputerName
                If Len(Globals.ClientComputer) = 0 Then _
                    Globals.ClientComputer = Globals.ServerComputer

                If Len(Globals.UserId) = 0 Then _
                    Globals.UserId = Environment.UserDomainName & "\" & Environment.UserName

                ProcessCommandLine = True

            End If

        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(nErrProc)
        End Try

    End Function

    ''' <summary>
    ''' Resolves the /R, /S or /M name to its database row, checks the user's exec right, sets the
    ''' job globals and marks the job busy. Returns False with ErrorMessage set on any failure.
    ''' RelationRootsRow is filled only for relations, and ScheduleRow only for schedules and watch
    ''' jobs.
    ''' </summary>
    Private Function MakeJobBusy(ByRef RelationRootsRow As RelationRootsRow, ByRef ScheduleRow As SchedulesRow, ByRef ErrorMessage As String) As Boolean
        Dim nErrProc As Integer
        Dim bRetry As Boolean

        Dim groups As String = ""
        Dim cSS As New SyncObjSecurityLib.SyncObjSecurity(MELRADEXMsgManager4.cMELRADEX, Globals.cSyncCommon)

        Dim enforceConstraints As Boolean
        Try
            'Automatically inserted entry tracking code
            nErrProc = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush("AppInitializeSyncFiles.MakeJobBusy", DorleTra.MELRADEXCommon.MELRADEXTraceControl.Normal)

            ' Tests whether monitor and schedule jobs can become busy not the relation

            ' at initialization: validate relation object.
            ' use the monitor object flag

            groups = cSS.GetUserGroups()

            ' Constraints are off while security records are checked and rows are read; the saved
            ' value is put back at NextJobPart.
            enforceConstraints = Globals.cSyncDBAccess.Tables.EnforceConstraints
            Globals.cSyncDBAccess.Tables.EnforceConstraints = False

            cSS.VerifySecurityRecords()

            Dim nSP As Integer

            ' at initialization: validate relation object.
            If Len(m_paramRelation) > 0 Then
                'Validate relation not schedule !!!
                'check security
                'Set JOB globals: ScheduleId=-1  JOB type=stStandAlone
                Globals.cSyncCommon.ScheduleId = -1
                Globals.SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stRelation
                ' Single quotes are doubled so a name such as O'Neil still forms a valid filter.
                ' When several rows match, only the first is used.
                Dim RelationRootsRows() As RelationRootsRow = Globals.cSyncDBAccess.Tables.RelationRoots _
                    .Select("RelationName = '" & Replace(m_paramRelation, "'", "''") & "'")

                If RelationRootsRows.Length = 0 Then
                    ' Returned instead: Can't locate standAlone relation in RelationRoots table.
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                    ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4704), m_paramRelation) _
                        & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)

                    GoTo CatchHandler
                Else
                    'Set Relation Globals: DesktopFolderId, ScheduleID
                    RelationRootsRow = RelationRootsRows(0)

                    ' relation flag: security inherited
                    Globals.SecurityInherited = ((RelationRootsRow.Flags And 2048) <> 0)
                    System.Threading.Interlocked.Add(Globals.g_EffectiveRightsReady, 1)
                    If (cSS.EffectiveRights(RelationRootsRow.DesktopFolderId, 0, RelationRootsRow.RelationId,
                                            Globals.cSyncDBAccess.Tables.Security, Globals.SecurityInherited, groups) _
                            And DorleTra.MELRADEXCommon.SyncAccessRight.exec) = 0 Then
                        ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4706), Environment.UserDomainName & "\" & Environment.UserName,
                            m_paramRelation) & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)
                        GoTo CatchHandler
                    End If

                    Globals.DesktopFolderId = RelationRootsRow.DesktopFolderId
                    ' ScheduleId 0 marks a stand-alone relation. AppInit relies on ScheduleId > 0
                    ' being false here to send a relation change rather than a schedule change.
                    Globals.cSyncCommon.ScheduleId = 0

                    Dim alertFilters As New List(Of Integer)
                    alertFilters.Add(RelationRootsRow.RelationId)
                    Globals.cSyncCommon.cAlertMessage.LoadAlertFilters(alertFilters)

                    ' Update JOB xref
                    Globals.StandAloneRelId = RelationRootsRow.RelationId

                    ' this JOB is defined as a non-Relation type set dynamically according to parameter type
                    'JOB now is defined as busy to suresync.exe or other external processes
                    ' ScheduleId does not exist.
                    ' The ScheduleRow does not have a LockFile Stream.  It may take us a while to
                    ' determine whether we need one or not.
                    Globals.ServiceSet.JobKey = Guid.NewGuid()

                    Dim cSyncBusy As New SyncCommonLib.MELRADEXSyncBusy(Globals.cSyncCommon)
                    ' The stream passed here is the one later given to JobSet.InitializeRelSet for
                    ' this relation.
                    If cSyncBusy.JobMakeBusy(RelationRootsRow,
                        -1, Globals.ServerSet.LocalServer.ServerId, Globals.ServiceSet.JobId, m_LockStream) = False Then
                        ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4707), m_paramRelation)
                        GoTo CatchHandler
                    Else
                        ' Relations skip the whole Schedules lookup and schedule lock; only the
                        ' schedule and watch paths fall through to them.
                        GoTo NextJobPart
                    End If

                End If
            ElseIf Len(m_paramMonitor) > 0 Then
                'set Global variable for monitor run
                Globals.SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stMonitor
                ' A watch job is stored as a Schedules row, so the monitor name is copied into
                ' m_paramSchedule for the lookup below. From here on both fields are filled, which
                ' is why later branches test m_paramMonitor before m_paramSchedule.
                m_paramSchedule = m_paramMonitor
                ' Dry run and preview-invokes-run are rejected for watch jobs; the throw is caught
                ' below and becomes ErrorMessage.
                If Globals.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.smDryRun Then
                    'Cannot do dry runs on a watch job
                    Throw New ApplicationException(MELRADEXMsgManager4.MELRADEX_Msg(4708))
                ElseIf Globals.SyncRunMode = SyncCommonLib.SyncCommon.SyncRunModes.smPreviewInvokesRun Then
                    Throw New ApplicationException(MELRADEXMsgManager4.MELRADEX_Msg(4709))
                End If
            Else
                Globals.SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stSchedule
            End If ' m_paramRelation > 0

            'Select Schedule object from SchedulesDataTable of SyncDBLib.DBTables
            'Set Schedule globals and validate process
            Dim dtv As DataView = Globals.cSyncDBAccess.Tables.Schedules.DefaultView
            dtv.Sort = "ScheduleName"
            ' The same quote doubling as for relations; the first row of the filtered view is
            ' taken.
            dtv.RowFilter = "ScheduleName = '" & m_paramSchedule.Replace("'", "''") & "'"

            If dtv.Count = 0 Then
                ' Returned instead: Can't locate schedulename in Schedules table
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                If Len(m_paramMonitor) > 0 Then
                    ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4710), m_paramMonitor) _
                        & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)
                Else
                    ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(3497), m_paramSchedule) _
                        & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)
                End If
                GoTo CatchHandler
            End If

            ScheduleRow = CType(dtv.Item(0).Row, SchedulesRow)

            ' dynamically set the inherit property of this new Schedule
            Globals.SecurityInherited = ((ScheduleRow.Flags And 8) <> 0)
            System.Threading.Interlocked.Add(Globals.g_EffectiveRightsReady, 1)

            'Job name key must be correct for valid schedule
            If Len(ScheduleRow.JobKey) = 0 Then ScheduleRow.JobKey = Guid.Empty.ToString()
            Globals.ServiceSet.JobKey = New Guid(ScheduleRow.JobKey)

            ' A zero key is replaced by a new Guid and written back into the row, so the row and
            ' ServiceSet.JobKey hold the same value.
            If Globals.ServiceSet.JobKey = Guid.Empty Then
                Globals.ServiceSet.JobKey = Guid.NewGuid
                ScheduleRow.JobKey = Globals.ServiceSet.JobKey.ToString
            End If

            ' The flag bits are tested in order, so when both are set only the first applies. With
            ' the first bit, the stored JobKey becomes RemoteLPStatusJobId and this run gets a
            ' fresh JobKey.
            If (ScheduleRow.Flags And 16777216) <> 0 Then
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.SureSync70
                Globals.ServiceSet.RemoteLPStatusJobId = Globals.ServiceSet.JobKey
                Globals.ServiceSet.JobKey = Guid.NewGuid()
            ElseIf (ScheduleRow.Flags And 262144) <> 0 Then
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ProductId = DorleTra.MELRADEXCommon.ProductIds.DirSync
            End If

            ' Verify that requested object type matches the object type in the database
            If Not String.IsNullOrEmpty(m_paramMonitor) Then
                If ScheduleRow.ScheduleType <> 1 Then ' monitor
                    ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4711), m_paramMonitor) & String.Format(
                        MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)
                    GoTo CatchHandler
                End If
            ElseIf Not String.IsNullOrEmpty(m_paramSchedule) Then
                If ScheduleRow.ScheduleType <> 0 Then ' schedule
                    ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4712), m_paramSchedule) _
                        & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)
                    GoTo CatchHandler
                End If
            End If

            Globals.cSyncCommon.ScheduleId = ScheduleRow.ScheduleId

            ' The schedule table is the only table which has a hidden column in SyncCommonLib.
            ' The hidden column is marked in the flags column (ScheduleRows always have Flags & 1)
            ' and always contain the same data in the DB Row and the Common Status Object variable.
            Globals.cSyncDBAccess.SetSelectCommandText(Globals.cSyncDBAccess.Tables.Schedules,
                "select * from Schedules where ScheduleId=" & Globals.cSyncCommon.ScheduleId)

            'Check security
            nSP = cSS.EffectiveRights(ScheduleRow.DesktopFolderId, ScheduleRow.ScheduleId, 0,
                Globals.cSyncDBAccess.Tables.Security, Globals.SecurityInherited, groups)

            If (nSP And DorleTra.MELRADEXCommon.SyncAccessRight.exec) = 0 Then
                ' return this specific error code to SyncFrame if executed as a process
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                If Len(m_paramMonitor) > 0 Then
                    ' & no Exec Rights on Watch %??; %??
                    ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5664), Environment.UserDomainName & "\" & Environment.UserName, m_paramMonitor) &
                        String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)
                Else
                    ' & no Exec Rights on Schedule %??; %??
                    ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(3499), Environment.UserDomainName & "\" & Environment.UserName, m_paramSchedule) &
                        String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)
                End If
                GoTo CatchHandler
            End If
            Globals.DesktopFolderId = ScheduleRow.DesktopFolderId
            Globals.cSyncCommon.ScheduleId = ScheduleRow.ScheduleId

            ' Now check if the Schedules JOB is defined as a monitor applicable for watching activity
            ' We need to define the JobDefinition table and test for ScheduleID=
            If Globals.SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stMonitor Then
                ' we need to ensure there is at least one record in table JobDefinitions table with this ScheduleID
                ' otherwise this schedules must have been tagged as a monitor job carelessly.
                If Globals.cSyncDBAccess.Tables.JobDefinitions.Where(Function(j) j.ScheduleId = Globals.cSyncCommon.ScheduleId).Select(Function(j) True).FirstOrDefault = False Then
                    ErrorMessage = MELRADEXMsgManager4.MELRADEX_Msg(576) & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4705), Globals.SyncObjTypeName)
                    GoTo CatchHandler
                End If
            End If

            ' The JobItemsSet constructor: InitializeRelSet() for Schedules
            ' Load the alternative lookup strategy to get AlertFilter records for the job per its one or more RelationIDs
            Dim dtJobDef As New DataTable
            ' The RelationId of every JobDefinitions row of this schedule feeds the alert filters,
            ' as the single RelationId does for a relation.
            Globals.cAdoNet.FillDataTable(String.Format("Select RelationId from JobDefinitions Where ScheduleId={0}",
                ScheduleRow.ScheduleId), Nothing, CommandType.Text, 600, Nothing, Nothing, False, dtJobDef, 0, Nothing, Nothing, False)
            Dim RelIds As New List(Of Integer)
            For Each dr As DataRow In dtJobDef.Rows
                RelIds.Add(CInt(dr.Item(0)))
            Next
            Globals.cSyncCommon.cAlertMessage.LoadAlertFilters(RelIds)

            'Determine JOB lock
            'Relation is ready so check schedule
            ' When locking a non-monitor schedule, record executband before SOMEONE gets to it
            ' first..typically suresync.exe requesting schedule preview and run modes.
            ' This JOB should exit and relinquish flow control to the SureSync.exe; otherwise on job
            ' resumption, update history with correct result and do not relaunch the job process.
            ' provisional booleans here are meant to distinguish from a proper JOB checkpoint
            ' which would occur after the SureSync framework had concurred with the result.
            If New SyncCommonLib.MELRADEXSyncBusy(Globals.cSyncCommon).ScheduleMakeBusy(ScheduleRow,
                    Globals.ServerSet.LocalServer.ServerId, Globals.ServiceSet.JobId,
                    Globals.SchedLockStream, bRetry) = False Then
                ' When bRetry is set, the pending error is left in place and the retry messages
                ' are used. Otherwise the error is cleared and the busy messages are used.
                If bRetry Then
                    If Len(m_paramMonitor) > 0 Then
                        ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5665), m_paramMonitor) _
                            & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4713), Globals.SyncObjTypeName)
                    Else
                        ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(3503), m_paramSchedule) _
                            & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4713), Globals.SyncObjTypeName)
                    End If
                Else
                    MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrClear()
                    If Len(m_paramMonitor) > 0 Then
                        ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(5666), ScheduleRow.ScheduleName) _
                            & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4714), Globals.SyncObjTypeName)
                    Else
                        ErrorMessage = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(3694), ScheduleRow.ScheduleName) _
                            & String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4714), Globals.SyncObjTypeName)
                    End If
                End If
                GoTo CatchHandler
            End If

NextJobPart:    ' for all job types at this point(S,M,R)
            ' NOTE: at the caller level, we should commit the JobSet object settings using cAdoNet
            Globals.cSyncDBAccess.Tables.EnforceConstraints = enforceConstraints
            MakeJobBusy = True

' GoTo CatchHandler lands here, still inside the Try, so neither Catch block runs. The function
' returns its default False with ErrorMessage already set, and the Finally still pops the routine.
CatchHandler:
        Catch ex As DorleTra.MELRADEXException
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            ErrorMessage = MELRADEXMsgManager4.MELRADEX_Msg(4450) & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            ErrorMessage = MELRADEXMsgManager4.MELRADEX_Msg(4450) & DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(nErrProc)
        End Try

    End Function

End Class
