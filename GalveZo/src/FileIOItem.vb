' Opens one file for a copy step on behalf of a file task and records the choices it made back
' into the request. The result is one of four things: a plain FileStream over a CreateFile handle,
' a backup-API stream, an EFS stream, or an FTP connection. OpenFile first closes any earlier open
' and resets the per-open counters. It then derives member state (delta, security, backup, VSS,
' temp path) from the request flags before any handle exists. Control moves through the labels
' Reset, Reopen and TryOpen, which the error handling jumps back to, and every failure jumps to
' ExitFunction with m_LastError set. The Finally block writes the caller-visible outcome (flags,
' share mode, size, error code, delta setup, large-file preallocation), and the Boolean result is
' True exactly when m_LastError ends as success.
Option Strict On
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports DorleTra.MELRADEXCommon
Imports DorleTra
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.WinAPIs
Imports System.Text
Imports System.Threading
Imports ZendaTec
Imports MELRADEXLicenseLib4.Constants
Imports MELRADEXLicenseLib4.MELRADEXCrypto
Imports MELRADEXComServiceSetLib
Imports GalveZo.FileTask
Imports MELRADEXThrottleLib.MELRADEXThrottleMonitor


Partial Friend Class FileIOItem
    Implements IDisposable

#Region "Open and Close File"

    ''' <summary>
    ''' Returns True when m_LastError ends as ERROR_SUCCESS, and the same code is copied to
    ''' FileRequest.ErrorCode. FileRequest is both input and output: its Flags, TempName,
    ''' FileShareMode, TotalFileSize, NumStreams, HasNonDataStreams and RecoveredFileSize may all be
    ''' rewritten. ThreadPriority only affects the I/O priority hint set after a local open.
    ''' </summary>
    Public Function OpenFile(ByVal FileRequest As MELRADEXFileRequest, ByVal FtpProperties As MELRADEXFtpProperties, ByVal ParentTask As FileTask, _
                             ByVal CopyStats As CopyStats, ByVal HashProvider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider, Optional ByVal ThreadPriority As Threading.ThreadPriority = Threading.ThreadPriority.Normal) As Boolean

        ' Return TRUE if file is open.

        Dim TraceLogId As Integer
        Dim ReturnOK As Boolean
        Dim NewPosition As Long
        Dim IsTempName As Integer = 0
        ' Captures the caller's TempName before it may be cleared for read opens; a non-empty
        ' value selects the temp-name reuse branch further down.
        Dim TempFilePath As String = FileRequest.TempName

        Dim AddOpenAccess As AccessFlags = CType(0, AccessFlags)
        ' Deadline for the ERROR_NETNAME_DELETED retries in both the destination lock loop and the
        ' main open. Each retry sleeps 3000 ms and is allowed only while HighResTimer is still
        ' below this value, so both loops share one budget.
        Dim Timeout As Double = HighResTimer() + 60000
        ' Counts ERROR_PATH_NOT_FOUND retries across jumps back to Reopen. It is not reset there,
        ' so at most three such retries happen per call.
        Dim PathNotFoundCount As Integer = 0
        ' Allows at most one switch to a VSS-based open after a sharing violation. It is set to
        ' False whenever the VSS branch runs, so the GoTo Reset retry cannot repeat.
        Dim UseAdvancedOpenFile As Boolean

        Try

            ' Paired with MELRADEX_RoutinePop in the Finally block, so the trace entry is popped
            ' on success, failure and rethrow alike.
            TraceLogId = cMELRADEX.MELRADEX_RoutinePush _
                (ModuleName & ".OpenFile", -2)

            ' Any previous handle or stream of this object is closed before the per-open state
            ' below is reset, so counters of an old file are not carried into the new one.
            CloseFile(CopyStats, False, True)

            m_TimeOfOpen = HighResTimer()

            m_LastError = 0
            m_BytesLeftInStream = 0

            m_StreamNumber = 0
            ' Only set again when a temp-checked write open finds an existing file, so a size from
            ' an earlier attempt cannot be reported back.
            FileRequest.RecoveredFileSize = 0

            EOF = False
            m_PrimaryStream = True

            m_NumIOs = 0
            m_TotalReads = 0
            m_TotalWrites = 0
            m_TotalReadBytes = 0

            m_DataStreamBytesWritten = 0
            m_AllStreamsBytesWritten = 0
            m_SecurityStreamWritten = False

            ' Conditionalize RDC.
            FileRequest.Flags = _
                    CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.OpenLockedFileForHashOrDelta), MELRADEXFileRequest.MELRADEX_File_Request_Flags)

            ' These request flags are cleared on every open and nothing later in this method sets
            ' them again, so they never appear in the flags returned to the caller.
            FileRequest.Flags = _
                    CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.ObtainFileIDForHardLink Or _
                                                                 MELRADEXFileRequest.MELRADEX_File_Request_Flags.VerifyLockedContentsSame), MELRADEXFileRequest.MELRADEX_File_Request_Flags)

            ' Any FTP properties object switches the whole open to the FTP path; in that case no
            ' local CreateFile is made.
            m_IsFtp = (FtpProperties IsNot Nothing)

            ' m_RDCSupported is member state that outlives the call: once a COM error during delta
            ' setup clears it, every later open on this object strips the delta flag here.
            If m_RDCSupported = False Then
                ' Change not to use Delta Compression
                FileRequest.Flags = _
                    CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRemoteDeltaCompression), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
            End If
            ' Delta is on only if the caller asked for it and RDC is still supported. The result
            ' later drives hash setup at TryOpen and delta object creation in Finally.
            m_DeltaSupport = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRemoteDeltaCompression) <> 0) AndAlso m_RDCSupported
            ' Write opens (push) additionally require the originating agent to be known and at
            ' least the minimum version; read opens skip this check.
            If (m_DeltaSupport AndAlso ((CInt(FileRequest.FileAccess) And CInt(AccessFlags.GenericWrite)) <> 0)) Then
                ' Old agents only support delta for push.
                Dim MinDeltaPushVersion As Integer = cMELRADEX.BytesToInt(New Byte() {7, 2, 7, 10})
                Dim ComService As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(ParentTask.CurrentFileTaskRequest.OriginComServerName)
                ' A missing service entry counts as an old agent, so delta is also dropped when
                ' the origin computer is not in the service set; the log line then shows an empty
                ' version.
                If ComService Is Nothing OrElse ComService.AgentVersion < MinDeltaPushVersion Then
                    ' push is being performed by an old agent.
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Suppressing deltas for old agent Version={0}. ", If(ComService Is Nothing, "", ComService.FileSvcDLLVersion)), True, True)
                    m_DeltaSupport = False
                    FileRequest.Flags = _
                        CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRemoteDeltaCompression), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
                End If

            End If


            ' The security flags are read once here. They later decide both the extra access
            ' rights on the handle and the arguments passed to the backup stream.
            m_BackupSecurity = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.BackupSecurity) <> 0)
            m_RestoreSecurity = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.RestoreSecurity) <> 0)
            m_CopySecurity = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CopySecurity) <> 0)
            m_UseVSS = False
            m_PreserveOutputFile = False
            ' When the request carries no FileRequest2, m_FileRequest2 is left as it was; every
            ' later check of it tests for Nothing first.
            If FileRequest.FileRequest2 IsNot Nothing Then
                m_FileRequest2 = FileRequest.FileRequest2

            End If

            ' Make sure we only open a file one time.

            FileRequest.Flags = _
                    CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.MustCreateFile Or _
                                                                 MELRADEXFileRequest.MELRADEX_File_Request_Flags.DestinationDeleted Or _
                                                                 MELRADEXFileRequest.MELRADEX_File_Request_Flags.DestinationFileChanged), MELRADEXFileRequest.MELRADEX_File_Request_Flags) ' Turn off result flags

            ' Logging only: builds a readable summary of the requested access, the share mode and
            ' the FileRequest2 flags. A share mode with neither the Read nor the Write bit is
            ' shown as Exclusive Use.
            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                Dim Src As New StringBuilder
                Src.AppendFormat("Open File: InternalPath={0}, m_IsFtp={1}, ThreadPriority={2}", _
                                 FileRequest.FileName.InternalPath, m_IsFtp, ThreadPriority)
                Src.Append(Environment.NewLine)
                Dim FileAccess As String = ""
                If (FileRequest.FileAccess And AccessFlags.GenericRead) <> 0 Then
                    FileAccess = "Read"
                    If (FileRequest.FileAccess And AccessFlags.GenericWrite) <> 0 Then
                        FileAccess += " and Write"
                    End If
                ElseIf (FileRequest.FileAccess And AccessFlags.GenericWrite) <> 0 Then
                    FileAccess = "Write"
                End If
                Src.AppendFormat("File Access={0} {1}", FileAccess, FileRequest.FileAccess)
                Dim FileShareMode As String = ""
                If (FileRequest.FileShareMode And ShareFlags.Read) <> 0 Then
                    FileShareMode = "Read"
                    If (FileRequest.FileShareMode And ShareFlags.Write) <> 0 Then
                        FileShareMode += " and Write"
                    End If
                ElseIf (FileRequest.FileShareMode And ShareFlags.Write) <> 0 Then
                    FileShareMode = "Write"
                Else
                    FileShareMode = "Exclusive Use"
                End If
                Src.AppendFormat(", FileShareMode={0} {1}", FileRequest.FileShareMode, FileShareMode)

                Src.Append(Environment.NewLine)
                If m_FileRequest2 IsNot Nothing Then
                    Src.AppendFormat("SuperOpen Flags = {0}", m_FileRequest2.Flags.ToString)
                End If
                cMELRADEX.cMELRADEXLog.InsertMsg(Src.ToString, True, True)
            End If

            ' Working copy of the requested access. It may gain WriteAttributes or security rights
            ' below, while FileRequest.FileAccess itself stays unchanged.
            m_OpenDesiredAccess = FileRequest.FileAccess

            If m_IsFtp Then

                ' The connection object is shared by source and destination, so it is connected
                ' with both server names at once.
                m_FtpClass = MELRADEXFtp.GetFTPConnection(FtpProperties)

                ' Source file is where we got it from
                ' Destination is where we are going.
                ' We will pass the server name that we should be getting data from.

                ' Note that a single FTP connection is shared between both source and destination

                Dim FromServer As String = ""
                Dim ToServer As String = ""

                ' Set the FTP servers to be used.
                For Each ActionPath As ActionPath In ParentTask.CurrentFileTaskRequest.ActionPaths
                    ' Only action paths whose directories were checked OK count. If several match
                    ' the same role, the last one in the list wins.
                    If ActionPath IsNot Nothing Then
                        With ActionPath
                            If .ActionResult = ZendaTec.ActionPath.ActionResults.IO_SourceDestDirsOK Then
                                If .IsSourcePath Then
                                    FromServer = .ComServerName
                                Else
                                    ToServer = .ComServerName
                                End If
                            End If
                        End With
                    End If
                Next

                ' FromServer or ToServer stays empty when no matching action path exists.
                m_FtpClass.Connect(JobState, FromServer, ToServer)

                If ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSuresyncTempToCheckFileLock) <> 0) Then ' Request it

                    ' The directory is passed without a trailing backslash or slash, so the check
                    ' sees the bare folder.
                    m_FtpClass.CheckTempPathUse(FileRequest.FileName.Directory.TrimEnd("\"c).TrimEnd("/"c))

                    ' Clearing the flag here stops the later temp-path selection and preallocation
                    ' checks from assuming a temp folder on this server.
                    If m_FtpClass.Properties.UseTempFolder = False Then
                        ' Temp path not supported by remote server.
                        ' Remove use of temp path request flag.
                        FileRequest.Flags = _
                            CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSuresyncTempToCheckFileLock), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
                    End If


                End If

            End If

            ' Determine interactions among inputs

            If (m_OpenDesiredAccess And AccessFlags.GenericWrite) = 0 AndAlso m_FileRequest2 IsNot Nothing AndAlso (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.DestinationDeleted) <> 0 Then
                ' This is only true if generic read in the request to read was a retry.
                m_OpenDesiredAccess = m_OpenDesiredAccess Or AccessFlags.WriteAttributes
            End If
            ' The share mode may be widened later by the RemoveShareDeny retry; the final value is
            ' written back to FileRequest.FileShareMode in Finally.
            m_OpenShareMode = FileRequest.FileShareMode
            m_ptrOpenSecurityAttributes = IntPtr.Zero
            ' The creation disposition comes straight from the request. Whether a successful
            ' CreateFile reports ERROR_ALREADY_EXISTS depends on it, and the temp-checked write
            ' branch after the open reads that code.
            m_OpenCreationDisposition = FileRequest.FileDisposition
            m_OpenFlagsAndAttributes = (FileRequest.FileFlagsAttr And Not &H800) ' Turn off the compressed attribute bit.
            m_OpenFlagsAndAttributes = m_OpenFlagsAndAttributes Or &H8000000 ' FILE_FLAG_SEQUENTIAL_SCAN


            If ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CanWriteStreams) <> 0) Then
                m_CanWriteStreams = True
            Else
                m_CanWriteStreams = False
            End If

            If m_FileRequest2 IsNot Nothing Then
                ' Size from FileRequest2 is the starting TotalFileSize. A backup read open
                ' replaces it with the backup stream length, and Finally copies it to
                ' FileRequest.TotalFileSize.
                m_TotalFileSize = m_FileRequest2.CurFileSize
            End If

            m_PreserveOutputFile = (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.DoNotEmptyDestinationDirectory) <> 0

            ' Make sure we are always copying file
            m_DestinationPathInfo = FileRequest.FileName
            ' Both paths start as the requested file. The temp-path branches below repoint
            ' m_FilePathInfo and m_FilePathInfo_PreVSS, while m_DestinationPathInfo keeps the real
            ' destination for deletes, locks and existence checks.
            m_FilePathInfo_PreVSS = FileRequest.FileName
            m_VSSSnapshotPath = String.Empty

            ' Only Push for vss
            m_UseVSS = CBool(FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVSSForLockedFile)

            UseAdvancedOpenFile = True

' Target of the single advanced-open retry: from here on, the VSS snapshot, path selection and all
' destination checks run again with m_UseVSS set.
Reset:
            m_LastError = 0

            ' Using VSS spends the advanced retry, and a failed snapshot ends the open.
            If m_UseVSS Then

                UseAdvancedOpenFile = False

                ' VSS
                ' Get VSS of Destination volume

                If GetVssSnapshot(FileRequest) = False Then
                    GoTo ExitFunction
                End If
            End If

            ' This means we are in second open file after open at source.

            If (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.SoureOpenAlreadyCompleted) <> 0 Then

                ' Make the request file path of the destination.
                m_DeltaPath = FileRequest.FileName

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg( _
                    String.Format("Delta source path={0}", m_DeltaPath.FullPath), True, True)
            Else
                ' m_DeltaPath is the file used as the delta source in Finally for write opens,
                ' unless FileRequest.DeltaPath names another file.
                m_DeltaPath = m_DestinationPathInfo
            End If

            ' Reads, and writes not flagged WriteToDestinationFile, work on the real path with no
            ' temp name. Flagged writes go to a temp file, chosen below in one of three ways.
            If ((m_OpenDesiredAccess And AccessFlags.GenericRead) <> 0) OrElse (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.WriteToDestinationFile) = 0 Then

                ' Make sure that we always look at the original file.
                ' For CopyOpen file path is always destination path.
                m_FilePathInfo = m_DestinationPathInfo
                FileRequest.TempName = String.Empty
            Else
                ' Open Destination file in a virgin state.
                ' Get temp file path. Note that TempFilePath can be non-blank if second open from a primary open.

                If (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSuresyncTempToCheckFileLock) <> 0 Then

                    ' For the listed 2011 product categories, the temp file lives in a temp folder
                    ' under the volume root and is named by the request's TempName. The
                    ' destination folder is verified here before that path is built.
                    If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MELRADEX_ProductCat_2011_Ult OrElse _
                        cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MELRADEX_ProductCat_2011_Pro OrElse _
                        cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MELRADEX_ProductCat_2011_Peer Then

                        ' 2011 has the old path name / temp / temp file form.
                        m_FilePathInfo = m_DestinationPathInfo

                        If VerifyDestinationFolder(FileRequest) = False Then
                            GoTo ExitFunction ' Repeat loop if Network outage
                        End If

                        TempFilePath = m_DestinationPathInfo.RootPath & "\" & FileIOService.SureSyncTempFolder _
                            & "\" & FileRequest.TempName
                    Else

                        ' SureSync new form of temp path
                        TempFilePath = m_DestinationPathInfo.DriveOrShare & m_DestinationPathInfo.Directory _
                            & FileIOService.SureSyncTempFolder & "\" & m_DestinationPathInfo.FileNameAndExt
                    End If


                    ' In the newer form, the temp file keeps the destination's name and extension
                    ' inside a SureSyncTempFolder subfolder of the destination's own directory.
                    m_FilePathInfo = New MELRADEXPathInfo(TempFilePath, False, False, 0, False, 0, "")
                    m_FilePathInfo_PreVSS = m_FilePathInfo

                ElseIf TempFilePath.Length > 0 Then
                    ' This is for delete retry secondary opens.
                    TempFilePath = m_DestinationPathInfo.DriveOrShare & m_DestinationPathInfo.Directory & FileRequest.TempName
                    ' A TempName supplied by the caller is reused in the destination's own
                    ' directory, so a secondary open writes to the same temp file as before.
                    m_FilePathInfo = New MELRADEXPathInfo(TempFilePath, False, False, 0, False, 0, "")
                    m_FilePathInfo_PreVSS = m_FilePathInfo
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg( _
                        String.Format("Temp write path={0}", m_FilePathInfo.FullPath), True, True)
                Else
                    ' This is for virgin Destination file.

                    Dim TempFileName As String = CreateTempFileName()
                    ' A fresh temp name in the destination directory. It is stored back into
                    ' FileRequest.TempName, so a later secondary open takes the reuse branch
                    ' above.
                    TempFilePath = m_DestinationPathInfo.DriveOrShare & m_DestinationPathInfo.Directory & TempFileName
                    m_FilePathInfo = New MELRADEXPathInfo(TempFilePath, False, False, 0, False, 0, "")
                    m_FilePathInfo_PreVSS = m_FilePathInfo
                    FileRequest.TempName = TempFileName
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg( _
                        String.Format("Temp write path={0}", m_FilePathInfo.FullPath), True, True)
                End If

            End If

' Target of the path-not-found retries: the destination folder check, destination lock, verify,
' delete and must-create checks all repeat before the next CreateFile.
Reopen:


            If VerifyDestinationFolder(FileRequest) = False Then
                GoTo ExitFunction ' Repeat loop if Network outage
            End If
            If m_FileRequest2 IsNot Nothing Then


                ' The backup API and any security copy need read rights on the handle. These go
                ' into AddOpenAccess, which is added only at CreateFile and does not change the
                ' stream access mode chosen later.
                If (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseBackupAPI) <> 0 OrElse _
                    (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.CopySecurity) <> 0 OrElse _
                    (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.CopySourceOwnership) <> 0 OrElse _
                    (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.BackupSecurity) <> 0 Then
                    AddOpenAccess = AccessFlags.GenericRead
                End If

                If (m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0 Then

                    ' Exclusive lock path for replacing an existing file. It applies only to
                    ' writes of files over 300000 bytes that are not EFS, must be deleted first,
                    ' use hard links, are not quota restricted and are not read-only.
                    If m_FileRequest2.CurFileSize > 300000 AndAlso (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.IsEFSFileFormat) = 0 AndAlso _
                        (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MustDeleteFirst) <> 0 AndAlso _
                        (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.IsVolumeSizeQuotaRestricted) = 0 AndAlso _
                        (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseHardLink) <> 0 AndAlso _
                        (m_FileRequest2.CurAttributes And MELRADEXEnumLib.WinAPIs.FileAttributes.ReadOnly) = 0 Then

                        ' This lock prevents user from interfering with pre-check of next directory loop reading

                        Dim DoRetry As Boolean = False

                        Do
                            DoRetry = False
                            ' ShareFlags.None makes this an exclusive handle on the real
                            ' destination, so other openers get sharing violations while it is
                            ' held.
                            m_DestLock = CreateFile(m_DestinationPathInfo.InternalPath, AccessFlags.GenericWrite, ShareFlags.None, CType(Nothing, IntPtr), _
                                                        CreationFlags.OpenExisting, 0, IntPtr.Zero)

                            If m_DestLock.IsInvalid Then
                                m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CreateFile to lock destination file failed. Error=0x{0:x} {1}", m_LastError, DecodeAPIError(CInt(m_LastError))), True, True)
                                End If
                                ' Only ERROR_NETNAME_DELETED is retried, every 3000 ms until the
                                ' shared deadline passes; any other error ends the open with that
                                ' error.
                                If m_LastError = APIErrors.ERROR_NETNAME_DELETED AndAlso _
                                    HighResTimer() < Timeout Then

                                    ' This occured during a move but could occur if some other application deleted the folder.

                                    System.Threading.Thread.Sleep(3000)
                                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then _
                                        cMELRADEX.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED", True, True)
                                    DoRetry = True
                                Else
                                    GoTo ExitFunction
                                End If
                            End If
                        Loop While DoRetry
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Destination file successfully locked.", True, True)
                        ' UseHardLink is known to be set here, so this block runs only when delta
                        ' support is on. Otherwise the lock stays held past this point and can be
                        ' the handle used by the unchanged-file check after CreateFile.
                        If ((m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseHardLink) = 0 OrElse
                            m_DeltaSupport) Then

                            ' Make sure that the current state matches the original state
                            ' of the Destination file.

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Verifying that locked destination file to replace is unchanged.", True, True)

                            ' On a mismatch the request is marked DestinationFileChanged and the
                            ' error is reported as ERROR_FILE_NOT_FOUND; the lock is closed before
                            ' leaving.
                            If VerifyFile(m_DestLock, m_DestinationPathInfo.InternalPath, 4, 500000, _
                                          MELRADEXEnumLib.WinAPIs.FileAttributes.ReadOnly Or MELRADEXEnumLib.WinAPIs.FileAttributes.Hidden Or MELRADEXEnumLib.WinAPIs.FileAttributes.System, 0, 0) = False Then
                                FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.DestinationFileChanged
                                m_LastError = APIErrors.ERROR_FILE_NOT_FOUND

                                ' Close file due to error.
                                m_DestLock.Close()
                                m_DestLock = Nothing

                                GoTo ExitFunction
                            End If
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Verified that locked destination file to replace is unchanged.", True, True)
                            ' With the lock released, m_DestLock is Nothing, so a write open skips
                            ' the post-open unchanged-file check.
                            m_DestLock.Close()
                            m_DestLock = Nothing

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Destination file lock released.", True, True)
                        End If

                    ElseIf (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MustDeleteFirst) <> 0 _
                        AndAlso m_FileRequest2.CurFileSize > 10000000 AndAlso _
                        (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseDirectIO) = 0 Then
                        ' Big file: verify only to defend against deleted or moved file race condition.

                        If VerifyFile(Nothing, m_DestinationPathInfo.InternalPath, 4, 500000, _
                                      MELRADEXEnumLib.WinAPIs.FileAttributes.ReadOnly Or MELRADEXEnumLib.WinAPIs.FileAttributes.Hidden Or MELRADEXEnumLib.WinAPIs.FileAttributes.System, 0, 0) = False Then
                            ' The big-file branch (over 10000000 bytes, must delete first, no
                            ' direct I/O) verifies by path only, without a lock, and fails the
                            ' same way as the locked check.
                            FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.DestinationFileChanged
                            m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
                            GoTo ExitFunction
                        End If
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Verified that destination file to replace is unchanged.", True, True)
                    End If

                    ' The delete runs only when the destination is flagged both as existing and as
                    ' one that must be deleted first.
                    If (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MustDeleteFirst) <> 0 _
                        AndAlso (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.DestinationExists) <> 0 Then

                        If DeleteFile(m_DestinationPathInfo, CopyStats) Then
                            ' Clearing MustDeleteFirst and UseHardLink after the delete means a
                            ' jump back to Reopen neither locks nor deletes again, since all three
                            ' of those branches require MustDeleteFirst.
                            m_FileRequest2.Flags = m_FileRequest2.Flags And Not (MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MustDeleteFirst Or MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseHardLink)

                        Else
                            ' Volume Size Quota is soft and does not cause a problem.
                            If (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.IsVolumeSizeQuotaRestricted) <> 0 Then
                                ' This is volume restricted by either quota or file system file size limit.
                                If m_LastError = APIErrors.ERROR_ACCESS_DENIED OrElse m_LastError = APIErrors.ERROR_SHARING_VIOLATION Then
                                    ' On a quota- or size-limited volume, an access-denied or
                                    ' sharing-violation delete failure is treated as success and
                                    ' the existing file is kept.
                                    m_LastError = APIErrors.ERROR_SUCCESS
                                    GoTo SkipFileExists
                                End If
                            End If
                            ' Any other delete failure is reported through the DestinationDeleted
                            ' flag and the request's error code.
                            FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.DestinationDeleted  ' Signal that the delete of the destination failed
                            FileRequest.ErrorCode = CInt(m_LastError)
                            GoTo ExitFunction
                        End If
                    End If

SkipFileExists:

                End If
                ' Must-create writes without direct I/O fail when anything already exists at the
                ' destination. GetFileAttributes returning -1 is taken as absent; otherwise the
                ' error is ERROR_FILE_NOT_FOUND with the MustCreateFile result flag set.
                If (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MustCreateFile) <> 0 AndAlso _
                    (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseDirectIO) = 0 Then

                    If GetFileAttributes(m_DestinationPathInfo) <> -1 Then
                        ' File must not already exist when we are creating the destination for a copy.
                        FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.MustCreateFile
                        m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
                        FileRequest.ErrorCode = CInt(m_LastError)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Destination file exists when it should not. ", True, True)
                        GoTo ExitFunction
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Verified that Destination file does not yet exist.  ", True, True)
                    End If
                End If
            End If

            ' Backup read and write are requested per open but kept only where they fit:
            ' BackupWrite needs write access, BackupRead needs read access, and neither is used
            ' for EFS files.
            m_UseBackupRead = (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupRead) <> 0
            m_UseBackupWrite = (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupWrite) <> 0


            ' Both also require cMELRADEX.MELRADEX_IsWinXP to be True.
            m_SparseFile = ((FileRequest.Flags And CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.IsSparseFileCopy)) = 1024) AndAlso cMELRADEX.MELRADEX_IsWinXP
            m_IsEFSFileFormat = ((FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.IsEFSFileFormat) = 128) AndAlso cMELRADEX.MELRADEX_IsWinXP

            ' Conditionalize UseBackupWrite.
            If (m_OpenDesiredAccess And AccessFlags.GenericWrite) = 0 Then
                m_UseBackupWrite = False
            End If

            ' Conditionalize UseBackupRead
            If (m_OpenDesiredAccess And AccessFlags.GenericRead) = 0 Then
                m_UseBackupRead = False

                If IsTempName <> 0 Then
                    m_OpenCreationDisposition = CreationFlags.CreateNew   ' 1 for create new
                End If
            End If

            If m_IsEFSFileFormat Then
                ' EFS not allowed with Backup API
                m_UseBackupWrite = False
                m_UseBackupRead = False
            End If
            ' Overlapped only works with File API not BackupRead API
            m_UseOverlapped = (Not (m_UseBackupWrite Or m_UseBackupRead) AndAlso Not m_IsEFSFileFormat)
            m_UseOverlapped = False

            ' OpenDesired access and File Attributes apply to CreateFile not BackupRead or BackupWrite
            m_OpenFlagsAndAttributes = m_OpenFlagsAndAttributes And Not CreationFlags.Overlapped
            ' m_UseOverlapped is False at this point, so the overlapped bit stays cleared and the
            ' FileStream created later is not asynchronous.
            If m_UseOverlapped Then _
                m_OpenFlagsAndAttributes = m_OpenFlagsAndAttributes Or CreationFlags.Overlapped

            ' EFS files get their own stream, opened by path. Its return code becomes m_LastError,
            ' no CreateFile handle or hash is set up, and control jumps straight to Finally
            ' processing.
            If m_IsEFSFileFormat Then
                Dim EFSStream As New MELRADEXEFSStream
                m_LastError = EFSStream.OpenFile(m_FilePathInfo, m_OpenDesiredAccess)

                m_FileStream = EFSStream

                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Stream Type={0}", _
                                                             m_FileStream.GetType().ToString), True, True)
                CalculateCRC = False
                GoTo ExitFunction
            End If

            If m_IsFtp Then
                ' For FTP the remote open is made here with both the working and destination
                ' paths, passing along the request's recovered size and last-write time fields.
                m_FtpClass.OpenFile(m_FilePathInfo, m_OpenDesiredAccess, m_DestinationPathInfo, _
                                    FileRequest.RecoveredFileSize, FileRequest.LastWriteTime)
            End If

' Target of the handle-level retries (network name deleted, widened share mode, retry without
' BackupRead); the error state and the hash setup are redone before each CreateFile.
TryOpen:

            m_LastError = APIErrors.ERROR_SUCCESS


            ' Clears the thread's Win32 last error, so a code left from an earlier attempt cannot
            ' be read back after this one.
            SetLastError(0)

            ' CRC is not thread safe for the security and reparse stream grand CRC calculation.

            If m_DeltaSupport OrElse (FileRequest.Flags And (MELRADEXFileRequest.MELRADEX_File_Request_Flags.GenerateCRCAndComp Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.RemoveCompressionAttribute)) <> 0 Then
                InitializeNewHash(HashProvider)
                CalculateCRC = True
                AddOpenAccess = AddOpenAccess Or AccessFlags.GenericRead
            Else
                CalculateCRC = False

                m_clsHash = Nothing

            End If

            ' FTP opens stop here, after the hash decision. No local handle or stream is created,
            ' and the result comes from m_LastError as set at TryOpen.
            If m_IsFtp = True Then
                GoTo ExitFunction
            End If


            ' Backup streams need backup semantics on the handle. The security flags add the
            ' owner, DACL and system-security rights the backup calls use: write-side rights for
            ' BackupWrite, and read-control plus system-security for BackupRead.
            If m_UseBackupRead OrElse m_UseBackupWrite Then

                ' May need backup semantics for first open when file is opened for Write or File attributes. 

                m_OpenFlagsAndAttributes = m_OpenFlagsAndAttributes Or CreationFlags.BackupSemantics


                If m_RestoreSecurity OrElse m_BackupSecurity OrElse m_CopySecurity Then

                    ' Each of these file writes will require backup and restore privs for a file.

                    If m_UseBackupWrite Then
                        m_OpenDesiredAccess = m_OpenDesiredAccess Or _
                            AccessFlags.WriteOwner Or AccessFlags.WriteDAC Or AccessFlags.AccessSystemSecurity _
                            Or AccessFlags.ReadControl
                    End If
                End If
                If m_BackupSecurity OrElse m_CopySecurity Then
                    If m_UseBackupRead Then
                        ' Must have this right to make backup security call.
                        m_OpenDesiredAccess = m_OpenDesiredAccess Or AccessFlags.ReadControl Or AccessFlags.AccessSystemSecurity
                    End If
                End If
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then _
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CreateFile Access={0}, AddOpenAccess={1}, ShareMode={2}" _
                & ",  DeltaSupport={3}, Disp={4}, Flags=0x{5:x}" & Environment.NewLine _
                & "Path={6}", m_OpenDesiredAccess, AddOpenAccess, m_OpenShareMode, m_DeltaSupport, _
                m_OpenCreationDisposition, m_OpenFlagsAndAttributes, m_FilePathInfo.InternalPath), True, True)
            ' AddOpenAccess widens only this handle; FileHTemplate is passed through unchanged
            ' from the request.
            m_FileHandle = CreateFile _
                (m_FilePathInfo.InternalPath, m_OpenDesiredAccess Or AddOpenAccess, m_OpenShareMode, _
                 CType(Nothing, IntPtr), m_OpenCreationDisposition, m_OpenFlagsAndAttributes, FileRequest.FileHTemplate)


            ' Failure handling tries, in order: a timed retry on ERROR_NETNAME_DELETED, up to
            ' three reopenings on a missing path for writes, and one share-mode widening on a
            ' sharing or lock violation. Any other error ends the open.
            If m_FileHandle.IsInvalid Then
                m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg( _
                        String.Format("CreateFile error=0x{0} {1}", m_LastError, DecodeAPIError(CInt(m_LastError))), True, True)
                End If
                If m_LastError = APIErrors.ERROR_NETNAME_DELETED AndAlso _
                    HighResTimer() < Timeout Then

                    System.Threading.Thread.Sleep(3000)
                    If cMELRADEX.cMELRADEXLog.LogIsActive() Then cMELRADEX.cMELRADEXLog.InsertMsg( _
                            "Retrying IO operation after ERROR_NETNAME_DELETED", True, True)
                    GoTo TryOpen

                ElseIf ((m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0) AndAlso _
                    (m_LastError = APIErrors.ERROR_PATH_NOT_FOUND AndAlso PathNotFoundCount < 3) Then

                    ' Retry opens if path not found possibly due to user delete or computer resource issue.   Total wait is 15 seconds.
                    System.Threading.Thread.Sleep(5000)
                    ' Worked count: failures with PathNotFoundCount at 0, 1 and 2 each retry after
                    ' 5000 ms. The fourth failure, with the count at 3, falls through to
                    ' ExitFunction.
                    PathNotFoundCount += 1
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg("Retrying Open File after path not found.", True, True)

                    ' Reopen repeats the destination checks, so a folder re-created in the
                    ' meantime is verified again before the next attempt.
                    GoTo Reopen

                ElseIf (IsTempName <> 0 AndAlso m_LastError = APIErrors.ERROR_FILE_EXISTS) Then

                    TempFilePath = m_DestinationPathInfo.DriveOrShare & m_DestinationPathInfo.Directory & CreateTempFileName()
                    m_FilePathInfo.FullPath = TempFilePath
                    m_FilePathInfo_PreVSS = m_FilePathInfo
                    GoTo TryOpen
                ElseIf m_FileRequest2 IsNot Nothing AndAlso (m_LastError = APIErrors.ERROR_SHARING_VIOLATION OrElse m_LastError = APIErrors.ERROR_LOCK_VIOLATION) _
                    AndAlso (m_OpenShareMode And ShareFlags.Write) = 0 AndAlso (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.RemoveShareDeny) <> 0 _
                    AndAlso (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVSSForLockedFile) = 0 Then

                    ' Remove share deny write flag and try again
                    m_OpenShareMode = m_OpenShareMode Or ShareFlags.Write Or ShareFlags.Read
                    ' Requires FileRequest2 with RemoveShareDeny, a share mode lacking Write, and
                    ' no VSS flag. After Read and Write sharing are added the share-mode test
                    ' fails, so this branch runs at most once per call; AllowOverrideOpenDenyShare
                    ' is left set on the request.
                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.AllowOverrideOpenDenyShare

                    If (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseEFSAPI) <> 0 Then

                        ' With the EFS API flag, the first such violation switches to a VSS open
                        ' and restarts from Reset. UseAdvancedOpenFile is then False, so this
                        ' cannot loop.
                        If UseAdvancedOpenFile Then

                            FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseVSSForLockedFile
                            m_UseVSS = True

                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Retrying with Advanced Open File", True, True)
                            GoTo Reset
                        End If
                    End If

                    ' Otherwise CRC generation is forced on, so the TryOpen pass sets up hashing
                    ' for the file that is now opened with write sharing.
                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.GenerateCRCAndComp

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Retrying Open File", True, True)
                    GoTo TryOpen

                Else
                    GoTo ExitFunction
                End If

            Else

                ' Successful open. Get File size in case backup semantics used for write open
                If ((m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0) AndAlso (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSuresyncTempToCheckFileLock) <> 0 Then
                    m_LastError = CType(Marshal.GetLastWin32Error, APIErrors)
                    If CInt(m_LastError) = 183 Then ' ERROR_ALREADY_EXISTS
                        Dim FileInfo As New BY_HANDLE_FILE_INFORMATION

                        If GetFileInformationByHandle(m_FileHandle, FileInfo) Then
                            FileRequest.RecoveredFileSize = MELRADEX_IntegersToLong(FileInfo.nFileSizeHigh, FileInfo.nFileSizeLow)
                            FileRequest.LastWriteTime = FileInfo.ftLastWriteTime
                        End If
                    End If
                End If
            End If

            ' Clears the ERROR_ALREADY_EXISTS value read above, which is only informational after
            ' a successful open.
            m_LastError = APIErrors.ERROR_SUCCESS


            ' The unchanged-file check runs without VSS, for read opens and for write opens that
            ' still hold the destination lock without direct I/O. It prefers the lock handle over
            ' the new handle.
            If m_FileRequest2 IsNot Nothing AndAlso ((m_OpenDesiredAccess And AccessFlags.GenericWrite) = 0 OrElse ((Not m_DestLock Is Nothing AndAlso Not m_DestLock.IsInvalid) AndAlso (m_FileRequest2.Flags And MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.UseDirectIO) = 0)) Then
                ' Compare file sizes only on destination open and source open

                If m_UseVSS = False Then
                    ' VSS snapshot may change state, as it matures.

                    Dim TempHandle As SafeFileHandle

                    If m_DestLock IsNot Nothing AndAlso Not m_DestLock.IsInvalid Then
                        TempHandle = m_DestLock ' compare with destination and source 
                    Else
                        TempHandle = m_FileHandle
                    End If

                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg("Verifying that file is unchanged.", True, True)
                    If VerifyFile(TempHandle, m_FilePathInfo.InternalPath, 4, 500000, _
                                  MELRADEXEnumLib.WinAPIs.FileAttributes.ReadOnly Or MELRADEXEnumLib.WinAPIs.FileAttributes.Hidden Or MELRADEXEnumLib.WinAPIs.FileAttributes.System, 0, 0) = False Then
                        FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.DestinationFileChanged
                        Dim LastError As APIErrors = m_LastError
                        ' The original error is saved and restored around CloseFile so the caller
                        ' receives the verification error. The second argument is True only for
                        ' opens without read access.
                        CloseFile(CopyStats, ((m_OpenDesiredAccess And AccessFlags.GenericRead) = 0), False)
                        m_LastError = LastError
                        GoTo ExitFunction
                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                        cMELRADEX.cMELRADEXLog.InsertMsg("Verified that file is unchanged.", True, True)
                End If
            End If

            ' I/O priority hint: on Vista or later with thread priority Normal or lower, Normal
            ' gets Low and BelowNormal or Lowest gets VeryLow. A failure is only logged and the
            ' open still succeeds.
            If cMELRADEX.MELRADEX_IsVista AndAlso ThreadPriority <= Threading.ThreadPriority.Normal Then
                ' Set Low IO Priority
                Dim PriorityHint As New FILE_IO_PRIORITY_HINT_INFO
                PriorityHint.PriorityHint = PRIORITY_HINT.IoPriorityHintVeryLow

                If ThreadPriority = Threading.ThreadPriority.Normal Then PriorityHint.PriorityHint = PRIORITY_HINT.IoPriorityHintLow

                If SetFileInformationByHandle(m_FileHandle, FILE_INFO_BY_HANDLE_CLASS.FileIoPriorityHintInfo, _
                    PriorityHint, Marshal.SizeOf(PriorityHint)) = False Then
                    ' This error is OK.
                    Dim LastAPIError As APIErrors = CType(Marshal.GetLastWin32Error(), APIErrors)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format _
                        ("SetFileInformationByHandle Error={0} 0x{0:x} {1}", LastAPIError, DecodeAPIError(CInt(LastAPIError))), True, True)
                End If

            End If

            Dim ReturnedBytes As Integer = 0

            ' Sparse copies written through BackupWrite mark the new file sparse first; a failure
            ' ends the open with that error.
            If m_SparseFile AndAlso m_UseBackupWrite Then

                ' Support sparse files
                If DeviceIoControl(m_FileHandle, EIOControlCode.FSCTL_SET_SPARSE, IntPtr.Zero, _
                        0, IntPtr.Zero, 0, ReturnedBytes, IntPtr.Zero) = False Then
                    m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                    GoTo ExitFunction

                End If
            End If

            ' open stream and copy file
            Dim AccessType As FileAccess = CType(0, FileAccess)

            ' AccessType mirrors only m_OpenDesiredAccess, so rights added through AddOpenAccess
            ' never make the stream readable or writable.
            If (m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0 Then
                ' Specify the same access on the filestream as the CreateFile API
                AccessType = AccessType Or FileAccess.Write
            End If
            If (m_OpenDesiredAccess And AccessFlags.GenericRead) <> 0 Then
                ' Specify the same access on the filestream as the CreateFile API
                AccessType = AccessType Or FileAccess.Read
            End If

            ' Without backup read or write, the handle is wrapped in a plain FileStream at SetEOF.
            If Not m_UseBackupRead AndAlso Not m_UseBackupWrite Then GoTo SetEOF

            Dim cBackupStream As MELRADEXBackupStream

            ' Open BackupStream
            cBackupStream = _
                New MELRADEXBackupStream(m_FileHandle, (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.RemoveCompressionAttribute) <> 0, _
                                    m_CopySecurity, m_BackupSecurity, m_RestoreSecurity, False, (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.IsEFSFileFormat) <> 0, AccessType, TraceLogId)

            ' Write opens always use the backup stream for BackupWrite; the stream counting below
            ' applies only to reads.
            If (m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0 Then
                ' Stream is streamed with BackupWrite API
                m_FileStream = cBackupStream
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Stream Type={0}", _
                        m_FileStream.GetType().ToString), True, True)
                GoTo SetEOF
            End If

            FileRequest.NumStreams = cBackupStream.NumberOfStreams

            ' With zero streams, backup read is dropped, and TryOpen retries with a plain handle
            ' unless the backup stream reported success and no reparse point. Only the second
            ' retry branch sets RetryBecauseOpenReparsePoint.
            If cBackupStream.NumberOfStreams = 0 Then

                If cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg("No streams to process were returned. ", True, True)

                m_UseBackupRead = False

                If cBackupStream.LastError <> APIErrors.ERROR_NOT_SUPPORTED AndAlso cBackupStream.ReparsePointFound Then
                    cBackupStream.Dispose()
                    m_FileHandle.Close()
                    m_FileHandle = Nothing
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("ReparsePointFound=True. Retrying without BackupRead. ", True, True)
                    GoTo TryOpen

                ElseIf cBackupStream.LastError <> APIErrors.ERROR_SUCCESS Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Retrying without BackupRead. ", True, True)

                    ' clean up previous stream
                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.RetryBecauseOpenReparsePoint

                    cBackupStream.Dispose()
                    m_FileHandle.Close()
                    m_FileHandle = Nothing
                    GoTo TryOpen

                End If
            End If

            ' For backup reads, the stream count and whether non-data streams exist are reported
            ' back on the request.
            FileRequest.HasNonDataStreams = cBackupStream.HasNonDataStreams

            If FileRequest.FileRequest2 IsNot Nothing Then

                m_TotalFileSize = cBackupStream.Length

            End If

            ' A single data stream with nothing else is treated as a plain file: backup read is
            ' turned off and the stream disposed, so SetEOF wraps the handle instead.
            If cBackupStream.NumberOfStreams = 1 AndAlso cBackupStream.HasNonDataStreams = False Then

                ' Reset file stream for simple data files.  Disable use of Backup API.
                m_UseBackupRead = False
                cBackupStream.Dispose()

            Else
                ' Set File stream for only partial file reading.
                m_FileStream = cBackupStream
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Stream Type={0}", _
                    m_FileStream.GetType().ToString), True, True)
            End If

' Plain-API path: the handle is wrapped in a FileStream with a 65536-byte buffer, and its async
' setting follows the overlapped bit.
SetEOF:
            If Not m_UseBackupRead AndAlso Not m_UseBackupWrite AndAlso Not m_IsEFSFileFormat Then

                m_FileStream = New FileStream _
                    (m_FileHandle, AccessType, 65536, (m_OpenFlagsAndAttributes And CreationFlags.Overlapped) <> 0)
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Stream Type={0}", _
                    m_FileStream.GetType().ToString), True, True)

            End If
' Every failure jumps here with m_LastError set; the outcome is computed only in Finally.
ExitFunction:
            ' ok because m_LastError set to dirty.
        Catch ex As System.Exception
            ' After disposal the exception is swallowed; Finally still runs, and the result then
            ' comes from m_LastError.
            If disposedValue Then
                ' Suppress exceptions on closing a file that portions of the service are already disposing.
            Else
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If

        Finally

            ' The backup and EFS flags on the request are replaced by what this open actually
            ' used. A caller therefore sees UseBackupRead cleared when a single-stream file fell
            ' back to FileStream.
            FileRequest.Flags = _
                CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupRead Or _
                                                             MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupWrite Or _
                                                             MELRADEXFileRequest.MELRADEX_File_Request_Flags.IsEFSFileFormat), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
            If m_UseBackupRead = True Then FileRequest.Flags = (FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupRead)
            If m_UseBackupWrite = True Then FileRequest.Flags = (FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseBackupWrite)
            If m_IsEFSFileFormat = True Then FileRequest.Flags = (FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.IsEFSFileFormat)
            ' GenerateCRCAndComp is kept only when hashing was set up, which includes the case
            ' where the share-deny retry forced it on.
            If CalculateCRC = False Then FileRequest.Flags = CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.GenerateCRCAndComp), MELRADEXFileRequest.MELRADEX_File_Request_Flags)

            ' Returns the possibly widened share mode and the total size to the caller.
            FileRequest.FileShareMode = m_OpenShareMode
            FileRequest.TotalFileSize = m_TotalFileSize


            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("UseOverlapped={0}, UseBackupRead={1}, UseBackupWrite={2}" & _
               ", IsEFSFileFormat={3}", m_UseOverlapped, m_UseBackupRead, m_UseBackupWrite, m_IsEFSFileFormat), True, True)

            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_LastError={0}", m_LastError), True, True)

            ' Delta setup and preallocation run only after a successful open; on failure neither
            ' is attempted.
            If m_LastError = 0 Then

                If m_DeltaSupport Then
                    Try

                        ' For write opens, the delta source is the file at DeltaPath unless the
                        ' request names its own DeltaPath file. If Open returns False, the delta
                        ' flag is cleared and delta is off for this open only.
                        m_MELRADEXDelta = New MELRADEXDelta(Me, CStr(TraceLogId), ParentTask.DataBlockSize) ' Disposed in closefile code
                        If ((m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0) Then
                            Dim DeltaSourceFullPath As String
                            DeltaSourceFullPath = DeltaPath.InternalPath

                            If String.IsNullOrEmpty(FileRequest.DeltaPath.FileName) = False Then
                                DeltaSourceFullPath = FileRequest.DeltaPath.InternalPath
                            End If
                            If m_MELRADEXDelta.Open(DeltaSourceFullPath, CopyStats, HashProvider) = False Then
                                FileRequest.Flags = _
                                    CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRemoteDeltaCompression), MELRADEXFileRequest.MELRADEX_File_Request_Flags)
                                m_MELRADEXDelta.Dispose()
                                m_MELRADEXDelta = Nothing
                                m_DeltaSupport = False
                            End If
                        End If
                    Catch ex As COMException

                        ' A COM error also clears m_RDCSupported, so later opens on this object
                        ' strip the delta flag at the start. Other exceptions disable delta for
                        ' this open only.
                        m_LastException = New MELRADEXException(cMELRADEX, ex, 0, MELRADEX_Msg(4936) & MELRADEX_Msg(4937), EventSeverity.Severe, EventCategory.FileOperations, "")
                        ' Disable Delta Operations

                        FileRequest.Flags = _
                            CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRemoteDeltaCompression), MELRADEXFileRequest.MELRADEX_File_Request_Flags)

                        If m_MELRADEXDelta IsNot Nothing Then
                            m_MELRADEXDelta.Dispose()
                            m_MELRADEXDelta = Nothing
                        End If
                        m_RDCSupported = False
                        m_DeltaSupport = False

                    Catch ex As Exception
                        ' Disable Delta Operations

                        m_LastException = New MELRADEXException(cMELRADEX, ex, 0, MELRADEX_Msg(4938) & MELRADEX_Msg(4937), EventSeverity.Severe, EventCategory.FileOperations, "")
                        FileRequest.Flags = _
                            CType(CInt(FileRequest.Flags) And Not CInt(MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseRemoteDeltaCompression), MELRADEXFileRequest.MELRADEX_File_Request_Flags)

                        If m_MELRADEXDelta IsNot Nothing Then
                            m_MELRADEXDelta.Dispose()
                            m_MELRADEXDelta = Nothing
                        End If

                        m_DeltaSupport = False
                    End Try

                End If

                ' Preallocate large destination files.

                If m_FileRequest2 IsNot Nothing AndAlso m_IsFtp = False AndAlso _
                    (m_OpenDesiredAccess And AccessFlags.GenericWrite) <> 0 AndAlso _
                    (m_FileRequest2.NewFileSize > 500000) AndAlso _
                    Not m_UseBackupWrite AndAlso _
                    Not m_IsEFSFileFormat AndAlso _
                    (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.UseSuresyncTempToCheckFileLock) = 0 Then

                    ' Preallocation applies to local write opens of files over 500000 bytes that
                    ' use neither BackupWrite, EFS nor the temp-check flag.
                    cMELRADEX.cMELRADEXLog.InsertMsg( _
                        String.Format("Setting EOF for large file. Flags={0}", FileRequest.Flags), True, True)

                    ' The file is extended to NewFileSize and the pointer moved back to 0. For
                    ' example, NewFileSize 2000000 gives a 2000000-byte file with writes starting
                    ' at offset 0. ReturnOK stays False if the first seek fails.
                    If SetFilePointerEx _
                        (m_FileHandle, m_FileRequest2.NewFileSize, NewPosition, SeekOrigin.Begin) Then
                        ReturnOK = SetEndOfFile(m_FileHandle)

                        If ReturnOK Then
                            ReturnOK = SetFilePointerEx _
                                (m_FileHandle, 0, NewPosition, SeekOrigin.Begin)

                        End If
                    End If

                    ' On any failure, the Win32 error is captured before CloseFile runs with True
                    ' as its second argument. It then becomes m_LastError, so the open reports
                    ' failure.
                    If ReturnOK = False Then
                        Dim LastError As APIErrors = _
                            CType(Marshal.GetLastWin32Error, APIErrors)

                        ' The destination file was created for no reason.  Return no file was created.
                        CloseFile(CopyStats, True, False)
                        m_LastError = LastError
                    End If

                End If

            End If

            ' ErrorCode is written on every path, including success, where it is ERROR_SUCCESS.
            FileRequest.ErrorCode = CInt(m_LastError)

            OpenFile = (m_LastError = APIErrors.ERROR_SUCCESS)

            cMELRADEX.MELRADEX_RoutinePop(TraceLogId)

        End Try


    End Function


#End Region

End Class
