' Copies a source file's data streams one at a time to every destination path, then checks the
' result against hashes. CopyFileEachStream sends each stream either as deltas or as plain blocks.
' When source checksums are requested, it compares the source hash with each destination's hash,
' closes or re-opens a destination that fails, and splits the copy request. CopyFileVerifyCopy
' runs afterwards. It checks that the source file's size has not changed and recomputes its
' checksum against the first-stream hash kept by CopyFileEachStream. Both methods share the local
' destination FileIOItem table and its lock, as well as the current action path and the parent
' source routing fields.
Imports ZendaTec.MELRADEXFileIOBase
Imports ZendaTec.MELRADEXFileEnums
Imports ZendaTec.MELRADEXFileRequest
Imports ZendaTec.MELRADEXFileUtility
Imports ZendaTec.MELRADEXFileSuperOpen
Imports DorleTra
Imports DorleTra.MELRADEXMsgManager4
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXBrowseLib.MELRADEXBrowseEnums
Imports ValriRiaLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXVssLibInterface
Imports System.IO
Imports MELRADEXThrottleLib
Imports ZendaTec
Imports ZendaTec.MELRADEXFileDataMember
Imports MELRADEXLicenseLib4


#Region "FileTask Class"

Partial Friend Class FileTask
    Implements IDisposable

#Region "Module Level Variable Declarations"

#End Region

#Region "Copy Helper Class Declarations"
    ''' <summary>
    ''' Cleared by CopyFileVerifyCopy when the verification phase starts.
    ''' </summary>
    Private m_CopyBusy As Boolean
    ''' <summary>
    ''' Hash algorithm given to the source FileIOItem to start a fresh hash before each stream after
    ''' the first.
    ''' </summary>
    Private m_HashProvider As MELRADEXCrypto.Hash.Provider
    ''' <summary>
    ''' Open destination FileIOItems on the same server as the task, keyed by each action path's
    ''' FileIOGuid. Every read or change below happens inside SyncLock m_LocalFileIOItemsLock.
    ''' </summary>
    Private m_CopyLocalFileIOItems As Dictionary(Of Guid, FileIOItem)
    Private m_LocalFileIOItemsLock As Object
    ''' <summary>
    ''' Set when, after the first stream, the copy request was split because destinations cannot
    ''' take extra streams.
    ''' </summary>
    Private m_SplitForStreams As Boolean
    ''' <summary>
    ''' Source id and agent of the parent request. A re-open request sent to a destination on the
    ''' same server as this agent reuses both.
    ''' </summary>
    Private m_ParentSourceId As Guid
    Private m_ParentSourceAgent As ComServiceItem
#End Region


#Region "  Copy Processing Routines"


    ''' <summary>
    ''' Sends streams SkippedStreamCount+1 through NumberOfStreams and returns True only when the
    ''' loop finishes or runs out of destinations. For example, with 5 streams and
    ''' SkippedStreamCount 2, it sends streams 3, 4 and 5. With no streams, it returns True at once.
    ''' SourceHashValue receives the first stream's hash, and DeleteTempDestFiles is set to True
    ''' when any destination hash fails to match.
    ''' </summary>
    Private Function CopyFileEachStream(ByVal SourceFileIO As FileIOItem, ByVal SourceOpenFlags As MELRADEX_File_Request_Flags, ByVal SourceActionPath As ActionPath, ByRef SourceHashValue() As Byte, ByRef DeleteTempDestFiles As Boolean, ByVal NoStreamSupportForDests As Boolean, ByVal SkippedStreamCount As Integer) As Boolean

        Dim RtnVal As Boolean = False
        Dim RoutineIdx As Integer

        Try
            Dim RoutineName As String = ModuleName & ".CopyFileEachStream"
            ' The index pushed here is popped in the Finally block on every exit path, including
            ' the GoTo jumps and rethrown exceptions.
            RoutineIdx = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

            Dim StreamHashValue() As Byte
            Dim StreamSum As Long
            Dim AllStreamSum As Long

            Dim StreamIdx As Integer

            ' The loop index doubles as the stream number used in the log message and in the
            ' first-stream and last-stream tests below.
            For StreamIdx = SkippedStreamCount + 1 To SourceFileIO.NumberOfStreams
                'Loop thru all (if any) the data streams

                If CancelAction = True Then
                    ' Cancelling leaves RtnVal False.
                    GoTo Copy_Exit
                End If
                ' Having no destinations left ends the loop normally, so RtnVal is still set to
                ' True.
                If Me.NumberOfCopyDestinations = 0 Then
                    Exit For
                End If

                SetUdpInRemoteCopyRequest()

                Dim BufferCount As Integer = 1

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Processing stream {0:n0} of {1:n0}", StreamIdx, SourceFileIO.NumberOfStreams), True, True)
                End If

                ' Each local destination has LastWriteBlockSeqNumber reset to 0 before a new
                ' stream is sent, so every stream's blocks are counted from zero again.
                If m_CopyLocalFileIOItems IsNot Nothing Then  'InitLocalCopyFileIOItems
                    SyncLock m_LocalFileIOItemsLock
                        For Each obj In m_CopyLocalFileIOItems
                            obj.Value.LastWriteBlockSeqNumber = 0
                        Next
                    End SyncLock
                End If

                Dim PerformCopyWithDeltas As Boolean = False
                If CBool(SourceOpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_CopyFile_CreateDeltaFile) Then
                    ' Integer division gives a whole block count. A stream six times DataBlockSize
                    ' long gives 6, so deltas are used. Five blocks or fewer go as plain blocks,
                    ' unless DebugMode is on and there are at least 2 blocks.
                    Dim FileSizeEstimate As Long = SourceFileIO.NextStreamLength \ DataBlockSize
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Estimating {0:n0} blocks need to be transmitted. ", FileSizeEstimate), True, True)
                    End If
                    PerformCopyWithDeltas = (FileSizeEstimate > 5) OrElse (cMELRADEX.DebugMode AndAlso FileSizeEstimate > 1)

                End If

                If PerformCopyWithDeltas Then
                    ' A failed delta copy fails the method only when no destination is left
                    ' untried.
                    If CopyWithDeltas(SourceFileIO) = False Then
                        Dim NoCopyWithoutDeltas As Boolean = False

                        ' Source paths and already-tried paths that ended in ActionError are
                        ' downgraded to ActionWarning and lose the delta flag. If any destination
                        ' is still ActionNotTried, the scan stops and processing goes on to the
                        ' hash check.
                        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(tap) tap IsNot Nothing)

                            If ap.IsSourcePath OrElse ap.ActionResult <> ActionPath.ActionResults.ActionNotTried Then
                                If ap.ActionResult = ActionPath.ActionResults.ActionError Then
                                    ap.ActionResult = ActionPath.ActionResults.ActionWarning
                                    ap.OpenFlags = ap.OpenFlags And (Not MELRADEX_File_Request_Flags.MELRADEX_File_Request_CopyFile_CreateDeltaFile)
                                End If
                            Else
                                NoCopyWithoutDeltas = True
                                Exit For
                            End If
                        Next

                        If NoCopyWithoutDeltas = False Then
                            ' Every non-source path was already tried, so the source is marked
                            ' ActionError and the method returns False.
                            SourceActionPath.ActionResult = ActionPath.ActionResults.ActionError
                            GoTo Copy_Exit
                        End If
                    End If
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using BackupRead={0}, eos={1}", SourceFileIO.UsingBackupRead, SourceFileIO.EndOfStream), True, True)
                    ' After a delta copy, a BackupRead stream not yet at its end is moved to
                    ' the next stream so the next pass starts there. FileStream is cast to
                    ' MELRADEXBackupStream whenever UsingBackupRead is set.
                    If SourceFileIO.UsingBackupRead AndAlso Not SourceFileIO.EndOfStream Then
                        CType(SourceFileIO.FileStream, MELRADEXBackupStream).SkipToNextStream()
                    End If
                Else
                    ' Plain copy of the whole stream, starting at the source's current position
                    ' with one buffer. A False result ends the method with False.
                    If CopyFileBlocks(SourceFileIO, BufferCount, SourceFileIO.CurrentFilePosition, 0, False, SourceFileIO.UsingBackupRead, False) = False Then
                        'Transmit all (if any) the data blocks
                        GoTo Copy_Exit
                    End If
                End If

                ' Hash checking is per stream. It runs only when the source was opened with
                ' CalculateSourceChecksum, and each destination is checked only if it carries the
                ' same flag.
                If CBool(SourceOpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_CopyFile_CalculateSourceChecksum) Then
                    StreamHashValue = SourceFileIO.HashValue
                    ' Only the first stream's hash is returned to the caller. CopyFileVerifyCopy
                    ' compares its recomputed checksum with a hash passed in as SourceHashValue.
                    If StreamIdx = 1 Then
                        SourceHashValue = StreamHashValue
                    End If
                    StreamSum = SourceFileIO.DataStreamSum
                    AllStreamSum = SourceFileIO.AllStreamsSum

                    Dim CRCVerificationFailedThisStream As Boolean = False
                    Dim DestStreamHash() As Byte = Nothing
                    Dim DestStreamSum As Long
                    Dim DestAllStreamsSum As Long

                    Dim PathsProcessed As Integer = 0

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        If StreamHashValue Is Nothing Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Source hash value is Nothing", True, True)
                        Else
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source hash is: {0}", BitConverter.ToString(StreamHashValue)), True, True)
                        End If
                    End If

                    For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(tap) tap IsNot Nothing)
                        Dim BypassCRCVerification As Boolean = False
                        ' A path is checked only if it is a destination, has not yet been tried,
                        ' and asked for a checksum.
                        If ap.IsSourcePath = False AndAlso ap.ActionResult = ActionPath.ActionResults.ActionNotTried AndAlso CBool(ap.OpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_CopyFile_CalculateSourceChecksum) Then

                            ' A destination whose last event was FileSpaceAborted skips the hash
                            ' comparison once and has that event cleared. It is still counted in
                            ' PathsProcessed, so it keeps the stream from being treated as
                            ' all-error.
                            If ap.ResultEx IsNot Nothing AndAlso ap.ResultEx.EventCategory = MELRADEXCommon.EventCategory.FileSpaceAborted Then
                                BypassCRCVerification = True
                                ap.ResultEx = Nothing
                            End If

                            PathsProcessed += 1

                            ' An empty source, with CurFileSize 0 and all-stream byte total 0, has
                            ' nothing to hash, so the comparison is skipped.
                            If SourceActionPath.SuperOpenParams.CurFileSize = 0 AndAlso BypassCRCVerification = False AndAlso AllStreamSum = 0 Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Skipping CRC for zero-byte file.", True, True)

                            ElseIf BypassCRCVerification = False Then
                                DestStreamHash = Nothing
                                If ap.CopyStats IsNot Nothing Then
                                    With ap.CopyStats
                                        DestStreamHash = .HashValue
                                        DestStreamSum = .BytesProcessedDataStream
                                        DestAllStreamsSum = .BytesProcessedAllStreams
                                        .HashProvider = SourceFileIO.HashProvider 'make sure we are set for the same algorithm
                                    End With
                                End If

                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    If DestStreamHash Is Nothing Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Dest hash value is NOTHING", True, True)
                                    Else
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Destination '{1}' hash value is {0}", BitConverter.ToString(DestStreamHash), m_TaskRequest.FullPath(ap.IdxPath, False)), True, True)
                                    End If

                                End If
                                ' A missing hash on either side counts as a mismatch, just like
                                ' differing bytes.
                                If StreamHashValue Is Nothing OrElse DestStreamHash Is Nothing OrElse Not StreamHashValue.SequenceEqual(DestStreamHash) Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Hash failed to verify", True, True)
                                    DeleteTempDestFiles = True
                                    CRCVerificationFailedThisStream = True
                                    Dim SuperOpenFailedRequest As FileTaskRequest
                                    Dim SuperOpenFailedException As MELRADEXException
                                    ' With deltas, a failed destination drops the delta flag and
                                    ' is re-opened for reprocessing as a warning, and the loop
                                    ' goes on to the other destinations. Without deltas, a failed
                                    ' destination ends the method at once with False.
                                    If CBool(SourceOpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_CopyFile_CreateDeltaFile) Then

                                        ap.OpenFlags = ap.OpenFlags And (Not MELRADEX_File_Request_Flags.MELRADEX_File_Request_CopyFile_CreateDeltaFile)


                                        ' Destinations on the task's own server, compared by name
                                        ' ignoring case, are closed directly in the shared table.
                                        ' Other destinations are handled by sending a request to
                                        ' their remote server.
                                        If String.Compare(m_TaskRequest.ComServerName, ap.ComServerName, True) = 0 Then
                                            SyncLock m_LocalFileIOItemsLock
                                                m_CopyLocalFileIOItems(ap.FileIOGuid).CloseFile(ap.CopyStats, True, True)
                                                m_CopyLocalFileIOItems.Remove(ap.FileIOGuid)
                                                FileIOItem.DisposeFileIOClass(ap.FileIOGuid)
                                                ' An empty Guid marks the path as having no open
                                                ' FileIOItem.
                                                ap.FileIOGuid = Guid.Empty
                                            End SyncLock
                                        Else
                                            ' A copy of the task request is narrowed to this one
                                            ' path. The matching path is reset to ActionNotTried
                                            ' and the request is routed to that path's server. The
                                            ' parent source id and agent are used only when that
                                            ' server is the parent agent's server.
                                            SuperOpenFailedRequest = m_TaskRequest.Clone(False, False, False)
                                            PrepDestinationRequest(SuperOpenFailedRequest)
                                            SuperOpenFailedRequest.FileAction = FileTaskRequest.ActionRequests.SuperOpen
                                            ' FileSpaceReprocess, unlike the None flag used on the
                                            ' non-delta branch, marks this re-open as a reprocess
                                            ' after a failed delta verification.
                                            SuperOpenFailedRequest.Flags = FileTaskRequest.RequestFlags.FileSpaceReprocess
                                            For Each x As ActionPath In SuperOpenFailedRequest.ActionPaths.Where(Function(tap) tap IsNot Nothing)
                                                If x.IdxPath = ap.IdxPath Then
                                                    x.ActionResult = ActionPath.ActionResults.ActionNotTried
                                                    SuperOpenFailedRequest.ServiceItem = Nothing
                                                    SuperOpenFailedRequest.ComServiceAccessName = x.ComServiceAccessName
                                                    SuperOpenFailedRequest.ComServerName = x.ComServerName
                                                    SuperOpenFailedRequest.SourceId = Guid.Empty
                                                    If SuperOpenFailedRequest.ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                                                        SuperOpenFailedRequest.SourceId = m_ParentSourceId
                                                        SuperOpenFailedRequest.ServiceItem = m_ParentSourceAgent
                                                    End If
                                                    SuperOpenFailedRequest.AgentReg1 = x.AgentReg1
                                                    SuperOpenFailedRequest.AgentReg2 = x.AgentReg2
                                                    Exit For
                                                End If
                                            Next
                                            SuperOpenFailedException = Nothing
                                            FileIOService.cFileIOService.SendRequestToRemotes(SuperOpenFailedRequest, SuperOpenFailedException, m_ParentSourceId, m_ParentSourceAgent, False)
                                            ap.FileIOGuid = Guid.Empty
                                        End If
                                        CreatePathEvent(ap, MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.FileSpace, MELRADEXMsgManager4.MELRADEX_Msg(3476), Nothing, Integer.MinValue)
                                        ap.ActionResult = ActionPath.ActionResults.ActionWarning
                                        ' The task request is made due for processing right away,
                                        ' so the warned destination can be handled again.
                                        m_TaskRequest.WhenToProcess = DateTime.UtcNow

                                    Else
                                        If String.Compare(m_TaskRequest.ComServerName, ap.ComServerName, True) = 0 Then
                                            SyncLock m_LocalFileIOItemsLock
                                                ' The same close, removal and disposal as the delta
                                                ' branch, except that the second CloseFile argument
                                                ' is False.
                                                m_CopyLocalFileIOItems(ap.FileIOGuid).CloseFile(ap.CopyStats, False, True)
                                                m_CopyLocalFileIOItems.Remove(ap.FileIOGuid)
                                                FileIOItem.DisposeFileIOClass(ap.FileIOGuid)
                                                ap.FileIOGuid = Guid.Empty
                                            End SyncLock
                                        Else
                                            SuperOpenFailedRequest = m_TaskRequest.Clone(False, False, False)
                                            PrepDestinationRequest(SuperOpenFailedRequest)

                                            SuperOpenFailedRequest.FileAction = FileTaskRequest.ActionRequests.SuperOpen
                                            SuperOpenFailedRequest.Flags = FileTaskRequest.RequestFlags.None
                                            ' The re-open request is tied back to this task
                                            ' through ParentRequestId.
                                            SuperOpenFailedRequest.ParentRequestId = m_TaskRequest.RequestId
                                            For Each x As ActionPath In SuperOpenFailedRequest.ActionPaths.Where(Function(tap) tap IsNot Nothing)

                                                If x.IdxPath = ap.IdxPath Then
                                                    x.ActionResult = ActionPath.ActionResults.ActionNotTried
                                                    SuperOpenFailedRequest.ServiceItem = Nothing
                                                    SuperOpenFailedRequest.ComServiceAccessName = x.ComServiceAccessName
                                                    SuperOpenFailedRequest.ComServerName = x.ComServerName
                                                    SuperOpenFailedRequest.SourceId = Guid.Empty
                                                    If SuperOpenFailedRequest.ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                                                        SuperOpenFailedRequest.SourceId = m_ParentSourceId
                                                        SuperOpenFailedRequest.ServiceItem = m_ParentSourceAgent
                                                    End If
                                                    SuperOpenFailedRequest.AgentReg1 = x.AgentReg1
                                                    SuperOpenFailedRequest.AgentReg2 = x.AgentReg2
                                                    Exit For
                                                End If
                                            Next
                                            SuperOpenFailedException = Nothing
                                            FileIOService.cFileIOService.SendRequestToRemotes(SuperOpenFailedRequest, SuperOpenFailedException, m_ParentSourceId, m_ParentSourceAgent, False)
                                            ap.FileIOGuid = Guid.Empty
                                        End If
                                        CreatePathEvent(ap, MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.FileSpace, String.Format("Verify of write failed for destination Path={0}", FullPath(ap)), Nothing, Integer.MinValue)
                                        ap.ActionResult = ActionPath.ActionResults.ActionWarning
                                        m_TaskRequest.WhenToProcess = DateTime.UtcNow
                                        ' On the non-delta branch the first failed destination
                                        ' stops the copy, and the remaining destinations are not
                                        ' checked for this stream.
                                        GoTo Copy_Exit
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' No destination qualified for checking, so every path must already be in
                    ' error or tried. The method returns False.
                    If PathsProcessed = 0 Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Exiting copy.  No hash check performed on path.  Must all be in error.", True, True)
                        End If
                        GoTo Copy_Exit
                    End If
                    If CRCVerificationFailedThisStream Then
                        ' After a mismatch, the request is split and only the destinations left in
                        ' it are carried on. If none remain, the method returns False.
                        SplitCopyRequest(False)
                        If NumberOfCopyDestinations = 0 Then
                            GoTo Copy_Exit
                        End If
                    End If
                    ' Before the next stream, the source starts a new hash with m_HashProvider, so
                    ' each stream's hash covers only its own bytes.
                    If StreamIdx <> SourceFileIO.NumberOfStreams Then
                        SourceFileIO.InitializeNewHash(m_HashProvider)
                        SourceFileIO.CalculateCRC = True  'Code will flow through this test again with StreamIdx+1
                        ' Destinations without stream support get only the first stream. The
                        ' request is split right after that stream, and m_SplitForStreams records
                        ' it.
                        If StreamIdx = 1 AndAlso NoStreamSupportForDests Then
                            m_SplitForStreams = True
                            SplitCopyRequest(True)
                        End If
                    End If

                End If
            Next

            ' Reached only by finishing the stream loop or by the no-destinations Exit For.
            RtnVal = True

Copy_Exit:
        Catch ex As Exception
            ' Error context is attached and the exception rethrown, so callers see the failure
            ' rather than a False result.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdx)
        End Try

        Return RtnVal

    End Function

    ''' <summary>
    ''' Final check run after the streams have been copied. It returns True when
    ''' VerifySourceCRCOnClose is off or all checks pass. A failure marks the busy paths ActionError
    ''' or ActionFailedValidation, and DeleteTempDestFiles is set to True on most failures.
    ''' </summary>
    Private Function CopyFileVerifyCopy(ByVal SourceActionPath As ActionPath, ByVal VerifySourceCRCOnClose As Boolean, ByRef DeleteTempDestFiles As Boolean, ByVal SourceFileIO As FileIOItem, ByVal SourceHashValue() As Byte, ByVal SourceOpenFlags As MELRADEX_File_Request_Flags, ByVal HashProvider As MELRADEXCrypto.Hash.Provider) As Boolean

        Dim RtnVal As Boolean = False
        Dim RoutineIdx As Integer

        Try
            Dim RoutineName As String = ModuleName & ".CopyFileVerifyCopy"
            RoutineIdx = cMELRADEX.MELRADEX_RoutinePush(RoutineName, -2)

            ' A cancel still records an event on the source path and marks every busy path
            ' ActionError before returning False.
            If CancelAction = True Then
                CreatePathEvent(SourceActionPath, MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.ActionCancelled, MELRADEXMsgManager4.MELRADEX_Msg(4955), Nothing, Integer.MinValue)
                MarkAllBusyPathsAction(ActionPath.ActionResults.ActionError)
                GoTo Copy_Exit
            End If


            m_CopyBusy = False
            ' From here on, m_CurActionPath is the source path, so the ActionFailedValidation
            ' results below are written to the source.
            m_CurActionPath = SourceActionPath

            ' handle verification against actual file
            If VerifySourceCRCOnClose Then
                Dim melradexFind As MELRADEXFindDataMember = New MELRADEXFindDataMember
                ' If the file's find data cannot be read, the busy paths are marked ActionError.
                ' Unlike the later size check, DeleteTempDestFiles is not set here.
                If GetFileFindData(melradexFind) = False Then
                    MarkAllBusyPathsAction(ActionPath.ActionResults.ActionError)
                    GoTo Copy_Exit
                Else
                    Dim fsize As Long = melradexFind.FileSize
                    ' The size recorded when the source was opened must equal the current size.
                    ' For example, 1000 recorded against 1024 now fails validation and deletes the
                    ' temporary destination files.
                    If SourceActionPath.SuperOpenParams.CurFileSize = fsize Then
                        ' file size is the same
                    Else
                        CreatePathEvent(SourceActionPath, MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.FileEncrypted, MELRADEXMsgManager4.MELRADEX_Msg(4301) & MELRADEXMsgManager4.MELRADEX_Msg(4952), Nothing, Integer.MinValue)
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.ActionFailedValidation
                        MarkAllBusyPathsAction(ActionPath.ActionResults.ActionFailedValidation)
                        DeleteTempDestFiles = True
                        GoTo Copy_Exit
                    End If

                End If

                If CBool(SourceOpenFlags And MELRADEX_File_Request_Flags.MELRADEX_File_Request_CopyFile_CalculateSourceChecksum) Then

                    'Ok, we need to verify the source CRC
                    ' We've already told the file close not to compute the checksum, now we need to
                    ' do it ourselves
                    Dim FileVerifyChecksum As New MELRADEXFileUtility
                    FileVerifyChecksum.Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.MELRADEX_File_Utility_Req_CalcChecksum
                    ' The checksum is recomputed over the source file with the given HashProvider
                    ' and compared with SourceHashValue. A failed computation is reported with the
                    ' source FileIOItem's last exception.
                    Dim VerifyResult As Boolean = SourceFileIO.FileUtility(FileVerifyChecksum, m_CurActionPath.CopyStats, HashProvider, FileCopyStatus, Nothing, Nothing)
                    If VerifyResult Then
                        If Not FileVerifyChecksum.HashValue.SequenceEqual(SourceHashValue) Then
                            CreatePathEvent(SourceActionPath, MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.FileEncrypted, MELRADEXMsgManager4.MELRADEX_Msg(4956) & MELRADEXMsgManager4.MELRADEX_Msg(4952), Nothing, Integer.MinValue)
                            m_CurActionPath.ActionResult = ActionPath.ActionResults.ActionFailedValidation
                            MarkAllBusyPathsAction(ActionPath.ActionResults.ActionFailedValidation)
                            DeleteTempDestFiles = True
                            GoTo Copy_Exit
                        End If
                    Else
                        CreatePathEvent(SourceActionPath, MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.FileEncrypted, MELRADEXMsgManager4.MELRADEX_Msg(4957) & MELRADEXMsgManager4.MELRADEX_Msg(4952), SourceFileIO.LastMELRADEXException, Integer.MinValue)
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.ActionFailedValidation
                        MarkAllBusyPathsAction(ActionPath.ActionResults.ActionFailedValidation)
                        DeleteTempDestFiles = True
                        GoTo Copy_Exit
                    End If
                End If


                ' The size is checked a second time after the checksum read, which catches a size
                ' change made while the checksum was being computed.
                If GetFileFindData(melradexFind) = False Then
                    MarkAllBusyPathsAction(ActionPath.ActionResults.ActionError)
                    DeleteTempDestFiles = True
                    GoTo Copy_Exit
                Else
                    Dim fsize As Long = melradexFind.FileSize
                    If SourceActionPath.SuperOpenParams.CurFileSize = fsize Then
                        ' file size is the same
                    Else
                        CreatePathEvent(SourceActionPath, MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.FileEncrypted, MELRADEXMsgManager4.MELRADEX_Msg(4301) & MELRADEXMsgManager4.MELRADEX_Msg(4952), Nothing, Integer.MinValue)
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.ActionFailedValidation
                        MarkAllBusyPathsAction(ActionPath.ActionResults.ActionFailedValidation)
                        DeleteTempDestFiles = True
                        GoTo Copy_Exit
                    End If

                End If


            End If


            ' Reached when VerifySourceCRCOnClose is off or when every size and checksum check has
            ' passed.
            RtnVal = True

Copy_Exit:


        Catch ex As Exception
            ' As in CopyFileEachStream, the exception is rethrown after error context is attached,
            ' and the Finally block pops the routine index.
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineIdx)
        End Try

        Return RtnVal

    End Function

#End Region

End Class

#End Region
