' Runs the sync endpoint's coordination with scheduler services. It tracks known scheduler servers
' in g_Servers and reacts to connection and status events raised by ServiceSet. It subscribes to
' schedulers, requests job definitions from one active scheduler, merges the returned database
' snapshot into the local tables, and launches one external process per enabled monitor job. Event
' handlers hand slow work to tasks or to the window's dispatcher thread; a typical chain is
' ProcessServiceSet, ConnectToScheduler, ConnectToSchedulerWorker, GetJobDefinitionsAndExecute,
' UpdateJobDefinitionsAndLaunch, PerformLocalUpdates, CreateMonitorJobs and StartMonitorJob.
' Shared state lives in module fields: the g_LockDBUpdates mutex serialises local database work,
' g_UtilityLock guards g_MonitorJobs and the active scheduler, and the two database GUIDs decide
' which object-change events are accepted.
Imports System.IO
Imports System.Threading
Imports System.Collections.ObjectModel
Imports SelriTo
Imports System.Windows.Threading
Imports ZendaTec
Imports MELRADEXComServiceSetLib
Imports ValriRiaLib
Imports DorleTra
Imports MELRADEXEnumLib.MFTEnums
Imports System.ComponentModel
Imports MELRADEXEnumLib.MELRADEXEnums

''' <summary>
''' Being a VB Module, every member here is shared process-wide, so these fields act as global state
''' touched by event handlers, tasks and the dispatcher thread at once. The mutex below is unnamed,
''' so it is local to this process. It starts unowned and is owned by the thread that waits on it.
''' That thread may re-enter it and must release it once per successful wait.
''' </summary>
Module SyncEndpointGlobals
    ''' <summary>
    ''' Prefixed to each routine name passed to MELRADEX_RoutinePush, so trace entries read as
    ''' SyncEndpointGlobals followed by the routine name.
    ''' </summary>
    Private Const ModuleName As String = "SyncEndpointGlobals"

    'This holds up data updates so that we can open the database without interference from this program
    Friend g_LockDBUpdates As New System.Threading.Mutex(False)

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on the ServiceSet_* subs bind to whatever
    ''' ComServiceSet is assigned here; assigning a new instance moves the handlers to it. Its
    ''' events can arrive off the dispatcher thread, which is why the handlers below check the
    ''' thread or hand UI work to the dispatcher.
    ''' </summary>
    Friend WithEvents ServiceSet As ComServiceSet
    Friend g_ClientConfig As MELRADEXClientConfig
    Friend g_SyncEndpointWindow As SyncEndpointWindow
    Friend g_WPFThemes As MELRADEXWPFThemeLib.WPFTheme
    ''' <summary>
    ''' When False, connection changes still update ToolTipMessage and icons but no connection
    ''' balloons are shown; the job-definition outcome balloons in GetJobDefinitionsAndExecute are
    ''' shown regardless of this flag.
    ''' </summary>
    Friend g_WarnConnectionChanges As Boolean
    ''' <summary>
    ''' Set by ProcessServiceSet before a connect is handed on. It is cleared by ConnectToScheduler
    ''' when that routine does not start a worker or fails, or by ConnectToSchedulerWorker's
    ''' Finally. While it is True, further ProcessServiceSet calls for schedulers return early.
    ''' </summary>
    Friend g_ConnectingToScheduler As Boolean
    ''' <summary>
    ''' Holds the task of the most recent ConnectToSchedulerWorker run; each new start overwrites
    ''' it.
    ''' </summary>
    Friend g_SchedConnectTask As System.Threading.Tasks.Task

    ''' <summary>
    ''' Shared data helpers. cSyncDBAccess holds the typed local tables with their fill and update
    ''' calls. cAdoNet runs raw SQL and supplies the database kind and connection details used on
    ''' the job command line. cSyncCommon reads control values and database GUIDs and writes events.
    ''' </summary>
    Friend cSyncCommon As SyncCommonLib.SyncCommon
    Friend cSyncDBAccess As SyncDBLib.SyncDBAccess
    Friend cAdoNet As MELRADEXDBLib4.MELRADEXAdoNet

    ''' <summary>
    ''' Object-change events are accepted only when their DBGuid equals one of these two.
    ''' UpdateJobDefinitionsAndLaunch first sets g_RemoteDBGuid to the GUID sent with the job
    ''' definitions, and PerformLocalUpdates then sets both to the local database GUID once the
    ''' import is applied.
    ''' </summary>
    Friend g_LocalDBGuid As Guid
    Friend g_RemoteDBGuid As Guid

    ''' <summary>
    ''' Only the property below takes a lock when writing this field; code reading the field
    ''' directly sees the last value written.
    ''' </summary>
    Friend g_SuppressConnectEventHandler As Boolean = False 'Used to suppress the ConnectEvent handler
    Private _SuppressConnectEventHandlerObj As Object = New Object

#Region "Global Variables"
    ''' <summary>
    ''' Cache for the LPEnabled control value; Nothing means it has not yet been read from the
    ''' control table.
    ''' </summary>
    Private _LPEnabled As Boolean? = Nothing
    ''' <summary>
    ''' The one scheduler service whose job definitions are accepted. GetJobDefinitionsAndExecute
    ''' claims it on first use and refuses other services while it is set. ServiceSet_ConnectionLost
    ''' clears it when that service drops. It is read and written only under g_UtilityLock.
    ''' </summary>
    Private m_ActiveSchedulerAgent As ComServiceItem
#End Region

#Region "Properties"
    ''' <summary>
    ''' Writes are serialised on a private lock object, while the getter reads the field without
    ''' locking and so returns either the value before or after a concurrent write.
    ''' </summary>
    Friend Property SuppressConnectEventHandler As Boolean
        Get
            Return g_SuppressConnectEventHandler
        End Get
        Set(ByVal value As Boolean)
            SyncLock _SuppressConnectEventHandlerObj
                g_SuppressConnectEventHandler = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Loads LPEnabled on the first read, passing True as the second argument to
    ''' SyncControlValueGet, and serves later reads from _LPEnabled. The setter updates the cache
    ''' first, then writes the control value and pushes the control table while holding the database
    ''' mutex. A failure there is asserted and not rethrown, so the cache can then differ from the
    ''' stored value.
    ''' </summary>
    Friend Property g_SyncEndpointEnabled() As Boolean
        Get
            If Not _LPEnabled.HasValue Then _LPEnabled = cSyncCommon.SyncControlValueGet("LPEnabled", True)
            Return _LPEnabled.Value
        End Get
        Set(ByVal value As Boolean)
            If _LPEnabled <> value Then
                _LPEnabled = value
                Try
                    ' LockDBUpdates blocks until this thread owns the mutex, which gives the
                    ' ReleaseMutex in the Finally its matching acquisition on the same thread.
                    LockDBUpdates()
                    cSyncCommon.SyncControlValueSetObj("LPEnabled", value)
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MELRADEX_Control)
                Catch Exception As Exception
                    MELRADEX_AssertErrAttach(Exception)
                Finally
                    g_LockDBUpdates.ReleaseMutex()
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Scheduler servers shown to the user, kept sorted by the item type's own comparison.
    ''' LoadServersList and ProcessRemoteObjectChange lock on this collection instance while
    ''' rebuilding or searching it from worker threads.
    ''' </summary>
    Friend Property g_Servers As New ObservableCollection(Of SchedulerServiceItem)

    ''' <summary>
    ''' One MonitorJob per local schedule. It is built by CreateMonitorJobs and emptied by
    ''' GetJobDefinitionsAndExecute before new definitions are requested. Every read and write of it
    ''' in this module happens under g_UtilityLock.
    ''' </summary>
    Friend Property g_MonitorJobs As New ObservableCollection(Of MonitorJob)

    'Object used to lock utility functions
    Friend Property g_UtilityLock As Object = New Object

    ''' <summary>
    ''' The Static local is initialised once, on the first read, and reused for the life of the
    ''' process; for domain DOM and user user1 it returns DOM\USER1.
    ''' </summary>
    Public ReadOnly Property UserIdUppercase As String
        Get
            Static UserIdUpper As String = (Environment.UserDomainName & "\" & Environment.UserName).ToUpperInvariant
            Return UserIdUpper
        End Get
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' Rebuilds g_Servers from the service configuration list, keeping only entries whose Scheduler
    ''' bit is set. An existing SchedulerServiceItem is reused when its uppercase server name
    ''' matches, so its connection state survives. Unknown schedulers get a new item and a
    ''' background subscribe. The list is then replaced in one locked step with the sorted result,
    ''' which drops servers no longer configured as schedulers. Errors are asserted and rethrown.
    ''' </summary>
    Public Sub LoadServersList()
        Dim RoutineEntryCnt As Integer
        Try
            ' The value returned by RoutinePush is passed to RoutinePop in the Finally, so the pop
            ' runs on every exit path, including exceptions; the other routines in this module
            ' follow the same pattern.
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".LoadServersList")

            ' Makes sure the local status service is connected before scheduler items are built;
            ' with False an existing connection is reused rather than subscribed again.
            ConnectToLocalStatusService(False)

            Dim tmpServers As New List(Of SchedulerServiceItem)
            For Each svcConfig As ServiceConfig In ServiceSet.clsValriRia.ServiceConfigList()
                ' Flags is a bit set; the And test picks configurations whose Scheduler bit is on,
                ' whatever other bits they carry.
                If (svcConfig.Flags And Server_ServiceConfigsFlags.Scheduler) <> 0 Then
                    Dim Found As Boolean = False
                    SyncLock g_Servers
                        For Each schedItem In g_Servers
                            ' Names are compared upper-cased, so HOST1 and host1 resolve to the
                            ' same existing item.
                            If schedItem.ComService.ComServerNameUpper = svcConfig.ComputerName.ToUpperInvariant Then
                                tmpServers.Add(schedItem)
                                Found = True
                                Exit For
                            End If
                        Next
                    End SyncLock
                    If Not Found Then
                        ' Finds or creates the communication item for that computer using the
                        ' fixed flag value cast here; the new SchedulerServiceItem pairs it with
                        ' its configuration entry.
                        Dim ComService As ComServiceItem = ServiceSet.FindOrCreateServiceItem(svcConfig.ComputerName, "", CType(32, AgentConfig_Flags))
                        Dim NewSchedItem As New SchedulerServiceItem(svcConfig, ComService)
                        tmpServers.Add(NewSchedItem)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Adding Scheduler: " & NewSchedItem.ToString, True, True)
                        SyncLock g_Servers
                            ' The new item goes into g_Servers at once, before the rebuild below,
                            ' so a later configuration entry for the same computer in this pass
                            ' finds it in the search above.
                            g_Servers.Add(NewSchedItem)
                        End SyncLock
                        ' Subscribing can block on the network, so it runs on a long-running task
                        ' while this loop continues; the item's tooltip and connected flag are
                        ' filled in when that task finishes.
                        Task.Factory.StartNew(Sub() SendSubscribeToScheduler(NewSchedItem, ComService), TaskCreationOptions.LongRunning)
                    End If
                End If
            Next

            ' Sorted first, then swapped in under the collection lock, so readers that take the
            ' same lock never see a partly rebuilt list.
            tmpServers.Sort()
            SyncLock g_Servers
                g_Servers.Clear()
                For Each schedItem In tmpServers
                    g_Servers.Add(schedItem)
                Next
            End SyncLock

            ' The service configuration XML is written only when the configuration holder reports
            ' pending changes.
            If ServiceSet.clsValriRia.DBHasChanges Then ServiceSet.clsValriRia.WriteXMLDatabase()

        Catch Exception As Exception
            MELRADEX_AssertErrAttach(Exception)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    ''' <summary>
    ''' Connects to one scheduler and subscribes to its status stream, then records the outcome on
    ''' the item. On success Licensed and ConfiguredOnServer become True, and ReportedAsConnected
    ''' limits the connected balloon to one per outage. A connection failure surfaces as the
    ''' exception returned by StatusConnectToService and lands in the first Catch; other errors are
    ''' attached to the error trace. Both failure branches clear ReportedAsConnected and put the
    ''' reason in ToolTipMessage.
    ''' </summary>
    Private Sub SendSubscribeToScheduler(ByVal SchedItem As SchedulerServiceItem, ByVal ComService As ComServiceItem)
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendSubscribeToScheduler")

            'Try to establish a connection
            Dim ex As MELRADEXException = Nothing
            ' StatusConnectToService reports failure through its return value and the ByRef
            ' exception; throwing that exception routes the failure into the MELRADEXException
            ' handler below.
            If Not SchedItem.ComService.StatusConnectToService(ex) Then Throw ex

            'Do a Subscribe To Scheduler on the service and select all job updates
            Dim cSubscribe As New ZendaTec.SubscribeRequest
            With cSubscribe
                'Get all status details
                .DBGuid = Guid.Empty
                ' The request goes out with an empty DBGuid and empty RequestorGroups, unlike the
                ' local subscription in ConnectToLocalStatusService, which sends g_LocalDBGuid and
                ' the client groups.
                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.ObjectChanges Or SubscribeRequest.StatusDetailFlags.ClientJobProgress Or SubscribeRequest.StatusDetailFlags.JobProgressWritten
                ' Scheduler progress is requested only from the local service item, so remote
                ' schedulers are not asked for it.
                If SchedItem.ComService Is ServiceSet.LocalServiceItem Then .DetailsNeeded = .DetailsNeeded Or SubscribeRequest.StatusDetailFlags.SchedulerProgress
                .JobId = Guid.Empty 'Get jobs from all workstations
                .RequestorGroups = ""
            End With
            ' The tooltip is cleared before subscribing so that a success leaves only the
            ' requestor groups text, if any.
            SchedItem.ToolTipMessage = ""
            ComService.StatusSubscribe(cSubscribe)
            SchedItem.Licensed = True
            SchedItem.ConfiguredOnServer = True
            ' RequestorGroups is read back after StatusSubscribe; any text found there is appended
            ' on a new line, and an empty value adds nothing.
            If Len(cSubscribe.RequestorGroups) > 0 Then SchedItem.ToolTipMessage += vbCrLf & cSubscribe.RequestorGroups
            ' ReportedAsConnected works as a latch: the connected balloon is shown only on the
            ' change from False to True, and the failure branches reset it.
            If SchedItem.ReportedAsConnected = False Then
                SchedItem.ReportedAsConnected = True 'Suppress repeat messages until after the next failure
                If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEX_Msg(6192), ComService.DisplayName), g_SyncEndpointWindow.PopUpDisplayTime, MELRADEX_Msg(5355), System.Windows.Forms.ToolTipIcon.Info)
            End If
        Catch ex As MELRADEXException
            ' Unlike the success path, the failure branches show a warning balloon on every failed
            ' attempt while g_WarnConnectionChanges is set, not just the first.
            SchedItem.ReportedAsConnected = False
            SchedItem.ToolTipMessage = MELRADEXException.MELRADEX_ExceptionMessage(ex)
            If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEX_Msg(6193), ComService.DisplayName), g_SyncEndpointWindow.PopUpDisplayTime, MELRADEX_Msg(5714), System.Windows.Forms.ToolTipIcon.Warning)
        Catch Exception As Exception

            cMELRADEX.MELRADEX_ErrAttach(Exception:=Exception)
            SchedItem.ReportedAsConnected = False
            SchedItem.ToolTipMessage = String.Format(MELRADEX_Msg(6193), ComService.DisplayName) & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(Exception)
            If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEX_Msg(6193), ComService.DisplayName), g_SyncEndpointWindow.PopUpDisplayTime, MELRADEX_Msg(5357), System.Windows.Forms.ToolTipIcon.Warning)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    ''' <summary>
    ''' Only pushes and pops the routine trace; no other action is taken for a discovered agent.
    ''' </summary>
    Private Sub ServiceSet_AgentDiscovered(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem) Handles ServiceSet.AgentDiscovered
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_AgentDiscovered")
        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on whatever thread raises the event. It checks for shutdown and hands the item to
    ''' ProcessServiceSet on a long-running task. OnlyIfNew is False, so even a scheduler already
    ''' running and licensed is processed again.
    ''' </summary>
    Private Sub ServiceSet_ConnectionEstablished(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem) Handles ServiceSet.ConnectionEstablished
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_ConnectionEstablished")

            If SyncEndpointWindow.ShutDown Then Exit Sub

            Task.Factory.StartNew(Sub() ProcessServiceSet(ServiceItem, False), TaskCreationOptions.LongRunning)
        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the loss and releases the active-scheduler claim if the lost service held it. It then
    ''' runs the UI part on the dispatcher thread, directly when already there and through
    ''' BeginInvoke otherwise.
    ''' </summary>
    Private Sub ServiceSet_ConnectionLost(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, ByVal exMELRADEX As DorleTra.MELRADEXException, ByVal ServiceName As String) Handles ServiceSet.ConnectionLost
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_ConnectionLost")

            If SyncEndpointWindow.ShutDown Then Exit Sub

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection lost to {0}, StatusClientState={1}", ServiceItem.DisplayTraceName, ServiceItem.StatusClientState) & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(exMELRADEX), True, True)

            SyncLock g_UtilityLock
                ' Clearing the claim lets GetJobDefinitionsAndExecute accept definitions from
                ' another scheduler; while it stays set, every other service is refused.
                If ServiceItem Is m_ActiveSchedulerAgent Then m_ActiveSchedulerAgent = Nothing
            End SyncLock

            ' ConnectionStatusChanged and SetAppStatusIcon touch window state, so they run on the
            ' dispatcher thread; BeginInvoke queues the call without waiting for it.
            If Thread.CurrentThread Is g_SyncEndpointWindow.Dispatcher.Thread Then
                ProcessServiceSet_ConnectionLost(ServiceItem)
            Else
                g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() ProcessServiceSet_ConnectionLost(ServiceItem)))
            End If
        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the lost service's entry in g_Servers and sets a tooltip chosen by whether the service
    ''' still carries the Scheduler bit. It then refreshes the item's and the application's status
    ''' icons. A connection-lost balloon is shown only if the item had been reported connected. Exit
    ''' For ends the search only after such a match; otherwise the loop keeps scanning.
    ''' </summary>
    Private Sub ProcessServiceSet_ConnectionLost(ByVal ServiceItem As ComServiceItem)
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessServiceSet_ConnectionLost")

            For Each schedItem In g_Servers
                'Locate the associated server
                If schedItem.ComService Is ServiceItem Then
                    'Reset the connection status icon
                    If (schedItem.ComService.ServiceConfigsFlags And Server_ServiceConfigsFlags.Scheduler) <> 0 Then
                        schedItem.ToolTipMessage = MELRADEX_Msg(6194)
                    Else
                        schedItem.ToolTipMessage = MELRADEX_Msg(6185)
                    End If
                    schedItem.ConnectionStatusChanged()
                    g_SyncEndpointWindow.SetAppStatusIcon()
                    ' Clearing ReportedAsConnected re-arms the connected balloon in the subscribe
                    ' routines for the next successful connection.
                    If schedItem.ReportedAsConnected Then
                        schedItem.ReportedAsConnected = False
                        If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEX_Msg(5715), ServiceItem.DisplayName), g_SyncEndpointWindow.PopUpDisplayTime, MELRADEX_Msg(5716), System.Windows.Forms.ToolTipIcon.Error)
                        Exit For
                    End If
                End If
            Next
        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    ''' <summary>
    ''' Only logs the access name and service name; no reconnect work starts from this event.
    ''' </summary>
    Private Sub ServiceSet_ConnectionRecovered(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, ByVal ServiceName As String) Handles ServiceSet.ConnectionRecovered
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ServiceSet_ConnectionRecovered AccessName={0}, ServiceName={1}", ServiceItem.AccessName, ServiceName), True, True)
    End Sub

    ''' <summary>
    ''' Connects to a service, ignores services without the Scheduler bit, and passes schedulers to
    ''' ConnectToScheduler on the dispatcher thread. Two guards limit overlap. A per-item list stops
    ''' the same service being processed twice at once. g_ConnectingToScheduler stops a second
    ''' scheduler connect while one is under way. OnlyIfNew is passed through unchanged.
    ''' </summary>
    Public Sub ProcessServiceSet(ByVal ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, ByVal OnlyIfNew As Boolean)
        Dim RoutineEntryCnt As Integer

        'Used to prevent call nesting
        Static ActiveServiceItems As New List(Of ComServiceItem)
        ' The Static list is shared by all calls. Membership is tested and added under its own
        ' lock, and the Finally removes it, so a second call for the same item arriving meanwhile
        ' returns at once. On the BeginInvoke path the item is removed as soon as the call is
        ' queued, so the guard covers the connect and flag checks, not ConnectToScheduler itself.
        SyncLock ActiveServiceItems
            If ActiveServiceItems.Contains(ServiceItem) Then Exit Sub
            ActiveServiceItems.Add(ServiceItem)
        End SyncLock
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessServiceSet")

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                With ServiceItem
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} AutoDiscovered={1}, ServiceConfigsFlags={2}", .DisplayName, .AutoDiscovered, .ServiceConfigsFlags.ToString), True, True)
                End With
            End If

            With ServiceItem
                'Try to establish a connection
                Dim ex As MELRADEXException = Nothing
                ' A failed connect exits without reporting the exception filled by
                ' StatusConnectToService, and g_ConnectingToScheduler is left untouched.
                If Not .StatusConnectToService(ex) Then Exit Sub

                ' Services without the Scheduler bit are logged and skipped before the connecting
                ' flag is set, so they never hold up a scheduler connect.
                If (ServiceItem.ServiceConfigsFlags And Server_ServiceConfigsFlags.Scheduler) = 0 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring service={0} because it is not a Scheduler. ", ServiceItem.DisplayName), True, True)
                    Exit Sub
                End If

                'Skip over events that dup names (Sometimes get an early ServiceConfigsFlags of zero)
                If g_ConnectingToScheduler Then Exit Sub
                ' Set here and cleared by ConnectToScheduler on its non-starting and failure
                ' paths, or by ConnectToSchedulerWorker's Finally. When a worker starts, the flag
                ' therefore stays True for the whole worker run, and any other scheduler arriving
                ' meanwhile returns at the check above.
                g_ConnectingToScheduler = True

                'We are called on the wrong thread when processing a ConnectionEstablished event. In this situation we are
                'assured that there is an existing call stack in our thread that will finish processing the update and
                'start the additional thread for the master connection. This handles the situation where the backup is in a
                'deep loop executing an infinite number of jobs. This situation happens frequently when running in the debugger
                'where the backup is in a minority. This may also be caused by a race condition that happens when starting
                ' a large number of processes (such as 20 processes)

                If Thread.CurrentThread Is g_SyncEndpointWindow.Dispatcher.Thread Then
                    ' MarkAsScheduler is passed as True, so a configuration record created by
                    ' ConnectToScheduler receives the Scheduler bit.
                    ConnectToScheduler(ServiceItem, OnlyIfNew, True)
                Else
                    g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() ConnectToScheduler(ServiceItem, OnlyIfNew, True)))
                End If
            End With

        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            SyncLock ActiveServiceItems
                ActiveServiceItems.Remove(ServiceItem)
            End SyncLock
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    '''<summary>Check if an auto discovery has kicked off a master scheduler connection</summary>
    ''' <remarks>
    ''' Note: this also marks the Scheduler ready to receive requests as the scheduler may save this setting to access.xml on shutdown.
    '''   This avoids the problem where the machine was a slave during shutdown and then becomes master master at startup. 
    '''   If we didn't do this, then no connection would be established to auto-discovered apps upon startup until the backup comes up for the first time. 
    '''</remarks> 
    Friend Function ConnectToScheduler(ByVal ServiceItem As ComServiceItem, ByVal OnlyIfNew As Boolean, ByVal MarkAsScheduler As Boolean) As Boolean
        ' Returns True only when a ConnectToSchedulerWorker task was started. The check runs while
        ' holding the database mutex, so the worker's own LockDBUpdates, on another thread, waits
        ' until the Finally below releases it. Every path that starts no worker clears
        ' g_ConnectingToScheduler so the next event can try again.
        Dim RoutineEntryCnt As Integer
        ConnectToScheduler = False
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectToScheduler")

            'Prevent processing to the database while we process this event
            'Wait for local database update to free up
            LockDBUpdates()

            Dim ServerItem As SchedulerServiceItem = Nothing

            For Each currentSchedulerServiceItem In g_Servers
                If currentSchedulerServiceItem.ComService Is ServiceItem Then
                    ServerItem = currentSchedulerServiceItem
                    ' With OnlyIfNew, a scheduler already running and licensed needs no new
                    ' connection, so the event is dropped; ConnectionEstablished passes False and
                    ' never takes this branch.
                    If OnlyIfNew AndAlso ServerItem.SchedulerRunning AndAlso currentSchedulerServiceItem.Licensed Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring event for {0} since OnlyIfNew=True and SchedulerRunning and Licensed.", currentSchedulerServiceItem.DisplayName), True, True)
                        g_ConnectingToScheduler = False
                        Exit Function
                    End If
                    Exit For
                End If
            Next

            'Create service configuration record for the service
            If ServerItem Is Nothing Then
                ' No item exists yet, so a service configuration record is found or created for
                ' the server name with the fixed flag and binding values cast here;
                ' MarkAsScheduler then ORs in the Scheduler bit without clearing others.
                Dim ServiceCfg As ServiceConfig = ServiceSet.clsValriRia.FindOrCreateServiceConfig(ServiceItem.ComServerName, "", CType(32, AgentConfig_Flags), CType(2, BindingTypes), Nothing, 0, Nothing)
                If MarkAsScheduler Then ServiceCfg.Flags = ServiceCfg.Flags Or Server_ServiceConfigsFlags.Scheduler
                ServerItem = New SchedulerServiceItem(ServiceCfg, ServiceItem)

                ' The collection is rebuilt from a sorted copy rather than inserted into, which
                ' keeps g_Servers in the same order LoadServersList produces.
                Dim tmpSched As New List(Of SchedulerServiceItem)(g_Servers)
                tmpSched.Add(ServerItem)
                tmpSched.Sort()
                g_Servers.Clear()
                For Each currentSchedulerServiceItem In tmpSched
                    g_Servers.Add(currentSchedulerServiceItem)
                Next
            End If

            ' The service must carry the Scheduler bit, and the retry time set by the previous
            ' worker run must have passed. The worker sets NextConnectionAttempt three minutes
            ' ahead. If a worker started at time T, an event at T plus two minutes is logged and
            ' ignored. One at T plus three minutes starts a new worker.
            If (ServiceItem.ServiceConfigsFlags And Server_ServiceConfigsFlags.Scheduler) <> 0 AndAlso Date.UtcNow >= ServerItem.NextConnectionAttempt Then
                ConnectToScheduler = True
                ' The worker runs on a thread-pool task and blocks in LockDBUpdates until this
                ' routine's Finally releases the mutex.
                g_SchedConnectTask = Task.Factory.StartNew(Sub() ConnectToSchedulerWorker(ServerItem))
            Else

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring event. IsScheduler={0}, NextConnectionAttempt.ToLocalTime={1}", (ServiceItem.ServiceConfigsFlags And Server_ServiceConfigsFlags.Scheduler) <> 0, ServerItem.NextConnectionAttempt.ToLocalTime), True, True)
                g_ConnectingToScheduler = False
            End If

        Catch Exception As Exception
            MELRADEX_AssertErrAttach(Exception) 'If this happens we really don't have a useful way of handling the exception
            ' Clearing the flag on failure keeps one error from blocking every later scheduler
            ' connect.
            g_ConnectingToScheduler = False
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            ' Released on the same thread that acquired it above; Mutex ownership is per thread,
            ' so a release from another thread would throw.
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Subscribes to the chosen scheduler and, on success, fetches and runs its job definitions. It
    ''' holds the database mutex for its whole run. That includes the waits in
    ''' GetJobDefinitionsAndExecute and the import in UpdateJobDefinitionsAndLaunch, which re-enter
    ''' the mutex on this thread. The Finally releases the mutex and clears g_ConnectingToScheduler,
    ''' ending the connect cycle ProcessServiceSet started.
    ''' </summary>
    Private Sub ConnectToSchedulerWorker(ByVal SchedItem As SchedulerServiceItem)
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectToSchedulerWorker")

            'Wait for local database update to free up
            LockDBUpdates()

            With SchedItem
                ' Set before anything else so that even a failed or shut-down attempt keeps
                ' ConnectToScheduler from starting another worker for this item for three minutes.
                .NextConnectionAttempt = Date.UtcNow.AddMinutes(3)
                ' Exit Sub here still runs the outer Finally, so the mutex is released and the
                ' connecting flag cleared.
                If SyncEndpointWindow.ShutDown Then Exit Sub

                'Create a susbcription
                Dim cSubscribe As New ZendaTec.SubscribeRequest
                With cSubscribe
                    'Get all status details
                    .DBGuid = Guid.Empty
                    .DetailsNeeded = SubscribeRequest.StatusDetailFlags.ObjectChanges Or SubscribeRequest.StatusDetailFlags.ClientJobProgress Or SubscribeRequest.StatusDetailFlags.JobProgressWritten
                    If SchedItem.ComService Is ServiceSet.LocalServiceItem Then .DetailsNeeded = .DetailsNeeded Or SubscribeRequest.StatusDetailFlags.SchedulerProgress
                    .JobId = Guid.Empty 'Get jobs from all workstations
                    .RequestorGroups = ""
                End With

                'Do a Subscribe To Scheduler on the service and select all job updates
                'Note: Subscribe will timeout after 15 minutes if not heard from, at which time the scheduler will clear the subscription
                Try
                    SchedItem.ToolTipMessage = ""
                    ' Licensed and ConfiguredOnServer stay False while StatusSubscribe runs and
                    ' become True only after it returns. If it throws, they remain False, which
                    ' also skips the job-definition request below.
                    SchedItem.Licensed = False ' prevent sending commands just in case we get an event in the middile of trying to subscribe
                    SchedItem.ConfiguredOnServer = False
                    SchedItem.ComService.StatusSubscribe(cSubscribe)
                    SchedItem.Licensed = True
                    SchedItem.ConfiguredOnServer = True

                    If Len(cSubscribe.RequestorGroups) > 0 Then SchedItem.ToolTipMessage += vbCrLf & cSubscribe.RequestorGroups


                    If SchedItem.ReportedAsConnected = False Then
                        SchedItem.ReportedAsConnected = True 'Suppress repeat messages until after the next failure
                        If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(String.Format(MELRADEX_Msg(6192), SchedItem.ComService.DisplayName), g_SyncEndpointWindow.PopUpDisplayTime, MELRADEX_Msg(5355), System.Windows.Forms.ToolTipIcon.Info)
                    End If

                Catch Exception As Exception
                    cMELRADEX.MELRADEX_ErrAttach(Exception:=Exception)
                    SchedItem.ReportedAsConnected = False
                    ' On failure ReportedAsConnected stays False, so the next success shows the
                    ' connected balloon again, and the tooltip carries the failure reason.
                    SchedItem.ToolTipMessage = String.Format(MELRADEX_Msg(5717), SchedItem.ComService.DisplayName) & MELRADEXException.MELRADEX_ExceptionMessage(Exception)
                    If g_WarnConnectionChanges Then g_ClientConfig.DisplayBalloonTip(SchedItem.ToolTipMessage, g_SyncEndpointWindow.PopUpDisplayTime, MELRADEX_Msg(5357), System.Windows.Forms.ToolTipIcon.Warning)
                End Try

                ' A shutdown begun during the subscribe stops the worker here, before any UI
                ' update or job request. Past this point, definitions are requested only when the
                ' service is connected, the subscribe succeeded and the Scheduler bit is set.
                ' ScheduleId 0 skips the single-schedule check, so every running job is cancelled
                ' first.
                If SyncEndpointWindow.ShutDown Then Exit Sub

                'Update the connection status icon
                g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() SchedItem.ConnectionStatusChanged()))

                'Make sure we have the latest job definitions
                If .ComService.StatusConnected AndAlso SchedItem.Licensed AndAlso (SchedItem.ComService.ServiceConfigsFlags And Server_ServiceConfigsFlags.Scheduler) <> 0 Then GetJobDefinitionsAndExecute(SchedItem.ComService, SchedItem, 0)

            End With

            'Update the connection status icon
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() SchedItem.ConnectionStatusChanged()))
            ' Both refreshes are posted to the dispatcher because this worker runs on a task
            ' thread.
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() g_SyncEndpointWindow.SetAppStatusIcon()))

        Catch Exception As Exception
            MELRADEX_AssertErrAttach(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            g_LockDBUpdates.ReleaseMutex()
            ' Cleared only after the mutex is released; a ProcessServiceSet call arriving before
            ' this line still sees the flag set and returns.
            g_ConnectingToScheduler = False
            cMELRADEX.ThreadRelease()
        End Try
    End Sub


    '''<summary>Accept any Job definitions sent from the server (must be asked for them) and start the monitor job thread</summary>
    Private Sub GetJobDefinitionsAndExecute(ByVal ComServiceItem As ComServiceItem, ByVal SchedItem As SchedulerServiceItem, ByVal ScheduleId As Integer)
        ' Requests job definitions from one scheduler and launches them. It claims the scheduler
        ' as the active source and cancels every running MonitorJob. It waits up to five minutes
        ' for other local schedules to settle and clears g_MonitorJobs. It waits the service's
        ' job-request delay, then sends RequestJobDefs and acts on the reply. A nonzero ScheduleId
        ' drops the call if that schedule's job is already running.
        Dim RoutineEntryCnt As Integer
        ' Static across calls and set False in the Finally of the first call, even one that
        ' returned early, so the minimum delay below applies only if that first call reaches it.
        Static FirstRequest As Boolean = True
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetJobDefinitionsAndExecute")

            'Create the Job Definitions
            SyncLock g_UtilityLock
                ' Once a service has been claimed, requests from any other service are logged and
                ' dropped until ServiceSet_ConnectionLost clears the claim; repeat requests from
                ' the claimed service pass.
                If m_ActiveSchedulerAgent IsNot Nothing AndAlso ComServiceItem IsNot m_ActiveSchedulerAgent Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring attempt to get jobs from {0} since we are already reciving jobs from {1}. ", ComServiceItem.DisplayName, m_ActiveSchedulerAgent.DisplayName), True, True)
                    Exit Sub
                End If
                m_ActiveSchedulerAgent = ComServiceItem
                ' ScheduleId is an Integer used as a condition, so any nonzero value is True. For
                ' ScheduleId 7 with a running job for schedule 7 the call is ignored, and Exit Sub
                ' leaves the SyncLock, releasing it. With 0 this loop is skipped.
                If ScheduleId Then
                    For Each jobDef In g_MonitorJobs
                        If jobDef.ScheduleId = ScheduleId AndAlso jobDef.IsRunning Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring event because the job is already running. ", True, True)
                            Exit Sub
                        End If
                    Next
                End If
            End SyncLock

            SchedItem.JobStartsArePending = True
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() g_SyncEndpointWindow.SetAppStatusIcon()))

            Dim cancelledJobList As New List(Of MonitorJob)
            ' Each pass scans the jobs under the lock, records every job it looks at, and stops at
            ' the first running one. That job is cancelled outside the lock, so Cancel never runs
            ' while g_UtilityLock is held. With jobs A running, B idle and C running, pass one
            ' cancels A. Pass two skips A, records B and cancels C. Pass three finds nothing new
            ' and ends the loop.
            Do
                Dim cancelJobDef As MonitorJob = Nothing
                SyncLock g_UtilityLock
                    For Each MonitorJob In g_MonitorJobs
                        If cancelledJobList.Contains(MonitorJob) Then Continue For
                        cancelledJobList.Add(MonitorJob)
                        If MonitorJob.IsRunning Then
                            cancelJobDef = MonitorJob
                            Exit For
                        End If
                    Next
                End SyncLock
                If cancelJobDef Is Nothing Then Exit Do
                cancelJobDef.Cancel()
            Loop

            'Wait for all other active schedules to complete before starting requested jobs
            Dim TimeOutAt As Date = Date.UtcNow.AddMinutes(5)
            ' Polls every two seconds until no schedule has a status other than H or R, or the
            ' count comes back null; after five minutes the routine continues even if schedules
            ' are still active.
            Do While Date.UtcNow < TimeOutAt
                Dim CountObj As Object = Nothing
                cAdoNet.ExecuteCmd("Select count(*) from Schedules where (Status <> 'H' and Status <> 'R') ", CommandType.Text, 600, Nothing, Nothing, CountObj)
                If CountObj Is Nothing OrElse CInt(CountObj) = 0 Then Exit Do
                cMELRADEX.MELRADEX_Sleep(2000)
            Loop

            SyncLock g_UtilityLock
                ' Jobs are cleared only after the cancel pass and the wait, so when definitions
                ' arrive CreateMonitorJobs rebuilds the list from the updated schedules.
                g_MonitorJobs.Clear()
            End SyncLock

            'Note: only do this after we have confirmed that a connection exists. connectToMaster may cause an exception to be thrown, which results in the master in a loop terminating the program. 
            ' As such, it cannot be called from HandleUserConnectTo.
            Dim ServiceStatusVals As ZendaTec.StatusServiceStatus = ComServiceItem.StatusGetServiceStatus
            ' A delay equal to Nothing, zero for a number, is replaced by a random whole number of
            ' seconds: 296 * Rnd() + 5 lies in [5, 301) and Int floors it to 5 through 300. For
            ' example Rnd() returning 0.5 gives 148 + 5 = 153 seconds.
            If ServiceStatusVals.JobRequestDelay = Nothing Then
                ServiceStatusVals.JobRequestDelay = CInt(Int(296 * Rnd() + 5))
            End If

            ' On the first request the delay is at least ten seconds: 5 becomes 10, while 25 is
            ' kept.
            If FirstRequest AndAlso ServiceStatusVals.JobRequestDelay < 10 Then ServiceStatusVals.JobRequestDelay = 10

            ' Sleeps one second at a time so program termination is noticed within about a second;
            ' the database mutex held by the caller stays held for the whole delay.
            For i = 1 To ServiceStatusVals.JobRequestDelay
                If cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub
                cMELRADEX.MELRADEX_Sleep(1000)
            Next

            'Send the command to the service to request the master to send us jobs and wait for a response. This is done to prevent sending jobs to
            ' a server whose scheduler is not configured.
            Dim cComRequest As New CommandRequest
            'Send the command to the master service to request the master to send us all Job schedules
            cComRequest.CommandType = CommandRequest.CommandTypes.RequestJobDefs
            ' GetClientSecurityGroups returns an empty string, so the request carries no groups;
            ' the machine name identifies this client to the scheduler.
            cComRequest.RequestorGroups = GetClientSecurityGroups()
            cComRequest.RequestorMachine = Environment.MachineName
            ' The reply is read back from the same request object: ExData on error, otherwise
            ' CommandText and DBGuid used by the import.
            ComServiceItem.StatusSendCommand(cComRequest)
            ' A shutdown starting during the request skips all status updates; the Finally still
            ' clears JobStartsArePending.
            If SyncEndpointWindow.StartingShutDown Then Exit Sub

            If cComRequest.ExData IsNot Nothing Then
                'An error was returned so we know that the scheduler is not configured
                Dim Exception As MELRADEXException = cComRequest.ExData.CreateMELRADEXException(cMELRADEX)

                SchedItem.ConfiguredOnServer = False
                ' The error text decides the state. A message containing the word Scheduler marks
                ' the scheduler as not running and unlicensed; any other error marks it as running
                ' and licensed. In both cases ConfiguredOnServer is False, and a balloon is shown
                ' regardless of g_WarnConnectionChanges.
                If Exception.Message.Contains("Scheduler") Then
                    SchedItem.SchedulerRunning = False
                    SchedItem.Licensed = False
                Else
                    SchedItem.SchedulerRunning = True
                    SchedItem.Licensed = True
                End If
                SchedItem.ToolTipMessage = MELRADEXException.MELRADEX_ExceptionMessage(Exception)
                g_ClientConfig.DisplayBalloonTip(SchedItem.ToolTipMessage, g_SyncEndpointWindow.PopUpDisplayTime, MELRADEX_Msg(6284), System.Windows.Forms.ToolTipIcon.Error)

            Else
                SchedItem.ToolTipMessage = ""
                ' Comparing a String to Nothing with = treats Nothing and an empty string alike,
                ' so either one takes the Else branch and marks the server as having no
                ' definitions for this client.
                If Not cComRequest.CommandText = Nothing Then
                    'Command text supplied so this server has a job definition for us so we are licensed.
                    SchedItem.SchedulerRunning = True
                    SchedItem.Licensed = True
                    SchedItem.ConfiguredOnServer = True

                    ' Imports the definitions and starts the jobs on this thread, which already
                    ' owns the database mutex when called from the worker or the remote-change
                    ' path.
                    UpdateJobDefinitionsAndLaunch(cComRequest)
                Else
                    SchedItem.SchedulerRunning = False
                    SchedItem.Licensed = False
                    SchedItem.ConfiguredOnServer = False
                    SchedItem.ToolTipMessage = String.Format(MELRADEX_Msg(6285), ComServiceItem.DisplayName)
                    g_ClientConfig.DisplayBalloonTip(SchedItem.ToolTipMessage, g_SyncEndpointWindow.PopUpDisplayTime, MELRADEX_Msg(6286), System.Windows.Forms.ToolTipIcon.Info)
                End If
            End If

            'Update the connection status icon
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() SchedItem.ConnectionStatusChanged()))
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() g_SyncEndpointWindow.SetAppStatusIcon()))

        Catch Exception As Exception
            MELRADEX_AssertErrAttach(Exception)
        Finally
            ' The Finally runs on every exit, including the early ones, so the pending flag is
            ' cleared whenever this routine returns.
            SchedItem.JobStartsArePending = False
            FirstRequest = False
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    '''<summary>Return a string that contains the logged in users list of groups</summary>
    Public Function GetClientSecurityGroups() As String
        ' Returns an empty string on every call; the result fills RequestorGroups in the
        ' job-definition command and in the local subscription.
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetClientSecurityGroups")

            Return ""
        Catch Exception As Exception
            MELRADEX_AssertErrAttach(Exception)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Function

    '''<summary>Perform any local database operations that need to occur when the local database is updated</summary>
    Private Sub PerformLocalUpdates(ByVal ImportDB As SyncDBLib.DBTables)
        ' Merges an imported snapshot, ImportDB, into the local tables while holding the database
        ' mutex. Most tables first drop local rows missing from the import, then update or insert
        ' each import row by key; some keep chosen local values. If the GUID read after the
        ' control rows are applied differs from the start value, every local row of the
        ' GUID-filtered tables is dropped and recreated from the import. Relations whose paths,
        ' rules or job steps changed get a rescan flag.
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PerformLocalUpdates")

            'Update the main SPI database
            LockDBUpdates()

            'Fill all datatables
            With cSyncDBAccess
                ' Constraints are off while the tables are refilled one at a time; turning them
                ' back on checks the loaded data and, as for any DataSet, throws
                ' ConstraintException if a constraint is broken.
                .Tables.EnforceConstraints = False
                .DataAdapterFill(.Tables.AgentConfigs)
                .DataAdapterFill(.Tables.AgentConnections)
                .DataAdapterFill(.Tables.AlertData)
                .DataAdapterFill(.Tables.ArchiveRuleIntervals)
                .DataAdapterFill(.Tables.ArchiveRules)
                .DataAdapterFill(.Tables.DesktopFolders)
                .DataAdapterFill(.Tables.JobDefinitions)
                .DataAdapterFill(.Tables.Licenses)
                .DataAdapterFill(.Tables.MonitorIntervals)
                .DataAdapterFill(.Tables.PriorityDefinitions)
                .DataAdapterFill(.Tables.RelationAgents)
                .DataAdapterFill(.Tables.RelationRoots)
                .DataAdapterFill(.Tables.RelationRulePaths)
                .DataAdapterFill(.Tables.RelationRules)
                .DataAdapterFill(.Tables.RootPaths)
                .DataAdapterFill(.Tables.Schedules)
                .DataAdapterFill(.Tables.Security)
                .DataAdapterFill(.Tables.Servers)
                .DataAdapterFill(.Tables.SmtpProfiles)
                .DataAdapterFill(.Tables.MELRADEX_Control)
                .Tables.EnforceConstraints = True
            End With

            'Remove any objects dropped by the master that may be left over.
            Dim FromDBGuid As Guid = New Guid(cSyncCommon.GetDatabaseGUID(False))

            'Note: to keep from breaking compatibility, no changes were made to the DBTables object. As such datasets are not available and the changes are identified by ID 
            ' and not by row deleted condition. Otherwise the cSyncDBAccess.Tables.GetChangesDS command would have been used.

            'We don't have any licensing database changes so delete them if they were downloaded from a master
            For Each [License] In cSyncDBAccess.Tables.Licenses
                ' Every local license row is deleted, and those deletes are written to the
                ' database before the imported license table is copied in.
                [License].Delete()
            Next

            'Licenses - updates
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Licenses)
            ' CopyDataTable brings the imported license rows into the local table, and the second
            ' update writes them.
            MELRADEXDBLib4.MELRADEXAdoNet.CopyDataTable(ImportDB.Licenses, cSyncDBAccess.Tables.Licenses)
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Licenses)

            'Desktop folders - updates
            With cSyncDBAccess.Tables.DesktopFolders
                For Each ImportRow In ImportDB.DesktopFolders
                    ' The upsert pattern used for most tables: find the row by key; if absent,
                    ' create a detached row and set its key; copy the fields; then add the row
                    ' only while it is still Detached. Existing rows are thus updated in place and
                    ' new ones added once.
                    Dim CurrentRow = .FindByDesktopFolderId(ImportRow.DesktopFolderId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .NewDesktopFoldersRow
                        CurrentRow.DesktopFolderId = ImportRow.DesktopFolderId
                    End If
                    'Update matching records
                    CurrentRow.Flags = ImportRow.Flags
                    CurrentRow.FolderDescription = ImportRow.FolderDescription
                    CurrentRow.FolderName = ImportRow.FolderName
                    CurrentRow.LastAlterDate = ImportRow.LastAlterDate
                    CurrentRow.LastAlterUser = ImportRow.LastAlterUser
                    CurrentRow.NextSecurityId = ImportRow.NextSecurityId
                    If CurrentRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.DesktopFolders.AddDesktopFoldersRow(CurrentRow)
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.DesktopFolders)

            'Update matching control records
            With cSyncDBAccess
                For Each ImportRow In ImportDB.MELRADEX_Control
                    ' Control rows are matched by ItemName.
                    Dim CurrentRow = .Tables.MELRADEX_Control.FindByItemName(ImportRow.ItemName)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.MELRADEX_Control.NewMELRADEX_ControlRow
                        CurrentRow.ItemName = ImportRow.ItemName
                    Else
                        'Don't overwrite these necessary values
                        With CurrentRow
                            ' Existing rows named ExecId or Token, or starting with Last, NodeId,
                            ' Jrnl. or USN., keep their local values; the same names arriving with
                            ' no local row are still inserted. For example, a local ExecId row is
                            ' left unchanged, while an imported Token row with no local match is
                            ' added.
                            If .ItemName = "ExecId" OrElse .ItemName = "Token" _
                                OrElse .ItemName.StartsWith("Last") _
                                OrElse .ItemName.StartsWith("NodeId") _
                                OrElse .ItemName.StartsWith("Jrnl.") _
                                OrElse .ItemName.StartsWith("USN.") Then
                                Continue For
                            End If
                        End With
                    End If
                    ' Value and audit fields are copied for new rows and for every existing row
                    ' not skipped above.
                    CurrentRow.CurrencyValue = ImportRow.CurrencyValue
                    CurrentRow.DateValue = ImportRow.DateValue
                    CurrentRow.FloatValue = ImportRow.FloatValue
                    CurrentRow.IntegerValue = ImportRow.IntegerValue
                    CurrentRow.ItemDescription = ImportRow.ItemDescription
                    CurrentRow.AlterDate = ImportRow.AlterDate
                    CurrentRow.AlterUser = ImportRow.AlterUser
                    CurrentRow.StringValue = ImportRow.StringValue
                    If CurrentRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.MELRADEX_Control.AddMELRADEX_ControlRow(CurrentRow)
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MELRADEX_Control)

            ' FromDBGuid holds the database GUID read at the start. After the control rows are
            ' written it is read again, with True as the argument, and both module GUIDs are set
            ' to it. Comparing FromDBGuid with g_RemoteDBGuid in the queries below therefore tests
            ' whether the import changed the database GUID.
            g_LocalDBGuid = New Guid(cSyncCommon.GetDatabaseGUID(True))
            g_RemoteDBGuid = g_LocalDBGuid 'Flag that the database has been updated

            ' Key lists from the import, built once and used by the drop queries below.
            Dim OldScheduleIdList As List(Of Integer) = (From s In ImportDB.Schedules Select s.ScheduleId).ToList 'New list of all schedules from the master
            Dim OldSmtpProfilesList As List(Of String) = (From s In ImportDB.SmtpProfiles Select s.SMTPProfileId).ToList
            ' ToList materialises the rows to drop before any Delete, so deleting does not disturb
            ' the query. A changed GUID selects every local profile; otherwise only profiles whose
            ' id is missing from the import are selected. With an unchanged GUID, local profiles
            ' P1 and P2 and an import holding only P1 drop just P2.
            Dim OldSmtpProfilesDropList As List(Of SyncDBLib.DBTables.SmtpProfilesRow) = (From s In cSyncDBAccess.Tables.SmtpProfiles Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldSmtpProfilesList.Contains(s.SMTPProfileId) Select s).ToList

            'We don't get deletes from the master
            If OldSmtpProfilesDropList.Count > 0 Then
                For Each OldSmtpProfile In OldSmtpProfilesDropList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped SmtpProfile for ProfileId={0}", OldSmtpProfile.SMTPProfileId), True, True)
                    OldSmtpProfile.Delete()
                Next
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.SmtpProfiles)
            End If

            'Smtp profiles - updates
            With cSyncDBAccess.Tables
                For Each ImportRow In ImportDB.SmtpProfiles
                    Dim CurrentRow = .SmtpProfiles.FindBySMTPProfileId(ImportRow.SMTPProfileId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .SmtpProfiles.NewSmtpProfilesRow
                        CurrentRow.SMTPProfileId = ImportRow.SMTPProfileId
                    End If
                    'Update matching records
                    CurrentRow.ConnectionName = ImportRow.ConnectionName
                    CurrentRow.ConnectionName2 = ImportRow.ConnectionName2
                    CurrentRow.Flags = ImportRow.Flags
                    CurrentRow.AlterDate = ImportRow.AlterDate
                    CurrentRow.AlterUser = ImportRow.AlterUser
                    CurrentRow.ReplyAddress = ImportRow.ReplyAddress
                    CurrentRow.SenderAddress = ImportRow.SenderAddress
                    CurrentRow.SenderName = ImportRow.SenderName
                    CurrentRow.SmtpAddress = ImportRow.SmtpAddress
                    CurrentRow.SmtpPort = ImportRow.SmtpPort
                    CurrentRow.SmtpRegister1 = ImportRow.SmtpRegister1
                    CurrentRow.SmtpRegister2 = ImportRow.SmtpRegister2
                    If CurrentRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.SmtpProfiles.AddSmtpProfilesRow(CurrentRow)
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.SmtpProfiles)

            ' Alert data follows the same drop-then-upsert scheme as the SMTP profiles, keyed by
            ' AlertName.
            Dim OldAlertDataList As List(Of String) = (From s In ImportDB.AlertData Select s.AlertName).ToList
            Dim OldAlertDataDropList As List(Of SyncDBLib.DBTables.AlertDataRow) = (From s In cSyncDBAccess.Tables.AlertData Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldAlertDataList.Contains(s.AlertName) Select s).ToList

            If OldAlertDataDropList.Count > 0 Then
                For Each OldAlertDatum In OldAlertDataDropList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped AlertData for AlertName={0}", OldAlertDatum.AlertName), True, True)
                    OldAlertDatum.Delete()
                Next
                cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertData)
            End If

            'AlertData - updates
            With cSyncDBAccess.Tables
                For Each ImportRow In ImportDB.AlertData
                    Dim CurrentRow = .AlertData.FindByAlertName(ImportRow.AlertName)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .AlertData.NewAlertDataRow
                        CurrentRow.AlertName = ImportRow.AlertName
                    End If
                    'Update matching records
                    CurrentRow.AlertAddress = ImportRow.AlertAddress
                    CurrentRow.AlertProfile = ImportRow.AlertProfile
                    CurrentRow.Flags = ImportRow.Flags
                    CurrentRow.LastAlterDate = ImportRow.LastAlterDate
                    CurrentRow.LastAlterUser = ImportRow.LastAlterUser
                    If CurrentRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.AlertData.AddAlertDataRow(CurrentRow)
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AlertData)

            ' Schedules use the same changed-GUID-or-missing drop rule; the drops are written
            ' through SaveDB, which also writes pending changes in every other table it lists.
            Dim OldSchedulesList As List(Of SyncDBLib.DBTables.SchedulesRow) = (From s In cSyncDBAccess.Tables.Schedules Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldScheduleIdList.Contains(s.ScheduleId) Select s).ToList

            'Schedules - drops
            If OldSchedulesList.Count > 0 Then
                For Each OldSchedule In OldSchedulesList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped Schedule for ScheduleId={0}", OldSchedule.ScheduleId), True, True)
                    OldSchedule.Delete()
                Next
                SaveDB()
            End If

            'Schedules - updates
            With cSyncDBAccess
                ' Every listed schedule column is overwritten from the import, including busy,
                ' last-run and status values; CreateMonitorJobs later reads Status, ExecId and
                ' BusyAgentId from these rows.
                For Each ImportRow As SyncDBLib.DBTables.SchedulesRow In ImportDB.Schedules.Rows
                    Dim CurrentRow As SyncDBLib.DBTables.SchedulesRow = .Tables.Schedules.FindByScheduleId(ImportRow.ScheduleId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.Schedules.NewSchedulesRow
                        CurrentRow.ScheduleId = ImportRow.ScheduleId
                    End If
                    'Update current records
                    CurrentRow.AlertThreshold = ImportRow.AlertThreshold
                    CurrentRow.AlertUserId = ImportRow.AlertUserId
                    CurrentRow.BusyAgentId = ImportRow.BusyAgentId
                    CurrentRow.BusyMachine = ImportRow.BusyMachine
                    CurrentRow.BusyProcessId = ImportRow.BusyProcessId
                    CurrentRow.Days = ImportRow.Days
                    CurrentRow.Description = ImportRow.Description
                    CurrentRow.DesktopFolderId = ImportRow.DesktopFolderId
                    CurrentRow.EventLogLevel = ImportRow.EventLogLevel
                    CurrentRow.ExecId = ImportRow.ExecId
                    CurrentRow.FailCount = ImportRow.FailCount
                    CurrentRow.FilterFileSize = ImportRow.FilterFileSize
                    CurrentRow.Flags = ImportRow.Flags
                    With CurrentRow
                        .JobKey = ImportRow.JobKey
                        .AlterDate = ImportRow.AlterDate
                        .AlterUser = ImportRow.AlterUser
                        .LastBytesPerSecond = ImportRow.LastBytesPerSecond
                        .LastCompleted = ImportRow.LastCompleted
                        .LastDuration = ImportRow.LastDuration
                        .LastNumFiles = ImportRow.LastNumFiles
                        .LastNumFilesScanned = ImportRow.LastNumFilesScanned
                        .LastStarted = ImportRow.LastStarted
                        .LoggingLevel = ImportRow.LoggingLevel
                        .LogPath = ImportRow.LogPath
                        .MaxErrorForScript = ImportRow.MaxErrorForScript
                        .Months = ImportRow.Months
                        .NextExecution = ImportRow.NextExecution
                        .NextSchedExec = ImportRow.NextSchedExec
                        .NextSecurityId = ImportRow.NextSecurityId
                        .PriorityId = ImportRow.PriorityId
                        .Repeat = ImportRow.Repeat
                        .RepeatInterval = ImportRow.RepeatInterval
                        .RepeatUntil = ImportRow.RepeatUntil
                        .RetryCount = ImportRow.RetryCount
                        .RetryWait = ImportRow.RetryWait
                        .RunTime = ImportRow.RunTime
                        .SchedInterval = ImportRow.SchedInterval
                        .SchedServer = ImportRow.SchedServer
                        .ScheduleName = ImportRow.ScheduleName
                        .SchedulerUsed = ImportRow.SchedulerUsed
                        .ScheduleType = ImportRow.ScheduleType
                        .ScriptOnFinish = ImportRow.ScriptOnFinish
                        .ScriptOnStart = ImportRow.ScriptOnStart
                        .ScriptWait = ImportRow.ScriptWait
                        .StatsResetInterval = ImportRow.StatsResetInterval
                        .Status = ImportRow.Status
                        .Terminate = ImportRow.Terminate
                        .UserId = ImportRow.UserId
                        .Weekdays = ImportRow.Weekdays
                        .Weeks = ImportRow.Weeks
                        If .RowState = DataRowState.Detached Then cSyncDBAccess.Tables.Schedules.AddSchedulesRow(CurrentRow)
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Schedules)

            ' Relation roots use the same changed-GUID-or-missing drop rule, keyed by RelationId.
            Dim OldRelationRootIdList As List(Of Integer) = (From r In ImportDB.RelationRoots Select r.RelationId).ToList 'New list of all roots from the master
            Dim OldRelationRootsList As List(Of SyncDBLib.DBTables.RelationRootsRow) = (From r In cSyncDBAccess.Tables.RelationRoots Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldRelationRootIdList.Contains(r.RelationId) Select r).ToList

            'Relationship - drops
            If OldRelationRootsList.Count > 0 Then
                For Each OldRelationRoot In OldRelationRootsList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped RelationRoot for RelationId={0}", OldRelationRoot.RelationId), True, True)
                    OldRelationRoot.Delete()
                Next
                SaveDB()
            End If

            'Relationship - updates
            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.RelationRootsRow In ImportDB.RelationRoots.Rows
                    Dim CurrentRow = .Tables.RelationRoots.FindByRelationId(ImportRow.RelationId)
                    ' Busy, last-run, scan and counter fields are copied only when the root is
                    ' new; an existing root keeps its local values for them.
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.RelationRoots.NewRelationRootsRow
                        CurrentRow.RelationId = ImportRow.RelationId
                        CurrentRow.BusyAgentId = ImportRow.BusyAgentId
                        CurrentRow.BusyExecId = ImportRow.BusyExecId
                        CurrentRow.BusyMachine = ImportRow.BusyMachine
                        CurrentRow.BusyProcessId = ImportRow.BusyProcessId
                        CurrentRow.BusyScheduleId = ImportRow.BusyScheduleId
                        ' New roots get LPJobPending added to the imported flags.
                        CurrentRow.Flags = ImportRow.Flags Or RelationFlags.LPJobPending
                        CurrentRow.LastBlocksize = ImportRow.LastBlocksize
                        CurrentRow.LastBytesPerSecond = ImportRow.LastBytesPerSecond
                        CurrentRow.LastCompleted = ImportRow.LastCompleted
                        CurrentRow.LastDuration = ImportRow.LastDuration
                        CurrentRow.LastExecuted = ImportRow.LastExecuted
                        CurrentRow.LastFullScanDate = ImportRow.LastFullScanDate
                        CurrentRow.LastFullScanDuration = ImportRow.LastFullScanDuration
                        CurrentRow.LastFullScanFiles = ImportRow.LastFullScanFiles
                        CurrentRow.LastNumFiles = ImportRow.LastNumFiles
                        CurrentRow.LastNumScanned = ImportRow.LastNumScanned
                        CurrentRow.LastScheduleId = ImportRow.LastScheduleId
                        CurrentRow.NextFileId = ImportRow.NextFileId
                        CurrentRow.NextNodeId = ImportRow.NextNodeId
                        CurrentRow.NextSecurityId = ImportRow.NextSecurityId
                        CurrentRow.ScanSecurDate = ImportRow.ScanSecurDate
                        CurrentRow.SchedulerUsed = ImportRow.SchedulerUsed
                    End If
                    'Update matching records
                    With CurrentRow
                        .Compression = ImportRow.Compression
                        .DesktopFolderId = ImportRow.DesktopFolderId
                        .Encryption = ImportRow.Encryption
                        .IsLPJob = ImportRow.IsLPJob
                        .AlterDate = ImportRow.AlterDate
                        .AlterUser = ImportRow.AlterUser
                        .MaxDeletesCancel = ImportRow.MaxDeletesCancel
                        .MaxDeletesWarning = ImportRow.MaxDeletesWarning
                        .PriorityId = ImportRow.PriorityId
                        .RelationDesc = ImportRow.RelationDesc
                        .RelationName = ImportRow.RelationName
                        .RetryFileCount = ImportRow.RetryFileCount
                        .RetryFileWait = ImportRow.RetryFileWait
                        .UserId = ImportRow.UserId
                        If .RowState = DataRowState.Detached Then
                            cSyncDBAccess.Tables.RelationRoots.AddRelationRootsRow(CurrentRow)
                        Else
                            ' For an existing root, the ForceForRescan and LPJobPending bits come
                            ' from the local row and all other bits from the import. If the local
                            ' row has LPJobPending set and the import has it clear, it stays set.
                            ' If the import has ForceForRescan set and the local row does not, it
                            ' stays clear.
                            .Flags = (.Flags And (RelationFlags.ForceForRescan Or RelationFlags.LPJobPending)) Or (ImportRow.Flags And Not (RelationFlags.ForceForRescan Or RelationFlags.LPJobPending))
                        End If
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)

            ' Drops compare upper-cased server names, so HOST1 and host1 count as one server; the
            ' updates below match rows by ServerId instead.
            Dim OldServerNameList As List(Of String) = (From s In ImportDB.Servers Select s.ServerName.ToUpperInvariant).ToList
            Dim OldServerList As List(Of SyncDBLib.DBTables.ServersRow) = (From s In cSyncDBAccess.Tables.Servers Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldServerNameList.Contains(s.ServerName.ToUpperInvariant) Select s).ToList

            'Servers - drops
            If OldServerList.Count > 0 Then
                For Each OldServersRow In OldServerList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped ServerName={0}", OldServersRow.ServerName), True, True)
                    OldServersRow.Delete()
                Next
                SaveDB()
            End If

            'Servers Table - updates
            With cSyncDBAccess
                For Each ImportRow In ImportDB.Servers
                    Dim CurrentRow As SyncDBLib.DBTables.ServersRow = .Tables.Servers.FindByServerId(ImportRow.ServerId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.Servers.NewServersRow
                        CurrentRow.ServerId = ImportRow.ServerId
                    End If
                    'Update existing records
                    With CurrentRow
                        .AgentReg1 = ImportRow.AgentReg1
                        .AgentReg2 = ImportRow.AgentReg2
                        .ClientCert = ImportRow.ClientCert
                        .ClientId = ImportRow.ClientId
                        .DateChecked = ImportRow.DateChecked
                        .DomainName = ImportRow.DomainName
                        .EventLogLevel = ImportRow.EventLogLevel
                        .Flags = ImportRow.Flags
                        .HasScheduler = ImportRow.HasScheduler
                        .LicensedUse = ImportRow.LicensedUse
                        .MonitorId = ImportRow.MonitorId
                        .NetSubType = ImportRow.NetSubType
                        .NetType = ImportRow.NetType
                        .ProductUse = ImportRow.ProductUse
                        .Provider = ImportRow.Provider
                        .SchedBusyProcessId = ImportRow.SchedBusyProcessId
                        .Security = ImportRow.Security
                        .Security2 = ImportRow.Security2
                        .ServerName = ImportRow.ServerName
                        .ServiceConfigFlags = ImportRow.ServiceConfigFlags
                        .ServiceVersion = ImportRow.ServiceVersion
                        ' Note: if importing a known database from the master SID is updated, otherwise read the SID locally
                        If ImportRow.ServerName.Equals(Environment.MachineName, StringComparison.InvariantCultureIgnoreCase) Then
                            ' For this machine's own row the locally read SID is preferred; the
                            ' imported SID is kept only when the local read returns an empty
                            ' string, as GetLocalMachineSID does after an exception.
                            Dim LocallyReadSID As String = GetLocalMachineSID()
                            If Len(LocallyReadSID) > 0 Then
                                .SID = LocallyReadSID
                            Else
                                .SID = ImportRow.SID
                            End If
                        Else
                            .SID = ImportRow.SID
                        End If
                        .SystemLimitBytesPerMS = ImportRow.SystemLimitBytesPerMS
                        .SystemLimitPercentOfNet = ImportRow.SystemLimitPercentOfNet
                        .SV_Flags = ImportRow.SV_Flags
                        .SV_Type = ImportRow.SV_Type
                        ' AgentTracePath is cleared on every imported server row rather than
                        ' copied.
                        .AgentTracePath = ""
                        .VersionMajor = ImportRow.VersionMajor
                        .VersionMinor = ImportRow.VersionMinor
                        If .RowState = DataRowState.Detached Then
                            cSyncDBAccess.Tables.Servers.AddServersRow(CurrentRow)
                        End If
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Servers)


            'Check which relatonships have changed and need to have a rescan performed
            Dim RelationTestHash As New HashSet(Of Integer)

            'Root Paths - drop old items
            'Find elements that are missing on the backup
            Dim bSavedDB As Boolean = False
            ' RelationTestHash, declared above, collects RelationIds that need a rescan; being a
            ' HashSet it ignores repeats, so a relation reported by several tables is flagged once
            ' at the end.
            Dim dbRowNumber As Integer
            ' Indexes run from the end so that removing rows cannot shift rows still to be
            ' visited.
            For dbRowNumber = cSyncDBAccess.Tables.RootPaths.Count - 1 To 0 Step -1 'We will remove them all so reverse the search to prevent searching from going past the end of the list
                Dim CurrentRow As SyncDBLib.DBTables.RootPathsRow = cSyncDBAccess.Tables.RootPaths.Item(dbRowNumber)
                ' A root path is dropped when the import lacks its RelationId and RootNumber pair,
                ' or when its AgentId has no server row in the import; bSavedDB records that a
                ' SaveDB is needed.
                Dim ImportRow = ImportDB.RootPaths.FindByRelationIdRootNumber(CurrentRow.RelationId, CurrentRow.RootNumber)
                If ImportRow Is Nothing Then
                    '1=>Missing action rules cause record to be dropped
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped RootPath for RelationId={0}, RootNumber={1}, RootPath={2}", CurrentRow.RelationId, CurrentRow.RootNumber, CurrentRow.RootPath), True, True)
                    CurrentRow.Delete()
                    bSavedDB = True
                ElseIf ImportDB.Servers.FindByServerId(CurrentRow.AgentId) Is Nothing Then
                    '2=>Jobs remaining that are linked to missing agents
                    'Note: we do this check so that Desktop can connect if the master was just removed. we are still part of a job, but the sub-job will be run on the backup so dropping the misisng job allows the GUI client to display.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped RootPath for RelationId={0}, RootNumber={1}, RootPath={2}", CurrentRow.RelationId, CurrentRow.RootNumber, CurrentRow.RootPath), True, True)
                    CurrentRow.Delete()
                    bSavedDB = True
                Else
                    CurrentRow = Nothing
                End If

            Next
            ' One SaveDB writes all root-path deletes from the loop above before the upserts
            ' begin.
            If bSavedDB Then SaveDB()


            'Root Paths - update records or add new records
            With cSyncDBAccess
                For Each ImportRow In ImportDB.RootPaths
                    Dim CurrentRow = .Tables.RootPaths.FindByRelationIdRootNumber(ImportRow.RelationId, ImportRow.RootNumber)
                    ' New root paths take identity, set and volume fields only at creation and are
                    ' flagged Master; existing ones keep their local values for those fields.
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.RootPaths.NewRootPathsRow
                        CurrentRow.RelationId = ImportRow.RelationId
                        CurrentRow.RootNumber = ImportRow.RootNumber
                        CurrentRow.RootSetId = ImportRow.RootSetId
                        CurrentRow.DateChecked = ImportRow.DateChecked
                        CurrentRow.Flags = ImportRow.Flags Or RootPathFlags.Master
                        CurrentRow.LastVolumeName = ImportRow.LastVolumeName
                        CurrentRow.LastVolumeSerial = ImportRow.LastVolumeSerial
                    Else
                        'Read link information for the root path
                        With CurrentRow
                            ' An existing root path counts as changed when agent, monitoring, FTP
                            ' profile, source flag, path, server or any flag other than Master
                            ' differs; Master is left out because it is kept locally below.
                            If .AgentId <> ImportRow.AgentId _
                                OrElse .EnableMonitoring <> ImportRow.EnableMonitoring _
                                OrElse .FtpProfileID <> ImportRow.FtpProfileID _
                                OrElse .IsSource <> ImportRow.IsSource _
                                OrElse .RootPath <> ImportRow.RootPath _
                                OrElse .ServerId <> ImportRow.ServerId _
                                OrElse (.Flags And Not RootPathFlags.Master) <> (ImportRow.Flags And Not RootPathFlags.Master) _
                            Then
                                RelationTestHash.Add(.RelationId)
                            End If
                        End With
                    End If
                    With CurrentRow
                        .AgentId = ImportRow.AgentId
                        .ConnectionName = ImportRow.ConnectionName
                        .ConnectionName2 = ImportRow.ConnectionName2
                        .EnableMonitoring = ImportRow.EnableMonitoring
                        .FtpProfileID = ImportRow.FtpProfileID
                        .FtpRegister1 = ImportRow.FtpRegister1
                        .FtpRegister2 = ImportRow.FtpRegister2
                        .IsSource = ImportRow.IsSource
                        .AlterDate = ImportRow.AlterDate
                        .AlterUser = ImportRow.AlterUser
                        .RootPath = ImportRow.RootPath
                        .Security = ImportRow.Security
                        .ServerId = ImportRow.ServerId
                        .ZoneAdj = ImportRow.ZoneAdj
                        'Preserve the master flag
                        If .RowState = DataRowState.Detached Then
                            .Flags = .Flags Or RootPathFlags.Master
                            ' A newly added root path always puts its relation into the rescan
                            ' set.
                            RelationTestHash.Add(.RelationId)
                            cSyncDBAccess.Tables.RootPaths.AddRootPathsRow(CurrentRow)
                        Else
                            ' Existing rows keep their local Master bit and take all other bits
                            ' from the import: a local row with Master stays Master even if the
                            ' import clears it, and one without it stays without it.
                            .Flags = (.Flags And RootPathFlags.Master) Or (ImportRow.Flags And Not RootPathFlags.Master)
                        End If
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RootPaths)

            'JobDefinitions - drops
            'Force a re-scan on changed relationships
            Dim bSavedJobDefs As Boolean = False
            With cSyncDBAccess
                ' The job definition table is reloaded from the database before the drop pass
                ' compares it with the import.
                .DataAdapterFill(.Tables.JobDefinitions)
                For dbRowNumber = .Tables.JobDefinitions.Count - 1 To 0 Step -1 'We will remove them all so reverse the search to prevent searching from going past the end of the list
                    Dim CurrentRow As SyncDBLib.DBTables.JobDefinitionsRow = .Tables.JobDefinitions.Item(dbRowNumber)
                    ' Job steps are keyed by ScheduleId and JobStep; missing steps are deleted
                    ' without adding their relation to the rescan set.
                    Dim ImportRow As SyncDBLib.DBTables.JobDefinitionsRow = ImportDB.JobDefinitions.FindByScheduleIdJobStep(CurrentRow.ScheduleId, CurrentRow.JobStep)
                    If ImportRow Is Nothing Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped JobDefinition for ScheduleId={0}, JobStep={1}, RelationId={2}", CurrentRow.ScheduleId, CurrentRow.JobStep, CurrentRow.RelationId), True, True)
                        CurrentRow.Delete()
                        bSavedJobDefs = True
                    End If
                    'Note: Same results as Relationship ID check so we don't do that check here
                    CurrentRow = Nothing 'Discard the current row
                Next
            End With
            If bSavedJobDefs Then SaveDB()

            'JobDefinitions - updates
            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.JobDefinitionsRow In ImportDB.JobDefinitions.Rows
                    Dim CurrentRow = .Tables.JobDefinitions.FindByScheduleIdJobStep(ImportRow.ScheduleId, ImportRow.JobStep)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.JobDefinitions.NewJobDefinitionsRow
                        CurrentRow.ScheduleId = ImportRow.ScheduleId
                        CurrentRow.JobStep = ImportRow.JobStep
                    Else
                        'Read relationship from the current record
                        With CurrentRow
                            ' When a step moves to another relation, the relation it leaves is
                            ' flagged here, and a newly added step flags the relation it joins.
                            If .RelationId <> ImportRow.RelationId Then
                                RelationTestHash.Add(.RelationId)
                            End If
                        End With
                    End If
                    'Import updated data
                    With CurrentRow
                        .Flags = ImportRow.Flags
                        .AlterDate = ImportRow.AlterDate
                        .AlterUser = ImportRow.AlterUser
                        .RelationId = ImportRow.RelationId
                        If .RowState = DataRowState.Detached Then
                            RelationTestHash.Add(.RelationId)
                            cSyncDBAccess.Tables.JobDefinitions.AddJobDefinitionsRow(CurrentRow)
                        End If
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.JobDefinitions)

            'RelationAgents - drops
            Dim bSavedRelationAgents As Boolean = False
            With cSyncDBAccess
                For dbRowNumber = .Tables.RelationAgents.Count - 1 To 0 Step -1 'We will remove them all so reverse the search to prevent searching from going past the end of the list
                    Dim CurrentRow = .Tables.RelationAgents.Item(dbRowNumber)
                    ' Relation agents are keyed by RelationId and AgentId; dropped or updated
                    ' agents do not add to the rescan set.
                    Dim ImportRow As SyncDBLib.DBTables.RelationAgentsRow = ImportDB.RelationAgents.FindByRelationIdAgentId(CurrentRow.RelationId, CurrentRow.AgentId)
                    If ImportRow Is Nothing Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped RelationAgent for RelationId={0}, AgentId={1}", CurrentRow.RelationId, CurrentRow.AgentId), True, True)
                        CurrentRow.Delete()
                        bSavedRelationAgents = True
                    End If
                    CurrentRow = Nothing
                Next
            End With
            If bSavedRelationAgents Then SaveDB()

            'RelationAgents - updates
            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.RelationAgentsRow In ImportDB.RelationAgents.Rows
                    Dim CurrentRow As SyncDBLib.DBTables.RelationAgentsRow = .Tables.RelationAgents.FindByRelationIdAgentId(ImportRow.RelationId, ImportRow.AgentId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.RelationAgents.NewRelationAgentsRow
                        CurrentRow.RelationId = ImportRow.RelationId
                        CurrentRow.AgentId = ImportRow.AgentId
                    End If
                    'Update existing records
                    With CurrentRow
                        .AgentReg1 = ImportRow.AgentReg1
                        .AgentReg2 = ImportRow.AgentReg2
                        .Flags = ImportRow.Flags
                        .LastAlterDate = ImportRow.LastAlterDate
                        .LastAlterUser = ImportRow.LastAlterUser
                        If .RowState = DataRowState.Detached Then cSyncDBAccess.Tables.RelationAgents.AddRelationAgentsRow(CurrentRow)
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationAgents)

            'MonitorIntervals - drops
            Dim bSavedMonitorIntervals As Boolean = False
            With cSyncDBAccess
                For dbRowNumber = .Tables.MonitorIntervals.Count - 1 To 0 Step -1 'We will remove them all so reverse the search to prevent searching from going past the end of the list
                    Dim CurrentRow = .Tables.MonitorIntervals.Item(dbRowNumber)
                    ' Monitor intervals are keyed by ScheduleId, Weekdays and StartTime, so moving
                    ' an interval's start time appears as a drop of the old row and an insert of a
                    ' new one.
                    Dim ImportRow As SyncDBLib.DBTables.MonitorIntervalsRow = ImportDB.MonitorIntervals.FindByScheduleIdWeekdaysStartTime(CurrentRow.ScheduleId, CurrentRow.Weekdays, CurrentRow.StartTime)
                    If ImportRow Is Nothing Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped MonitorInterval for ScheduleId={0}, IntervalId={1}, Weekdays={2}, StartTime={3}", CurrentRow.ScheduleId, CurrentRow.IntervalId, CurrentRow.Weekdays, CurrentRow.StartTime), True, True)
                        CurrentRow.Delete()
                        bSavedMonitorIntervals = True
                    End If
                    'Note: Same results as Relationship ID check so we don't do that check here
                    CurrentRow = Nothing
                Next
            End With
            If bSavedMonitorIntervals Then SaveDB()

            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.MonitorIntervalsRow In ImportDB.MonitorIntervals.Rows
                    Dim CurrentRow As SyncDBLib.DBTables.MonitorIntervalsRow = .Tables.MonitorIntervals.FindByScheduleIdWeekdaysStartTime(ImportRow.ScheduleId, ImportRow.Weekdays, ImportRow.StartTime)
                    If CurrentRow Is Nothing Then
                        ' A new interval row gets only its ScheduleId here; StartTime and
                        ' Weekdays, the rest of its key, are set with the other fields before the
                        ' row is added.
                        CurrentRow = .Tables.MonitorIntervals.NewMonitorIntervalsRow
                        CurrentRow.ScheduleId = ImportRow.ScheduleId
                    End If
                    'Update existing records
                    With CurrentRow
                        .EndTime = ImportRow.EndTime
                        .FilterFileSize = ImportRow.FilterFileSize
                        .Flags = ImportRow.Flags
                        .IntervalId = ImportRow.IntervalId
                        .AlterDate = ImportRow.AlterDate
                        .AlterUser = ImportRow.AlterUser
                        .PriorityId = ImportRow.PriorityId
                        .StartTime = ImportRow.StartTime
                        .Weekdays = ImportRow.Weekdays
                        If .RowState = DataRowState.Detached Then cSyncDBAccess.Tables.MonitorIntervals.AddMonitorIntervalsRow(CurrentRow)
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.MonitorIntervals)


            'Relationship Rules - drops
            Dim bSavedRelationRules As Boolean = False
            With cSyncDBAccess
                For dbRowNumber = .Tables.RelationRules.Count - 1 To 0 Step -1 'We will remove them all so reverse the search to prevent searching from going past the end of the list
                    Dim CurrentRow = .Tables.RelationRules.Item(dbRowNumber)
                    ' Rules are keyed by RelationId and RuleNumber; a dropped rule puts its
                    ' relation into the rescan set.
                    Dim ImportRow As SyncDBLib.DBTables.RelationRulesRow = ImportDB.RelationRules.FindByRelationIdRuleNumber(CurrentRow.RelationId, CurrentRow.RuleNumber)
                    If ImportRow Is Nothing Then
                        RelationTestHash.Add(CurrentRow.RelationId)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped RelationRule for RelationId={0}, RuleNumber={1}", CurrentRow.RelationId, CurrentRow.RuleNumber), True, True)
                        CurrentRow.Delete()
                        bSavedRelationRules = True
                    End If
                    CurrentRow = Nothing
                Next
            End With
            If bSavedRelationRules Then SaveDB()

            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.RelationRulesRow In ImportDB.RelationRules.Rows
                    Dim CurrentRow As SyncDBLib.DBTables.RelationRulesRow = .Tables.RelationRules.FindByRelationIdRuleNumber(ImportRow.RelationId, ImportRow.RuleNumber)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.RelationRules.NewRelationRulesRow
                        CurrentRow.RelationId = ImportRow.RelationId
                        CurrentRow.RuleNumber = ImportRow.RuleNumber
                    Else
                        With CurrentRow
                            ' A rule counts as changed when any compared matching, date, size,
                            ' attribute, history or method field differs; fields copied below but
                            ' not compared, such as the user, group, share, restore and busy-retry
                            ' values, do not trigger a rescan.
                            If .ArchiveRuleId <> ImportRow.ArchiveRuleId OrElse .DateHigh <> ImportRow.DateHigh OrElse .DateLow <> ImportRow.DateLow OrElse .DateRelative <> ImportRow.DateRelative OrElse .DeleteFileSize <> ImportRow.DeleteFileSize OrElse .DoSubs <> ImportRow.DoSubs OrElse .ExcludeAttr <> ImportRow.ExcludeAttr OrElse .FileMask <> ImportRow.FileMask OrElse .FilterFileSize <> ImportRow.FilterFileSize OrElse .Flags <> ImportRow.Flags OrElse .Flags2 <> ImportRow.Flags2 OrElse .FolderExcludeAttr <> ImportRow.FolderExcludeAttr OrElse .FolderForceAttrOff <> ImportRow.FolderForceAttrOff OrElse .FolderForceAttrOn <> ImportRow.FolderForceAttrOn OrElse .FolderIncludeAttr <> ImportRow.FolderIncludeAttr OrElse .ForceAttrOff <> ImportRow.ForceAttrOff OrElse .ForceAttrOn <> ImportRow.ForceAttrOn OrElse .IncludeAttr <> ImportRow.IncludeAttr OrElse .Method <> ImportRow.Method OrElse .SaveHistory <> ImportRow.SaveHistory OrElse .SubDir <> ImportRow.SubDir Then RelationTestHash.Add(.RelationId)
                        End With
                    End If
                    'Update existing records
                    With CurrentRow
                        .ArchiveRuleId = ImportRow.ArchiveRuleId
                        .DateHigh = ImportRow.DateHigh
                        .DateLow = ImportRow.DateLow
                        .DateRelative = ImportRow.DateRelative
                        .DeleteFileSize = ImportRow.DeleteFileSize
                        .DoSubs = ImportRow.DoSubs
                        .ExcludeAttr = ImportRow.ExcludeAttr
                        .FileMask = ImportRow.FileMask
                        .FilterFileSize = ImportRow.FilterFileSize
                        .Flags = ImportRow.Flags
                        .Flags2 = ImportRow.Flags2
                        .FolderExcludeAttr = ImportRow.FolderExcludeAttr
                        .FolderForceAttrOff = ImportRow.FolderForceAttrOff
                        .FolderForceAttrOn = ImportRow.FolderForceAttrOn
                        .FolderIncludeAttr = ImportRow.FolderIncludeAttr
                        .ForceAttrOff = ImportRow.ForceAttrOff
                        .ForceAttrOn = ImportRow.ForceAttrOn
                        .IncludeAttr = ImportRow.IncludeAttr
                        .AlterDate = ImportRow.AlterDate
                        .AlterUser = ImportRow.AlterUser
                        .Method = ImportRow.Method
                        .MigratedUserPassword = ImportRow.MigratedUserPassword
                        .NewGroupName = ImportRow.NewGroupName
                        .NewShareName = ImportRow.NewShareName
                        .NewUserName = ImportRow.NewUserName
                        .RestoreDate = ImportRow.RestoreDate
                        .RetryBusyCount = ImportRow.RetryBusyCount
                        .RetryBusyWait = ImportRow.RetryBusyWait
                        .SaveHistory = ImportRow.SaveHistory
                        .SubDir = ImportRow.SubDir
                        If .RowState = DataRowState.Detached Then
                            RelationTestHash.Add(.RelationId)
                            cSyncDBAccess.Tables.RelationRules.AddRelationRulesRow(CurrentRow)
                        End If
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRules)


            'Relationship Rule Paths - drops
            Dim bSavedRulePaths As Boolean = False
            With cSyncDBAccess
                For dbRowNumber = .Tables.RelationRulePaths.Count - 1 To 0 Step -1 'We will remove them all so reverse the search to prevent searching from going past the end of the list
                    Dim CurrentRow = .Tables.RelationRulePaths.Item(dbRowNumber)
                    ' Rule paths are keyed by RelationId, RuleNumber and RootNumber; a drop puts
                    ' its relation into the rescan set.
                    Dim ImportRow As SyncDBLib.DBTables.RelationRulePathsRow = ImportDB.RelationRulePaths.FindByRelationIdRuleNumberRootNumber(CurrentRow.RelationId, CurrentRow.RuleNumber, CurrentRow.RootNumber)
                    If ImportRow Is Nothing Then
                        RelationTestHash.Add(CurrentRow.RelationId)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped RelationRulePath for RelationId={0}, RootNumber={1}, RuleNumber={2}", CurrentRow.RelationId, CurrentRow.RootNumber, CurrentRow.RuleNumber), True, True)
                        CurrentRow.Delete()
                        bSavedRulePaths = True
                    End If
                    'Note: Same results as Relationship ID check so we don't do that check here
                    CurrentRow = Nothing
                Next
            End With
            If bSavedRulePaths Then SaveDB()

            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.RelationRulePathsRow In ImportDB.RelationRulePaths.Rows
                    Dim CurrentRow = .Tables.RelationRulePaths.FindByRelationIdRuleNumberRootNumber(ImportRow.RelationId, ImportRow.RuleNumber, ImportRow.RootNumber)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.RelationRulePaths.NewRelationRulePathsRow
                        CurrentRow.RelationId = ImportRow.RelationId
                        CurrentRow.RootNumber = ImportRow.RootNumber
                        CurrentRow.RuleNumber = ImportRow.RuleNumber
                    Else
                        'Read original values
                        With CurrentRow
                            ' For an existing rule path only a changed Action flags a rescan; a
                            ' change in Flags alone does not.
                            If .Action <> ImportRow.Action Then RelationTestHash.Add(.RelationId)
                        End With
                    End If
                    'Update existing records
                    With CurrentRow
                        .Action = ImportRow.Action
                        .Flags = ImportRow.Flags
                        .AlterDate = ImportRow.AlterDate
                        .AlterUser = ImportRow.AlterUser
                        .RelationId = ImportRow.RelationId
                        If .RowState = DataRowState.Detached Then
                            RelationTestHash.Add(.RelationId)
                            cSyncDBAccess.Tables.RelationRulePaths.AddRelationRulePathsRow(CurrentRow)
                        End If
                    End With
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRulePaths)

            Dim OldAgentConfigIdsList As List(Of String) = (From a In ImportDB.AgentConfigs Select a.AgentConfigId).ToList 'New list of all rules
            ' Agent configurations use the changed-GUID-or-missing drop rule keyed by
            ' AgentConfigId, then each imported id is upserted.
            Dim OldAgentConfigList As List(Of SyncDBLib.DBTables.AgentConfigsRow) = (From a In cSyncDBAccess.Tables.AgentConfigs Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldAgentConfigIdsList.Contains(a.AgentConfigId) Select a).ToList

            'AgentConfig - drops
            If OldAgentConfigList.Count > 0 Then
                For Each OldAgentConfig In OldAgentConfigList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped AgentConfig for AgentConfigId={0}", OldAgentConfig.AgentConfigId), True, True)
                    OldAgentConfig.Delete()
                Next
                SaveDB()
            End If

            'AgentConfig - updates
            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.AgentConfigsRow In ImportDB.AgentConfigs.Rows
                    Dim CurrentRow As SyncDBLib.DBTables.AgentConfigsRow = .Tables.AgentConfigs.FindByAgentConfigId(ImportRow.AgentConfigId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.AgentConfigs.NewAgentConfigsRow
                        CurrentRow.AgentConfigId = ImportRow.AgentConfigId
                    End If
                    'Update matching records
                    CurrentRow.ListenAccessName = ImportRow.ListenAccessName
                    CurrentRow.AgentId = ImportRow.AgentId
                    CurrentRow.AlterDate = ImportRow.AlterDate
                    CurrentRow.AlterUser = ImportRow.AlterUser
                    CurrentRow.BindingType = ImportRow.BindingType
                    CurrentRow.EncryptionType = ImportRow.EncryptionType
                    CurrentRow.Flags = ImportRow.Flags
                    CurrentRow.LimitBytesPerMS = ImportRow.LimitBytesPerMS
                    CurrentRow.LimitPercentOfNet = ImportRow.LimitPercentOfNet
                    CurrentRow.PortNumber = ImportRow.PortNumber
                    CurrentRow.TimeoutSeconds = ImportRow.TimeoutSeconds
                    If CurrentRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.AgentConfigs.AddAgentConfigsRow(CurrentRow)
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConfigs)

            Dim OldArchiveRuleIdList As List(Of Integer) = (From a In ImportDB.ArchiveRules Select a.ArchiveRuleId).ToList 'New list of all rules
            ' Archive rules use the same drop rule keyed by ArchiveRuleId.
            Dim OldArchiveRulesList As List(Of SyncDBLib.DBTables.ArchiveRulesRow) = (From a In cSyncDBAccess.Tables.ArchiveRules Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldArchiveRuleIdList.Contains(a.ArchiveRuleId) Select a).ToList

            'ArchiveRules - drops
            If OldArchiveRulesList.Count > 0 Then
                For Each OldArchiveRule In OldArchiveRulesList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped ArchiveRule for ArchiveRuleId={0}", OldArchiveRule.ArchiveRuleId), True, True)
                    OldArchiveRule.Delete()
                Next
                SaveDB()
            End If

            'ArchiveRules - updates
            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.ArchiveRulesRow In ImportDB.ArchiveRules.Rows
                    Dim CurrentRow As SyncDBLib.DBTables.ArchiveRulesRow = .Tables.ArchiveRules.FindByArchiveRuleId(ImportRow.ArchiveRuleId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.ArchiveRules.NewArchiveRulesRow
                        CurrentRow.ArchiveRuleId = ImportRow.ArchiveRuleId
                    End If
                    'Update matching records
                    CurrentRow.ArchiveRetention = ImportRow.ArchiveRetention
                    CurrentRow.ArchiveRuleName = ImportRow.ArchiveRuleName
                    CurrentRow.Flags = ImportRow.Flags
                    CurrentRow.AlterDate = ImportRow.AlterDate
                    CurrentRow.AlterUser = ImportRow.AlterUser
                    CurrentRow.RecentVersions = ImportRow.RecentVersions
                    If CurrentRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.ArchiveRules.AddArchiveRulesRow(CurrentRow)
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRules)

            Dim OldArchiveRuleIntervalIdsList As List(Of String) = (From a In ImportDB.ArchiveRuleIntervals Select a.ArchiveRuleIntervalId).ToList 'New list of all rules
            ' Archive rule intervals use the same drop rule keyed by ArchiveRuleIntervalId.
            Dim OldArchiveRuleIntervalsList As List(Of SyncDBLib.DBTables.ArchiveRuleIntervalsRow) = (From a In cSyncDBAccess.Tables.ArchiveRuleIntervals Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldArchiveRuleIntervalIdsList.Contains(a.ArchiveRuleIntervalId) Select a).ToList

            'ArchiveRuleIntervals - drops
            If OldArchiveRuleIntervalsList.Count > 0 Then
                For Each OldArchiveRuleInterval In OldArchiveRuleIntervalsList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped ArchiveRuleInterval for ArchiveRuleIntervalId={0}", OldArchiveRuleInterval.ArchiveRuleIntervalId), True, True)
                    OldArchiveRuleInterval.Delete()
                Next
                SaveDB()
            End If


            'ArchiveRuleIntervals - updates
            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.ArchiveRuleIntervalsRow In ImportDB.ArchiveRuleIntervals.Rows
                    Dim CurrentRow As SyncDBLib.DBTables.ArchiveRuleIntervalsRow = .Tables.ArchiveRuleIntervals.FindByArchiveRuleIntervalId(ImportRow.ArchiveRuleIntervalId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.ArchiveRuleIntervals.NewArchiveRuleIntervalsRow
                        CurrentRow.ArchiveRuleIntervalId = ImportRow.ArchiveRuleIntervalId
                    End If
                    'Update existing records
                    CurrentRow.ArchiveRuleId = ImportRow.ArchiveRuleId
                    CurrentRow.Flags = ImportRow.Flags
                    CurrentRow.IntervalEnd = ImportRow.IntervalEnd
                    CurrentRow.AlterDate = ImportRow.AlterDate
                    CurrentRow.AlterUser = ImportRow.AlterUser
                    CurrentRow.MaxVersions = ImportRow.MaxVersions
                    If CurrentRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.ArchiveRuleIntervals.AddArchiveRuleIntervalsRow(CurrentRow)
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.ArchiveRuleIntervals)

            Dim OldPriorityDefIdList As List(Of Integer) = (From p In ImportDB.PriorityDefinitions Select p.PriorityId).ToList 'New list of all rules
            ' Priority definitions use the same drop rule keyed by PriorityId.
            Dim OldPriorityDefinitionsList As List(Of SyncDBLib.DBTables.PriorityDefinitionsRow) = (From p In cSyncDBAccess.Tables.PriorityDefinitions Where FromDBGuid <> g_RemoteDBGuid OrElse Not OldPriorityDefIdList.Contains(p.PriorityId) Select p).ToList

            'PriorityDefinitions - drop
            If OldPriorityDefinitionsList.Count > 0 Then
                For Each OldPriority In OldPriorityDefinitionsList
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing dropped PriorityDefinition for PriorityId={0}", OldPriority.PriorityId), True, True)
                    OldPriority.Delete()
                Next
                SaveDB()
            End If

            'PriorityDefinitions - updates
            With cSyncDBAccess
                For Each ImportRow As SyncDBLib.DBTables.PriorityDefinitionsRow In ImportDB.PriorityDefinitions.Rows
                    Dim CurrentRow As SyncDBLib.DBTables.PriorityDefinitionsRow = .Tables.PriorityDefinitions.FindByPriorityId(ImportRow.PriorityId)
                    If CurrentRow Is Nothing Then
                        CurrentRow = .Tables.PriorityDefinitions.NewPriorityDefinitionsRow
                        CurrentRow.PriorityId = ImportRow.PriorityId
                    End If
                    'Update matching records
                    CurrentRow.DelayVariation = ImportRow.DelayVariation
                    CurrentRow.EventDelay = ImportRow.EventDelay
                    CurrentRow.Flags = ImportRow.Flags
                    CurrentRow.AlterDate = ImportRow.AlterDate
                    CurrentRow.AlterUser = ImportRow.AlterUser
                    CurrentRow.Latency = ImportRow.Latency
                    CurrentRow.MaxNetLoad = ImportRow.MaxNetLoad
                    CurrentRow.MaxSduSize = ImportRow.MaxSduSize
                    CurrentRow.MinPolicedSize = ImportRow.MinPolicedSize
                    CurrentRow.NumThreads = ImportRow.NumThreads
                    CurrentRow.PeakBandwidth = ImportRow.PeakBandwidth
                    CurrentRow.PriorityName = ImportRow.PriorityName
                    CurrentRow.ServiceType = ImportRow.ServiceType
                    CurrentRow.TaskPriority = ImportRow.TaskPriority
                    CurrentRow.TokenBucketSize = ImportRow.TokenBucketSize
                    CurrentRow.TokenRate = ImportRow.TokenRate
                    CurrentRow.UseQOS = ImportRow.UseQOS
                    If CurrentRow.RowState = DataRowState.Detached Then cSyncDBAccess.Tables.PriorityDefinitions.AddPriorityDefinitionsRow(CurrentRow)
                Next
            End With
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.PriorityDefinitions)

            'Security - Delete
            'Note: The Security table is not remapped to match on import!!!
            With cSyncDBAccess
                ' All local security rows are deleted; imported security rows are never copied, so
                ' security comes only from what is created below.
                For Each OldSecurityRow In .Tables.Security
                    OldSecurityRow.Delete()
                Next
            End With
            ' SaveDB writes the security deletes, together with any other pending table changes,
            ' before defaults are added.
            SaveDB()

            'Create default security records for objects that are missing it
            Using Security As New SyncObjSecurityLib.SyncObjSecurity(cMELRADEX, cSyncCommon)
                ' The SyncObjSecurity object is built from the shared helpers, adds default
                ' records and verifies them, and is disposed by the Using block.
                Security.AddDefaultSecurity()
                Security.VerifySecurityRecords()
            End Using

            ' Each collected RelationId that still has a root row gets ForceForRescan; ids whose
            ' root was dropped are skipped because FindByRelationId returns Nothing. Afterwards, a
            ' GUID change renews the local status subscription so it carries the new local GUID.
            For Each RelationId As Integer In RelationTestHash
                Dim RelRow As SyncDBLib.DBTables.RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(RelationId)
                If RelRow IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Forcing re-scan for RelationId={0}", RelationId), True, True)
                    RelRow.Flags = RelRow.Flags Or RelationFlags.ForceForRescan
                End If
            Next
            'Mark all roots as new on the backup
            If RelationTestHash.Count > 0 Then cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RelationRoots)

            'Reconnect the service with the correct DBGuid so that we won't get double processing
            If g_LocalDBGuid <> FromDBGuid Then ConnectToLocalStatusService(True)

            'Merge any missing local connections into our list. This situation was encountered with a server that was setup using 6.2 daylight code. 
            MergeInLocalConnections()

        Catch Exception As Exception
            ' Errors are asserted and rethrown while the Finally still releases the mutex;
            ' UpdateJobDefinitionsAndLaunch catches the rethrown error, so no jobs are created
            ' from a failed import.
            MELRADEX_AssertErrAttach(Exception)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub

    '''<summary>Used to seed the backup sync server with server connection options that existed prior to daylight 6.2. This prevents connectivity from being lost after a master only update. </summary>
    Private Sub MergeInLocalConnections()
        ' Copies connection entries from the service configuration list into AgentConfigs for
        ' servers already in the local Servers table. For each configured computer it finds that
        ' server's agent configurations by upper-cased name, skipping computers with none. Each
        ' destination connection, except the one binding type excluded below, updates the agent
        ' configuration with the same binding type or adds one. PerformLocalUpdates already holds
        ' the mutex, so LockDBUpdates re-enters it.
        Dim RoutineEntryCnt As Integer

        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MergeInLocalConnections")

            'Update the main SPI database
            LockDBUpdates()

            With cSyncDBAccess

                For Each svcconfig In ServiceSet.clsValriRia.ServiceConfigList()
                    'Get the ServerID
                    Dim sidTable = From a In .Tables.AgentConfigs _
                                   Join s In .Tables.Servers On a.AgentId Equals s.ServerId _
                                   Where s.ServerName.ToUpperInvariant = svcconfig.ComputerName.ToUpperInvariant _
                                   Select a

                    Dim ServerID As Integer
                    Dim sidRec = sidTable.ToList
                    ' With no matching agent configuration there is no ServerID to attach rows to,
                    ' so the computer is skipped; when several match, the first row's AgentId is
                    ' used.
                    If sidRec.Count = 0 Then
                        Continue For 'Existing server is not in the backup database so just skip over it.
                    Else
                        ServerID = sidRec(0).AgentId
                    End If

                    'Lookup all record and update it - or create it
                    For Each DCRec As ConnectionConfig In svcconfig.DestinationConfigs
                        'only copy tcp and local connections as these can connect without having to know
                        ' the correct SID
                        If DCRec.BindingType <> CType(1, BindingTypes) Then
                            'Lookup all record and update it - or create it
                            Dim agt As SyncDBLib.DBTables.AgentConfigsRow = (From c In sidRec _
                                                                            Where c.BindingType = DCRec.BindingType).FirstOrDefault

                            ' An existing row keeps its other settings; only access name, port and
                            ' encryption type are taken from the configuration.
                            If agt IsNot Nothing Then
                                'Update existing records
                                agt.ListenAccessName = DCRec.AccessName
                                agt.PortNumber = DCRec.Port
                                agt.EncryptionType = DCRec.EncryptionType
                            Else
                                Dim agtr As SyncDBLib.DBTables.AgentConfigsRow = cSyncDBAccess.Tables.AgentConfigs.NewAgentConfigsRow
                                ' A new GUID string keys the inserted row; AlterUser is left empty
                                ' and AlterDate set to the current UTC time.
                                agtr.AgentConfigId = Guid.NewGuid.ToString
                                'Insert new record
                                With agtr
                                    .ListenAccessName = DCRec.AccessName
                                    .AgentId = ServerID
                                    .AlterDate = Date.UtcNow
                                    .AlterUser = ""
                                    .BindingType = DCRec.BindingType
                                    .EncryptionType = DCRec.EncryptionType
                                    .Flags = DCRec.Flags
                                    .LimitBytesPerMS = DCRec.LimitBytesPerMS
                                    .LimitPercentOfNet = DCRec.LimitPercentOfNet
                                    .PortNumber = DCRec.Port
                                    .TimeoutSeconds = DCRec.TimeoutSeconds
                                End With
                                cSyncDBAccess.Tables.AgentConfigs.AddAgentConfigsRow(agtr)
                            End If
                        End If
                    Next
                Next
            End With
            ' Only the AgentConfigs table is written here; updates and inserts from the loop go
            ' out in this single call.
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.AgentConfigs)

        Catch Exception As Exception
            MELRADEX_AssertErrAttach(Exception)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Turns a RequestJobDefs reply into local data and running jobs. It parses the XML in
    ''' CommandText, shifts its times, and merges it through PerformLocalUpdates. It then rebuilds
    ''' the MonitorJobs and starts every enabled job on its own task. Errors are reported through
    ''' DebugNotify and not rethrown, so GetJobDefinitionsAndExecute still refreshes the icons
    ''' afterwards.
    ''' </summary>
    Private Sub UpdateJobDefinitionsAndLaunch(ByVal Command As CommandRequest)
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".UpdateJobDefinitionsAndLaunch")

            'Wait for local database update to free up
            LockDBUpdates()

            ' The GUID sent with the reply is recorded before the import; PerformLocalUpdates
            ' overwrites it with the local database GUID once the import is applied.
            g_RemoteDBGuid = Command.DBGuid
            Dim ObjectChangedDB As New SyncDBLib.DBTables
            ' Constraints are off so the XML can be read into the tables without constraint checks
            ' during the load.
            ObjectChangedDB.EnforceConstraints = False
            Using StringStream As New StringReader(Command.CommandText)
                ObjectChangedDB.ReadXml(StringStream)
            End Using
            Dim TimeAdjustment As TimeSpan = TimeSpan.Zero

            ' A control row named 1HrDifferential, when present, supplies the adjustment as its
            ' DateValue minus the fixed DateTime constant below; otherwise FindAdjustTime derives
            ' it from the dataset. A zero result leaves all times unchanged.
            Dim tAdjTimezone = (From c In ObjectChangedDB.MELRADEX_Control Where c.ItemName = "1HrDifferential" Select New With {c.DateValue, c.IntegerValue}).FirstOrDefault
            If Not tAdjTimezone Is Nothing Then
                TimeAdjustment = tAdjTimezone.DateValue - New DateTime(599266080000000000)
            Else
                'Compute the time adjustment from the dataset if zones were not exchanged
                TimeAdjustment = MELRADEXDBLib4.MELRADEXAdoNet.FindAdjustTime(ObjectChangedDB)
                ' A TimeSpan compared with Nothing is compared with TimeSpan.Zero, so only a
                ' nonzero adjustment found by scanning is logged.
                If Not TimeAdjustment = Nothing Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("TimeAdjustment={0} set from scanning dataset. ", TimeAdjustment), True, True)
            End If

            'Convert the server date format to our local date
            If TimeAdjustment <> TimeSpan.Zero Then MELRADEXDBLib4.MELRADEXAdoNet.AdjustTimeValues(TimeAdjustment, ObjectChangedDB)

            'Remove any object versions to make changes tracking easier
            ObjectChangedDB.AcceptChanges()

            'Do the local DB updates
            PerformLocalUpdates(ObjectChangedDB)

            'Remove the import dataset since we no longer need it
            ObjectChangedDB.Dispose()
            ObjectChangedDB = Nothing

            'Create all job objects
            CreateMonitorJobs()

            'Start each active job
            SyncLock g_UtilityLock
                ' Jobs are started while g_UtilityLock is held; each StartMonitorJob task takes
                ' the same lock itself, so its start check waits until this loop finishes.
                For Each jobDef In g_MonitorJobs
                    If jobDef.IsEnabled Then
                        ' Copying into a variable declared inside the loop body gives each lambda
                        ' its own job reference.
                        Dim JobDefClosure As MonitorJob = jobDef 'Create a new closure reference for this level
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Starting StartMonitorJob thread for job {0}", jobDef.JobName), True, True)
                        System.Threading.Tasks.Task.Factory.StartNew(Sub() StartMonitorJob(JobDefClosure), TaskCreationOptions.LongRunning)
                    End If
                Next
            End SyncLock

        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Writes pending changes of every listed table to the database in a fixed order while holding
    ''' the mutex. Called from PerformLocalUpdates, the mutex is already owned, so LockDBUpdates
    ''' returns at once and the release here leaves the caller's hold in place. Errors are asserted
    ''' and rethrown.
    ''' </summary>
    Private Sub SaveDB()
        Dim RoutineEntryCnt As Integer
        'Wait for local database update to free up
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SaveDB")
            LockDBUpdates()

            With cSyncDBAccess
                .DataAdapterUpdate(.Tables.AlertData)
                .DataAdapterUpdate(.Tables.SmtpProfiles)
                .DataAdapterUpdate(.Tables.MELRADEX_Control)
                .DataAdapterUpdate(.Tables.ArchiveRuleIntervals)
                .DataAdapterUpdate(.Tables.ArchiveRules)
                .DataAdapterUpdate(.Tables.Security)
                .DataAdapterUpdate(.Tables.AgentConnections)
                .DataAdapterUpdate(.Tables.AgentConfigs)
                .DataAdapterUpdate(.Tables.FtpProfiles)
                .DataAdapterUpdate(.Tables.Licenses)
                .DataAdapterUpdate(.Tables.MonitorIntervals)
                .DataAdapterUpdate(.Tables.PriorityDefinitions)
                .DataAdapterUpdate(.Tables.RelationAgents)
                .DataAdapterUpdate(.Tables.Servers)
                .DataAdapterUpdate(.Tables.RelationRulePaths)
                .DataAdapterUpdate(.Tables.RelationRules)
                .DataAdapterUpdate(.Tables.RootPaths)
                .DataAdapterUpdate(.Tables.JobDefinitions)
                .DataAdapterUpdate(.Tables.RelationRoots)
                .DataAdapterUpdate(.Tables.Schedules)
                .DataAdapterUpdate(.Tables.DesktopFolders)
            End With
        Catch Exception As Exception
            MELRADEX_AssertErrAttach(Exception)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Starts the external job runner for one MonitorJob unless the job was started in the last
    ''' three minutes without the client stopping it. The command line names the job, machine and
    ''' user and points at the local database, either a Jet file or an SQL Server instance. Trace
    ''' switches come from the window's settings. A start failure marks the job Failed and refreshes
    ''' the status icon.
    ''' </summary>
    Friend Sub StartMonitorJob(ByRef JobDef As MonitorJob)

        'Abort out if we are already shutting down
        If SyncEndpointWindow.StartingShutDown Then Exit Sub

        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartMonitorJob")

            SyncLock g_UtilityLock
                ' The check and the LastStarted update happen under one lock, so two concurrent
                ' starts cannot both pass. A job started at T is refused at T plus two minutes
                ' unless StoppedByClient is set, and accepted at T plus four.
                If Not JobDef.StoppedByClient AndAlso JobDef.LastStarted > Date.UtcNow.AddMinutes(-3) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring request to start recently started job {0}", JobDef.JobName), True, True)
                    Exit Sub
                End If
                JobDef.LastStarted = Date.UtcNow
                JobDef.StoppedByClient = False
            End SyncLock

            'Launch a process to run this job
            Dim processName As String = AppPath() & "SyncFiles.exe"
            Dim argument As String = String.Format(" /M""{0}"" /20 /37 /40 /C""{1}"" /U""{2}""",
                                                    JobDef.JobName, Environment.MachineName, Environment.UserDomainName & "\" & Environment.UserName)

            ' A Jet database is passed by its file path with /J; otherwise the server, failover
            ' partner and database name go in /I, /H and /D, each quoted.
            If cAdoNet.IsJet Then
                argument += String.Format(" /J""{0}"" ", cAdoNet.JetPath)
            Else
                argument += String.Format(" /I""{0}"" /H""{1}"" /D""{2}"" ", cAdoNet.SQLServerName, cAdoNet.SQLFailoverPartner, cAdoNet.SQLDBName)
            End If

            ' When a trace path is set, the log folder, not the trace path itself, is passed with
            ' /P.
            If Len(g_SyncEndpointWindow.TracePath) > 0 Then argument += " /P""" & cMELRADEX.cMELRADEXLog.LogFolder & """"

            ' The client-job trace adds /T, or /TW when wrap is enabled.
            If g_SyncEndpointWindow.TraceClientJob Then
                If g_SyncEndpointWindow.TraceClientWrap Then
                    argument += " /TW"
                Else
                    argument += " /T"
                End If
            End If

            ' The journal trace adds /TJ, or /TJW when wrap is enabled.
            If g_SyncEndpointWindow.TraceClientJournal Then
                If g_SyncEndpointWindow.TraceClientWrap Then
                    argument += " /TJW"
                Else
                    argument += " /TJ"
                End If
            End If

            If g_SyncEndpointWindow.TraceClientJournal Then
                If g_SyncEndpointWindow.TraceClientWrap Then
                    argument += " /TIW"
                Else
                    argument += " /TI"
                End If
            End If

            Dim Procinfo As New System.Diagnostics.ProcessStartInfo
            Procinfo.Arguments = argument
            Procinfo.FileName = processName
            ' The runner starts without a console window, with the application folder as working
            ' directory; the returned Process is not kept, so nothing here waits for or tracks it.
            Procinfo.CreateNoWindow = True
            Procinfo.WorkingDirectory = AppPath()
            cMELRADEX.cMELRADEXLog.InsertMsg("Starting Process: " & processName & " " & argument, True, True)
            System.Diagnostics.Process.Start(Procinfo)

        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
            ' Marking the job Failed lets the status icon show the failure; LastStarted stays set,
            ' so a retry within three minutes is refused unless the client stops the job.
            JobDef.Status = JobObjectStatus.Failed
            g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() g_SyncEndpointWindow.SetAppStatusIcon()))
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Builds or refreshes one MonitorJob per row of the local Schedules table. Each schedule's
    ''' status letter is mapped to a job status, and a job id is taken from BusyAgentId. Existing
    ''' jobs are matched by ScheduleId and updated unless they were started within the last minute.
    ''' Unmatched schedules get a new job, disabled when its status is Failed. Jobs whose schedule
    ''' is gone are not removed here.
    ''' </summary>
    Friend Sub CreateMonitorJobs()
        Dim RoutineEntryCnt As Integer
        'Go through the master database and set the busy execID and status for each of the schedules
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CreateMonitorJobs")
            ' Holds the database mutex so the tables are not refilled while an import writes them;
            ' called from UpdateJobDefinitionsAndLaunch, it re-enters the mutex that caller
            ' already owns.
            LockDBUpdates()
            'Read current status from the service
            ConnectToLocalStatusService(False)

            SyncLock g_UtilityLock
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders)
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)

                For Each Sched As SyncDBLib.DBTables.SchedulesRow In cSyncDBAccess.Tables.Schedules
                    Dim CurrentJobStatus As JobObjectStatus = Nothing

                    ' B maps to Running, M to Monitoring, H to Failed, R to Ready and W to
                    ' Waiting; any other letter leaves CurrentJobStatus at Nothing, the enum's
                    ' zero value.
                    Select Case Sched.Status
                        Case "B" : CurrentJobStatus = JobObjectStatus.Running
                        Case "M" : CurrentJobStatus = JobObjectStatus.Monitoring
                        Case "H" : CurrentJobStatus = JobObjectStatus.Failed
                        Case "R" : CurrentJobStatus = JobObjectStatus.Ready
                        Case "W" : CurrentJobStatus = JobObjectStatus.Waiting
                    End Select

                    Dim JobID As Guid = Guid.Empty
                    ' BusyAgentId is split on the pipe character and its second part parsed as a
                    ' GUID. For a value of the form agent|guid the GUID is used. With no pipe, or
                    ' text that is not a GUID, JobID stays Guid.Empty, since TryParse sets Empty
                    ' on failure.
                    If Len(Sched.BusyAgentId) > 0 Then
                        Dim aData() As String = Sched.BusyAgentId.Split("|"c)
                        If aData.Length > 1 Then Guid.TryParse(aData(1), JobID)
                    End If

                    'Loop through creating a job definition for each schedule that exists 
                    Dim JobDef As MonitorJob = Nothing
                    For Each CurrentDef In g_MonitorJobs
                        If CurrentDef.ScheduleId = Sched.ScheduleId Then
                            JobDef = CurrentDef
                            ' A job whose ExecID and status already match is left as is. Otherwise
                            ' a job started within the last minute keeps its old values, as the
                            ' schedule row may not yet show that start. A job started at T is
                            ' updated from T plus one minute on.
                            If JobDef.ExecID = Sched.ExecId AndAlso JobDef.Status = CurrentJobStatus Then Exit For
                            'If ExecID and status have not been updated in the last minute then they have not changed
                            If JobDef.LastStarted > Date.UtcNow.AddMinutes(-1) Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("New job status not yet received. Schedule={0}, ExecId={1}, CurrentStatus={2}, JobId={3}", Sched.ScheduleName, Sched.ExecId, CurrentJobStatus, JobID), True, True)
                            Else
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updating Schedule={0} to ExecId={1}, CurrentStatus={2}, JobId={3}", Sched.ScheduleName, Sched.ExecId, CurrentJobStatus, JobID), True, True)
                                ' An empty parsed id does not overwrite a known JobID; a Failed
                                ' status disables the job, and the launch loop starts only enabled
                                ' jobs.
                                If JobID <> Guid.Empty Then JobDef.JobID = JobID
                                JobDef.ExecID = Sched.ExecId
                                JobDef.Status = CurrentJobStatus
                                JobDef.IsEnabled = Not (CurrentJobStatus = JobObjectStatus.Failed)
                            End If
                            Exit For
                        End If
                    Next
                    If JobDef Is Nothing Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Adding Schedule={0} to ExecId={1}, CurrentStatus={2}, JobId={3}", Sched.ScheduleName, Sched.ExecId, CurrentJobStatus, JobID), True, True)
                        ' New jobs take the schedule name, parsed job id, status, ExecId and
                        ' ScheduleId; like updated jobs they are enabled unless the status is
                        ' Failed.
                        Dim newJobDef As New MonitorJob(Sched.ScheduleName) With {.JobID = JobID, .Status = CurrentJobStatus, .ExecID = Sched.ExecId, .ScheduleId = Sched.ScheduleId}
                        newJobDef.IsEnabled = Not (CurrentJobStatus = JobObjectStatus.Failed)
                        g_MonitorJobs.Add(newJobDef)
                    End If
                Next
            End SyncLock
        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            g_LockDBUpdates.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Ensures the local service is connected and subscribed with the local database GUID. Without
    ''' ForceNewSubscription an existing connection is accepted and True returned at once.
    ''' Otherwise, or when not connected, it connects and subscribes again. The Static
    ''' g_LocalConnected records the last outcome, so a recovery is logged only after a failure.
    ''' Each failed connect is logged.
    ''' </summary>
    Friend Function ConnectToLocalStatusService(ByVal ForceNewSubscription As Boolean) As Boolean
        ' Starts True, so the first successful connect logs no recovery message.
        Static g_LocalConnected As Boolean = True

        If ServiceSet.LocalServiceItem.StatusConnected AndAlso Not ForceNewSubscription Then
            ConnectToLocalStatusService = True
            Exit Function
        End If
        ConnectToLocalStatusService = False

        Dim RoutineEntryCnt As Integer

        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectToLocalStatusService")
            'Do a Subscribe To Scheduler on the service and select all job updates
            Dim ex As MELRADEXException = Nothing
            If Not ServiceSet.LocalServiceItem.StatusConnectToService(ex) Then
                g_LocalConnected = False
                ' The message prefix is added before the connect exception is written to the event
                ' log.
                ex.AddMessagePrefix(MELRADEX_Msg(5500))
                cSyncCommon.LogEvent(ex)
            Else
                If g_LocalConnected = False Then
                    'Log connection recover message
                    cMELRADEX.MELRADEX_ErrClear()
                    cSyncCommon.LogEvent(50, 107, MELRADEX_Msg(5501), , "", False, ServiceSet.LocalServiceItem.DisplayName)
                End If
                g_LocalConnected = True
            End If
            ConnectToLocalStatusService = g_LocalConnected
            If g_LocalConnected Then
                Dim cSubscribe As New ZendaTec.SubscribeRequest
                With cSubscribe
                    'Get all status details
                    .DBGuid = g_LocalDBGuid
                    ' Unlike the scheduler subscriptions, this one always asks for scheduler
                    ' progress and not for progress written, and it carries g_LocalDBGuid and the
                    ' client groups.
                    .DetailsNeeded = SubscribeRequest.StatusDetailFlags.ObjectChanges Or SubscribeRequest.StatusDetailFlags.ClientJobProgress Or SubscribeRequest.StatusDetailFlags.SchedulerProgress
                    .JobId = System.Guid.Empty 'Get jobs from all workstations
                    .RequestorGroups = GetClientSecurityGroups()
                End With

                Try
                    ' A subscribe failure is asserted and logged and sets the static flag False,
                    ' so the next successful connect writes the recovery event.
                    ServiceSet.LocalServiceItem.StatusSubscribe(cSubscribe)
                Catch Exception As Exception
                    MELRADEX_AssertErrAttach(Exception)
                    g_LocalConnected = False
                    cSyncCommon.LogEvent(50, 122, MELRADEX_Msg(5502), , "", False, ServiceSet.LocalServiceItem.DisplayName)
                End Try
            End If

        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SID string from MELRADEX_GetLocalComputerSID, or an empty string if that call
    ''' throws; the error number it reports is only logged. PerformLocalUpdates falls back to the
    ''' imported SID when this returns empty.
    ''' </summary>
    Friend Function GetLocalMachineSID() As String
        Dim RoutineEntryCnt As Integer
        Dim LocalSID As String = ""
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetLocalMachineSID")
            Dim ErrorNumber As Integer = 0
            LocalSID = cMELRADEX.MELRADEX_GetLocalComputerSID(ErrorNumber)

            'Now we log if we got something useful
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If ErrorNumber <> 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error obtaining local machine SID - {0}", ErrorNumber), True, True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Local machine SID is: {0}", LocalSID), True, True)
                End If
            End If
        Catch Exception As Exception
            g_WPFThemes.DebugNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
        Return LocalSID
    End Function

#End Region

#Region "service set event handlers"
    ''' <summary>
    ''' Only records entry and exit in the routine trace; incoming status commands trigger no
    ''' action.
    ''' </summary>
    Private Sub ServiceSet_StatusCommand(ByVal CommandRequest As ZendaTec.CommandRequest, ByVal ComServiceId As System.Guid) Handles ServiceSet.StatusCommand
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_StatusCommand")
        Catch Exception As Exception
            MELRADEX_AssertNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub


    ''' <summary>
    ''' Filters object-change events and routes them. Events whose DBGuid matches neither known
    ''' database are dropped. Changes from the local service about the local database only update
    ''' the matching jobs and the icon. Anything else goes to ProcessRemoteObjectChange on a task,
    ''' but only if the database mutex is free when the event arrives.
    ''' </summary>
    Private Sub ServiceSet_StatusObjectChange(ByVal ObjectChange As ZendaTec.ObjectChange, ByVal ComServiceId As System.Guid) Handles ServiceSet.StatusObjectChange
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_StatusObjectChange")

            If SyncEndpointWindow.ShutDown Then Exit Sub

            Dim ComServiceItem As ComServiceItem = ServiceSet.Item(ComServiceId)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ComServiceId={0}, ReportingAgent={1}", ComServiceId.ToString, ComServiceItem.DisplayName) & vbCrLf & ObjectChange.ToString, True, True)

            ' Once PerformLocalUpdates has run, both GUIDs hold the local value, so from then on
            ' only events for the local database pass this test.
            If ObjectChange.DBGuid <> g_LocalDBGuid AndAlso ObjectChange.DBGuid <> g_RemoteDBGuid Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring object change from unknown DBGuid={0}", ObjectChange.DBGuid.ToString), True, True)
                Exit Sub
            End If

            ' This path takes no database lock and returns before the mutex probe, so local status
            ' updates are applied even while an import holds the mutex.
            If ComServiceItem Is ServiceSet.LocalServiceItem AndAlso ObjectChange.DBGuid = g_LocalDBGuid Then
                'Update any running jobs
                SyncLock g_UtilityLock
                    ' Every job with the event's ScheduleId takes the new status and JobId
                    ' directly; no database work or definition request follows.
                    For Each CurrentJobDef In g_MonitorJobs
                        If CurrentJobDef.ScheduleId = ObjectChange.ScheduleId Then
                            'Just update the status
                            CurrentJobDef.Status = ObjectChange.NewStatus
                            CurrentJobDef.JobID = ObjectChange.JobId
                        End If
                    Next
                End SyncLock

                g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() g_SyncEndpointWindow.SetAppStatusIcon()))

                Exit Sub
            End If

            ' A 15 ms wait serves as a probe. If another thread holds the mutex, for example
            ' during an import, the event is dropped rather than queued. On success the mutex is
            ' released at once, so this event thread does not hold it while the task runs. A
            ' thread that already owns the mutex always passes the probe.
            If Not g_LockDBUpdates.WaitOne(15) Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring event because we are already busy initializing the database. ", True, True)
                Exit Sub
            End If
            'Release the mutex to prevent a deadlock that occurs when performing a daylight update
            g_LockDBUpdates.ReleaseMutex()

            ' ProcessRemoteObjectChange takes the mutex again on the task thread and holds it for
            ' its whole run.
            Task.Factory.StartNew(Sub() ProcessRemoteObjectChange(ObjectChange, ComServiceId))

        Catch Exception As Exception
            MELRADEX_AssertNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

    '''<summary>Process the remote object change on a thread</summary>
    '''<remarks>
    ''' Some clients attach to many monitor web sites and consequently get backed up from processing. This was changed to allow concurrent processing in the hopes of clearing this backup.
    '''</remarks> 
    Private Sub ProcessRemoteObjectChange(ByVal ObjectChange As ZendaTec.ObjectChange, ByVal ComServiceId As Guid)
        ' Decides, while holding the database mutex, what a remote object change means for the
        ' local jobs. A schedule change looks up the matching MonitorJob; a relation change checks
        ' that the relation exists locally. The event is then ignored, a running job is disabled
        ' and cancelled, or fresh definitions are requested through GetJobDefinitionsAndExecute.
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessRemoteObjectChange")

            'Prevent processing to the database while we process this event
            LockDBUpdates()

            Dim SchedItem As SchedulerServiceItem = Nothing
            'If we got an update from this service, find the associated server
            Dim ComServiceItem As ComServiceItem = ServiceSet.Item(ComServiceId)
            SyncLock g_Servers
                For Each currentSchedulerServiceItem In g_Servers
                    If currentSchedulerServiceItem.ComService Is ComServiceItem Then
                        SchedItem = currentSchedulerServiceItem
                        Exit For
                    End If
                Next
            End SyncLock

            'If the scheduler connection is not yet busy and a new object change comes in do the GetJobDefinitions
            If SchedItem Is Nothing Then
                ' Events from a service with no entry in g_Servers are logged and dropped.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find SchedulerServiceItem for {0}", ComServiceItem.DisplayName), True, True)
                Exit Sub
            End If

            'There is a problem where a single schedule can have the ID changed by a remote user when recreated. This is dealth with by disabling the job before it is forced to change its schedule ID
            With ObjectChange
                ' ScheduleId is tested as a Boolean below, so any nonzero id takes the schedule
                ' branch; with no matching job, a Failed status is ignored because there is
                ' nothing to stop.
                Dim ActiveJobDef As MonitorJob = Nothing
                'The ScheduleId for the job will be zero if this call was invoked by a request to delete the remote schedule
                If .ScheduleId Then
                    'Identify any existing running job so that the status can be enabled or stopped
                    SyncLock g_UtilityLock
                        For Each SearchJobDef In g_MonitorJobs
                            If SearchJobDef.ScheduleId = .ScheduleId Then
                                ActiveJobDef = SearchJobDef
                                Exit For
                            End If
                        Next
                    End SyncLock
                    If ActiveJobDef Is Nothing AndAlso .NewStatus = JobObjectStatus.Failed Then Exit Sub

                Else
                    'Check if a job definition received from the primary is not in the backup (otherwise we will get endless updates from backup deleted jobs)
                    If .RelationId <> 0 AndAlso (.PropertyType = PropertyPageTypes.pgScheduler _
                                                OrElse .PropertyType = PropertyPageTypes.pgSourceGeneral _
                                                OrElse .PropertyType = PropertyPageTypes.pgMonitors) Then
                        ' A zero ScheduleId is handled only for scheduler, source-general or
                        ' monitor pages with a nonzero RelationId, and only when the Relations
                        ' table holds that id; every other change is ignored. ActiveJobDef stays
                        ' Nothing on this path, so definitions are requested with ScheduleId 0.
                        Dim CountObj As Object = Nothing
                        cAdoNet.ExecuteCmd(String.Format("select count(*) from Relations where RelationId={0}", .RelationId), CommandType.Text, 600, Nothing, Nothing, CountObj)
                        If CountObj Is Nothing OrElse CInt(CountObj) = 0 Then Exit Sub
                    Else
                        'If the object change event is not about a schedule, it is not our business
                        Exit Sub
                    End If
                End If

                'If there is an active job definition that is not running, no update is needed
                If Not ActiveJobDef Is Nothing Then
                    ' For a known job, Failed for a job not running is ignored, and any other
                    ' status for a running job is ignored. With schedule 7 running, a Running
                    ' event does nothing and a Failed event disables and cancels it. A Waiting
                    ' event for an idle job requests definitions.
                    If .NewStatus = JobObjectStatus.Failed AndAlso Not ActiveJobDef.IsRunning Then Exit Sub
                    'If the job is running and we just got a request to run it, ignore the update
                    If .NewStatus <> JobObjectStatus.Failed AndAlso ActiveJobDef.IsRunning Then Exit Sub
                End If

                'Stop any currently running job
                If .NewStatus = JobObjectStatus.Failed AndAlso Not ActiveJobDef Is Nothing Then
                    ' IsEnabled is cleared before Cancel; the launch loop in
                    ' UpdateJobDefinitionsAndLaunch starts only enabled jobs.
                    ActiveJobDef.IsEnabled = False
                    ActiveJobDef.Cancel()

                    ' Both UI refreshes are queued to the dispatcher because this runs on a task
                    ' thread.
                    g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() SchedItem.ConnectionStatusChanged()))
                    g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() g_SyncEndpointWindow.SetAppStatusIcon()))
                    Exit Sub
                End If
                ' Reached for a new or changed schedule or a relation change;
                ' GetJobDefinitionsAndExecute runs on this thread with the mutex held, including
                ' its waits and delays.
                GetJobDefinitionsAndExecute(ComServiceItem, SchedItem, .ScheduleId)
            End With

        Catch Exception As Exception
            MELRADEX_AssertNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
            g_LockDBUpdates.ReleaseMutex()
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Applies job status packages from the local service only. A package must concern the local
    ''' database and a known schedule and must carry a JobStatus. The matching job then takes its
    ''' ExecID, JobID and a status. A completed time equal to the fixed date literal means still
    ''' running; any other value marks the job Failed.
    ''' </summary>
    Private Sub ServiceSet_StatusPackages(ByVal StatusPackages() As ZendaTec.StatusPackage, ByVal ComServiceId As System.Guid) Handles ServiceSet.StatusPackages
        Dim RoutineEntryCnt As Integer
        Try
            RoutineEntryCnt = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ServiceSet_StatusPackages")

            If SyncEndpointWindow.ShutDown Then Exit Sub

            Dim ComService As ComServiceItem = ServiceSet.Item(ComServiceId)
            ' Packages from any other service are ignored.
            If ComService IsNot ServiceSet.LocalServiceItem Then Exit Sub 'We are only interested in local jobs

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("StatusPackages received from {0}, Pkgs={1:n0}", ComService.ComServerName, StatusPackages.Length), True, True)
                For Each Pkg In StatusPackages
                    cMELRADEX.cMELRADEXLog.InsertMsg(Pkg.ToString, True, True)
                Next
            End If

            SyncLock g_UtilityLock
                'Identify any existing running job so that the status can be enabled or stopped
                For Each Pkg In StatusPackages
                    For Each SchedulerJobDef In g_MonitorJobs
                        If Pkg.DBGuid = g_LocalDBGuid AndAlso SchedulerJobDef.ScheduleId = Pkg.ScheduleId AndAlso Not Pkg.JobStatus Is Nothing Then
                            SchedulerJobDef.ExecID = Pkg.JobStatus.ExecId
                            SchedulerJobDef.JobID = Pkg.JobId
                            If Pkg.JobStatus.JobCompletedTime = #1/1/1900# Then
                                SchedulerJobDef.Status = JobObjectStatus.Running
                            Else
                                SchedulerJobDef.Status = JobObjectStatus.Failed
                            End If
                            ' One icon refresh is queued for each matching package and job pair.
                            g_SyncEndpointWindow.Dispatcher.BeginInvoke(New Action(Sub() g_SyncEndpointWindow.SetAppStatusIcon()))
                        End If
                    Next
                Next
            End SyncLock

        Catch Exception As Exception
            MELRADEX_AssertNotify(Exception)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineEntryCnt)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Lock the database for updates
    ''' </summary>
    ''' <remarks>Use this call to garantee exclusive update of the databse. Always double check settings before setting if they are controlled by a services
    ''' to prevent oscillating settings.</remarks>
    Friend Sub LockDBUpdates()
        ' Waits in 500 ms slices, sleeping 15 ms between them, until the mutex is owned; it never
        ' gives up, so an unreleased hold blocks every later caller. A Mutex is per thread and
        ' re-entrant, so an owning thread returns at once, and each successful call needs one
        ' ReleaseMutex on the same thread. If an owner ends without releasing, WaitOne raises
        ' AbandonedMutexException, which reaches the caller.
        Do
            If g_LockDBUpdates.WaitOne(500) Then Exit Do
            cMELRADEX.MELRADEX_Sleep(15)
        Loop
    End Sub
End Module
