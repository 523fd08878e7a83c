Imports ZendaTec
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib
Imports MELRADEXBrowseLib
Imports System.Threading
Imports MELRADEXLicenseLib4
Imports DorleTra
Imports MELRADEXComServiceSetLib.ComServiceSet

''' <summary>
''' Implements a loop allocated for each file copy to process all of the file blocks being copied
''' as one thread.  This allows all blocks to be processed sequentially instead of multiple threads
''' trying to access the same file.
''' </summary>
Friend Class CopyBlockTask
    Implements IDisposable

    Private ModuleName As String = "CopyBlockTask"

    Private m_BaseFileTaskRequest As FileTaskRequest
#Region "Buffer Queue Members -------------------------------------------------------------------------"
    Private m_BufferQueue As New Generic.Queue(Of FileTaskRequest)
    Private m_BufferQueueLock As New Object
    ''' <summary>
    ''' Blocks that arrived ahead of LastSequenceNumberQueued + 1, keyed by sequence number. They
    ''' are moved to m_BufferQueue only when every lower number has been queued.
    ''' </summary>
    Private m_BuffersOutOfSequence As New Generic.SortedList(Of Integer, FileTaskRequest)
    ''' <summary>
    ''' Set by EnqueueBuffer, the CancelCopy setter, the thread's Finally and Dispose. It is reset
    ''' only inside DequeueBuffer while holding m_BufferQueueLock with the queue empty.
    ''' EnqueueBuffer sets it after adding to the queue, so a block queued between that reset and
    ''' WaitOne still wakes the thread.
    ''' </summary>
    Private m_BufferAvailable As New System.Threading.ManualResetEvent(False)
    Private m_Thread As System.Threading.Thread = Nothing
#End Region

    Private m_CancelCopy As Boolean = False
    Private m_CanceledBy As String
    ''' <summary>
    ''' Ensures the out-of-sequence CopyEnd is sent only once.
    ''' </summary>
    Private m_CopyBlockErrorReturned As Boolean = False

#Region "Active Copy State Members --------------------------------------------------------------------"
    ''' <summary>
    ''' One per opened destination path. PathIdx indexes Request.ActionPaths, and the first entry
    ''' drives the numbering of gathered blocks.
    ''' </summary>
    Private Class CopyState
        Public Property WriteDelegate As FileIOItem.AsyncWrite
        Public Property FIOItem As FileIOItem
        Public Property CopyError As MELRADEXException
        Public Property PathIdx As Integer
        Public Property Stats As CopyStats
        Public Property HashProvider As MELRADEXCrypto.Hash.Provider
    End Class
    Private m_FileCopyStates As New Generic.List(Of CopyState)
#End Region

    Private m_JobDisplayId As String
    Public Delegate Sub CopyBlockRequestComplete(ByVal Request As FileTaskRequest)
    Private m_RequestComplete As CopyBlockRequestComplete
    Private m_SavedRequestComplete As CopyBlockRequestComplete

    Private m_LastActivityTime As DateTime
    Public Event CopyBlockTaskTerminated(ByVal Id As System.Guid)
    Private m_OriginFileTaskId As Guid = Guid.Empty
    ''' <summary>
    ''' Pooled gather buffer for small blocks. It is released at end of file or in Dispose.
    ''' </summary>
    Private m_LocalWriteBuffer As FileBuffer

    Private m_LocalFileTask As FileTask

    Private m_CountedAsBusyFileCopy As Boolean
    Private m_SymCrypto As MELRADEXCrypto.Symmetric = Nothing
    Private m_ThreadPriority As ThreadPriority

#Region "Load balancing members ------------------------------------------------------------------"
    Private WithEvents m_MissingBlockTimer As Timers.Timer
#End Region
    Private m_ClonedRequest As FileTaskRequest = Nothing
    ''' <summary>
    ''' Zero means no gap is known. Otherwise it is the first sequence number still awaited, and it
    ''' is used as the starting point of a resend request.
    ''' </summary>
    Private m_LowestMissingSequenceNumber As Integer = 0
    ''' <summary>
    ''' Starts far in the past so the first resend is never held back by time.
    ''' </summary>
    Private m_LastResendRequestTime As DateTime = New Date(1900, 1, 1)
    Private m_ResendsRequested As Integer = 0
    Private _JobState As JobStateItem
    Private _JobId As Guid
    ''' <summary>
    ''' Sequential sequence number added for buffers queued from the IP copy source.
    ''' </summary>
    ''' <remarks>If the copy is being done from a protected source (licensing agent) then the buffers will be
    ''' decrypted in this stage and the sequence numbers are assigned on creation for populating the missing blocks
    ''' list in the case of UDP transport.</remarks>
    Private Property LastSequenceNumberQueued As Integer = 0

    Private _SkipInactivityCheck As Boolean = False

    Public ReadOnly Property JobState As JobStateItem
        Get
            Return Me._JobState
        End Get
    End Property

    Public Property LastActivityTime As DateTime
        Get
            Return m_LastActivityTime
        End Get
        Set(ByVal value As DateTime)
            m_LastActivityTime = value
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim SaveLogTaskId As String = cMELRADEX.LogTaskId
                cMELRADEX.LogTaskId = Me.m_JobDisplayId
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} LastActivityTime.ToLocalTime={1}", Me.ModuleName, Me.LastActivityTime.ToLocalTime()), True, True)
                cMELRADEX.LogTaskId = SaveLogTaskId
            End If
        End Set
    End Property

    Public Sub New(ByVal OriginFileTaskId As System.Guid, _
                   ByVal JobDisplayId As String, _
                   ByVal RequestComplete As CopyBlockRequestComplete, _
                   ByVal LocalFileTask As FileTask, _
                   ByVal JobId As Guid, _
                    ByVal JobState As JobStateItem)

        m_OriginFileTaskId = OriginFileTaskId
        m_JobDisplayId = JobDisplayId
        m_RequestComplete = RequestComplete
        m_LocalFileTask = LocalFileTask
        Me.JobId = JobId
        LastActivityTime = DateTime.UtcNow
        Me._JobState = JobState

        ' The write thread runs one priority level above this, up to Highest. See CopyBlockThread.
        Me.m_ThreadPriority = System.Threading.Thread.CurrentThread.Priority

        ' The task id is appended so log lines of concurrent copies can be told apart.
        ModuleName &= "[" & OriginFileTaskId.ToString() & "]"
        Dim TaskId As Integer
        Try
            TaskId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".New", MELRADEX_Enums.MELRADEX_TraceFlags.EnterExit)
            ' Only non-local copies count as active file copies. Dispose undoes the count using
            ' the same flag.
            If m_LocalFileTask Is Nothing Then
                FileIOService.cFileIOService.NumActiveFileCopiesIncrement(1)
                m_CountedAsBusyFileCopy = True
            End If
            ' All fields are set before the thread starts, because it reads them at once.
            m_Thread = New Thread(AddressOf CopyBlockThread)
            m_Thread.Start()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(TaskId)
        End Try
    End Sub

    Property JobId As Guid
        Get
            Return Me._JobId
        End Get
        Set(ByVal value As Guid)
            Me._JobId = value
        End Set
    End Property

    Property SkipInactivityCheck As Boolean
        Get
            Return Me._SkipInactivityCheck
        End Get
        Set(ByVal value As Boolean)
            If value = Me._SkipInactivityCheck Then Exit Property
            Me._SkipInactivityCheck = value
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0} SkipInactivityCheck={1}", Me.ModuleName, value), True, True)
            End If
            ' Restarts the inactivity window so a re-enabled check does not fire at once.
            Me.LastActivityTime = System.DateTime.UtcNow()
        End Set
    End Property

    ''' <summary>
    ''' Must be undone with DropLocalReferences, which restores the saved callback.
    ''' </summary>
    Public Sub SetupForLocal(ByVal LocalFileTask As FileTask, ByVal RequestComplete As CopyBlockRequestComplete)
        ' Save the copy request complete method
        m_SavedRequestComplete = m_RequestComplete
        ' Replace the copy complete delegate
        m_RequestComplete = RequestComplete

        m_LocalFileTask = LocalFileTask
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(Me.ModuleName & String.Format(" SetupForLocal TaskId={0}", m_LocalFileTask.TaskId), True, True)
        End If
    End Sub

    Public Sub DropLocalReferences()
        ' Without an earlier SetupForLocal, this leaves m_RequestComplete as Nothing.
        m_RequestComplete = m_SavedRequestComplete
        m_SavedRequestComplete = Nothing
        m_LocalFileTask = Nothing
    End Sub

    Private Sub CopyBlockThread()
        Dim TaskId As Integer
        Try
            cMELRADEX.LogTaskId = Me.m_JobDisplayId
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = FileIOService.BufferedLinesMax
            TaskId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".CopyBlockThread", MELRADEX_Enums.MELRADEX_TraceFlags.EnterExit)
            Select Case m_ThreadPriority
                Case ThreadPriority.Lowest
                    Thread.CurrentThread.Priority = ThreadPriority.BelowNormal
                Case ThreadPriority.BelowNormal
                    Thread.CurrentThread.Priority = ThreadPriority.Normal
                Case ThreadPriority.Normal
                    Thread.CurrentThread.Priority = ThreadPriority.AboveNormal
                Case ThreadPriority.AboveNormal
                    Thread.CurrentThread.Priority = ThreadPriority.Highest
                Case Else
                    Thread.CurrentThread.Priority = m_ThreadPriority
            End Select

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg( _
                    String.Format("Processing file writes for FileIaskId={0}, IsLocalTask={1}", Me.OriginFileTaskId, Not (m_LocalFileTask Is Nothing)) _
                    , True, True)
            End If
            Dim Request As FileTaskRequest = Nothing
            ' The loop ends only by returning on a cancel or through an exception.
            Do Until (False)
                Request = DequeueBuffer()
                ' Only a cancel that carries a recorded caller ends the thread. A cancel without
                ' one is undone and the loop goes on.
                If CancelCopy Then
                    If Len(m_CanceledBy) = 0 Then
                        CancelCopy = False
                        If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("**** CopyBlockThread reset Cancel because m_CanceledBy was not set. " & m_CanceledBy, True, True)
                        End If
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("CopyBlockThread canceled by: " & m_CanceledBy, True, True)
                        End If
                        m_BufferQueue.Clear()
                        Return
                    End If
                End If

                ' DequeueBuffer returns Nothing when cancelled or when it caught an exception.
                If Request Is Nothing Then Continue Do

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg( _
                        String.Format("CopyBlockThread processing RequestId={0}", Request.RequestId), True, True)
                End If

                Dim FileBuf As FileBuffer = Request.Buffer

                Dim FileOpenError As Boolean = False
                ' Destinations are opened once, from the first request. Later requests reuse them,
                ' matched by PathIdx.
                If m_FileCopyStates.Count = 0 Then
                    ' If the copy buffer does not yet have a set list of FileIOItem to copy to, then just fill this with
                    ' the first request buffer found
                    For Each ap As ActionPath In From ActionPath In Request.ActionPaths Where ActionPath Is Nothing = False
                        With ap
                            ' Only destination paths still marked Processing are opened.
                            If .IsSourcePath = False AndAlso .ActionResult = ActionPath.ActionResults.Processing Then
                                ' Error if we don't have the FileIOGuid passed in from the caller
                                If .FileIOGuid = Guid.Empty Then
                                    .ActionResult = ActionPath.ActionResults.Err
                                    .ResultEx = New MELRADEXException(cMELRADEX, , 0, "FileIOGuid not passed.  Cannot process write.", MELRADEX_Enums.MELRADEX_EventSeverity.Err, MELRADEX_Enums.MELRADEX_EventCategory.File_IO_Error)
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileIOGuid not passed for AcntPath idx={0}", ap.IdxPath), True, True)
                                        cMELRADEX.cMELRADEXLog.InsertMsg(Request.ToString(), True, True)
                                    End If
                                    FileOpenError = True
                                Else
                                    Dim ThreadPoolClass As ThreadPoolItem = Nothing
                                    If Me.m_LocalFileTask IsNot Nothing Then
                                        ThreadPoolClass = Me.m_LocalFileTask.ThreadPoolClass
                                    End If
                                    Dim FioItem As FileIOItem = FileIOItem.GetFileIOClass(.FileIOGuid, ThreadPoolClass)
                                    If FioItem Is Nothing Then
                                        .ActionResult = ActionPath.ActionResults.Err
                                        .ResultEx = New MELRADEXException(cMELRADEX, , 0, String.Format("FileIOItem {0} does not exist.", .FileIOGuid), MELRADEX_Enums.MELRADEX_EventSeverity.Err, MELRADEX_Enums.MELRADEX_EventCategory.File_IO_Error)
                                        FileOpenError = True
                                    Else
                                        FioItem.PathServerName = .ServerName

                                        Dim NewCopyState As New CopyState
                                        With NewCopyState
                                            .FIOItem = FioItem
                                            .CopyError = Nothing
                                            .PathIdx = ap.IdxPath
                                            .Stats = New CopyStats

                                            ' The SHA1 flag wins when both hash flags are set.
                                            ' MurmurHash2 is used when neither flag is set.
                                            If (Request.Flags And FileTaskRequest.RequestFlags.UseSha1HashAlgorithm) <> 0 Then
                                                ' Acquire SHA1 Managed, we will generate a SHA1 Managed hash by default
                                                .HashProvider = MELRADEXCrypto.Hash.Provider.SHA1Managed
                                            ElseIf (Request.Flags And FileTaskRequest.RequestFlags.UseSha256Hash) <> 0 Then
                                                .HashProvider = MELRADEXCrypto.Hash.Provider.SHA256Managed
                                            Else
                                                .HashProvider = MELRADEXCrypto.Hash.Provider.MurmurHash2Managed
                                            End If
                                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("New CopyState created with HashProvider={0}, Path={1}, FileIOGuid={2}", .HashProvider, FioItem.FilePath, .FIOItem.FileIOGuid), True, True)
                                            End If
                                        End With
                                        Me.m_FileCopyStates.Add(NewCopyState)
                                        ap = Nothing
                                    End If
                                End If
                            End If
                        End With
                    Next
                    If FileOpenError = True Then
                        ' Failed opens are reported at once through a CopyEnd sent back to the
                        ' origin task without buffers.
                        Dim EndCallbackRequest As FileTaskRequest = Request.Clone(bAllBuffers:=False, bAllActionPaths:=True, LogicalClone:=True)
                        EndCallbackRequest.RequestId = Request.RequestId
                        For Each ap As ActionPath In From p As ActionPath In EndCallbackRequest.ActionPaths Where p Is Nothing = False
                            If ap.ActionResult <> ActionPath.ActionResults.Err Then
                                EndCallbackRequest.ActionPaths(ap.IdxPath) = Nothing
                            End If
                        Next
                        EndCallbackRequest.Buffer = Nothing
                        EndCallbackRequest.FileBuffers = Nothing
                        EndCallbackRequest.FileAction = FileTaskRequest.ActionRequests.CopyEnd
                        EndCallbackRequest.DestinationFileTaskId = EndCallbackRequest.OriginFileTaskId
                        Me.m_RequestComplete(EndCallbackRequest)

                        ' No destination could be opened, so the cancel ends the thread.
                        If Me.m_FileCopyStates.Count = 0 Then
                            ' If there was an error on the first buffer then exit the loop
                            Me.CancelCopy = True
                        End If
                    End If
                End If

                If Me.m_FileCopyStates.Count <> 0 Then

                    If CancelCopy = False Then

                        ' Decryption happens only with a key, the EncryptOutgoingData flag, a data
                        ' block and at least one byte of data.
                        If Len(Request.SymKey) > 0 _
                                AndAlso (Request.Flags And FileTaskRequest.RequestFlags.EncryptOutgoingData) <> 0 _
                                AndAlso (FileBuf.BlockType And FileBuffer.sectDescFlags.Data) <> 0 _
                                AndAlso FileBuf.Buffer Is Nothing = False AndAlso FileBuf.DataInBuffer > 0 Then

                            ' Start with Symmetric Encryption Service
                            ' We must be decrypting
                            If Me.m_SymCrypto Is Nothing Then
                                ' Set using key type
                                m_SymCrypto = New MELRADEXCrypto.Symmetric(Request.SymKeyType, True)
                            End If
                            m_SymCrypto.Key = FileIOService.cFileIOService.GetSymKey(Request.SymKey)


                            Dim bufBytes As Byte() = Nothing
                            Dim iCrypto As MELRADEXCrypto.Data
                            ' The array can be handed over as is only when the data fills it from
                            ' offset 0. Otherwise just the data portion is copied into a pooled
                            ' buffer.
                            If Request.Buffer.Buffer.Length = Request.Buffer.DataInBuffer AndAlso Request.Buffer.BufferOffset = 0 Then
                                ' No copy necessary, this buffer is straight out of the buffer manager
                                iCrypto = New MELRADEXCrypto.Data(Request.Buffer.Buffer)
                            Else
                                ' Need to copy only the data portion of buffer into another buffer
                                bufBytes = BufferManager.GetBuffer(Request.Buffer.DataInBuffer - 1, False)
                                Array.Copy(Request.Buffer.Buffer, Request.Buffer.BufferOffset, bufBytes, 0, Request.Buffer.DataInBuffer)
                                iCrypto = New MELRADEXCrypto.Data(bufBytes)
                            End If
                            Dim cCrypto As MELRADEXCrypto.Data

                            cCrypto = m_SymCrypto.Decrypt(iCrypto)
                            Dim bufUnencrypted As Byte() = Request.Buffer.Buffer

                            ' FileBuf is this same FileBuffer object, so WriteToFile sees the
                            ' decrypted bytes. The replaced array and any temporary copy go back
                            ' to the pool.
                            Request.Buffer.Buffer = cCrypto.Bytes
                            If Not (bufBytes Is Nothing) Then
                                BufferManager.ReleaseBuffer(bufBytes)
                            End If
                            BufferManager.ReleaseBuffer(bufUnencrypted)
                        End If

                        ' Write buffer to FileIOItem stream.  
                        If Not WriteToFile(FileBuf) AndAlso (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) = 0 Then
                            ' Walks backwards so RemoveAt does not shift entries not yet visited.
                            For fidx As Integer = Me.m_FileCopyStates.Count - 1 To 0 Step -1
                                Dim FileCopyState As CopyState = Me.m_FileCopyStates(fidx)
                                Dim AcntPath As ActionPath = Request.ActionPaths(FileCopyState.PathIdx)
                                If FileCopyState.CopyError Is Nothing = False Then
                                    AcntPath.ResultEx = FileCopyState.CopyError
                                    ' Allow file not writeable type errors to retry later, otherwise take the error as a fail
                                    If AcntPath.ResultEx.EventCategory <> MELRADEX_Enums.MELRADEX_EventCategory.File_Not_Writable Then
                                        AcntPath.ActionResult = ActionPath.ActionResults.Err
                                        Me.m_FileCopyStates.RemoveAt(fidx)
                                    Else
                                        FileCopyState.FIOItem.LastMELRADEXException = Nothing
                                    End If
                                End If
                            Next

                            ' The buffers are detached only for the CopyEnd callback. They are
                            ' restored afterwards because this same request may still be reported
                            ' below.
                            Dim SaveFileAction As FileTaskRequest.ActionRequests = Request.FileAction
                            Dim SaveBuffer As FileBuffer = Request.Buffer
                            Dim SaveFileBuffers As Generic.List(Of FileBuffer) = Request.FileBuffers
                            Request.Buffer = Nothing
                            Request.FileBuffers = Nothing
                            Request.FileAction = FileTaskRequest.ActionRequests.CopyEnd
                            Request.DestinationFileTaskId = Request.OriginFileTaskId
                            Me.m_RequestComplete(Request)
                            Request.FileAction = SaveFileAction
                            Request.Buffer = SaveBuffer
                            Request.FileBuffers = SaveFileBuffers

                            If Me.CancelCopy Then Continue Do

                            ' No destination is left to write to, so the thread is stopped.
                            If Me.m_FileCopyStates.Count = 0 Then
                                Me.CancelCopy = True
                                Continue Do
                            End If
                        End If

                        If (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) <> 0 _
                                OrElse Me.m_LocalFileTask Is Nothing = False Then

                            ' If the copy is complete then just assign the copy stats from each state object and
                            ' reset all hash processing i.e. so incremental backup jobs can do a read copy with metadata
                            ' to verify last file being the same without updating the actual file backup version.
                            For Each FileCopyState As CopyState In Me.m_FileCopyStates
                                Dim AcntPath As ActionPath = Request.ActionPaths(FileCopyState.PathIdx)
                                ' A destination counts as successful when it has no error, only a
                                ' warning or lower, or a not-writable or destination-exists error.
                                If FileCopyState.CopyError Is Nothing _
                                        OrElse FileCopyState.CopyError.EventCategory = MELRADEX_Enums.MELRADEX_EventCategory.File_Not_Writable _
                                        OrElse FileCopyState.CopyError.EventCategory = MELRADEX_Enums.MELRADEX_EventCategory.Dest_File_Exists _
                                        OrElse FileCopyState.CopyError.EventSeverity <= MELRADEX_Enums.MELRADEX_EventSeverity.Warn Then
                                    ' Set the copy status to complete as well as returning back the 
                                    ' hash code value for the file.  If the data was actually written then 
                                    ' reset the hash status on the file.  This is used for example in incremental
                                    ' backup jobs where only changes should be calculated.
                                    AcntPath.CopyStats = FileCopyState.Stats.Clone

                                    ' A MetaDataResponse ends a read-only pass. The FileIOItem's
                                    ' block numbering and hash are reset so another pass can start
                                    ' from scratch.
                                    If (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) <> 0 Then
                                        AcntPath.ActionResult = ActionPath.ActionResults.OK
                                        AcntPath.ResultEx = FileCopyState.CopyError
                                        ' Reset the hash value on the file since this is a READ only copy type
                                        FileCopyState.FIOItem.LastWriteBlockSeqNumber = 0
                                        FileCopyState.FIOItem.InitializeNewHash(FileCopyState.HashProvider)
                                        FileCopyState.FIOItem.LastMELRADEXException = Nothing
                                        FileCopyState.Stats.HashValue = Nothing
                                    End If
                                Else
                                    AcntPath.ActionResult = ActionPath.ActionResults.Err
                                    AcntPath.ResultEx = FileCopyState.CopyError
                                End If
                            Next
                            Request.DestinationFileTaskId = Request.OriginFileTaskId
                        End If

                        ' Remote copies report only at end of file. Local tasks report after every
                        ' block.
                        If Me.m_LocalFileTask Is Nothing AndAlso (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) = 0 Then
                            ' Only complete request if not a local job
                            Continue Do
                        End If

                        ' Calculate the copy stats
                        Request.BytesCopied = 0
                        ' Every path in m_FileCopyStates must still have an entry in
                        ' Request.ActionPaths at its PathIdx.
                        For Each FileCopyState As CopyState In Me.m_FileCopyStates
                            Request.BytesCopied += FileCopyState.Stats.BytesCopied
                        Next

                        m_RequestComplete(Request)
                    End If
                End If
            Loop
        Catch ex As Threading.ThreadAbortException

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
            CancelCopy = True
        Finally
            ' Always wakes any waiter and reports the termination, whatever ended the loop.
            Try
                If m_BufferQueue Is Nothing = False Then m_BufferQueue.Clear()
                If m_BufferAvailable Is Nothing = False Then
                    m_BufferAvailable.Set()
                End If
                RaiseEvent CopyBlockTaskTerminated(Me.OriginFileTaskId)
                FileIOService.cFileIOService.TerminateCopyBlockTask(Me.OriginFileTaskId)
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
            End Try

            cMELRADEX.MELRADEX_RoutinePop(TaskId)
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

    Private Property CancelCopy As Boolean
        Get
            Return Me.m_CancelCopy
        End Get
        Set(ByVal value As Boolean)
            ' Only real changes are logged and acted on.
            If value = m_CancelCopy Then Exit Property
            m_CancelCopy = value
            cMELRADEX.cMELRADEXLog.InsertMsg( _
                ModuleName & String.Format("CancelCopy={0}, OriginFileTaskId={1}", value, m_OriginFileTaskId.ToString), True, True)

            If value = True Then
                ' The stack trace marks this cancel as deliberate for CopyBlockThread. Setting the
                ' flag back to False leaves it in place.
                m_CanceledBy = MELRADEXCommon.StackTrace(True, 1)
                ' Release the BufferAvailable wait to reset the thread and see the cancel
                If m_BufferAvailable Is Nothing = False Then
                    m_BufferAvailable.Set()
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property OriginFileTaskId() As Guid
        Get
            Return m_OriginFileTaskId
        End Get
    End Property

    ''' <summary>
    ''' Enqueues a new buffer received for processing
    ''' </summary>
    ''' <remarks>If buffers are received out of order, then the buffer are added to the Buffers
    ''' out of order collection to be processed when its turn comes in the sequence. The maximum
    ''' buffers out of order are calculated as the bandwidth throttle limit * 3 before the buffers
    ''' are discarded due to memory limits.  The buffers out of order threshold is meant to allow for an 
    ''' extreme out of sync limit of the process buffers when the buffers preceed the ones not yet processed.
    ''' This is usually caused by a file lock from a virus scanner or some other extended lock on one
    ''' or more of the files.
    ''' 
    ''' ----- Note: As a rule we should never get to the out of sync count.  The maximum
    ''' expected delay for a file lock to be released is about 1 minute so in the current implementation the maximum
    ''' amount is the bandwidth throttle before ignoring the received buffers.</remarks>
    Public Sub EnqueueBuffer(ByVal Request As FileTaskRequest, ByVal FromLocal As Boolean)
        Dim TaskId As Integer
        ' A Static local in an instance method is kept per instance, so each task numbers its own
        ' local requests from 1.
        Static TaskOrderSeed As Integer = 1
        Dim SendMaxOoo As Boolean = False
        Try
            cMELRADEX.LogTaskId = Me.m_JobDisplayId
            TaskId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".EnqueueBuffer", MELRADEX_Enums.MELRADEX_TraceFlags.EnterExit)
            If FromLocal Then
                ' Set the local request processing order to avoid sending large blocks out of order
                Request.RequestOrder = TaskOrderSeed
                TaskOrderSeed += 1
                Request.WhenToProcess = System.DateTime.UtcNow
            End If

            ' Just cancel the task for now if the action is cancel within the task.  There is a cancel buffer that 
            ' is sent by the remote source and is initiated when the caller's buffer send is canceled and the
            ' local buffer to send buffer is canceled.  Once this occurs both the source and destination cancel file copy
            ' requests are sent which results on all processing being canceled.
            If Request.FileAction = FileTaskRequest.ActionRequests.CancelCopy Then
                ' Handled before the lock. The CancelCopy setter itself wakes the write thread.
                Me.CancelCopy = True
                Exit Sub
            End If

            ' Now check that everything queued is put back into sequential order
            SyncLock m_BufferQueueLock
                ' Activity is refreshed for every arriving block, including duplicates and blocks
                ' that are later dropped.
                LastActivityTime = System.DateTime.UtcNow
                ' Every request other than CancelCopy must carry a Buffer. This method and
                ' DequeueBuffer both read it without a null check.
                Dim FileBuf As FileBuffer = Request.Buffer
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg( _
                    String.Format("Enqueuing SequenceNumber={0:n0}, BlockOffset={1:n0}, ParentRequestId={2}, m_BufferQueue.Count={3:n0}" & Environment.NewLine & "Expected Sequence={4:n0}, m_BuffersOutOfSequence.Count={5:n0}", _
                    FileBuf.SequenceNumber, FileBuf.BlockOffset, Request.ParentRequestId, m_BufferQueue.Count, Me.LastSequenceNumberQueued + 1, m_BuffersOutOfSequence.Count) _
                    , True, True)
                End If

                If CancelCopy = True Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Buffer dropped due to cancellation in process.", True, True)
                    End If
                    Exit Sub
                End If

                ' The arrival of the awaited block clears the gap marker. The drain loop below
                ' sets it again if a hole still remains.
                If FileBuf.SequenceNumber = Me.m_LowestMissingSequenceNumber Then m_LowestMissingSequenceNumber = 0

                ' Only the block numbered LastSequenceNumberQueued + 1 goes straight to the queue.
                ' Every other block is dropped, held, or ends the copy.
                If FileBuf.SequenceNumber <> Me.LastSequenceNumberQueued + 1 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg( _
                            String.Format("Block is out of sequence: Expected={0:n0}, Received:{1:n0}. ", _
                                Me.LastSequenceNumberQueued + 1, FileBuf.SequenceNumber) _
                            , True, True)
                    End If

                    ' A number at or below the last queued one, or one already held, is dropped.
                    ' UDP may deliver the same block from more than one source.
                    If FileBuf.SequenceNumber <= Me.LastSequenceNumberQueued OrElse Me.m_BuffersOutOfSequence.ContainsKey(FileBuf.SequenceNumber) Then
                        ' If we already enqueued this one then just ignore this duplicate buffer.  It is possible in the case of UDP
                        ' transports that the initial broadcast is received from multiple sources
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Duplicate buffer sequence received. Sequence number={0}", FileBuf.SequenceNumber), True, True)
                        End If
                        Exit Sub

                    ElseIf (FileBuf.BlockType And FileBuffer.sectDescFlags.MissingSequence) <> 0 Then
                        '----------------------------------------------------------------------------------------------------
                        ' Missing sequence flag set meanso no buffers have yet been processed or there is a missing buffer
                        '----------------------------------------------------------------------------------------------------
                        If m_LowestMissingSequenceNumber < Me.LastSequenceNumberQueued Then
                            m_LowestMissingSequenceNumber = Me.LastSequenceNumberQueued + 1
                        End If

                        If m_ClonedRequest Is Nothing Then
                            ' Made once and reused by every later RequestBufferResend, which
                            ' changes its buffer and action in place. It is always created before
                            ' the timer, so the timer handler never sees it unset.
                            m_ClonedRequest = Request.Clone(bAllBuffers:=False, bAllActionPaths:=False, LogicalClone:=False)
                        End If
                        If m_MissingBlockTimer Is Nothing Then
                            m_MissingBlockTimer = New Timers.Timer
                            m_MissingBlockTimer.Interval = 300
                            m_MissingBlockTimer.Enabled = True
                        End If

                    ElseIf m_BuffersOutOfSequence.Count > FileTask.s_MaxOutOfSequence OrElse _
                        Math.Abs(FileBuf.SequenceNumber - Me.LastSequenceNumberQueued) > FileTask.s_MaxOutOfSequence Then
                        ' If we have a out of sequence count issue then cancel the copy because we have missing buffers
                        CancelCopy = True
                        ' Error on getting data, most likely due to cancel copy
                        Dim msg As String = String.Format("Buffer dropped or received out of sequence. Looking for={0:n0}, Last received={1:n0}", Me.LastSequenceNumberQueued + 1, FileBuf.SequenceNumber)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(msg, True, True)
                        End If
                        ' Only the first overflow reports a CopyEnd. The flag is set in Finally,
                        ' after the callback has run outside the lock.
                        If Me.m_CopyBlockErrorReturned = False Then
                            ' The Request object caller is overloaded due to this method being used for all transport methods
                            ' in the FileCatalyst special case.  In that case, the caller is required to keep and independent copy of the callers Request object
                            ' and return to the client caller when done, so we need to treat the received Start Read request returned Buffer object
                            ' as our actual working return buffer.
                            FileIOService.cFileIOService.ServiceSet.ReleaseBuffers(Request)
                            Request.Buffer = Nothing
                            Request.FileBuffers = Nothing
                            Request.FileAction = FileTaskRequest.ActionRequests.CopyEnd
                            Dim Ex As New MELRADEXException(cMELRADEX, , 0, msg, MELRADEX_Enums.MELRADEX_EventSeverity.Err, MELRADEX_Enums.MELRADEX_EventCategory.File_IO_Error_No_Retry)
                            For Each AcntPath As ActionPath In From p As ActionPath In Request.ActionPaths Where Not p Is Nothing
                                AcntPath.ActionResult = ActionPath.ActionResults.CanceledBySourceError
                                AcntPath.ResultEx = Ex
                            Next
                            Request.DestinationFileTaskId = Request.OriginFileTaskId
                            ' With no copy states left, the write thread writes nothing more for
                            ' this request stream.
                            Me.m_FileCopyStates.Clear()
                            SendMaxOoo = True

                        End If
                        Exit Sub
                    End If

                    m_BuffersOutOfSequence.Add(FileBuf.SequenceNumber, Request)

                    Exit Sub
                End If

                m_BufferQueue.Enqueue(Request)

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    With Request
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EnqueueBuffer RequestId={0}, WhenToProcess={1}, RequestOrder={2:n0}", .RequestId, .WhenToProcess, .RequestOrder), True, True)
                    End With
                End If

                ' End of file restarts numbering at 1 for the next pass and clears the gap marker.
                ' Nothing is the Integer zero here.
                If (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) <> 0 Then
                    ' Reset to get the next buffer after an end of file
                    LastSequenceNumberQueued = 0
                    m_LowestMissingSequenceNumber = Nothing
                    If m_ResendsRequested <> 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Number of resend block requests made = {0}", Me.m_ResendsRequested), True, True)
                        End If
                    End If
                Else
                    LastSequenceNumberQueued = FileBuf.SequenceNumber
                End If

                Dim Req As FileTaskRequest
                ' Held blocks are drained while they are consecutive. Example: last queued 5 and
                ' held 6, 7, 9. Blocks 6 and 7 are queued, 8 becomes the lowest missing number,
                ' and 9 stays held.
                Do Until m_BuffersOutOfSequence.Count = 0
                    Req = Nothing
                    If m_BuffersOutOfSequence.TryGetValue(LastSequenceNumberQueued + 1, Req) = False Then
                        ' Don't queue up blocks while some are out of order, wait until sequential order is restored 
                        ' or the timer restores sequence by the forced timeout of time or max entries
                        m_LowestMissingSequenceNumber = Me.LastSequenceNumberQueued + 1
                        Exit Do
                    End If
                    m_BuffersOutOfSequence.Remove(LastSequenceNumberQueued + 1)
                    FileBuf = Req.Buffer
                    ' Enqueue the next block in sequence)
                    m_BufferQueue.Enqueue(Req)

                    If (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) <> 0 Then
                        LastSequenceNumberQueued = 0
                    Else
                        LastSequenceNumberQueued = FileBuf.SequenceNumber
                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg( _
                            String.Format("Enqueued from out of sequence queue, Buffer sequence={0:n0}, out of sequence count={1:n0}" & Environment.NewLine & "RequestId={2}, WhenToProcess={3}, RequestOrder={4:n0}", _
                            FileBuf.SequenceNumber, m_BuffersOutOfSequence.Count, Req.RequestId, Req.WhenToProcess, Req.RequestOrder) _
                            , True, True)

                    End If
                Loop
            End SyncLock
            ' Not reached for cancelled, duplicate or held blocks, because Exit Sub leaves first.
            ' Nothing new was queued in those cases, so no wake-up is needed.
            m_BufferAvailable.Set()

        Catch ex As Exception
            MELRADEX_AssertNotify(ex)

        Finally
            ' The callback runs after the lock is released, while the request still holds the
            ' CopyEnd result built above.
            If SendMaxOoo = True Then
                ' Send the cancile outside the lock code since it is not necessary to lock the enqueue commands during this call
                Me.m_RequestComplete(Request)
                Me.m_CopyBlockErrorReturned = True
            End If
            cMELRADEX.MELRADEX_RoutinePop(TaskId)
        End Try
    End Sub


    Private Function DequeueBuffer() As FileTaskRequest
        Dim Request As FileTaskRequest = Nothing
        Dim TaskId As Integer
        Try
            TaskId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".DequeueBuffer", MELRADEX_Enums.MELRADEX_TraceFlags.EnterExit)
            Do While Request Is Nothing
                Dim IsResumeSend As Boolean = False
                SyncLock m_BufferQueueLock
                    ' A cancel returns Nothing, even when blocks are still queued.
                    If CancelCopy Then Exit Do
                    If m_BufferQueue.Count = 0 Then
                        ' The reset happens under the lock with the queue empty, so a later
                        ' enqueue always leaves the event set.
                        m_BufferAvailable.Reset()
                    Else
                        Request = m_BufferQueue.Dequeue
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            With Request
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DequeueBuffer RequestId={0}, WhenToProcess={1}, RequestOrder={2:n0}, m_BufferQueue.Count={3:n0}", .RequestId, .WhenToProcess, .RequestOrder, m_BufferQueue.Count), True, True)
                            End With
                        End If
                        ' Read under the lock, acted on outside it.
                        IsResumeSend = (Request.Buffer.BlockType And FileBuffer.sectDescFlags.ResumeSend) <> 0
                    End If
                End SyncLock
                If CancelCopy Then Exit Do
                If Not Request Is Nothing Then
                    LastActivityTime = System.DateTime.UtcNow
                    ' A ResumeSend block makes the origin resume sending. A local task resumes its
                    ' writer directly, otherwise the request goes through the file IO service.
                    If IsResumeSend Then
                        ' Send a request complete with resume send on this buffer to the destiniation
                        Dim ResumeRequest As FileTaskRequest = Request.Clone(bAllBuffers:=False, bAllActionPaths:=False, LogicalClone:=False)
                        ResumeRequest.FileBuffers = Nothing
                        ResumeRequest.Buffer = New FileBuffer
                        With ResumeRequest.Buffer
                            .BlockType = Request.Buffer.BlockType Or FileBuffer.sectDescFlags.[Resume]
                            .BlockOffset = Request.Buffer.BlockOffset
                            .BytesProcessed = Request.Buffer.BytesProcessed
                            .SequenceNumber = Request.Buffer.SequenceNumber
                        End With
                        ResumeRequest.FileAction = FileTaskRequest.ActionRequests.StartRead
                        ResumeRequest.ActionPaths = Nothing
                        ResumeRequest.TaskQueueTime = DateTime.UtcNow
                        ResumeRequest.DestinationFileTaskId = ResumeRequest.OriginFileTaskId
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Sending resume for Buffer. SequenceNumber={0:n0}, m_BufferQueue.Count={1:n0}, RequestId={2}, ParentRequestId={3}", _
                                                                 ResumeRequest.Buffer.SequenceNumber, _
                                                                 m_BufferQueue.Count, _
                                                                 ResumeRequest.RequestId.ToString(), _
                                                                 ResumeRequest.ParentRequestId.ToString()), True, True)
                        End If
                        Dim Ex As MELRADEXException = Nothing
                        If Me.m_LocalFileTask Is Nothing = False Then
                            Me.m_LocalFileTask.PauseOrResumeDestWriter(ResumeRequest, bPause:=False)
                        Else
                            Ex = FileIOService.cFileIOService.FileTaskRequestComplete(ResumeRequest)
                        End If
                        If Ex Is Nothing = False Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exception returned trying to resume sends - {0}", Ex), True, True)
                        End If
                    End If
                    Exit Do
                Else
                    m_BufferAvailable.WaitOne()
                End If
            Loop
        Catch ex As Threading.ThreadAbortException
            MELRADEX_AssertErrAttach(ex)
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(TaskId)
        End Try
        Return Request
    End Function

    ' Write out buffers to file as they are received
    ' A list of buffers processed is created and if possible released
    Private Function WriteToFile(ByVal FileBuf As FileBuffer) As Boolean
        Dim ExecutionState As Boolean = True
        Dim TaskId As Integer
        Try
            cMELRADEX.LogTaskId = Me.m_JobDisplayId
            TaskId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".WriteToFile", MELRADEX_Enums.MELRADEX_TraceFlags.EnterExit)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Writing buffer: " & FileBuf.ToString(), True, True)
            End If

            Me.JobState.LastJobReference = DateTime.UtcNow

            ' Create local write buffer
            If m_LocalWriteBuffer Is Nothing Then
                ' Only small data blocks below 131072 bytes (128 KiB) start a 256 KiB gather
                ' buffer. Flush and end-of-file blocks are written directly.
                If (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) = 0 AndAlso
                    (FileBuf.BlockType And FileBuffer.sectDescFlags.WriteFlush) = 0 AndAlso
                    FileBuf.DataInBuffer < 131072 Then
                    m_LocalWriteBuffer = New FileBuffer
                    With m_LocalWriteBuffer
                        .BlockOffset = 0
                        .Buffer = BufferManager.GetBuffer(256 * 1024, False)
                        .BufferOffset = 0
                        .BytesProcessed = 0
                        .DataInBuffer = 0
                        .HeaderBytesInBuffer = 0
                        .SignatureRecursionLevel = 0
                        .StreamId = 0
                        .StreamName = ""
                    End With
                End If
            End If

            ' If a flush buffer command is given then write the local buffers to disk first and then flush the file IO
            If (FileBuf.BlockType And FileBuffer.sectDescFlags.WriteFlush) <> 0 AndAlso Not m_LocalWriteBuffer Is Nothing Then
                If m_LocalWriteBuffer.DataInBuffer > 0 Then
                    ' In a Boolean function, Return Nothing returns False, so the caller treats
                    ' this as a failed write.
                    If FlushWriteBuffer(m_LocalWriteBuffer) = False Then Return Nothing
                    m_LocalWriteBuffer.DataInBuffer = 0
                    m_LocalWriteBuffer.BufferOffset = 0
                    m_LocalWriteBuffer.HeaderBytesInBuffer = 0
                End If
            End If

            If m_LocalWriteBuffer Is Nothing OrElse (FileBuf.BlockType And FileBuffer.sectDescFlags.WriteFlush) <> 0 Then
                ' If there are buffers to flush then write them to disk
                ' Pass the buffer to each file io item
                If Not FlushWriteBuffer(FileBuf) Then
                    Return False
                End If
            Else
                ' Use the local write buffer
                If FileBuf.DataInBuffer >= Me.m_LocalWriteBuffer.Buffer.Length - 16000 OrElse
                    (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) <> 0 Then
                    ' First write current buffer data
                    If m_LocalWriteBuffer.DataInBuffer > 0 Then
                        If FlushWriteBuffer(m_LocalWriteBuffer) = False Then
                            Return Nothing
                        End If
                        m_LocalWriteBuffer.DataInBuffer = 0
                        m_LocalWriteBuffer.BufferOffset = 0
                        m_LocalWriteBuffer.HeaderBytesInBuffer = 0
                    End If
                    If FlushWriteBuffer(FileBuf) = False Then
                        Return Nothing
                    End If
                    If (FileBuf.BlockType And FileBuffer.sectDescFlags.MetaDataResponse) <> 0 Then
                        ' Release local write buffers
                        With m_LocalWriteBuffer
                            BufferManager.ReleaseBuffer(.Buffer)
                        End With
                        m_LocalWriteBuffer = Nothing
                    End If
                Else
                    ' Copies as much as fits. Any remainder is moved to the start of the buffer
                    ' after the flush below.
                    Dim iCopyLen As Integer = m_LocalWriteBuffer.Buffer.Length - m_LocalWriteBuffer.DataInBuffer
                    If FileBuf.DataInBuffer < iCopyLen Then iCopyLen = FileBuf.DataInBuffer
                    Array.Copy(FileBuf.Buffer, 0, m_LocalWriteBuffer.Buffer, m_LocalWriteBuffer.DataInBuffer, iCopyLen)
                    m_LocalWriteBuffer.DataInBuffer += iCopyLen
                    ' The gathered buffer carries the type flags of the latest block added.
                    m_LocalWriteBuffer.BlockType = FileBuf.BlockType
                    m_LocalWriteBuffer.HeaderBytesInBuffer += FileBuf.HeaderBytesInBuffer
                    ' Example: ten 25,000-byte blocks fill 250,000 of 262,144 bytes. That leaves
                    ' 12,144 bytes, which is under 16,000, so the buffer is written.
                    If m_LocalWriteBuffer.Buffer.Length - m_LocalWriteBuffer.DataInBuffer < 16000 Then
                        ' Flush the write buffers to disk if there is less then 16 K more available
                        If FlushWriteBuffer(m_LocalWriteBuffer) = False Then
                            Return Nothing
                        End If
                        m_LocalWriteBuffer.DataInBuffer = 0
                        m_LocalWriteBuffer.BufferOffset = 0
                        m_LocalWriteBuffer.HeaderBytesInBuffer = 0
                        If iCopyLen < FileBuf.DataInBuffer Then
                            Array.Copy(FileBuf.Buffer, iCopyLen, m_LocalWriteBuffer.Buffer, 0, FileBuf.DataInBuffer - iCopyLen)
                            m_LocalWriteBuffer.DataInBuffer += (FileBuf.DataInBuffer - iCopyLen)
                            m_LocalWriteBuffer.BlockType = FileBuf.BlockType
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception fails every destination with a Copy_File error, and the method returns
            ' False.
            MELRADEX_AssertErrAttach(ex)
            ExecutionState = False
            For Each FileCopyState As CopyState In Me.m_FileCopyStates
                FileCopyState.CopyError = New MELRADEXException(cMELRADEX, ex, , , MELRADEX_Enums.MELRADEX_EventSeverity.Err, MELRADEX_Enums.MELRADEX_EventCategory.Copy_File)
            Next
        Finally
            cMELRADEX.MELRADEX_RoutinePop(TaskId)
        End Try
        Return ExecutionState
    End Function
    Private Function FlushWriteBuffer(ByVal FileBuf As FileBuffer) As Boolean
        Dim TaskId As Integer
        Dim ExecutionState As Boolean = True
        Dim CopyStateAsyncRes As Generic.List(Of IAsyncResult) = Nothing
        Dim WaitHandles As Generic.List(Of Threading.WaitHandle) = Nothing

        Try
            ' Gathered buffers get their own numbering, taken from the first destination's last
            ' written block. That number replaces the block's incoming sequence number. At least
            ' one copy state must exist here.
            FileBuf.SequenceNumber = Me.m_FileCopyStates(0).FIOItem.LastWriteBlockSeqNumber + 1
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("FlushWriteBuffer: " & FileBuf.ToString, True, True)
            End If

            If Me.m_FileCopyStates.Count = 1 Then
                ' If we only have one then avoid the extra and compleity of the async routine queuing
                Dim FileCopyState As CopyState = Me.m_FileCopyStates(0)
                ' Reset so that only the bytes reported by this write are added to BytesCopied.
                FileBuf.BytesProcessed = 0
                ' A destination that already has an error is skipped and not written again.
                If FileCopyState.CopyError Is Nothing Then
                    FileCopyState.FIOItem.TraceLogId = Me.m_JobDisplayId
                    If FileCopyState.FIOItem.Write(FileBuf.Buffer, _
                                                   FileBuf.DataInBuffer, _
                                                   FileBuf.BytesProcessed, _
                                                   TaskId, _
                                                   FileBuf.BlockType, _
                                                   FileBuf.SequenceNumber, _
                                                   FileBuf.HeaderBytesInBuffer) = False Then
                        If Not (FileCopyState.FIOItem.LastMELRADEXException) Is Nothing Then
                            FileCopyState.CopyError = FileCopyState.FIOItem.LastMELRADEXException
                        Else
                            FileCopyState.CopyError = New MELRADEXException( _
                                cMELRADEX, Nothing, -CInt(FileCopyState.FIOItem.LastError), _
                                String.Format("WriteToFile error={0} on path.", _
                                FileCopyState.FIOItem.LastError), MELRADEX_Enums.MELRADEX_EventSeverity.Err, MELRADEX_Enums.MELRADEX_EventCategory.Copy_File)
                        End If
                        ExecutionState = False
                    Else
                        ' A successful write can still leave LastMELRADEXException set. It is
                        ' carried into CopyError so the end-of-file check can judge its category
                        ' and severity.
                        FileCopyState.CopyError = FileCopyState.FIOItem.LastMELRADEXException
                        With FileCopyState.Stats
                            .HashValue = FileCopyState.FIOItem.HashValue
                            .BytesProcessedAllStreams = FileCopyState.FIOItem.AllStreamsSum
                            .BytesProcessedDataStream = FileCopyState.FIOItem.DataStreamSum
                            .BytesCopied += FileBuf.BytesProcessed
                        End With
                    End If
                End If
            Else
                ' With several destinations, each write runs through an asynchronous delegate
                ' call. All of them read the same FileBuf.Buffer array at the same time.
                CopyStateAsyncRes = New Generic.List(Of IAsyncResult)
                WaitHandles = New Generic.List(Of Threading.WaitHandle)
                Dim FileIOAlreadyReleased As Boolean = True
                For Each FileCopyState As CopyState In Me.m_FileCopyStates
                    FileCopyState.WriteDelegate = AddressOf FileCopyState.FIOItem.Write
                    If FileCopyState.CopyError Is Nothing Then
                        FileCopyState.FIOItem.TraceLogId = Me.m_JobDisplayId
                        CopyStateAsyncRes.Add(FileCopyState.WriteDelegate.BeginInvoke( _
                                 FileBuf.Buffer, _
                                 FileBuf.DataInBuffer, _
                                 FileBuf.BytesProcessed, _
                                 TaskId, _
                                 FileBuf.BlockType, _
                                 FileBuf.SequenceNumber, _
                                 FileBuf.HeaderBytesInBuffer, _
                                 Nothing, FileCopyState))

                        WaitHandles.Add(CopyStateAsyncRes.Last.AsyncWaitHandle)
                    End If
                Next

                ' Every destination has already failed, so there is nothing to wait for.
                If WaitHandles.Count = 0 Then Exit Try

                Dim WaitTimeOut As New TimeSpan(0, 1, 0)
                ' WaitHandle.WaitAll accepts at most 64 handles, which limits the number of
                ' destinations this path can serve. The wait gives up after one minute.
                WaitHandle.WaitAll(WaitHandles.ToArray, WaitTimeOut)

                If CancelCopy Then Exit Try

                ' Check for timeouts on each of the request
                For Each ar As IAsyncResult In CopyStateAsyncRes
                    Dim FileCopyState As CopyState = CType(ar.AsyncState, CopyState)
                    ' A write still running after the timeout is marked as a timeout error. Its
                    ' call is left running.
                    If ar.IsCompleted = False Then
                        FileCopyState.CopyError = New MELRADEXException(cMELRADEX, , 0, _
                        String.Format(MELRADEX_Msg(MELRADEX_Enums.MELRADEXMsg_Enum.Msg5787_WriteBlkTimeOut), WaitTimeOut.TotalSeconds, FileCopyState.FIOItem.FilePath), MELRADEX_Enums.MELRADEX_EventSeverity.Err, _
                                    MELRADEX_Enums.MELRADEX_EventCategory.File_IO_Error)
                        ExecutionState = False

                    Else
                        Dim RetVal As Boolean
                        Dim ErrVal As Integer
                        Try
                            ' EndInvoke rethrows any exception raised inside Write. Such
                            ' exceptions are stored in LastMELRADEXException unless one is already
                            ' there.
                            RetVal = FileCopyState.WriteDelegate.EndInvoke(FileBuf.BytesProcessed, ErrVal, ar)
                        Catch ex As MELRADEXException
                            RetVal = False
                            If FileCopyState.FIOItem.LastMELRADEXException Is Nothing Then FileCopyState.FIOItem.LastMELRADEXException = ex
                        Catch ex As Exception
                            RetVal = False
                            If FileCopyState.FIOItem.LastMELRADEXException Is Nothing Then FileCopyState.FIOItem.LastMELRADEXException = New MELRADEXException(cMELRADEX, ex, , , MELRADEX_Enums.MELRADEX_EventSeverity.Err, MELRADEX_Enums.MELRADEX_EventCategory.Copy_File)
                        End Try

                        If RetVal = False Then
                            If Not (FileCopyState.FIOItem.LastMELRADEXException Is Nothing) Then
                                FileCopyState.CopyError = FileCopyState.FIOItem.LastMELRADEXException
                            Else
                                FileCopyState.CopyError = New MELRADEXException(cMELRADEX, Nothing, -CInt(FileCopyState.FIOItem.LastError), _
                                                                       String.Format("WriteToFile error={0} on path.", _
                                                                                     FileCopyState.FIOItem.LastError), _
                                                                       MELRADEX_Enums.MELRADEX_EventSeverity.Err, MELRADEX_Enums.MELRADEX_EventCategory.Copy_File)
                            End If
                            ExecutionState = False
                        Else
                            FileCopyState.CopyError = FileCopyState.FIOItem.LastMELRADEXException
                            With FileCopyState.Stats
                                .HashValue = FileCopyState.FIOItem.HashValue
                                .BytesProcessedAllStreams = FileCopyState.FIOItem.AllStreamsSum
                                .BytesProcessedDataStream = FileCopyState.FIOItem.DataStreamSum
                                .BytesCopied += FileBuf.BytesProcessed
                            End With
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileCopyState.PathIdx={0:n0}, ", _
                                                                     FileCopyState.PathIdx) & FileCopyState.Stats.ToString(), True, True)
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            If Not (WaitHandles Is Nothing) Then
                For Each WaitHandle As Threading.WaitHandle In WaitHandles
                    ' Need this WaitHandle close to eliminate memory leak
                    DisposeWaitHandleIfSignaled(WaitHandle)
                Next
                WaitHandles = Nothing
            End If
        End Try
        Return ExecutionState
    End Function


    ''' <summary>
    ''' This routine checks to make sure that the copy has not been abandoned.
    ''' </summary>
    ''' <remarks>This routine detects locked up files, for instance an AV scan blocking a file for a long period of time.
    ''' It also manages forced closes of the entire copy if the other end has died during the copy.</remarks>
    Public Sub InactivityCheck()
        If Me.SkipInactivityCheck Then
            Return
        End If

        Try
            SyncLock Me.m_BufferQueueLock
                Dim MaxInactivty As TimeSpan = TimeSpan.FromMinutes(5)
                ' A shorter limit applies while blocks wait in the queue, since the writer itself
                ' is then not progressing.
                If Me.m_BufferQueue.Count > 0 Then MaxInactivty = TimeSpan.FromMinutes(4)
                ' Activity is refreshed on enqueue, on dequeue and whenever SkipInactivityCheck
                ' changes.
                If DateTime.UtcNow - Me.m_LastActivityTime > MaxInactivty Then
                    cMELRADEX.LogTaskId = Me.m_JobDisplayId
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg( _
                            Me.ModuleName & String.Format(".InactivityCheck Forcing close due to inactivity. " & Environment.NewLine & _
                                "LastActivityTime.ToLocalTime={0}, BufferQueue.Count={1:n0}, m_BuffersOutOfSequence.Count={2:n0}, CancelCopy={3}, OriginFileTaskId={4}", _
                            Me.m_LastActivityTime.ToLocalTime(), Me.m_BufferQueue.Count, Me.m_BuffersOutOfSequence.Count, Me.CancelCopy, Me.OriginFileTaskId) _
                            , True, True)
                    End If
                    CancelCopy = True
                    ' Set the processing signal to release the busy status after clearing the buffer queue
                    m_BufferAvailable.Set()
                End If
            End SyncLock

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
        End Try
    End Sub

    Private Sub RequestBufferResend(ByVal ResendAll As Boolean)
        Static SaveProcessingSequence As Integer = 0
        Try
            Dim CurrentTime As DateTime = DateTime.UtcNow

            ' Check for time between requests...
            If SaveProcessingSequence = m_LowestMissingSequenceNumber AndAlso Me.m_LastResendRequestTime > CurrentTime.AddSeconds(-3) Then
                ' If we have not processed any buffer by now then just request the last one again
                Exit Sub
            End If
            ' This Static local is kept per instance and compared on the next call.
            SaveProcessingSequence = m_LowestMissingSequenceNumber

            ' The single template request is changed in place. TCP is forced and a fresh buffer
            ' carries the request.
            Dim NewRequest As FileTaskRequest = m_ClonedRequest
            ' Do not allow a duplicate UDP request to hose the TCP issuance.  We should always just resend directly
            NewRequest.UseUdpTransport = False
            ' Create a cloned request using the first buffer with the missing sequence flag set
            NewRequest.FileBuffers = Nothing
            NewRequest.Buffer = New FileBuffer
            With NewRequest.Buffer
                ' Set the missing sequence number flag so that a return buffer containing the first block of the
                ' set of missing blocks will result in sequence number alignment.
                .BlockType = FileBuffer.sectDescFlags.MissingSequenceRequest
                .BlockOffset = 0
                .BytesProcessed = 0
                .SequenceNumber = Me.m_LowestMissingSequenceNumber
            End With
            ' ResendAll replaces the missing-block flag with a metadata request for the same
            ' sequence number.
            If ResendAll Then NewRequest.Buffer.BlockType = FileBuffer.sectDescFlags.MetaDataRequest
            ' Send request to source of the copy
            NewRequest.FileAction = FileTaskRequest.ActionRequests.RequestResend
            NewRequest.ActionPaths = Nothing
            NewRequest.TaskQueueTime = DateTime.UtcNow
            NewRequest.DestinationFileTaskId = NewRequest.OriginFileTaskId
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Requesting resend for Buffer. SequenceNumber={0:n0}, m_BufferQueue.Count={1:n0}, RequestId={2}, ParentRequestId={3}", _
                                                     NewRequest.Buffer.SequenceNumber, _
                                                     m_BufferQueue.Count, _
                                                     NewRequest.RequestId.ToString(), _
                                                     NewRequest.ParentRequestId.ToString()), True, True)
            End If

            Dim Ex As MELRADEXException = Nothing
            Ex = FileIOService.cFileIOService.FileTaskRequestComplete(NewRequest)
            With Me
                .m_ResendsRequested += 1
                If Ex Is Nothing = False Then
                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Exception returned trying to request resend - {0}", Ex), True, True)
                End If
            End With
            m_LastResendRequestTime = CurrentTime

        Catch ex As Exception
            ' The timer handler catches and reports this.
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Checks periodically whether missing blocks have to be requested again
    ''' </summary>
    Private Sub m_MissingBlockTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_MissingBlockTimer.Elapsed
        Try
            ' Runs under the queue lock so the gap state matches what EnqueueBuffer sees.
            SyncLock m_BufferQueueLock

                ' If the CancelCopy flag is set then don't do any more processing
                If CancelCopy Then Exit Sub

                ' Only process this portion of the event once in order to check for a timeout on the next buffer
                Dim ResendAll As Boolean = False

                ' Nothing is in progress, either before the first block or right after an
                ' end-of-file block.
                If Me.m_LowestMissingSequenceNumber = 0 AndAlso Me.LastSequenceNumberQueued = 0 Then
                    Exit Sub
                ElseIf Me.m_LowestMissingSequenceNumber = 0 Then
                    If Me.LastSequenceNumberQueued <> 0 Then
                        If Me.LastActivityTime <= DateTime.UtcNow.AddMilliseconds(-200) Then
                            Me.m_LowestMissingSequenceNumber = Me.LastSequenceNumberQueued + 1
                            ' Request just one because  we are either waiting on the last one or the start of a new invocation of the file copy
                            ResendAll = True
                        Else
                            ' Start a timer unless we have not yet processed any bocks so we can be sure we have the connection open
                            Me.m_MissingBlockTimer.Enabled = True
                            Exit Sub
                        End If

                    Else
                        ' Start a timer unless we have not yet processed any bocks so we can be sure we have the connection open
                        Me.m_MissingBlockTimer.Enabled = True
                        Exit Sub
                    End If
                End If

                RequestBufferResend(ResendAll)

                ' Restart the timer
                m_MissingBlockTimer.Enabled = True
            End SyncLock
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        End Try

    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim TaskId As Integer
                Try
                    cMELRADEX.LogTaskId = Me.m_JobDisplayId
                    TaskId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".Dispose", MELRADEX_Enums.MELRADEX_TraceFlags.EnterExit)
                    ' The cancel comes first so the thread and the timer stop touching the fields
                    ' cleared below.
                    CancelCopy = True
                    ' The timer is stopped before the queues are set to Nothing, because its
                    ' handler reads them.
                    If Not (m_MissingBlockTimer Is Nothing) Then
                        m_MissingBlockTimer.Enabled = False
                        m_MissingBlockTimer.Dispose()
                        m_MissingBlockTimer = Nothing
                    End If

                    If Not m_Thread Is Nothing Then
                        ' Skipped when Dispose runs on the write thread itself, which would
                        ' otherwise wait on itself.
                        If m_Thread.IsAlive AndAlso m_Thread.ManagedThreadId <> Thread.CurrentThread.ManagedThreadId Then
                            Try
                                If m_BufferAvailable Is Nothing = False Then
                                    m_BufferAvailable.Set()
                                End If
                                ' Waits at most 60 seconds and then carries on regardless.
                                m_Thread.Join(New TimeSpan(0, 0, 60))
                            Catch ex As Exception
                                MELRADEX_AssertErrAttach(ex)
                            End Try
                        End If
                        m_Thread = Nothing
                    End If

                    If Not Me.OriginFileTaskId = System.Guid.Empty Then
                        FileIOItem.ReleaseFileIOForFileTaskId(Me.OriginFileTaskId)
                    End If

                    If Not Me.m_BufferQueue Is Nothing Then
                        Me.m_BufferQueue.Clear()
                        Me.m_BufferQueue = Nothing
                    End If

                    If Not Me.m_BuffersOutOfSequence Is Nothing Then
                        Me.m_BuffersOutOfSequence.Clear()
                        Me.m_BuffersOutOfSequence = Nothing
                    End If

                    If Not Me.m_BufferAvailable Is Nothing Then
                        Me.m_BufferAvailable.Dispose()
                        Me.m_BufferAvailable = Nothing
                    End If

                    If Not Me.m_LocalWriteBuffer Is Nothing Then
                        With m_LocalWriteBuffer
                            BufferManager.ReleaseBuffer(.Buffer)
                        End With
                        Me.m_LocalWriteBuffer = Nothing
                    End If

                    If Not Me.m_FileCopyStates Is Nothing Then
                        Me.m_FileCopyStates.Clear()
                        Me.m_FileCopyStates = Nothing
                    End If

                    ' Pairs with the increment in New, which only happens for copies without a
                    ' local task.
                    If Me.m_CountedAsBusyFileCopy Then
                        FileIOService.cFileIOService.NumActiveFileCopiesIncrement(-1)
                        FileIOService.cFileIOService.QueueDelayedFileCopies()
                    End If

                    If Not (Me.m_SymCrypto Is Nothing) Then
                        m_SymCrypto.Dispose()
                        m_SymCrypto = Nothing
                    End If

                    ' -- Clear Active File Item copy delegate
                    m_RequestComplete = Nothing
                    Me._JobState = Nothing

                    ' Clear the request
                    m_ClonedRequest = Nothing

                Catch ex As Exception
                    MELRADEX_AssertNotify(ex)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(TaskId)
                End Try
            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean  ' To detect redundant calls

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    Public Overrides Function ToString() As String
        SyncLock m_BufferQueueLock
            Dim sb As New System.Text.StringBuilder(2048)
            With sb
                .AppendFormat("CopyBlockTask JobDisplayId={0}, JobId={1}", Me.JobState.JobDisplayId, Me.JobState.JobId)
                .Append(Environment.NewLine)
                .AppendFormat("    OriginFileTaskId={0}", Me.OriginFileTaskId)
                .AppendFormat(", m_BufferQueue.Count={0:n0}", Me.m_BufferQueue.Count)

                Return .ToString
            End With
        End SyncLock
    End Function

    ''' <summary>Closes a wait handle whose operation has ended; one still waited on is left to its operation.</summary>
    Private Shared Sub DisposeWaitHandleIfSignaled(ByVal WaitHandle As Threading.WaitHandle)
        If WaitHandle.WaitOne(0) Then WaitHandle.Close()
    End Sub

End Class
