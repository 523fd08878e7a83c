' Provides the Windows API file-system work of a FileIOItem: emptying a folder through a
' FindFirstFile/FindNextFile walk, reading and writing attributes (with optional NTFS
' compression), testing whether a file or folder exists, redirecting a source path into a VSS
' snapshot, and releasing held resources. Disk calls are bracketed by IOStart and IOComplete,
' which add the elapsed time to m_TotalIOMilliSeconds and hand it to cFileIOService.DelayDiskIO
' for the drive or share. Failures surface mostly through the shared m_LastError field beside a
' False or -1 result. The larger methods push their name on the cMELRADEX routine stack and pop it
' in Finally, rethrowing exceptions unless the item is already disposed.
Imports MELRADEXEnumLib.MELRADEXEnums
Imports System.IO
Imports DorleTra
Imports MELRADEXThrottleLib
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports MELRADEXEnumLib
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Threading
Imports MELRADEXEnumLib.WinAPIs
Imports ZendaTec

Partial Friend Class FileIOItem
    Implements IDisposable

#Region "Global declares"
    ' File Handles and such

    Private m_VSSSnapshotPath As String
    ''' <summary>
    ''' Cleared by GetVssSnapshot on each of its fallback paths, together with the UseVss request
    ''' flag.
    ''' </summary>
    Private m_UseVSS As Boolean
    ''' <summary>
    ''' GetVssSnapshot sets this to one minute after the moment it accepts a snapshot path.
    ''' </summary>
    Private m_VSSNextNotifyTime As Date    ' Defaults to Date.MinValue

    ' It makes sense to return errors as unique values in their own properties where we are expected
    '  to return different value typs.  Otherwise we will mix different "scales" such as NTFS Attributes
    '  where 1 represents Write Only with System and Archive bits set, and 1 representing File Not Found.

    Private m_IOStartTime As Double   ' Timer to track all time spent performing disk IO
    ''' <summary>
    ''' Running sum of every interval closed by IOComplete; nothing in these methods resets it.
    ''' </summary>
    Private m_TotalIOMilliSeconds As Double
    ''' <summary>
    ''' Seconds left before the snapshot passes its 8-minute mark, plus 5, or 60 when that sum is
    ''' zero or below. Example: a snapshot taken 3 minutes ago has about 300 seconds left, so this
    ''' holds 305.
    ''' </summary>
    Private _SnapshotExpireSeconds As Integer

#End Region

#Region "Public methods not exposed to the client"

    ''' <summary>
    ''' Deletes every entry in DirPath, or only the temp folder entry when OnlyTempFolder is set.
    ''' Files go to DeleteFile and subfolders to RemoveDirectory. Returns True for an empty or
    ''' missing folder, for a finished walk, and when the MaxTruncTime deadline stops the walk early
    ''' (then NeedRetry is True). Returns False with m_LastError set when the search cannot start or
    ''' FindNextFile fails.
    ''' </summary>
    Private Function DeleteFolderContents( _
        ByVal DirPath As MELRADEXPathInfo, _
        ByVal CopyStats As CopyStats, _
        ByVal OnlyTempFolder As Boolean, _
        ByRef NeedRetry As Boolean, _
        ByVal MaxTruncTime As Date) As Boolean
        Const FN As String = ".DeleteFolderContents"
        Dim FunctionEntryHandle As Integer
        Dim ReturnCode As Boolean                        ' Value returned by this function
        ' Holds the search handle from FindFirstFile; the Finally block closes it only when it is
        ' valid.
        Dim GetFoundHandle As MELRADEXSafeFindHandle = Nothing         ' Handle returned by GetFileAttributesEx


        ReturnCode = False
        Try
            FunctionEntryHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & FN, MELRADEXEntryType.MELRADEXInternalMethod)
            Dim GetFoundW32FindData As New WIN32_FIND_DATA()
            Dim BaseFolder As String = DirPath.InternalPath(False)
            ' The trailing backslash is needed because BaseFolder is also the prefix of each
            ' FullPath built in the loop. Example: "D:\Data" becomes "D:\Data\" and the pattern
            ' "D:\Data\*".
            If Not BaseFolder.EndsWith("\") Then BaseFolder &= "\"
            Dim FindSearchPath As String = BaseFolder & "*"
            If OnlyTempFolder Then
                ' With no wildcard, the search matches only that one named entry, so only the temp
                ' folder is removed, through the folder branch below.
                FindSearchPath = BaseFolder & SureSyncTempFolder
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SearchPath={0}", FindSearchPath))
            End If

            Dim DoAgain As Boolean
            ' We'll retry for up to 30 seconds in case the source folder disappears or becomes unavailable.
            Dim MaxRetry As Double = HighResTimer() + 30000
            Do
                DoAgain = False
                IOStart()
                GetFoundHandle = WinAPIs.FindFirstFile(FindSearchPath, GetFoundW32FindData)
                If GetFoundHandle.IsInvalid Then
                    m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error={0} {1} from FindFirstFile, {2}", m_LastError, m_LastError.ToString, DecodeAPIError(m_LastError)))

                    ' Once the window has passed, even a not-found result exits with False instead
                    ' of being treated as an empty folder.
                    If HighResTimer() >= MaxRetry Then Exit Function

                    Select Case m_LastError
                        ' An empty folder or missing match counts as success. Clearing cFileName
                        ' makes the walk below return True at once through its empty-name check.
                        Case APIErrors.ERROR_FILE_NOT_FOUND, APIErrors.ERROR_NO_MORE_FILES
                            m_LastError = 0
                            GetFoundW32FindData.cFileName = String.Empty
                            ReturnCode = True
                        Case APIErrors.ERROR_NETNAME_DELETED
                            ' Continue Do jumps to the Loop While test, skipping IOComplete. The
                            ' next IOStart then resets the start time, so the 5-second wait is not
                            ' counted as disk time.
                            Thread.Sleep(5000)   ' A short wait allows a VSS LUN or other network resource to go back online.
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Retrying IO operation after ERROR_NETNAME_DELETED")
                            DoAgain = True
                            Continue Do
                        Case Else
                            ' Any other error leaves ReturnCode False and the code in m_LastError.
                            Exit Function
                    End Select
                End If
                IOComplete(DirPath.DriveOrShare)
            Loop While DoAgain

            Dim StayInLoop = True
            Do
                ' This should be technically impossible.  FindFirstFile or FindNextFile should return an error when there are no more files to process.  This 
                '  is just an extra safety check to ensure we don't have an endless loop here.
                If String.IsNullOrEmpty(GetFoundW32FindData.cFileName) Then
                    ReturnCode = True
                    Return ReturnCode
                End If
                If GetFoundW32FindData.cFileName <> "." AndAlso GetFoundW32FindData.cFileName <> ".." Then
                    ' The deadline is checked before each real entry, not before "." or "..". The
                    ' entries already removed stay removed, and NeedRetry tells the caller to call
                    ' again.
                    If Date.UtcNow >= MaxTruncTime Then
                        NeedRetry = True
                        ReturnCode = True
                        Return ReturnCode
                    End If
                    Dim FullPath As String = BaseFolder & GetFoundW32FindData.cFileName
                    ' Delete any discovered directories and files.
                    If (GetFoundW32FindData.dwFileAttributes And _
                    MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) = 0 Then  ' It's a file
                        ' If this file is read-only, we need to remove the read-only property
                        If (GetFoundW32FindData.dwFileAttributes And _
                            MELRADEXEnumLib.WinAPIs.FileAttributes.ReadOnly) _
                            <> 0 Then
                            ' Passing 0 clears every attribute, including read-only, so the
                            ' following delete is not refused for that reason.
                            WinAPIs.SetFileAttributes(FullPath, 0)
                        End If
                        DeleteFile(New MELRADEXPathInfo(FullPath, False, False, 0, False), CopyStats)
                    Else  ' It's a folder

                        ' The same NeedRetry flag and MaxTruncTime are passed down, so one
                        ' deadline bounds the whole nested delete.
                        RemoveDirectory(New MELRADEXPathInfo(FullPath, False, False, 0, False), True, CopyStats, NeedRetry, MaxTruncTime)

                    End If
                End If
                IOStart()
                If Not WinAPIs.FindNextFile(GetFoundHandle, GetFoundW32FindData) Then

                    ' Load our last error
                    m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error={0} {1} from FindNextFile, {2}", m_LastError, m_LastError.ToString, DecodeAPIError(m_LastError)))
                    ' Both codes mean the listing is exhausted. The empty name and StayInLoop =
                    ' False end the loop with True.
                    If m_LastError = APIErrors.ERROR_FILE_NOT_FOUND OrElse m_LastError = APIErrors.ERROR_NO_MORE_FILES Then
                        ' No more files.
                        m_LastError = 0
                        GetFoundW32FindData.cFileName = String.Empty
                        StayInLoop = False
                        ReturnCode = True
                    Else
                        ' Real error occurred.
                        IOComplete(DirPath.DriveOrShare)
                        Exit Function
                    End If

                End If
                IOComplete(DirPath.DriveOrShare)

            Loop While StayInLoop
        Catch ex As Exception
            ' After disposal, exceptions are swallowed and the function returns its current
            ' ReturnCode, normally False.
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If
        Finally

            If GetFoundHandle IsNot Nothing AndAlso Not GetFoundHandle.IsInvalid Then
                GetFoundHandle.Close()
                ' A handle that still reports open after Close is only logged, with the last Win32
                ' error.
                If Not GetFoundHandle.IsClosed Then
                    Dim ErrorCode = Marshal.GetLastWin32Error
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FindClose Failure. Handle=0x{0:x}, Error=0x{1:x} {2}", GetFoundHandle.HandlePtr, ErrorCode, DecodeAPIError(ErrorCode)))
                    End If
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(FunctionEntryHandle)
        End Try
        Return ReturnCode
    End Function

    ''' <summary>
    ''' Returns the raw attribute bits, or -1 when the API fails, with the Win32 code in
    ''' m_LastError. It does not call IOStart/IOComplete, so this lookup is not counted or
    ''' throttled.
    ''' </summary>
    Public Function GetFileAttributes(ByVal PathInfo As MELRADEXPathInfo) As MELRADEXEnumLib.WinAPIs.FileAttributes
        Const FN As String = ".GetFileAttributes"
        Dim FunctionEntryHandle As Integer
        Dim RetVal As MELRADEXEnumLib.WinAPIs.FileAttributes = -1   ' Holds the 32-bit file attributes from GetFileAttributes()

        Try
            FunctionEntryHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & FN, MELRADEXEntryType.MELRADEXInternalMethod)
            ' Clearing the thread's last error and m_LastError first ensures a success leaves
            ' m_LastError at ERROR_SUCCESS and not at a code left by an earlier call.
            SetLastError(0)
            m_LastError = APIErrors.ERROR_SUCCESS
            RetVal = WinAPIs.GetFileAttributes(PathInfo.InternalPath(False))
            If RetVal = -1 Then
                m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetFileAttributes LastError=0x{0:x}, Attr={1}, Path={2}, {3}", _
                                          m_LastError, RetVal, PathInfo.InternalPath(False), DecodeAPIError(m_LastError)))
        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If
            ' Reached only after disposal, because otherwise the exception is rethrown. RetVal is
            ' still -1 unless the API call already returned.
            m_LastError = APIErrors.ERROR_CANCELLED
        Finally
            cMELRADEX.MELRADEX_RoutinePop(FunctionEntryHandle)
        End Try
        Return RetVal

    End Function

    ''' <summary>
    ''' Applies AttributeBlock.Attributes to AttributeBlock.FilePath. When SetCompress is flagged,
    ''' it first applies NTFS compression through a file handle. The result goes into
    ''' AttributeBlock.ErrorCode, and the return is True only when that code is 0.
    ''' </summary>
    Public Function SetFileAttributes(ByVal AttributeBlock As MELRADEXAttributes) As Boolean
        Const FN As String = ".SetFileAttributes"
        Dim FunctionEntryHandle As Integer
        Dim RetVal As Boolean = False

        ' Records whether m_FileHandle was already open, so that only a handle opened here is
        ' closed afterwards and a caller's open file stays usable.
        Dim HaveOpenHandle As Boolean = False

        Try
            FunctionEntryHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & FN, MELRADEXEntryType.MELRADEXInternalMethod)
            IOStart()

            ' If compression was requested, open the file with the correct access and then SetNTFSCompression
            If (AttributeBlock.Flags And MELRADEXAttributes.MELRADEX_Attrib_Flags.SetCompress) <> 0 Then
                If m_FileHandle Is Nothing OrElse m_FileHandle.IsInvalid Then
                    ' We need to open a file handle if our file isn't already opened.
                    m_FileHandle = CreateFile(AttributeBlock.FilePath.FullPath, AccessFlags.GENERIC_READ Or AccessFlags.GENERIC_WRITE, ShareFlags.FILE_SHARE_READWRITE, IntPtr.Zero, CreationFlags.OPEN_EXISTING, CreateFileFlags.FILE_FLAG_BACKUP_SEMANTICS, IntPtr.Zero)
                    If m_FileHandle.IsInvalid Then
                        m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MELRADEXFileIO::SetFileAttributes Unable to open file to set Compression. Error=0x{0:x} {1}", m_LastError, DecodeAPIError(m_LastError)))
                        ' Leaves with RetVal False. AttributeBlock.ErrorCode is not written on
                        ' this path; the open error is only in m_LastError.
                        Exit Function
                    End If
                Else
                    HaveOpenHandle = True
                End If

                ' Call routine to set the compression property based on our file handle.
                SetNTFSCompression(AttributeBlock.Attributes)

                ' If we opened a new file handle, close it now.
                If Not HaveOpenHandle Then
                    ' The handle is set to Nothing after closing so that later checks of
                    ' m_FileHandle see no open file.
                    m_FileHandle.Close()
                    m_FileHandle = Nothing
                End If

            End If

            ' Set the attributes with the API
            SetFileAttributes(AttributeBlock.FilePath, AttributeBlock.Attributes)

            ' Return the success code
            AttributeBlock.ErrorCode = CInt(m_LastError)
            ' The private overload calls IOStart again and, on success, IOComplete, which zeroes
            ' m_IOStartTime, so this call then adds nothing. After a failed API call it closes the
            ' interval the overload left open.
            IOComplete(AttributeBlock.FilePath.DriveOrShare)
            RetVal = AttributeBlock.ErrorCode = 0

        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If

        Finally
            cMELRADEX.MELRADEX_RoutinePop(FunctionEntryHandle)
        End Try
        Return RetVal
    End Function


    ''' <summary>
    ''' Writes plain attributes after dropping the bits that SetFileAttributes cannot set. Returns
    ''' True on success; on failure it returns False with the Win32 code in m_LastError.
    ''' </summary>
    Private Function SetFileAttributes( _
        ByVal PathInfo As MELRADEXPathInfo, ByVal FileAttributes As MELRADEXEnumLib.WinAPIs.FileAttributes) As Boolean
        Const FN As String = ".SetFileAttributes"
        Dim FunctionEntryHandle As Integer
        Dim RetVal As Boolean = False

        m_LastError = 0        ' Initialize Exception info to Success
        Try
            FunctionEntryHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & FN, MELRADEXEntryType.MELRADEXInternalMethod)
            IOStart()
            ' Compression, sparse, encryption, directory, device and reparse bits are removed
            ' because this API cannot change them; compression is handled separately through
            ' SetNTFSCompression.
            FileAttributes = FileAttributes And Not (MELRADEXEnumLib.WinAPIs.FileAttributes.Compressed Or _
                                   MELRADEXEnumLib.WinAPIs.FileAttributes.SparseFile Or MELRADEXEnumLib.WinAPIs.FileAttributes.Encrypted Or _
                                   MELRADEXEnumLib.WinAPIs.FileAttributes.Directory Or MELRADEXEnumLib.WinAPIs.FileAttributes.Device Or _
                                   MELRADEXEnumLib.WinAPIs.FileAttributes.ReparsePoint)

            ' Example: a request of Compressed Or Directory masks down to 0 and is sent as Normal.
            ' Sending 0 would not clear the attributes as intended, and Normal is accepted only on
            ' its own.
            If FileAttributes = 0 Then
                'Normal attribute is released while the file system is processing the file. 
                ' This value is valid only if used alone.
                FileAttributes = MELRADEXEnumLib.WinAPIs.FileAttributes.Normal
            End If

            If Not WinAPIs.SetFileAttributes(PathInfo.InternalPath(False), FileAttributes) Then
                m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                ' This exit skips IOComplete, leaving m_IOStartTime set so the caller's next
                ' IOComplete counts the failed call.
                Exit Function
            Else
                IOComplete(PathInfo.DriveOrShare)
                RetVal = True
            End If

        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If

        Finally
            ' Logging in Finally records both the success and the failure paths, with the masked
            ' attributes actually sent.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_LastError={0}, FileAttributes={1}, Path={2}", m_LastError, FileAttributes.ToString, PathInfo.InternalPath(False)))
            cMELRADEX.MELRADEX_RoutinePop(FunctionEntryHandle)
        End Try
        Return RetVal
    End Function


    ''' <summary>
    ''' Tries to point m_DestinationPathInfo at the copy of the requested file inside a VSS snapshot
    ''' of its local drive. A remote path, a path without a drive letter, a failed snapshot or a
    ''' failed verify falls back to normal opening: the UseVss and MinVSSAge flags are cleared and
    ''' the requested share mode is restored. Returns True on both outcomes; only an exception after
    ''' disposal leaves it False.
    ''' </summary>
    Private Function GetVssSnapshot(ByVal FileRequest As MELRADEXFileRequest) As Boolean
        Const FN As String = ".GetVssSnapshot"
        Dim FunctionEntryHandle As Integer
        Dim RetVal As Boolean = False

        Try
            FunctionEntryHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & FN, MELRADEXEntryType.MELRADEXInternalMethod)
            ' Survives loop passes. A pass that sets it makes the next DoVssSnapshot call request
            ' a fresh snapshot instead of a cached one.
            Dim ForceNewSnapshot = False
            Do While True
                Dim PathRemainder As String = FileRequest.FileName.FullPath
                Dim FilePath As New MELRADEXPathInfo(PathRemainder, False, False, 0, False)
                Dim VolShadowPath As String
                Dim NewSnapshotRequested As Boolean

                ' The server name is compared case-insensitively with this computer's name,
                ' because VSS can only snapshot local volumes.
                If String.Compare(FilePath.ServerName(False), cMELRADEX.MELRADEX_GetComputerName, True) <> 0 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Path is not local to this agent. Advanced Open File request ignored.")
                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Request_UseVss
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_File_Request_MinVSSAge
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    Return True
                End If

                VolShadowPath = FilePath.LocalPath
                FilePath.FullPath = VolShadowPath
                ' A length of 2 means a drive form such as "C:". A UNC share or mount that
                ' LocalPath could not map to a letter is refused.
                If FilePath.DriveOrShare.Length <> 2 Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Path cannot be converted to a drive letter. Drive={0} Advanced Open File request ignored.", FilePath.DriveOrShare))
                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Request_UseVss
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_File_Request_MinVSSAge
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    Return True
                End If

                VolShadowPath = String.Empty    ' Setting this to null makes VBA check the cache to see if we already have a Snapshot
                If ForceNewSnapshot Then ' We will have already called DoVssSnapshot once in this loop and want a fresh snapshot this time.
                    ' NewSnapshotRequested is declared without an initializer inside the loop, so
                    ' in VB it keeps its value on later passes. This limits the not-found case
                    ' below to one forced snapshot.
                    NewSnapshotRequested = True
                End If
                Dim SnapshotDateTaken As Date = #1/1/1900#

                ' DoVssSnapshot returns the snapshot root in VolShadowPath and its creation time
                ' in SnapshotDateTaken, which the following steps use.
                If Not cVssFunctions.DoVssSnapshot(FilePath.DriveOrShare, ForceNewSnapshot, VolShadowPath, SnapshotDateTaken) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("VSS open failed. Retrying with normal open file processing. ")
                    m_UseVSS = False
                    FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Request_UseVss
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_File_Request_MinVSSAge
                    End If
                    m_OpenShareMode = FileRequest.FileShareMode
                    Return True
                End If

                'check expiration #1:   Snapshot is older than 8 minutes
                ' The following calculated field gives a 8 minute "bright line rule" based on the
                '  VSS provider's calculated shadow date and time.
                Dim ExpirationDateTime As Date = SnapshotDateTaken.AddMinutes(8)

                Dim SnapshotFinalPath = VolShadowPath
                ' The snapshot root replaces the drive letter, and the file's directory and name
                ' are appended to it.
                SnapshotFinalPath &= FilePath.Directory & FilePath.FileNameAndExt
                FilePath.FullPath = SnapshotFinalPath

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SnapshotDateTaken={0}, StaticPath={1}", SnapshotDateTaken, SnapshotFinalPath))

                Dim CurFileSize As Int64
                Dim CurLastWriteTime As Int64
                ' On success, CurFileSize and CurLastWriteTime describe the copy inside the
                ' snapshot and are stored on the second request below.
                If VerifyFile(Nothing, FilePath.InternalPath(False), 4, 500000L, MELRADEXEnumLib.WinAPIs.FileAttributes.ReadOnly Or MELRADEXEnumLib.WinAPIs.FileAttributes.Hidden, _
                    CurFileSize, CurLastWriteTime) Then
                    If m_FileRequest2 IsNot Nothing Then
                        m_FileRequest2.CurFileSize = CurFileSize
                        m_FileRequest2.CurLastWriteTime = CurLastWriteTime
                    End If
                    ' Example: 200 seconds left gives 205. An already expired snapshot gives zero
                    ' or less, and 60 is used instead.
                    _SnapshotExpireSeconds = CInt((ExpirationDateTime - Date.UtcNow).TotalSeconds) + 5
                    If _SnapshotExpireSeconds <= 0 Then _SnapshotExpireSeconds = 60
                    m_VSSSnapshotPath = VolShadowPath
                    m_DestinationPathInfo.FullPath = SnapshotFinalPath
                    m_VSSNextNotifyTime = Date.UtcNow.AddMinutes(1)   ' First notify after 1 minute
                    Exit Do
                Else
                    If m_LastError = APIErrors.ERROR_FILE_NOT_FOUND OrElse m_LastError = APIErrors.ERROR_PATH_NOT_FOUND Then
                        ' A missing file is worth one fresh snapshot only if the current one has
                        ' expired or the recorded source size is over 100000000 bytes. Otherwise
                        ' it falls to the suppression step.
                        If ExpirationDateTime < Date.UtcNow OrElse (m_FileRequest2 IsNot Nothing AndAlso m_FileRequest2.CurFileSize > 100000000) Then
                            If Not NewSnapshotRequested Then
                                ForceNewSnapshot = True
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Forcing a new VSS Snapshot because the source file was not found in the snapshot. ")
                                Continue Do
                            End If
                        End If
                    End If
                    ' Any other verify failure of the file found in the snapshot suppresses VSS for this file open.
                    If m_LastError <> APIErrors.ERROR_INVALID_DATA Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Suppressing VSS usage for this file open due to a verify failure. " & vbNewLine & _
                                         String.Format("SnapshotDateTaken={0}, m_LastError={1} 0x{1:x} {2}", SnapshotDateTaken, m_LastError, DecodeAPIError(CInt(m_LastError))))
                        m_UseVSS = False
                        FileRequest.Flags = FileRequest.Flags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Request_UseVss
                        If m_FileRequest2 IsNot Nothing Then
                            m_FileRequest2.Flags = m_FileRequest2.Flags And Not MELRADEXFileRequest2.MELRADEX_File_Request_Flags2.MELRADEX_File_Request_MinVSSAge
                        End If
                        m_OpenShareMode = FileRequest.FileShareMode
                        Exit Do
                    End If
                End If
                ' Only ERROR_INVALID_DATA reaches here. An expired snapshot makes the loop run
                ' again with a forced new snapshot; a current one is accepted as is.
                If ExpirationDateTime < Date.UtcNow Then
                    ForceNewSnapshot = True
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Forcing new VSS Snapshot.")
                Else
                    ' Need to cover case where the source Stat info changed since the initial file request was started,
                    '  Use the source information from the snapshot since it will be consistent within this snapshot
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Using recent VSS snapshot even though source no longer matches.")
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        If m_FileRequest2.CurFileSize <> CurFileSize Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source CurFileSize updated from {0:n0} to {1:n0}", m_FileRequest2.CurFileSize, CurFileSize))
                        If m_FileRequest2.CurLastWriteTime <> CurLastWriteTime Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source CurLastWriteTime updated from {0} to {1}", Date.FromFileTime(m_FileRequest2.CurLastWriteTime), Date.FromFileTime(CurLastWriteTime)))
                    End If

                    ' The source size and write time are replaced with the snapshot's values, so
                    ' later comparisons match the frozen copy and not the live file.
                    m_FileRequest2.CurFileSize = CurFileSize
                    m_FileRequest2.CurLastWriteTime = CurLastWriteTime

                    _SnapshotExpireSeconds = CInt((ExpirationDateTime - Date.UtcNow).TotalSeconds) + 5
                    If _SnapshotExpireSeconds <= 0 Then _SnapshotExpireSeconds = 60
                    ' SourceWasVss marks that the snapshot was accepted despite the mismatch. The
                    ' success path above does not set this flag.
                    FileRequest.Flags = FileRequest.Flags Or MELRADEXFileRequest.MELRADEX_File_Request_Flags.MELRADEX_File_Request_SourceWasVss
                    m_VSSSnapshotPath = VolShadowPath
                    m_DestinationPathInfo.FullPath = SnapshotFinalPath
                    m_VSSNextNotifyTime = Date.UtcNow.AddMinutes(1)   ' First notify after 1 minute
                    Exit Do
                End If
            Loop

            ' Reached after both a snapshot and a fallback; m_UseVSS and the request flags tell
            ' them apart.
            RetVal = True

        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If

        Finally
            cMELRADEX.MELRADEX_RoutinePop(FunctionEntryHandle)
        End Try
        Return RetVal

    End Function

    ''' <summary>
    ''' Opens a timing interval for IOComplete. A second call before IOComplete restarts it,
    ''' discarding the earlier start.
    ''' </summary>
    Private Sub IOStart()
        m_IOStartTime = HighResTimer()
    End Sub

    ''' <summary>
    ''' Closes the interval begun by IOStart. The zero guard makes extra calls harmless: only the
    ''' first one after an IOStart adds time.
    ''' </summary>
    Private Sub IOComplete(ByVal Drive As String)
        If m_IOStartTime <> 0 Then
            Dim IOTime = HighResTimer() - m_IOStartTime
            m_TotalIOMilliSeconds += IOTime
            ' The elapsed time is passed to DelayDiskIO for the given drive or share only when
            ' m_FilePathInfo is set.
            If m_FilePathInfo IsNot Nothing AndAlso System.Threading.Thread.CurrentThread.Priority <= ThreadPriority.Highest Then
                cFileIOService.DelayDiskIO(Drive, IOTime)
            End If
            m_IOStartTime = 0
        End If
    End Sub


    ' We use Windows File IO heavily during Verify processing.  Use this routine to generate temporary file names
    '  for this very purpose.
    Private Function CreateTempFileName() As String
        ' A Static local in an instance method is kept per instance. Successive calls within the
        ' same tick still get distinct names.
        Static SeqNumber As Int16 = 0
        Dim TickString As String = Date.UtcNow.Ticks.ToString("x")
        SeqNumber += 1
        ' Uses the last four hex digits of the tick count plus the sequence number. Example: ticks
        ' ending in "3f2a" and sequence 1 give "~~3f2a1.tmp".
        Return String.Format("~~{0}{1}.tmp", TickString.Substring(TickString.Length - 4), SeqNumber)
    End Function

    ''' <summary>
    ''' True only when the path names an existing non-directory. FTP items ask the FTP class
    ''' instead. An empty path returns False with m_LastError left at success.
    ''' </summary>
    Public Function FileExists(ByVal FilePath As MELRADEXPathInfo) As Boolean
        Const FN As String = ".FileExists"
        Dim FunctionEntryHandle As Integer
        Dim RetVal As Boolean = False

        Try
            FunctionEntryHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & FN, MELRADEXEntryType.MELRADEXInternalMethod)
            m_LastError = APIErrors.ERROR_SUCCESS  ' Initialize Exception info to Success
            m_LastException = Nothing
            If String.IsNullOrEmpty(FilePath.FullPath) Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Invalid path passed.  Must not be empty or null.")
                End If
                Exit Function
            End If
            If m_IsFtp Then
                RetVal = m_FtpClass.FileExists(FilePath.FullPath, JobState)
                Return RetVal
            End If
            Dim FileAttr As MELRADEXEnumLib.WinAPIs.FileAttributes  ' Holds the 32-bit file attributes from GetFileAttributes()
            FileAttr = CType(WinAPIs.GetFileAttributes(FilePath.InternalPath(False)), MELRADEXEnumLib.WinAPIs.FileAttributes)
            ' -1 is INVALID_FILE_ATTRIBUTES, so only this branch loads a Win32 code.
            If CInt(FileAttr) = -1 Then
                m_LastError = CType(Marshal.GetLastWin32Error, MELRADEXEnumLib.WinAPIs.APIErrors)
            Else
                ' A directory gives False with m_LastError still 0, so callers can tell "is a
                ' folder" apart from "does not exist" by m_LastError.
                If (FileAttr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) = 0 Then
                    RetVal = True
                End If
            End If

        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If m_LastError = 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileExists={0}, Path={1}", RetVal, FilePath.InternalPath(False)))
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileExists={0}, Path={1}, m_LastError={2} {3}", RetVal, FilePath.InternalPath(False), m_LastError, DecodeAPIError(CInt(m_LastError))))
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(FunctionEntryHandle)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' True only when the path names an existing directory. Drive and share roots are checked with
    ''' Directory.Exists; other paths are checked through their attribute bits.
    ''' </summary>
    Public Function FolderExists(ByVal FullPath As MELRADEXPathInfo) As Boolean
        Const FN As String = ".FolderExists"
        Dim FunctionEntryHandle As Integer
        Dim RetVal As Boolean = False

        Try
            FunctionEntryHandle = cMELRADEX.MELRADEX_RoutinePush(ModuleName & FN, MELRADEXEntryType.MELRADEXInternalMethod)
            m_LastError = 0        ' Initialize Exception info to 0
            If FullPath Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Invalid path passed.  Must not be empty or null.")
                End If
                ' A null path is reported as not found so callers reading m_LastError see a
                ' failure code.
                m_LastError = APIErrors.ERROR_FILE_NOT_FOUND
                Exit Function
            End If

            ' If the test path is a simple root folder... test it using a simpler method
            If Len(cMELRADEX.MELRADEX_BackslashAtEnd(FullPath.FullPath)) <= 3 Then   ' Drive letter
                RetVal = Directory.Exists(FullPath.FullPath)
                Exit Function
            End If

            ' Or if this is an UNC path to a general \\servername\share root
            If FullPath.IsUNC AndAlso _
                cMELRADEX.MELRADEX_NoBackslashAtEnd(FullPath.FullPath).Split("\"c).Length <= 4 Then ' UNC root folder
                RetVal = Directory.Exists(FullPath.FullPath)
                Return RetVal
            End If


            Dim FileAttr As MELRADEXEnumLib.WinAPIs.FileAttributes  ' Holds the 32-bit file attributes from GetFileAttributes()
            FileAttr = CType(WinAPIs.GetFileAttributes(FullPath.InternalPath(False)), MELRADEXEnumLib.WinAPIs.FileAttributes)
            If CInt(FileAttr) = -1 Then
                m_LastError = CType(Marshal.GetLastWin32Error, MELRADEXEnumLib.WinAPIs.APIErrors)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error in GetFileAttributes for {0}. ErrorCode=0x{1:x} {2}", FullPath, m_LastError, DecodeAPIError(CInt(m_LastError))))
                End If
            Else
                ' An existing file gives False with m_LastError 0, while a missing path gives
                ' False with the Win32 code.
                If (FileAttr And MELRADEXEnumLib.WinAPIs.FileAttributes.Directory) <> 0 Then
                    RetVal = True
                Else
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Passed path {0} is not a folder. Returned attributes={1}", FullPath, FileAttr.ToString))
                    End If
                End If
            End If

        Catch ex As Exception
            If Not disposedValue Then
                MELRADEX_AssertErrAttach(ex, "", "")
                Throw
            End If
        Finally
            ' The null check keeps this logging from failing for the null path rejected above.
            If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso FullPath IsNot Nothing Then
                If m_LastError = 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FolderExists={0}, Path={1}", RetVal, FullPath.InternalPath(False)))
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FolderExists={0}, Path={1}, m_LastError={2} {3}", RetVal, FullPath.InternalPath(False), m_LastError, DecodeAPIError(CInt(m_LastError))))
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(FunctionEntryHandle)
        End Try
        Return RetVal
    End Function

#End Region

#Region "IDisposable Support"

    ''' <summary>Closes what the item still holds open: its stream and handle, its FTP connection, its delta class and hash.</summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cleanup runs once. Later calls find disposedValue set and do nothing.
        If Not disposedValue Then
            If disposing Then
                Try
                    If m_FileStream IsNot Nothing Then m_FileStream.Dispose()
                    If m_FileHandle IsNot Nothing AndAlso Not m_FileHandle.IsClosed Then m_FileHandle.Dispose()
                    If m_FtpClass IsNot Nothing Then MELRADEXFtp.ReleaseFTPConnection(m_FtpClass)
                    If m_clsHash IsNot Nothing Then m_clsHash.Dispose()
                Catch ex As Exception
                    ' A failure here is only attached, so the fields below are still cleared.
                    MELRADEX_AssertErrAttach(ex)
                End Try
                m_FileStream = Nothing
                m_FileHandle = Nothing
                m_FtpClass = Nothing
                m_clsHash = Nothing
            End If
        End If
        ' Set even when disposing is False. From then on, the methods above swallow exceptions and
        ' return their default results.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Finalization is suppressed because the managed resources were released explicitly above.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
