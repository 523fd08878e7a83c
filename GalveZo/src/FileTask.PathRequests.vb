Imports ZendaTec
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXEnumLib

''' <summary>The actions ProcessRequest dispatches to that act on each Busy path of the request, one by one.</summary>
Partial Friend Class FileTask

    ''' <summary>The Busy paths of the request; the source too unless DestinationsOnly.</summary>
    Private Function BusyPaths(Optional ByVal DestinationsOnly As Boolean = False) As List(Of ActionPath)
        ' The query is turned into a list once, so later changes to a path's ActionResult do not
        ' change which paths a caller walks. Null entries and paths that are no longer Busy are
        ' skipped, and with DestinationsOnly the source path is skipped too.
        Return (From ap In m_TaskRequest.ActionPaths Where ap IsNot Nothing AndAlso ap.ActionResult = ActionPath.ActionResults.Busy AndAlso
                                                          Not (DestinationsOnly AndAlso ap.IsSourcePath)).ToList()
    End Function

    ''' <summary>Runs Action on each Busy path as m_CurActionPath; an exception becomes that path's event.</summary>
    Private Sub ForEachBusyPath(ByVal RoutineName As String, ByVal Action As Action(Of ActionPath), Optional ByVal DestinationsOnly As Boolean = False)
        ' The routine is pushed under ModuleName plus the caller's name and popped in the Finally,
        ' so it is popped on every exit, including an exception or a cancel.
        Dim RoutineId As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName, -2)
        Try
            ' The Busy list is built once, before the first action runs. A path whose result
            ' changes while earlier paths are handled is still visited, which is why
            ' ProcessFolderExists checks Busy again.
            For Each ap As ActionPath In BusyPaths(DestinationsOnly)
                ' Cancellation is checked before each path. Paths after the cancel are not touched
                ' and keep their Busy result.
                If CancelAction Then Exit For
                ' This is set just before the action and cleared in the Finally, so
                ' m_CurActionPath names a path only while that path's action runs.
                m_CurActionPath = ap
                ' Actions can then count into CopyStats without first checking it for Nothing.
                If ap.CopyStats Is Nothing Then ap.CopyStats = New CopyStats()
                Try
                    ' An exception thrown by one path's action is caught here and does not stop
                    ' the loop over the remaining paths.
                    Action(ap)
                Catch ex As Exception
                    ' The exception is recorded on that path only, as a Severe event in the
                    ' SourceErr category, and the loop moves on.
                    CreatePathEvent(ap, EventSeverity.Severe, EventCategory.SourceErr, "", ex)
                End Try
            Next
        Finally
            ' This is cleared even when an action throws or the loop ends on cancel, so no stale
            ' path is left for later code.
            m_CurActionPath = Nothing
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

    ''' <summary>Deletes the file, or the folder (with its contents when the path's flags say so), of each path.</summary>
    Private Sub ProcessDelete()
        ForEachBusyPath("ProcessDelete", Sub(ap)
                                              ' IsFolder belongs to the whole request, so every
                                              ' Busy path goes down the same branch.
                                              If m_TaskRequest.IsFolder Then
                                                  ' RemoveDirectory is called with no path argument.
                                                  ' At this point the current path is the one held in
                                                  ' m_CurActionPath.
                                                  RemoveDirectory()
                                              Else
                                                  DeleteFile(ap)
                                              End If
                                          End Sub)
    End Sub

    ''' <summary>Archive entries are files of their own: deleting one deletes that file.</summary>
    Private Sub ProcessArchiveDelete()
        ' There is no IsFolder check here, so every entry is deleted as a file.
        ForEachBusyPath("ProcessArchiveDelete", Sub(ap) DeleteFile(ap))
    End Sub

    ''' <summary>Alters the attributes and times of archive entries as of any other path.</summary>
    Private Sub ProcessArchiveAlter()
        ' Archive entries take exactly the same path as ordinary paths, with no changes of their
        ' own.
        ProcessAlter()
    End Sub

    ''' <summary>Each path's result: Success when its file is there, NotFound when it is not.</summary>
    Private Sub ProcessFileExists()
        ' The result is assigned after FileExists returns. Any ActionFailed result set by an event
        ' inside FileExists is therefore replaced, and the path reads NotFound while its ResultEx
        ' stays attached.
        ForEachBusyPath("ProcessFileExists", Sub(ap) ap.ActionResult = If(FileExists(ap), ActionPath.ActionResults.Success, ActionPath.ActionResults.NotFound))
    End Sub

    ''' <summary>Each path's result: Success when its folder is there, NotFound when it is not.</summary>
    Private Sub ProcessFolderExists()
        ForEachBusyPath("ProcessFolderExists", Sub(ap)
                                                   ' This re-check is needed because the Busy list was
                                                   ' built before any path was handled.
                                                   If ap.ActionResult <> ActionPath.ActionResults.Busy Then Return
                                                   ' The path is passed in as well, so FolderExists can
                                                   ' record an event on it or change its result.
                                                   Dim Found As Boolean = FolderExists(New MELRADEXPathInfo(FullPath(ap), False), ap)
                                                   ' The result is set only if the path is still Busy.
                                                   ' A failure that FolderExists recorded is kept,
                                                   ' unlike in ProcessFileExists.
                                                   If ap.ActionResult = ActionPath.ActionResults.Busy Then ap.ActionResult = If(Found, ActionPath.ActionResults.Success, ActionPath.ActionResults.NotFound)
                                               End Sub)
    End Sub

    Private Function FileExists(ByVal ActnPath As ActionPath) As Boolean
        ' An FTP path is answered by a pooled FTP connection. The connection is released in the
        ' Finally even if the check throws.
        If ActnPath.IsFTP Then
            Dim Ftp As MELRADEXFtp = MELRADEXFtp.GetFTPConnection(ActnPath.FtpProperties)
            Try
                Return Ftp.FileExists(FullPath(ActnPath), JobState)
            Finally
                MELRADEXFtp.ReleaseFTPConnection(Ftp)
            End Try
        End If
        ' Each local check uses its own FileIOItem, which is disposed in the Finally whatever the
        ' outcome.
        Dim FileIO As FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
        Try
            Dim Found As Boolean = FileIO.FileExists(New MELRADEXPathInfo(FullPath(ActnPath), False))
            Select Case FileIO.LastError
                ' Success, file not found and path not found are all normal answers and raise no
                ' event. Any other code, such as access denied, returns Found as False and also
                ' records a Severe PathErr event.
                Case WinAPIs.APIErrors.ERROR_SUCCESS, WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND, WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND
                Case Else
                    ' The error code is attached first. The exception built from it is then read
                    ' back through MELRADEXErr_LastException for the path event.
                    cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FileIO.LastError)
                    CreatePathEvent(ActnPath, EventSeverity.Severe, EventCategory.PathErr, "", cMELRADEX.MELRADEXErr_LastException)
            End Select
            Return Found
        Finally
            FileIOItem.DisposeFileIOClass(FileIO)
        End Try
    End Function

    ''' <summary>Makes the folder of each path, with the folders above it that are missing.</summary>
    Private Sub ProcessCreateFolder()
        ' The True argument means destinations only, so no folder is ever made for the source
        ' path.
        ForEachBusyPath("ProcessCreateFolder", Sub(ap)
                                                   Dim AlreadyExists As Boolean, Created As Boolean
                                                   ' The already-exists and created flags are not used
                                                   ' here. Only failure matters, and it is reported
                                                   ' with message 4975 formatted with the full path.
                                                   If Not MakeNestedDirs(ap, AlreadyExists, Created) Then
                                                       CreatePathEvent(ap, EventSeverity.Error, EventCategory.CreateDir, String.Format(MELRADEX_Msg(4975), FullPath(ap)))
                                                   End If
                                               End Sub, True)
    End Sub

    ''' <summary>Makes the folder of a path and the missing folders above it; FolderAlreadyExists when there was nothing to make.</summary>
    Private Function MakeNestedDirs(ByVal ActnPath As ActionPath, ByRef FolderAlreadyExists As Boolean, ByRef FolderCreated As Boolean) As Boolean
        ' TempFolderCreated is only a required argument of both MakeNestedDirs calls, and its
        ' value is never returned to the caller.
        Dim TempFolderCreated As Boolean
        ' This repeats the CopyStats check in ForEachBusyPath for callers that do not come through
        ' it.
        If ActnPath.CopyStats Is Nothing Then ActnPath.CopyStats = New CopyStats()
        If ActnPath.IsFTP Then
            Dim Ftp As MELRADEXFtp = MELRADEXFtp.GetFTPConnection(ActnPath.FtpProperties)
            Try
                ' The FTP call gets the length of the path's root part, adds the folders it makes
                ' into CopyStats, and sets FolderCreated.
                Dim Made As Boolean = Ftp.MakeNestedDirs(FullPath(ActnPath), Len(ActnPath.RootPath), FolderCreated, TempFolderCreated, ActnPath.CopyStats, JobState)
                ' For FTP, "already exists" means the call succeeded and NumFolders is still 0.
                ' For example, two folders made leaves NumFolders at 2, so this gives False.
                FolderAlreadyExists = Made AndAlso ActnPath.CopyStats.NumFolders = 0
                Return Made
            Finally
                MELRADEXFtp.ReleaseFTPConnection(Ftp)
            End Try
        End If
        Dim FileIO As FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
        Try
            Dim Made As Boolean = FileIO.MakeNestedDirs(New MELRADEXPathInfo(FullPath(ActnPath), False), Nothing, FolderCreated, TempFolderCreated, ActnPath.CopyStats)
            ' For local paths, "already exists" is taken from FolderCreated instead: a success
            ' with FolderCreated False gives True.
            FolderAlreadyExists = Made AndAlso Not FolderCreated
            ' Only the local branch attaches FileIO.LastError when the call fails.
            If Not Made Then cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FileIO.LastError)
            Return Made
        Finally
            FileIOItem.DisposeFileIOClass(FileIO)
        End Try
    End Function

    ''' <summary>Makes an empty file at each destination path, replacing one that is there.</summary>
    Private Sub ProcessCreateFile()
        ForEachBusyPath("ProcessCreateFile", Sub(ap)
                                                 Dim FileIO As FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
                                                 ' CREATE_ALWAYS with GenericWrite and no sharing
                                                 ' replaces any file already at the path. Closing it
                                                 ' straight away leaves a zero-length file.
                                                 If OpenFile(FileIO, ap, New MELRADEXPathInfo(FullPath(ap), False), MELRADEXEnums.AccessFlags.GenericWrite, IntPtr.Zero,
                                                             MELRADEXEnums.ShareFlags.None, MELRADEXEnums.CreationFlags.CREATE_ALWAYS) Then
                                                     CloseFile(FileIO, ap, False, True)
                                                 End If
                                                 FileIOItem.DisposeFileIOClass(FileIO)
                                             End Sub, True)
    End Sub

    ''' <summary>Closes the files the request's paths hold open (their FileIOGuid).</summary>
    Private Sub ProcessCloseFiles()
        ForEachBusyPath("ProcessCloseFiles", Sub(ap)
                                                 ' The FileIOGuid comes from an earlier
                                                 ' ProcessOpenFiles. A Guid with no live item gives
                                                 ' Nothing, and nothing is closed.
                                                 Dim FileIO As FileIOItem = FileIOItem.GetFileIOClass(ap.FileIOGuid, ThreadPoolClass)
                                                 ' The last argument is True only when the request is
                                                 ' CloseDestination.
                                                 If FileIO IsNot Nothing Then CloseFile(FileIO, ap, False, m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.CloseDestination)
                                                 ' The Guid is cleared whether or not an item was
                                                 ' found, so later utility or close requests on this
                                                 ' path find nothing.
                                                 ap.FileIOGuid = Guid.Empty
                                             End Sub)
    End Sub

    ''' <summary>Each path whose file this agent holds open for the job gets the FileIOGuid of that item.</summary>
    Private Sub ProcessOpenFiles()
        ForEachBusyPath("ProcessOpenFiles", Sub(ap)
                                                Dim Path As String = FullPath(ap)
                                                ' The match is case-insensitive on FilePath among
                                                ' the items open for this job, and the first match
                                                ' wins.
                                                Dim Open As FileIOItem = FileIOItem.OpenItems(JobState).FirstOrDefault(Function(i) String.Compare(i.FilePath, Path, True) = 0)
                                                ap.FileIOGuid = If(Open Is Nothing, Guid.Empty, Open.FileIOGuid)
                                                ' A path with no open item gets NotFound and an
                                                ' empty Guid.
                                                If Open Is Nothing Then ap.ActionResult = ActionPath.ActionResults.NotFound
                                            End Sub)
    End Sub

    ''' <summary>Runs the utility request on the file each path holds open.</summary>
    Private Sub ProcessFileUtility(ByVal Utility As MELRADEXFileUtility)
        ForEachBusyPath("ProcessFileUtility", Sub(ap)
                                                  Dim FileIO As FileIOItem = FileIOItem.GetFileIOClass(ap.FileIOGuid, ThreadPoolClass)
                                                  ' This happens when the path's FileIOGuid was never
                                                  ' set by ProcessOpenFiles or was already cleared by
                                                  ' ProcessCloseFiles.
                                                  If FileIO Is Nothing Then
                                                      CreatePathEvent(ap, EventSeverity.Error, EventCategory.UnexpectedError, "FileIOItem not found. ")
                                                  ElseIf Not FileIO.FileUtility(Utility, ap.CopyStats, m_HashProvider, m_FileCopyStatus, m_TaskRequest, ap) Then
                                                      cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, Utility.ErrorCode)
                                                      ' The utility's own EventCategory is used when it is
                                                      ' set. A zero category falls back to FileIOError.
                                                      CreatePathEvent(ap, EventSeverity.Error, If(Utility.EventCategory <> 0, Utility.EventCategory, EventCategory.FileIOError), "", cMELRADEX.MELRADEXErr_LastException)
                                                  End If
                                              End Sub)
    End Sub

    ''' <summary>Positions the source and destinations of a copy at the point it resumes from.</summary>
    Private Sub ProcessPrepareToCopy()
        ' A request with no FileUtility resumes from offset 0. If preparation fails, every path
        ' still Busy is marked ActionFailed.
        If Not PrepareToCopy(If(m_TaskRequest.FileUtility Is Nothing, 0, m_TaskRequest.FileUtility.FileOffset)) Then MarkAllBusyPathsAction(ActionPath.ActionResults.ActionFailed)
    End Sub

    ''' <summary>Each path's current attributes, size and last write time, in its SuperOpenParams.</summary>
    Private Sub ProcessPathInfo()
        ForEachBusyPath("ProcessPathInfo", Sub(ap)
                                               ' The search is built for this one path, carrying
                                               ' its FTP flag and properties, so FTP paths are
                                               ' looked up the same way as local ones.
                                               Dim FindData As New MELRADEXFindData With {.SearchPath = New MELRADEXPathInfo(FullPath(ap), False), .IsFTPPath = ap.IsFTP, .FtpProperties = ap.FtpProperties}
                                               Dim FileIO As FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
                                               Try
                                                   If Not FileIO.GetFindData(FindData) Then
                                                       ap.ActionResult = ActionPath.ActionResults.NotFound
                                                   Else
                                                       ' Only the first member is read, after GetFindData
                                                       ' has reported success.
                                                       With FindData.FindDataMembers(0)
                                                           ap.SuperOpenParams.CurAttributes = .dwFileAttributes
                                                           ap.SuperOpenParams.CurFileSize = .FileSize
                                                           ap.SuperOpenParams.CurLastWriteTime = .ftLastWriteTime
                                                       End With
                                                   End If
                                               Finally
                                                   FileIOItem.DisposeFileIOClass(FileIO)
                                               End Try
                                           End Sub)
    End Sub

    ''' <summary>The details of this computer (name, Windows version, domain) on each path's server.</summary>
    Private Sub ProcessServerInfo()
        ' Every Busy path gets this computer's own name, whatever server its path names.
        ForEachBusyPath("ProcessServerInfo", Sub(ap) ap.ServerName = MachineName.LocalMachine.ComputerName)
    End Sub

    ''' <summary>The volume of VolumeInfo.Path: its label, file system, kind and free space.</summary>
    Private Sub ProcessVolumeInfo(ByVal VolumeInfo As MELRADEXVolumeInfoData)
        Try
            ' Only the root of the path is used. For example, C:\data\x.txt gives C:\. DriveInfo
            ' throws for an invalid root or a drive that is not ready.
            Dim Drive As New IO.DriveInfo(IO.Path.GetPathRoot(VolumeInfo.Path))
            With VolumeInfo
                .VolumeName = Drive.VolumeLabel
                .FileSystemType = Drive.DriveFormat
                ' DriveType is passed back as the integer value of the .NET DriveType enumeration.
                .DriveType = CInt(Drive.DriveType)
                .FreeBytesAvailable = Drive.AvailableFreeSpace
                .TotalNumberOfFreeBytes = Drive.TotalFreeSpace
                .ErrorCode = 0
            End With
        Catch ex As Exception
            ' Every failure, whatever its kind, is reported as path not found, and the exception
            ' itself goes to CreateTaskException.
            VolumeInfo.ErrorCode = WinAPIs.APIErrors.ERROR_PATH_NOT_FOUND
            CreateTaskException(ex)
        End Try
    End Sub

    ''' <summary>Starts a listing (FindData.FileIOGuid names it from now on) and returns its first block.</summary>
    Private Sub ProcessFindFirst(ByVal FindData As MELRADEXFindData)
        ' The item is not disposed here. Its Guid goes back in FindData so ProcessFindNext can
        ' find it again, and ProcessFindClose disposes it.
        Dim FileIO As FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
        FindData.FileIOGuid = FileIO.FileIOGuid
        FileIO.PathServerName = FindData.ServerName
        ReturnFindBlock(FindData, FileIO, True)
    End Sub

    ''' <summary>Returns the next block of the listing FindData.FileIOGuid names.</summary>
    Private Sub ProcessFindNext(ByVal FindData As MELRADEXFindData)
        Dim FileIO As FileIOItem = FileIOItem.GetFileIOClass(FindData.FileIOGuid, ThreadPoolClass)
        ' The listing was already closed, for example by an empty block in ReturnFindBlock, or was
        ' never opened.
        If FileIO Is Nothing Then
            FindData.ErrorCode = WinAPIs.APIErrors.ERROR_INVALID_DATA
            CreateTaskException(New MELRADEXException(cMELRADEX, Nothing, 0, "The listing no longer exists. ", EventSeverity.Error, EventCategory.FileSystem, ""))
            Return
        End If
        ReturnFindBlock(FindData, FileIO, False)
    End Sub

    Private Sub ReturnFindBlock(ByVal FindData As MELRADEXFindData, ByVal FileIO As FileIOItem, ByVal First As Boolean)
        Dim FileList As New Queue(Of MELRADEXFindDataMember)
        ' The room left for entries is the block size minus the request overhead and minus the
        ' FindData fields, so one reply fits in one block.
        Dim DataSize As Integer = DataBlockSize - FileTaskRequest.SerializedOverheadSize - MELRADEXFindData.ClassSizeWithoutDataMembers
        Dim FileIOError As Boolean
        Dim Found As Boolean = If(First, FileIO.FindFirstFile(FindData, FileList, DataSize, FileIOError), FileIO.FindNextFile(FindData, FileList, DataSize, FileIOError))
        ' Whatever entries were gathered are returned, even when the find call failed.
        FindData.FindDataMembers = FileList.ToArray()
        If Not Found OrElse FileIOError Then
            ' The item's own exception is preferred. Failing that, FindData.ErrorCode is attached.
            ' When neither is set, as at a plain end of the listing, no exception is raised.
            If FileIO.LastMELRADEXException IsNot Nothing Then
                CreateTaskException(FileIO.LastMELRADEXException)
            ElseIf FindData.ErrorCode <> 0 Then
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FindData.ErrorCode)
                CreateTaskException(cMELRADEX.MELRADEXErr_LastException)
            End If
        End If
        ' An empty block ends the listing. Its item is disposed, so a later FindNext on the same
        ' Guid gets ERROR_INVALID_DATA.
        If FileList.Count = 0 Then ProcessFindClose(FindData)
    End Sub

    ''' <summary>Ends the listing FindData.FileIOGuid names.</summary>
    Private Sub ProcessFindClose(ByVal FindData As MELRADEXFindData)
        Dim FileIO As FileIOItem = FileIOItem.GetFileIOClass(FindData.FileIOGuid, ThreadPoolClass)
        ' A listing that is already closed or unknown is left alone, so closing it twice does
        ' nothing.
        If FileIO Is Nothing Then Return
        FileIO.FindClose(FindData)
        FileIOItem.DisposeFileIOClass(FileIO)
    End Sub

    ''' <summary>The one entry FindData.SearchPath names, in FindData.FindDataMembers.</summary>
    Private Sub ProcessGetFindData(ByVal FindData As MELRADEXFindData)
        Dim FileIO As FileIOItem = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
        Try
            ' File not found is a normal answer and is left in FindData for the caller. Only other
            ' failures raise a task exception.
            If Not FileIO.GetFindData(FindData) AndAlso FindData.ErrorCode <> WinAPIs.APIErrors.ERROR_FILE_NOT_FOUND Then
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FindData.ErrorCode)
                CreateTaskException(cMELRADEX.MELRADEXErr_LastException)
            End If
        Finally
            ' This item exists only for this one lookup and is always disposed here.
            FileIOItem.DisposeFileIOClass(FileIO)
        End Try
    End Sub

End Class
