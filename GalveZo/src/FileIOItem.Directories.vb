#Region "Imports"

Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.ServiceModel
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.Win32.SafeHandles
Imports MELRADEXBrowseLib
Imports DallaTix
Imports DorleTra
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports ZendaTec
Imports MELRADEXLicenseLib4
Imports FenraLia
Imports System.Data.SqlTypes
Imports ignore = FenraLia.cMELRADEXSQLServer
Imports MELRADEXVssLibInterface
Imports ValriRiaLib
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports MELRADEXMsgManager4
Imports MELRADEXThrottleLib
Imports Rebex.Net
Imports Rebex.Security.Cryptography

#End Region
#Region "FileIOItem"
''' <summary>
'''   All the code that deals with reading/writing to the file system is in this class.
''' </summary>
''' <remarks>
''' </remarks>
Partial Friend Class FileIOItem
	Implements IDisposable

#Region "Constants"

#Region "Properties"

#End Region
#End Region

#Region "Variables"
#Region "Properties"

#End Region

	Private m_OpenCreationDisposition As CreationFlags
	Private m_UseBackupRead As Boolean ' True if backup API being used to read file

	''' <summary>
	'''   Used to the number of bytes written to the primary data stream.
	''' </summary>
	Private m_DataStreamBytesWritten As Long
	''' <summary>
	'''   Used to the number of bytes written to all streams.
	''' </summary>
	Private m_AllStreamsBytesWritten As Long

	''' <summary>
	'''   Contains number of bytes read from all named streams.
	'''   Used to determine if all named streams have been processed.
	'''
	'''   Note, the Windows API BackupRead() call does not return true at eof on newer Windows OS.
	''' </summary>
	Private m_TotalReadBytes As Long

#End Region

#Region "Procedures"

#End Region

#Region "Shared Methods"

#Region "Procedures"
	''' <summary>
	''' Shared by every instance. MakeNestedDirs and CreateDirectory each wait on it and release
	''' it in Finally, so only one thread creates folders at a time. A Mutex can be entered
	''' again by the thread that owns it, which lets MakeNestedDirs call CreateDirectory while
	''' it holds the lock. This only works while every WaitOne is matched by one ReleaseMutex.
	''' </summary>
	Private Shared s_LockCreateFolder As Mutex

#End Region

#End Region

#Region "Methods"

#Region "Procedures"

	''' <summary>
	'''   Wait for asynchronous I/O to complete.
	''' </summary>
	''' <param name="IsRead">True=read was verb, false=write was verb</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function WaitOnIo(ByVal IsRead As Boolean, ByVal StreamState As StreamState,
							  Optional ByVal NumBytesRead As Integer = 0) As Boolean
		Dim ir As Integer
		Dim bOK As Boolean = False

		Try
			ir = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".WaitOnIo", MELRADEX_DebugLogLevels.MELRADEX_LOG_VERBOSE)
			m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

			' Once EOF is set, nothing more is counted or hashed and the call returns True at
			' once.
			If (EOF) Then ' is restore operation already completed? (this happens when file is truncated)
				bOK = True ' wait is over
				Return bOK
			End If

			If (IsRead = False) Then  ' Was this a write operation
				Me.m_AllStreamsBytesWritten += StreamState.BytesToProcess
				If (Me.m_PrimaryStream) Then
					Me.m_DataStreamBytesWritten += StreamState.BytesToProcess
				End If

				' Is MELRADEXLog active?
				If (m_FilePathInfo IsNot Nothing AndAlso cMELRADEX.cMELRADEXLog.LogIsActive) Then
					Dim msg1 As String
					msg1 = String.Concat(String.Format _
						("Write File Offset={0:n0}, Stream Offset={1:n0}, " & _
						"Bytes={2:n0}, m_AllStreamsBytesWritten={3:n0}",
						CurrentFilePosition - StreamState.BytesToProcess, _
						CurrentStreamPosition - StreamState.BytesToProcess, _
						StreamState.BytesToProcess, Me.m_AllStreamsBytesWritten), _
						Environment.NewLine, "Path=", m_FilePathInfo.FullPath)

					cMELRADEX.cMELRADEXLog.InsertMsg(msg1, True, True)

				End If
			Else
				' Is this a read operation
				Me.m_TotalReadBytes = Me.m_TotalReadBytes + NumBytesRead
				' Is MELRADEXLog active?
				If (m_FilePathInfo IsNot Nothing AndAlso cMELRADEX.cMELRADEXLog.LogIsActive) Then
					Dim msg1 As String
					msg1 = String.Concat(String.Format _
						("Read  File Offset={0:n0}, Stream Offset={1:n0}, " & _
						"Bytes={2:n0}, m_TotalReadBytes={3:n0}",
						CurrentFilePosition - NumBytesRead, _
						CurrentStreamPosition - NumBytesRead, _
						NumBytesRead, Me.m_TotalReadBytes), _
						Environment.NewLine, "Path=", m_FilePathInfo.FullPath)

					cMELRADEX.cMELRADEXLog.InsertMsg(msg1, True, True)
				End If

				If (EOF = False) AndAlso Not (m_UseBackupRead) AndAlso (CurrentStreamPosition > 0) Then
					If IsEFS Then
						EOF = CType(m_FileStream, MELRADEXEFSStream).EOF
					Else
						EOF = CurrentFilePosition >= CurrentFileSize
					End If
				End If
			End If

			If (IsRead = False) Then
				If (Me.m_UseBackupWrite) OrElse (m_ProcessingBkupReadBuf) Then
					' In backup-format writes, m_BytesLeftInStream counts down the bytes still
					' owed to the current stream.
					Me.m_BytesLeftInStream -= StreamState.BytesToProcess
				End If
			End If

			' Data in EFS format is never hashed.
			If (CalculateCRC) AndAlso (Not (Me.m_IsEFSFileFormat)) Then ' If CRC being computed and source is not EFS format file
				Dim Buffer() As Byte
				Buffer = Nothing
				Buffer = StreamState.Buffer

				If (IsRead = True) Then
					Dim NumBytesInLastRead As Long
					Dim Offset As Integer

					NumBytesInLastRead = NumBytesRead
					Offset = StreamState.Offset
					If (Me.m_UseBackupRead) Then
						' IFF "Backup API" operation adjust for Stream header
						Dim bs As MELRADEXBackupStream
						bs = CType(m_FileStream, MELRADEXBackupStream)
						' With the backup API the buffer starts with a stream header, and the
						' hash skips those bytes. Example: a 4,096-byte read with a 20-byte
						' header hashes 4,076 bytes starting at Offset+20.
						Offset += bs.HeaderBytesInLastBuffer  ' first block contains a header which must be skipped.
						NumBytesInLastRead -= bs.HeaderBytesInLastBuffer
					End If

					' A zero-byte read, end of stream or end of file closes the hash with the
					' final block. Every other block is added as an intermediate one.
					If (NumBytesRead = 0) OrElse (EndOfStream) OrElse (EOF) Then
						m_clsHash.CalculateFinalBlock(Buffer, Offset, CInt(NumBytesInLastRead))
					Else
						m_clsHash.CalculateBlock(Buffer, Offset, CInt(NumBytesInLastRead))
					End If
				Else
					If (StreamState.LastBlock = True) Then
						m_clsHash.CalculateFinalBlock(Buffer, StreamState.Offset, StreamState.BytesToProcess)
					Else
						m_clsHash.CalculateBlock(Buffer, StreamState.Offset, StreamState.BytesToProcess)
					End If
				End If
			End If

			bOK = True
		Catch ex As Exception
			Dim msg As String
			If IsRead Then
				msg = MELRADEX_Msg(5788) ' "Error reading from file."
			Else
				msg = MELRADEX_Msg(5789) ' Error writing to file
			End If
			' Errors are not rethrown. The exception is kept in m_LastException and the
			' function returns False.
			m_LastException = New MELRADEXException _
				(cMELRADEX, True, ex, 0, msg, _
				 MELRADEXCommon.EventSeverity.MELRADEX_EVENT_SEVERITY_ERROR, _
				 MELRADEXCommon.EventCategory.MELRADEX_EVENT_CATEGORY_REDIR_TARGET, "")

		Finally

			If bOK Then
				' A successful zero-byte read marks end of file. Failed calls leave EOF
				' unchanged.
				If (IsRead) AndAlso (NumBytesRead = 0) Then
					Me.EOF = True

				End If
			End If
			If m_FilePathInfo IsNot Nothing Then
				' IOComplete runs on every exit, including the EOF early return and failures.
				IOComplete(m_FilePathInfo.DriveOrShare(False))
			End If
			cMELRADEX.MELRADEX_RoutinePop(ir)
		End Try

		Return bOK
	End Function

	''' <summary>
	''' Reads from the current position until toOffset bytes have been consumed, in blocks of at
	''' most NumberOfBytesToRead. The data lands in Buffer and is not used afterwards. Example:
	''' toOffset=10,000 with 4,096-byte blocks reads 4,096, 4,096 and then 1,808 bytes.
	''' </summary>
	Private Function CRCCalcToPosition(ByVal Buffer() As Byte,
									   ByVal NumberOfBytesToRead As Integer,
									   ByVal toOffset As Long) As Boolean
		Dim ir As Integer
		Dim bOK As Boolean = False
		Dim NumOfBytesRead As Integer
		Dim NumLoops As Integer ' Number of times busy state was set
		Dim toRead As Long

		Try
			ir = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".CRCCalcToPosition", MELRADEX_DebugLogLevels.MELRADEX_LOG_VERBOSE)

			toRead = toOffset
			Dim ReadSize As Integer
			ReadSize = NumberOfBytesToRead

			While (True)

				NumLoops = NumLoops + 1
				If (toRead < NumberOfBytesToRead) Then
					ReadSize = CInt(toRead)
				End If
				' A failed read makes the function return False. Exceptions are rethrown.
				If (ReadBlock(Buffer, 0, ReadSize, NumOfBytesRead, 0L, FileBuffer.sectDescFlags.NoFlags)) = False Then
					Exit Try
				End If
				toRead -= NumOfBytesRead

				If (toRead <= 0) Then
					Exit While
				End If
			End While   ' End of file read

			' All successful I/O comes here.
			bOK = True

		Catch ex As Exception
			MELRADEX_AssertErrAttach(ex, "", "")
			Throw

		Finally
			' Restore call stack

			cMELRADEX.MELRADEX_RoutinePop(ir)
		End Try

		Return (bOK)
	End Function


	''' <summary>
	'''   Make sure target file exists and if it does, make sure it hasn't been modified.
	''' </summary>
	''' <param name="HandleToTest"></param>
	''' <param name="PathToTest"></param>
	''' <returns></returns>
	Private Function VerifyFile _
		(ByVal HandleToTest As SafeFileHandle, ByVal PathToTest As String,
		 Optional ByVal SecondsDiffAllowed As Integer = 4,
		 Optional ByVal ByteIncreaseAllowed As Long = 500000,
		 Optional ByVal AttrToTest As WinAPIs.FileAttributes = _
			 (WinAPIs.FileAttributes.FILE_ATTRIBUTE_READONLY Or
			  WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or
			  WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM),
		 Optional ByRef CurFileSize As Long = 0,
		 Optional ByRef CurFileTime As Long = 0) As Boolean
		Dim ir As Integer
		Dim bOK As Boolean = False
		Dim _
			FileInfo As _
				WinAPIs.BY_HANDLE_FILE_INFORMATION
		Dim GetFileAttrExInfo As WinAPIs.WIN32_FILE_ATTRIBUTE_DATA
		Dim _
			CurAttr As _
				WinAPIs.FileAttributes
		Dim UseFindFirstFile As Boolean = False
		Dim SecondsDiffAllowedTicks As Long
		Dim gLastWriteTime As Long
		Const _
			MaxTime As _
				Long = 2650353372000000000
		Const MinTime As Long = 94356000000000000

		Try
			ir = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".VerifyFile", MELRADEX_DebugLogLevels.MELRADEX_LOG_VERBOSE)

			' FTP targets are not checked; verification always succeeds for them.
			If Me.IsFtp Then
				bOK = True
				Return bOK
			End If
			' A negative number of seconds allows the file size to change in both directions.
			SecondsDiffAllowedTicks = SecondsDiffAllowed * 10000000L

			If (HandleToTest Is Nothing = False) Then  ' Did caller pass us a handle to use
				' Get actual information about the file we just opened.
				' Note, sometimes "the GetFileInfoByHandle function sets the times to
				' zero in the BY_HANDLE_FILE_INFORMATION structure."
				' "You should use the FindFirstFile function to obtain the file times."
				' 316188
				' http://msdn.microsoft.com/library/default.asp?url=/library/en-us/fileio/pattern_7esn.asp
				' "In Windows XP, FindFirstFile succeeds with bogus dates (1601/1/1
				' 12:00:00 AM UTC) for files located on a share that points to a remote DFS root."
				' 938306
				' Although API does say:
				' GetFileAttributesEx does not return a file time for a root directory (e.g.,
				' \share) when the target is a remote share. However, this same information is
				' correctly returned by FindFirstFile and GetFileInformationByHandle.

				FileInfo = New WinAPIs.BY_HANDLE_FILE_INFORMATION()
				If WinAPIs.GetFileInformationByHandle(HandleToTest, FileInfo) = True Then

					' CurFileSize and CurFileTime are ByRef outputs and are filled in even
					' when verification then fails.
					CurFileSize = MELRADEXCommon.MELRADEX_IntegersToLong _
						(FileInfo.nFileSizeHigh, FileInfo.nFileSizeLow)
					CurFileTime = FileInfo.ftLastWriteTime
					CurAttr = CType(FileInfo.dwFileAttributes, WinAPIs.FileAttributes)

				Else
					m_LastError = CType(System.Runtime.InteropServices.Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
					If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
						Dim msg As String
						msg = String.Format _
							("Error on GetFileInformationByHandle. ErrorCode=0x{0:x} {1}",
							m_LastError, MELRADEXCommon.DecodeAPIError(m_LastError))
						cMELRADEX.cMELRADEXLog.InsertMsg _
							(msg, True, True)
					End If
					Exit Try  ' Error getting info
				End If
				' When the handle reports a zero write time, the code falls back to
				' GetFileAttributesEx by path. In that case the size from the handle is kept,
				' and only the time and attributes are taken from the path.
				If (FileInfo.ftLastWriteTime = 0) Then
					UseFindFirstFile = True
				End If
			End If
			If (UseFindFirstFile) OrElse (HandleToTest Is Nothing) Then
				' Get actual information about the file we just opened.
				' Note, sometimes "the GetFileInfoByHandle function sets the times to
				' zero in the BY_HANDLE_FILE_INFORMATION structure."
				' "You should use the FindFirstFile function to obtain the file times."
				' 316188
				' http://msdn.microsoft.com/library/default.asp?url=/library/en-us/fileio/pattern_7esn.asp
				' "In Windows XP, FindFirstFile succeeds with bogus dates (1601/1/1
				' 12:00:00 AM UTC) for files located on a share that points to a remote DFS root."
				' 938306
				' Although API does say:
				' GetFileAttributesEx does not return a file time for a root directory (e.g.,
				' \share) when the target is a remote share. However, this same information is
				' correctly returned by FindFirstFile and GetFileInformationByHandle.

				GetFileAttrExInfo = New WinAPIs.WIN32_FILE_ATTRIBUTE_DATA()

				If WinAPIs.GetFileAttributesEx(PathToTest, WinAPIs.GET_FILEEX_INFO_LEVELS.GetFileExInfoStandard, GetFileAttrExInfo) = True Then

					If (UseFindFirstFile = False) Then
						CurFileSize = MELRADEXCommon.MELRADEX_IntegersToLong _
							(GetFileAttrExInfo.nFileSizeHigh, GetFileAttrExInfo.nFileSizeLow)
					End If
					CurFileTime = GetFileAttrExInfo.ftLastWriteTime
					CurAttr = GetFileAttrExInfo.dwFileAttributes
				Else
					m_LastError = CType(System.Runtime.InteropServices.Marshal.GetLastWin32Error(), WinAPIs.APIErrors)

					If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
						Dim msg As String
						msg = String.Concat(String.Format _
						("Error on GetFileAttributesEx. ErrorCode=0x{0:x} {1}",
							m_LastError, MELRADEXCommon.DecodeAPIError(m_LastError)), Environment.NewLine, "Path=", PathToTest)
						cMELRADEX.cMELRADEXLog.InsertMsg _
							(msg, True, True)
					End If
					Exit Try  ' Error getting info.
				End If
			End If

			' Prevent underflow or overflow errors by handling out of range values returned by GetLastWrite().
			If ((CurFileTime < MELRADEXCommon.MinFileTime) Or (CurFileTime > MELRADEXCommon.MaxFileTime)) Then CurFileTime = MELRADEXCommon.MinFileTime

			' Calculate the difference in time diff in 100 nanosecond ticks because
			' the file time is down to 100 nanoseconds.  We do not care about
			' daylight savings time.
			gLastWriteTime = CurFileTime - Me.m_FileRequest2.CurLastWriteTime
			' Only the distance matters. A file 3 seconds older passes just as one 3 seconds
			' newer does.
			If (gLastWriteTime < 0) Then
				gLastWriteTime = gLastWriteTime * -1
			End If

			' Take into account invalid max and min values of FileTime.
			If ((CurFileTime < MinTime) Or (CurFileTime > MaxTime)) Then
				' When the current time is outside MinTime..MaxTime, the time check is
				' disabled and only size and attributes decide.
				gLastWriteTime = 0
			End If

			' Verify FileTime and FileAttributes
			If ((CurAttr And AttrToTest) <> (Me.m_FileRequest2.CurAttributes And AttrToTest)) OrElse
			   ((SecondsDiffAllowedTicks < 0) AndAlso
				((Math.Abs(Me.m_FileRequest2.CurFileSize - (CurFileSize)) > ByteIncreaseAllowed) OrElse
				 (gLastWriteTime > (SecondsDiffAllowedTicks * -1)))) OrElse
			   ((SecondsDiffAllowedTicks >= 0) AndAlso
				((CurFileSize < Me.m_FileRequest2.CurFileSize) OrElse
				 ((CurFileSize - Me.m_FileRequest2.CurFileSize) > ByteIncreaseAllowed) OrElse
				 (gLastWriteTime > SecondsDiffAllowedTicks))) Then
				' Error message includes date and attributes.
				If cMELRADEX.cMELRADEXLog.LogIsActive Then
					cMELRADEX.cMELRADEXLog.InsertMsg(String.Concat _
					(String.Format _
					 ("File changed. Time Difference={0:n1} secs, ExpectedDate={1}, Found={2}. {3}" &
					   "Expected Attr={4}, Found={5}. Expected FileSize={6:n0}, Found={7:n0}",
					  gLastWriteTime / 10000000, DateTime.FromFileTime(m_FileRequest2.CurLastWriteTime), DateTime.FromFileTime(CurFileTime),
					    Environment.NewLine, DirectCast(m_FileRequest2.CurAttributes, WinAPIs.FileAttributes).ToString(), CurAttr.ToString(),
					  m_FileRequest2.CurFileSize, CurFileSize), Environment.NewLine,
					 String.Format("SecondsDiffAllowed={0:n0}, ByteIncreaseAllowed={1:n0}", SecondsDiffAllowed, ByteIncreaseAllowed)), True, True)
				End If

				' Reached when the file changed. Only the bits in AttrToTest are compared.
				' With SecondsDiffAllowed >= 0 the file may only grow, by at most
				' ByteIncreaseAllowed. A negative value allows that much change in either
				' direction and uses the absolute seconds. Example with the defaults: expected
				' 1,000,000 bytes, found 1,400,000 and 3 seconds later passes; found 999,999
				' fails.
				m_LastError = WinAPIs.APIErrors.ERROR_INVALID_DATA
				Exit Try
			Else
				If (cMELRADEX.cMELRADEXLog.LogIsActive) Then _
					cMELRADEX.cMELRADEXLog.InsertMsg("Verified that file is unchanged.", True, True)
			End If

			' All successful I/O comes here.
			bOK = True

		Catch ex As Exception
			' After disposal the exception is swallowed and the function returns False.
			If Not disposedValue Then
				MELRADEX_AssertErrAttach(ex, "", "")
				Throw
			End If
		Finally

			' Restore call stack
			cMELRADEX.MELRADEX_RoutinePop(ir)
		End Try

		Return (bOK)
	End Function

	''' <summary>
	'''   If user has created a source/output folder szPath for file, create it because "FileExists()" call will fail.
	''' </summary>
	''' <param name="FileRequest">Output file path</param>
	''' <returns>True = Successful</returns>
	Private Function VerifyDestinationFolder(ByVal FileRequest As MELRADEXFileRequest) As Boolean
		Dim ir As Integer
		Dim bOK As Boolean = False
		Dim tmpPathInfo As MELRADEXPathInfo

		Try
			ir = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".VerifyDetinationFolder", MELRADEX_DebugLogLevels.MELRADEX_LOG_VERBOSE)

			' Is this I/O for a write operation?
			If (Me.m_FileRequest2 IsNot Nothing) AndAlso _
				(Me.m_OpenDesiredAccess And AccessFlags.VB6_GENERIC_WRITE) Then

				' This is the folder that will hold the file, with no trailing backslash.
				' Requests opened without write access skip all folder work and return True.
				tmpPathInfo = New MELRADEXPathInfo _
					(Me.m_FilePathInfo.DriveOrShare(False) & _
					 Me.m_FilePathInfo.Directory.TrimEnd("\"c), False, False, 0, False, 0, "")

				' Folders are created only when the request has already created the path
				' (FilePathCreated) or when the caller asks for it with CreateOutputFolder.
				If (Me.m_FileRequest2.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.FilePathCreated) <> 0 OrElse _
					(FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CreateOutputFolder) Then

					Dim MadeDir As Boolean
					Dim MadeTempDir As Boolean
					Dim CopyStats As CopyStats

					' Unless the path was already created, the prime folder must exist first.
					' If it does not, the error from FolderExists is copied into
					' FileRequest.ErrorCode and False is returned.
					If (Me.m_FileRequest2.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.FilePathCreated) = 0 Then
						Dim pInfo As MELRADEXPathInfo = New MELRADEXPathInfo(tmpPathInfo.FullPath, False, False, 0, False, 0, "")
						If (FileRequest.Flags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.CreateOutputFolder) Then
							' User has requested to use the path from the user interface
							' verses the original path if the user manually changed the path.
							pInfo.FullPath = String.Concat(tmpPathInfo.DriveOrShare(False), tmpPathInfo.Directory.TrimEnd("\"c))
						End If
						If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg _
							(String.Format("DestPrimeFolder={0}", pInfo.InternalPath(False)), True, True)
						' Report the error code on create folder failures
						If (FolderExists(pInfo) = False) Then FileRequest.ErrorCode = m_LastError : Exit Try
					End If

					MadeDir = False
					MadeTempDir = False
					CopyStats = New CopyStats()

					If (Me.m_IsFtp = False) Then
						If (MakeNestedDirs(tmpPathInfo, Nothing, MadeDir, MadeTempDir, CopyStats) = False) Then
							Exit Try
						End If
					Else
						If (m_FtpClass.MakeNestedDirs(tmpPathInfo.FullPath, 0, MadeDir, MadeTempDir, CopyStats, Me.JobState) = False) Then
							Exit Try
						End If
					End If


					' CreatedOutputFolder tells the caller that a folder was made for this
					' request.
					If (MadeDir = True) Then
						FileRequest.Flags = (FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.CreatedOutputFolder)
					End If
					If (MadeTempDir = True) AndAlso (Me.m_IsFtp = False) Then SetFileAttributes(tmpPathInfo, WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM)
					If (Me.m_OpenCreationDisposition = CreationFlags.OPEN_ALWAYS) Then
						If (FileExists(Me.m_FilePathInfo) = True) Then
							FileRequest.Flags = (FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.TargetFileAlreadyExists)
						End If
						' FileExists may leave an error code behind. With OPEN_ALWAYS an
						' existing target is only recorded as a flag, not treated as an error.
						m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
					End If
				End If
			End If

			bOK = True


		Catch ex As Exception
			If Not disposedValue Then
				MELRADEX_AssertErrAttach(ex, "", "")
				Throw
			End If
		Finally

			' Restore call stack
			cMELRADEX.MELRADEX_RoutinePop(ir)
		End Try

		Return (bOK)
	End Function


	''' <summary>
	'''   Make a series of nested folders that exist under a parent folder.
	''' </summary>
	'''
	''' <param name="OutputPath">Full path including folders to be created.</param>
	'''
	''' <param name="TemplatePath">Template path whose
	'''   security descriptor will copy when creating the new
	'''   directories.  May be nothing in which case, the new
	'''   directories will inherit the execution context's security
	'''   descriptor.</param>
	'''
	''' <returns>True True=Success</returns>
	Public Function MakeNestedDirs(ByVal OutputPath As MELRADEXPathInfo,
								   ByVal TemplatePath As MELRADEXPathInfo,
								   ByRef FolderCreated As Boolean,
								   ByRef TempFolderCreated As Boolean,
								   ByVal CopyStats As CopyStats) As Boolean
		Dim ir As Integer
		Dim bOK As Boolean
		' Index of first segment to make
		Dim FirstSeg As Integer = 0
		' Index of last segment to be created
		Dim LastSeg As Integer = 0
		' Loop index
		Dim i As Integer = 0

		bOK = False
		FolderCreated = False ' No folders created yet
		TempFolderCreated = False

		Try
			ir =
				cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".MakeNestedDirs", MELRADEX_DebugLogLevels.MELRADEX_LOG_VERBOSE)
			' The lock is taken before the existence test, so the test and the creation below
			' cannot interleave with another thread's. The early Return still releases it in
			' Finally.
			s_LockCreateFolder.WaitOne()
			' No folders created yet
			FolderCreated = False
			TempFolderCreated = False

			If FolderExists(OutputPath) Then
				bOK = True
				Return bOK
			End If


			' Find the right most folder that already exists.
			m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS


			FirstSeg = CInt(IIf(OutputPath.IsUNC, 3, 2))

			Dim tmpPath As New MELRADEXPathInfo _
				(OutputPath.DriveOrShare(False), False, False, 0, False, 0, "")
			' Walk backwards from the parent of OutputPath to find the longest prefix that
			' already exists. Example: with FirstSeg=2 and Segments=5, the prefixes ending at
			' segments 4, 3 and 2 are tested; if the one ending at 3 exists, the next loop
			' creates segments 4 and 5. The full path is not tested again because FolderExists
			' already failed for it.
			For LastSeg = (OutputPath.Segments - 1) To FirstSeg Step -1

				For i = FirstSeg To LastSeg

					tmpPath.FullPath = String _
						.Concat(tmpPath.FullPath, "\", OutputPath.Segment(i))

				Next i

				If FolderExists(tmpPath) = True Then

					If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
						cMELRADEX.cMELRADEXLog.InsertMsg _
							(String.Format("Right most existing folder is {0}", tmpPath.InternalPath(False)), True, True)
					End If

					Exit For  ' Found an existing parent folder, this is the parent folder.
				End If

				m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
				' The inner loop appends to tmpPath, so it must start again from the drive or
				' share before the next shorter prefix is built. If no prefix exists, the loop
				' ends with LastSeg = FirstSeg - 1 and tmpPath at the root, and creation
				' starts at FirstSeg.
				tmpPath.FullPath = OutputPath.DriveOrShare(False)
			Next LastSeg


			' Segment indices run up to Segments inclusive. Each pass extends tmpPath by one
			' level and creates it.
			For LastSeg = LastSeg + 1 To OutputPath.Segments
				tmpPath.FullPath = String.Concat(tmpPath.FullPath, "\", OutputPath.Segment(LastSeg))

				If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg _
					(String.Format("Creating folder: {0}", tmpPath.InternalPath(False)), True, True)

				Dim szPathInfoTemplate As MELRADEXPathInfo
				szPathInfoTemplate = Nothing

				' Only the deepest folder gets the template's security descriptor.
				' Intermediate folders are created without a template.
				If LastSeg = OutputPath.Segments Then
					szPathInfoTemplate = TemplatePath
				End If

				If CreateDirectory(tmpPath, szPathInfoTemplate) <> True Then Exit For

				'the file path has been created. No interest to create this path for the other files. So, a flag is needed
				If OutputPath.Segment(LastSeg) = FileIOService.SureSyncTempFolder Then
					TempFolderCreated = True
					'make temp hidden
					SetFileAttributes(tmpPath, WinAPIs.FileAttributes.FILE_ATTRIBUTE_HIDDEN Or WinAPIs.FileAttributes.FILE_ATTRIBUTE_SYSTEM)
					' Failing to set the hidden and system attributes must not fail the folder
					' creation.
					m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
				Else
					' Only folders other than the temp folder count as created and are added
					' to CopyStats, which may be Nothing here.
					FolderCreated = True
					If CopyStats IsNot Nothing Then CopyStats.NumFolders += 1
				End If
			Next

			If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
				cMELRADEX.cMELRADEXLog.InsertMsg _
					(String.Format("Exiting MakeNestedDirs LastError={0}", m_LastError), True, True)
			End If

			' The result depends on m_LastError alone. An Exit For after a failed
			' CreateDirectory leaves that call's error code here.
			bOK = (m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS)

		Catch ex As Exception
			If Not disposedValue Then
				MELRADEX_AssertErrAttach(ex, "", "")
				Throw
			End If
		Finally
			cMELRADEX.MELRADEX_RoutinePop(ir)
			s_LockCreateFolder.ReleaseMutex()
		End Try

		Return bOK
	End Function


	''' <summary>
	'''   Create a directory.
	''' </summary>
	''' <param name="PathName">Folder to be created</param>
	''' <param name="TemplatePath">Folder which new folder should inherit permissions/ security privs.</param>
	Public Function CreateDirectory(ByVal PathName As MELRADEXPathInfo, Optional ByVal TemplatePath As MELRADEXPathInfo = Nothing) As Boolean
		Dim ir As Integer
		Dim bOK As Boolean
		Dim TemplateFolderExists As Boolean = False
		Dim bAlreadyExists As Boolean = False

		bOK = False

		Try
			ir = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".CreateDirectory", MELRADEX_DebugLogLevels.MELRADEX_LOG_VERBOSE)

			' Do we have a template folder to inherit permissions
			If TemplatePath IsNot Nothing AndAlso (String.IsNullOrEmpty(TemplatePath.InternalPath(False)) = False) Then
				' Make sure template folder exists
				If FolderExists(TemplatePath) Then
					Dim ffdata As New WinAPIs.WIN32_FIND_DATA
					Const IO_REPARSE_TAG_MOUNT_POINT = &HA0000003

					Dim FindFstHndle As MELRADEXSafeFindHandle = WinAPIs.FindFirstFile(TemplatePath.InternalPath(False), ffdata)
					If FindFstHndle.IsInvalid Then
						m_LastError = CType(System.Runtime.InteropServices.Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
					Else
						' A template that is a mount point is not used. FindFirstFile reports
						' the reparse tag in dwReserved0 when the reparse attribute is set.
						' Any other folder, including other reparse points, is used as the
						' template.
						If CBool(ffdata.dwFileAttributes And WinAPIs.FileAttributes.FILE_ATTRIBUTE_REPARSE_POINT) = False OrElse _
						   ffdata.dwReserved0 <> IO_REPARSE_TAG_MOUNT_POINT Then
							TemplateFolderExists = True
						End If
						FindFstHndle.Close()
					End If
				End If
			End If

			Dim result As Boolean
			Try
				s_LockCreateFolder.WaitOne()
				'try for 10 seconds since it's set in sometime a suddenly disappear
				'(lock on s_LockCreateFolder -> only one thread will run this section of code)
				Dim MaxTime As DateTime = DateTime.UtcNow.AddSeconds(10)
				' ERROR_NOT_READY is retried every 500 ms until 10 seconds have passed. After
				' that the loop ends with that error and the function returns False.
				Do
					Dim TryAgain As Boolean = False
					m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

					If TemplateFolderExists Then
						result = WinAPIs.CreateDirectoryEx(TemplatePath.InternalPath(False), PathName.InternalPath(False), New IntPtr())
					Else
						result = WinAPIs.CreateDirectory(PathName.InternalPath(False), New IntPtr())
					End If

					If Not result Then
						m_LastError = CType(System.Runtime.InteropServices.Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
						' A folder that already exists counts as success; bAlreadyExists only
						' shows up in the log.
						If m_LastError = WinAPIs.APIErrors.ERROR_ALREADY_EXISTS Then
							bAlreadyExists = True
							m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS
						ElseIf m_LastError = WinAPIs.APIErrors.ERROR_NOT_READY Then
							If (DateTime.UtcNow < MaxTime) Then
								TryAgain = True
								cMELRADEX.MELRADEX_Sleep(500, False)
							End If
						Else
							' Exit Try leaves only this inner Try. The inner Finally releases
							' the mutex, and execution goes on below with m_LastError still
							' holding the failure, so the function returns False and does not
							' throw.
							Exit Try
						End If
					End If

					If TryAgain = False Then
						Exit Do
					End If
				Loop

			Catch ex As Exception
				Throw
			Finally
				s_LockCreateFolder.ReleaseMutex()
			End Try

			bOK = (m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS)

		Catch ex As Exception
			If Not disposedValue Then

				MELRADEX_AssertErrAttach(ex, "", "")
				Throw
			End If

			' Reached only after disposal, when the exception is swallowed; the caller gets
			' False.
			m_LastError = WinAPIs.APIErrors.ERROR_CANCELLED
		Finally
			' Logged on every exit, including success.
			If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg _
			(String.Format _
			("Error code={0}, AlreadyExists={1}, TemplateExists={2}, Path={3}",
			 m_LastError, bAlreadyExists, TemplateFolderExists,
			 PathName.InternalPath(False)), True, True)
			' Restore call stack
			cMELRADEX.MELRADEX_RoutinePop(ir)
		End Try

		Return bOK
	End Function


	''' <summary>
	'''   Remove a directory.
	''' </summary>
	''' <param name="DirPath">Drectory path</param>
	''' <param name="DelContents">If true, contents of directory will be deteled.</param>
	Public Function RemoveDirectory(ByVal DirPath As MELRADEXPathInfo, ByVal DelContents As Boolean, ByVal CopyStats As CopyStats, ByRef NeedRetry As Boolean, ByVal MaxTruncTime As Date) As Boolean
		Dim ir As Integer
		Dim bOK As Boolean
		' This deadline of HighResTimer plus 10000 limits the access-denied retries below.
		Dim tmStart As Double = MELRADEXCommon.HighResTimer() + 10000 ' Set 10 second expire time
		Dim DoRetry As Boolean = False

		bOK = False

		Try
			ir = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".RemoveDirectory", MELRADEX_DebugLogLevels.MELRADEX_LOG_VERBOSE)


			If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting directory: {0}", DirPath.InternalPath(False)), True, True)

			' Skip deleting the contents of the temp folder unless the contents are to be deleted.
			If (DirPath.FileNameAndExt <> FileIOService.SureSyncTempFolder) OrElse (DelContents) Then
				DeleteFolderContents(DirPath, CopyStats, Not (DelContents), NeedRetry, MaxTruncTime)
			End If

			WinAPIs.SetLastError(0)

			m_LastError = WinAPIs.APIErrors.ERROR_SUCCESS

			' Flag to indicate to call remove directory causes os security event log message to be generated.
			DoRetry = False

			' Do not remove the folder while files in it are still being processed in parallel.
			If (NeedRetry = True) Then
				bOK = True
				Exit Try
			End If

			Do
				DoRetry = False
				' Could of changed file attributes, set attributes to normal once.
				Dim AttrCleared As Boolean = False

				IOStart()
				' After a successful removal, CopyStats is updated without a Nothing check, so
				' callers must pass one.
				If (WinAPIs.RemoveDirectory(DirPath.InternalPath(False)) = False) Then

					m_LastError = CType(System.Runtime.InteropServices.Marshal.GetLastWin32Error(), WinAPIs.APIErrors)
					If (cMELRADEX.cMELRADEXLog.LogIsActive) Then _
						cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error={0} {1} from RemoveDirectory, {2}", m_LastError, m_LastError.ToString(), MELRADEXCommon.DecodeAPIError(m_LastError)), True, True)

					' Access denied is retried every 250 ms until the deadline in tmStart,
					' with attributes cleared first. Any other error ends the function with
					' False and m_LastError set.
					If (m_LastError = WinAPIs.APIErrors.ERROR_ACCESS_DENIED) Then
						If (Not (AttrCleared)) Then
							WinAPIs.SetFileAttributes(DirPath.InternalPath(False), WinAPIs.FileAttributes.None)
							AttrCleared = True
						End If

						If (MELRADEXCommon.HighResTimer() < tmStart) Then
							' OK, sleep for a quarter of a second.
							Thread.Sleep(250)

							If (cMELRADEX.cMELRADEXLog.LogIsActive) Then _
								cMELRADEX.cMELRADEXLog.InsertMsg("Retrying folder delete after ERROR_ACCESS_DENIED", True, True)

							DoRetry = True
							' In a Do...Loop While, Continue Do jumps to the condition.
							' DoRetry is True there, so RemoveDirectory runs again.
							Continue Do

						End If
					End If
					Exit Try
				End If
				' Count the number of folders deleted
				CopyStats.NumFolders += 1

				IOComplete(DirPath.DriveOrShare(False))

				If (cMELRADEX.cMELRADEXLog.LogIsActive) Then _
					cMELRADEX.cMELRADEXLog.InsertMsg("Deleted folder=" & DirPath.InternalPath(False), True, True)

			Loop While DoRetry
			bOK = True

		Catch ex As Exception
			If Not disposedValue Then
				MELRADEX_AssertErrAttach(ex, "", "")
				Throw
			End If
		Finally

			' Restore call stack
			cMELRADEX.MELRADEX_RoutinePop(ir)
		End Try

		Return bOK
	End Function

#End Region

#Region "Sub-Classes"

	''' <summary>One read or write in progress: the buffer, where its data starts, how many bytes and whether it is the file's last block.</summary>
	Private Class StreamState
		Public Property Buffer As Byte()
		Public Property Offset As Integer
		Public Property BytesToProcess As Integer
		Public Property LastBlock As Boolean
	End Class

#Region "Procedures"

#End Region

#End Region

#End Region

End Class

#End Region
