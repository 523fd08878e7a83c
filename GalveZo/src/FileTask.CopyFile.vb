' Copies one source file to every destination path that is still Busy in the task request. It
' first records progress state and measures how fast and how far away each destination server is.
' It then classifies the paths and decides whether deltas can be used. Next it either hands the
' whole copy to the FileCatalyst helper or opens the source and destinations, sets a resume point,
' streams the data and verifies it. Finally it reports a result per path and re-submits
' destinations that failed on other servers. The Finally block always releases the destinations,
' the local FileIO items, the copy-block task and the routine trace depth, even after an early
' Exit Sub.
Option Explicit On

Imports MELRADEXEnumLib.MFTEnums
Imports ZendaTec
Imports ZendaTec.Utility


Imports DorleTra.MELRADEXCommon
Imports FileCatalystAPI
Imports System.Threading
Imports System.Runtime.InteropServices
Imports MELRADEXComServiceSetLib
Imports AltaNix
Imports MELRADEXBrowseLib
Imports System.IO


Partial Friend Class FileTask
    Implements IDisposable

    Private Sub ProcessCopyFile()
        Dim intPushDepth As Integer
        Dim blnFileTimesSpecified As Boolean
        Dim blnLocalHandle As Boolean
        Dim blnHashSourceData As Boolean
        Dim blnSuccess As Boolean
        Dim blnAllCopyRoutinesTimedout As Boolean
        Dim blnIoDeltaForce As Boolean
        Dim blnMoveSuppressedDelta As Boolean
        Dim intDeltasChecked As Integer
        Dim intDestCount As Integer
        Dim bytReadBuf() As Byte = Nothing
        Dim blnOpenDests As Boolean = False
        Dim fioLocal As FileIOItem = Nothing
        Dim blnNotifyChildren As Boolean = False
        Try
            ' The depth returned here is handed back to RoutinePop in the Finally block. Because
            ' Exit Sub inside Try still runs Finally, every early exit below stays balanced.
            intPushDepth = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessCopyFile", -2)
            ' A negative SourcePathIdx means there is no source to read from, so every non-null
            ' path gets a warning and nothing is copied.
            If m_TaskRequest.SourcePathIdx < 0 Then
                For Each ap In m_TaskRequest.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                    CreatePathEvent(ap, EventSeverity.Warning, EventCategory.RequestCopy, MELRADEXMsgManager4.MELRADEX_Msg(4295) & MELRADEXMsgManager4.MELRADEX_Msg(4296), Nothing, Integer.MinValue)
                Next
                Exit Sub
            End If
            m_TaskRequest.Flags = m_TaskRequest.Flags Or FileTaskRequest.RequestFlags.FileCopyTask
            ' The progress record is built under the shared FileIOService lock and only if it does
            ' not exist yet. A second run of the same task therefore keeps the original StartTime
            ' and destination list.
            SyncLock FileIOService.FileCopyProgressLock
                If m_FileCopyStatus Is Nothing Then
                    m_FileCopyStatus = New FileActionStatus
                    With m_FileCopyStatus
                        .BytesCopied = 0
                        Dim strDestRoots As New List(Of String)
                        For Each ap In m_TaskRequest.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                            ' Only Busy destinations are listed, each formatted as "[server]root",
                            ' for example "[HOSTA]D:\Data".
                            If (Not ap.IsSourcePath) AndAlso ap.ActionResult = ActionPath.ActionResults.Busy Then strDestRoots.Add(String.Format("[{0}]{1}", ap.ComServerName, ap.RootPath))
                        Next
                        .DestRoots = strDestRoots.ToArray
                        .FileAction = m_TaskRequest.FileAction
                        .FileName = m_TaskRequest.PrimaryFileName
                        ' FileSize comes from the source path's open parameters, so SourcePathIdx
                        ' must already be valid, which the check above guarantees.
                        .FileSize = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).SuperOpenParams.CurFileSize
                        With m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                            m_FileCopyStatus.SourceRoot = String.Format("[{0}]{1}", .ComServerName, .RootPath)
                        End With
                        .StartTime = Date.UtcNow
                        .SubFolder = m_TaskRequest.Subfolder
                        If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileCopyStatus: {0}", .ToString), True, True)
                    End With
                End If
            End SyncLock
            Dim csiParentServerItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(m_ParentServerName)
            Dim blnIAmTheParentServer As Boolean
            ' This server counts as the parent only when the looked-up parent entry is the very
            ' same object as the local service item. A parent that cannot be found leaves the flag
            ' False.
            If csiParentServerItem IsNot Nothing AndAlso csiParentServerItem Is FileIOService.cFileIOService.ServiceSet.LocalServiceItem Then blnIAmTheParentServer = True
            'first destination will be the local host if its in the copy task
            '  like a PC based Capture.  So pass the Computer connection
            '  time to the File Data transmission object if sorted (this is
            '  a routine that limits the transmission bandwidth)
            '-----------------
            'set the connection time.
            JobState.LongestPingDuration = 0
            JobState.MinBytesPerMS = 0
            For Each ap In m_TaskRequest.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                Dim apServer = ap
                Dim cisPingServer As ComServiceItem
                'this is just for deltas
                If apServer.ActionResult = ActionPath.ActionResults.Busy AndAlso Not apServer.IsSourcePath AndAlso apServer.IdxPath <> m_TaskRequest.SourcePathIdx Then
                    cisPingServer = FileIOService.cFileIOService.ServiceSet.FindOrCreateServiceItem(apServer.ComServerName, apServer.ComServiceAccessName, AgentConfig_Flags.FileIOService)
                    ' Connection handling is skipped for the local service and for the parent
                    ' server; their latency and throughput are still gathered below.
                    If cisPingServer IsNot FileIOService.cFileIOService.ServiceSet.LocalServiceItem AndAlso cisPingServer IsNot csiParentServerItem Then
                        ' As parent, this server connects to the destination directly and waits
                        ' for the result, so a destination that cannot be reached is dropped
                        ' before any file is opened.
                        If blnIAmTheParentServer Then
                            cisPingServer.AttemptDirectConnect = True
                            If cisPingServer.FileIOConnected = False OrElse cisPingServer.AgentVersion = 0 Then
                                Dim lexFileIO As DorleTra.MELRADEXException = Nothing
                                cisPingServer.FileIOConnectToService(lexFileIO)
                                If lexFileIO IsNot Nothing Then
                                    CreatePathEvent(ap, EventSeverity.Warning, EventCategory.RequestFileIOConnection, "", lexFileIO, Integer.MinValue)
                                    ' Marking the path failed takes it out of every later loop,
                                    ' since those loops only act on Busy paths. The failure is
                                    ' carried by the event above.
                                    apServer.ActionResult = ActionPath.ActionResults.Failed_Will_Not_Copy
                                    ' Skipping here also keeps the failed server's latency and
                                    ' throughput out of the job metrics.
                                    Continue For
                                Else
                                    apServer.ActionResult = ActionPath.ActionResults.Busy 'set ActionResult back to busy
                                End If
                            End If
                        Else
                            ' When not the parent, an already connected service is only refreshed
                            ' if its agent version is still unknown (zero). Nothing here waits or
                            ' fails the path.
                            If cisPingServer.FileIOConnected Then
                                If cisPingServer.AgentVersion = 0 Then
                                    Dim lexFileIO As DorleTra.MELRADEXException = Nothing
                                    cisPingServer.FileIOConnectToService(lexFileIO)
                                End If
                            ElseIf cisPingServer.NextDirectConnectAttempt <= Date.UtcNow Then
                                ' A background attempt is made only when one is due. With
                                ' AttemptDirectConnect set, the next retry is one hour out. If the
                                ' next-attempt time still holds the 1900-01-01 value, one attempt
                                ' is made and the next is pushed a year out.
                                If cisPingServer.AttemptDirectConnect OrElse cisPingServer.NextDirectConnectAttempt = New Date(1900, 1, 1) Then
                                    If cisPingServer.AttemptDirectConnect Then
                                        cisPingServer.NextDirectConnectAttempt = Date.UtcNow.AddHours(1)
                                    Else
                                        cisPingServer.NextDirectConnectAttempt = Date.UtcNow.AddYears(1)
                                    End If
                                    ' The connection runs on a separate long-running task and is
                                    ' not awaited, so this copy does not see its result.
                                    Task.Factory.StartNew(Sub() cisPingServer.FileIOConnectToService(Nothing), TaskCreationOptions.LongRunning)
                                End If
                            End If
                        End If
                    End If
                    ' Keeps the largest latency. For example, destinations at 5 and 30 leave
                    ' LongestPingDuration at 30.
                    If cisPingServer.Latency > JobState.LongestPingDuration Then JobState.LongestPingDuration = cisPingServer.Latency
                    Dim lngTransferStarts As Double
                    Dim lngBytesPerMS As Double
                    MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.StatisticsForEndpoint(MELRADEXMsgManager4.cMELRADEX, cisPingServer.ComServerNameUpper, lngTransferStarts, lngBytesPerMS)
                    ' Zero means not yet set, so the first reading is always taken and then only
                    ' smaller ones replace it. For example, 200 then 80 leaves 80. A reading of
                    ' zero is overwritten by any later one.
                    If JobState.MinBytesPerMS = 0 OrElse lngBytesPerMS < JobState.MinBytesPerMS Then JobState.MinBytesPerMS = lngBytesPerMS
                End If
            Next
            m_CopyLocalDest = Nothing
            Dim apSource As ActionPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
            Dim blnInitalOpenOnly = (apSource.Flags And ActionPath.ActionPathFlags.InitalOpenOnly)
            Dim intOpenFlagsWork = apSource.OpenFlags

            'establish the local read fileio item
            '--------------------------
            fioLocal = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass)
            fioLocal.TraceLogId = m_TaskRequest.JobDisplayId
            apSource.FileIOGuid = fioLocal.FileIOGuid
            SyncLock m_LocalFileIOItemsLock
                m_CopyLocalFileIOItems.Add(fioLocal.FileIOGuid, fioLocal)
            End SyncLock

            m_HasFtpDest = False
            Dim lngMinFileSize As Long = Long.MaxValue

            ' This pass visits every Busy path. It marks whether the source or any destination is
            ' FTP or FileCatalyst, counts destinations, and strips delta requests that cannot be
            ' honoured. The 2 MiB threshold used below is 1024*1024*2 = 2,097,152 bytes.
            For intPtr As Integer = 0 To m_TaskRequest.ActionPaths.Length - 1
                m_CurActionPath = m_TaskRequest.ActionPaths(intPtr)
                If m_CurActionPath IsNot Nothing Then
                    If m_CurActionPath.ActionResult = ActionPath.ActionResults.Busy Then
                        If m_CurActionPath.IsSourcePath Then
                            If m_CurActionPath.IsFTP Then
                                ' FileCatalyst is chosen for the source only if it is on a
                                ' FileCatalyst server, the name lacks the "－" character, the file
                                ' exceeds 2 MiB, and no FTP destination was seen earlier in the
                                ' array.
                                If m_CurActionPath.FtpProperties.IsFileCatalystServer AndAlso
                                                        (Not m_TaskRequest.PrimaryFileName.Contains("－")) AndAlso m_CurActionPath.SuperOpenParams.CurFileSize > 1024 * 1024 * 2 Then
                                    If Not m_HasFtpDest Then m_FtpIsOnFileCatalyst = True Else m_FtpIsOnFileCatalyst = False
                                End If
                            End If
                            m_SourceIsFtp = m_CurActionPath.IsFTP
                            ' A source under 2,097,152 bytes never uses deltas. For example, a
                            ' 1,500,000-byte file loses its DeltaFile request here and force is
                            ' cleared.
                            If m_CurActionPath.SuperOpenParams.CurFileSize < 1024 * 1024 * 2 Then
                                If (m_CurActionPath.OpenFlags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile) Then
                                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("File is too small to use deltas. IdxPath=" & m_CurActionPath.IdxPath, True, True)
                                    m_CurActionPath.OpenFlags = m_CurActionPath.OpenFlags And Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile
                                End If
                                blnIoDeltaForce = False
                            End If
                        Else
                            intDestCount += 1
                            ' If any destination asks for truncation, the flags used to open the
                            ' source ask for it too.
                            If (m_CurActionPath.OpenFlags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_FileTruncate) Then
                                intOpenFlagsWork = intOpenFlagsWork Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_FileTruncate
                            End If
                            If m_TaskRequest.ActionPaths(intPtr).IsFTP Then 'FTP destinations cannot be resumed
                                ' The size test here always uses the source's size, not this
                                ' destination's. The FileCatalyst flag depends on m_SourceIsFtp,
                                ' which is only set once the source entry has been visited, so
                                ' array order matters.
                                If m_TaskRequest.ActionPaths(intPtr).FtpProperties.IsFileCatalystServer AndAlso
                                    (Not m_TaskRequest.PrimaryFileName.Contains("－")) AndAlso m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).SuperOpenParams.CurFileSize > 1024 * 1024 * 2 Then
                                    If Not m_SourceIsFtp Then m_FtpIsOnFileCatalyst = True Else m_FtpIsOnFileCatalyst = False
                                End If
                                m_HasFtpDest = True
                            End If
                            If (m_CurActionPath.OpenFlags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile) Then
                                ' When the destination is on the same server as the source, deltas
                                ' are dropped. blnMoveSuppressedDelta then stops any later
                                ' destination from turning DeltaForce back on.
                                If m_CurActionPath.ComServerNameUpper = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ComServerNameUpper Then 'This is a move as there is no communication channel to measure'
                                    m_CurActionPath.OpenFlags = m_CurActionPath.OpenFlags And Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile
                                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Deltas suppressed on source machine, IdxPath=" & m_CurActionPath.IdxPath, True, True)
                                    blnMoveSuppressedDelta = True
                                    blnIoDeltaForce = False
                                ElseIf m_CurActionPath.SuperOpenParams.CurFileSize < 1024 * 1024 * 2 Then
                                    m_CurActionPath.OpenFlags = m_CurActionPath.OpenFlags And Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile
                                    MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Destination file is too small to use deltas. IdxPath=" & m_CurActionPath.IdxPath, True, True)
                                    blnIoDeltaForce = False
                                Else
                                    Dim intMinDeltaVersion = MELRADEXMsgManager4.cMELRADEX.BytesToInt(New Byte() {7, 2, 7, 10})
                                    Dim csiDestination As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(m_CurActionPath.ComServerNameUpper)
                                    ' Deltas are kept only when the destination's service is known
                                    ' and either its agent version meets the minimum or it is the
                                    ' server that issued the request.
                                    If csiDestination Is Nothing OrElse (csiDestination.AgentVersion < intMinDeltaVersion AndAlso m_CurActionPath.ComServerNameUpper <> m_TaskRequest.ComServerNameUpper) Then
                                        'We had an older agent sending file uploads, this situation can cause problems with deltas.  So for server connections
                                        ' (not service requests), we will suppress deltas for the destinations that are less than agent version 7.2.7.10
                                        m_CurActionPath.OpenFlags = m_CurActionPath.OpenFlags And Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile
                                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("Deltas suppressed for old agent, IdxPath=" & m_CurActionPath.IdxPath, True, True)
                                        blnIoDeltaForce = False
                                    Else
                                        ' Each destination that keeps its delta request is
                                        ' counted. Deltas are used later only if this count equals
                                        ' the destination count.
                                        intDeltasChecked += 1
                                        If (m_CurActionPath.OpenFlags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaForce) Then
                                            ' Force is honoured only if no same-server destination
                                            ' has suppressed deltas so far; a later suppression
                                            ' also clears it again.
                                            If Not blnMoveSuppressedDelta Then blnIoDeltaForce = True
                                        End If
                                    End If
                                End If
                            End If
                            ' A destination with no prior write time and no prior archive version
                            ' sets blnFileTimesSpecified, which turns deltas off for all
                            ' destinations below.
                            If m_CurActionPath.SuperOpenParams.CurLastWriteTime = 0 AndAlso m_CurActionPath.ArchiveVersionPrior = 0 Then blnFileTimesSpecified = True
                            Dim blnDestInitalOpenOnly = (m_CurActionPath.Flags And ActionPath.ActionPathFlags.InitalOpenOnly)
                            If m_CurActionPath.SuperOpenParams.CurFileSize < lngMinFileSize Then lngMinFileSize = m_CurActionPath.SuperOpenParams.CurFileSize
                        End If
                    End If
                End If
            Next

            If blnFileTimesSpecified OrElse m_HasFtpDest Then 'don't use deltas if we are setting the file times
                ' Only Busy destinations lose the delta request here; the source flags are handled
                ' by the decision further down.
                For Each ap In m_TaskRequest.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                    If ap.ActionResult = ActionPath.ActionResults.Busy AndAlso (Not ap.IsSourcePath) Then
                        ap.OpenFlags = (ap.OpenFlags And Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile)
                    End If
                Next
                ' Zeroing the count guarantees the later all-destinations-checked test fails,
                ' because at least one destination is required to get past the next check.
                intDeltasChecked = 0
            End If
            If intDestCount = 0 Then
                CreatePathEvent(apSource, EventSeverity.Warning, EventCategory.RequestCopy, MELRADEXMsgManager4.MELRADEX_Msg(4297) & MELRADEXMsgManager4.MELRADEX_Msg(4296), Nothing, Integer.MinValue)
                Exit Sub
            End If
            SplitCopyRequest(False)
            ' Deltas need every destination to have passed the checks and either a longest latency
            ' above 20 ms or a forced delta. For example, with 3 destinations of which 2 passed,
            ' or with all passing at 12 ms and no force, deltas are turned off.
            If intDeltasChecked = intDestCount AndAlso (JobState.LongestPingDuration > 20 OrElse blnIoDeltaForce) Then
                ' Delta mode always opens the source with truncation as well.
                intOpenFlagsWork = intOpenFlagsWork Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_FileTruncate
                MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using Deltas. LongestPingDuration={0:n3}ms, MinBytesPerMS={1:n0}, CurFileSize={2:n0}, ioDeltaForce={3}",
                                                JobState.LongestPingDuration, JobState.MinBytesPerMS, apSource.SuperOpenParams.CurFileSize, blnIoDeltaForce), True, True)
            Else
                ' The reason is logged only when all destinations qualified; a zero latency is
                ' reported as missing data, anything else as LAN speed.
                If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive AndAlso intDeltasChecked = intDestCount Then
                    If JobState.LongestPingDuration = 0 Then
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("The use of deltas was suppressed because there is insufficient network performance data. " & Environment.NewLine &
                                                    String.Format("LongestPingDuration={0:n3}ms, MinBytesPerMS={1:n0}, CurFileSize={2:n0}, ioDeltaForce={3}",
                                                    JobState.LongestPingDuration, JobState.MinBytesPerMS, apSource.SuperOpenParams.CurFileSize, blnIoDeltaForce), True, True)
                    Else
                        MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg("The use of deltas was suppressed because the network appears to be a LAN. " & Environment.NewLine &
                                                    String.Format("LongestPingDuration={0:n3}ms, MinBytesPerMS={1:n0}, CurFileSize={2:n0}, ioDeltaForce={3}",
                                                    JobState.LongestPingDuration, JobState.MinBytesPerMS, apSource.SuperOpenParams.CurFileSize, blnIoDeltaForce), True, True)
                    End If
                End If
                ' Turning deltas off clears the request on the working flags and on every path,
                ' the source included, so no side expects delta data.
                intOpenFlagsWork = intOpenFlagsWork And Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile
                For Each ap In m_TaskRequest.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                    ap.OpenFlags = ap.OpenFlags And Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile
                Next
            End If
            ' With FileCatalyst chosen, the helper performs the whole copy and none of the open,
            ' stream or verify steps below run. The Finally block still cleans up.
            If m_FtpIsOnFileCatalyst Then
                m_FileCatalystHelper = New MELRADEXFileCatalyst(m_TaskRequest, Me)
                m_FileCatalystHelper.CopyFile()
                Exit Sub
            End If
            'lock down the size of the source file and establish deltas for the source file
            If Not CopyFileOpenSource(intOpenFlagsWork, apSource, fioLocal, blnLocalHandle, blnOpenDests, blnHashSourceData, blnNotifyChildren) Then Exit Sub

            ' Opening the source may change which destinations remain, so the count is checked
            ' again before destinations are opened.
            If NumberOfCopyDestinations = 0 Then
                CreatePathEvent(apSource, EventSeverity.Warning, EventCategory.RequestCopy, MELRADEXMsgManager4.MELRADEX_Msg(4297) & MELRADEXMsgManager4.MELRADEX_Msg(4296), Nothing, Integer.MinValue)
                Exit Sub
            End If
            ' A raw OS handle is passed on only when the source is opened through a local handle;
            ' otherwise OpenDestinations receives IntPtr.Zero.
            Dim hndLocalFile As IntPtr = IntPtr.Zero
            If blnLocalHandle Then
                hndLocalFile = fioLocal.FileHandle.DangerousGetHandle()
            End If
            If CancelAction Then Exit Sub
            Dim blnDeltaOpen = (intOpenFlagsWork And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile)
            ' When opening fails with an exception on the request, the whole copy is abandoned and
            ' the destination lists are emptied. Without an exception the copy goes on with
            ' whatever destinations are still open.
            If Not OpenDestinations(hndLocalFile) Then
                If m_TaskRequest.ex IsNot Nothing Then
                    apSource.ActionResult = ActionPath.ActionResults.Failed_Will_Not_Copy
                    m_CopyRemoteDests.Clear()
                    m_CopyLocalDest = Nothing
                    Exit Sub
                End If
                SplitCopyRequest(False)
            End If
            If NumberOfCopyDestinations = 0 Then
                apSource.ActionResult = ActionPath.ActionResults.Failed_Will_Not_Copy
                Exit Sub
            End If
            ' The source is read once for all destinations, so if any Busy destination no longer
            ' carries the delta flag after opening, the copy as a whole falls back to a full copy.
            If (intOpenFlagsWork And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile) Then
                For Each ap In m_TaskRequest.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                    If Not ap.IsSourcePath AndAlso ap.ActionResult = ActionPath.ActionResults.Busy AndAlso (ap.OpenFlags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile) = 0 Then
                        intOpenFlagsWork = intOpenFlagsWork And Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaFile
                        Exit For
                    End If
                Next
            End If
            Dim intResumePoint As Integer = 0
            ' The resume point found here is passed to the stream copy, which starts from it
            ' instead of offset zero.
            If Not CopyFileSetResumePoint(intOpenFlagsWork, apSource, fioLocal, m_HasFtpDest, intResumePoint) Then Exit Sub
            ' m_CopyBusy stays True through streaming and verification and is reset in the Finally
            ' block.
            m_CopyBusy = True
            If Not CopyFileEachStream(fioLocal, intOpenFlagsWork, apSource, bytReadBuf, blnAllCopyRoutinesTimedout,
                                      blnNotifyChildren, intResumePoint) Then
                ' A streaming failure marks the source itself as failed, which the Finally cleanup
                ' then acts on.
                m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.Failed_Will_Not_Copy
                Exit Sub
            End If

            If Not CopyFileVerifyCopy(apSource, blnHashSourceData, blnAllCopyRoutinesTimedout, fioLocal, bytReadBuf,
                                      intOpenFlagsWork, m_HashProvider) Then Exit Sub
            SplitCopyRequest(False)
            '----------
            CloseDestinations(True, False) 'We need to close the destinations here so that we can clear the actionpath and not clear the network files which may still be open
            ' Destinations that failed during the copy are handled in one of two ways. Those on
            ' the server that issued the request have their FileIO item closed here. Those on
            ' other servers get a fresh copy request sent to that server.
            For Each ap In m_TaskRequest.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                If ap.ActionResult = ActionPath.ActionResults.Failed_Will_Not_Copy Then
                    If ap.FileIOGuid <> Guid.Empty Then
                        If m_TaskRequest.ComServerNameUpper = ap.ComServerNameUpper Then 'we must be checking our child machines
                            Dim fioTemp = FileIOItem.GetFileIOClass(ap.FileIOGuid, ThreadPoolClass)
                            If fioTemp IsNot Nothing Then
                                CreatePathEvent(ap, EventSeverity.Warning, EventCategory.ManageFilesystemObjects, String.Format("FileIOItem not found for RootPath={0}", ap.RootPath), Nothing, Integer.MinValue)
                                fioTemp.PathServerName = ap.ServerName
                                CloseFile(fioTemp, ap, False, False)
                            End If
                        Else
                            'Ok, in this situation, some child machine encountered an error on the copy request that suggests
                            '  a problem with the connection.  We are going to have to have some code here to handle this scenario
                            '  we are going to create another submitted request to resend all the files that failed to copy because
                            '  the connection failed.
                            Dim frtDestinationRetry = m_TaskRequest.Clone(False, False, False)
                            PrepDestinationRequest(frtDestinationRetry)
                            frtDestinationRetry.FileAction = FileTaskRequest.ActionRequests.CopyAFile
                            frtDestinationRetry.Flags = FileTaskRequest.RequestFlags.None
                            For Each apWork In frtDestinationRetry.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                                If apWork.IdxPath = ap.IdxPath Then
                                    apWork.ActionResult = ActionPath.ActionResults.Busy
                                    frtDestinationRetry.ServiceItem = Nothing
                                    frtDestinationRetry.ComServiceAccessName = ap.ComServiceAccessName
                                    frtDestinationRetry.ComServerName = ap.ComServerName
                                    frtDestinationRetry.SourceId = Guid.Empty
                                    ' When the retry goes back to the agent that sent this job,
                                    ' the parent source id and service item are restored so the
                                    ' request travels on the existing channel.
                                    If frtDestinationRetry.ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                                        frtDestinationRetry.SourceId = m_ParentSourceId
                                        frtDestinationRetry.ServiceItem = m_ParentSourceAgent
                                    End If
                                    frtDestinationRetry.AgentReg1 = apWork.AgentReg1
                                    frtDestinationRetry.AgentReg2 = apWork.AgentReg2
                                    Exit For
                                End If
                            Next
                            Dim lexSubmittedRequest As DorleTra.MELRADEXException = Nothing
                            FileIOService.cFileIOService.SendRequestToRemotes(frtDestinationRetry, lexSubmittedRequest, m_ParentSourceId, m_ParentSourceAgent, False)
                        End If
                        ' Clearing the guid detaches the path from the FileIO item that was closed
                        ' or replaced by the retry.
                        ap.FileIOGuid = Guid.Empty
                    End If
                End If
            Next
            For Each ap In m_TaskRequest.ActionPaths.Where(Function(apTest) apTest IsNot Nothing)
                If ap.IsSourcePath = False AndAlso ap.ActionResult = ActionPath.ActionResults.Busy Then
                    ' Any exception already on the path is set aside so the success event starts
                    ' from an empty result, and it is attached again afterwards.
                    Dim lexLast = ap.ResultEx
                    ap.ResultEx = Nothing
                    Dim strDeltaInfo As String = ""
                    ' The delta note depends on which bits the copy left in intOpenFlagsWork:
                    ' DeltaUsed takes precedence over TruncateUsed. The TimeStamp bit adds the
                    ' old-snapshot remark.
                    If (intOpenFlagsWork And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_DeltaUsed) Then
                        strDeltaInfo = MELRADEXMsgManager4.MELRADEX_Msg(4958)
                        If (intOpenFlagsWork And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_TimeStamp) Then strDeltaInfo = strDeltaInfo & "An old snapshot was used and a retry has been queued. "
                    ElseIf (intOpenFlagsWork And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.FO_Request_TruncateUsed) Then
                        strDeltaInfo = MELRADEXMsgManager4.MELRADEX_Msg(4959)
                    End If
                    Dim strResumeInfo As String = ""
                    ' The resume note appears only when m_LowestResumePoint is non-zero. For
                    ' example, 1048576 yields " File resume used starting at location 1,048,576."
                    If m_LowestResumePoint <> 0 Then strResumeInfo = String.Format(" File resume used starting at location {0:n0}.", m_LowestResumePoint)
                    ' The event category is an archive copy for initial-open-only paths, a file
                    ' create when the destination had no prior write time, and otherwise a file
                    ' update.
                    If ap.Flags And ActionPath.ActionPathFlags.InitalOpenOnly Then
                        CreatePathEvent(ap, EventSeverity.Info, EventCategory.ArchiveCopy, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4960) & MELRADEXMsgManager4.MELRADEX_Msg(4961), ap.ArchiveVersion) &
                                        strDeltaInfo & strResumeInfo, Nothing, Integer.MinValue)
                    ElseIf ap.SuperOpenParams.CurLastWriteTime = 0 Then
                        CreatePathEvent(ap, EventSeverity.Info, EventCategory.FileCreate, MELRADEXMsgManager4.MELRADEX_Msg(491) & strDeltaInfo & strResumeInfo, Nothing, Integer.MinValue)
                    Else
                        CreatePathEvent(ap, EventSeverity.Info, EventCategory.FileUpdate, MELRADEXMsgManager4.MELRADEX_Msg(493) & strDeltaInfo & strResumeInfo, Nothing, Integer.MinValue)
                    End If
                    If lexLast IsNot Nothing Then ap.ResultEx.AddNew(lexLast, 0, "", EventSeverity.None, EventCategory.None, "")
                End If
            Next
            m_CurActionPath = apSource

            ' The source is closed only after every destination event is written. blnSuccess is
            ' set last, so any exception before it leaves the Finally block to do the failure
            ' cleanup.
            CloseFile(fioLocal, apSource, False, False)
            blnSuccess = True
        Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
            ' On an exception, the path being worked on when it happened is invalidated, and then
            ' every path still Busy is marked as failed.
            InvalidateFileCopy(m_CurActionPath, DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex), Nothing)
            MarkAllBusyPathsAction(ActionPath.ActionResults.Failed_Will_Not_Copy)
        Finally
            If Not blnSuccess Then
                ' Destinations are closed on failure only if the source open reported that they
                ' were opened. The source FileIO item is closed against the source path.
                If blnOpenDests Then
                    CloseDestinations(False, blnAllCopyRoutinesTimedout) 'Note that we are closing the destinations withOUT changes the ActionPath status.
                    m_CurActionPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                    CloseFile(fioLocal, m_CurActionPath, False, False)
                End If
            End If
            If MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager4.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Number of file blocks resent for Udp = {0}", m_NumberOfFileBlocksResent), True, True)
            m_NumberOfFileBlocksResent = 0
            ' The mutex guards the destination fields and the local copy-block task while they are
            ' cleared, so another thread cannot use them half torn down.
            m_LockCopyDests.WaitOne()
            m_CopyLocalDest = Nothing
            If m_CopyRemoteDests IsNot Nothing Then
                m_CopyRemoteDests.Clear()
                m_CopyRemoteDests = Nothing
            End If
            If m_LocalCopyBlockTask IsNot Nothing Then
                FileIOService.cFileIOService.TerminateCopyBlockTask(m_LocalCopyBlockTask.OriginFileTaskId)
                m_LocalCopyBlockTask = Nothing
            End If
            m_LockCopyDests.ReleaseMutex()
            ' Every FileIO item registered for this copy, including the source reader, is disposed
            ' under its lock and the dictionary is dropped.
            If m_CopyLocalFileIOItems IsNot Nothing Then
                SyncLock m_LocalFileIOItemsLock
                    For Each kvpIoGuid In m_CopyLocalFileIOItems
                        Dim guidIo = kvpIoGuid.Value.FileIOGuid
                        FileIOItem.DisposeFileIOClass(guidIo)
                    Next
                    m_CopyLocalFileIOItems.Clear()
                    m_CopyLocalFileIOItems = Nothing
                End SyncLock
            End If
            ' The bytes transmitted for the request are the throttle's encoded read and write
            ' totals for this task and job.
            With MELRADEXThrottleLib.MELRADEXThrottle.cMELRADEXThrottle.StatisticsForTask(TaskId, JobState.JobId, MELRADEXMsgManager4.cMELRADEX)
                m_TaskRequest.BytesTransmitted = .ReadEncodedBytes + .WriteEncodedBytes
            End With
            m_CopyBusy = False
            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(intPushDepth)
        End Try
    End Sub

End Class
