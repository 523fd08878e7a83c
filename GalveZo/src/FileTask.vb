' ProcessRequest runs one file-task request on the calling thread and returns its result to the
' requester. It clears some request flags, counts the busy paths, picks a hash provider, and saves
' and then blanks the request's source identity. It then sets thread privileges for local
' file-server paths and dispatches on FileAction to a Process* handler. Handlers report failure
' through CreateTaskException or path events. The Finally block restores the saved identity, turns
' a task exception into per-path failures or marks the remaining busy paths successful, updates
' the copy throttle, sends the response when one is required, and tears down the copy-local, delta
' and inter-task-queue state. Because of this, every early Exit Sub still gets full cleanup.
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.winapis
Imports ValriRiaLib.comConfig
Imports ZendaTec
Imports DorleTra
Imports DorleTra.MELRADEXCommon

Partial Class FileTask
    Implements IDisposable

    ''' <summary>
    ''' Handlers only need to record results on the request or its paths. The Finally block below
    ''' decides the final ActionResult of each path and whether FileTaskRequestComplete is called.
    ''' </summary>
    Friend Sub ProcessRequest()
        ' Index returned by RoutinePush. The last statement of the Finally block passes it back to
        ' RoutinePop, so the trace stack unwinds to this routine on every exit path.
        Dim StartingRoutineIndex As Integer
        ' Starts as True so that an exception thrown before IsResponseRequired runs still produces
        ' a response from the Finally block.
        Dim SendResponse As Boolean = True
        ' Set only after this request has incremented the service-wide active-copy counter, so the
        ' Finally block decrements it exactly once and only for copy or compare work.
        Dim ThrottleOpen As Boolean
        ' Count of busy, non-null action paths. Copy and compare need at least 2 (a source and a
        ' destination). The single-path actions need at least 1.
        Dim ifile As Integer

        Try

            cMELRADEX.cMELRADEXLog.InsertMsg("", True)

            ' Pushed before any other work so that the matching pop at the end of Finally always
            ' balances it.
            StartingRoutineIndex = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessRequest")

            ' The thread id is held only while the request runs; the Finally block resets it to 0.
            m_ThreadIdForRequest = System.Threading.Thread.CurrentThread.ManagedThreadId
            ' -1 Xor mask flips every bit of the mask, so the And clears exactly the mask's bits
            ' and keeps all the others. For example, Flags of &H2000401 becomes &H1.
            m_TaskRequest.Flags = m_TaskRequest.Flags And (-1 Xor CType(&H2000400, ZendaTec.FileTaskRequest.RequestFlags))
            ' Counted from zero by the loop below, so a request processed again does not
            ' accumulate an old count.
            m_NumberOfDestinations = 0

            ' Loop over all the paths, adjust for file copy, count number of destinations
            For Each ap In (From apath In m_TaskRequest.ActionPaths Where Not apath Is Nothing)

                ' Only busy paths count toward ifile and the destination total. Paths that have
                ' already finished or are inactive are left unchanged.
                If ap.ActionResult = ActionPath.ActionResults.Busy Then
                    ifile += 1
                    If Not ap.IsSourcePath Then
                        m_NumberOfDestinations += 1
                    End If
                    ' Wer'e not active on this task yet, so don't reset the deletesource
                    ap.OpenFlags = ap.OpenFlags And (Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.OpenFlag_DeleteSource)
                End If
            Next ap
            ' Determine which hash provider we need
            If (m_TaskRequest.Flags And ZendaTec.FileTaskRequest.RequestFlags.UseSHA512Hash) <> 0 Then
                ' SHA512 takes precedence when both hash flags are set, and SHA1 is the default
                ' when neither is. Open, copy and compare replace this later with
                ' FileIOItem.BestHashProvider.
                m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.SHA512
            ElseIf (m_TaskRequest.Flags And ZendaTec.FileTaskRequest.RequestFlags.UseSHA256Hash) <> 0 Then
                m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.SHA256
            Else
                m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.SHA1
            End If

            ' Save our current request sourceid and servicedata ... (*.ParentSource*)
            '    Since we may change these temporarily for the request
            m_ParentSourceId = m_TaskRequest.SourceId
            ' These four values are written back in the Finally block, which undoes any temporary
            ' change a handler makes to the request's origin fields.
            m_ParentSourceAgent = m_TaskRequest.ServiceItem
            m_ParentAccessName = m_TaskRequest.OriginServiceAccessName
            m_ParentServerName = m_TaskRequest.OriginComServerName
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' The count logged is ifile, the number of busy paths, taken before any handler
                ' changes a path's result.
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Processing Request. NumBusyPaths={0:n0}, HashProvider={1}", ifile, m_HashProvider) & Environment.NewLine & m_TaskRequest.ToString, True)
            End If
            ' SourceId and ServiceItem stay blank while the handler runs and are restored before
            ' the response is sent.
            m_TaskRequest.SourceId = Guid.Empty
            m_TaskRequest.ServiceItem = Nothing

            ' If there is an exception in the FTR, then return it as the ServiceResults 
            If m_TaskRequest.ex IsNot Nothing Then
                ' processtask comlpete will catch the condition, since REquest.ex <> nothing to determine
                '   ServiceResults
                Exit Sub
            End If
            ' A forwarded request gets no privilege setup here, because the action it carries is
            ' not run on this thread.
            If m_TaskRequest.FileAction <> FileTaskRequest.ActionRequests.ForwardRequest Then
                ' Any action not listed below leaves TokenPrivs at zero. The And a few lines down
                ' then grants no privileges, unless the no-security-info branch replaces the
                ' value.
                Dim TokenPrivs As TokenPrivileges = Nothing
                Select Case m_TaskRequest.FileAction
                    Case FileTaskRequest.ActionRequests.OpenDestination, _
                         FileTaskRequest.ActionRequests.OpenCopy, _
                         FileTaskRequest.ActionRequests.AlterFile, _
                         FileTaskRequest.ActionRequests.RenameFile, _
                         FileTaskRequest.ActionRequests.AddArchive, _
                         FileTaskRequest.ActionRequests.ArchiveAlter, _
                         FileTaskRequest.ActionRequests.Compare, _
                         FileTaskRequest.ActionRequests.CreateFile, _
                         FileTaskRequest.ActionRequests.GetOpenFiles, _
                         FileTaskRequest.ActionRequests.CloseAll, _
                         FileTaskRequest.ActionRequests.PrepareToCopy
                        ' Actions that open, create, change or archive files share one privilege
                        ' set.
                        TokenPrivs = TokenPrivileges.AlterServerFiles
                        ' No Security ability for these actions
                    Case FileTaskRequest.ActionRequests.FileExists, _
                         FileTaskRequest.ActionRequests.FolderExists, _
                         FileTaskRequest.ActionRequests.GetFileInfo
                        ' Existence and info queries get query privileges.
                        TokenPrivs = TokenPrivileges.QueryServerFiles
                    Case FileTaskRequest.ActionRequests.FindData
                        ' FindData also sets its own privileges later, from the FindData object.
                        TokenPrivs = TokenPrivileges.OpenServerFiles
                    Case FileTaskRequest.ActionRequests.DeleteFile, _
                         FileTaskRequest.ActionRequests.ArchiveDelete, _
                         FileTaskRequest.ActionRequests.WriteFileBlock, _
                         FileTaskRequest.ActionRequests.FileUtility
                        ' Deletes, archive deletes, block writes and file utilities get delete
                        ' privileges.
                        TokenPrivs = TokenPrivileges.DeleteServerFiles
                End Select
                ' Applies to each busy, non-FTP file-server path whose ComServerName matches the
                ' request's ComServerName, compared without case.
                For Each ap In (From apath In m_TaskRequest.ActionPaths Where Not apath Is Nothing)
                    With ap
                        ' Let's Leave Local Paths alone
                        '    still call ServerPrivileges if not local path, since 
                        '    the current threads server is different and so we may be 
                        '    using SYSTEM Privs for other local serviceitem paths
                        If .ActionResult = ActionPath.ActionResults.Busy AndAlso Not .IsFTP AndAlso .StorageType = ZendaTec.MELRADEXFileRequest.MELRADEX_FILE_Storage_Type.FileServer AndAlso _
                            String.Compare(.ComServerName, m_TaskRequest.ComServerName, True) = 0 Then
                            ' is our ServerName
                            ' We will use system events on the same service machine for all local paths
                            Dim CurPrivs As TokenPrivileges = .RequiredPrivileges And TokenPrivs
                            ' With no SecInfo, the mask comes from RequiredPrivileges alone, minus
                            ' TakeOwnership and Restore, and TokenPrivs is not applied. For
                            ' example, a Required value of TakeOwnership Or QueryServerFiles
                            ' yields QueryServerFiles.
                            If .SuperOpenParams Is Nothing OrElse .SuperOpenParams.SecInfo = Nothing Then
                                CurPrivs = .RequiredPrivileges And Not (TokenPrivileges.TakeOwnership _
                                    Or TokenPrivileges.Restore)
                            End If
                            ' Privileges are applied to the pool thread once per matching path,
                            ' using that path's ServerName.
                            ThreadPoolClass.SetPrivileges(CurPrivs, .ServerName)
                        End If
                    End With
                Next ap
            End If
            ' Determine if we need to send a response for this request
            SendResponse = FileIOService.cFileIOService.IsResponseRequired(m_TaskRequest)
            ' Set our Blocksize for the Request; we'll use Request.BlockSize if contained, otherwise cFileIOService.BlockSize
            SetBlocksize()

            ' Every branch that exits early still runs the Finally block. Branches that fall
            ' through end the Select and go to the same Finally block.
            Select Case m_TaskRequest.FileAction
                Case FileTaskRequest.ActionRequests.OpenDestination, FileTaskRequest.ActionRequests.OpenCopy
                    ' Open and copy requests always use the best provider, whatever hash flags the
                    ' request carries.
                    m_HashProvider = FileIOItem.BestHashProvider
                    If m_TaskRequest.IsFolder Then
                        ' We have a File Find
                        ProcessCreateFolder()
                        Exit Sub
                    ElseIf ifile >= 2 AndAlso _
                        m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.Busy Then
                        ' The active-copy counter goes up before the copy starts. ThrottleOpen
                        ' makes the Finally block undo it and queue any copies that were delayed.
                        FileIOService.cFileIOService.NumActiveFileCopiesIncrement(+1)
                        ThrottleOpen = True
                        ProcessCopyFile()
                        Exit Sub
                    Else
                        ' There are fewer than 2 busy paths, or the source path is not busy, so
                        ' there is nothing to copy. Busy paths are marked Inactive, and the
                        ' Finally block then has no busy paths left to mark Success.
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Inactive)
                        Exit Sub
                    End If
                Case FileTaskRequest.ActionRequests.Compare
                    ' Compare uses the same two-path rule and throttling as copy. The best hash
                    ' provider is chosen only when the compare really runs.
                    If ifile >= 2 AndAlso _
                        m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).ActionResult = ActionPath.ActionResults.Busy Then
                        m_HashProvider = FileIOItem.BestHashProvider
                        FileIOService.cFileIOService.NumActiveFileCopiesIncrement(+1)
                        ThrottleOpen = True
                        ProcessCompareFile()
                        Exit Sub
                    Else
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Inactive)
                        Exit Sub
                    End If
                Case FileTaskRequest.ActionRequests.DeleteFile
                    ' Delete and the other single-path actions below need just one busy path.
                    ' Otherwise their busy paths become Inactive.
                    If ifile >= 1 Then
                        ProcessDelete()
                        Exit Sub
                    Else
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Inactive)
                        Exit Sub
                    End If
                Case FileTaskRequest.ActionRequests.AlterFile
                    If ifile >= 1 Then
                        ProcessAlter()
                        Exit Sub
                    Else
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Inactive)
                        Exit Sub
                    End If
                Case FileTaskRequest.ActionRequests.AddArchive
                    If ifile >= 1 Then
                        ProcessArchiveAdd()
                        Exit Sub
                    Else
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Inactive)
                        Exit Sub
                    End If
                Case FileTaskRequest.ActionRequests.ArchiveAlter
                    If ifile >= 1 Then
                        ProcessArchiveAlter()
                        Exit Sub
                    Else
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Inactive)
                        Exit Sub
                    End If
                Case FileTaskRequest.ActionRequests.ArchiveDelete
                    If ifile >= 1 Then
                        ProcessArchiveDelete()
                        Exit Sub
                    Else
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Inactive)
                        Exit Sub
                    End If
                Case FileTaskRequest.ActionRequests.RenameFile
                    If ifile >= 1 Then
                        ProcessRename()
                        Exit Sub
                    Else
                        MarkAllBusyPathsAction(ActionPath.ActionResults.Inactive)
                        Exit Sub
                    End If

                Case FileTaskRequest.ActionRequests.CreateFile
                    ' A folder request under CreateFile goes to the same folder handler that open
                    ' and copy use.
                    If m_TaskRequest.IsFolder Then
                        ' We have a File Find
                        ProcessCreateFolder()
                    Else
                        ProcessCreateFile()
                    End If
                Case FileTaskRequest.ActionRequests.FileExists
                    ProcessFileExists()
                Case FileTaskRequest.ActionRequests.FolderExists
                    ProcessFolderExists()
                Case FileTaskRequest.ActionRequests.GetOpenFiles
                    ProcessOpenFiles()
                Case FileTaskRequest.ActionRequests.WriteFileBlock
                    ' The exception is recorded on the request, and the Finally block turns it
                    ' into per-path failures.
                    CreateTaskException(New ApplicationException("WriteFileBlock not supported in FileTask"))
                Case FileTaskRequest.ActionRequests.CloseDestination, _
                        FileTaskRequest.ActionRequests.CloseAll
                    ProcessCloseFiles()

                Case FileTaskRequest.ActionRequests.FindData
                    ' FindData carries its own required privileges and server name, and these are
                    ' applied before any find step runs.
                    Dim findDataRequest As MELRADEXFindData = m_TaskRequest.FindData
                    With findDataRequest
                        ThreadPoolClass.SetPrivileges(.RequiredPrivileges, .ServerName)
                        ' The find sub-request type selects one of four handlers. Any other value
                        ' becomes a task exception.
                        Select Case .RequestType
                            Case ZendaTec.MELRADEXFindData.MELRADEXFindData_Requests.FindFirst
                                ProcessFindFirst(findDataRequest)
                            Case ZendaTec.MELRADEXFindData.MELRADEXFindData_Requests.FindNext
                                ProcessFindNext(findDataRequest)
                            Case ZendaTec.MELRADEXFindData.MELRADEXFindData_Requests.FindClose
                                ProcessFindClose(findDataRequest)
                            Case ZendaTec.MELRADEXFindData.MELRADEXFindData_Requests.GetFindData
                                ProcessGetFindData(findDataRequest)
                            Case Else
                                CreateTaskException(New ApplicationException("Invalid FindData request type passed."))
                        End Select
                    End With

                Case FileTaskRequest.ActionRequests.GetPathInfo
                    ProcessPathInfo()
                Case FileTaskRequest.ActionRequests.GetServerInfo
                    ProcessServerInfo()
                Case FileTaskRequest.ActionRequests.GetServerDiskInfo
                    ProcessVolumeInfo(m_TaskRequest.VolumeInfo)
                Case FileTaskRequest.ActionRequests.CopyLocal
                    ' Wait for child to see our request, 
                    '   Open for write operation on the local service
                    For Each localap In (From ap In m_TaskRequest.ActionPaths Where Not ap Is Nothing)
                        ' Only want to process Busy Destination paths
                        If localap.IsSourcePath OrElse _
                            localap.ActionResult <> ActionPath.ActionResults.Busy Then Continue For
                        ' these are local (ourServiceAccessName) paths 
                        '   with FileIOGuid populated (if successfull open)
                        Dim caFileIODest As FileIOItem = FileIOItem.GetFileIOClass(localap.FileIOGuid, ThreadPoolClass)
                        ' A destination whose FileIOItem cannot be found gets only a path event
                        ' and is left out of m_CopyLocalFileIOItems.
                        If caFileIODest Is Nothing Then
                            CreatePathEvent(localap, EventSeverity.Error, EventCategory.Internal, _
                                            "FileIOItem for path not found")
                        Else
                            ' Now we want to reserve this localap.FileIOClass for the
                            '   length of this CopyLocal copy
                            localap.FileIOGuid = caFileIODest.FileIOGuid
                            ' The item records which server the path belongs to. Its block
                            ' sequence is reset so that writing restarts from the first block.
                            caFileIODest.PathServerName = localap.ServerName
                            ' Reset so we open the stream and reset the progress
                            caFileIODest.LastWriteBlockSeqNumber = 0
                            ' Items are added under m_LocalFileIOItemsLock because another thread
                            ' reads m_CopyLocalFileIOItems.
                            SyncLock m_LocalFileIOItemsLock
                                m_CopyLocalFileIOItems.Add(caFileIODest.FileIOGuid, caFileIODest)
                            End SyncLock
                        End If
                    Next localap
                    ' If no destination yielded a FileIOItem, the copy fails as a whole with
                    ' message 4943 before any thread is started.
                    If m_CopyLocalFileIOItems.Count = 0 Then
                        CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, _
                            0, MELRADEX_Msg(4943), EventSeverity.Error, EventCategory.Codes, ""))
                        Exit Sub
                    End If
                    ' need to check for any local task that is attemption to use same OriginfileId
                    m_OpensCopyBlockTask = FileIOService.cFileIOService.GetCopyBlockTask(m_TaskRequest.OriginFileTaskId)
                    ' Another local task already registered for the same OriginFileTaskId is
                    ' re-pointed to deliver its blocks to this task through
                    ' LocalCopyBlockTaskComplete, and is excluded from inactivity checks for as
                    ' long as the copy runs.
                    If m_OpensCopyBlockTask IsNot Nothing Then
                        m_LocalCopyBlockTask = m_OpensCopyBlockTask
                        m_OpensCopyBlockTask.SetupForLocal(Me, AddressOf LocalCopyBlockTaskComplete)
                        m_OpensCopyBlockTask.SkipInactivityCheck = True
                    End If
                    m_CopyLocalDest = m_TaskRequest
                    ' This background thread services the inter-task queue. The Finally block
                    ' wakes it through m_InterTaskRequestQueueAvailable and waits up to 5000 ms
                    ' for it to end.
                    m_InterTaskQueueThread = New System.Threading.Thread(AddressOf InterTaskQueueThread)
                    m_InterTaskQueueThread.Start()
                    SetBlocksize()
                    ' The delta copy starts from the request's own Buffer, with no seed object.
                    ProcessDeltaCopy(Nothing, m_TaskRequest.Buffer)

                Case FileTaskRequest.ActionRequests.PrepareToCopy
                    ProcessPrepareToCopy()

                Case FileTaskRequest.ActionRequests.ConnectFTP
                    For Each ftpap In (From ap In m_TaskRequest.ActionPaths Where Not ap Is Nothing)
                        ' Connects only busy FTP paths that belong to this server. Non-FTP paths
                        ' in the same request are ignored.
                        If ftpap.ActionResult = ActionPath.ActionResults.Busy AndAlso _
                            ftpap.IsFTP AndAlso _
                            String.Compare(ftpap.ComServerName, m_TaskRequest.ComServerName, True) = 0 Then
                            ' is our ServerName
                            Dim FTPConnection As MELRADEXFtp = Nothing
                            Try
                                FTPConnection = MELRADEXFtp.GetFTPConnection(ftpap.FtpProperties)
                                Dim sourceHost As String = ""
                                Dim destHost As String = ""
                                ' All busy paths are scanned. The last busy source and the last
                                ' busy destination supply the two host names passed to Connect.
                                For Each ap As ActionPath In m_TaskRequest.ActionPaths
                                    If ap Is Nothing Then Continue For
                                    With ap
                                        If .ActionResult <> ActionPath.ActionResults.Busy Then Continue For
                                        If .IsSourcePath Then
                                            sourceHost = .ComServerName
                                        Else
                                            destHost = .ComServerName
                                        End If
                                    End With
                                Next ap
                                FTPConnection.Connect(JobState, sourceHost, destHost)
                            Catch exLock As Exception
                                ' A connection failure is recorded on that FTP path only, so other
                                ' FTP paths still get their own attempt.
                                CreatePathEvent(ftpap, EventSeverity.Error, EventCategory.Connectivity, _
                                    "Unable to connect to the FTP server. ", cMELRADEX.MELRADEXErr_LastException)
                            Finally
                                ' The connection is released after each attempt, whether Connect
                                ' succeeded or threw.
                                MELRADEXFtp.ReleaseFTPConnection(FTPConnection)
                                FTPConnection = Nothing
                            End Try
                        End If
                    Next ftpap
                Case FileTaskRequest.ActionRequests.FileUtility
                    ProcessFileUtility(m_TaskRequest.FileUtility)
                Case FileTaskRequest.ActionRequests.SqlBackup
                    ProcessSqlBackup()
                Case FileTaskRequest.ActionRequests.SqlRestore
                    ProcessSqlRestore()
                Case FileTaskRequest.ActionRequests.ForwardRequest
                    ' A failed forward sets CancelAction. The Finally block then attaches a cancel
                    ' exception, and SendResponse is forced to True so the requester still hears
                    ' about the failure.
                    If Not ProcessForwardRequest() Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Unable to forward request. ", True)
                        CancelAction = True
                        If Not SendResponse Then
                            SendResponse = True
                            If m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.WriteFileBlock Then
                                m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.RestoreAdd
                            End If
                        End If
                    End If

                Case FileTaskRequest.ActionRequests.RefreshConfig
                    ProcessRefreshConfig()

                Case FileTaskRequest.ActionRequests.BackupScript, FileTaskRequest.ActionRequests.ExecuteScript
                    ProcessExecuteScript()

                Case Else
                    ' An unrecognised FileAction is reported as a task exception and is not
                    ' silently ignored.
                    CreateTaskException(New ApplicationException("Unknown FileAction"))
            End Select


        Catch ex As Exception
            ' Any exception thrown while dispatching or processing is stored as the task
            ' exception, which the Finally block spreads to the paths.
            CreateTaskException(ex)
        Finally

            ' Cleanup has its own Try, so an error here is attached by MELRADEX_AssertErrAttach
            ' and RoutinePop still runs afterwards.
            Try

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format( _
                    "TaskId={0}, JobState.JobId={1}", TaskId.ToString, JobState.JobId.ToString), True)

                ' Reset the thread objects
                m_ThreadIdForRequest = 0

                ' reset the sourceid, serviceitem..'... (*.ParentSource*)
                m_TaskRequest.SourceId = m_ParentSourceId
                ' The origin fields saved at entry are put back even when a handler changed them.
                m_TaskRequest.ServiceItem = m_ParentSourceAgent
                m_TaskRequest.OriginServiceAccessName = m_ParentAccessName
                m_TaskRequest.OriginComServerName = m_ParentServerName

                ' On cancel, an existing exception is capped at Error severity. If there is none,
                ' a Warning with category Cancelled is created, and that exception then marks the
                ' paths as failed below.
                If CancelAction Then
                    ' The only case that we can set to Cancel in page 1 is when the
                    '   request was from a Restore.OpenBackup and the SourceArchive
                    '   couldn't be located. In that case, don't send the exception
                    If m_TaskRequest.ex IsNot Nothing Then
                        ' Any severity above Error is lowered to Error, so a cancelled request
                        ' never reports more than Error.
                        If m_TaskRequest.ex.EventSeverity > EventSeverity.Error Then
                            m_TaskRequest.ex.EventSeverity = EventSeverity.Error
                        End If
                    Else
                        ' We don't have an exception, but our actionresult cancelled
                        m_TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, _
                            0, MELRADEX_Msg(5797), EventSeverity.Warning, EventCategory.Cancelled, "")
                    End If
                End If

                ' At Warning or higher, every busy, successful or processing path is marked
                ' ActionFailed. For ForwardRequest, every path that is not Undefined is also
                ' marked.
                If m_TaskRequest.ex IsNot Nothing AndAlso m_TaskRequest.ex.EventSeverity >= EventSeverity.Warning Then
                    ' Mark all accessories (including File Ios Paths) with errors
                    If m_TaskRequest.ActionPaths IsNot Nothing Then
                        Dim ActionPathWithException As Boolean
                        For Each ap In (From apath As ActionPath In m_TaskRequest.ActionPaths Where Not apath Is Nothing)
                            If ap.ActionResult = ActionPath.ActionResults.Busy OrElse _
                                    ap.ActionResult = ActionPath.ActionResults.Success OrElse _
                                    ap.ActionResult = ActionPath.ActionResults.Processing OrElse _
                                    (m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.ForwardRequest AndAlso _
                                        ap.ActionResult <> ActionPath.ActionResults.Undefined) Then
                                ap.ActionResult = ActionPath.ActionResults.ActionFailed
                                ' A path keeps its own exception unless it has none or a lower
                                ' one. For example, a path Warning is replaced by a task Error,
                                ' but a path Error is kept when the task has only a Warning.
                                If ap.ResultEx Is Nothing OrElse ap.ResultEx.EventSeverity < m_TaskRequest.ex.EventSeverity Then
                                    ' Don't reset it, if it is already set to a higher value
                                    ap.ResultEx = m_TaskRequest.ex.Clone
                                End If
                                ' Records that at least one path now carries the failure.
                                ActionPathWithException = True
                            End If
                        Next ap
                        ' Once the failure lives on the paths, the task exception is cleared, so
                        ' the response reports errors per path instead of twice.
                        If ActionPathWithException Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Paths marked with failure exceptions. ", True)
                            ' Since we want to logout the task's exception, let's reset it for further processing
                            m_TaskRequest.ex = Nothing
                        End If
                    End If
                Else
                    ' Mark all remaining busy paths as success
                    MarkAllBusyPathsAction(ActionPath.ActionResults.Success)
                End If

                ' This undoes the increment made for copy or compare and lets queued, delayed
                ' copies start now that a slot may be free.
                If ThrottleOpen Then
                    FileIOService.cFileIOService.NumActiveFileCopiesIncrement(-1)
                    FileIOService.cFileIOService.QueueDelayedFileCopies()
                End If

                ' The Throttle flag reflects the service-wide count after this task's own
                ' decrement. A count of 3 against a maximum of 3 sets the flag, and 2 against 3
                ' clears it.
                If FileIOService.cFileIOService.NumActiveFileCopies >= FileIOService.cFileIOService.MaxActiveFileCopies Then
                    m_TaskRequest.Flags = m_TaskRequest.Flags Or ZendaTec.FileTaskRequest.RequestFlags.Throttle
                Else
                    m_TaskRequest.Flags = m_TaskRequest.Flags And (-1 Xor ZendaTec.FileTaskRequest.RequestFlags.Throttle)
                End If

                ' Output the request if logging and this is not a dummy copy task
                '   and a ap.resultex severity >= 50 or the task returns an system error
                If cMELRADEX.cMELRADEXLog.LogIsActive _
                    AndAlso (m_TaskRequest.Flags And ZendaTec.FileTaskRequest.RequestFlags.DummyCopyTask) = 0 _
                    AndAlso Not cMELRADEX.cMELRADEXLog.LogIsOpen Then
                    ' Set when the task exception is Error or worse, or when some path has an
                    ' Error that was not already reflected in a failed, forwarded or inactive
                    ' result.
                    Dim reportError As Boolean
                    If Not m_TaskRequest.ex Is Nothing AndAlso _
                        m_TaskRequest.ex.EventSeverity >= EventSeverity.Error Then
                        reportError = True
                    Else
                        ' Paths that are already ActionFailed, SuccessButForwarded or Inactive are
                        ' skipped, so their errors do not trigger a full request dump.
                        For Each ap In (From apath As ActionPath In m_TaskRequest.ActionPaths Where Not apath Is Nothing)
                            If Not ap.ResultEx Is Nothing AndAlso _
                                ap.ResultEx.EventSeverity >= EventSeverity.Error AndAlso _
                                ap.ActionResult <> ActionPath.ActionResults.ActionFailed AndAlso _
                                ap.ActionResult <> ActionPath.ActionResults.SuccessButForwarded AndAlso _
                                ap.ActionResult <> ActionPath.ActionResults.Inactive Then
                                reportError = True
                                Exit For
                            End If
                        Next ap
                    End If
                    ' The whole request and the wrap trace are written out only in the error case,
                    ' to keep the log small.
                    If reportError Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(m_TaskRequest.ToString, True)
                        cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
                    End If
                End If

                ' SendResponse came from IsResponseRequired, or was forced to True by a failed
                ' forward.
                If SendResponse Then
                    If m_TaskRequest Is Nothing Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Request to return is Nothing.", True)
                    Else
                        m_TaskRequest.SourceId = m_ParentSourceId
                        m_TaskRequest.ServiceItem = m_ParentSourceAgent
                        ' The finished request, with its per-path results and its restored
                        ' identity, goes back to the service.
                        FileIOService.cFileIOService.FileTaskRequestComplete(m_TaskRequest)
                    End If
                End If
                ' Destroy Cloned filehandles for our request
                If CancelAction AndAlso Not m_TaskRequest Is Nothing AndAlso m_TaskRequest.ActionPaths IsNot Nothing Then
                    ' On cancel, each FileIOItem referenced by a path is disposed, so nothing
                    ' stays open after the request is gone.
                    For Each apath In (From ap In m_TaskRequest.ActionPaths Where Not ap Is Nothing)
                        If apath.FileIOGuid <> Guid.Empty Then
                            FileIOItem.DisposeFileIOClass(apath.FileIOGuid)
                        End If
                    Next apath
                End If

                ' Cleanup
                If m_InterTaskRequestsQueue IsNot Nothing Then m_InterTaskRequestsQueue.Clear()
                ' Delta queues and sources are dropped so that a reused task does not carry over
                ' buffers from this request.
                If m_DeltaNeedsQueue IsNot Nothing Then m_DeltaNeedsQueue.Clear()
                If m_DeltaBufferQueue IsNot Nothing Then m_DeltaBufferQueue.Clear()
                m_CopyDeltaSeed = Nothing
                m_CopyDeltaSource = Nothing
                ' Signals the background threads to stop. This is set before the inter-task thread
                ' is woken below, so it sees the flag.
                m_CancelThreads = True

                m_CopyLocalDest = Nothing
                If m_CopyLocalFileIOItems IsNot Nothing Then
                    m_CopyLocalFileIOItems.Clear()
                    ' The dictionary is set to Nothing after clearing, and CopyLocal refills it on
                    ' a later request.
                    m_CopyLocalFileIOItems = Nothing
                End If

                ' Release the requesters (local AND remote)
                m_LockCopyDests.WaitOne()
                ' The remote destination list is cleared under the m_LockCopyDests mutex, because
                ' other threads use it while a copy runs.
                If m_CopyRemoteDests IsNot Nothing Then
                    m_CopyRemoteDests.Clear()
                    m_CopyRemoteDests = Nothing
                End If
                m_LockCopyDests.ReleaseMutex()
                If m_BackgroundDestWriterPauseRequesters IsNot Nothing Then m_BackgroundDestWriterPauseRequesters.Clear()

                ' Waking the thread lets it see m_CancelThreads and exit. The Join waits at most
                ' 5000 ms, and the reference is dropped whether or not the thread has ended.
                If m_InterTaskQueueThread IsNot Nothing Then
                    If m_InterTaskRequestQueueAvailable IsNot Nothing Then m_InterTaskRequestQueueAvailable.Set()
                    m_InterTaskQueueThread.Join(5000)
                    m_InterTaskQueueThread = Nothing
                End If
                m_InterTaskRequestsQueue.Clear()

                ' remove the FileCopyStatus for us so we don't pick up after our request is gone
                SyncLock FileIOService.FileCopyProgressLock
                    ' The status is cleared under FileCopyProgressLock, so a progress reader never
                    ' sees a status for a request that has finished.
                    m_FileCopyStatus = Nothing
                End SyncLock

            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
            End Try

            ' Pops the trace entry pushed at entry, and runs even if the cleanup above threw.
            cMELRADEX.MELRADEX_RoutinePop(StartingRoutineIndex)
        End Try

    End Sub

End Class
