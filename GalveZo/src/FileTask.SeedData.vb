Imports System.Data.SqlClient
Imports System.Threading
Imports DorleTra
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports MELRADEXEnumLib
Imports ValriRiaLib
Imports MELRADEXLicenseLib4
Imports ZendaTec
Imports FenraLia
Imports System.IO
Imports FileCatalystAPI
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.Win32
Imports RalveTec
Imports MELRADEXThrottleLib


Partial Friend Class FileTask : Implements IDisposable


    ''' <summary>
    ''' Filled by ReadDeltaSeedData and drained by GetNextSeedDataBuffer. Guarded by SyncLock on
    ''' the queue itself, with m_SeedDataBytesQueued counting the bytes held in it.
    ''' </summary>
    Private m_SeedBufferQueue As Queue(Of FileBuffer)
    Private m_SeedBufferAvailable As ManualResetEvent
    Private m_SeedBufferCanAdd As ManualResetEvent
    Private m_SeedDataBytesQueued As Int64
    Private m_NumberOfFileBlocksResent As Integer

    Private m_CancelAction As Boolean

    ' Pause mechanism for "ThreadDestWriter".
    Private m_BackgroundDestWriterPause As ManualResetEvent

    ' The m_CancelThreads flag is added to prevent deadlocks or QueueComplete updates which might be lost from occurring when a problem 
    ' occurs with one of the threads. This will allow all threads to terminate clean if any of them long with FileTask.
    Private m_DeltaNeedsQueue As Dictionary(Of Guid, DeltaRequestState)
    Private m_DeltaNeedsQueueLock As Object
    Private m_CopyDeltaSeed As FileIOItem                                       ' If this is an RDC compare selected file, this is the seed file containing the old data.
    Private m_PauseResumeLock As Object

    Private Sub m_CopyBlockPingTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles m_CopyBlockPingTimer.Elapsed
        ' read each service in the list and send a keepalive on the RDP connections.
        ' Agents older than the minimum UDP version are switched to a direct connection and are not given a source ID.
        Try
            cMELRADEX.LogTaskId = Me.m_TaskRequest.JobDisplayId
            m_LockCopyDests.WaitOne()

            If m_CopyBlockPingTimer Is Nothing Then
                Exit Sub
            Else
                ' Disabled while pinging so further Elapsed events are not queued behind the
                ' mutex. Finally re-enables the timer on every path, including the early
                ' exits.
                m_CopyBlockPingTimer.Enabled = False
            End If

            If m_CopyBlockServicesToPing.Count = 0 Then Exit Sub

            Dim OldIdList As New HashSet(Of String)
            Dim SvcToPing As CopyBlockServiceToPing
            Do
                SvcToPing = Nothing
                ' The dictionary is rescanned on every pass under its lock, and the remote
                ' ping is made outside the lock. This lets the Catch remove entries without
                ' breaking an enumeration, and a slow agent does not hold the lock.
                SyncLock m_CopyBlockServicesToPing

                    For Each NextSvcToPing In m_CopyBlockServicesToPing.Values
                        If NextSvcToPing.SourceId <> Guid.Empty Then
                            Dim udpVersion() As Byte = {7, 2, 2, 23} ' min ver for cloudbacklog for udp
                            Dim minUdpVersion As Integer = cMELRADEX.BytesToInt(udpVersion)
                            ' Agents below the minimum version are switched to direct connect
                            ' and their SourceId is cleared, so this check runs only once per
                            ' entry.
                            If NextSvcToPing.ComService.AgentVersion < minUdpVersion Then
                                NextSvcToPing.ComService.AttemptDirectConnect = True 'agent will get this setting back when the server calls Get_FileIO_Param
                                NextSvcToPing.SourceId = Guid.Empty
                            End If
                        End If
                        If Not OldIdList.Contains(NextSvcToPing.Key) Then
                            ' This is the first id we have found that has not yet been pinged by this timer process.
                            SvcToPing = NextSvcToPing
                            Exit For
                        End If
                    Next
                End SyncLock
                ' If an item was found it has not been pinged yet in this pass.

                If SvcToPing IsNot Nothing Then
                    Try
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"FileIOPingCopyBlockTask TaskId={Me.m_TaskId}, SourceId={SvcToPing.SourceId}", True, True)
                        ' Added before the call so a failing entry is not picked again in this
                        ' pass, which guarantees the Do loop ends.
                        OldIdList.Add(SvcToPing.Key)

                        SvcToPing.ComService.FileIOPingCopyBlockTask(Me.m_TaskId, m_TaskRequest.JobId, SvcToPing.SourceId)
                        JobState.LastJobReference = Date.UtcNow
                    Catch ex As Exception
                        ' Remove items from list if they cause errors.
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Removing failed CopyBlockServiceToPing item from m_CopyBlockServicesToPing", True, True)
                        SyncLock m_CopyBlockServicesToPing
                            m_CopyBlockServicesToPing.Remove(SvcToPing.Key)
                        End SyncLock
                    End Try
                End If

            Loop While SvcToPing IsNot Nothing

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)

        Finally
            If m_CopyBlockPingTimer IsNot Nothing Then
                ' Whatever the first interval was, every later run uses 30000 ms.
                If m_CopyBlockPingTimer.Interval <> 30000 Then
                    m_CopyBlockPingTimer.Interval = 30000
                End If
                m_CopyBlockPingTimer.Enabled = True
            End If
            ' The mutex is thread-owned and must be released by the thread that waited on it.
            ' Exit Sub paths still reach this Finally.
            m_LockCopyDests.ReleaseMutex()
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Initialize the origin and parent values of a request that is sent to a destination.
    ''' </summary>
    ''' <param name="ftRequest">The request to prepare.</param>
    Private Sub PrepDestinationRequest(ByVal ftRequest As FileTaskRequest)
        With ftRequest
            .ex = Nothing
            .exData = Nothing
            ' Every descendant points to the root request: a child passes on its own parent,
            ' and only a top-level task uses its own RequestId. ex and exData are cleared so a
            ' cloned request does not carry earlier errors.
            .ParentRequestId = m_TaskRequest.ParentRequestId
            If .ParentRequestId = Guid.Empty Then
                .ParentRequestId = m_TaskRequest.RequestId
            End If
            .OriginFileTaskId = TaskId
            .OriginServiceAccessName = m_TaskRequest.ComServiceAccessName
            .OriginComServerName = m_TaskRequest.ComServerName
        End With
    End Sub

    Private Sub ProcessExecuteScript()

        Dim nProcIdx As Integer

        Try
            nProcIdx = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".ProcessExecuteScript", -2)

            If JobState.UseWindowsCredential Then
                ' We do not want to support use of this feature with a credential call.
                Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Remote scripts cannot be used with an interactive credential. They cannot be run from a SureSync Endpoint job. ", MELRADEXCommon.EventSeverity.eError, MELRADEXCommon.EventCategory.eScripts, "")
            End If

            Dim Reg1 As String = m_TaskRequest.AgentReg1
            Dim Reg2 As String = m_TaskRequest.AgentReg2
            Dim reportID As Integer = Me.JobState.JobDisplayId
            Dim CommandString As String = Me.m_TaskRequest.PrimaryFileName
            Dim ProcessRequest As New LaunchProcess

            If FileTaskRequest.ActionRequests.SourceScriptEnd = m_TaskRequest.FileAction Then
                ' We will run this independently
                cMELRADEX.cMELRADEXLog.InsertMsg("Executing Ending Script: " & CommandString, True, True)

                ' The script name is parsed from a copy. The full CommandString is what gets
                ' launched.
                Dim CommandActual As String = CommandString
                ' The first parameter of the command is the script file, which must exist.
                Dim ScriptFileName As String = cMELRADEX.MELRADEX_ParseDelimitedString(CommandActual, " ")
                ScriptFileName = System.Environment.ExpandEnvironmentVariables(ScriptFileName)
                ' Only the ending script is checked for existence before launch.
                If File.Exists(ScriptFileName) = False Then
                    Throw New FileNotFoundException("Script file was not found. ", ScriptFileName)
                End If

                ' The end script is fire-and-forget with no timeout. Exceptions thrown inside
                ' the Task are not seen by the Catch below.
                Task.Factory.StartNew(
                    Sub()
                        ProcessRequest.StartNewProcess(CommandString, Reg1, Reg2, 0, reportID, 0)
                    End Sub)
            Else 'running inline
                ' We will run this inline
                cMELRADEX.cMELRADEXLog.InsertMsg("Executing Starting Script: " & CommandString, True, True)
                Dim ScriptTimeOut As Integer = 0
                ' For the start script, BytesCopied is used as a timeout in seconds, e.g. 60
                ' becomes 60000 ms. Zero or anything over 270000 ms (4.5 minutes) becomes
                ' 270000.
                If m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.SourceScriptStart AndAlso m_TaskRequest.BytesCopied > 0 Then
                    ScriptTimeOut = CType(m_TaskRequest.BytesCopied * 1000, Integer)
                End If
                If ScriptTimeOut = 0 OrElse ScriptTimeOut > 270000 Then ScriptTimeOut = 270000
                ProcessRequest.StartNewProcess(CommandString, Reg1, Reg2, 0, reportID, ScriptTimeOut)
            End If


        Catch ex As System.Exception
            ' Log exception trying to run the script.
            CreateTaskException(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(nProcIdx)
        End Try

    End Sub

    Private Sub ResetDeltaBlockNumbers()
        SyncLock m_DeltaNeedsQueueLock
            ' Every delta request restarts its block sequence at 0.
            For Each DeltaState As DeltaRequestState In m_DeltaNeedsQueue.Values
                DeltaState.LastDeltaBlockSeq = 0
            Next

        End SyncLock

    End Sub


    ''' <summary>
    ''' SeedNeeds is a sorted, by offset, list of file offsets and data sizes that the destination file is asking for.
    ''' Read those from the source file, and put it in a queue, through ThreadDestWrite, and retrieve it in order to build 
    ''' deltaNeeds and send it back to the source machine.
    ''' </summary>
    ''' <param name="SeedNeeds"></param>

    Private Sub ReadDeltaSeedData(ByVal SeedNeeds As List(Of RdcNeed))

        ' We are processing seed data, and sending it back to the source file/pc, for the RDC decision.
        ' The source should already have signature data, which SeedNeeds list adn deltaBlocks use for intelligence.

        Dim nProcIdx As Integer
        Dim SeedBufferAvail As New FileBuffer
        Dim SeedNeed As RdcNeed
        Dim SeedNeedOffset As Int64
        Dim SeedNeedBytesLeft As Int64
        Dim IdxCurNeed As Int32
        Dim BlocksUsedCnt As Int32
        Dim seedBuf As FileBuffer

        Try
            cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            nProcIdx = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".ReadDeltaSeedData", -2)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"SeedNeeds.Count={SeedNeeds.Count:n0}", True, True)

            IdxCurNeed = -1
            SeedNeed = Nothing
            SeedBufferAvail.BlockOffset = 0
            SeedBufferAvail.BlockType = FileBuffer.sectDescFlags.IsData
            SeedBufferAvail.Buffer = BufferManager.GetBuffer(131072, False)
            SeedBufferAvail.BufferOffset = 0
            SeedBufferAvail.BytesProcessed = 0
            SeedBufferAvail.DataInBuffer = 0
            SeedBufferAvail.HeaderBytesInBuffer = 0
            SeedBufferAvail.SequenceNumber = 0
            SeedBufferAvail.SignatureRecursionLevel = 0
            SeedBufferAvail.StreamId = 0
            SeedBufferAvail.StreamName = ""

            While Not m_CancelAction AndAlso Not m_CancelThreads
                ' SeedNeedBytesLeft is the value of bytes to read for the current NeedOffset.

                ' Limit queue size to max of 10x 128K per thread to avoid excessive memory usage.
                m_SeedBufferCanAdd.WaitOne()

                ' Re-checked after the wait, because cancellation may have been the reason the
                ' wait ended.
                If m_CancelAction OrElse m_CancelThreads Then
                    Exit While
                End If

                If SeedNeedBytesLeft = 0 Then
                    ' Get next NeedOffset 
                    IdxCurNeed += 1
                    If IdxCurNeed >= SeedNeeds.Count Then
                        Exit While
                    End If
                    SeedNeed = SeedNeeds.Item(IdxCurNeed)

                    SeedNeedOffset = SeedNeed.fileOffset
                    SeedNeedBytesLeft = SeedNeed.blockLength
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(
                        $"Processing IdxCurNeed={IdxCurNeed:n0}, SeedNeeds.Count={SeedNeeds.Count:n0}, offset={SeedNeed.fileOffset:n0}, length={SeedNeed.blockLength:n0}",
                        True, True)
                End If
                seedBuf = New FileBuffer
                seedBuf.BlockOffset = SeedNeedOffset
                seedBuf.BlockType = FileBuffer.sectDescFlags.IsData
                seedBuf.BufferOffset = 0
                seedBuf.BytesProcessed = 0
                seedBuf.DataInBuffer = 0
                seedBuf.HeaderBytesInBuffer = 0
                seedBuf.SequenceNumber = 0
                seedBuf.SignatureRecursionLevel = 0
                seedBuf.StreamId = 0
                seedBuf.StreamName = ""

                ' Make sure current buffer has the seedBuf.blockOffset in it.
                If SeedNeedOffset >= SeedBufferAvail.BlockOffset + SeedBufferAvail.DataInBuffer OrElse SeedNeedOffset < SeedBufferAvail.BlockOffset Then
                    ' Read another buffer from the seed file.
                    If BlocksUsedCnt > 0 AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Prior block BlockUsage={BlocksUsedCnt:n0}", True, True)

                    ' Position to start of next group of data blocks and read.
                    If SeedNeedOffset <> m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentFilePosition Then
                        Dim StreamOffset As Int64 = SeedNeedOffset
                        Dim SeekFrom As IO.SeekOrigin = IO.SeekOrigin.Begin
                        If m_CopyDeltaSeed.DeltaClass.SeedFile.UsingBackupRead Then
                            ' Check current position in data stream.
                            Dim SeedStream As MELRADEXBackupStream = m_CopyDeltaSeed.DeltaClass.SeedFile.FileStream
                            ' A backup-read stream can only seek relative to the current
                            ' stream. Going backwards rewinds to the stream start first. Going
                            ' forwards seeks by the distance, e.g. current 10000 and need
                            ' 25000 gives a seek of +15000 from the current position.
                            If StreamOffset < m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentStreamPosition Then
                                ' We are going backwards, reset to start of current stream so we can read the needed data.
                                Try
                                    SeedStream.RepositionToStream(SeedStream.StreamId, SeedStream.StreamName, True)
                                Catch ex As System.Exception
                                    Dim melradexEx As MELRADEXException = TryCast(ex, MELRADEXException)
                                    If melradexEx Is Nothing Then melradexEx = New MELRADEXException("Error repositioning to stream", ex)
                                    CreateTaskException(melradexEx)
                                    Me.CancelAction = True
                                    Exit While
                                End Try
                            Else
                                StreamOffset -= m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentStreamPosition
                            End If
                            SeekFrom = IO.SeekOrigin.Current
                        End If

                        If Not m_CopyDeltaSeed.DeltaClass.SeedFile.SetFilePosition(StreamOffset, SeekFrom) Then
                            ' Position failed
                            Me.CancelAction = True
                            ' Return inside Try still runs Finally, which signals
                            ' m_SeedBufferAvailable so the consumer wakes up.
                            Return
                        End If

                        Dim nextOffset As Int64 = m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentFilePosition

                        If m_CopyDeltaSeed.DeltaClass.SeedFile.UsingBackupRead Then

                            Dim isEof As Boolean = If(
                            (m_CopyDeltaSeed.DeltaClass.SeedFile.CurrentStreamPosition <> 0),
                            m_CopyDeltaSeed.DeltaClass.SeedFile.EndOfStream, True)
                        End If

                    End If


                    SeedBufferAvail.BlockOffset = SeedNeedOffset
                    If Not m_CopyDeltaSeed.DeltaClass.SeedFile.ReadBlock(SeedBufferAvail.Buffer, 0, SeedBufferAvail.Buffer.Length, SeedBufferAvail.DataInBuffer, SeedBufferAvail.BlockOffset, SeedBufferAvail.BlockType) Then
                        ' Read failed
                        Me.CancelAction = True
                        Return
                    End If

                    BlocksUsedCnt = 0

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("ReadBuffer: " & SeedBufferAvail.ToString, True, True)
                End If

                seedBuf.HeaderBytesInBuffer = 0
                ' At offset 0 the file header is returned with the data. The header bytes are
                ' in DataInBuffer but are excluded from need progress below, e.g. header 20
                ' and slice 100 advance the need by 80.
                If SeedNeedOffset = 0 Then
                    ' We need to return file header, as well as data.
                    seedBuf.HeaderBytesInBuffer = SeedBufferAvail.HeaderBytesInBuffer
                End If
                ' The difference is always inside the 131072-byte window, so it fits an
                ' Integer.
                SeedBufferAvail.BufferOffset = CType(SeedNeedOffset - SeedBufferAvail.BlockOffset, Integer)
                seedBuf.DataInBuffer = SeedBufferAvail.DataInBuffer - SeedBufferAvail.BufferOffset
                ' The slice is trimmed to what the need still wants. Example: a window at 0
                ' with 131072 bytes and a need at 4096 of length 8192 gives 126976 available,
                ' trimmed to 8192.
                If SeedNeedBytesLeft < seedBuf.DataInBuffer Then
                    ' SeedNeed.Num-bytes were found, but we may only need part of it.
                    seedBuf.DataInBuffer = CType(SeedNeedBytesLeft, Integer)
                End If

                ' Each queued block gets its own pooled buffer, so the 128K read window can be
                ' overwritten by the next read while earlier slices wait in the queue.
                seedBuf.Buffer = BufferManager.GetBuffer(seedBuf.DataInBuffer, False)

                Array.Copy(SeedBufferAvail.Buffer, SeedBufferAvail.BufferOffset, seedBuf.Buffer, 0, seedBuf.DataInBuffer)
                BlocksUsedCnt += 1

                seedBuf.BlockOffset = SeedNeedOffset
                seedBuf.BufferOffset = 0
                seedBuf.BytesProcessed = seedBuf.DataInBuffer
                SeedNeedBytesLeft -= seedBuf.DataInBuffer - seedBuf.HeaderBytesInBuffer
                SeedNeedOffset += seedBuf.DataInBuffer - seedBuf.HeaderBytesInBuffer
                seedBuf.BlockType = SeedBufferAvail.BlockType
                ' IsLast is cleared while the current need still has bytes left, so a partial
                ' slice is not taken as the end of the data.
                If SeedNeedBytesLeft > 0 Then
                    seedBuf.BlockType = seedBuf.BlockType And Not FileBuffer.sectDescFlags.IsLast
                End If
                cMELRADEX.cMELRADEXLog.InsertMsg($"{ModuleName}ReadDeltaSeedData SeedBytesRemaining={SeedNeedBytesLeft:n0}, Next Offset={SeedNeedOffset:n0}", True, True)
                ' NtfsDataFinished marks the end of each individual need, not the end of the
                ' file.
                If SeedNeedBytesLeft = 0 Then
                    seedBuf.BlockType = seedBuf.BlockType Or FileBuffer.sectDescFlags.NtfsDataFinished
                End If

                ' Enqueue and the byte count change under the same lock that
                ' GetNextSeedDataBuffer uses to dequeue and subtract, so m_SeedDataBytesQueued
                ' matches the queue contents.
                SyncLock m_SeedBufferQueue
                    m_SeedBufferQueue.Enqueue(seedBuf)
                    m_SeedDataBytesQueued += seedBuf.DataInBuffer

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(ModuleName & $"ReadDeltaSeedData queuing SeedNeedOffset={SeedNeed.fileOffset:n0}, m_SeedBufferQueue.Count={m_SeedBufferQueue.Count:n0}, m_SeedDataBytesQueued={m_SeedDataBytesQueued:n0}" & Environment.NewLine & seedBuf.ToString, True, True)

                    ' Space out blocks, to allow destwrite to process other things.
                    If m_SeedBufferQueue.Count >= 10 OrElse m_SeedDataBytesQueued > 1000000 Then
                        m_SeedBufferCanAdd.Reset()
                    End If
                    ' If data is ready, set the m_SeedBufferAvailable event, to wake ReadQueueItem up to collect it.
                End SyncLock
                m_SeedBufferAvailable.[Set]()
            End While

            Return

        Catch ex As System.Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            ' Guarded because the event may already be gone when the task is tearing down.
            Try
                ' Make sure the SeedBuffer is set so other threads don't hang.
                m_SeedBufferAvailable.Set()
            Catch ex3 As System.Exception
                ' tried to set item that no longer exists.
            End Try

            ' Release the read buffer of SeedBufferAvail
            If SeedBufferAvail IsNot Nothing Then
                With SeedBufferAvail
                    BufferManager.ReleaseBuffer(.Buffer)
                End With
            End If

            cMELRADEX.MELRADEX_RoutinePop(nProcIdx)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    Private Function GetNextSeedDataBuffer(ByVal SeedNeedOffset As Int64) As FileBuffer

        ' This routine is called from ThreadDestWrite
        ' It is drawing from items queued for it, from thread ReadDeltaSeedData
        ' ReadDeltaSeedData reads from the seed file on the destination and sends it to the source
        ' for an RDC signget check, and when the deltas are sent back from the source, ThreadRemoteRead
        ' sends it to this routine for list locating.
        Dim Done As Boolean
        Dim ReadAheadFileBuf As FileBuffer

        ReadAheadFileBuf = Nothing

        Do

            Done = False
            ' Some file data is ready.
            m_SeedBufferAvailable.WaitOne()

            SyncLock m_SeedBufferQueue
                If m_CancelAction Then
                    Exit Do  ' Cancel processing has started
                End If

                If m_SeedBufferQueue.Count = 0 Then
                    ' All data is processed
                    m_SeedBufferAvailable.Reset()
                    Done = True
                    ' Done is True, so Continue Do loops back and waits again on the empty
                    ' queue. Only m_CancelAction makes this return Nothing.
                    Continue Do   ' Get next queued item
                End If

                ReadAheadFileBuf = m_SeedBufferQueue.Dequeue
                m_SeedDataBytesQueued -= ReadAheadFileBuf.DataInBuffer

                ' Per the ManualResetEvent comments,the following must be before the 'm_SeedBufferQueue.Enqueue(...'  statement in ReadDeltaSeedData.
                If m_SeedBufferQueue.Count = 0 Then
                    ' Resetting while still holding the queue lock means any later enqueue is
                    ' followed by the producer's Set, which comes after its SyncLock, so a
                    ' wake-up cannot be lost between this Reset and the next WaitOne.
                    m_SeedBufferAvailable.Reset()
                End If
            End SyncLock
            Exit Do

        Loop While Done

        ' Let ReadDeltaSeedData know space is avaiable.
        m_SeedBufferCanAdd.Set()
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            If ReadAheadFileBuf Is Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg("GetNextSeedDataBuffer returning: Nothing", True, True)
            Else
                cMELRADEX.cMELRADEXLog.InsertMsg("GetNextSeedDataBuffer returning: " & ReadAheadFileBuf.ToString, True, True)
            End If
        End If
        Return ReadAheadFileBuf
    End Function


    ''' <summary>
    ''' A connection in the service set was dropped. Notify any associated tasks currently using the connection that it is no longer available.
    ''' This method is called on the JobManager thread so make sure thread synchronization is included which does not inhibit the job manager.
    ''' Setting the exception into the item's ex property will tell the owning task that it needs to react as soon as possible, as opposed to
    ''' the possibility that a current transfer might succeed in a few seconds or minutes. By reacting quickly and deleting any pending sources,
    ''' senders, etc. the task can return to the queue and put a new task in to run so that time is not wasted.
    ''' </summary>
    ''' <param name="ComputerNameUpper">The unique logical computer to look for. (Same ComputerNameUpper used to create the conneciton to the remote machine.)</param>
    ''' <param name="exMELRADEX">The exception to set into the listed requests, and the action paths, for reaction by the task.</param>
    ''' <remarks></remarks>
    Friend Sub ConnectionLost(ByVal ComputerNameUpper As String, ByVal exMELRADEX As MELRADEXException)
        Dim nProcIdx As Integer, ServerNameOld As String

        ServerNameOld = cMELRADEX.LogTaskId
        If Not Me.disposedValue Then
            If m_LockCopyDests IsNot Nothing Then
                Try
                    cMELRADEX.LogTaskId = Me.JobState.JobDisplayId
                    nProcIdx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectionLost " + ComputerNameUpper, -2)
                    ' Takes the same mutex as the ping timer and ResendFileBlock, so this call
                    ' waits while either of them is running.
                    m_LockCopyDests.WaitOne()

                    If m_CopyRemoteDests IsNot Nothing Then
                        For Each copyDestReq In m_CopyRemoteDests.Values

                            ' Only requests with no existing error are marked, so the first
                            ' recorded error is kept.
                            If copyDestReq.ComServerNameUpper = ComputerNameUpper AndAlso copyDestReq.ex Is Nothing AndAlso copyDestReq.exData Is Nothing Then
                                ' Now is the time to sever the connection because the underlying agent was severed.
                                copyDestReq.ex = New MELRADEXException(cMELRADEX, MELRADEXCommon.EventSeverity.eError, MELRADEXCommon.EventCategory.eConnection, String.Format("Connection was lost from {0} to {1}. ", MachineName.LocalMachine.ComputerName, copyDestReq.ComServerName), exMELRADEX.ErrNumber, exMELRADEX.StackTrace, exMELRADEX)
                            End If
                        Next
                    End If

                    If m_TaskRequest IsNot Nothing AndAlso m_TaskRequest.ActionPaths IsNot Nothing Then
                        ' If the failing connection is the same one as one of the paths, we will give up on the connection writing to that path.
                        For Each ap In m_TaskRequest.ActionPaths
                            ' Only destination paths still transferring through the lost
                            ' computer are failed. Source paths and already finished paths are
                            ' left alone.
                            If ap IsNot Nothing AndAlso ap.ActionResult = ActionPath.ActionResults.actTransferring AndAlso ap.ComServerNameUpper = ComputerNameUpper AndAlso ap.IsSourcePath = False Then
                                Me.CreatePathEvent(ap, MELRADEXCommon.EventSeverity.eError, MELRADEXCommon.EventCategory.eConnection, String.Format("Connection was lost from {0} to {1}. ", MachineName.LocalMachine.ComputerName, ap.ComServerName), Nothing, Integer.MinValue)
                                ' See if the BackgroundWriter is active, then kick it to wake up in case it is pause
                                ap.ActionResult = ActionPath.ActionResults.actFailure

                                SyncLock m_PauseResumeLock
                                    Dim pauseState As PauseResumeState = Nothing
                                    ' Wakes a ThreadDestWriter paused on behalf of this
                                    ' computer so it sees the failure instead of waiting.
                                    ' m_BackgroundDestWriterPauseRequesters is keyed by
                                    ' ComputerNameUpper.
                                    If m_BackgroundDestWriterPauseRequesters.TryGetValue(ComputerNameUpper, pauseState) Then
                                        m_BackgroundDestWriterPause.[Set]()
                                    End If
                                End SyncLock
                            End If
                        Next
                    End If

                Catch ex As System.Exception
                    MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(nProcIdx)
                    If m_LockCopyDests IsNot Nothing Then m_LockCopyDests.ReleaseMutex()
                    ' Restores the caller's log id, because this runs on the JobManager
                    ' thread.
                    cMELRADEX.LogTaskId = ServerNameOld
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' If the source and the destination relevent computers support UDP protocols, set the transportUDP flag in the copy
    ''' request. This happens right after the successful target selection.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetUdpInRemoteCopyRequest()
        'Set transportUDB per the RDP decision
        Try
            ' UDP transport is only considered for these three product categories.
            If cMELRADEX.ProductCategory <> MELRADEXCommon.ProductCategories.FileIO AndAlso
                            cMELRADEX.ProductCategory <> MELRADEXCommon.ProductCategories.SureSync AndAlso
                            cMELRADEX.ProductCategory <> MELRADEXCommon.ProductCategories.FileCmd Then Return

            If m_CopyRemoteDests Is Nothing OrElse m_CopyRemoteDests.Count = 0 Then Exit Sub

            For Each copyRemoteDest As FileTaskRequest In m_CopyRemoteDests.Values
                Dim svcItem As MELRADEXComServiceSetLib.ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindOrCreateServiceItem(copyRemoteDest.ComServerName, "", MELRADEXEnumLib.MFTEnums.AgentConfig_Flags.RPCUnsecured)
                If svcItem IsNot Nothing Then
                    ' If no service item is found, the request keeps its existing
                    ' UseUdpTransport value.
                    copyRemoteDest.UseUdpTransport = svcItem.HasUdpConnection
                End If
                If copyRemoteDest.UseUdpTransport Then
                    ' If this machine has a remote connection to the destination machine, set up the udpBlocks list
                    If m_UdpCopyBlocks Is Nothing Then
                        ' Created once, on the first UDP destination, and shared by all
                        ' destinations. ResendFileBlock locks on this list.
                        m_UdpCopyBlocks = New SortedList(Of Integer, FileBuffer)
                    End If
                    ' This block size applies to the whole task once any one destination uses
                    ' UDP.
                    DataBlockSize = 32768
                End If
            Next
        Catch ex As System.Exception
            ' Log exception trying to set RDP transfer flags.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resend a block of data that was sent via RDP but was never acknowledged by the destination.
    ''' </summary>
    ''' <param name="SeqToResend">The sequence number to search for and resend</param>
    ''' <param name="ToServerName"></param>
    ''' <param name="ResendAllSavedBuffers"></param>
    ''' <remarks></remarks>
    Public Sub ResendFileBlock(ByVal SeqToResend As Integer, ByVal ToServerName As String, ByVal ResendAllSavedBuffers As Boolean)
        Dim nProcIdx As Integer
        Dim ThisBuf As FileBuffer
        Dim ResendBuffers As List(Of FileBuffer)
        Dim LockTaken As Boolean

        Try
            LockTaken = False
            nProcIdx = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ResendFileBlock", -2)
            ResendBuffers = New List(Of FileBuffer)

            ' Do a scan of the list to determine if the block ever existed
            ThisBuf = Nothing
            ' The buffers are copied into ResendBuffers under the list lock. That lock is released
            ' before m_LockCopyDests is taken, so the two locks are never held together here.
            SyncLock m_UdpCopyBlocks
                If ResendAllSavedBuffers Then
                    ' SortedList values are in key order, so blocks are resent in ascending
                    ' order from SeqToResend.
                    ResendBuffers = m_UdpCopyBlocks.Values.Where(Function(FB) FB.SequenceNumber >= SeqToResend).ToList
                Else
                    If Not m_UdpCopyBlocks.TryGetValue(SeqToResend, ThisBuf) Then
                        ' block sequence number is not there
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Block sequence number {SeqToResend} is no longer on queue. Request ignored", True, True)
                        Exit Sub
                    Else
                        ' Build a list of buffers to enumerate through
                        ResendBuffers.Add(ThisBuf)
                    End If
                End If
            End SyncLock

            ' Try to match the requester to the threadDestWriter FileTaskRequest using the computer name.
            ' Use the computer name instead of the serviceAccessName in case the request
            ' was queued between server machines with/without an encryption certificate,
            ' which changes the serviceAccessName used to transfer between those stations.
            ' OR a Linux box with user folders started with different user accounts.
            m_LockCopyDests.WaitOne()
            LockTaken = True
            For Each ThisBuf In ResendBuffers

                Dim CopyDestRequest As FileTaskRequest = Nothing
                ' Matched by computer name, see above. Exit Sub skips any remaining buffers,
                ' and Finally still releases the mutex.
                If Not m_CopyRemoteDests.TryGetValue(ToServerName, CopyDestRequest) Then
                    ' This ThreadDestWrite task for this file action is no longer associated with this computerName.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Copies to server {0} are no longer acitve.  Request ignored.", ToServerName), True, True)
                    Exit Sub
                End If

                Dim ResendRequest As FileTaskRequest = CopyDestRequest.Clone(False, False, False)

                With ResendRequest   ' Clone the previous FileTaskRequest, with certain value overrides

                    ' Resend differs from ReadBufferFromQueue in that it
                    ' sends a packet to the destination filename and path
                    .FileAction = FileTaskRequest.ActionRequests.SourceBufferResendUdp
                    ' The FileTaskRequests that ThreadDestWrite processes contain a FileBuffer instance structure that contains the buffer with data.
                    .Buffer = ThisBuf
                    ' Initialize other locked input/output action parameters
                    PrepDestinationRequest(ResendRequest)
                    ' Each resend gets a new RequestId so it is tracked separately from the
                    ' original send.
                    .RequestId = Guid.NewGuid
                    Dim SaveLastDeltaFile As Boolean = If(ThisBuf.BlockType And FileBuffer.sectDescFlags.LastFileSinceRdcProcessing, True, False)
                    .RequestOrder = 1

                    .Flags = m_TaskRequest.Flags Or CType(m_MinDataBlksize, FileTaskRequest.RequestFlags)

                    If Not FileIOService.cFileIOService.SendRequestToRemotes(ResendRequest, ResendRequest.ex, m_ParentSourceId, m_ParentSourceAgent, False) Then
                        Dim apList = From ap In ResendRequest.ActionPaths Where ap IsNot Nothing
                        For Each ap As ActionPath In apList
                            If ap.IsSourcePath = False _
                             AndAlso ap.ActionResult = ActionPath.ActionResults.actTransferring _
                             AndAlso cMELRADEX.cMELRADEXLog.LogIsActive() Then cMELRADEX.cMELRADEXLog.InsertMsg($"Error resending block sequence {SeqToResend} - Ex={ResendRequest.ex}",
                                    True, True)
                        Next
                    ElseIf (ResendRequest.Flags And FileTaskRequest.RequestFlags.IsCompletedRequest) <> 0 Then
                        ' Send this back to us with the original requestID so it forces a queue completion on all calling parents/children.
                        ResendRequest.RequestId = CopyDestRequest.RequestId
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Enqueuing completed request from resend {ResendRequest.RequestId}", True, True)
                        FileIOService.cFileIOService.ServiceSet.EnqueueFileIOResponse(ResendRequest)
                    End If

                    ' Counted whether or not the send succeeded.
                    m_NumberOfFileBlocksResent += 1
                End With

            Next

            Return
        Catch ex As System.Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            If LockTaken Then
                m_LockCopyDests.ReleaseMutex()
                LockTaken = False
            End If
            cMELRADEX.MELRADEX_RoutinePop(nProcIdx)
        End Try

    End Sub

End Class
