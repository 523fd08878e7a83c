Imports System.Runtime.InteropServices
Imports DorleTra
Imports ZendaTec
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.WinAPIs

Partial Friend Class FileIOItem

    ''' <summary>The search a listing is in between blocks (a local folder), and the entry found but not yet returned.</summary>
    Private m_FindHandle As MELRADEXSafeFindHandle
    Private m_FindPending As WIN32_FIND_DATA
    Private m_FindHasPending As Boolean

    ''' <summary>
    ''' Starts the listing FindData.SearchPath names and puts the first entries in FileList, while they fit in
    ''' DataSize bytes. False, with the Windows error in FindData.ErrorCode (or FileIOError set), when the folder
    ''' can't be listed.
    ''' </summary>
    Public Function FindFirstFile(ByVal FindData As MELRADEXFindData, ByVal FileList As Queue(Of MELRADEXFindDataMember), ByRef DataSize As Integer,
                                  ByRef FileIOError As Boolean) As Boolean
        Try
            ' Any earlier listing is closed first, so a second FindFirstFile on the same item
            ' drops the old find handle and its unreturned entry instead of leaking or mixing
            ' them.
            FindClose(FindData)
            m_FilePathInfo = FindData.SearchPath
            If FindData.IsFTPPath Then
                If m_FtpClass Is Nothing Then m_FtpClass = MELRADEXFtp.GetFTPConnection(FindData.FtpProperties)
                m_IsFtp = True
                m_FtpClass.EnumerateFolder(FindData, FileList, DataSize, JobState)
                Return True
            End If
            ' The Windows call fills m_FindPending with the first match, but nothing is added to
            ' FileList here; the FindNextFile call below hands that entry out because
            ' m_FindHasPending is set first.
            m_FindHandle = WinAPIs.FindFirstFile(FindData.SearchPath.InternalPath(False), m_FindPending)
            If m_FindHandle.IsInvalid Then
                FindData.ErrorCode = Marshal.GetLastWin32Error()
                m_FindHandle = Nothing
                ' A search that matches nothing is not a failure: it returns True with an empty
                ' list and the code left in ErrorCode, while any other Windows error returns
                ' False.
                Return FindData.ErrorCode = APIErrors.ERROR_FILE_NOT_FOUND
            End If
            m_FindHasPending = True
            Return FindNextFile(FindData, FileList, DataSize, FileIOError, True)
        Catch ex As Exception
            m_LastException = New MELRADEXException(cMELRADEX, ex, 0, "Unable to list " & FindData.SearchPath.FullPath & ". ", MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.FileSystem, "")
            FileIOError = True
            Return False
        End Try
    End Function

    ''' <summary>Puts the next entries of the listing in FileList, while they fit in DataSize bytes; none when it has ended.</summary>
    Public Function FindNextFile(ByVal FindData As MELRADEXFindData, ByVal FileList As Queue(Of MELRADEXFindDataMember), ByRef DataSize As Integer,
                                 ByRef FileIOError As Boolean, Optional ByVal ContinueSearch As Boolean = True) As Boolean
        Try
            If m_IsFtp Then
                If m_FtpClass IsNot Nothing Then m_FtpClass.FillFindData(FindData, FileList, DataSize)
                Return True
            End If
            ' DataSize is checked only before an entry is taken, and each entry then subtracts its
            ' ClassSize, so the last entry may push DataSize below zero; with DataSize 1, for
            ' example, exactly one entry gets through.
            Do While m_FindHandle IsNot Nothing AndAlso DataSize > 0
                If Not m_FindHasPending Then
                    If Not WinAPIs.FindNextFile(m_FindHandle, m_FindPending) Then
                        FindData.ErrorCode = Marshal.GetLastWin32Error()
                        FindClose(FindData)
                        ' At the end of the listing the search is closed and True is returned with
                        ' ERROR_NO_MORE_FILES in ErrorCode; later calls add nothing because
                        ' m_FindHandle is then Nothing.
                        Return FindData.ErrorCode = APIErrors.ERROR_NO_MORE_FILES
                    End If
                End If
                ' The flag is cleared before the dot check, so a skipped "." or ".." entry makes
                ' the next pass fetch a fresh entry rather than loop on the same one.
                m_FindHasPending = False
                If m_FindPending.cFileName = "." OrElse m_FindPending.cFileName = ".." Then Continue Do
                ' Windows gives each file time and the size as high and low 32-bit halves; each
                ' pair is joined into one Long, high half first.
                Dim Member As New MELRADEXFindDataMember With {
                    .FileName = m_FindPending.cFileName,
                    .dwFileAttributes = CType(m_FindPending.dwFileAttributes, FileAttributes),
                    .ftCreationTime = MELRADEXCommon.MELRADEX_IntegersToLong(m_FindPending.ftCreationTime.dwHighDateTime, m_FindPending.ftCreationTime.dwLowDateTime),
                    .ftLastAccessTime = MELRADEXCommon.MELRADEX_IntegersToLong(m_FindPending.ftLastAccessTime.dwHighDateTime, m_FindPending.ftLastAccessTime.dwLowDateTime),
                    .ftLastWriteTime = MELRADEXCommon.MELRADEX_IntegersToLong(m_FindPending.ftLastWriteTime.dwHighDateTime, m_FindPending.ftLastWriteTime.dwLowDateTime),
                    .FileSize = MELRADEXCommon.MELRADEX_IntegersToLong(CInt(m_FindPending.nFileSizeHigh), CInt(m_FindPending.nFileSizeLow))}
                FileList.Enqueue(Member)
                DataSize -= Member.ClassSize
            Loop
            Return True
        Catch ex As Exception
            m_LastException = New MELRADEXException(cMELRADEX, ex, 0, "Unable to list " & FindData.SearchPath.FullPath & ". ", MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.FileSystem, "")
            FileIOError = True
            Return False
        End Try
    End Function

    ''' <summary>Ends the listing.</summary>
    Public Function FindClose(ByVal FindData As MELRADEXFindData) As Boolean
        If m_FindHandle IsNot Nothing Then m_FindHandle.Dispose()
        m_FindHandle = Nothing
        ' Clearing the flag keeps an entry left over from a closed search from being returned by a
        ' later FindNextFile.
        m_FindHasPending = False
        Return True
    End Function

    ''' <summary>The entry FindData.SearchPath names, in FindData.FindDataMembers(0); False, with the Windows error in ErrorCode, when it is not there.</summary>
    Public Function GetFindData(ByVal FindData As MELRADEXFindData) As Boolean
        Dim FileList As New Queue(Of MELRADEXFindDataMember)
        ' A budget of 1 lets the loop take one entry besides the skipped dot entries, so only the
        ' first match of SearchPath is kept.
        Dim DataSize As Integer = 1
        Dim FileIOError As Boolean
        Try
            If Not FindFirstFile(FindData, FileList, DataSize, FileIOError) OrElse FileList.Count = 0 Then
                ' A False or empty result that left ErrorCode at 0, such as after an exception
                ' caught in FindFirstFile, is reported as file not found so callers always see a
                ' nonzero code on failure.
                If FindData.ErrorCode = 0 Then FindData.ErrorCode = APIErrors.ERROR_FILE_NOT_FOUND
                Return False
            End If
            FindData.FindDataMembers = FileList.ToArray()
            Return True
        Finally
            ' Closing in Finally releases the local find handle on every path, including the early
            ' return and any exception.
            FindClose(FindData)
        End Try
    End Function

End Class
