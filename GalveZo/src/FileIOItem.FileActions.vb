Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports DorleTra
Imports ZendaTec
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXEnumLib.WinAPIs

Partial Friend Class FileIOItem

    ''' <summary>The form of FileUtility (and CalculateFileHash) that callers run asynchronously.</summary>
    Public Delegate Function AsyncFileUtility(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal HashProvider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider,
                                              ByVal FileCopyStatus As FileActionStatus, ByVal Request As FileTaskRequest, ByVal ActnPath As ActionPath) As Boolean

    ''' <summary>The bits of a block's type that the file I/O service itself reads.</summary>
    Public Class FileIOHeaderItem
        <Flags>
        Public Enum BlockTypes As Long
            ''' <summary>The block was sent by a file I/O service, not a program.</summary>
            IOService = &H4000000000L
        End Enum
    End Class

    ''' <summary>Closes the file the item has open (its stream, handle and lock); with DeleteFile the file is deleted too (False when it can't be).</summary>
    Public Function CloseFile(ByVal CopyStats As CopyStats, Optional ByVal DeleteFile As Boolean = False, Optional ByVal ReleaseLock As Boolean = True) As Boolean
        Try
            If m_FileStream IsNot Nothing Then m_FileStream.Dispose()
            If m_FileHandle IsNot Nothing AndAlso Not m_FileHandle.IsInvalid AndAlso Not m_FileHandle.IsClosed Then m_FileHandle.Dispose()
            If ReleaseLock AndAlso m_DestLock IsNot Nothing Then
                m_DestLock.Dispose()
                m_DestLock = Nothing
            End If
            If m_MELRADEXDelta IsNot Nothing Then
                m_MELRADEXDelta.Dispose()
                m_MELRADEXDelta = Nothing
            End If
        Finally
            m_FileStream = Nothing
            m_FileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(IntPtr.Zero, False)
        End Try
        If DeleteFile AndAlso m_FilePathInfo IsNot Nothing AndAlso Not m_PreserveOutputFile Then Return Me.DeleteFile(m_FilePathInfo, CopyStats)
        Return True
    End Function

    ''' <summary>
    ''' Ends a copy that succeeded: the file gets the times of the source, is closed and, when it was written under a
    ''' temporary name, takes its own name (the file it replaces goes to BackupFolder when one is named).
    ''' </summary>
    Private Function CloseSuccess(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal BackupFolder As MELRADEXPathInfo, ByVal ActnPath As ActionPath) As Boolean
        If m_FileRequest2 IsNot Nothing Then
            With RequestInfo
                If m_FileRequest2.NewCreationTime <> 0 Then .CreationTime = m_FileRequest2.NewCreationTime : .Flags = .Flags Or MELRADEXFileUtility.SetCreationTime
                If m_FileRequest2.NewLastAccessTime <> 0 Then .LastAccessTime = m_FileRequest2.NewLastAccessTime : .Flags = .Flags Or MELRADEXFileUtility.SetLastAccessTime
                If m_FileRequest2.NewLastWriteTime <> 0 Then .LastWriteTIme = m_FileRequest2.NewLastWriteTime : .Flags = .Flags Or MELRADEXFileUtility.SetLastWriteTime
            End With
        End If
        If (RequestInfo.Flags And (MELRADEXFileUtility.SetCreationTime Or MELRADEXFileUtility.SetLastAccessTime Or MELRADEXFileUtility.SetLastWriteTime)) <> 0 AndAlso
           Not SetFileTime(RequestInfo, CopyStats) Then Return False
        CloseFile(CopyStats, False, True)
        If m_DestinationPathInfo Is Nothing OrElse m_FilePathInfo Is Nothing OrElse
           String.Compare(m_DestinationPathInfo.FullPath, m_FilePathInfo.FullPath, True) = 0 Then Return True
        Dim Renamed As Boolean
        Return RenameFile(m_FilePathInfo, m_DestinationPathInfo, MoveFileOptions.MOVEFILE_REPLACE_EXISTING, False, True, CopyStats, BackupFolder, Renamed, 0)
    End Function

    ''' <summary>Deletes a file; False with the Windows error in LastError when it can't be.</summary>
    Public Function DeleteFile(ByVal FilePath As MELRADEXPathInfo, ByVal CopyStats As CopyStats) As Boolean
        m_LastError = APIErrors.NoError
        If m_IsFtp Then
            m_FtpClass.DeleteFile(FilePath.FullPath, CopyStats, JobState)
            Return True
        End If
        If Not MELRADEXEnumLib.WinAPIs.DeleteFile(FilePath.InternalPath(False)) Then
            m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            Return False
        End If
        If CopyStats IsNot Nothing Then CopyStats.NumFiles += 1
        Return True
    End Function

    ''' <summary>
    ''' Gives a file a new name or folder (MoveFileEx with Options). When BackupFolder is named, a file already at the
    ''' new name is moved there first. Renamed tells whether the file was moved.
    ''' </summary>
    Public Function RenameFile(ByVal ExistingName As MELRADEXPathInfo, ByVal NewName As MELRADEXPathInfo, ByVal Options As MoveFileOptions,
                               ByVal FailIfTargetExists As Boolean, ByVal CountInStats As Boolean, ByVal CopyStats As CopyStats,
                               ByVal BackupFolder As MELRADEXPathInfo, ByRef Renamed As Boolean, ByVal BackupFileCreateDate As Long) As Boolean
        m_LastError = APIErrors.NoError
        Renamed = False
        If m_IsFtp Then
            Renamed = m_FtpClass.RenameFile(ExistingName.FullPath, NewName.FullPath, JobState)
            Return Renamed
        End If
        If BackupFolder IsNot Nothing AndAlso FileExists(NewName) Then
            Dim BackupPath As New MELRADEXPathInfo(cMELRADEX.MELRADEX_BackslashAtEnd(BackupFolder.FullPath) & NewName.FileNameAndExt)
            If Not MoveFileEx(NewName.InternalPath(False), BackupPath.InternalPath(False), MoveFileOptions.MOVEFILE_REPLACE_EXISTING) Then
                m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
                Return False
            End If
        End If
        If Not MoveFileEx(ExistingName.InternalPath(False), NewName.InternalPath(False), If(FailIfTargetExists, Options And Not MoveFileOptions.MOVEFILE_REPLACE_EXISTING, Options)) Then
            m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            Return False
        End If
        Renamed = True
        If CountInStats AndAlso CopyStats IsNot Nothing Then CopyStats.NumFiles += 1
        Return True
    End Function

    ''' <summary>Moves the file at a path into the path's backup folder (the request's subfolder below it), making the folders it needs.</summary>
    Public Function MoveToBackupFolder(ByVal ActnPath As ActionPath, ByVal Request As FileTaskRequest) As Boolean
        Dim Source As New MELRADEXPathInfo(Request.FullPath(ActnPath.IdxPath), False)
        Dim Folder As New MELRADEXPathInfo(cMELRADEX.MELRADEX_BackslashAtEnd(ActnPath.BackupFolder) & Request.Subfolder, False)
        Dim FolderCreated As Boolean, TempFolderCreated As Boolean
        If Not MakeNestedDirs(Folder, Nothing, FolderCreated, TempFolderCreated, ActnPath.CopyStats) Then Return False
        Dim Renamed As Boolean
        Return RenameFile(Source, New MELRADEXPathInfo(cMELRADEX.MELRADEX_BackslashAtEnd(Folder.FullPath) & Source.FileNameAndExt),
                          MoveFileOptions.MOVEFILE_REPLACE_EXISTING, False, False, ActnPath.CopyStats, Nothing, Renamed, 0)
    End Function

    ''' <summary>Gives a file or folder the parts of SecDesc.SecurityDescriptor that SecDesc.SecInfo names; ErrorCode receives the error.</summary>
    Public Function SetSecurityDescriptor(ByVal SecDesc As MELRADEXSecurityDescriptor, ByVal IsFolder As Boolean) As Boolean
        Try
            Dim Sections As AccessControlSections = AccessControlSections.None
            If (SecDesc.SecInfo And SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or AccessControlSections.Owner
            If (SecDesc.SecInfo And SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or AccessControlSections.Access
            If (SecDesc.SecInfo And SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) <> 0 Then Sections = Sections Or AccessControlSections.Audit
            Dim Binary(SecDesc.SecurityDescriptor.BinaryLength - 1) As Byte
            SecDesc.SecurityDescriptor.GetBinaryForm(Binary, 0)
            If IsFolder Then
                Dim Security As New DirectorySecurity()
                Security.SetSecurityDescriptorBinaryForm(Binary, Sections)
                Directory.SetAccessControl(SecDesc.FilePath.InternalPath(False), Security)
            Else
                Dim Security As New FileSecurity()
                Security.SetSecurityDescriptorBinaryForm(Binary, Sections)
                File.SetAccessControl(SecDesc.FilePath.InternalPath(False), Security)
            End If
            SecDesc.ErrorCode = 0
            Return True
        Catch ex As Exception
            m_LastException = New MELRADEXException(cMELRADEX, ex, 0, "Unable to set security on " & SecDesc.FilePath.FullPath & ". ", MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.SecurityErr, "")
            SecDesc.ErrorCode = If(ex.HResult < 0, ex.HResult And &HFFFF, ex.HResult)
            Return False
        End Try
    End Function

    ''' <summary>Reads the whole file to hash it: the hash in RequestInfo.HashValue.</summary>
    Public Function CalculateFileHash(ByVal RequestInfo As MELRADEXFileUtility, ByVal CopyStats As CopyStats, ByVal HashProvider As MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider,
                                      ByVal FileCopyStatus As FileActionStatus, ByVal Request As FileTaskRequest, ByVal ActnPath As ActionPath) As Boolean
        RequestInfo.Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.ReReadForCRC
        Return FileUtility(RequestInfo, CopyStats, HashProvider, FileCopyStatus, Request, ActnPath)
    End Function

    ''' <summary>Where the item is in its file and the hash of what it wrote or read.</summary>
    Private Function GetStatistics(ByVal RequestInfo As MELRADEXFileUtility) As Boolean
        RequestInfo.FileOffset = CurrentFilePosition
        RequestInfo.HashValue = HashValue
        Return True
    End Function

    ''' <summary>Writes a block of a copy: NumBytesWritten of its bytes went to the file; the block's sequence number is kept.</summary>
    Public Function Write(ByVal Buffer As Byte(), ByVal NumBytesToWrite As Integer, ByRef NumBytesWritten As Integer, ByVal TaskId As Integer,
                          ByVal BlockType As FileBuffer.sectDescFlags, ByVal SequenceNumber As Long, ByRef HdrBytesInBuffer As Integer) As Boolean
        Dim DataBytesWritten As Integer
        If Not WriteBlock(Buffer, NumBytesToWrite, NumBytesWritten, DataBytesWritten, BlockType, HdrBytesInBuffer) Then Return False
        LastWriteBlockSeqNumber = SequenceNumber
        Return True
    End Function

    ''' <summary>Turns NTFS compression of the open file on or off, as the Compressed bit of Attributes says.</summary>
    Private Sub SetNTFSCompression(ByVal Attributes As MELRADEXEnumLib.WinAPIs.FileAttributes)
        Dim Format As IntPtr = Marshal.AllocHGlobal(2)
        Try
            Marshal.WriteInt16(Format, If((Attributes And MELRADEXEnumLib.WinAPIs.FileAttributes.Compressed) <> 0, CShort(1), CShort(0)))
            Dim Returned As Integer
            If Not DeviceIoControl(m_FileHandle, EIOControlCode.FSCTL_SET_COMPRESSION, Format, 2, IntPtr.Zero, 0, Returned, IntPtr.Zero) Then
                m_LastError = CType(Marshal.GetLastWin32Error(), APIErrors)
            End If
        Finally
            Marshal.FreeHGlobal(Format)
        End Try
    End Sub

End Class
