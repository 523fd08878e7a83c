' Verifies that a file's destinations hold the same data as its source, at two levels.
' ProcessCompareFile runs a whole compare task: it checks that the destinations are reachable,
' publishes a progress status under FileIOService.FileCopyProgressLock, opens the source for
' reading, and opens the destinations. It then gets a source hash from CalculateFileHash and
' checks it against each destination's stored hash, marking every path with a success or
' ErrTesting result. CompareFile works on a single block: it reads the matching destination block
' into a reusable buffer and checks end of file, offset, length and bytes in that order. The two
' share m_TaskRequest, m_CopyLocalDest and m_CurActionPath; ProcessCompareFile sets
' m_CurActionPath to the source path, and CompareFile attaches its warnings to it.
Imports DorleTra
Imports ZendaTec
Imports ZendaTec.MELRADEXFileRequest
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.MFTEnums
Imports FenraLia.MELRADEXSql
Imports AltaNix.ComServiceBase.FileIOAgent
Imports System.Security.Permissions
Imports System.ServiceModel
Imports Microsoft.SqlServer.Management.Smo
Imports System.IO
Imports DallaTix.DallaTix
Imports DallaTix.FileCatalyst
Imports MELRADEXVssLibInterface
Imports MELRADEXComServiceSetLib
Imports MELRADEXComServiceSetLib.ComServiceSet


Partial Friend Class FileTask
    Implements IDisposable

#Region "MELRADEX File Task Private Variables"
    ''' <summary>
    ''' Task identity passed to FileIOItem.CreateFileIOItem when the source I/O item is made, so
    ''' that item is tied to this task.
    ''' </summary>
    Private m_TaskId As Guid

#End Region


#Region "MELRADEX File Task Private procedures and functions"
    ' "Private" because it handles only a single source hash.
    ' Therefore, CompareFile can only run asynchronously compared to one file.
    ' The data calculated from the source file in CalculateFilehash is reused
    ' in this sub.
    '
    Private Sub ProcessCompareFile()
        ' Pushed onto the routine trace at the start and popped in the Finally block, so every
        ' exit path, including early Returns, unwinds it.
        Dim RoutineName As String = ModuleName & ".ProcessCompareFile"
        Dim msgIdx As Integer

        ' Guards the Finally cleanup. Early returns before OpenFile succeeds leave this False, so
        ' no destinations or source are closed for a file that was never opened.
        Dim DidOpenFile As Boolean = False 'did we open the source file
        Dim FileIOItem_Source As FileIOItem = Nothing

        Try
            msgIdx = cMELRADEX.MELRADEX_RoutinePush(RoutineName, MELRADEX_Flags_Enum.MELRADEX_FLAGS_HIGH_LEVEL_ROUTINE)


            ' A negative index means no source path was resolved. Each non-null path then gets a
            ' source-not-found error, and the task ends before any connection or file is touched.
            If m_TaskRequest.SourcePathIdx < 0 Then
                For Each ActionPath In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
                    CreatePathEvent(ActionPath, MELRADEXEventSeverity.ERR, MELRADEXEventCategory.Copy, MELRADEX_Msg(MELRADEX_MsgEnum.CopyStatus) &
                                   MELRADEX_Msg(MELRADEX_MsgEnum.SourceFileNotFound))
                Next ActionPath
                Return
            End If
            ' Added with Or, so whatever flags the request already carries are kept.
            m_TaskRequest.Flags = m_TaskRequest.Flags Or FileTaskRequest.RequestFlags.CompareOnly

            m_CopyLocalDest = Nothing

            ' Looks up the service for the parent server. If that is the service set's own local
            ' item, destinations can be reached directly instead of through a relay.
            Dim LocalServiceItem As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(m_ParentServerName)

            'At this point we know what services are available for copy
            'If the mft service is also running the File copy service then we want to
            'do a direct copy to the network location.
            Dim UseDirectCopy As Boolean = False
            If LocalServiceItem IsNot Nothing AndAlso LocalServiceItem Is FileIOService.cFileIOService.ServiceSet.LocalServiceItem Then
                UseDirectCopy = True
            End If
            '
            ' We have a source. Try to force a connection to
            ' each any every destination, so that we can possibly get the server version
            ' loaded into the service item.
            '
            For Each ActionPath In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
                With ActionPath
                    ' Only destinations that are still open are probed. Both the IsSourcePath flag
                    ' and the index comparison keep the source itself out.
                    If .ActionResult = ActionPath.ActionResults.PathOpen AndAlso Not .IsSourcePath AndAlso .IdxPath <> m_TaskRequest.SourcePathIdx Then
                        Dim DestFileIOServiceItem = FileIOService.cFileIOService.ServiceSet.FindOrCreateServiceItem(.ComServerName, .ComServiceAccessName, AgentConfig_Flags.AllowFileIO)
                        ' Destinations served by the local service, or by the parent server's
                        ' service, need no remote connection and are skipped.
                        If DestFileIOServiceItem IsNot FileIOService.cFileIOService.ServiceSet.LocalServiceItem AndAlso DestFileIOServiceItem IsNot LocalServiceItem Then
                            If UseDirectCopy Then
                                DestFileIOServiceItem.AttemptDirectConnect = True
                                ' A connected item with a nonzero AgentVersion has already done
                                ' the work that a connect would do here.
                                If DestFileIOServiceItem.FileIOConnected AndAlso DestFileIOServiceItem.AgentVersion <> 0 Then
                                    'NOP Connect to service successfully obtained version already.
                                Else
                                    Dim ex As MELRADEXException = Nothing
                                    ' On failure the path becomes ErrConnecting. That removes it
                                    ' from every later filter that requires PathOpen, such as the
                                    ' DestRoots list below and the transaction checks.
                                    DestFileIOServiceItem.FileIOConnectToService(ex)
                                    If ex IsNot Nothing Then
                                        CreatePathEvent(ActionPath, MELRADEXEventSeverity.ERR, MELRADEXEventCategory.Agent, , ex)
                                        .ActionResult = ActionPath.ActionResults.ErrConnecting
                                    End If
                                End If
                            Else
                                'Service is not local.  Attempt a connect to the Agent
                                'if possible.
                                If DestFileIOServiceItem.FileIOConnected Then
                                    With DestFileIOServiceItem
                                        ' AgentVersion of 0 is taken to mean no version has been
                                        ' fetched yet. The exception returned by this connect is
                                        ' not inspected, so the path's result stays as it was
                                        ' either way.
                                        If .AgentVersion = 0 Then
                                            ' If this service item is connected, but we have never gotten
                                            ' a version, do a connect now. We have a destination, try to get a version
                                            ' if nothing else has done it.
                                            Dim ex As MELRADEXException = Nothing
                                            DestFileIOServiceItem.FileIOConnectToService(ex)
                                        Else
                                            ' already connected, and already have version. Leave it.
                                        End If
                                    End With
                                Else
                                    With DestFileIOServiceItem
                                        ' Note: a VPN can be VERY slow.
                                        '   1) Do not allow Direct connect to be used by default.
                                        '   2) When direct connect is disallowed, but an attempt needs to be made to
                                        '      obtain a version, the time it takes to calll heartbeat is great
                                        '      enough to cause communications failures in the remote belt.
                                        '      So the problem is to try to do it once in a while, but not EVERY
                                        '      time something is copied or deleted.
                                        If .NextDirectConnectAttempt <= DateTime.UtcNow Then
                                            ' Fires only when direct connect is allowed, or when
                                            ' the next-attempt time still holds its initial
                                            ' sentinel value. The new time is set before the
                                            ' heartbeat starts, so other tasks that check this
                                            ' item at once do not fire again.
                                            If .AttemptDirectConnect OrElse .NextDirectConnectAttempt = #1/1/1900# Then
                                                If .AttemptDirectConnect <> False Then
                                                    ' Example: with AttemptDirectConnect True the next
                                                    ' try is one hour away. With it False the first
                                                    ' heartbeat is sent and the next is pushed a year
                                                    ' out, which in effect makes it a one-time probe.
                                                    .NextDirectConnectAttempt = DateTime.UtcNow.AddHours(1)
                                                Else
                                                    .NextDirectConnectAttempt = DateTime.UtcNow.AddYears(1)
                                                End If
                                                ' The heartbeat runs on a separate long-running task
                                                ' and is not awaited. The compare goes on without
                                                ' waiting on a slow link.
                                                Task.Factory.StartNew(Sub()
                                                                          DestFileIOServiceItem.SendRPCHeartBeat()
                                                                      End Sub, TaskCreationOptions.LongRunning)
                                            End If
                                        End If
                                    End With
                                End If
                            End If
                        End If
                    End If
                End With
            Next ActionPath
            '
            ' Initialize the status for Email notifications
            '
            SyncLock FileIOService.FileCopyProgressLock
                ' The status is replaced and filled entirely inside FileCopyProgressLock, so
                ' readers holding the same lock never see a partly filled status.
                m_FileCopyStatus = New FileActionStatus
                With m_FileCopyStatus
                    .BytesCopied = 0

                    Dim DestRoots As New List(Of String)
                    For Each ActionPath In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
                        If Not ActionPath.IsSourcePath AndAlso ActionPath.ActionResult = ActionPath.ActionResults.PathOpen Then
                            ' Each open destination is recorded as "[server]root". For example,
                            ' server S1 with root D:\Data gives "[S1]D:\Data". The source root
                            ' below uses the same format.
                            DestRoots.Add(String.Format("[{0}]{1}", ActionPath.ComServerName, ActionPath.RootPath))
                        End If
                    Next ActionPath
                    .DestRoots = DestRoots.ToArray
                    .FileAction = m_TaskRequest.FileAction
                    .FileName = m_TaskRequest.PrimaryFileName
                    ' Read from the source path's SuperOpenParams before the file is opened here,
                    ' so it reflects whatever size was recorded earlier.
                    .FileSize = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).SuperOpenParams.CurFileSize
                    With m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                        m_FileCopyStatus.SourceRoot = String.Format("[{0}]{1}", .ComServerName, .RootPath)
                    End With
                    .StartTime = DateTime.UtcNow
                    .SubFolder = m_TaskRequest.Subfolder
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileCopyStatus: {0}", .ToString), True, True)
                    End If
                End With
            End SyncLock

            Dim ActionPath_Source As ActionPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)

            ' The item is registered in m_CopyLocalFileIOItems under its GUID, and that same GUID
            ' is stored on the source path, so later lookups by path can find the open item.
            FileIOItem_Source = FileIOItem.CreateFileIOItem(Me.JobState, m_TaskId, Me.DataBlockSize, Nothing)
            ActionPath_Source.FileIOGuid = FileIOItem_Source.FileIOGuid

            SyncLock m_LocalFileIOItemsLock
                m_CopyLocalFileIOItems.Add(FileIOItem_Source.FileIOGuid, FileIOItem_Source)
            End SyncLock

            ' Called before the Compare flag check, so the copy request is split even when the
            ' compare is then refused.
            SplitCopyRequest(False)

            ' Without the Compare flag no hashing happens. The source gets an error event and
            ' every busy path is marked ErrTesting.
            If ((m_TaskRequest.Flags And FileTaskRequest.RequestFlags.Compare) = 0) Then
                Call CreatePathEvent(ActionPath_Source, MELRADEXEventSeverity.ERR, MELRADEXEventCategory.Compare, MELRADEX_Msg(MELRADEX_MsgEnum.CompareNotDone))
                MarkAllBusyPathsAction(ActionPath.ActionResults.ErrTesting)
                Return
            End If

            ' A copy of the source's open flags. It is both passed to OpenFile and used later to
            ' decide whether destinations must be transacted.
            Dim LocalCopyOpenFlags As MELRADEX_File_Request_Flags = ActionPath_Source.OpenFlags

            ' Later events, including those raised by CompareFile, are attached to this path.
            m_CurActionPath = ActionPath_Source

            'By default, leave old behaviour of opening file with exclusive share access
            Dim CopyShareFlags As MELRADEXEnums.ShareFlags = MELRADEXEnums.ShareFlags.Exclusive

            Dim LocalPathInfo As New MELRADEXPathInfo(FullPath(ActionPath_Source), False, False, 0, False, 0)

            Dim ActualCreationTime As DateTime
            Dim FilegroupPartitionNumber As Integer
            Dim FileSizeLow As Int64
            Dim SourceInLockedPath As Boolean
            Dim TotalFileSize As Int64

            ' Set to a sentinel value before OpenFile, which receives it ByRef along with the size
            ' and partition outputs.
            ActualCreationTime = #1/1/1900#
            ' Opened for generic read with exclusive sharing, as an existing file only.
            ' Sequential-scan is a Windows caching hint for front-to-back reads, and backup
            ' semantics lets the handle use backup privileges.
            If Not OpenFile(FileIOItem_Source, ActionPath_Source, LocalPathInfo,
                            MELRADEXEnums.AccessFlags.GenericRead, IntPtr.Zero, CopyShareFlags,
                            MELRADEXEnums.CreationFlags.OpenExisting, MELRADEXEnums.FileFlags.ATTRIBUTE_SEQUENTIAL_SCAN Or MELRADEXEnums.FileFlags.ATTRIBUTE_BACKUP_SEMANTICS,
                            LocalCopyOpenFlags, "", FileSizeLow,
                            FilegroupPartitionNumber, SourceInLockedPath, False,
                            TotalFileSize, ActualCreationTime) Then
                '
                'Open failed. The source file could not be opened
                InvalidateFileCopy(ActionPath_Source, MELRADEX_Msg(MELRADEX_MsgEnum.SourceFileNotCopied))
                Return
            End If

            ' From here on the Finally block must close both the source and the destinations.
            DidOpenFile = True

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source File Size = {0:n0}, Total File Size = {1:n0}",
                                                 ActionPath_Source.SuperOpenParams.CurFileSize,
                                                 TotalFileSize), True, True)
            End If

            Dim AllDestinationsInLockedPath As Boolean = False
            ' The And result is used as a Boolean, so any nonzero OpenForceTransacted bit chooses
            ' this branch.
            If (LocalCopyOpenFlags And MELRADEX_File_Request_Flags.OpenForceTransacted) Then
                ' All destination paths must be transacted for this to work:
                For Each ActionPath As ActionPath In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
                    With ActionPath
                        If Not .IsSourcePath AndAlso .ActionResult = ActionPath.ActionResults.PathOpen Then
                            If (.OpenFlags And MELRADEX_File_Request_Flags.OpenTransacted) = 0 Then
                                ' An open destination without OpenTransacted gets only a warning
                                ' and is not removed. The flag set here later, together with the
                                ' first try on a multi-stream source, causes a re-split for
                                ' streams.
                                CreatePathEvent(m_CurActionPath, MELRADEXEventSeverity.WARN, MELRADEXEventCategory.Transaction, MELRADEX_Msg(2388))
                                AllDestinationsInLockedPath = True
                            Else
                                ' Transacted destinations inherit the force flag, so
                                ' OpenDestinations opens them the same forced way as the source.
                                .OpenFlags = .OpenFlags Or MELRADEX_File_Request_Flags.OpenForceTransacted
                            End If
                        End If
                    End With
                Next ActionPath
            Else
                For Each ActionPath As ActionPath In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
                    With ActionPath
                        If Not .IsSourcePath AndAlso .ActionResult = ActionPath.ActionResults.PathOpen Then
                            ' Without force on the source, transacted opening is removed from
                            ' every open destination.
                            .OpenFlags = .OpenFlags And (Not MELRADEX_File_Request_Flags.OpenTransacted)
                        End If
                    End With
                Next ActionPath

            End If


            If Not OpenDestinations(IntPtr.Zero) Then
                ' A non-null request exception chooses the abort path. The source is marked
                ' ErrTesting, and both remote and local destination sets are emptied before the
                ' Finally closes what was opened.
                If m_TaskRequest.ex IsNot Nothing Then
                    'SQL BACKUP TASK OR RESTORE - if the file already exists and the destination is not forced or transacted, skip the task
                    ActionPath_Source.ActionResult = ActionPath.ActionResults.ErrTesting

                    m_CopyRemoteDests.Clear()
                    m_CopyLocalDest = Nothing

                    Return
                Else
                    'NON SQL BACKUP TASK:
                    'When we get here, all the open destinations have failed. See if any destinations
                    'still need to be copied.
                    'First, a quick check to ensure everything does not have issues with streams restore,
                    'mark copy only, and resplit.
                    m_SplitForStreams = False
                    SplitCopyRequest(False)
                    If Me.NumberOfCopyDestinations = 0 Then
                        ActionPath_Source.ActionResult = ActionPath.ActionResults.ErrTesting
                        Return
                    End If

                End If
            End If

            ' When OpenDestinations left no local destination, a clone of the request stands in.
            ' Its source entry is forced to PathOpen so the clone treats the source as readable.
            If m_CopyLocalDest Is Nothing Then
                m_CopyLocalDest = m_TaskRequest.Clone(False, False, False)
                m_CopyLocalDest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.PathOpen
            End If


            If ((m_TaskRequest.Flags And FileTaskRequest.RequestFlags.Compare) <> 0) Then
                ' With MaxTries of 1 the loop body runs once with TryNum = 1. The stream checks
                ' inside compare that 1 with the source's stream count.
                Const MaxTries As Integer = 1
                Dim TryNum As Integer

                For TryNum = 1 To MaxTries

                    ' The Boolean result is only logged. Success is judged afterwards from the
                    ' source's hash value and ActionResult.
                    If Not CalculateFileHash() AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("CalculateFileHash returned false", True, True)
                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        ' BitConverter.ToString renders the hash as dash-separated hex pairs. For
                        ' example, bytes 0x1A and 0x2B log as "1A-2B".
                        If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue Is Nothing Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Source hash value is Nothing", True, True)
                        Else
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source hash value={0}",
                                                            BitConverter.ToString(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue)), True, True)
                        End If
                    End If

                    ' On this single pass the source is put back to PathOpen only if a hash exists
                    ' and the source's stream count is not 1.
                    If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue IsNot Nothing AndAlso TryNum <> FileIOItem_Source.NumberOfStreams Then
                        m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.PathOpen
                    End If

                    'We will issue a warning if the hash value is different
                    If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.ErrTesting OrElse
                                        m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue Is Nothing Then
                        ' An existing result exception keeps its text and gets the read-failure
                        ' message and source path as a prefix. Otherwise a new error exception
                        ' carrying the same message is created.
                        If m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ResultEx IsNot Nothing Then
                            m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ResultEx.AddMessagePrefix(String.Format(MELRADEX_Msg(MELRADEX_MsgEnum.FailedToReadSourceFileForCompare) & MELRADEX_Msg(MELRADEX_MsgEnum.SourceFilePath), FullPath(ActionPath_Source)))
                        Else
                            m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ResultEx = New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(MELRADEX_MsgEnum.FailedToReadSourceFileForCompare) & MELRADEX_Msg(MELRADEX_MsgEnum.SourceFilePath), FullPath(ActionPath_Source)), MELRADEXCommon.EventSeverity.ERR, MELRADEXCommon.EventCategory.Compare)
                        End If
                        MarkAllBusyPathsAction(ActionPath.ActionResults.ErrTesting)
                        Return
                    End If

                    ' Collects failures across every destination. Together with the stream count,
                    ' it decides whether the request is re-split.
                    Dim AtLeastOneDestinationFailed As Boolean = False
                    For Each ActionPath_Dest As ActionPath In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
                        With ActionPath_Dest
                            ' Only destinations that are open or already successful are compared.
                            ' Those already at ErrTesting count as failed without being checked
                            ' again.
                            If Not .IsSourcePath AndAlso (.ActionResult = ActionPath.ActionResults.PathOpen OrElse .ActionResult = ActionPath.ActionResults.Success) Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    If .CopyStats.HashValue Is Nothing Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Destination hash value is Nothing", True, True)
                                    Else
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Destination hash value={0}",
                                                                            BitConverter.ToString(.CopyStats.HashValue)), True, True)
                                    End If
                                End If
                                ' Compares the hashes byte by byte. The source hash is known to be
                                ' non-null here because of the early return above.
                                If Not System.Linq.Enumerable.SequenceEqual(m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).CopyStats.HashValue, .CopyStats.HashValue) Then
                                    CreatePathEvent(ActionPath_Dest, MELRADEXEventSeverity.WARN, MELRADEXEventCategory.Compare, "Destination data does not match source data. ")
                                    .ActionResult = ActionPath.ActionResults.ErrTesting
                                    AtLeastOneDestinationFailed = True
                                Else
                                    CreatePathEvent(ActionPath_Dest, MELRADEXEventSeverity.INFORM, MELRADEXEventCategory.Copy, "Destination matches source. ")
                                    ' On a match when the stream count differs from TryNum, the
                                    ' destination goes back to PathOpen and its stored hash is
                                    ' cleared.
                                    If TryNum <> FileIOItem_Source.NumberOfStreams Then
                                        .ActionResult = ActionPath.ActionResults.PathOpen
                                        .CopyStats.HashValue = Nothing
                                    End If
                                End If
                            ElseIf .ActionResult = ActionPath.ActionResults.ErrTesting Then
                                AtLeastOneDestinationFailed = True
                            End If
                        End With
                    Next ActionPath_Dest

                    ' AndAlso binds tighter than OrElse, so this reads: several streams AND
                    ' ((first try AND a non-transacted destination) OR any failure). Example: 3
                    ' streams, TryNum 1, all destinations transacted, one mismatch gives a
                    ' re-split.
                    If FileIOItem_Source.NumberOfStreams <> 1 AndAlso (TryNum = 1 AndAlso AllDestinationsInLockedPath OrElse AtLeastOneDestinationFailed) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Re-Splitting request for streams support", True, True)
                        End If
                        m_SplitForStreams = True
                        SplitCopyRequest(True)
                        ' Leaving the loop still reaches the MarkAllBusyPathsAction(Success) call
                        ' below.
                        If Me.NumberOfCopyDestinations = 0 Then
                            'NOP, if all the destinations failed out, then we are done.
                            Exit For
                        End If
                    End If

                Next TryNum

                ' Paths still busy after the compare are marked successful. Paths already set to
                ' ErrTesting above are presumably left as they are, but that depends on
                ' MarkAllBusyPathsAction.
                MarkAllBusyPathsAction(ActionPath.ActionResults.Success)
            End If

        Catch ex As Exception
            ' Any exception becomes a task exception. The Finally block still closes the files and
            ' pops the routine trace.
            MELRADEX_AssertErrAttach(ex)
            Call CreateTaskException(ex)

        Finally
            If DidOpenFile Then
                ' Whatever request object is current when cleanup starts is put back at the end,
                ' under the progress lock, after the re-split and close calls.
                Dim OldTaskRequest As FileTaskRequest = m_TaskRequest
                For Each ActionPath As ActionPath In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
                    With ActionPath
                        ' Every non-source path that took part in the task is reset to PathOpen
                        ' before the re-split and close, so CloseDestinations sees them as open.
                        If Not .IsSourcePath AndAlso Not .ActionResult = ActionPath.ActionResults.Idle Then
                            .ActionResult = ActionPath.ActionResults.PathOpen
                        End If
                    End With
                Next ActionPath

                SplitCopyRequest(False)
                CloseDestinations(False, False)
                ' The source is closed last, after all destinations.
                CloseFile(FileIOItem_Source, m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx))
                SyncLock FileIOService.FileCopyProgressLock
                    m_TaskRequest = OldTaskRequest
                End SyncLock
            End If
            cMELRADEX.MELRADEX_RoutinePop(msgIdx)
        End Try
    End Sub


#End Region


#Region "MELRADEX File Task Public procedures and functions"
    '++
    '
    'Purpose:   VNX block compare of a source file open for read access with the destinations file.
    '
    '--

    Public Function CompareFile(ByRef Buffer As IntPtr,
                                ByRef NumberOfBytesToCompare As Integer,
                                ByRef SourceBlkType As Integer,
                                ByRef DestBlkType As Integer,
                                ByRef SourceEOF As Boolean,
                                ByRef DestEOF As Boolean,
                                ByRef SourceBlkOffset As Int64,
                                ByRef DestBlkOffset As Int64,
                                ByVal UseBackupRead As Boolean,
                                ByRef ReadbackBuf As IntPtr,
                                ByRef ReadbackBufSize As Integer,
                                ByVal FileSetIdx As Integer) As Boolean


        ' Block-level check. The caller supplies the source block in Buffer, and this function
        ' reads the same amount from the destination into ReadbackBuf. ComparisonResult holds 0
        ' before the compare, then the index of the first differing byte, or -1 for a full match;
        ' the Finally block turns it into the return value.
        Dim RoutineName As String = ModuleName & ".CompareFile"
        Dim msgIdx As Integer
        Dim DestBytesRead As Integer
        Dim DestReadStatus As Integer
        Dim DestReadPosition As Int64
        Dim ComparisonResult As Integer

        Try
            msgIdx = cMELRADEX.MELRADEX_RoutinePush(RoutineName)

            ' Clears any earlier error state so a failure reported from this call belongs to this
            ' block.
            cMELRADEX.MELRADEX_ErrClear()

            ' A sparse source block is only compared when backup reads are in use. Otherwise a
            ' warning is raised, and because ComparisonResult is 0 the call returns False.
            If (SourceBlkType And VssBackupStreamType.STREAM_SPARSE_BLOCK) <> 0 AndAlso Not UseBackupRead Then
                'If we are in here this means that none of the destinations are sparse. There
                'is nothing to compare. This particular block was skipped.

                ComparisonResult = 0
                CreatePathEvent(m_CurActionPath, MELRADEXEventSeverity.WARN, MELRADEXEventCategory.Compare, MELRADEX_Msg(MELRADEX_MsgEnum.VNXSparseAreaSkipped))
                Return ComparisonResult = -1
            End If

            'Read the buffer data from the destination.
            If ReadbackBufSize < NumberOfBytesToCompare Then
                cMELRADEX.MELRADEX_MemoryFree(ReadbackBuf)
                ReadbackBuf = cMELRADEX.MELRADEX_MemoryAllocate(NumberOfBytesToCompare)
                ReadbackBufSize = NumberOfBytesToCompare
            End If

            ComparisonResult = 0
            ' A False read is treated as end of file on the destination, whatever the cause.
            If ReadFileData(ReadbackBuf, ReadbackBufSize, NumberOfBytesToCompare, DestBytesRead, DestReadStatus, FileSetIdx, DestReadPosition, DestBlkOffset, DestBlkType, 0) = False Then
                DestEOF = True
            End If

            ' End-of-file states must agree. If only one side has ended, the files differ in
            ' length, and the warning reports the offset of the side still holding data.
            If SourceEOF = True AndAlso DestEOF = False Then
                CreatePathEvent(m_CurActionPath, MELRADEXEventSeverity.WARN, MELRADEXEventCategory.Compare,
                                MELRADEX_Msg(MELRADEX_MsgEnum.VNXExpectedSourceEOF) &
                                MELRADEX_Msg(MELRADEX_MsgEnum.DestFileSmallerThanSource) &
                                SourceBlkOffset)
                Return False
            ElseIf DestEOF = True AndAlso SourceEOF = False Then
                CreatePathEvent(m_CurActionPath, MELRADEXEventSeverity.WARN, MELRADEXEventCategory.Compare,
                                MELRADEX_Msg(MELRADEX_MsgEnum.VNXExpectedDestEOF) &
                                MELRADEX_Msg(MELRADEX_MsgEnum.SourceFileSmallerThanDest) &
                                DestBlkOffset)
                Return False
            ElseIf DestEOF = True AndAlso SourceEOF = True Then
                'If neither path has data in the current buffer, but at the same time we have reached EOF
                'we do not want to set the read size to zero in the position (EOF in both files)
                'This will tell the call that everything is done.
                ComparisonResult = -1
                Return False
            Else
                ' Offsets are checked before lengths, and lengths before bytes. Each mismatch
                ' warns and returns False without reading further.
                If DestBlkOffset <> SourceBlkOffset Then
                    CreatePathEvent(m_CurActionPath, MELRADEXEventSeverity.WARN, MELRADEXEventCategory.Compare,
                                    MELRADEX_Msg(MELRADEX_MsgEnum.VNXSourceDestOffsetsDiffer) &
                                    MELRADEX_Msg(MELRADEX_MsgEnum.Source_Offset) &
                                    CStr(SourceBlkOffset) &
                                    MELRADEX_Msg(MELRADEX_MsgEnum.Dest_Offset) &
                                    CStr(DestBlkOffset))
                    Return False
                ElseIf NumberOfBytesToCompare <> DestBytesRead Then
                    CreatePathEvent(m_CurActionPath, MELRADEXEventSeverity.WARN, MELRADEXEventCategory.Compare,
                                    MELRADEX_Msg(MELRADEX_MsgEnum.VNXSourceDestLengthsDiffer) &
                                    MELRADEX_Msg(MELRADEX_MsgEnum.Offset) &
                                    CStr(SourceBlkOffset) &
                                    ". " & MELRADEX_Msg(MELRADEX_MsgEnum.SourceLength) &
                                    CStr(NumberOfBytesToCompare) &
                                    MELRADEX_Msg(MELRADEX_MsgEnum.VNXDestLength) &
                                    CStr(DestBytesRead))
                    Return False
                Else
                    ComparisonResult = -1
                    ' Stops at the first differing byte and records its index. If every byte
                    ' matches, ComparisonResult stays -1.
                    For ByteIdx As Integer = 0 To NumberOfBytesToCompare - 1
                        If System.Runtime.InteropServices.Marshal.ReadByte(Buffer, ByteIdx) <> System.Runtime.InteropServices.Marshal.ReadByte(ReadbackBuf, ByteIdx) Then ComparisonResult = ByteIdx : Exit For
                    Next
                    If ComparisonResult <> -1 Then
                        ' The reported position is the block offset plus the byte index. For
                        ' example, block offset 8192 with a difference at index 10 reports 8202.
                        CreatePathEvent(m_CurActionPath, MELRADEXEventSeverity.WARN, MELRADEXEventCategory.Compare,
                                        MELRADEX_Msg(MELRADEX_MsgEnum.VNXSourceDestDataDiffer) &
                                        MELRADEX_Msg(MELRADEX_MsgEnum.Offset) &
                                        CStr(SourceBlkOffset + ComparisonResult))
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(Environment.NewLine &
                                                   String.Format("Source Buffer at offset={0:n0}, Destination Buffer at offset={1:n0}",
                                                                 SourceBlkOffset, DestBlkOffset), False, True)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' An exception raised before the byte loop leaves ComparisonResult at 0, so the call
            ' reports a mismatch.
            Call CreateTaskException(ex)

        Finally
            ' The return value is decided here from ComparisonResult, after every exit path.
            CompareFile = (ComparisonResult = -1)
            cMELRADEX.MELRADEX_RoutinePop(msgIdx)
        End Try

    End Function

#End Region


End Class
