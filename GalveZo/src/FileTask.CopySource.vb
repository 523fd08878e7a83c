' Opens the source side of a copy to one or more destinations and decides where that copy starts.
' CopyFileOpenSource opens the source through a FileIOItem and turns an open failure into action
' results on every busy path. On success it passes sync, CRC, hash and backup-write flags to the
' destinations and sizes the data block. CopyFileSetResumePoint then picks the lowest usable
' resume offset across busy destinations, moves the source there and prepares the destinations.
' Both routines share m_TaskRequest, m_CurActionPath, the destination requests and
' m_LowestResumePoint, and the resume step relies on the UsingBackupWrite flags set during the
' open. AttemptDirectConnection connects the FileIO service and records any failure for a later
' throw instead of raising it.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Threading
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports ZendaTec
Imports ZendaTec.ActionPath
Imports ZendaTec.ActionPath.ActionGroup
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.MELRADEXFileRequest
Imports FenraLia
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums

Partial Class FileTask
    Implements IDisposable

#Region "Declares"
    ''' <summary>
    ''' This is the floor for the block size of small files. A file of 64 KiB or less is never given
    ''' a block below this.
    ''' </summary>
    ''' <summary>
    ''' While scanning, -1 means no destination checked yet. Afterwards 0 means copy from the start,
    ''' and above 0 is the byte offset to resume at.
    ''' </summary>
    Private m_LowestResumePoint As Long     'set when attempting to resume the file copy
    ''' <summary>
    ''' Further destination requests keyed by string; these routines only walk their Values, so the
    ''' syncing branch can copy the source's fresh write time and size onto each of their busy
    ''' paths.
    ''' </summary>
    Private m_CopyRemoteDests As Dictionary(Of String, FileTaskRequest)
    ''' <summary>
    ''' Local destination request, which may be Nothing; it is checked before its paths get the same
    ''' time and size update as the main request.
    ''' </summary>
    Private m_CopyLocalDest As FileTaskRequest
#End Region

#Region "Properties"

#End Region

#Region "Connections"
    ''' <summary>
    ''' Should be called at start of Run
    ''' </summary>
    ''' <param name="Service"></param>
    ''' <remarks></remarks>
    Private Sub AttemptDirectConnection(ByVal Service As MELRADEXComServiceSetLib.ComServiceItem, ByVal JobDisplayId As String)
        ' Depth returned by the push; Finally pops it so the routine stack unwinds even when the
        ' connect throws.
        Dim ThisRtnDepth As Integer
        Try
            ' Set before the push so this routine's log entries carry the job's display id.
            cMELRADEX.LogTaskId = JobDisplayId
            ThisRtnDepth = cMELRADEX.MELRADEX_RoutinePush(ModuleName + ".AttemptDirectConnection", -2)
            Dim LastMELRADEXException As DorleTra.MELRADEXException = Nothing
            ' The exception slot goes to the connect call but is not read afterwards here; only a
            ' thrown exception reaches the Catch.
            Service.FileIOConnectToService(LastMELRADEXException)

        Catch ex As Exception
            ' The failure is attached for a later throw rather than propagated, so the caller
            ' carries on, and Finally still pops the routine and releases the thread.
            Call MELRADEX_AssertErrAttach(ex, "", "") ' Report error to later throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(ThisRtnDepth)
            ' Runs on every exit, after the pop, whether the connect worked or not.
            cMELRADEX.ThreadRelease()
        End Try
    End Sub

#End Region

#Region "Copy Functions"
    ''' <summary>
    ''' Will open the source and setup for copy all destination APs
    ''' </summary>
    ''' <param name="SourceOpenFlags"></param>
    ''' <param name="SourceActionPath"></param>
    ''' <param name="SourceFileIO">source FileIO to open Source Action Path with</param>
    ''' <param name="SourceHasEAStreams">ref Will return true if EA Streams found</param>
    ''' <param name="FileWasOpened"></param>
    ''' <param name="VerifySourceCRCOnClose">Ref will be set true if verifying source crc on close</param>
    ''' <returns>True IFF successful open and setup for All destinations, False otherwise</returns>
    ''' <remarks></remarks>
    Private Function CopyFileOpenSource(ByRef SourceOpenFlags As MELRADEX_File_Request_Flags, _
                                        ByVal SourceActionPath As ActionPath, _
                                        ByVal SourceFileIO As FileIOItem, _
                                        ByRef SourceHasEAStreams As Boolean, _
                                        ByRef FileWasOpened As Boolean, _
                                        ByRef VerifySourceCRCOnClose As Boolean, _
                                        ByRef NoStreamSupportForDests As Boolean) As Boolean

        Dim ThisRtnDepth As Integer
        ' Starts False, so every Exit Try taken before a successful open reports failure.
        Dim RtnStatus As Boolean = False

        Try
            ThisRtnDepth = cMELRADEX.MELRADEX_RoutinePush(ModuleName + ".CopyFileOpenSource", -2)

            ' The source is shared for reading. A delete-on-close open also shares writing and is
            ' treated as syncing, which later selects the snapshot branch rather than the
            ' CRC-on-close branch.
            Dim SourceShareFlags As MELRADEXEnums.ShareFlags = MELRADEXEnums.ShareFlags.FILE_SHARE_READ
            If (SourceOpenFlags And MELRADEX_File_Request_Flags.FileOpen_DeleteOnClose) <> 0 Then
                SourceShareFlags = SourceShareFlags Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE
                SourceOpenFlags = SourceOpenFlags Or MELRADEX_File_Request_Flags.FileOpen_IsSyncing
            End If

            ' Recorded before the open because OpenFile receives m_CurActionPath and the
            ' backup-write check near the end reads its flags.
            m_CurActionPath = SourceActionPath

            'Attempt to open source file
            Dim SourceTotalFileSize As Long = SourceActionPath.SuperOpenParams.CurFileSize

            ' Sequential scan and backup semantics are always requested; the reparse-point flag is
            ' added only when the task asks to open reparse points themselves.
            Dim OpenFileFlags As MELRADEXEnums.FileFlags = MELRADEXEnums.FileFlags.FILE_FLAG_SEQUENTIAL_SCAN _
                                                      Or MELRADEXEnums.FileFlags.FILE_FLAG_BACKUP_SEMANTICS
            If (m_TaskRequest.Flags And FileTaskRequest.RequestFlags.OpenReparsePoint) <> 0 Then
                OpenFileFlags = OpenFileFlags Or MELRADEXEnums.FileFlags.FILE_FLAG_OPEN_REPARSE_POINT
            End If

            ' A cancel here leaves RtnStatus False and FileWasOpened untouched.
            If CancelAction Then Exit Try
            Dim OpenWasUsingSnapshot As Integer
            Dim OpenWasBackupOwner As Boolean
            ' No failure branch sets FileWasOpened. Each one marks the source path's result and
            ' then all busy paths, since no destination can be written without the source.
            If Not OpenFile(SourceFileIO, m_CurActionPath, _
                            New MELRADEXPathInfo(FullPath(SourceActionPath), False, False, 0, False, 0, ""), MELRADEXEnums.AccessFlags.GENERIC_READ, IntPtr.Zero, SourceShareFlags, _
                             MELRADEXEnums.CreationFlags.OPEN_EXISTING, OpenFileFlags, SourceOpenFlags, "", 0, OpenWasUsingSnapshot, OpenWasBackupOwner, _
                             SourceHasEAStreams, SourceTotalFileSize, #1/1/1900#, 0, 0, 0) Then


                ' In verify-only mode every open failure becomes SourceNotFound, whatever the
                ' error number.
                If (SourceOpenFlags And MELRADEX_File_Request_Flags.FileOpen_VerifyOnly) <> 0 Then
                    SourceActionPath.ActionResult = ActionPath.ActionResults.SourceNotFound
                    MarkAllBusyPathsAction(ActionPath.ActionResults.SourceNotFound)
                Else
                    ' Error numbers -5, -32 and -33 give a critical source-access warning and
                    ' SourceAccessDenied, and -2 and -3 give a missing-object warning and
                    ' SourceNotFound. Any other number invalidates the copy, then spreads whatever
                    ' result the source path holds after InvalidateFileCopy.
                    If (cMELRADEX.MELRADEXErr_Number = -5 Or cMELRADEX.MELRADEXErr_Number = -32 Or cMELRADEX.MELRADEXErr_Number = -33) Then
                        CreatePathEvent(SourceActionPath, EventSeverity.CriticalWarning, EventCategory.SourceAccess, MELRADEX_Msg(4952), cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                        SourceActionPath.ActionResult = ActionPath.ActionResults.SourceAccessDenied
                        MarkAllBusyPathsAction(ActionPath.ActionResults.SourceAccessDenied)
                    ElseIf (cMELRADEX.MELRADEXErr_Number = -2 Or cMELRADEX.MELRADEXErr_Number = -3) Then
                        CreatePathEvent(SourceActionPath, EventSeverity.Warning, EventCategory.ObjectMissing, MELRADEX_Msg(4952), cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                        SourceActionPath.ActionResult = ActionPath.ActionResults.SourceNotFound
                        MarkAllBusyPathsAction(ActionPath.ActionResults.SourceNotFound)
                    Else
                        'Create event for source need being invalidated

                        InvalidateFileCopy(SourceActionPath, MELRADEX_Msg(2384), Nothing)

                        'Change all other waiting paths (won't copy without the source file !)
                        MarkAllBusyPathsAction(SourceActionPath.ActionResult)
                    End If
                End If
                Exit Try
            End If

            ' Success is fixed here, so any later Exit Try, such as the one taken when no copy
            ' destination remains, still returns True.
            RtnStatus = True
            FileWasOpened = True
            ' Stores the flags as adjusted above, including the IsSyncing bit that a
            ' delete-on-close open adds.
            SourceActionPath.OpenFlags = SourceOpenFlags


            'Move source open flags to super open since source semanatics override destinations
            If (SourceOpenFlags And MELRADEX_File_Request_Flags.FileOpen_IsSyncing) <> 0 Then
                ' Syncing without delete-on-close: the source CRC is checked on close, and each
                ' busy destination gets the same on-close CRC flag.
                If (SourceOpenFlags And MELRADEX_File_Request_Flags.FileOpen_DeleteOnClose) = 0 Then
                    VerifySourceCRCOnClose = True
                    SourceOpenFlags = SourceOpenFlags Or MELRADEX_File_Request_Flags.FileOpen_EnableOnCloseCRCCheck

                    For Each DestActionPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                        If DestActionPath.ActionResult = ActionPath.ActionResults.Busy AndAlso Not DestActionPath.IsSourcePath Then
                            DestActionPath.OpenFlags = DestActionPath.OpenFlags Or MELRADEX_File_Request_Flags.FileOpen_EnableOnCloseCRCCheck
                        End If
                    Next
                Else
                    ' Syncing with delete-on-close: the snapshot expiry becomes the open retry
                    ' delay, and alternate destinations are asked to use a snapshot.
                    m_TaskRequest.OpenRetryDelay = SourceFileIO.SnapshotExpireSeconds
                    m_TaskRequest.Flags = m_TaskRequest.Flags Or FileTaskRequest.RequestFlags.RequestAltDestUseSnapshot

                    'sync time/size in APs to reflect source file's time just retrieved above
                    Dim SourceAP As ActionPath = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx)
                    ' Each busy non-source path in the main request takes the source's current
                    ' write time and size as its target values; a log line is written only for a
                    ' value that actually changes.
                    For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap2) (ap2 IsNot Nothing))
                        If ap.ActionResult = ActionPath.ActionResults.Busy AndAlso Not ap.IsSourcePath Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                If ap.SuperOpenParams.NewLastWriteTime <> SourceAP.SuperOpenParams.CurLastWriteTime Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updated RootIndex={0}, NewLastWriteTime from {1} to {2}", _
                                                                         ap.RootIndex, DateTime.FromFileTime(ap.SuperOpenParams.NewLastWriteTime), _
                                                                         DateTime.FromFileTime(SourceAP.SuperOpenParams.CurLastWriteTime)), True, True)
                                End If
                                If ap.SuperOpenParams.NewFileSize <> SourceAP.SuperOpenParams.CurFileSize Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updated RootIndex={0}, NewFileSize from {1:n0} to {2:n0}", _
                                                                         ap.RootIndex, ap.SuperOpenParams.NewFileSize, _
                                                                         SourceAP.SuperOpenParams.CurFileSize), True, True)
                                End If
                            End If
                            ap.SuperOpenParams.NewLastWriteTime = SourceAP.SuperOpenParams.CurLastWriteTime
                            ap.SuperOpenParams.NewFileSize = SourceAP.SuperOpenParams.CurFileSize
                        End If
                    Next

                    ' The same update for the local destination request, skipping null entries.
                    If Me.m_CopyLocalDest IsNot Nothing Then
                        For Each ap As ActionPath In Me.m_CopyLocalDest.ActionPaths
                            If ap IsNot Nothing Then
                                With ap
                                    If .ActionResult = ActionPath.ActionResults.Busy AndAlso Not .IsSourcePath Then
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            If .SuperOpenParams.NewLastWriteTime <> SourceAP.SuperOpenParams.CurLastWriteTime Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updated RootIndex={0}, NewLastWriteTime from {1} to {2}", _
                                                                                     .RootIndex, DateTime.FromFileTime(.SuperOpenParams.NewLastWriteTime), _
                                                                                     DateTime.FromFileTime(SourceAP.SuperOpenParams.CurLastWriteTime)), True, True)
                                            End If
                                            If .SuperOpenParams.NewFileSize <> SourceAP.SuperOpenParams.CurFileSize Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updated RootIndex={0}, NewFileSize from {1:n0} to {2:n0}", _
                                                                                     .RootIndex, .SuperOpenParams.NewFileSize, _
                                                                                     SourceAP.SuperOpenParams.CurFileSize), True, True)
                                            End If
                                        End If
                                        .SuperOpenParams.NewLastWriteTime = SourceAP.SuperOpenParams.CurLastWriteTime
                                        .SuperOpenParams.NewFileSize = SourceAP.SuperOpenParams.CurFileSize
                                    End If
                                End With
                            End If
                        Next
                    End If

                    ' And again for every remote destination request.
                    For Each apcoll As FileTaskRequest In Me.m_CopyRemoteDests.Values
                        For Each ap As ActionPath In apcoll.ActionPaths
                            If ap IsNot Nothing Then
                                With ap
                                    If .ActionResult = ActionPath.ActionResults.Busy AndAlso Not .IsSourcePath Then
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                            If .SuperOpenParams.NewLastWriteTime <> SourceAP.SuperOpenParams.CurLastWriteTime Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updated RootIndex={0}, NewLastWriteTime from {1} to {2}", _
                                                                                     .RootIndex, DateTime.FromFileTime(.SuperOpenParams.NewLastWriteTime), _
                                                                                     DateTime.FromFileTime(SourceAP.SuperOpenParams.CurLastWriteTime)), True, True)
                                            End If
                                            If .SuperOpenParams.NewFileSize <> SourceAP.SuperOpenParams.CurFileSize Then
                                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Updated RootIndex={0}, NewFileSize from {1:n0} to {2:n0}", _
                                                                                     .RootIndex, .SuperOpenParams.NewFileSize, _
                                                                                     SourceAP.SuperOpenParams.CurFileSize), True, True)
                                            End If
                                        End If
                                        .SuperOpenParams.NewLastWriteTime = SourceAP.SuperOpenParams.CurLastWriteTime
                                        .SuperOpenParams.NewFileSize = SourceAP.SuperOpenParams.CurFileSize
                                    End If
                                End With
                            End If
                        Next
                    Next
                End If

            End If

            ' When a source hash is needed, a busy destination that does not use the source verify
            ' flag is handled alone. A forwarding destination gets a critical warning and sets
            ' NoStreamSupportForDests; any other is invalidated by itself.
            If (SourceOpenFlags And MELRADEX_File_Request_Flags.FileOpen_NeedSourceHash) Then
                For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap2) (ap2 IsNot Nothing))
                    If Not ap.IsSourcePath AndAlso ap.ActionResult = ActionPath.ActionResults.Busy _
                        AndAlso (ap.OpenFlags And MELRADEX_File_Request_Flags.FileOpen_UseSrcVerifyFlag) = 0 Then
                        If (ap.Flags And FileTaskRequest.RequestFlags.RequestForwardWithLocalSrcHash) <> 0 Then
                            CreatePathEvent(ap, EventSeverity.CriticalWarning, EventCategory.Software, MELRADEX_Msg(547), Nothing, Integer.MinValue)
                            NoStreamSupportForDests = True
                        Else
                            'Create event for path need for invalidation (only this destination will be invalidated)
                            InvalidateFileCopy(ap, "", New DorleTra.MELRADEXException(cMELRADEX, Nothing, 0, _
                                                                                       MELRADEX_Msg(547), EventSeverity.CriticalError, EventCategory.Configuration, ""))

                            'Now invalidate it
                            Call SplitCopyRequest(True)
                            ' SplitCopyRequest(True) runs after each invalidation. Once no copy
                            ' destination is left, the rest of the setup, block sizing included,
                            ' is skipped.
                            If NumberOfCopyDestinations = 0 Then Exit Try
                        End If
                    End If
                Next
            Else
                ' With no source hash needed, the verify flag is cleared on busy destinations so
                ' none keeps asking for source verification.
                For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap2) (ap2 IsNot Nothing))
                    If Not ap.IsSourcePath AndAlso ap.ActionResult = ActionPath.ActionResults.Busy Then
                        'source hash not required so flip off the verions flag
                        ap.OpenFlags = ap.OpenFlags And Not MELRADEX_File_Request_Flags.FileOpen_UseSrcVerifyFlag
                    End If
                Next
            End If

            ' Backup write applies when the open used backup ownership, or when the source path
            ' asks for backup write without the opposing flag. Busy destinations then get
            ' UsingBackupWrite, which makes CopyFileSetResumePoint copy from offset 0.
            If (SourceOpenFlags And MELRADEX_File_Request_Flags.FileOpen_NeedSourceHash) <> 0 Then
                If OpenWasBackupOwner OrElse ((m_CurActionPath.Flags And FileTaskRequest.RequestFlags.RequestBackupWrite) <> 0 _
                                              AndAlso (m_CurActionPath.Flags And FileTaskRequest.RequestFlags.RequestNoBackupWrite) = 0) Then
                    For Each DestActionPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                        If DestActionPath.ActionResult = ActionPath.ActionResults.Busy AndAlso Not DestActionPath.IsSourcePath Then
                            DestActionPath.OpenFlags = DestActionPath.OpenFlags Or MELRADEX_File_Request_Flags.FileOpen_UsingBackupWrite
                        End If
                    Next
                End If
            End If


            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source File Size={0:n0}, Total File Size={1:n0}", _
                                                     SourceActionPath.SuperOpenParams.CurFileSize, SourceTotalFileSize), True, True)
            End If

            ' Stored on the FileIO before SetBlocksize runs; the trap below then adjusts whatever
            ' block size results.
            SourceFileIO.SourceTotalFileSize = SourceTotalFileSize
            SetBlocksize()

            'Trap below min optimim size values that will cause poor rates
            If DataBlockSize > SourceTotalFileSize AndAlso SourceTotalFileSize <= 65536 Then
                If SourceTotalFileSize < m_MinDataBlksize Then
                    DataBlockSize = m_MinDataBlksize
                Else
                    DataBlockSize = SourceTotalFileSize + 256
                End If
            End If

        Catch ex As Exception
            ' Unlike AttemptDirectConnection, the error is attached and then rethrown, so the
            ' caller sees it; Finally still pops the routine.
            Call MELRADEX_AssertErrAttach(ex, "", "") ' Report error to later throw
            'Rethrow userobjecterr
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(ThisRtnDepth)
        End Try

        Return RtnStatus
    End Function

    ''' <summary>
    ''' Determines the offset at which the copy can resume and positions the source file there
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CopyFileSetResumePoint(ByRef SourceOpenFlags As MELRADEX_File_Request_Flags, _
                                            ByVal SourceActionPath As ActionPath, _
                                            ByVal SourceFileIO As FileIOItem, _
                                            ByVal DestHasFtp As Boolean, _
                                            ByRef NumOfStreamsSkipped As Integer) As Boolean

        Dim ThisRtnDepth As Integer
        ' Stays False on a cancel, on a failed reposition to 0, or when no busy path remains after
        ' preparing.
        Dim RtnStatus As Boolean = False

        Try
            ThisRtnDepth = cMELRADEX.MELRADEX_RoutinePush(ModuleName + ".CopyFileSetResumePoint", -2)

            ' Reset first; only the BackupRead stream clamp below sets it to 1.
            NumOfStreamsSkipped = 0

            'Check if need destination opens before setting offset
            'If the source has more than one stream then we will need to open the destinatons
            '   since we do not know which stream we can resume on
            m_LowestResumePoint = -1
            ' A resume is weighed only when the task writes destinations and the source flags
            ' allow it; otherwise the offset is 0.
            If (m_TaskRequest.Flags And FileTaskRequest.RequestFlags.VerifyDestinationsOnly) = 0 _
                AndAlso (SourceOpenFlags And MELRADEX_File_Request_Flags.FileOpen_NoResume) = 0 Then
                'Check if lasttimewritten changed on the sourceap, if so then we can not resume copy
                '
                Dim SourceLastWriteTime As Date = Date.FromFileTimeUtc(SourceActionPath.SuperOpenParams.CurLastWriteTime)
                Dim SourceFileSize As Long = SourceActionPath.SuperOpenParams.CurFileSize
                ' Any busy destination that cannot resume forces 0 for all and ends the scan;
                ' otherwise the smallest recovery size wins. Example: recovery sizes of 5, 3 and 8
                ' MB give 3 MB, so no destination resumes past its own point.
                For Each DestActionPath As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                    With DestActionPath
                        If Not .IsSourcePath AndAlso .ActionResult = ActionPath.ActionResults.Busy Then
                            ' A backup-write destination, flagged by CopyFileOpenSource, is never
                            ' resumed.
                            If (.OpenFlags And MELRADEX_File_Request_Flags.FileOpen_UsingBackupWrite) <> 0 Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                    cMELRADEX.cMELRADEXLog.InsertMsg("File resume cancelled due to using BackupWrite", True, True)
                                m_LowestResumePoint = 0
                                Exit For

                            ElseIf (.OpenFlags And MELRADEX_File_Request_Flags.FileOpen_TempOpened) = 0 Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                    cMELRADEX.cMELRADEXLog.InsertMsg("File resume cancelled due to temporary destination file not found.", True, True)
                                m_LowestResumePoint = 0
                                Exit For

                            ' A partial file larger than the current source cannot be a prefix of
                            ' it.
                            ElseIf .FileRecoverySize > SourceFileSize Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                    cMELRADEX.cMELRADEXLog.InsertMsg("File resume cancelled due to source file size is less than resume point.", True, True)
                                m_LowestResumePoint = 0
                                Exit For
                            ' The temp file must be at least 4 seconds newer than the source's
                            ' write time. Example: a source written at T with a temp file at T+3s
                            ' cancels the resume; a temp file at T+5s passes.
                            ElseIf .FileRecoveryLastWriteTime < SourceLastWriteTime.AddSeconds(4) Then
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("File resume cancelled due to temp file older {0} than source {1}.", _
                                                                         .FileRecoveryLastWriteTime, SourceLastWriteTime), True, True)
                                m_LowestResumePoint = 0
                                Exit For
                            ElseIf m_LowestResumePoint < 0 Then
                                m_LowestResumePoint = .FileRecoverySize
                            ElseIf m_LowestResumePoint > .FileRecoverySize Then
                                m_LowestResumePoint = .FileRecoverySize
                            End If
                        End If
                    End With
                Next

                'if not more than data block size then reset resume to beginning
                If m_LowestResumePoint <= DataBlockSize Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg("File resume cancelled due to resume point less than data block size", True, True)
                    m_LowestResumePoint = 0
                End If

            Else
                'If a verify only op, then set resume point to 0
                m_LowestResumePoint = 0
            End If

            ' Checked after the scan, so a cancel skips all repositioning and returns False.
            If CancelAction Then
                Exit Try
            End If

            'At this point we know the resume offset and whether any destinations need to be open for sneakernet
            If m_LowestResumePoint > 0 Then

                If SourceFileIO.UsingBackupRead AndAlso SourceFileIO.NumberOfStreams > 0 Then
                    ' With BackupRead streams, a point at or past the next stream's length is
                    ' clamped to that length and one stream is counted as skipped. A smaller point
                    ' restarts the copy from the beginning.
                    If m_LowestResumePoint >= SourceFileIO.NextStreamLength Then
                        m_LowestResumePoint = SourceFileIO.NextStreamLength
                        NumOfStreamsSkipped = 1
                    Else
                        m_LowestResumePoint = 0
                    End If
                    'don't support resuming mid backupread stream, so set lowest resume point back to the beginning of this stream
                Else
                    'For each destination AP, set its reanalyze flag
                    For Each destap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap) (ap IsNot Nothing))
                        ' For a plain resume, the reanalyze and on-close CRC flags are cleared on
                        ' every busy path and on the source flags. The whole-file CRC check set up
                        ' at open is therefore dropped for a copy that does not start at 0.
                        If destap.ActionResult = ActionPath.ActionResults.Busy Then
                            'reset flag to reanalyze it
                            destap.OpenFlags = destap.OpenFlags And _
                                Not (MELRADEX_File_Request_Flags.FileOpen_Reanalyze Or MELRADEX_File_Request_Flags.FileOpen_EnableOnCloseCRCCheck)
                        End If
                    Next
                    'And reset the main open flag
                    SourceOpenFlags = SourceOpenFlags And _
                        Not (MELRADEX_File_Request_Flags.FileOpen_Reanalyze Or MELRADEX_File_Request_Flags.FileOpen_EnableOnCloseCRCCheck)
                End If

                ' The shared progress lock guards FileCopyStatus. The total shrinks by the bytes
                ' skipped, so progress counts only what is still copied. Example: a 10 MB file
                ' resumed at 3 MB leaves 7 MB.
                SyncLock FileIOService.FileCopyProgressLock
                    FileCopyStatus.FileSize -= m_LowestResumePoint
                End SyncLock
            End If

            'Now if Ftp in play, set source ftp offset, truncate file on destination
            If SourceFileIO.IsFtp Then
                ' An FTP source receives the offset directly, plus whether the source file is
                ' empty.
                SourceFileIO.PrepareFtpForCopy(m_LowestResumePoint, _
                    (SourceActionPath.SuperOpenParams.CurFileSize = 0))
            Else

                If m_LowestResumePoint > 0 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempting to resume copy at offset {0:n0}", m_LowestResumePoint), True, True)
                    ' A failed seek to the resume point falls back to offset 0. Only if that also
                    ' fails does the copy fail, with an event built from the FileIO's exception if
                    ' it has one, or else from its error code negated.
                    If Not SourceFileIO.SetFilePosition(m_LowestResumePoint, SeekOrigin.Begin) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                            cMELRADEX.cMELRADEXLog.InsertMsg("Error setting source file position.  Will copy from beginning.", True, True)
                        If Not SourceFileIO.SetFilePosition(0, SeekOrigin.Begin) Then

                            If SourceFileIO.LastMELRADEXException IsNot Nothing Then
                                CreatePathEvent(SourceActionPath, EventSeverity.CriticalError, EventCategory.IO, MELRADEX_Msg(4952), SourceFileIO.LastMELRADEXException, Integer.MinValue)
                            Else
                                CreatePathEvent(SourceActionPath, EventSeverity.CriticalError, EventCategory.IO, String.Format("Error repositioning file to beginning. Error={0}", SourceFileIO.LastError), Nothing, -SourceFileIO.LastError)
                            End If

                            SourceActionPath.ActionResult = ActionPath.ActionResults.SourceCopyFailed
                            MarkAllBusyPathsAction(ActionPath.ActionResults.SourceCopyFailed)
                            Exit Try
                        Else
                            ' Records the fallback, so the checks below treat this as a copy from
                            ' the start.
                            m_LowestResumePoint = 0
                        End If
                    End If
                End If
            End If

            ' Makes a from-start copy really read from byte 0, for example after the BackupRead
            ' clamp set 0, or whenever the source position is not 0.
            If m_LowestResumePoint = 0 AndAlso SourceFileIO.CurrentFilePosition <> 0 Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Forcing re-position to stream start from offset={0:n0}", SourceFileIO.CurrentFilePosition), True, True)
                If Not SourceFileIO.SetFilePosition(0, SeekOrigin.Begin) Then

                    If SourceFileIO.LastMELRADEXException IsNot Nothing Then
                        CreatePathEvent(SourceActionPath, EventSeverity.CriticalError, EventCategory.IO, MELRADEX_Msg(4952), SourceFileIO.LastMELRADEXException, Integer.MinValue)
                    Else
                        CreatePathEvent(SourceActionPath, EventSeverity.CriticalError, EventCategory.IO, String.Format("Error repositioning file to beginning. Error={0}", SourceFileIO.LastError), Nothing, -SourceFileIO.LastError)
                    End If

                    SourceActionPath.ActionResult = ActionPath.ActionResults.SourceCopyFailed
                    MarkAllBusyPathsAction(ActionPath.ActionResults.SourceCopyFailed)
                    Exit Try
                End If
            End If


            'Execute any CloudIO setup, config all destinations
            '   needed to handle any overlapped/chunked helper setup -- need dest open next
            If DestHasFtp OrElse m_LowestResumePoint <> 0 Then
                If Not PrepareToCopy(m_LowestResumePoint) Then
                    'at least one destination did not open or failed to prepare 
                    '   so reconfig for copy single
                    Call SplitCopyRequest(False)
                    If NumberOfCopyDestinations = 0 Then
                        SourceActionPath.ActionResult = ActionPath.ActionResults.SourceCopyFailed
                        Exit Try
                    End If
                End If

                'Make sure there is at least 1 active copy dest, else return false
                Dim CopyDests As Integer = 0
                ' Counts every non-null path still Busy after preparing; a count of zero means
                ' nothing to copy and a False result.
                For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(ap2) (ap2 IsNot Nothing))
                    If ap.ActionResult = ActionPath.ActionResults.Busy Then
                        CopyDests += 1
                    End If
                Next

                If CopyDests = 0 Then Exit Try

            End If

            ' Reached only when the source is positioned and, where preparation ran, at least one
            ' busy path remained.
            RtnStatus = True

        Catch ex As Exception
            Call MELRADEX_AssertErrAttach(ex, "", "") ' Report error to later throw
            'Rethrow userobjecterr
            Throw

        Finally
            cMELRADEX.MELRADEX_RoutinePop(ThisRtnDepth)
        End Try

        Return RtnStatus

    End Function

#End Region


End Class
