Option Explicit On
Option Strict On

Imports ZendaTec
Imports MELRADEXComServiceSetLib
Imports Microsoft.VisualBasic.FileIO

Imports DorleTra
Imports MELRADEXMsgManager4
Imports ValriRiaLib
Imports MELRADEXEnumLib
Imports MELRADEXBrowseLib
Imports FenraLia
Imports DallaTix
Imports RalveTec
Imports MELRADEXThrottleLib

Imports MELRADEXVssLibInterface
Imports System.Security
Imports System.IO
Imports System.Threading
Imports MELRADEXLicenseLib4

Partial Class FileTask
    Implements IDisposable

    Private m_InterTaskQueueThread As Thread
    Private m_CancelThreads As Boolean
    Private m_DeltaNeedsThread As Thread
    Private m_DeltaNeedsAvailable As ManualResetEvent
    Private m_InterTaskRequestQueueAvailable As ManualResetEvent
    Private m_CopyDeltaSource As FileIOItem
    Private WithEvents m_CopyBlockPingTimer As Timers.Timer 'when a block is requested to a service, a timer is set to verify its online state
    Private m_CopyBlockServicesToPing As Dictionary(Of String, CopyBlockServiceToPing) 'agent services that are queried for online state

    Private Function CopyWithDeltas(SourceFileIO As FileIOItem) As Boolean
        Dim Id As Integer

        Dim lDestRequests As New List(Of IAsyncResult)
        Dim rvDeltaCopy As IAsyncResult = Nothing
        Dim DoRemoteSend As FileIOService.AsyncSendRequestToRemotes = Nothing
        Dim WaitObjects As New List(Of WaitHandle)
        Dim DeltaStreamProcess As ProcessDeltaCopyAsync = Nothing
        Dim AllDestinationsFailed As Boolean = False

        CopyWithDeltas = False

        Try
            Id = cMELRADEX.MELRADEX_RoutinePush(ModuleName + ".CopyWithDeltas", -2)

            If m_FileCopyStatus IsNot Nothing Then m_FileCopyStatus.Flags = m_FileCopyStatus.Flags Or FileActionStatus.FileActionFlags.DeltaTransfer

            'check If block copy server's online
            'fill ping list
            For Each rqD As FileTaskRequest In m_CopyRemoteDests.Values
                Dim bmnToPing As New CopyBlockServiceToPing With {.ComService = CType(rqD.ServiceItem, ComServiceItem), .SourceId = rqD.SourceId}
                ' When the request carries no ComServiceItem, the service is looked up by
                ' computer name instead.
                If bmnToPing.ComService Is Nothing Then bmnToPing.ComService = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(rqD.ComServerName)
                SyncLock m_CopyBlockServicesToPing
                    ' Destinations on the same service share a Key, so each service goes into
                    ' the ping list once.
                    If Not m_CopyBlockServicesToPing.ContainsKey(bmnToPing.Key) Then m_CopyBlockServicesToPing.Add(bmnToPing.Key, bmnToPing)
                End SyncLock
            Next

            'create ping timer
            SyncLock m_CopyBlockServicesToPing
                'create ping timer if necessary
                If m_CopyBlockServicesToPing.Count > 0 Then
                    m_CopyBlockPingTimer = New Timers.Timer()
                    m_CopyBlockPingTimer.Interval = 30000
                    ' With AutoReset off, the timer fires only once, 30 s after it starts,
                    ' unless it is restarted.
                    m_CopyBlockPingTimer.AutoReset = False
                    m_CopyBlockPingTimer.Enabled = True
                End If
            End SyncLock

            'start incoming requests queue manager
            m_CancelThreads = False
            m_InterTaskQueueThread = New Thread(AddressOf InterTaskQueueThread)
            m_InterTaskQueueThread.Start()

            'deltaneeds queue manager
            m_DeltaNeedsThread = New Thread(AddressOf DeltaNeedsThread)
            m_DeltaNeedsThread.Start()

            m_CopyDeltaSource = SourceFileIO

            'request delta header
            SourceFileIO.DeltaClass.StartSignatureGeneration(SourceFileIO, Me)
            Dim DeltaHeaders As FileBuffer = SourceFileIO.DeltaClass.GetSignatureHeaders

            If DeltaHeaders Is Nothing Then
                ' Only paths still marked Success get the signature error, so earlier failures
                ' keep their own result.
                For Each apS As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                    If apS.ActionResult = ActionPath.ActionResults.Success Then
                        apS.ActionResult = ActionPath.ActionResults.Exception
                        apS.ResultEx = SourceFileIO.DeltaClass.GenerateSignatureError
                    End If
                Next
                AllDestinationsFailed = True
                Exit Function
            End If
            If CancelAction Then AllDestinationsFailed = True : Exit Function

            'm_CalculateCRC only for delta copy
            m_CopyDeltaSource.CalculateCRC = False

            'signature task can be run for first destination enumeration, then it can be either local or remote
            'in both cases, remote calling must be initiated async
            DoRemoteSend = New FileIOService.AsyncSendRequestToRemotes(AddressOf FileIOService.cFileIOService.SendRequestToRemotes)
            For Each rqD As FileTaskRequest In m_CopyRemoteDests.Values
                With rqD
                    .FileAction = FileTaskRequest.ActionRequests.DeltaCopyAction
                    ' All remote requests share this one header buffer, so its stream id and
                    ' name are the same for every destination.
                    DeltaHeaders.StreamId = SourceFileIO.CurrentStreamId
                    DeltaHeaders.StreamName = SourceFileIO.CurrentStreamName
                    .Buffer = DeltaHeaders
                    .AgentCompressLevel = 0
                    PrepDestinationRequest(rqD)
                    ' Each destination gets a fresh RequestId per send.
                    .RequestId = Guid.NewGuid()
                    'reverse order: call async remote call (which takes more time), then proceed with local copy (which take longer time in general)
                    Dim abAsyncCopy As IAsyncResult = DoRemoteSend.BeginInvoke(rqD, .ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, rqD)
                    lDestRequests.Add(abAsyncCopy)
                    WaitObjects.Add(abAsyncCopy.AsyncWaitHandle)
                End With
            Next

            'in all cases, streamreader is feeding signature to the local destination in order to avoid sequential blocked read conflicts
            'this IAsync is keeping alive till copy ends
            JobState.LastJobReference = Date.UtcNow
            'preserve delta stream info, source deltahander could be changed during next job actions
            If m_CopyLocalDest IsNot Nothing Then
                DeltaStreamProcess = AddressOf ProcessDeltaCopy
                rvDeltaCopy = DeltaStreamProcess.BeginInvoke(SourceFileIO, DeltaHeaders, True, Nothing, Nothing)
                WaitObjects.Add(rvDeltaCopy.AsyncWaitHandle)
            End If

            ' The job reference is refreshed before and after the long wait, so the job is not
            ' seen as idle while transfers run.
            JobState.LastJobReference = Date.UtcNow
            'Execution can be waiting here for a long time
            Do Until WaitHandle.WaitAll(WaitObjects.ToArray, 5000)
                If CancelAction Then AllDestinationsFailed = True : Exit Function
            Loop
            JobState.LastJobReference = Date.UtcNow

            'merge all completed remote transfer results

            If lDestRequests.Count <> 0 Then
                For Each rvComplete As IAsyncResult In lDestRequests
                    Dim frRequest As FileTaskRequest = CType(rvComplete.AsyncState, FileTaskRequest)
                    Dim frCompleted As FileTaskRequest = Nothing
                    ' When EndInvoke returns False, the original request stands in for the
                    ' completed one so the merge still has a request.
                    If Not DoRemoteSend.EndInvoke(frCompleted, frRequest.Ex, rvComplete) Then
                        frCompleted = frRequest
                    End If
                    'if async, raise a timeout error
                    If Not (rvComplete.IsCompleted) Then
                        'exception throw could be enqueued after causing a fatal process exception
                        'hash flag, in such a case nothing to do
                        'or create a timout error is needed
                        For Each apD As ActionPath In frRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                            If Not apD.IsSourcePath Then
                                If apD.ActionResult = ActionPath.ActionResults.Success Then
                                    CreatePathEvent(apD, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.Destination, String.Format(MELRADEX_Msg(4962), apD.ComServerName))
                                    apD.ActionResult = ActionPath.ActionResults.Timeout
                                    'can not gather any deltaload info: this destination goes offline
                                    m_TaskRequest.ActionPaths(apD.IdxPath) = apD
                                    ' A single timed-out path makes the function return False.
                                    AllDestinationsFailed = True
                                End If
                            End If
                        Next
                        Continue For    'one copy path is locked
                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(frCompleted.ToString, True, True)
                    MergeCompletitionIntoOriginalRequest(frCompleted)
                Next
            End If

            'end stream reading thread, if not already closed by any reason
            If rvDeltaCopy IsNot Nothing Then
                ' EndInvoke waits for the local delta copy and rethrows any exception it
                ' raised, which then reaches the Catch.
                DeltaStreamProcess.EndInvoke(rvDeltaCopy)
            End If

        Catch ex As Exception
            CreateTaskException(ex)
        Finally

            ReleaseWaitHandles(WaitObjects)

            'stop blocked listeners
            If m_CopyBlockPingTimer IsNot Nothing Then
                m_CopyBlockPingTimer.Stop()
                m_CopyBlockPingTimer.Dispose()
                m_CopyBlockPingTimer = Nothing
            End If

            'cancel task from ending server
            m_CancelThreads = True
            If m_InterTaskQueueThread IsNot Nothing Then
                ' Setting the event wakes the thread so it can see m_CancelThreads. The join
                ' is capped at 5 s, and the thread may still be running after the reference is
                ' cleared.
                If m_InterTaskRequestQueueAvailable IsNot Nothing Then m_InterTaskRequestQueueAvailable.Set()
                m_InterTaskQueueThread.Join(5000)
                m_InterTaskQueueThread = Nothing
            End If

            If m_DeltaNeedsThread IsNot Nothing Then
                m_DeltaNeedsAvailable.Set()
                m_DeltaNeedsThread.Join(5000)
                m_DeltaNeedsThread = Nothing
            End If

            'deltacopy() could fail with an exception but the action was successful
            'so I return the bevaior flag
            CopyWithDeltas = Not AllDestinationsFailed

            ' This pop runs on every exit path and pairs with the push that returned Id.
            cMELRADEX.MELRADEX_RoutinePop(Id)

        End Try

    End Function

End Class
