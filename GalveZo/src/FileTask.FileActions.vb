' Carries out per-path file operations for a FileTask: reading find data and security descriptors,
' applying security, adding directory entries to an archive, deleting files, removing folders,
' testing folder existence and renaming. Each method pushes a routine id on the shared message
' manager on entry and pops it in its Finally block. It also creates a short-lived FileIOItem or
' borrows a pooled FTP connection, and disposes or releases it on every exit. Failures are not
' thrown to callers; they are recorded through CreatePathEvent on an ActionPath and reported as a
' False return or an ActionResult value. Several methods read the shared m_CurActionPath field,
' which ProcessRename reassigns as it walks m_TaskRequest.ActionPaths, so those methods act on
' whichever path was set last.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports System.Data.SqlClient
Imports ZendaTec
Imports MELRADEXLicenseLib4
Imports AltaNix
Imports ValriRiaLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports DorleTra
Imports RalveTec
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.Win32
Imports System.ServiceModel
Imports System.Security
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports FileCatalystAPI
Imports MELRADEXVssLibInterface
Imports MELRADEXBrowseLib
Imports FenraLia
Imports MELRADEXThrottleLib

Partial Class FileTask
	Implements IDisposable

	''' <summary>
	''' Fills FindDataStruct with the first find-data entry for m_CurActionPath and returns True.
	''' FTP paths are not queried at all, so they return False and leave FindDataStruct untouched.
	''' </summary>
	Private Function GetFileFindData(ByRef FindDataStruct As MELRADEXFindDataMember) As Boolean
		Dim RoutineId As Integer
		Dim Result As Boolean = False
		Dim FileIO As FileIOItem = Nothing
		Dim MaxDirs As Integer

		Try
			RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetFileFindData", MELRADEXAppErrorLevels.Err)

			If m_CurActionPath.IsFTP = False Then
				MaxDirs = m_CurActionPath.SuperOpenParams.NetType
				' The high word of NetType decides whether it is passed on. For example, &H30002
				' And &HFFFF0000 gives &H30000, so RESOURCETYPE_ANY is used instead, while &H00002
				' gives 0 and is passed unchanged.
				If (MaxDirs And &HFFFF0000) = &H30000 Then MaxDirs = MELRADEXEnums.WNetResourceType.RESOURCETYPE_ANY
				Dim FindDataStruct2 As New MELRADEXFindData
				FindDataStruct2.SearchPath = New MELRADEXPathInfo(FullPath(m_CurActionPath), False)
				FindDataStruct2.NetType = MaxDirs
				FileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
				' The find-data error code is attached as the last exception, so the Severe
				' SourceErr event carries it, and the method then returns False.
				If FileIO.GetFindData(FindDataStruct2) = False Then
					MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FindDataStruct2.ErrorCode)
					CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_LastException)
				Else
					' Only element 0 of FindDataMembers is returned. An empty result would raise
					' an exception here, which the Catch turns into a Severe event and a False
					' return.
					FindDataStruct = FindDataStruct2.FindDataMembers(0)
					Result = True
				End If
			End If

			Return Result
		Catch ex As System.Exception
            CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", ex)
            Return Result
        Finally
            ' Runs on every exit, including the FTP case where FileIO was never created and is
            ' still Nothing.
            FileIOItem.DisposeFileIOClass(FileIO)

            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>
    ''' Reads the security descriptor of FilePath, limited to the sections in CopySecurityFlags, and
    ''' returns its binary form in SecurityDescriptor. The NetType and the failure events come from
    ''' m_CurActionPath rather than the actnPath argument, so events land on the current path
    ''' whichever actnPath is passed. On failure it returns False and leaves SecurityDescriptor
    ''' unchanged.
    ''' </summary>
    Private Function GetFileSecurity(ByVal FilePath As MELRADEXPathInfo, ByVal CopySecurityFlags As WinAPIs.SECURITY_INFORMATION, ByRef SecurityDescriptor() As Byte, ByVal SDFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags, ByVal actnPath As ActionPath) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim FileIO As FileIOItem = Nothing
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetFileSecurity", MELRADEXAppErrorLevels.Err)


            Dim secDesc As New MELRADEXSecurityDescriptor
            secDesc.FilePath = FilePath
            secDesc.Flags = SDFlags
            secDesc.SecInfo = CopySecurityFlags
            secDesc.NetType = m_CurActionPath.SuperOpenParams.NetType
            FileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
            ' The folder flag comes from the task request, not from FilePath, so it describes the
            ' task's item type.
            If FileIO.GetSecurityDescriptor(secDesc, m_TaskRequest.IsFolder) = False Then
                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, secDesc.ErrorCode)
                CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_LastException)
                Return Result
            Else
                ' ReDim takes an upper bound, so the array holds BinaryLength + 1 bytes, and
                ' GetBinaryForm writes the descriptor starting at index 0.
                ReDim SecurityDescriptor(secDesc.SecurityDescriptor.BinaryLength)
                secDesc.SecurityDescriptor.GetBinaryForm(SecurityDescriptor, 0)
            End If

            Result = True

            Return Result
        Catch ex As System.Exception
            CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", ex)
            Return Result
        Finally
            FileIOItem.DisposeFileIOClass(FileIO)

            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>
    ''' Applies a binary security descriptor to FilePath, limited to the sections in
    ''' CopySecurityFlags. The byte array is parsed into a CommonSecurityDescriptor whose container
    ''' and directory-object flags both follow the task's IsFolder.
    ''' </summary>
    Private Function SetFileSecurity(ByVal FilePath As MELRADEXPathInfo, ByVal CopySecurityFlags As WinAPIs.SECURITY_INFORMATION, ByVal SecurityDescriptor() As Byte, ByVal SDFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags, ByVal ActnPath As ActionPath) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim FileIO As FileIOItem = Nothing
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetFileSecurity", MELRADEXAppErrorLevels.Err)

            ' FTP paths return True at once, before any descriptor is built or written.
            If ActnPath.IsFTP Then
                Return True
            End If

            Dim secDesc As New MELRADEXSecurityDescriptor
            secDesc.FilePath = FilePath
            secDesc.Flags = SDFlags
            ' Unlike GetFileSecurity, the write always uses RESOURCETYPE_ANY and ignores the
            ' path's NetType.
            secDesc.NetType = MELRADEXEnums.WNetResourceType.RESOURCETYPE_ANY
            secDesc.SecInfo = CopySecurityFlags
            secDesc.SecurityDescriptor = New CommonSecurityDescriptor(m_TaskRequest.IsFolder, m_TaskRequest.IsFolder, SecurityDescriptor, 0)
            FileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)

            Dim isFolder As Boolean = m_TaskRequest.IsFolder
            ' An archive entry whose internal type is a directory is applied as a folder even when
            ' the task itself is for a file. When ArchiveVersion is 0 this override is skipped.
            If ActnPath.ArchiveVersion <> 0 AndAlso FileIOItem.ArchiveExtractType(ActnPath.FileName) = MELRADEXEnums.ArchInternalTypes.IntArchDir Then
                isFolder = True
            End If

            If FileIO.SetSecurityDescriptor(secDesc, isFolder) = False Then

                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, secDesc.ErrorCode)
                ' The Severe SecurityErr event is written before the error code is examined, so
                ' even a missing target leaves an event; the following check only lowers its
                ' severity.
                CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SecurityErr, MELRADEXMsgManager4.MELRADEX_Msg(4973) & MELRADEXMsgManager4.MELRADEX_Msg(4974), MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_LastException)
                ' A file-not-found or path-not-found failure (ErrAttach stores a Windows error as its
                ' negative) is downgraded to Information and falls through to return True, so a
                ' missing target counts as a successful security copy; every other failure returns False.
                If ActnPath.ResultEx.ErrNumber = -WinAPIs.ERROR_FILE_NOT_FOUND OrElse ActnPath.ResultEx.ErrNumber = -WinAPIs.ERROR_PATH_NOT_FOUND Then
                    ActnPath.ResultEx.EventSeverity = MELRADEXCommon.EventSeverity.Information
                Else
                    Return Result
                End If
            End If

            Result = True

            Return Result
        Catch ex As System.Exception
            ' Exceptions are filed as SourceErr with the same message prefix, while API failures
            ' above use SecurityErr.
            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, MELRADEXMsgManager4.MELRADEX_Msg(4973) & MELRADEXMsgManager4.MELRADEX_Msg(4974), ex)
            Return Result
        Finally
            FileIOItem.DisposeFileIOClass(FileIO)

            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

	''' <summary>
	''' Adds a directory entry to the archive behind ActnPath. It builds a unique internal name for
	''' FilePath, gives the entry matching timestamps, optionally captures security from the source
	''' path and makes sure the parent folders exist. It then opens and closes the entry with the
	''' CreateDirectory and ArchiveEntry request flags. It returns True when the entry was written,
	''' and also returns True early for product categories that skip the entry.
	''' </summary>
	Private Function ArchiveAddDir(SourceActionPath As ActionPath, ActnPath As ActionPath, ByVal DirArchType As MELRADEXEnums.ArchInternalTypes, FilePath As MELRADEXPathInfo, Optional BypassSettingSecurity As Boolean = False) As Boolean
		Dim routineId As Integer
		Dim result As Boolean = False
		Dim FileIO As FileIOItem = Nothing
		Dim intArchPath As MELRADEXPathInfo
		' This one-byte placeholder is resized by GetFileSecurity when the source descriptor is
		' read.
		Dim secBytes(0) As Byte

		Try
			routineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ArchiveAddDir", MELRADEXAppErrorLevels.Err)

			Dim uniqueName As String = ArchiveBuildUniqueName(ActnPath, FilePath.FullPath, DirArchType, ActnPath.ArchiveVersion)
			intArchPath = New MELRADEXPathInfo(uniqueName, False, False, ActnPath.RootPath.Length)
			' An empty unique name means no entry can be addressed, so the method returns False
			' before touching timestamps or folders.
			If String.IsNullOrEmpty(intArchPath.FullPath) Then Return result

			' A creation time of 0 counts as unset and is replaced by the current UTC time as a
			' FILETIME. The access and write times are then copied from it, so an existing
			' creation time T yields T, T, T.
			If ActnPath.SuperOpenParams.NewCreationTime = 0 Then ActnPath.SuperOpenParams.NewCreationTime = DateTime.UtcNow.ToFileTimeUtc
			ActnPath.SuperOpenParams.NewLastAccessTime = ActnPath.SuperOpenParams.NewCreationTime
			ActnPath.SuperOpenParams.NewLastWriteTime = ActnPath.SuperOpenParams.NewCreationTime

			' Security is fetched only when the copy-security flag is set, the caller has not
			' asked to bypass it and no descriptor is stored yet. A descriptor already on
			' SuperOpenParams is therefore reused as is.
			If (ActnPath.Flags And WinAPIs.TaskActionFlags.ACTION_FLAG_COPY_FILE_SECURITY) <> WinAPIs.TaskActionFlags.ACTION_FLAG_NONE AndAlso BypassSettingSecurity = False AndAlso ActnPath.SuperOpenParams.SecurityDescriptor Is Nothing Then
				If SourceActionPath IsNot Nothing Then
                    If GetFileSecurity(New MELRADEXPathInfo(FullPath(SourceActionPath), False), ActnPath.SuperOpenParams.SecInfo, secBytes, SourceActionPath.SuperOpenParams.SecFlags, SourceActionPath) = False Then
						' A failed read becomes a Warning with a SecurityErr prefix, and the
						' directory is still created without copied security.
						ActnPath.ResultEx.EventSeverity = MELRADEXCommon.EventSeverity.Warning
						ActnPath.ResultEx.EventCategory = MELRADEXCommon.EventCategory.SecurityErr
						ActnPath.ResultEx.AddMessagePrefix(MELRADEXMsgManager4.MELRADEX_Msg(514))
					Else
						ActnPath.SuperOpenParams.SecurityDescriptor = secBytes
					End If
				Else
                    ' Without a source path there is nothing to copy from, so only a Warning is
                    ' recorded and creation goes on.
                    CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.SecurityErr, MELRADEXMsgManager4.MELRADEX_Msg(4293) & MELRADEXMsgManager4.MELRADEX_Msg(4294), Nothing)
				End If
			End If

			Dim folderAlreadyExists As Boolean = False
			Dim permissionDenied As Boolean = False
			' A failure to create the parent folders is logged only as Information and does not
			' stop the method; the open below still runs.
			If MakeNestedDirs(ActnPath, folderAlreadyExists, permissionDenied) = False Then
				CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Information, MELRADEXCommon.EventCategory.DestErr, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4975), FullPath(ActnPath)), Nothing)
			End If


			' For these product categories the method ends here with True after the folder work,
			' without writing an archive entry.
			If MELRADEXMsgManager4.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.Plain OrElse MELRADEXMsgManager4.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MELRADEXDiscover OrElse MELRADEXMsgManager4.cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.SqlServerBackup Then
				result = True
				Return result
			End If

			FileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
			' CREATE_ALWAYS combined with the CreateDirectory and ArchiveEntry request flags
			' creates the directory entry at intArchPath inside the archive.
			If OpenFile(FileIO, ActnPath, intArchPath, MELRADEXEnums.AccessFlags.Write, IntPtr.Zero, MELRADEXEnums.ShareFlags.ZERO, MELRADEXEnums.CreationFlags.CREATE_ALWAYS, MELRADEXEnums.FileFlags.None, MELRADEXFileRequest.MELRADEX_File_Request_Flags.CreateDirectory Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.ArchiveEntry, "", 0, 0, False, False, 0, #1/1/1900#, ActnPath.FileId, ActnPath.InstanceId, 0) = False Then
				' On failure, only the category and a message prefix are changed on the path's
				' existing result, and the method returns False.
				ActnPath.ResultEx.EventCategory = MELRADEXCommon.EventCategory.ArchiveErr
				ActnPath.ResultEx.AddMessagePrefix(MELRADEXMsgManager4.MELRADEX_Msg(2448))
				Return result
			End If
			CloseFile(FileIO, ActnPath, False, True)

			result = True

			Return result
		Catch ex As System.Exception
            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", ex)
            Return result
        Finally
            ' This close runs whenever FileIO was created, so it covers early returns and
            ' exceptions between the open and the explicit close.
            If FileIO IsNot Nothing Then CloseFile(FileIO, ActnPath, False, False)

			MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(routineId)
		End Try
	End Function


    ''' <summary>
    ''' Deletes FileName, which defaults to the action path's full path, and returns True on success
    ''' or when the file is already gone. FTP deletes go through a pooled connection and count as
    ''' success unless they throw. Pillar storage returns True without any I/O.
    ''' </summary>
    Private Function DeleteFile(ByVal ActnPath As ActionPath, Optional FileName As MELRADEXPathInfo = Nothing) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim ftp As MELRADEXFTP = Nothing
        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".DeleteFile", MELRADEXAppErrorLevels.Err)


			If FileName Is Nothing Then FileName = New MELRADEXPathInfo(FullPath(ActnPath), False)
            ' CopyStats is created on demand so that the FTP and FileIO delete calls always have a
            ' statistics object to update.
            If ActnPath.CopyStats Is Nothing Then ActnPath.CopyStats = New CopyStats()

            If ActnPath.IsFTP Then
				ftp = MELRADEXFTP.GetFTPConnection(ActnPath.FtpProperties)
				ftp.DeleteFile(FileName.FullPath, ActnPath.CopyStats, JobState)
			ElseIf ActnPath.StorageType = MELRADEXEnums.StorageTypeEnum.StorageType_Pillar Then
                Result = True
            Else
                Dim FileIO As FileIOItem = Nothing
                Dim Kill As Boolean = False
                Try
                    FileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)

                    ' A configured backup folder takes precedence: a successful move returns True
                    ' without deleting. A failed move only logs Information and falls through to a
                    ' normal delete.
                    If Len(ActnPath.BackupFolder) > 0 Then
                        If FileIO.MoveToBackupFolder(ActnPath, m_TaskRequest) = False Then
                            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Information, MELRADEXCommon.EventCategory.BackupErr, "Unable to save the original file to the backup folder. ")
                        Else
                            Result = True
                            Return Result
                        End If
                    End If

                    If FileIO.DeleteFile(FileName, ActnPath.CopyStats) = False Then
                        ' File or path not found counts as success. An Information PartialSuccess
                        ' event is recorded and ActionResult becomes Successful, and Kill then
                        ' returns Result, which is True.
                        If FileIO.LastError = WinAPIs.ERROR_FILE_NOT_FOUND OrElse FileIO.LastError = WinAPIs.ERROR_PATH_NOT_FOUND Then
                            Result = True
                            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FileIO.LastError)
                            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Information, MELRADEXCommon.EventCategory.PartialSuccess, MELRADEXMsgManager4.MELRADEX_Msg(395), MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_LastException)
                            ActnPath.ActionResult = ActionPath.ActionResults.Successful
						ElseIf FileIO.LastError = WinAPIs.ERROR_SHARING_VIOLATION Then
							MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FileIO.LastError)
							CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.SourceCollision, "", MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_LastException)
							ActnPath.ActionResult = ActionPath.ActionResults.Skipped
						Else
                            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FileIO.LastError)
                            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_LastException)
                        End If
                        ' Kill is set on every failed delete so the method returns Result as
                        ' decided above instead of reaching the final Result = True.
                        Kill = True
                    End If
                Catch ex As Exception
                    ' Rethrowing lets the inner Finally dispose FileIO before the outer Catch
                    ' records the exception.
                    Throw
                Finally
                    FileIOItem.DisposeFileIOClass(FileIO)
                End Try

                If Kill Then
                    Return Result
                End If
            End If

            Result = True

            Return Result
        Catch ex As System.Exception
            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", ex)
            Return Result
        Finally
            If ftp IsNot Nothing Then MELRADEXFTP.ReleaseFTPConnection(ftp)

            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Function

    ''' <summary>
    ''' Removes the folder of m_CurActionPath, recursively when its flags include
    ''' ACT_FILTER_RECURSIVE. The Boolean return is True only when a local removal succeeded. FTP
    ''' removals and a folder that was already gone return False, even when ActionResult is set to
    ''' Successful.
    ''' </summary>
    Private Function RemoveDirectory() As Boolean
		Dim RoutineId As Integer
		Dim Result As Boolean = False
		Dim FileIO As FileIOItem = Nothing
		Dim ftp As MELRADEXFTP = Nothing

		Try
			RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveDirectory", MELRADEXAppErrorLevels.Err)

			FileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
			Dim FolderPath As New MELRADEXPathInfo(FullPath(m_CurActionPath), False)

			If m_CurActionPath.CopyStats Is Nothing Then m_CurActionPath.CopyStats = New CopyStats()

			If m_CurActionPath.IsFTP Then
				ftp = MELRADEXFTP.GetFTPConnection(m_CurActionPath.FtpProperties)
                If ftp.RemoveDirectory(FullPath(m_CurActionPath), (CType(m_CurActionPath.Flags, FileActionFlags) And FileActionFlags.ACT_FILTER_RECURSIVE) <> 0, m_CurActionPath.CopyStats, JobState) Then
                    m_CurActionPath.ActionResult = ActionPath.ActionResults.Successful
                Else
                    m_CurActionPath.ActionResult = ActionPath.ActionResults.FailedWarn
                End If
			Else
				Dim interrupted As Boolean = False
				' The expiration, five minutes from now, is passed with the interrupted flag. When
				' that flag comes back set, the removal is reported as a Timeout with FailedError,
				' whatever Result held.
				Dim expiration As Date = DateTime.UtcNow.AddMinutes(5)
                Result = FileIO.RemoveDirectory(FolderPath, (CType(m_CurActionPath.Flags, FileActionFlags) And FileActionFlags.ACT_FILTER_RECURSIVE) <> 0, m_CurActionPath.CopyStats, interrupted, expiration)
                If interrupted Then
					CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Information, MELRADEXCommon.EventCategory.Timeout, "Truncate delete interrupted due to long duration. ")
					Result = False
					m_CurActionPath.ActionResult = ActionPath.ActionResults.FailedError
					Return Result
				End If

                If Result = False Then
                    ' The following are ok if path not found.
                    If FileIO.LastError = WinAPIs.ERROR_FILE_NOT_FOUND OrElse FileIO.LastError = WinAPIs.ERROR_PATH_NOT_FOUND Then
                        MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, FileIO.LastError)
                        CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Information, MELRADEXCommon.EventCategory.PartialSuccess, MELRADEXMsgManager4.MELRADEX_Msg(4312), MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_LastException)
                        Result = False
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.Successful
                    Else
                        ' A non-empty folder gets its own message and other errors share another;
                        ' both end as a Warning DeleteErr event with FailedError.
                        If FileIO.LastError = WinAPIs.ERROR_DIR_NOT_EMPTY Then
                            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, MELRADEXMsgManager4.MELRADEX_Msg(5812), True, False, FileIO.LastError)
                        Else
                            MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, MELRADEXMsgManager4.MELRADEX_Msg(5813), True, False, FileIO.LastError)
                        End If
                        CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.DeleteErr, "", MELRADEXMsgManager4.cMELRADEX.MELRADEXErr_LastException)
                        Result = False
                        m_CurActionPath.ActionResult = ActionPath.ActionResults.FailedError
                    End If
                End If
            End If


            Return Result
		Catch ex As System.Exception
            CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", ex)
			Return Result
		Finally
			If ftp IsNot Nothing Then MELRADEXFTP.ReleaseFTPConnection(ftp)
			FileIOItem.DisposeFileIOClass(FileIO)

			MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
		End Try
	End Function

    ''' <summary>
    ''' Returns whether FolderPath exists, using the FTP connection or a local FileIO. Not-found and
    ''' invalid-name errors return the lookup's result with no event. Any other nonzero LastError is
    ''' logged as a Severe PathErr that includes the code. Exceptions are logged as SourceErr, and
    ''' the current result is returned.
    ''' </summary>
    Private Function FolderExists(ByVal FolderPath As MELRADEXPathInfo, ByVal ActnPath As ActionPath) As Boolean
        Dim routineId As Integer
        Dim result As Boolean = False
        Dim ftp As MELRADEXFTP = Nothing

        Try
            MELRADEXMsgManager4.cMELRADEX.LogTaskId = m_TaskRequest.JobDisplayId
            '*** Start the error handling
            routineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".FolderExists", MELRADEXAppErrorLevels.Err)

            If ActnPath.IsFTP Then
                ftp = MELRADEXFTP.GetFTPConnection(ActnPath.FtpProperties)
                result = ftp.FolderExists(FolderPath.FullPath, JobState)
            Else
                Dim fileIO As FileIOItem = Nothing
                Try
                    fileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
                    result = fileIO.FolderExists(FolderPath)
                    If fileIO.LastError <> 0 Then
                        Select Case fileIO.LastError
                            ' These codes mean the folder is absent or the name cannot be a path,
                            ' so they are not reported.
                            Case WinAPIs.ERROR_FILE_NOT_FOUND, WinAPIs.ERROR_PATH_NOT_FOUND, WinAPIs.ERROR_INVALID_NAME
                            Case Else
                                MELRADEXMsgManager4.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, fileIO.LastError)
                                CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.PathErr, MELRADEXMsgManager4.MELRADEX_Msg(4978) & "ErrorCode=" & fileIO.LastError)
                        End Select
                    End If
                Catch ex As Exception
                    Throw
                Finally
                    FileIOItem.DisposeFileIOClass(fileIO)
                End Try
            End If
        Catch ex As Exception
            CreatePathEvent(ActnPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", ex)
        Finally
            If ftp IsNot Nothing Then MELRADEXFTP.ReleaseFTPConnection(ftp)

            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(routineId)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Renames each unprocessed, non-source entry of m_TaskRequest.ActionPaths to RootPath plus
    ''' NewFileName, setting m_CurActionPath to each in turn so events land on it. FTP renames must
    ''' stay in the same folder. Local renames check for an existing destination, clear the
    ''' read-only attribute before renaming and restore the original attributes on the new path
    ''' afterwards. One FileIOItem serves the whole loop and is disposed once.
    ''' </summary>
    Private Sub ProcessRename()
        Dim RoutineId As Integer

        Dim OldPath As MELRADEXPathInfo
        Dim NewPath As MELRADEXPathInfo
        Dim DestPathIsSource As Boolean = False
        Dim fileIO As FileIOItem = Nothing

        Try
            RoutineId = MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessRename", MELRADEXAppErrorLevels.Err)

            fileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize)
            For ActionVal As Integer = 0 To m_TaskRequest.ActionPaths.Length - 1
                m_CurActionPath = m_TaskRequest.ActionPaths(ActionVal)

                ' Skip anything that's already processed
                If m_CurActionPath Is Nothing OrElse m_CurActionPath.ActionResult <> ActionPath.ActionResults.Unknown OrElse m_CurActionPath.IsSourcePath Then Continue For

                OldPath = New MELRADEXPathInfo(FullPath(m_CurActionPath), False)
                NewPath = New MELRADEXPathInfo(m_CurActionPath.RootPath & m_CurActionPath.NewFileName, False)
                ' The comparison ignores case, so a rename that only changes letter case counts as
                ' the same path and skips the destination-exists check.
                DestPathIsSource = (String.Compare(OldPath.FullPath, NewPath.FullPath, True) = 0)

                If String.IsNullOrEmpty(OldPath.FullPath) Then
                    CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.ActionErr, MELRADEXMsgManager4.MELRADEX_Msg(4313))
                    Continue For
                End If

                If m_CurActionPath.IsFTP Then
                    ' The rename goes ahead only when the old and new folders match ignoring
                    ' case. A change of folder is rejected as Severe, and ActionResult is not set.
                    If String.Compare(OldPath.Directory, NewPath.Directory, True) = 0 Then
                    Else
                        ' FTP rename does not allow a MOVE. So prevent that from occcurring.
                        CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.ActionErr, MELRADEXMsgManager4.MELRADEX_Msg(4314) & MELRADEXMsgManager4.MELRADEX_Msg(4315))
                        Continue For
                    End If
                Else
                    ' only check if destination path if not same - meaning, it's a local move
                    If DestPathIsSource = False Then
                        ' Within 10 seconds of the task being queued the destination check is
                        ' skipped. For example, if the task was queued at 12:00:00, a run at
                        ' 12:00:08 skips the check and a run at 12:00:11 performs it.
                        If m_TaskRequest.TaskQueueTime.AddSeconds(10) >= DateTime.UtcNow Then
                            ' probably a recheckpath - skip this test but those cases will figure out the rename was successful
                            ' on the next pass
                        Else
                            ' check to see if destination file exists
                            If m_TaskRequest.IsFolder Then
                                If fileIO.FolderExists(NewPath) Then
                                    ' If the new name exists and the old one does not, the rename
                                    ' is taken as already done and the entry keeps its
                                    ' ActionResult unchanged; the file branch below follows the
                                    ' same rule.
                                    If fileIO.FolderExists(OldPath) = False Then Continue For
                                    CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.Rename, "Unable to rename folder because the new folder name already exists. Path=" & NewPath.FullPath)
                                    m_CurActionPath.ActionResult = ActionPath.ActionResults.FailedError
                                    Continue For
                                End If
                            Else
                                If fileIO.FileExists(NewPath) Then
                                    If fileIO.FileExists(OldPath) = False Then Continue For
                                    CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.Rename, "Unable to rename file because the new file name already exists. Path=" & NewPath.FullPath)
                                    m_CurActionPath.ActionResult = ActionPath.ActionResults.FailedError
                                    Continue For
                                End If
                            End If
                        End If
                    End If

                    ' for file rename
                    If (m_CurActionPath.SuperOpenParams.CurAttributes And WinAPIs.FileAttributes.READONLY) <> 0 Then
                        ' must remove readonly bit before rename on windows
                        If AlterFileAttributes(OldPath, m_CurActionPath.SuperOpenParams.CurAttributes And (Not WinAPIs.FileAttributes.READONLY), m_CurActionPath) = False Then
                            ' If the read-only bit cannot be cleared, the rename is not attempted
                            ' and only a message prefix is added to the path's result.
                            m_CurActionPath.ResultEx.AddMessagePrefix(MELRADEXMsgManager4.MELRADEX_Msg(450, NewPath.FullPath))
                            Continue For
                        End If
                    End If
                End If

                ' Only a successful rename is handled here; a False return adds nothing further in
                ' this loop.
                If RenameFile(OldPath, NewPath, m_CurActionPath) Then
                    If m_TaskRequest.IsFolder Then
                        CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.Rename, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4979), NewPath.FullPath))
                    Else
                        CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.Rename, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4980), NewPath.FullPath))
                    End If

                    ' The attributes captured before the rename, read-only bit included, are
                    ' restored on the new path. A failure here leaves the rename in place and only
                    ' adds a message.
                    If (m_CurActionPath.SuperOpenParams.CurAttributes And WinAPIs.FileAttributes.READONLY) <> 0 Then
                        If AlterFileAttributes(NewPath, m_CurActionPath.SuperOpenParams.CurAttributes, m_CurActionPath) = False Then
                            ' File rename successful, but altering the attributes failed.
                            m_CurActionPath.ResultEx.AddMessagePrefix(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4317), NewPath.ToString))
                        End If
                    End If
                End If
            Next ActionVal
            Exit Sub
        Catch ex As System.Exception
            ' An exception ends the whole loop, so the remaining action paths stay unprocessed.
            CreatePathEvent(m_CurActionPath, MELRADEXCommon.EventSeverity.Severe, MELRADEXCommon.EventCategory.SourceErr, "", ex)
            Exit Sub
        Finally
            FileIOItem.DisposeFileIOClass(fileIO)

            MELRADEXMsgManager4.cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try
    End Sub

End Class
