' Opens and closes the destination file for one action path of a copy task, wrapping each open or
' close in a FileIOItem. OpenDestination picks the target name, including a provisional archive
' name for nested destinations, and builds the request flags. It then calls OpenFile, which fills
' a MELRADEXFileRequest, calls FileIOItem.OpenFile and passes the post-open flags and file facts
' back by reference. A successful item is recorded under m_LocalFileIOItemsLock in
' m_CopyLocalFileIOItems, keyed by its GUID, and the GUID is stamped on the path. CloseFile must
' come after that open: it finishes the delta, sends a close utility request, can retry encrypted
' files through ProcessArchiveAlter on a cloned task request, folds I/O counts into the stats and
' always disposes the item. Each routine pairs MELRADEX_RoutinePush with a Pop in its Finally.
Option Strict Off
Option Explicit On

Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra.MELRADEXCommon
Imports ZendaTec.MELRADEXFileCommon
Imports ZendaTec.MELRADEXFileIOCommon
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports MELRADEXBrowseLib
Imports ZendaTec
Imports ZendaTec.MELRADEXFileIOCommon.FileTaskActionFlags
Imports DorleTra.MELRADEXCloudProperties
Imports DorleTra
Imports DorleTra.MELRADEXPathTree
Imports DorleTra.MELRADEXCrypto
Imports System.ServiceModel
Imports MELRADEXVssLibInterface
Imports System.Data.SqlClient

Partial Friend Class FileTask
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when the destination is open and its FileIOItem is registered; on any
    ''' failure the item is disposed instead. The GoTo ExitPoint jumps inside the Try leave through
    ''' the Finally, so registration or disposal always happens before the return.
    ''' </summary>
    Private Function OpenDestination(ByVal ActnPath As ZendaTec.ActionPath, _
                                     ByVal SourceHandle As IntPtr, _
                                     ByVal OriginFileTaskId As Guid) As Boolean
        Dim Proc As Integer
        Dim OpenDestSucceeded As Boolean
        Dim FileNameData As ZendaTec.MELRADEXPathInfo
        Dim Flags As MELRADEXFileRequest.MELRADEX_File_Request_Flags
        Dim FileIO As FileIOItem = Nothing
        Dim ArchVer As Integer

        OpenDestSucceeded = False

        Try
            cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            Proc = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenDestination", -2)
            ' For nested destinations a directory creation failure is only a warning and the open
            ' is still attempted. The first open allocates a unique provisional archive name and
            ' saves the chosen version and the CopyNewArchive flag on the path, so later opens
            ' rebuild the same name with ArchiveBuildName instead of allocating a new version.
            If (ActnPath.Flags And ZendaTec.ActionPath.ActionPathFlags.MakeNestedDest) Then
                Dim Exists As Boolean = False
                Dim Created As Boolean = False

                If Not MakeNestedDirs(ActnPath, Exists, Created) Then CreatePathEvent(ActnPath, EventSeverity.Warning, EventCategory.CopyDelta, String.Format(MELRADEX_Msg(4975), FullPath(ActnPath)))
                If (ActnPath.Flags And ZendaTec.ActionPath.ActionPathFlags.CopyNewArchive) = 0 Then
                    ArchVer = ActnPath.ArchiveVersion
                    FileNameData = New ZendaTec.MELRADEXPathInfo(ArchiveBuildUniqueName(ActnPath, FullPath(ActnPath), ArchInternalTypes.MELRADEX_ProvisionalArchVerType, ArchVer), False, False, ActnPath.RootPath.Length)
                    ActnPath.ArchiveVersion = ArchVer
                    ActnPath.Flags = ActnPath.Flags Or ZendaTec.ActionPath.ActionPathFlags.CopyNewArchive
                Else
                    FileNameData = New ZendaTec.MELRADEXPathInfo(ArchiveBuildName(FullPath(ActnPath), ActnPath.ArchiveVersion, ArchInternalTypes.MELRADEX_ProvisionalArchVerType), False, False, ActnPath.RootPath.Length)
                End If
            Else
                FileNameData = New ZendaTec.MELRADEXPathInfo(FullPath(ActnPath), False, False, ActnPath.RootPath.Length)
            End If
            ' Every destination open asks for the NT backup privilege on top of the path's own
            ' open flags.
            Flags = ActnPath.OpenFlags Or ( _
                    ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Attempt_NT_Backup_Privilege)
            ' Both branches set OPEN_ALWAYS, so the CREATE_ALWAYS start value never reaches the
            ' open; the only difference is that non-SQL files also get the Overwrite flag.
            Dim CreateFlags As CreationFlags = CreationFlags.CREATE_ALWAYS

            If (Flags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_IsMelradexSqlFile) = 0 Then
                Flags = Flags Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Overwrite
                CreateFlags = CreationFlags.OPEN_ALWAYS
            Else
                CreateFlags = CreationFlags.OPEN_ALWAYS
            End If
            ' Backup semantics is added and the read-only attribute is removed from the requested
            ' attributes, so the new file is not marked read-only when it is created.
            Dim ReqAttr As FileFlags = (ActnPath.SuperOpenParams.NewAttributes Or FileFlags.FILE_FLAG_BACKUP_SEMANTICS) And (Not FileFlags.FILE_ATTRIBUTE_READONLY)
            Dim DeltaFileName As String = ""

            ' A compare-to-duplicate open needs a reference file: the prior archive version for a
            ' trusted nested destination, otherwise the SQL seed file. The seed path is plain
            ' concatenation, for example "D:\Dest\" & "Sub\" & "db.mdf", so no separator is added
            ' here.
            If (ActnPath.Flags And ZendaTec.ActionPath.ActionPathFlags.MakeNestedDest) AndAlso (Flags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Trust_File_Exists_Flag) Then
                Flags = Flags Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Compare_To_Duplicate_File
                DeltaFileName = ArchiveBuildName(FullPath(ActnPath), ActnPath.ArchiveVersionPrior, ArchInternalTypes.MELRADEX_ProvisionalArchVerType)
            ElseIf Not String.IsNullOrEmpty(ActnPath.SQLSeedFileName) Then
                Flags = Flags Or ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Compare_To_Duplicate_File
                DeltaFileName = ActnPath.RootPath & m_TaskRequest.Subfolder & ActnPath.SQLSeedFileName
            End If

            ' The item is created before the open so that the Finally can dispose it if any later
            ' step fails.
            FileIO = FileIOItem.CreateFileIOItem(JobState, OriginFileTaskId, DataBlockSize, ThreadPoolClass)
            FileIO.TraceLogId = m_TaskRequest.JobDisplayId

            Dim fileAccess As MELRADEXEnumLib.MELRADEXEnums.AccessFlags = MELRADEXEnumLib.MELRADEXEnums.AccessFlags.GENERIC_WRITE

            'IsMelradexSqlFile if the path came from advanced snapshot
            If ActnPath.OpenFlags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_IsMelradexSqlFile Then
                fileAccess = MELRADEXEnumLib.MELRADEXEnums.AccessFlags.GENERIC_READ
            End If

            ' new code to track the unique file ids
            Dim physicalFileId As Long = 0
            Dim mftFileInstanceId As Long = 0
            Dim mftVolumeid As Long = 0
            ' File identity values are passed only for these three product categories and only
            ' when SourcePathIdx points at a non-null entry inside the array bounds; otherwise all
            ' three stay zero and OpenFile sends no identity string.
            If cMELRADEX.ProductCategory = ProductCategories.MELRADEX_BPRO OrElse cMELRADEX.ProductCategory = ProductCategories.MELRADEX_EDGE OrElse cMELRADEX.ProductCategory = ProductCategories.MELRADEX_PRO Then
                If m_TaskRequest.SourcePathIdx >= 0 AndAlso m_TaskRequest.SourcePathIdx <= UBound(m_TaskRequest.ActionPaths) AndAlso m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx) IsNot Nothing Then

                    physicalFileId = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).FileId
                    mftFileInstanceId = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).InstanceId
                    mftVolumeid = m_TaskRequest.ActionPaths(m_TaskRequest.SourcePathIdx).VolumeId

                End If
            End If

            ' At most two attempts: if the open fails while a template handle was given, the
            ' handle is cleared and the open is retried once without it. A failure with no handle
            ' goes to the error branches.
            Dim PassBestFitFlag As Boolean
            Do
                PassBestFitFlag = False
                MELRADEXCommon.HighResTimer()

                If OpenFile(FileIO, ActnPath, FileNameData, fileAccess, SourceHandle, ShareFlags.None, CreateFlags, ReqAttr, Flags, DeltaFileName, ActnPath.FileRecoverySize, 0, False, False, 0, ActnPath.FileRecoveryLastWriteTime, physicalFileId, mftFileInstanceId, mftVolumeid) = False Then
                    If Not SourceHandle = IntPtr.Zero Then
                        SourceHandle = IntPtr.Zero
                        PassBestFitFlag = True
                    Else
                        ' The failure reported depends on the request flags. Overwrite-allowed
                        ' opens are marked FilesInUse, nested-directory opens log a CreateDir
                        ' error, and anything else invalidates the copy. All three leave with
                        ' False.
                        If Flags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Allow_Overwrite Then
                            CreatePathEvent(ActnPath, EventSeverity.Errors, EventCategory.Files, MELRADEX_Msg(4996))
                            ActnPath.ActionResult = ActionPath.ActionResults.FilesInUse
                            GoTo ExitPoint
                        ElseIf Flags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Make_Nested_Dirs Then
                            Dim ErrMsg As String = MELRADEX_Msg(3870)
                            Dim FileNameData2 As New ZendaTec.MELRADEXPathInfo(FullPath(ActnPath))

                            ' A 12-character name containing "~" has the shape of a short name, so
                            ' extra detail is appended; only names without that shape are also
                            ' marked FilesInUse.
                            If FileNameData2.FileNameAndExt.Contains("~") AndAlso FileNameData2.FileNameAndExt.Length = 12 Then
                                ErrMsg &= MELRADEX_Msg(470, cMELRADEX.MELRADEXErr_Description)
                            End If

                            CreatePathEvent(ActnPath, EventSeverity.Errors, EventCategory.CreateDir, ErrMsg)

                            If (Not FileNameData2.FileNameAndExt.Contains("~")) OrElse FileNameData2.FileNameAndExt.Length <> 12 Then
                                ActnPath.ActionResult = ActionPath.ActionResults.FilesInUse
                            End If
                            GoTo ExitPoint
                        Else
                            InvalidateFileCopy(ActnPath, MELRADEX_Msg(2465))
                            GoTo ExitPoint
                        End If
                    End If
                End If
            Loop While PassBestFitFlag

            'keeps the open options returned by the open for subsequent opens on dest
            ActnPath.OpenFlags = Flags

            OpenDestSucceeded = True
            GoTo ExitPoint
        Catch ex As Exception
            CreatePathEvent(ActnPath, EventSeverity.Errors, EventCategory.IOError, "", ex)
        Finally

            'update the file IO items
            SyncLock m_LocalFileIOItemsLock
                ' Registration happens under the lock so other threads reading the local item list
                ' see the item and both path GUIDs set together. The GUID goes on the passed path
                ' and on the task request's entry at IdxPath, so lookups through either one find
                ' it.
                If OpenDestSucceeded Then
                    ActnPath.FileIOGuid = FileIO.FileIOGuid
                    m_TaskRequest.ActionPaths(ActnPath.IdxPath).FileIOGuid = FileIO.FileIOGuid
                    m_CopyLocalFileIOItems.Add(FileIO.FileIOGuid, FileIO)
                End If
            End SyncLock

            ' Reached for failures and exceptions too; FileIO can still be Nothing if the failure
            ' came before CreateFileIOItem.
            If Not OpenDestSucceeded Then
                If FileIO IsNot Nothing Then FileIOItem.DisposeFileIOClass(FileIO)
            End If

            cMELRADEX.MELRADEX_RoutinePop(Proc)
        End Try

' Both the success and the error GoTo paths land here after the Finally has run.
ExitPoint:
        Return OpenDestSucceeded
    End Function

    ''' <summary>
    ''' Builds one open request, runs it through the FileIOItem and reports any failure as a path
    ''' event. The by-reference optional arguments receive the post-open flags, stream counts, sizes
    ''' and last write time, and they are written even when the open fails.
    ''' </summary>
    Private Function OpenFile(ByVal FileIO As FileIOItem,
                              ByVal ActionPath As ZendaTec.ActionPath,
                              ByVal DestFilePath As ZendaTec.MELRADEXPathInfo,
                              ByVal dwDesiredAccess As AccessFlags,
                              ByVal hTemplate As IntPtr,
                              Optional ByVal dwShareMode As ShareFlags = Nothing,
                              Optional ByVal dwCreationDisposition As CreationFlags = Nothing,
                              Optional ByVal dwFlagsAndAttributes As FileFlags = Nothing,
                              Optional ByRef Flags As ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags = Nothing,
                              Optional ByVal DeltaFileName As String = "",
                              Optional ByRef FileRecoverSize As Long = Nothing,
                              Optional ByRef NumStreams As Integer = Nothing,
                              Optional ByRef HasNonDataStreams As Boolean = Nothing,
                              Optional ByRef EAStreams As Boolean = Nothing,
                              Optional ByRef TotalDataBytes As Long = Nothing,
                              Optional ByRef FileLastWriteTime As Date = #1/1/1900#,
                              Optional ByVal MFTFileId As Long = 0,
                              Optional ByVal MFTInstanceId As Long = 0,
                              Optional ByVal MFTVolumeId As Long = 0) As Boolean

        Dim Proc As Integer
        Dim ret As Boolean = False

        Try
            Proc = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenFile", -2)

            ' Stats are created on demand because FileIOItem.OpenFile is handed the path's
            ' CopyStats.
            If ActionPath.CopyStats Is Nothing Then
                ActionPath.CopyStats = New ZendaTec.CopyStats
            End If


            ' Destination paths opened within 5 seconds of the task's creation get the
            ' OpenForBackup flag. WhenCreated is compared with UtcNow: created 12:00:00 and opened
            ' 12:00:03 gives 12:00:05 > 12:00:03, so the flag is set; at 12:00:06 it is not.
            If m_TaskRequest.WhenCreated.AddSeconds(5) > Date.UtcNow AndAlso Not ActionPath.IsSourcePath Then ActionPath.SuperOpenParams.Flags = ActionPath.SuperOpenParams.Flags Or MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.OpenForBackup

            Dim VOLID As String = ""
            ' The identity travels in TempName as "volume-file-instance", for example volume 3,
            ' file 1200, instance 7 gives "3-1200-7"; a zero file id leaves it empty.
            If MFTFileId <> 0 Then
                VOLID = $"{MFTVolumeId}-{MFTFileId}-{MFTInstanceId}"
            End If


            Dim SuperOpenParams As New ZendaTec.MELRADEXFileRequest
            ' DeltaPath is always set, built from an empty name when no delta comparison was
            ' requested.
            SuperOpenParams.DeltaPath = New ZendaTec.MELRADEXPathInfo(DeltaFileName)

            SuperOpenParams.FileAccess = dwDesiredAccess
            SuperOpenParams.FileDisposition = dwCreationDisposition
            SuperOpenParams.FileFlagsAttr = dwFlagsAndAttributes
            SuperOpenParams.FileHTemplate = hTemplate
            SuperOpenParams.FileName = DestFilePath
            ' The path's secondary request parameters go along, including any OpenForBackup flag
            ' set above.
            SuperOpenParams.FileRequest2 = ActionPath.SuperOpenParams
            SuperOpenParams.FileShareMode = dwShareMode
            SuperOpenParams.Flags = Flags
            SuperOpenParams.TempName = VOLID
            SuperOpenParams.Version = 0


            ' SuperOpenParams is read back after this call: the open can change its Flags and
            ' fills the error code, sizes, stream data and last write time.
            Dim OpenSucceeded As Boolean = FileIO.OpenFile(SuperOpenParams, ActionPath.FtpProperties, Me, ActionPath.CopyStats, m_HashProvider, m_TaskRequest.ThreadPriority)

            ' The failure message is chosen from the flags as they stand after the open.
            ' Overwrite-allowed opens get a fixed message at Errors severity; others carry the
            ' negated error code, for example 32 becomes -32. Either way the event is raised as
            ' Critical CopyWrite.
            If OpenSucceeded = False Then
                Dim ex As MELRADEXException
                'always show smb or local FS open errors
                If SuperOpenParams.Flags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Allow_Overwrite Then
                    ex = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5819), DorleTra.MELRADEXCommon.EventSeverity.Errors, DorleTra.MELRADEXCommon.EventCategory.Files, "")
                Else
                    ex = New MELRADEXException(cMELRADEX, Nothing, -SuperOpenParams.ErrorCode, "", DorleTra.MELRADEXCommon.EventSeverity.Critical, DorleTra.MELRADEXCommon.EventCategory.CopyWrite, "")
                End If
                CreatePathEvent(ActionPath, EventSeverity.Critical, EventCategory.CopyWrite, "", ex)
            Else
                ' A successful open can still leave a non-fatal exception on the item; it becomes
                ' the path's result exception.
                If FileIO.LastMELRADEXException IsNot Nothing Then ActionPath.ResultEx = FileIO.LastMELRADEXException
            End If

            ' If the open dropped the trust-file-exists flag, the path drops it too, so later
            ' opens of this path do not rely on it.
            If (SuperOpenParams.Flags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Trust_File_Exists_Flag) = 0 Then
                ActionPath.OpenFlags = ActionPath.OpenFlags And (Not ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Open_Trust_File_Exists_Flag)
            End If

            'Return the data fetched during the open
            TotalDataBytes = SuperOpenParams.TotalFileSize
            NumStreams = SuperOpenParams.NumStreams
            HasNonDataStreams = SuperOpenParams.HasNonDataStreams
            EAStreams = ((SuperOpenParams.Flags And ZendaTec.MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Copy_EA) <> 0)
            FileRecoverSize = SuperOpenParams.RecoveredFileSize
            ' The returned FILETIME value is converted with Date.FromFileTime, which gives local
            ' time.
            FileLastWriteTime = Date.FromFileTime(SuperOpenParams.LastWriteTime)

            'Set the open flags to what they were after the open is done,
            'just like FileSetSourceDestSize it can be used to update the flags
            Flags = SuperOpenParams.Flags

            ret = OpenSucceeded
            ' Only a successful write open during a copy action asks the service to create any
            ' block task it needs.
            If ret AndAlso (dwDesiredAccess And AccessFlags.GENERIC_WRITE) <> 0 AndAlso m_TaskRequest.FileAction = FileTaskRequest.ActionRequests.MELRADEX_Copy_Files Then
                FileIOService.cFileIOService.CreateAnyNeededCopyBlockTask(m_TaskRequest, JobState)
            End If

        Catch ex As Exception
            CreatePathEvent(ActionPath, EventSeverity.Critical, EventCategory.CopyWrite, "", ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Proc)
        End Try

        Return ret

    End Function


    ''' <summary>
    ''' A Nothing item counts as already closed and returns True with no other work. Otherwise the
    ''' item is disposed in the Finally on every path, so the caller must not use it again. True
    ''' comes only from the stats step after a close that succeeded or was handled.
    ''' </summary>
    Private Function CloseFile(ByRef FileIO As FileIOItem, _
                               ByVal ActnPath As ZendaTec.ActionPath, _
                               Optional Delete As Boolean = False, _
                               Optional CloseSuccess As Boolean = False) _
                               As Boolean
        Dim Proc As Integer
        Dim CloseFileRc As Boolean = False
        If FileIO Is Nothing Then
            CloseFileRc = True
        Else
            Try
                cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
                Proc = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".CloseFile", -2)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"Attempting close on path={m_TaskRequest.FullPath(ActnPath.IdxPath)}{Environment.NewLine}Delete={Delete}, CloseSuccess={CloseSuccess}")
                End If
                'BookKeeping: Left outstd open by access validation on this path.
                If ActnPath.CopyStats Is Nothing Then
                    ActnPath.CopyStats = New ZendaTec.CopyStats
                End If

                ' The delta is finished before the close request so its results land in the path's
                ' CopyStats.
                If FileIO.DeltaClass IsNot Nothing Then
                    FileIO.DeltaClass.CloseFile(ActnPath.CopyStats)
                End If

                Dim CloseUtility As New ZendaTec.MELRADEXFileUtility
                With CloseUtility
                    .Request = ZendaTec.MELRADEXFileUtility.MELRADEX_File_Utility_Req.MELRADEX_FS_Utility_Close_File
                    If Delete Then
                        .Flags = .Flags Or ZendaTec.MELRADEXFileUtility.MELRADEX_File_Utility_Flags.MELRADEX_FS_Utility_Delete
                    End If
                    If CloseSuccess Then
                        .Flags = .Flags Or ZendaTec.MELRADEXFileUtility.MELRADEX_File_Utility_Flags.MELRADEX_File_Util_Copy_Success
                    End If
                    ' ArchiveVersion is an integer used as a condition, so any nonzero version
                    ' adds the archive flag.
                    If ActnPath.ArchiveVersion Then
                        .Flags = .Flags Or ZendaTec.MELRADEXFileUtility.MELRADEX_File_Utility_Flags.MELRADEX_File_Util_Archive_Odd
                    End If
                End With

                ' An encrypted file whose close failed with WriteEncryptedFile and error code -1
                ' is retried through ProcessArchiveAlter on a clone of the task request. In the
                ' clone this path has its EFS flag replaced by plain-text copy and is marked
                ' completed, and every other path is SuccessNoAction so only it is processed.
                If FileIO.FileUtility(CloseUtility, ActnPath.CopyStats, m_HashProvider, FileCopyStatus, m_TaskRequest, ActnPath) = False Then
                    ' retry without a backup semantics open
                    If FileIO.IsEFS AndAlso CloseUtility.EventCategory = EventCategory.WriteEncryptedFile AndAlso CloseUtility.ErrorCode = -1 Then

                        Dim taskRequest = m_TaskRequest.Clone(False, False)
                        For Each ap In From p In taskRequest.ActionPaths Where p IsNot Nothing
                            If ap.IdxPath = ActnPath.IdxPath Then
                                ap.SuperOpenParams.SecFlags = ap.SuperOpenParams.SecFlags And (Not MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.EFS)
                                ap.SuperOpenParams.SecFlags = ap.SuperOpenParams.SecFlags Or MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_SD_Flag_Copy_Plain_Text
                                ap.ActionResult = ActionPath.ActionResults.SuccessActionCompleted
                            Else
                                ap.ActionResult = ActionPath.ActionResults.SuccessNoAction
                            End If
                        Next

                        ' m_TaskRequest is swapped for the clone and swapped back under the
                        ' progress lock, so progress readers never see it half-changed.
                        Dim savedTaskRequest As ZendaTec.FileTaskRequest = m_TaskRequest

                        'prevents FFClient progress from locking up waiting on this code path from completing, its okay as we arent changing anything of significance on the task request itself
                        SyncLock FileIOService.FileCopyProgressLock
                            m_TaskRequest = taskRequest
                        End SyncLock

                        ProcessArchiveAlter()

                        'FFClient progress will no longer block
                        SyncLock FileIOService.FileCopyProgressLock
                            m_TaskRequest = savedTaskRequest
                        End SyncLock


                        'server side
                        If taskRequest.ActionPaths(ActnPath.IdxPath).ActionResult = ActionPath.ActionResults.SuccessSkipped Then GoTo ContinuePoint

                        CreatePathEvent(ActnPath, EventSeverity.Critical, EventCategory.WriteEncryptedFile, MELRADEX_Msg(4997), FileIO.LastMELRADEXException)
                        ActnPath.ActionResult = ActionPath.ActionResults.FilesInUse
                        GoTo ExitPoint
                    Else
                        ' A Files-category failure means the file changed during the close: the
                        ' path gets a warning and FilesInUse, then falls through to the stats step
                        ' with no GoTo, so CloseFile still returns True.
                        If CloseUtility.EventCategory = EventCategory.Files Then
                            ActnPath.ResultEx = New MELRADEXException(cMELRADEX, Nothing, 0, "File change detected during file close. Retry is required", EventSeverity.Warning, CloseUtility.EventCategory, "")
                            ActnPath.ActionResult = ActionPath.ActionResults.FilesInUse
                        Else
                            ' Other failures attach the item's last error and choose a message by
                            ' error number, then return False.
                            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FileIO.LastError, False)
                            If cMELRADEX.MELRADEXErr_Number = -5 Then
                                CreatePathEvent(ActnPath, EventSeverity.Critical, CloseUtility.EventCategory, MELRADEX_Msg(4983), cMELRADEX.MELRADEXErr_LastException)
                                ' problems in creating an EFS (or other) file on the destination system
                            ElseIf cMELRADEX.MELRADEXErr_Number = -183 AndAlso Len(m_TaskRequest.PrimaryFileName) <= 12 AndAlso
                                   Len(m_TaskRequest.PrimaryFileName) >= 8 AndAlso m_TaskRequest.PrimaryFileName.Substring(6, 1) = "~" Then
                                CreatePathEvent(ActnPath, EventSeverity.Critical, CloseUtility.EventCategory, "You might have a conflict between short and long file names where this short name conflicts with an existing long file name. ", cMELRADEX.MELRADEXErr_LastException)
                            ElseIf FileIO.LastMELRADEXException Is Nothing Then
                                CreatePathEvent(ActnPath, EventSeverity.Critical, CloseUtility.EventCategory, "", cMELRADEX.MELRADEXErr_LastException)
                            Else
                                CreatePathEvent(ActnPath, EventSeverity.Critical, CloseUtility.EventCategory, "", FileIO.LastMELRADEXException)
                            End If

                            GoTo ExitPoint
                        End If
                    End If
                End If

ContinuePoint:
                ' Task totals add up across every file closed, while the per-path stats below are
                ' overwritten with this item's counts.
                m_TaskRequest.BlocksTransmitted += FileIO.NumberOfIOs
                m_TaskRequest.BytesCopied += FileIO.AllStreamsSum

                'BookKeeping: Handle per path stats here
                With ActnPath.CopyStats
                    .BlocksCopied = FileIO.NumberOfIOs
                    .BytesCopied = FileIO.AllStreamsSum
                    ' Both the copied and the all-streams byte counts take AllStreamsSum; only the
                    ' data stream count is kept apart.
                    .BytesProcessedAllStreams = FileIO.AllStreamsSum
                    .BytesProcessedDataStream = FileIO.DataStreamSum
                End With

                CloseFileRc = True
                GoTo ExitPoint

            Catch ex As Exception
                CreatePathEvent(ActnPath, EventSeverity.Critical, EventCategory.IOError, "", ex)
            Finally
                ' Runs after the GoTo exits as well, so every path through a non-null item
                ' disposes it.
                FileIOItem.DisposeFileIOClass(FileIO)
                cMELRADEX.MELRADEX_RoutinePop(Proc)
            End Try
        End If
ExitPoint:
        Return CloseFileRc

    End Function


    ''' <summary>
    ''' Resets the by-reference outputs and moves CurFilePosition by the recorded data bytes,
    ''' returning the RetVal result, which stays False.
    ''' </summary>
    Private Function ReadFileData(ByRef Buffer As IntPtr,
                                  ByRef BufferSize As Integer,
                                  ByVal NumberOfBytesToRead As Integer,
                                  ByRef NumberOfBytesRead As Integer,
                                  ByRef DataBytesRead As Integer,
                                  ByVal FileSetIdx As Integer,
                                  ByRef CurFilePosition As Long,
                                  Optional ByRef BlockOffset As Long = Nothing,
                                  Optional ByRef BlockType As Integer = Nothing,
                                  Optional ByRef DataBytes As Integer = Nothing) As Boolean

        Dim Proc As Integer
        Dim RetVal As Boolean = False

        Try
            Proc = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReadFileData", -2)

            ' The counts are zeroed first so callers see defined values even if an exception
            ' follows.
            NumberOfBytesRead = 0
            DataBytesRead = 0
            BlockType = 0

            ' BookKeeping: save the offset in the file we are reading at, from org call.
            BlockOffset = CurFilePosition

            NumberOfBytesRead = DataBytesRead

            CurFilePosition = BlockOffset
            DataBytes = NumberOfBytesRead 'This is ReadBytes.
            CurFilePosition = CurFilePosition + DataBytes


        Catch ex As Exception
            CreatePathEvent(m_CurActionPath, EventSeverity.Critical, EventCategory.IOError, "", ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(Proc)
        End Try

        Return RetVal

    End Function

End Class
