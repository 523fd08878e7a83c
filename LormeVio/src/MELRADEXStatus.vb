Option Explicit On

Imports System
Imports System.ServiceModel
Imports RalveTec
Imports System.Threading
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib
Imports MELRADEXDBLib4
Imports MELRADEXMsgManager4
Imports System.Data.SqlClient
Imports ZendaTec
Imports MELRADEXLicenseLib4
Imports MELRADEXLicenseLib4.MELRADEXLicense
Imports MELRADEXCOMBaseLib = AltaNix.MELRADEXServiceBase
Imports System.Collections.ObjectModel
Imports System.Collections.Generic

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, _
                UseSynchronizationContext:=False, _
                ConcurrencyMode:=ConcurrencyMode.Multiple)> _
Partial Public Class MELRADEXStatus : Inherits MELRADEXCOMBaseLib : Implements IMELRADEXStatus, System.IDisposable


    Dim m_ServiceLogTaskId As String            ' Log task Id. If 0, then will be assigned from cMELRADEX.
    Dim m_ServiceStartTime As Date              ' Time the service was started (UTC).

    ' Collection of subscriptions to jobs.
    Dim m_SyncLock As Object
    Dim WithEvents m_Timer As Timers.Timer
    Dim m_clsValriRia As ValriRiaLib.ValriRia
    Dim m_TimerBusy As Boolean
    Dim m_MultiSegmentSupported As Integer          ' VbTriState
    Dim m_ServiceBusSessionId As String             ' The identification string for the current communication session on the service bus. Format is usr_grp.MELRADEXSession.SessionId.
    Dim m_Subscriptions As Dictionary(Of Guid, Subscription) ' Key is RequestorJobId from SubscribeRequest.
    Dim m_DetailedSubscriptionPresent As Boolean    ' True if at least one subscriber has requested detailed published status. 
    Dim m_AllowSyncLockStatusUse As Boolean         ' True if it is OK to send MELRADEXComLockStatus updates to subscribers requiring this product.
    Dim m_Lock_Activations As Object
    Dim m_SyncEndpointActivations As Dictionary(Of String, MELRADEX_ActiveMachine)   ' Key is the ComputerName. This is used to track activations available to the Sync engine, not Sync Clients.
    Dim m_AvailSyncEndpointLicenses As Integer                  ' Number of workstation activations allowed by the Sync Endpoint license.
    Dim m_NeedClientLicenseExchange As Boolean
    ''' <summary>
    ''' Key is the machine name.
    ''' </summary>
    ''' <remarks></remarks>
    Dim m_ServiceStatusCallback As Dictionary(Of String, IMELRADEXStatusCallback)
    Private disposedValue As Boolean

    Public Function Subscribe(ByVal Request As SubscribeRequest) As MELRADEXExceptionData Implements IMELRADEXStatus.Subscribe

        Dim lRoutineId As Integer
        Dim retObj As MELRADEXExceptionData = Nothing
        Dim asItem As Subscription = Nothing
        Dim strMessage As String
        Dim LicenseExpiration As Date

        Try

            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            lRoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Subscribe", -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString)

            ' ----------------------------------------------------------------
            '   Add subscription for jobs to publish the details needed for this subscriber job.
            ' ----------------------------------------------------------------

            LicenseExpiration = #1/1/1900#

            SyncLock m_SyncLock

                If Not m_Subscriptions.TryGetValue(Request.RequestorJobId, asItem) Then

                    ' Not yet in collection. 
                    If (Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Unsubscribe) = SubscribeRequest.StatusDetailFlags.None Then

                        asItem = New Subscription(Request.RequestorJobId)
                        With asItem
                            .Request = Request
                            .OpContext = OperationContext.Current           ' Use an OperationContext to send a response to the subscribers containing published data, because a ChannelFactory based client proxy object that can be used in subsequent calls is not available within this context.
                            If .OpContext Is Nothing Then
                                .CallbackContext = MELRADEXStatusBus.CallbackStatus
                            Else
                                .CallbackContext = .OpContext.GetCallbackChannel(Of IMELRADEXStatusCallback)() ' Reference the callback context for the current operation message coming from the subscriber so that we can use this same object for callbacks to this subscriber.
                            End If
                            .LastUpdateTime = Date.UtcNow

                            If .Request.SubscriberType = MELRADEXProgramIds.MELRADEXLocking OrElse .Request.SubscriberType = MELRADEXProgramIds.MELRADEXLockManager Then
                                .PublisherLockStatus = New Dictionary(Of Guid, LockStatus)
                            End If

                            m_Subscriptions.Add(Request.RequestorJobId, asItem)
                            ComputeDetailedSubscriptionPresent()

                            strMessage = String.Format("Added subscription for subscriber JobId={0}", Request.RequestorJobId.ToString)
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(strMessage)

                        End With    ' AsItem

                    End If ' Unsubscribe not requested on a subscriber not yet in collection.

                Else

                    ' This subscriber is already in our subscription collection.

                    If (Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Unsubscribe) = SubscribeRequest.StatusDetailFlags.Unsubscribe Then

                        DropSubscription(Request.RequestorJobId, Request.SubscriberType)
                        asItem = Nothing

                    Else

                        ' Update the criteria for this subscription.
                        asItem.Request = Request
                        asItem.LastUpdateTime = Date.UtcNow

                    End If

                End If  ' subscriber is already in our collection. 

                If (Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Unsubscribe) = SubscribeRequest.StatusDetailFlags.None Then

                    LicenseExpiration = ClientLicenseCheck(asItem)

                    If (Request.DetailsNeeded And (SubscribeRequest.StatusDetailFlags.StatusDetailDefault Or _
                                                   SubscribeRequest.StatusDetailFlags.StatusDetailFromPublisher)) <> Nothing Then
                        ' A publishing job may need to send an update in response to this subsciption request.

                        If Request.JobId = Guid.Empty Then
                            ' Tell all local publishing jobs to send a new full status report.
                            For Each clsPublishingJob As Subscription In m_Subscriptions.Values
                                If clsPublishingJob.Request.SubscriberType = MELRADEXProgramIds.MELRADEXLocking OrElse clsPublishingJob.Request.SubscriberType = MELRADEXProgramIds.MELRADEXLockManager Then
                                    clsPublishingJob.PublisherNeedsRefresh = True
                                End If
                            Next clsPublishingJob

                        Else

                            Dim clsPublishingJob As Subscription = Nothing
                            If m_Subscriptions.TryGetValue(Request.JobId, clsPublishingJob) Then
                                clsPublishingJob.PublisherNeedsRefresh = True
                            End If

                        End If ' JobId specified.

                    End If  ' Needs status update from a publisher.

                End If  ' Not unsubscribing.

            End SyncLock

            If Request.SubscriberType = MELRADEXProgramIds.SureSyncClient _
            AndAlso (Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.Unsubscribe) = SubscribeRequest.StatusDetailFlags.None Then
                ' Client is present. Don't want to slow down the response to the subscriber so save the
                ' ClientVersion update until the next timer pass.
                m_NeedClientLicenseExchange = True
            End If

            ' Note that the expiration is only set if it is near.
            If LicenseExpiration <> #1/1/1900# Then
                If Request.SubscriberType = MELRADEXProgramIds.ProductLicense Then
                    retObj = New MELRADEXExceptionData(0, String.Format("Your temporary SureSync Endpoint license expires on {0:d}. ", LicenseExpiration), EventSeverity.Warning, EventCategory.License)
                Else
                    retObj = New MELRADEXExceptionData(0, String.Format(MELRADEX_Msg(MELRADEXMsgManager4.MELRADEXMsg.License_ExpirationQuickAccess), LicenseExpiration), EventSeverity.Warning, EventCategory.License)
                End If
            End If

        Catch ex As MELRADEXException

            cMELRADEX.MELRADEX_ErrAttach(0, , , , , , , , ex)
            retObj = New MELRADEXExceptionData(ex)

        Catch ex As Exception

            MELRADEX_AssertNotify(ex)
            retObj = New MELRADEXExceptionData(ex)

        Finally

            SyncLock m_SyncLock

                If retObj IsNot Nothing AndAlso retObj.EventSeverity >= EventSeverity.Critical AndAlso asItem IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Removing rejected subscription.")
                    m_Subscriptions.Remove(asItem.Request.RequestorJobId)
                    ComputeDetailedSubscriptionPresent()
                End If

                If m_Subscriptions.Count <= 0 AndAlso m_NeedClientLicenseExchange = False Then

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No timer started. m_Subscriptions.Count={0:n0}, m_Timer.Enabled={1}, m_TimerBusy={2}", m_Subscriptions.Count, m_Timer.Enabled, m_TimerBusy))

                ElseIf (Not m_Timer.Enabled) AndAlso m_TimerBusy = False Then
                    ' Timer is not busy. Start the timer now.

                    m_Timer.Start()
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Status Timer started.")

                Else

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No timer started. m_Subscriptions.Count={0:n0}, m_Timer.Enabled={1}, m_TimerBusy={2}", m_Subscriptions.Count, m_Timer.Enabled, m_TimerBusy))

                End If  ' Timer is not yet busy at the time of this subscribe request.

            End SyncLock

            cMELRADEX.MELRADEX_RoutinePop(lRoutineId)

        End Try

        Return retObj

    End Function

    Private Function ClientLicenseCheck(ByVal SubItem As Subscription) As Date

        Dim asItem As Subscription
        Dim strMachine As String
        Dim clsActiveMachine As MELRADEX_ActiveMachine

        asItem = SubItem

        ClientLicenseCheck = #1/1/1900#

        If asItem.Request.SubscriberType = MELRADEXProgramIds.QuickAccessClient OrElse asItem.Request.SubscriberType = MELRADEXProgramIds.ProductLicense Then
            ' See if client is allowed to run (licensed or in grace period). 

            If (asItem.Request.DetailsNeeded And SubscribeRequest.StatusDetailFlags.LicenseCheck) <> SubscribeRequest.StatusDetailFlags.None OrElse _
               asItem.Request.SubscriberType <> MELRADEXProgramIds.ProductLicense Then

                SyncLock m_Lock_Activations
                    ' Can not change the LicenseList while we are looking at the Expiration time of an item.
                    clsActiveMachine = Nothing
                    strMachine = SubItem.Request.RequestorMachine.ToUpperInvariant

                    Select Case SubItem.Request.SubscriberType
                        Case MELRADEXProgramIds.QuickAccessClient
                            If m_AllowSyncLockStatusUse = False Then Throw New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(MELRADEXMsg.LockedClientsWithoutProgram_Error) & MELRADEX_Msg(MELRADEXMsg.TrialExpiredPurchaseFull_Error), EventSeverity.Critical, EventCategory.License, "")

                        Case MELRADEXProgramIds.ProductLicense

                            ' See if this is an active workstation or a Sync Endpoint.

                            If Not m_SyncEndpointActivations.TryGetValue(strMachine, clsActiveMachine) Then

                                ' This is a Sync Client.

                                If m_AvailSyncEndpointLicenses <= 0 Then

                                    m_NeedClientLicenseExchange = True

                                    If m_SyncEndpointActivations.Count = 0 Then
                                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, "No SureSync Endpoint licenses were found. Perhaps SyncScheduler is not running. ", EventSeverity.Critical, EventCategory.License, "")
                                    Else
                                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, "There are no more available SureSync Endpoint licenses. ", EventSeverity.Critical, EventCategory.License, "")
                                    End If

                                End If  ' No activations remaining.

                                clsActiveMachine = New MELRADEX_ActiveMachine
                                clsActiveMachine.SID = asItem.Request.RequestorSID
                                clsActiveMachine.ComputerName = asItem.Request.RequestorMachine
                                clsActiveMachine.Expiration = Date.UtcNow.AddDays(15)
                                clsActiveMachine.IsLicensed = True
                                clsActiveMachine.WorkstationCount = 1
                                clsActiveMachine.Flags = Activations_Flags.TempLicenseApplied
                                m_SyncEndpointActivations.Add(strMachine, clsActiveMachine)                 ' Add this as a Sync Client to the count of active Sync engines. (Tie this workstation to a real Sync Engine from a future status report.)
                                m_NeedClientLicenseExchange = True

                            End If ' Item is not already in active workstations.

                            With clsActiveMachine

                                ClientLicenseCheck = .Expiration

                                If .Expiration <> #1/1/1900# AndAlso Date.UtcNow > .Expiration Then
                                    Dim strError As String

                                    strError = String.Format("The temporary SureSync Endpoint license on this machine expired on {0:d}. ", .Expiration)
                                    If .FromTempLicense Then strError &= MELRADEX_Msg(MELRADEXMsg.InstallFullLicense_Request)

                                    m_NeedClientLicenseExchange = True

                                    Throw New MELRADEXException(cMELRADEX, Nothing, 0, strError, EventSeverity.Critical, EventCategory.License, "")

                                ElseIf .IsLicensed = False Then

                                    m_NeedClientLicenseExchange = True

                                    Throw New MELRADEXException(cMELRADEX, Nothing, 0, "A valid SureSync Endpoint license is not available for this machine. The license might have expired or been deactivated. ", EventSeverity.Critical, EventCategory.License, "")

                                End If

                            End With

                    End Select

                End SyncLock

            End If  ' checking license for a client being subscribed. 

        End If

    End Function

    Public Function TraceRequest(ByVal Request As RequestTrace) As MELRADEXExceptionData Implements IMELRADEXStatus.TraceRequest
        ' Client interface for trace requests.

        Dim lRoutineId As Integer
        Dim retObj As MELRADEXExceptionData = Nothing

        Try

            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            lRoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".TraceRequest", -2)

            With Request

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString())

                ' ----------------------------------------------------------------
                '   Process the request.
                ' ----------------------------------------------------------------

                If .JobId = Guid.Empty Then
                    ' This service method only manages the service object with JobId of Guid.Empty. 

                    Select Case .RequestType

                        Case RequestTrace.RequestTypes.LogTraceStartLine
                            TraceSetNewTracePath(.TraceFolder)
                            cMELRADEX.cMELRADEXLog.DetailLevel = .LogDetailLevel
                            If (.LogDetailLevel And MELRADEX_cLog.LogDetailFlags.Memory) <> Nothing Then cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                            cMELRADEX.cMELRADEXLog.LogStart(True, True)

                            If Len(.RequestorUserId) > 0 Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Start received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))

                        Case RequestTrace.RequestTypes.LogTraceWrap
                            TraceSetNewTracePath(.TraceFolder)
                            cMELRADEX.cMELRADEXLog.DetailLevel = .LogDetailLevel
                            If (.LogDetailLevel And MELRADEX_cLog.LogDetailFlags.Memory) <> Nothing Then cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                            cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)

                            If Len(.RequestorUserId) > 0 Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Start Wrap received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))

                        Case RequestTrace.RequestTypes.LogTraceStop
                            If Len(.RequestorUserId) > 0 Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Stop received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))
                            cMELRADEX.cMELRADEXLog.LogStop()
                            cMELRADEX.cMELRADEXLog.MemoryStatsStop()
                            TraceSetNewTracePath(.TraceFolder)

                        Case RequestTrace.RequestTypes.LogTraceSplit
                            If Len(.RequestorUserId) > 0 Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))
                            cMELRADEX.cMELRADEXLog.LogStop()
                            TraceSetNewTracePath(.TraceFolder)
                            cMELRADEX.cMELRADEXLog.DetailLevel = .LogDetailLevel
                            If (.LogDetailLevel And MELRADEX_cLog.LogDetailFlags.Memory) <> Nothing Then cMELRADEX.cMELRADEXLog.MemoryStatsStart()
                            cMELRADEX.cMELRADEXLog.LogStart(True, True)

                            If Len(.RequestorUserId) > 0 Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Trace Split received from '{0}' on {1}. ", .RequestorUserId, .RequestorMachine))

                        Case RequestTrace.RequestTypes.LogTraceDumpFull, RequestTrace.RequestTypes.LogTraceDumpToEndOfError
                            TraceSetNewTracePath(.TraceFolder)
                            cMELRADEX.cMELRADEXLog.DumpWrapTrace(.RequestType = RequestTrace.RequestTypes.LogTraceDumpToEndOfError)

                        Case Else
                            Throw New ApplicationException("Unrecognized Request Type=" & CInt(.RequestType))

                    End Select

                End If

            End With

        Catch ex As Exception

            MELRADEX_AssertNotify(ex)
            retObj = New MELRADEXExceptionData(ex)
            retObj.Message = MELRADEX_Msg(MELRADEXMsg.TraceRequestFailed) & retObj.Message

        Finally

            cMELRADEX.MELRADEX_RoutinePop(lRoutineId)

        End Try

        Return retObj

    End Function

    Private Sub TraceSetNewTracePath(ByVal TraceFolder As String)

        If Len(TraceFolder) > 0 AndAlso cMELRADEX.cMELRADEXLog.LogFolder <> TraceFolder Then

            If cMELRADEX.cMELRADEXLog.LogIsOpen Then cMELRADEX.cMELRADEXLog.LogStop()
            cMELRADEX.cMELRADEXLog.LogFolder = TraceFolder

        End If

    End Sub

    Public Function Publish(ByVal PublisherInfo As PublisherInfo) As MELRADEXExceptionData Implements IMELRADEXStatus.Publish
        ' Publisher interface for status updates.

        Dim lRoutineId As Integer
        Dim retObj As MELRADEXExceptionData = Nothing

        Try

            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            lRoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Publish", -2)

            ' ----------------------------------------------------------------
            '   Remove data based on differences in product.
            ' ----------------------------------------------------------------

            With PublisherInfo

                If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.QuickAccess OrElse cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MELRADEXConfigOnline OrElse cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.Backup Then
                    ' Only SureSync support these values.
                    .StatusChange = .StatusChange And Not (PublisherInfo.StatusChangeFlags.ActiveWorkLoad)
                    .JobStatistics = Nothing

                Else
                    .StatusChange = .StatusChange And Not (PublisherInfo.StatusChangeFlags.ActiveWorkLoadL)
                    .JobStatisticsL = Nothing

                End If

                ' Set up empty collections for the value type collections based upon the flags. 
                ' Other flags or whether the array is nothing can be used to detect changed content.
                If (.StatusChange And PublisherInfo.StatusChangeFlags.FileActionStatuses) <> Nothing Then
                    If .FileActionStatuses Is Nothing Then ReDim .FileActionStatuses(-1)
                Else
                    .FileActionStatuses = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.PendingActions) <> Nothing Then
                    If .PendingActions Is Nothing Then ReDim .PendingActions(-1)
                Else
                    .PendingActions = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.QueuedForRetry) <> Nothing Then
                    If .QueuedForRetry Is Nothing Then ReDim .QueuedForRetry(-1)
                Else
                    .QueuedForRetry = Nothing
                End If
                If (.StatusChange And PublisherInfo.StatusChangeFlags.LockStatuses) <> Nothing Then
                    If .LockStatuses Is Nothing Then ReDim .LockStatuses(-1)
                Else
                    .LockStatuses = Nothing
                End If

                If ((.Flags And PublisherInfo.StatusFlags.Finalized) <> Nothing) AndAlso (cMELRADEX.ProductCategory <> MELRADEXCommon.ProductCategories.SyncOnline) AndAlso .JobStatus IsNot Nothing Then
                    .JobStatus.JobCompletedTime = #1/1/1900#
                End If

            End With

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(PublisherInfo.ToString)

            SyncLock m_SyncLock

                ' ----------------------------------------------------------------
                ' Get or create subscription item for this publisher. It must be a local publisher.
                ' ----------------------------------------------------------------

                Dim psItem As Subscription = Nothing
                Dim publisherChanged As Boolean    ' True if our current configuration is different from what we just got from the publisher.

                ' Most subscribers can receive status info from multiple publishers, but Sync Clients are limited to only one 
                ' checked out SureSync product instance. Otherwise we can't create a composite status report for a MELRADEXConfig object.
                If PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXLocking OrElse PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXLockManager _
                OrElse (PublisherInfo.PublisherType = MELRADEXProgramIds.SureSyncClient AndAlso (PublisherInfo.Flags And PublisherInfo.StatusFlags.Finalized) <> Nothing) Then

                    If Not m_Subscriptions.TryGetValue(PublisherInfo.JobId, psItem) Then

                        ' New subscription. Assume that we want to send all updates. 
                        psItem = New Subscription(PublisherInfo.JobId)
                        With psItem
                            .Request = New SubscribeRequest
                            .OpContext = OperationContext.Current   ' Use an OperationContext to send a response to the subscribers containing published data, because a ChannelFactory based client proxy object that can be used in subsequent calls is not available within this context.
                            If .OpContext Is Nothing Then
                                .CallbackContext = MELRADEXStatusBus.CallbackStatus
                            Else
                                .CallbackContext = .OpContext.GetCallbackChannel(Of IMELRADEXStatusCallback)() ' Reference the callback context for the current operation message coming from the subscriber so that we can use this same object for callbacks to this subscriber.
                            End If
                            .LastUpdateTime = Date.UtcNow
                            .PublisherCurrentStatus = PublisherInfo.Clone(PublisherInfo.StatusChangeFlags.All And Not PublisherInfo.StatusChangeFlags.LockStatuses)
                            .PublisherDetailLevel = PublisherInfo.PublisherDetailLevel ' Set the minumum detail level for messages 
                            ' The default next detail level is set when creating the subscription; therefore we do not need to
                            ' change the request object immediately.
                            .PublisherLockStatus = New Dictionary(Of Guid, LockStatus)
                            With .Request
                                .ClientVersion = PublisherInfo.ClientVersion
                                .ComServiceId = PublisherInfo.ComServiceId
                                .DBGuid = PublisherInfo.DBGuid
                                .SubscriberType = PublisherInfo.PublisherType

                                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.SessionDetails Or SubscribeRequest.StatusDetailFlags.UseProductLockStatus

                                .DetailsNeeded = .DetailsNeeded Or SubscribeRequest.StatusDetailFlags.RequestImmediateUpdate
                                .JobId = Guid.Empty
                                .RequestorJobId = PublisherInfo.JobId
                                .RequestorGroups = ""
                                .RequestorUserId = ""
                                .RequestorMachine = MachineName.LocalMachine.ComputerName
                            End With    ' New Subscribe Request
                        End With    ' psItem

                        m_Subscriptions.Add(PublisherInfo.JobId, psItem)
                        ComputeDetailedSubscriptionPresent()

                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Created subscription for publisher. " & Environment.NewLine & psItem.Request.ToString)

                    End If

                    With psItem
                        .LastUpdateTime = Date.UtcNow
                        ' Save the updated latest info received from the specified publisher.
                        publisherChanged = SavePublisherStatus(PublisherInfo, psItem)
                    End With    ' psItem
                End If

                If PublisherInfo.PublisherType = MELRADEXProgramIds.MELRADEXStatusControl AndAlso PublisherInfo.ObjectChange IsNot Nothing _
                AndAlso (PublisherInfo.ObjectChange.Flags And PublisherInfo.ObjectKeyData.ObjectKeyFlags.RemoveObject) <> Nothing Then
                    If PublisherInfo.ObjectChange.ScheduleId <> Nothing OrElse PublisherInfo.ObjectChange.RuleSetId <> Nothing Then
                        ' This item has been removed. If present in the publisher status history, drop it.
                        Call RemoveDeletedObjStatus(PublisherInfo.ObjectChange)
                    End If
                End If

                ' Save our newly published information.
                JobPermissions.SavePublishedPermissions(PublisherInfo)

                ' ----------------------------------------------------------------
                '   Do not let a publisher become its own subscriber.
                '   Publisher is never sent its own current status.
                '   This avoids race conditions with wild value and because the publisher
                '   knows everything published anyway.
                '   (If its job is completed or it crashes, it can't publish anyway.)
                ' ----------------------------------------------------------------
                For Each PublisherSubscriptionItem As Subscription In m_Subscriptions.Values

                    With PublisherSubscriptionItem   ' psSubscriptionItem

                        ' Do not subscribe to your own processes!
                        If PublisherInfo.JobId <> .Request.RequestorJobId Then

                            UpdateStatusForSubscriber(PublisherSubscriptionItem, PublisherInfo, publisherChanged, psItem)     ' Each subscriber may have unique filter requirements.

                        End If  ' Not processing the same job reporting itself as its own subscriber.

                    End With    ' psSubscriptionItem

                Next PublisherSubscriptionItem

                ' Clear specified changes immportant for publisher notifications when they are no longer needed.
                ' They are used both for filtering data for subscribers and notifications; they are no longer needed once notifications are processed.
                If psItem IsNot Nothing Then psItem.PublisherCurrentStatus.StatusChange = psItem.PublisherCurrentStatus.StatusChange And (PublisherInfo.StatusChangeFlags.JobStatus Or PublisherInfo.StatusChangeFlags.ActiveWorkLoad Or PublisherInfo.StatusChangeFlags.Permissions Or PublisherInfo.StatusChangeFlags.ActiveWorkLoadL)

                If (PublisherInfo.Flags And PublisherInfo.StatusFlags.Finalized) <> Nothing Then
                    If PublisherInfo.PublisherType = MELRADEXProgramIds.SureSyncClient OrElse Not PublisherInfo.PublisherMachine.ToUpperInvariant = MachineName.LocalMachine.ComputerNameUpper Then
                        PublisherInfo.SendImmediately = False
                    End If

                End If

                If PublisherInfo.SendImmediately Then
                    ' PublisherInfo.SendImmediately is only set true when due to messages.
                    ' m_Timer is always present if this service is running.
                    If m_Timer.Enabled Then m_Timer.Stop()
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Setting m_Timer.Interval=15")
                    m_Timer.Interval = 15
                End If

                If m_Subscriptions.Count <= 0 AndAlso PublisherInfo.SendImmediately = False Then

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No timer started. m_Subscriptions.Count={0:n0}, PublisherInfo.SendImmediately={1}, m_TimerBusy={2}", m_Subscriptions.Count, PublisherInfo.SendImmediately, m_TimerBusy))

                ElseIf m_TimerBusy = False Then
                    ' Timer is not busy. Start the timer now.

                    If (Not m_Timer.Enabled) Then
                        m_Timer.Start()
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Status Timer started.")
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Status Timer already enabled.")
                    End If

                Else

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("No timer started. m_Subscriptions.Count={0:n0}, PublisherInfo.SendImmediately={1}, m_TimerBusy={2}", m_Subscriptions.Count, PublisherInfo.SendImmediately, m_TimerBusy))

                End If  ' Timer is not yet busy at the time of this subscribe request.

            End SyncLock

            ' ----------------------------------------------------------------
            ' Finish processing for this update.
            ' ----------------------------------------------------------------

        Catch ex As Exception

            MELRADEX_AssertNotify(ex)
            retObj = New MELRADEXExceptionData(ex)

        Finally

            cMELRADEX.MELRADEX_RoutinePop(lRoutineId)

        End Try

        Return retObj

    End Function

End Class
