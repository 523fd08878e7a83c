Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Threading
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.MFTEnums
Imports ValriRiaLib
Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports ZendaTec
Imports DorleTra.MELRADEXCommon

''' <summary>
''' Keeps one JobStatusItem per EntKey, both in JobStatusItems for the screen and in
''' m_JobStatusByKey for lookup. Both are changed only under SyncLock on JobStatusItems, and every
''' add or remove touches both so they stay in step.
''' </summary>
Public Class StatusMon
    Implements IDisposable
    Private Const ModuleName As String = "StatusMon"

    Public Event StatusItemChanged(ByVal StatusItem As JobStatusItem)
    Public Event StatusItemListChanged(ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

    Public WithEvents JobStatusItems As New ObservableCollection(Of JobStatusItem)
    'Dispatcher from the main Window or User Control. The main thread was who create that object, so allows it to update the
    'List of items in JobStatusItem.
    Public Dispatcher As System.Windows.Threading.Dispatcher
    ''' <summary>
    ''' Must hold exactly the items in JobStatusItems, keyed by their EntKey, or lookups will create
    ''' duplicate rows or miss removals.
    ''' </summary>
    Private m_JobStatusByKey As New Dictionary(Of String, JobStatusItem)
    ''' <summary>
    ''' The first service seen reporting a DBGuid is kept; later packages for the same DBGuid never
    ''' replace it.
    ''' </summary>
    Private ComServiceByDBGuid As New Dictionary(Of Guid, ComServiceItem)

#Region "ServiceSet"
    Private WithEvents m_ServiceSet As ComServiceSet
    Public ReadOnly Property ServiceSet() As ComServiceSet
        Get
            Return Me.m_ServiceSet
        End Get
    End Property

    Private Class StatusPackageWrapper
        Public ComServiceId As Guid
        Public Pkg As StatusPackage
    End Class

    ''' <summary>
    ''' Service configuration is set up before the ComServiceSet is created. Any failure is logged
    ''' and rethrown, so no half-built monitor is returned.
    ''' </summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon)
        cMELRADEX = clsMELRADEX
        ' Every RoutinePush in this class is matched by a RoutinePop in Finally, so the routine
        ' stack is unwound even when the body throws.
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.New", -2)
            ServiceConfig.ForLocalConfigUtility = False
            ServiceConfig.InitServiceConfig2(False, True)
            m_ServiceSet = New ComServiceSet(cMELRADEX)
        Catch exEx As Exception
            MELRADEX_AssertErrAttach(exEx, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub

    Private Sub m_ServiceSet_ConnectionLost(ByVal ServiceItem As ComServiceItem, ByVal exMELRADEX As MELRADEXException, ByVal ServiceName As String) Handles m_ServiceSet.ConnectionLost
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.ServiceSet_ConnectionLost", -2)
            ' exMELRADEX may be Nothing; the message then ends after the first line.
            cMELRADEX.cMELRADEXLog.InsertMsg("Lost connection to " & ServiceName & " on " & ServiceItem.DisplayName(False) & ". " & vbCrLf & If(exMELRADEX Is Nothing, "", MELRADEXException.MELRADEX_ExceptionMessage(exMELRADEX)), True, True)
        Catch exEx As Exception
            MELRADEX_AssertErrAttach(exEx, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub


    Private Sub m_ServiceSet_ConnectionRecovered(ByVal ServiceItem As ComServiceItem, ByVal ServiceName As String) Handles m_ServiceSet.ConnectionRecovered
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.ServiceSet_ConnectionRecovered", -2)
            cMELRADEX.cMELRADEXLog.InsertMsg("Recovering ServiceName=" & ServiceName & " on " & ServiceItem.DisplayName(False), True, True)
            ' Guid.Empty asks for every database. This runs on its own long-running task because
            ' the request waits on the mutex and on network calls, which must not hold up this
            ' event.
            Dim tskNew As Tasks.Task = Tasks.Task.Factory.StartNew(Sub() Me.AskSchedulersForJobsStatus(Guid.Empty), Tasks.TaskCreationOptions.LongRunning)
        Catch exEx As Exception
            MELRADEX_AssertErrAttach(exEx, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub

    Private Sub m_ServiceSet_StatusObjectChange(ByVal ObjChange As ObjectChange, ByVal ComServiceId As Guid) Handles m_ServiceSet.StatusObjectChange
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.ServiceSet_StatusObjectChange", -2)
            ' No new status requests are started once the program is shutting down.
            If cMELRADEX.MELRADEX_TerminateProgram Then
                Exit Sub
            End If
            With ObjChange
                ' Only changes to a whole schedule count, meaning a non-zero ScheduleId and no
                ' relation. A refresh is requested only for a complete change that has left the
                ' Initializing and Scheduled states.
                If (.ScheduleId = 0) OrElse (.RelationId <> 0) Then Exit Sub
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(ObjChange.ToString(), True, True)
                'Only waiting for a complete status packet for a complete schedule job
                If ((.Flags And StatusObjectFlags.PartialUpdate) = 0) AndAlso _
                        (.NewStatus <> JobObjectStatus.Initializing) AndAlso _
                        (.NewStatus <> JobObjectStatus.Scheduled) Then
                    'ObjChange has the information which we need to run the gettaskstatus. TaskStatus will fill all
                    'the information related to the schedule or job that changed its status
                    'To do not block the UI Thread, a new thread will be running it as a task.
                    Dim tskNew As Tasks.Task = Tasks.Task.Factory.StartNew(Sub() Me.AskSchedulersForJobsStatus(.DBGuid), Tasks.TaskCreationOptions.LongRunning)
                End If
            End With
        Catch exEx As Exception
            MELRADEX_AssertErrAttach(exEx, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub

    Private Sub m_ServiceSet_StatusPackages(ByVal StatusPackages() As StatusPackage, ByVal ComServiceId As Guid) Handles m_ServiceSet.StatusPackages
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.ServiceSet_StatusPackages", -2)

            Dim ServiceItem As ComServiceItem = Nothing
            'Look up the service connection that sent these packages.
            If Not ServiceSet.TryGetValue(ComServiceId, ServiceItem) Then
                ' Packages from a service not in ServiceSet are dropped. They are only written to
                ' the log when logging is active.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring status package with unknown ComServiceId=" & ComServiceId.ToString(), True, True)
                    For Each Pkg In StatusPackages
                        cMELRADEX.cMELRADEXLog.InsertMsg(Pkg.ToString(), True, True)
                    Next
                End If
                Exit Sub
            End If
            'Offset of time between server and client. Even sinc on UTC, date changes by: dst, way zones, extreme slowly clocks, etc
            Dim ServerTimeDiff As TimeSpan = ServiceItem.ServerTimeDiff

            ' The "n0" format adds group separators, e.g. 1234 is logged as 1,234.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("StatusPackages.Count=" & StatusPackages.Count.ToString("n0"), True, True)
            For Each Pkg In StatusPackages
                Dim pkgAdjustedDateTimes As StatusPackage = Pkg
                'Times sent by the server are shifted to the local clock so the real execution time of the schedule is shown.
                If cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub
                ' Packages with neither a schedule nor a rule set are not shown as rows.
                If pkgAdjustedDateTimes.ScheduleId = 0 AndAlso pkgAdjustedDateTimes.RuleSetId = Guid.Empty Then
                    ' Hidden JobIds such as _System_DEDUP_LOG
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Skipping ScheduleId=0 for JobId=" & pkgAdjustedDateTimes.JobId.ToString(), True, True)
                    Continue For
                End If
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(pkgAdjustedDateTimes.ToString(), True, True)
                If pkgAdjustedDateTimes.JobStatus IsNot Nothing Then
                    With pkgAdjustedDateTimes.JobStatus
                        ' Agent packages outside the Engine product get the 1/1/1900 sentinel.
                        ' This must happen before the shift below so the cleared time stays at the
                        ' sentinel.
                        If (Pkg.Flags And StatusPackageFlags.FromMFTAgent) AndAlso (cMELRADEX.ProductCategory <> MELRADEXCommon.ProductCategories.Engine) Then
                            .JobCompletedTime = #1/1/1900#
                        End If
                        ' 1/1/1900 means "no time" and is never shifted. Example: with
                        ' ServerTimeDiff = +00:05, a server time of 10:05 shows as 10:00.
                        If .JobCompletedTime <> #1/1/1900# Then
                            .JobCompletedTime -= ServerTimeDiff
                        End If
                        If .JobStartTime <> #1/1/1900# Then
                            .JobStartTime -= ServerTimeDiff
                        End If
                    End With
                End If

                Dim sKey As String
                With pkgAdjustedDateTimes
                    sKey = .EntKey
                End With

                ' Set only when this package creates the item; it decides below between adding the
                ' row and raising StatusItemChanged.
                Dim blnAdded As Boolean = False
                Dim JobStatusItem As JobStatusItem = Nothing
                'lock para given access to this resource, until the time finished the action, the other threads has to wait as in sequencial plan.
                SyncLock Me.JobStatusItems
                    ' The key is only looked up here. The new item is added further down, after
                    ' all its fields are filled, so the screen never shows a half-filled row.
                    If Not Me.m_JobStatusByKey.TryGetValue(sKey, JobStatusItem) Then
                        'If didn't find an schedule with the same key for that same db
                        ' add a new entry.

                        With pkgAdjustedDateTimes
                            ' A new entry gets empty connection info, status and statistics, so
                            ' each field block below runs and the row starts from default values.
                            If .DBConnectInfo Is Nothing Then
                                .DBConnectInfo = New DBConnectInfo()
                                .DBConnectInfo.DBGuid = .DBGuid
                            End If
                            If .JobStatus Is Nothing Then
                                .JobStatus = New JobStatus()
                            End If
                            If .JobStatistics Is Nothing Then
                                .JobStatistics = New ZendaTec.JobStatistics()
                            End If
                            If .RelationStatistics Is Nothing Then
                                .RelationStatistics = New ZendaTec.JobStatistics()
                            End If
                        End With
                        'Con esta instruccion se afecta la coleccion que contiene los datos
                        'Dado que lo hizo ese thread, el main thread no logra actualizar el UI.
                        JobStatusItem = New JobStatusItem()
                        blnAdded = True
                    End If
                End SyncLock
                'Here we start adding informacion on the new entry for the DataGrid
                JobStatusItem.ComServiceId = ComServiceId
                ' A non-zero flag bit converts to True.
                JobStatusItem.IsSyncEndpoint = Pkg.Flags And StatusPackageFlags.FromMFTAgent
                JobStatusItem.IsSQLProtect = Pkg.Flags And StatusPackageFlags.IsSQLProtect
                'Only add the Scheduler name if the row has info
                If ((Len(Pkg.PublisherMachine) > 0) AndAlso Not JobStatusItem.IsSyncEndpoint) OrElse Pkg.PublisherType <> MELRADEXCommon.MELRADEXProgramIds.ProgID_FastSync Then
                    JobStatusItem.SchedulerName = Pkg.PublisherMachine
                End If

                ' SchedTotalAlerts is stored before the skip, so it feeds TotalAlerts on later
                ' packages. A skipped package for a new key is never added to the list.
                If Pkg.PublisherType = MELRADEXCommon.MELRADEXProgramIds.ProgID_FastScan Then
                    JobStatusItem.SchedTotalAlerts = Pkg.JobStatistics.TotalAlerts
                    If (Pkg.JobStatus.JobStatus = JobObjectStatus.Initializing) OrElse (Pkg.JobStatus.JobStatus = JobObjectStatus.Scheduled) Then
                        Continue For
                    End If
                End If

                With Pkg
                    JobStatusItem.DBGuid = .DBGuid
                    'desktop folderId of an schedule 
                    JobStatusItem.JobId = .JobId
                    JobStatusItem.ScheduleId = .ScheduleId
                    ' StatusLine1 is the message, then "Scanning: <folder>" on its own line.
                    ' Either part may be absent, giving "" when both are.
                    If Len(.Messages) = 0 Then
                        If Len(.ScanSubFolder) > 0 Then
                            JobStatusItem.StatusLine1 = "Scanning: " & .ScanSubFolder
                        Else
                            JobStatusItem.StatusLine1 = ""
                        End If
                    Else
                        JobStatusItem.StatusLine1 = .Messages
                        If Len(.ScanSubFolder) > 0 Then
                            JobStatusItem.StatusLine1 &= vbCrLf & "Scanning: " & .ScanSubFolder
                        End If
                    End If
                    If Not .DBConnectInfo Is Nothing Then
                        ' If(x, "") turns a missing value into an empty string.
                        JobStatusItem.JetPath = If(.DBConnectInfo.JetPath, "")
                        JobStatusItem.Register1 = If(.DBConnectInfo.Register1, "")
                        JobStatusItem.Register2 = If(.DBConnectInfo.Register2, "")
                        JobStatusItem.SQLDBName = If(.DBConnectInfo.SQLDBName, "")
                        JobStatusItem.SQLFailServer = If(.DBConnectInfo.SQLFailServer, "")
                        JobStatusItem.SQLServerName = If(.DBConnectInfo.SQLServerName, "")
                        If Not ComServiceByDBGuid.ContainsKey(.DBConnectInfo.DBGuid) Then
                            ComServiceByDBGuid.Add(.DBConnectInfo.DBGuid, ServiceItem)
                        End If
                    End If
                    If Not .JobStatus Is Nothing Then
                        JobStatusItem.StepNum = .JobStatus.CurStep
                        JobStatusItem.ExecId = .JobStatus.ExecId
                        JobStatusItem.DesktopFolderId = .JobStatus.FolderId
                        JobStatusItem.JobCompletedTime = .JobStatus.JobCompletedTime
                        JobStatusItem.ScheduleName = .JobStatus.JobName
                        JobStatusItem.JobStartTime = .JobStatus.JobStartTime
                        JobStatusItem.JobStatus = .JobStatus.JobStatus
                        JobStatusItem.JobType = .JobStatus.JobType
                        JobStatusItem.NextExecution = Pkg.JobStatus.NextExecution
                        JobStatusItem.NumSteps = Pkg.JobStatus.NumSteps
                        JobStatusItem.RelationId = .JobStatus.RelationId
                        JobStatusItem.RelationName = .JobStatus.RelationName
                        ' This replaces the ScheduleId set from the package above.
                        JobStatusItem.ScheduleId = .JobStatus.ScheduleId
                        JobStatusItem.ServerName = .JobStatus.ServerName
                    End If
                    If Not .JobStatistics Is Nothing Then
                        JobStatusItem.BytesCopied = .JobStatistics.BytesCopied
                        ' Items count files plus folders, e.g. 4 files and 1 folder added give
                        ' ItemsAdded = 5. Replaced items count files only.
                        JobStatusItem.ItemsAdded = .JobStatistics.FilesAdded + .JobStatistics.FoldersAdded
                        JobStatusItem.ItemsAltered = .JobStatistics.FilesAltered + .JobStatistics.FoldersAltered
                        JobStatusItem.ItemsDeleted = .JobStatistics.FilesDeleted + .JobStatistics.FoldersDeleted
                        JobStatusItem.ItemsReplaced = .JobStatistics.FilesReplaced
                        JobStatusItem.ItemsScanned = .JobStatistics.FilesScanned + .JobStatistics.FoldersScanned
                        JobStatusItem.NumJrnlEvents = .JobStatistics.JournalItemsProcessed
                        JobStatusItem.NumJrnlSkipped = .JobStatistics.JournalItemsSkipped
                        JobStatusItem.NumActiveTasks = .JobStatistics.NumActiveTasks
                        JobStatusItem.NumAlerts = .JobStatistics.NumAlerts
                        JobStatusItem.NumExceptions = .JobStatistics.NumExceptions
                        JobStatusItem.NumLocks = .JobStatistics.NumLocks
                        JobStatusItem.NumResolvedAlerts = .JobStatistics.NumResolvedAlerts
                        JobStatusItem.NumErrors = .JobStatistics.NumWarnings
                        JobStatusItem.QueuedFolderItems = .JobStatistics.QueuedFolderItems
                        JobStatusItem.QueuedJrnlEvents = .JobStatistics.QueuedJrnlEvents
                        ' Example: SchedTotalAlerts 3 plus NumAlerts 2 gives TotalAlerts 5.
                        JobStatusItem.TotalAlerts = JobStatusItem.SchedTotalAlerts + .JobStatistics.NumAlerts
                    End If
                    If Not .RelationStatistics Is Nothing Then
                        JobStatusItem.BytesCopiedStep = .RelationStatistics.BytesCopied
                        JobStatusItem.ItemsAddedStep = .RelationStatistics.FilesAdded + .RelationStatistics.FoldersAdded
                        JobStatusItem.ItemsAlteredStep = .RelationStatistics.FilesAltered + .RelationStatistics.FoldersAltered
                        JobStatusItem.ItemsDeletedStep = .RelationStatistics.FilesDeleted + .RelationStatistics.FoldersDeleted
                        JobStatusItem.ItemsReplacedStep = .RelationStatistics.FilesReplaced
                        JobStatusItem.ItemsScannedStep = .RelationStatistics.FilesScanned + .RelationStatistics.FoldersScanned
                    End If
                    If blnAdded Then
                        ' With no Dispatcher the item is added directly on this thread, under the
                        ' same lock.
                        If Dispatcher Is Nothing Then 'Application Client running es mas probable que no exista el dispatcher.
                            SyncLock Me.JobStatusItems
                                If Not m_JobStatusByKey.ContainsKey(sKey) Then
                                    JobStatusItems.Add(JobStatusItem)
                                    m_JobStatusByKey.Add(sKey, JobStatusItem)
                                End If
                            End SyncLock
                        Else
                            'Application Client Viewer.
                            Dim sAskingKey As String = sKey
                            ' Copies captured by the lambda, which runs later on the UI thread.
                            Dim jsiAdding As JobStatusItem = JobStatusItem
                            'Return the control to the main thread Window Process and the dispatcher add a new job in the queue.
                            'Proceed to add the element to the ObservableCollection from the Window Process that created the variable.
                            Dispatcher.BeginInvoke(Sub()
                                                       SyncLock Me.JobStatusItems
                                                           ' Checked again on the UI thread because another
                                                           ' package with the same key may have queued its own
                                                           ' add in the meantime. The later item is then
                                                           ' dropped.
                                                           If Not Me.m_JobStatusByKey.ContainsKey(sAskingKey) Then
                                                               Me.JobStatusItems.Add(jsiAdding)
                                                               Me.m_JobStatusByKey.Add(sKey, jsiAdding)
                                                           End If
                                                       End SyncLock
                                                   End Sub)

                        End If
                    Else
                        'Executed for each found item. Its values were replaced with the new values from status package.
                        If (JobStatusItem.HasChanges) Then
                            JobStatusItem.HasChanges = False
                            RaiseEvent StatusItemChanged(JobStatusItem)
                        End If
                    End If
                End With
            Next
        Catch exMELRADEX As MELRADEXException
            ' Errors are logged and not rethrown, so the rest of this batch is dropped without
            ' stopping the event source.
            MELRADEX_AssertErrAttach(exMELRADEX, "", "")
        Catch exEx As Exception
            MELRADEX_AssertErrAttach(exEx, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub

    ''' <summary>
    ''' Ask the schedulers to send us job statuses for one db or everything
    ''' </summary>
    ''' <param name="DBGuid">DB Guid or Nothing for all databases</param>
    ''' <remarks></remarks>
    Public Sub AskSchedulersForJobsStatus(ByVal DBGuid As Guid)
        ' A Static local in an instance method is per instance. The mutex lets only one request
        ' round run at a time per StatusMon.
        Static lockMutex As Mutex = New Mutex(False)
        Dim intRoutine As Integer
        Try
            lockMutex.WaitOne()
            'Exceptions here need to be local only.  If it percolates up to the caller, then the caller
            'will display an error message dialog -- possibly causing a cascade of message boxes.
            'So we'll write errors to the log
            'Serial the process to ask scheduler by scheduler by scheduler ... the status update.
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.AskSchedulersForJobsStatus", -2)

            Dim lstCompleted As New List(Of ComServiceItem)
            Dim ff As ComServiceItem = Nothing
            'Ask each connected scheduler once, one at a time, until none is left.
            Do
                ff = Nothing
                For Each comService In ServiceSet.Values
                    With comService
                        If ((.ServiceConfigsFlags And CInt(AgentConfig_Flags.ConfigFlag_ImportStatusAlerts)) <> 0) Then
                            ' A service qualifies when it is connected or its StatusLastMsgTime
                            ' equals #12/31/2078#.
                            If .StatusConnected OrElse (.StatusLastMsgTime = #12/31/2078#) Then
                                If Not lstCompleted.Contains(comService) Then
                                    lstCompleted.Add(comService)
                                    ff = comService
                                    Exit For
                                End If
                            End If
                        End If
                    End With
                Next
                If ff IsNot Nothing Then
                    Dim cr As New CommandRequest()
                    With cr
                        .CommandType = CommandRequest.CommandTypes.CommandGetTaskStatus
                        .DBGuid = Guid.Empty
                    End With
                    Dim exMELRADEX As MELRADEXException = Nothing
                    Try
                        Dim exConnect As MELRADEXException = Nothing
                        ' A connect that returns False sends nothing; its returned error leads to an
                        ' error entry, as an exception does.
                        If ff.StatusConnectToService(exConnect) Then
                            ff.StatusSendCommand(cr)
                        Else
                            exMELRADEX = exConnect
                        End If
                    Catch ex As Exception
                        exMELRADEX = New MELRADEXException(cMELRADEX, ex, 0, "", MELRADEXCommon.EventSeverity.SevError, MELRADEXCommon.EventCategory.CatComService, "")
                    End Try
                    If exMELRADEX IsNot Nothing Then
                        ' The wording depends on the product category.
                        If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MFTHub OrElse cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MFTHubConsole Then
                            AddSchedulerErrorMessage(ff.ComServerName, "Unable to get status from the Hub Service. The service may not be running. ")
                        Else
                            AddSchedulerErrorMessage(ff.ComServerName, "Unable to get status from the Scheduler. The service may not be running. ")
                        End If
                    End If
                End If
            Loop While ff IsNot Nothing
        Catch exMELRADEX As MELRADEXException
            MELRADEX_AssertErrAttach(exMELRADEX, "", "")
        Catch exEx As Exception
            MELRADEX_AssertErrAttach(exEx, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
            ' Released in Finally on the thread that took it, so a failed round does not block
            ' later callers.
            lockMutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Create ComServiceItems for every configured service in the service config, without
    ''' starting a connection to it. This allows the status screen to immediately display
    ''' all the schedulers that we're going to ask for job status.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub CreateClientsFromConfig()
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.CreateClientsFromConfig", -2)
            ' Only machines with a scheduler get a service item. No connection is opened here.
            For Each cfg In ServiceConfig.ServiceConfigList()
                'Only machines that have a scheduler installed are needed.
                If cfg.HasScheduler Then
                    ServiceSet.FindOrCreateServiceItem(cfg.ComputerName, "", AgentConfig_Flags.ConfigFlag_HasScheduler)
                End If
            Next
        Catch Ex As Exception
            MELRADEX_AssertErrAttach(Ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub
#End Region

    'When changes in the Collection of jobstatus. 
    Private Sub JobStatusItems_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles JobStatusItems.CollectionChanged
        ' Passes collection changes on to listeners of this class.
        RaiseEvent StatusItemListChanged(e)

        Return
    End Sub

    ''' <summary>
    ''' Iterate through the list of JobStatusItems and find any that refer to schedulers that don't exist.
    ''' </summary>
    ''' <remarks>
    ''' Items without any remaining scheduler are removed; items whose schedulers are all
    ''' disconnected get an error message.
    ''' </remarks>
    Public Sub RemoveDisconnectedSchedulers()
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.RemoveDisconnectedSchedulers", -2)
            'Ensures that this code only run on the main thread
            If (Me.Dispatcher IsNot Nothing) AndAlso (Me.Dispatcher.Thread.ManagedThreadId <> System.Threading.Thread.CurrentThread.ManagedThreadId) Then
                'Return the control to the main thread Window Process and the dispatcher add a new job in the queue.
                Me.Dispatcher.BeginInvoke(Sub() Me.RemoveDisconnectedSchedulers())
                Exit Sub
            End If
            'Thread safety: lock to the collection primitive
            SyncLock Me.JobStatusItems
                ' Walks backwards so RemoveAt does not shift items not yet visited.
                For idx As Integer = JobStatusItems.Count - 1 To 0 Step -1
                    Dim jsi As JobStatusItem = JobStatusItems.Item(idx)
                    Dim foundConnected As Boolean = False 'Flag to define we found an active connection.
                    Dim lstSchedKeys As New List(Of String)(jsi.SchedulerList.Keys)
                    'Let make a copy of the list so we can remove entries while looping.
                    For Each sKey In lstSchedKeys
                        ' Schedulers no longer in ServiceSet are dropped from the row. A connected
                        ' one keeps the row free of an error message.
                        Dim ComService As ComServiceItem = ServiceSet.FindServiceByComputerName(sKey)

                        If ComService IsNot Nothing Then
                            If ComService.StatusConnected Then
                                foundConnected = True
                            End If
                        Else
                            jsi.SchedulerList.Remove(sKey)
                        End If
                    Next
                    ' Removed from both the map and the list to keep them in step.
                    If jsi.SchedulerList.Count = 0 Then
                        'Remove an entry whose schedulers are not in existence.
                        m_JobStatusByKey.Remove(jsi.EntKey)
                        JobStatusItems.RemoveAt(idx)
                    ElseIf Not foundConnected Then
                        ' RuleSetId 0 picks the Scheduler wording; any other value picks the Hub
                        ' wording.
                        If jsi.RuleSetId = 0 Then
                            jsi.ErrorMessage = String.Format("Not connected to the SureSync Scheduler on {0}.", jsi.SchedulerName)
                        Else
                            jsi.ErrorMessage = String.Format("Not connected to the SureSync MFT Hub Service on {0}.", jsi.SchedulerName)
                        End If
                    End If
                    jsi = Nothing
                Next
            End SyncLock
        Catch Ex As Exception
            MELRADEX_AssertNotify(Ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub
    ''' <summary>
    ''' Remove a Job from the Statuses to follow
    ''' </summary>
    ''' <param name="RuleSetId">If the Job was an SureSync job</param>
    ''' <param name="DBGuid">The DB that the job was in</param>
    ''' <param name="ScheduleId">Which schedule in that DB isn't around anymore</param>
    ''' <remarks>Match by RuleSetId, DBGuid and ScheduleId.</remarks>
    Public Sub RemoveJob(ByVal RuleSetId As Long, ByVal DBGuid As Guid, ByVal ScheduleId As Integer)
        'Verify main thread  
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.RemoveJob", -2)
            If (Me.Dispatcher IsNot Nothing) AndAlso (Me.Dispatcher.Thread.ManagedThreadId <> System.Threading.Thread.CurrentThread.ManagedThreadId) Then
                'The main thread from the client app GUI is responsible to modify the collection of JobStatusItems.

                Me.Dispatcher.BeginInvoke(Sub() Me.RemoveJob(RuleSetId, DBGuid, ScheduleId))
                Exit Sub
            End If
            'Searching the job in the local list to remove.
            SyncLock Me.JobStatusItems
                ' Only the last matching row is removed; the search stops at the first hit from
                ' the end.
                For idx As Integer = JobStatusItems.Count - 1 To 0 Step -1
                    Dim jsi As JobStatusItem = JobStatusItems.Item(idx)
                    If jsi.RuleSetId = RuleSetId AndAlso jsi.DBGuid = DBGuid AndAlso jsi.ScheduleId = ScheduleId Then
                        m_JobStatusByKey.Remove(jsi.EntKey)
                        JobStatusItems.RemoveAt(idx)
                        ' Leaving inside SyncLock still releases the lock.
                        Exit Sub
                    End If
                    jsi = Nothing
                Next
            End SyncLock

        Catch exEx As Exception
            MELRADEX_AssertNotify(exEx, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub

    Public Sub AddSchedulerErrorMessage(ByVal SchedulerName As String, ByVal Message As String)
        Dim intRoutine As Integer
        Try
            intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.AddSchedulerErrorMessage", -2)
            Dim jsiSchedErr As JobStatusItem = Nothing
            'One thread at a time in the access (SyncLock both).
            SyncLock Me.JobStatusItems
                'If there is already an error entry for this scheduler, update its message instead of adding a new one.
                SchedulerName = SchedulerName.ToUpperInvariant()
                ' A scheduler error entry is one with a message, RuleSetId, ScheduleId and
                ' RelationId all 0, and ExecId -1.
                jsiSchedErr = (From s In JobStatusItems Where Len(s.ErrorMessage) > 0 _
                               AndAlso s.SchedulerName.ToUpperInvariant() = SchedulerName _
                               AndAlso s.RuleSetId = 0 AndAlso s.ScheduleId = 0 AndAlso s.RelationId = 0 AndAlso s.ExecId = -1 Select s).FirstOrDefault()
                If jsiSchedErr IsNot Nothing Then
                    jsiSchedErr.ErrorMessage = Message
                    ' An existing entry is updated in place from any thread, without going through
                    ' the Dispatcher.
                    Exit Sub
                End If
            End SyncLock

            'The new entry must be added from the main thread that created the collection.
            If (Me.Dispatcher IsNot Nothing) AndAlso (Me.Dispatcher.Thread.ManagedThreadId <> System.Threading.Thread.CurrentThread.ManagedThreadId) Then
                Me.Dispatcher.BeginInvoke(Sub() Me.AddSchedulerErrorMessage(SchedulerName, Message))
                Exit Sub
            End If

            'New entry because there is no other scheduler error entry with the same Name.
            jsiSchedErr = New JobStatusItem()
            ' Each error entry gets its own DBGuid.
            jsiSchedErr.DBGuid = Guid.NewGuid()
            jsiSchedErr.ErrorMessage = Message
            ' ExecId -1 is what marks this row as a scheduler error entry for the lookup above and
            ' the loop below.
            jsiSchedErr.ExecId = -1
            jsiSchedErr.JobStatus = JobObjectStatus.Error
            jsiSchedErr.JobType = SyncObjectTypes.Unknown
            jsiSchedErr.SchedulerName = SchedulerName
            'This error does not belong to any schedule in particular but is related to the Scheduler
            'Thread safety
            SyncLock Me.JobStatusItems
                JobStatusItems.Add(jsiSchedErr)
                m_JobStatusByKey.Add(jsiSchedErr.EntKey, jsiSchedErr)
                ' Backwards for the same reason as RemoveAt elsewhere. Every row except scheduler
                ' error entries loses this scheduler, and a row left with no schedulers is
                ' removed.
                For idx As Integer = JobStatusItems.Count - 1 To 0 Step -1
                    Dim jsi As JobStatusItem = JobStatusItems.Item(idx)
                    If jsi.ScheduleId <> 0 OrElse Len(jsi.ErrorMessage) <= 0 OrElse jsi.ExecId <> -1 Then
                        'Remove the scheduler from the entry and remove the entry when it has no schedulers left.
                        If jsi.SchedulerList.Remove(SchedulerName) Then
                            If jsi.SchedulerList.Count = 0 Then
                                m_JobStatusByKey.Remove(jsi.EntKey)
                                JobStatusItems.RemoveAt(idx)
                            End If
                        End If
                        jsi = Nothing
                    End If
                Next
            End SyncLock
        Catch exEx As Exception
            MELRADEX_AssertNotify(exEx, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(intRoutine)
        End Try
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A repeated call does nothing. disposedValue is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                Dim intRoutine As Integer
                Try
                    intRoutine = cMELRADEX.MELRADEX_RoutinePush("StatusMon.Dispose", -2)
                    If m_ServiceSet IsNot Nothing Then
                        ' Cleared after disposing so a second pass skips it.
                        m_ServiceSet.Dispose()
                        m_ServiceSet = Nothing
                    End If

                Catch exEx As Exception
                    MELRADEX_AssertNotify(exEx, "", "", MsgBoxStyle.Critical)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(intRoutine)
                End Try
            End If

        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
