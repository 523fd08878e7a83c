' Handles three jobs for a file task: renaming one path, splitting a copy request into one request
' per destination computer, and carrying out alter requests (rename, security, attributes) on
' destination paths. SplitCopyRequest holds m_LockCopyDests while it rebuilds m_CopyLocalDest,
' m_CopyRemoteDests, m_NumberOfDestinations and the copy status roots. It may also lower
' m_HashProvider based on the remote agents. ProcessAlter walks m_TaskRequest.ActionPaths and
' calls RenameFile, AlterFileAttributes and SetFileSecurity in a fixed order for each path.
' Outcomes are reported through CreatePathEvent or ResultEx message prefixes.
Option Explicit On
Option Strict On

Imports ZendaTec
Imports MELRADEXMsgMgr = MELRADEXMsgManager4
Imports System.Threading
Imports System.Text
Imports FileCatalystAPI
Imports Rebex.Net

Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.WinAPIs

Partial Class FileTask
    Implements IDisposable


    ''' <summary>
    ''' Counts the pending destination paths seen by the last SplitCopyRequest. Each path is counted
    ''' before duplicates are dropped by server, so the count can exceed the number of split
    ''' requests.
    ''' </summary>
    Private m_NumberOfDestinations As Integer

    ''' <summary>
    ''' Renames ExistingName to NewName for ActnPath. FTP paths use an FTP connection that is
    ''' obtained and then released. Local paths use a FileIOItem with MOVEFILE_REPLACE_EXISTING, so
    ''' an existing target is replaced. Returns True on success, or when a failed local rename looks
    ''' already done; any other failure is recorded as a path event and returns False.
    ''' </summary>
    Private Function RenameFile(ByVal ExistingName As ZendaTec.MELRADEXPathInfo, ByVal NewName As ZendaTec.MELRADEXPathInfo, ByVal ActnPath As ActionPath) As Boolean
        Dim TraceId As Integer
        Dim bResultFlag As Boolean
        Dim bRenamed As Boolean
        Dim ftpConn As MELRADEXFtp = Nothing
        bRenamed = False
        Try
            TraceId = MELRADEXMsgMgr.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RenameFile", TraceFlags.MaxLow)
            ' Created on demand because the local rename passes ActnPath.CopyStats to
            ' FileIOItem.RenameFile.
            If ActnPath.CopyStats Is Nothing Then
                ActnPath.CopyStats = New CopyStats()
            End If
            If ActnPath.IsFTP Then
                ftpConn = MELRADEXFtp.GetFTPConnection(ActnPath.FtpProperties)
                If ftpConn.RenameFile(ExistingName.FullPath, NewName.FullPath, JobState) = False Then
                    CreatePathEvent(ActnPath, DorleTra.MELRADEXCommon.EventSeverity.Error, DorleTra.MELRADEXCommon.EventCategory.FtpError, MELRADEXMsgMgr.MELRADEX_Msg(4981), Nothing, Integer.MinValue)
                    ' Exit Try skips setting bRenamed, so the function returns False, while
                    ' Finally still releases the connection.
                    Exit Try
                End If
            Else
                Dim fio As FileIOItem = Nothing
                Dim bFailed As Boolean = False
                Try
                    fio = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, Nothing)
                    If fio.RenameFile(ExistingName, NewName, WinAPIs.MoveFileOptions.MOVEFILE_REPLACE_EXISTING, False, True, ActnPath.CopyStats, Nothing, bResultFlag, ActnPath.SuperOpenParams.BkupFileCreateDate) = False Then
                        ' Attaching fio.LastError is what makes MELRADEXErr_Number below
                        ' reflect this rename.
                        MELRADEXMsgMgr.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, fio.LastError, False, Nothing, Nothing, Nothing, "")
                        ' On code -3 the code checks whether the rename already happened: the
                        ' source is gone and the target exists, using folder or file checks
                        ' depending on IsFolder. If so, the failure is ignored; otherwise the
                        ' exception captured before the checks is attached again.
                        If MELRADEXMsgMgr.cMELRADEX.MELRADEXErr_Number = -3 Then
                            Dim lastEx As DorleTra.MELRADEXException
                            lastEx = MELRADEXMsgMgr.cMELRADEX.MELRADEXErr_LastException
                            If m_TaskRequest.IsFolder Then
                                If Not fio.FolderExists(ExistingName) AndAlso fio.FolderExists(NewName) Then
                                    MELRADEXMsgMgr.cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring error on rename because the folder appears to already have been renamed. ", True, True)
                                    ' This Exit Try leaves only the inner Try, so bFailed stays
                                    ' False and the outer block sets bRenamed = True. The inner
                                    ' Finally still disposes fio.
                                    Exit Try
                                End If
                            ElseIf Not fio.FileExists(ExistingName) AndAlso fio.FileExists(NewName) Then
                                MELRADEXMsgMgr.cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring error on rename because the folder appears to already have been renamed. ", True, True)
                                Exit Try
                            End If
                            MELRADEXMsgMgr.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, Nothing, Nothing, lastEx, "")
                        End If
                        ' Codes -32 and -33 log a warning and set ActionResult to Retry. Code 5
                        ' and every other code log an error event and leave ActionResult unchanged
                        ' here.
                        If MELRADEXMsgMgr.cMELRADEX.MELRADEXErr_Number = -32 OrElse MELRADEXMsgMgr.cMELRADEX.MELRADEXErr_Number = -33 Then
                            CreatePathEvent(ActnPath, DorleTra.MELRADEXCommon.EventSeverity.Warning, DorleTra.MELRADEXCommon.EventCategory.FileInUse, MELRADEXMsgMgr.MELRADEX_Msg(4982), MELRADEXMsgMgr.cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                            ActnPath.ActionResult = ActionPath.ActionResults.Retry
                        ElseIf MELRADEXMsgMgr.cMELRADEX.MELRADEXErr_Number = 5 Then
                            CreatePathEvent(ActnPath, DorleTra.MELRADEXCommon.EventSeverity.Error, DorleTra.MELRADEXCommon.EventCategory.FileIOError, MELRADEXMsgMgr.MELRADEX_Msg(4983), MELRADEXMsgMgr.cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                        Else
                            CreatePathEvent(ActnPath, DorleTra.MELRADEXCommon.EventSeverity.Error, DorleTra.MELRADEXCommon.EventCategory.FileIOError, "", MELRADEXMsgMgr.cMELRADEX.MELRADEXErr_LastException, Integer.MinValue)
                        End If
                        bFailed = True
                    End If
                Catch exRename As Exception
                    ' The exception is rethrown after the inner Finally disposes fio, so the outer
                    ' Catch records it as an error path event.
                    Throw
                Finally
                    FileIOItem.DisposeFileIOClass(fio)
                End Try
                ' bFailed carries the failure out of the inner Try, so the outer block skips
                ' bRenamed = True.
                If bFailed Then Exit Try
            End If
            bRenamed = True
        Catch ex As Exception
            CreatePathEvent(ActnPath, DorleTra.MELRADEXCommon.EventSeverity.Error, DorleTra.MELRADEXCommon.EventCategory.FileIOError, "", ex, Integer.MinValue)
        Finally
            ' ftpConn is set only on the FTP branch, so a local rename releases nothing.
            If ftpConn IsNot Nothing Then
                MELRADEXFtp.ReleaseFTPConnection(ftpConn)
            End If
            ' Pops the trace entry pushed at the start, on every exit path including exceptions.
            Call MELRADEXMsgMgr.cMELRADEX.MELRADEX_RoutinePop(TraceId)
        End Try
        Return bRenamed
    End Function

    ''' <summary>
    ''' Builds one cloned FileTaskRequest per destination computer. There is one local clone for
    ''' destinations on the request's own server, and one m_CopyRemoteDests entry keyed by each
    ''' other server name. Each clone keeps its server's pending destination paths plus source
    ''' paths; source paths on other servers are set to None. With MustSupportStreams True,
    ''' destinations without OPEN_FOR_STREAMS are left out. Exceptions become task exceptions.
    ''' </summary>
    Private Sub SplitCopyRequest(Optional ByVal MustSupportStreams As Boolean = False)
        'the FileCopy request has the potential for 1 source and multiple destinations (likely from different computers) split into two or more requests
        'we are going to split the requests and run them as multiple file tasks in parallel
        'the end user is expected to verify the ACD/ACL settings and/or run IOQA tests if they need assurance that settings/attribs/checksums are equivalent in situations where 
        'the security mix does not allow for full transmission of security data (ex. source is SIDBased .. dest is NameBased and destis Trusted.. guest would be mapped to the local name and rights given to the local/mapped user)
        'certain situaions bring restrictions on the security itself being transmitted or even same wording used for permissions (ACD)

        Dim SplitTraceId As Integer
        Dim DestRoot As List(Of String)
        Try
            SplitTraceId = MELRADEXMsgMgr.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SplitCopyRequest", TraceFlags.MaxLow)
            ' The Finally below releases this mutex even when an exception is raised, so WaitOne
            ' and ReleaseMutex must stay paired inside this Try.
            m_LockCopyDests.WaitOne() 'ensure we do not attempt to deal with the same action paths as some other thread already prcesses this into another request
            DestRoot = New List(Of String)
            ' Resetting these shared fields makes every call rebuild the split from scratch rather
            ' than add to an earlier one.
            m_CopyLocalDest = Nothing
            m_CopyRemoteDests.Clear()
            m_NumberOfDestinations = 0
            For Each taskap In (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing)
                ' Skips source paths and paths no longer Pending. When streams are required, it
                ' also skips paths whose OpenFlags lack OPEN_FOR_STREAMS.
                If taskap.IsSourcePath OrElse taskap.ActionResult <> ActionPath.ActionResults.Pending OrElse (MustSupportStreams AndAlso ((taskap.OpenFlags And WinAPIs.dwCreationDisposition.OPEN_FOR_STREAMS) = 0)) Then Continue For
                m_NumberOfDestinations += 1
                Dim rDest As FileTaskRequest
                ' Example: request on server A with destinations on A, B and B. The A path makes
                ' the local clone, the first B path makes the B clone, and the second B path only
                ' adds to the count. That gives m_NumberOfDestinations = 3 but two requests; the B
                ' clone already holds both B paths because cloning copies all paths.
                If m_TaskRequest.ComServerNameUpper = taskap.ComServerNameUpper Then
                    If m_CopyLocalDest IsNot Nothing Then Continue For
                    ' Unlike the remote clones, the local clone is not passed through
                    ' PrepDestinationRequest and keeps the request's own server settings.
                    m_CopyLocalDest = m_TaskRequest.Clone(False, True, True)
                    rDest = m_CopyLocalDest
                Else
                    If m_CopyRemoteDests.ContainsKey(taskap.ComServerNameUpper) Then Continue For
                    ' A remote clone is prepared and then pointed at taskap's server. SourceId is
                    ' cleared unless that server is the parent source agent's, in which case the
                    ' parent's source id and service item are reused. OriginFileTaskId links the
                    ' clone back to this task.
                    rDest = m_TaskRequest.Clone(False, True, False)
                    PrepDestinationRequest(rDest)
                    With rDest
                        .ComServiceAccessName = taskap.ComServiceAccessName
                        .ComServerName = taskap.ComServerName
                        .SourceId = Guid.Empty
                        If rDest.ComServerNameUpper = m_ParentSourceAgent.ComServerNameUpper Then
                            .SourceId = m_ParentSourceId
                            .ServiceItem = m_ParentSourceAgent
                        End If
                        .OriginFileTaskId = TaskId
                        .AgentReg1 = taskap.AgentReg1
                        .AgentReg2 = taskap.AgentReg2
                        m_CopyRemoteDests.Add(.ComServerNameUpper, rDest)
                    End With
                End If
                ' Filters the clone's own path array. Non-Pending paths are removed. Paths on
                ' other servers are removed unless they are source paths, which stay but are set
                ' to None. Each remaining destination path adds "[server]root" to DestRoot.
                For Each dap In (From ap In rDest.ActionPaths Where ap IsNot Nothing)
                    If dap.ActionResult <> ActionPath.ActionResults.Pending Then
                        rDest.ActionPaths(dap.IdxPath) = Nothing
                        Continue For
                    End If
                    If taskap.ComServerNameUpper <> dap.ComServerNameUpper Then
                        If dap.IsSourcePath Then
                            dap.ActionResult = ActionPath.ActionResults.None
                        Else
                            rDest.ActionPaths(dap.IdxPath) = Nothing
                            Continue For
                        End If
                    End If
                    If Not dap.IsSourcePath Then
                        DestRoot.Add(String.Format("[{0}]{1}", dap.ComServerName, dap.RootPath))
                    End If
                Next
            Next

            Dim dataBlock As Integer

            ' The value built here is compared with each remote agent's AgentVersion in the loop
            ' below.
            dataBlock = MELRADEXMsgManager4.cMELRADEX.BytesToInt(7, 1, 13, 0)

            ' A remote agent below the threshold forces Legacy and ends the scan, so later servers
            ' cannot change it. An empty OS version string, or one starting with "5", selects
            ' WindowsXP, which a later older agent can still override with Legacy. m_HashProvider
            ' is not reset first, so with no remote destinations it keeps its prior value.
            For Each rDest In m_CopyRemoteDests.Values
                Dim destSvc As MELRADEXComServiceSetLib.ComServiceItem
                destSvc = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(rDest.ComServerNameUpper)
                If destSvc.AgentVersion < dataBlock Then
                    m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.Legacy
                    Exit For
                End If

                If Len(destSvc.OSVersionString) = 0 OrElse destSvc.OSVersionString.StartsWith("5") Then
                    m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.WindowsXP
                End If
            Next
            ' Logged only when the provider differs from HighestSupported.
            If MELRADEXMsgMgr.cMELRADEX.cMELRADEXLog.LogIsActive AndAlso m_HashProvider <> MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.HighestSupported Then
                MELRADEXMsgMgr.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Using HashProvider={0}", m_HashProvider), True, True)
            End If

            ' DestRoots is replaced under FileCopyProgressLock, so code holding the same lock sees
            ' the whole array together with the status text.
            SyncLock FileIOService.FileCopyProgressLock
                m_FileCopyStatus.DestRoots = DestRoot.ToArray()
                If MELRADEXMsgMgr.cMELRADEX.cMELRADEXLog.LogIsActive Then
                    MELRADEXMsgMgr.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileCopyStatus: {0}", m_FileCopyStatus.ToString()), True, True)
                End If
            End SyncLock
        Catch ex As Exception
            CreateTaskException(ex)
        Finally
            m_LockCopyDests.ReleaseMutex()
            Call MELRADEXMsgMgr.cMELRADEX.MELRADEX_RoutinePop(SplitTraceId)
        End Try
    End Sub

    ''' <summary>
    ''' Processes each pending destination path. FTP paths are only renamed, or marked Success when
    ''' there is no NewFileName. Local paths run in order: clear read-only and rename, clear
    ''' read-only and apply security, copy the not-content-indexed bit from the parent folder, then
    ''' set NewAttributes. A failed step prefixes ResultEx and skips the rest of that path;
    ''' successful steps add text to msgText, which becomes one informational event.
    ''' </summary>
    Private Sub ProcessAlter()
        Dim TraceId As Integer
        Try
            TraceId = MELRADEXMsgMgr.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessAlter", TraceFlags.MaxLow)

            'iterate through paths and alter Attributes or Rename files
            For i As Integer = 0 To m_TaskRequest.ActionPaths.Length - 1
                m_CurActionPath = m_TaskRequest.ActionPaths(i)
                If m_CurActionPath Is Nothing OrElse m_CurActionPath.IsSourcePath OrElse m_CurActionPath.ActionResult <> ActionPath.ActionResults.Pending Then Continue For

                Dim DestMelradexFile As ZendaTec.MELRADEXPathInfo
                DestMelradexFile = New ZendaTec.MELRADEXPathInfo(FullPath(m_CurActionPath), False, False, 0)
                If m_CurActionPath.IsFTP Then
                    ' A successful FTP rename below only raises an event; ActionResult is set to
                    ' Success only on this branch with no new name.
                    If String.IsNullOrEmpty(m_CurActionPath.NewFileName) Then
                        'folder level security
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.Success
                        Continue For
                    End If
                    ' The new name is RootPath concatenated with NewFileName, so NewFileName is
                    ' taken relative to RootPath.
                    If RenameFile(DestMelradexFile, New ZendaTec.MELRADEXPathInfo(m_CurActionPath.RootPath & m_CurActionPath.NewFileName, False, False, 0), m_CurActionPath) Then
                        If m_TaskRequest.IsFolder Then
                            CreatePathEvent(m_CurActionPath, DorleTra.MELRADEXCommon.EventSeverity.Informational, DorleTra.MELRADEXCommon.EventCategory.SecurityChanges, String.Format(MELRADEXMsgMgr.MELRADEX_Msg(4984), MELRADEXMsgMgr.cMELRADEX.MELRADEX_GetFileFromPath(m_CurActionPath.NewFileName)))
                        Else
                            CreatePathEvent(m_CurActionPath, DorleTra.MELRADEXCommon.EventSeverity.Informational, DorleTra.MELRADEXCommon.EventCategory.SecurityChanges, String.Format(MELRADEXMsgMgr.MELRADEX_Msg(4985), MELRADEXMsgMgr.cMELRADEX.MELRADEX_GetFileFromPath(m_CurActionPath.NewFileName)))
                        End If
                    End If
                    Continue For
                End If
                Dim msgText As StringBuilder
                msgText = New StringBuilder(256)
                Dim OrgAttributes As String
                ' Captured before any change, so the final message compares the original
                ' attributes with NewAttributes.
                OrgAttributes = MELRADEX_FormatFileAttr(m_CurActionPath.SuperOpenParams.CurAttributes)
                If String.IsNullOrEmpty(m_CurActionPath.NewFileName) = False Then
                    'then rename the file after we adjust attribs if necessary
                    If (m_CurActionPath.SuperOpenParams.CurAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY) <> 0 Then
                        ' Read-only is cleared before the rename, and CurAttributes is updated so
                        ' the security step does not clear it again. Example: READONLY|ARCHIVE
                        ' becomes ARCHIVE.
                        If AlterFileAttributes(DestMelradexFile, m_CurActionPath.SuperOpenParams.CurAttributes And (Not WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY), m_CurActionPath, False) = False Then
                            m_CurActionPath.ResultEx.AddMessagePrefix(MELRADEXMsgMgr.MELRADEX_Msg(450, m_CurActionPath.NewFileName))
                            Continue For
                        End If
                        m_CurActionPath.SuperOpenParams.CurAttributes = m_CurActionPath.SuperOpenParams.CurAttributes And (Not WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY)
                    End If
                    If RenameFile(New ZendaTec.MELRADEXPathInfo(FullPath(m_CurActionPath), False, False, 0), New ZendaTec.MELRADEXPathInfo(m_CurActionPath.RootPath & m_CurActionPath.NewFileName, False, False, 0), m_CurActionPath) = False Then
                        m_CurActionPath.ResultEx.AddMessagePrefix(String.Format(MELRADEXMsgMgr.MELRADEX_Msg(2893), m_CurActionPath.NewFileName))
                        Continue For
                    End If
                    ' After a rename, the security and attribute steps must target the new name.
                    DestMelradexFile = New ZendaTec.MELRADEXPathInfo(m_CurActionPath.RootPath & m_CurActionPath.NewFileName, False, False, 0)
                    If m_TaskRequest.IsFolder Then
                        msgText.Append(String.Format(MELRADEXMsgMgr.MELRADEX_Msg(4984), MELRADEXMsgMgr.cMELRADEX.MELRADEX_GetFileFromPath(m_CurActionPath.NewFileName)))
                    Else
                        msgText.Append(String.Format(MELRADEXMsgMgr.MELRADEX_Msg(4985), MELRADEXMsgMgr.cMELRADEX.MELRADEX_GetFileFromPath(m_CurActionPath.NewFileName)))
                    End If
                End If
                ' Security is applied only when CopyFileSecurity is set and a descriptor is
                ' present.
                If (m_CurActionPath.Flags And dwPathActionFlags.CopyFileSecurity) <> 0 AndAlso Not m_CurActionPath.SuperOpenParams.SecurityDescriptor Is Nothing Then
                    If (m_CurActionPath.SuperOpenParams.CurAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY) <> 0 Then
                        If AlterFileAttributes(DestMelradexFile, m_CurActionPath.SuperOpenParams.CurAttributes And (Not WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY), m_CurActionPath, False) = False Then
                            'can not alter file attributes for file {0}
                            m_CurActionPath.ResultEx.AddMessagePrefix(String.Format(MELRADEXMsgMgr.MELRADEX_Msg(4320), DestMelradexFile))
                            Continue For
                        End If
                        m_CurActionPath.SuperOpenParams.CurAttributes = m_CurActionPath.SuperOpenParams.CurAttributes And (Not WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY)
                    End If
                    ' A SetFileSecurity failure skips the remaining steps and adds no prefix here.
                    If SetFileSecurity(DestMelradexFile, m_CurActionPath.SuperOpenParams.SecInfo, m_CurActionPath.SuperOpenParams.SecurityDescriptor, m_CurActionPath.SuperOpenParams.SecFlags, m_CurActionPath) = False Then
                        Continue For
                    End If
                    'security information was updated successfully
                    msgText.Append(MELRADEXMsgMgr.MELRADEX_Msg(4986))
                End If
                'See if we should apply the directory attributes
                If (m_CurActionPath.SuperOpenParams.Flags And dwPathActionFlags.OpenFilePathUpdtDirAttribs) <> 0 Then
                    ' The root "\" is skipped. Only the NOT_CONTENT_INDEXED bit is copied from the
                    ' parent folder; other NewAttributes bits are untouched. Example:
                    ' NewAttributes ARCHIVE with a flagged parent becomes
                    ' ARCHIVE|NOT_CONTENT_INDEXED.
                    If DestMelradexFile.Directory <> "\" Then
                        Dim DirAttribs As WinAPIs.FileAttributes
                        DirAttribs = CType(WinAPIs.GetFileAttributes(MELRADEXMsgMgr.cMELRADEX.MELRADEX_GetDirFromPath(DestMelradexFile.InternalPath)), WinAPIs.FileAttributes)
                        m_CurActionPath.SuperOpenParams.NewAttributes = (m_CurActionPath.SuperOpenParams.NewAttributes And (Not WinAPIs.FileAttributes.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED)) Or (DirAttribs And WinAPIs.FileAttributes.FILE_ATTRIBUTE_NOT_CONTENT_INDEXED)
                    End If
                End If
                ' Because read-only may have been cleared above, this step restores it. Example:
                ' original READONLY and NewAttributes READONLY; CurAttributes is now 0, so they
                ' differ and AlterFileAttributes sets READONLY again. The Recursive flag decides
                ' whether the change goes deeper.
                If m_CurActionPath.SuperOpenParams.CurAttributes <> m_CurActionPath.SuperOpenParams.NewAttributes Then
                    If AlterFileAttributes(DestMelradexFile, m_CurActionPath.SuperOpenParams.NewAttributes, m_CurActionPath, (m_CurActionPath.Flags And MELRADEXEnumLib.WinAPIs.dwPathActionFlags.Recursive) > 0) = False Then
                        'file attributes could not be updated - 4321
                        m_CurActionPath.ResultEx.AddMessagePrefix(MELRADEXMsgMgr.MELRADEX_Msg(4321) & " " & msgText.ToString)
                        Continue For
                    End If
                    Dim NewAttributes As String
                    NewAttributes = MELRADEX_FormatFileAttr(m_CurActionPath.SuperOpenParams.NewAttributes)
                    ' Formatted strings are compared, so the message is added only when the
                    ' visible attribute text changes.
                    If NewAttributes <> OrgAttributes Then
                        msgText.Append(String.Format(MELRADEXMsgMgr.MELRADEX_Msg(4987), OrgAttributes, NewAttributes))
                    End If
                End If
                ' The event is raised even when no step added text, leaving msgText empty.
                CreatePathEvent(m_CurActionPath, DorleTra.MELRADEXCommon.EventSeverity.Informational, DorleTra.MELRADEXCommon.EventCategory.SecurityChanges, msgText.ToString)
            Next
        Catch ex As Exception
            ' An exception ends the whole loop, so later paths are not processed.
            CreateTaskException(ex)
        Finally
            Call MELRADEXMsgMgr.cMELRADEX.MELRADEX_RoutinePop(TraceId)
        End Try
    End Sub

End Class
