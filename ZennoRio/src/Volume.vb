Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports DorleTra
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.WinAPIs
Imports ZendaTec

''' <summary>
''' A volume whose change journal the journal service reads (DeviceIoControl on \\.\X:): the
''' journal's state, its resizing, and the reads of the jobs, whose records go to each job as
''' MonitorEvents with the folder of the file found from its parent's file reference number.
''' </summary>
Friend Class Volume
    Implements IDisposable

    Private Const ModuleName As String = "Volume"
    ''' <summary>GetFinalPathNameByHandle: the path without the volume's name.</summary>
    Private Const VOLUME_NAME_NONE As Int32 = 2

    Friend ReadOnly Property DriveLetter As String
    Friend Property UsesLocking As Boolean
    ''' <summary>Minutes the folders found by file reference number are kept; 0 keeps them until a folder is renamed or deleted.</summary>
    Friend Property FRNScanMinutes As Int32

    Private m_Handle As SafeFileHandle
    Private m_JournalId As Int64
    Private m_NumJournalReads As Int64
    Private m_NumRecsRead As Int64
    Private m_Folders As New Dictionary(Of Tuple(Of Int64, Int64), String)
    Private m_FoldersSince As DateTime = DateTime.UtcNow

    Friend Sub New(ByVal DriveLetter As String)
        Me.DriveLetter = DriveLetter
        m_Handle = CreateFile("\\.\" & DriveLetter & ":", MELRADEXEnums.AccessFlags.GENERIC_READ,
                              MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE,
                              IntPtr.Zero, MELRADEXEnums.CreationFlags.OPEN_EXISTING, FileAttributes.Overlapped, IntPtr.Zero)
        If m_Handle.IsInvalid Then Throw VolumeError(Marshal.GetLastWin32Error, "CreateFile")
    End Sub

    Private Function VolumeError(ByVal ErrorNum As Int32, ByVal Action As String) As MELRADEXException
        Return New MELRADEXException(cMELRADEX, Nothing, If(ErrorNum < 0, ErrorNum, -ErrorNum),
                                     String.Format("{0} error on Server={1}, Volume={2}", Action, MachineName.LocalMachine.ComputerName, DriveLetter & ":"),
                                     MELRADEXCommon.EventSeverity.SendLogToServer, MELRADEXCommon.EventCategory.OSErrors, "")
    End Function

    ''' <summary>A DeviceIoControl that waits for its end; returns the Windows error, 0 when it succeeded.</summary>
    Private Function IoControl(ByVal Code As EIOControlCode, ByVal InBuffer As Object, ByVal OutBuffer As IntPtr, ByVal OutSize As Int32, ByRef Bytes As Int32) As Int32
        Dim InSize As Int32 = If(InBuffer Is Nothing, 0, Marshal.SizeOf(InBuffer))
        Dim InMemory As IntPtr = If(InSize = 0, IntPtr.Zero, Marshal.AllocHGlobal(InSize))
        Dim Ovl As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(NativeOverlapped)))
        Try
            Using Done As New ManualResetEvent(False)
                If InSize > 0 Then Marshal.StructureToPtr(InBuffer, InMemory, False)
                Marshal.StructureToPtr(New NativeOverlapped With {.EventHandle = Done.SafeWaitHandle.DangerousGetHandle}, Ovl, False)
                If Not DeviceIoControl(m_Handle, Code, InMemory, InSize, OutBuffer, OutSize, Bytes, Ovl) Then
                    Dim ErrorNum As Int32 = Marshal.GetLastWin32Error
                    If ErrorNum <> APIErrors.ERROR_IO_PENDING Then Return ErrorNum
                End If
                If Not GetOverlappedResult(m_Handle, Ovl, Bytes, True) Then Return Marshal.GetLastWin32Error
                Return 0
            End Using
        Finally
            If InMemory <> IntPtr.Zero Then Marshal.FreeHGlobal(InMemory)
            Marshal.FreeHGlobal(Ovl)
        End Try
    End Function

#Region "Query and Resize"
    ''' <summary>The state of the volume's journal; the age of its first record when that can be read.</summary>
    Friend Function QueryJournal(ByVal Flags As RequestMonitor.RequestFlags) As ResponseQueryJournal
        Dim iScopeLevel As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".QueryJournal", -2)
        Dim Memory As IntPtr = Marshal.AllocHGlobal(4096)
        Try
            Dim Bytes As Int32
            Dim ErrorNum As Int32 = IoControl(EIOControlCode.FSCTL_QUERY_USN_JOURNAL, Nothing, Memory, 4096, Bytes)
            If ErrorNum <> 0 Then Throw VolumeError(ErrorNum, "FSCTL_QUERY_USN_JOURNAL")
            Dim Data As USN_JOURNAL_DATA = CType(Marshal.PtrToStructure(Memory, GetType(USN_JOURNAL_DATA)), USN_JOURNAL_DATA)
            m_JournalId = Data.UsnJournalID
            Dim Response As New ResponseQueryJournal With {
                .JournalId = Data.UsnJournalID, .FirstUSN = Data.FirstUsn, .USNCurrentEnd = Data.NextUsn,
                .JournalSize = Data.NextUsn - Data.FirstUsn, .MaximumSize = Data.MaximumSize}

            Dim FirstRead As New READ_USN_JOURNAL_DATA With {.StartUsn = Data.FirstUsn, .ReasonMask = -1, .UsnJournalID = Data.UsnJournalID}
            If IoControl(EIOControlCode.FSCTL_READ_USN_JOURNAL, FirstRead, Memory, 4096, Bytes) = 0 AndAlso Bytes > 8 Then
                Response.AgeOldest = DateTime.UtcNow - DateTime.FromFileTimeUtc(EventFromRecord(Memory + 8, Nothing).EventTimestamp)
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Response.ToString, True, True)
            Return Response
        Finally
            Marshal.FreeHGlobal(Memory)
            cMELRADEX.MELRADEX_RoutinePop(iScopeLevel)
        End Try
    End Function

    ''' <summary>Creates the journal, or changes its size, with FSCTL_CREATE_USN_JOURNAL.</summary>
    Friend Sub ResizeJournal(ByVal MaximumSize As Int64, ByVal AllocationDelta As Int64)
        Dim Bytes As Int32
        Dim ErrorNum As Int32 = IoControl(EIOControlCode.FSCTL_CREATE_USN_JOURNAL, New CREATE_USN_JOURNAL_DATA With {.MaximumSize = MaximumSize, .AllocationDelta = AllocationDelta}, IntPtr.Zero, 0, Bytes)
        If ErrorNum <> 0 Then Throw VolumeError(ErrorNum, "FSCTL_CREATE_USN_JOURNAL")
    End Sub
#End Region

#Region "Reading"
    ''' <summary>
    ''' Starts an overlapped read of the journal at the job's NextUSN. A read already in progress
    ''' goes on, unless a MinBlockRead is asked for instead of a full one: that read is cancelled
    ''' and its records taken first. A failure comes back as the exception, not thrown.
    ''' </summary>
    Friend Function ReadJournalBegin(ByVal JournalIO As JournalIO, ByVal MinBlockRead As Boolean) As MELRADEXException
        SyncLock JournalIO
            If JournalIO.IOBusy Then
                If Not MinBlockRead OrElse JournalIO.MinBlockRead Then Return Nothing
                CancelRead(JournalIO)
            End If
            JournalIO.MinBlockRead = MinBlockRead
            JournalIO.OverlapWaitHandle.Reset()
            Dim Request As New READ_USN_JOURNAL_DATA With {.StartUsn = JournalIO.NextUSN, .ReasonMask = -1,
                .BytesToWaitFor = If(MinBlockRead, 1, JournalIO.BufferSize), .UsnJournalID = JournalIO.JournalId}
            Marshal.StructureToPtr(Request, JournalIO.ReadData, False)
            Dim Bytes As Int32
            If Not DeviceIoControl(m_Handle, EIOControlCode.FSCTL_READ_USN_JOURNAL, JournalIO.ReadData, Marshal.SizeOf(Request), JournalIO.Buffer, JournalIO.BufferSize, Bytes, JournalIO.Overlapped) Then
                Dim ErrorNum As Int32 = Marshal.GetLastWin32Error
                If ErrorNum <> APIErrors.ERROR_IO_PENDING Then
                    ' Lost records are reported and the job goes on from where it is told to;
                    ' any other error ends the reading of this volume.
                    If ErrorNum <> APIErrors.ERROR_JOURNAL_ENTRY_DELETED Then JournalIO.AbortPath = True
                    Return VolumeError(ErrorNum, String.Format("FSCTL_READ_USN_JOURNAL at USN=0x{0:x}", JournalIO.NextUSN))
                End If
            End If
            JournalIO.IOBusy = True
            Interlocked.Increment(m_NumJournalReads)
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>Cancels the read in progress and takes what it had read.</summary>
    Friend Sub CancelRead(ByVal JournalIO As JournalIO)
        CancelIoEx(m_Handle, JournalIO.Overlapped)
        ReadJournalEnd(JournalIO)
    End Sub

    ''' <summary>
    ''' Ends the read of the job and hands each record to the job (Job.ProcessUSN); the job's
    ''' NextUSN moves on to the first USN not read.
    ''' </summary>
    Friend Sub ReadJournalEnd(ByVal JournalIO As JournalIO)
        SyncLock JournalIO
            If Not JournalIO.IOBusy Then Exit Sub
            Dim Bytes As Int32
            Dim Done As Boolean = GetOverlappedResult(m_Handle, JournalIO.Overlapped, Bytes, True)
            Dim ErrorNum As Int32 = If(Done, 0, Marshal.GetLastWin32Error)
            JournalIO.IOBusy = False
            JournalIO.OverlapWaitHandle.Reset()
            If Not Done Then
                ' The next ReadJournalBegin meets the same error and reports it.
                If ErrorNum <> APIErrors.ERROR_OPERATION_ABORTED AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then _
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Journal read failed on Volume={0}: ErrorCode={1} {2}", DriveLetter, ErrorNum, MELRADEXCommon.DecodeAPIError(ErrorNum)), True, True)
                Exit Sub
            End If
            If Bytes < 8 Then Exit Sub

            Dim Events As New List(Of MonitorEvent)
            Dim Offset As Int32 = 8
            Do While Offset < Bytes
                Dim RecordLength As Int32 = Marshal.ReadInt32(JournalIO.Buffer + Offset)
                If RecordLength <= 0 Then Exit Do
                Events.Add(EventFromRecord(JournalIO.Buffer + Offset, JournalIO.Job))
                Offset += RecordLength
            Loop
            Dim NextUSN As Int64 = Marshal.ReadInt64(JournalIO.Buffer)
            For Index As Int32 = 0 To Events.Count - 1
                Dim MonEvent As MonitorEvent = Events(Index)
                MonEvent.NextUSN = If(Index < Events.Count - 1, Events(Index + 1).USN, NextUSN)
                JournalIO.LastEventTimestamp = MonEvent.EventTimestamp
                JournalIO.Job.NumRecsRead += 1
                Interlocked.Increment(m_NumRecsRead)
                JournalIO.Job.ProcessUSN(MonEvent, Me)
            Next
            JournalIO.NextUSN = NextUSN
        End SyncLock
    End Sub

    ''' <summary>
    ''' A MonitorEvent of a USN_RECORD (version 2, or 3 with 128-bit file reference numbers);
    ''' Subfolder is the folder below the volume's root, or "*" when it can't be found.
    ''' </summary>
    Private Function EventFromRecord(ByVal Record As IntPtr, ByVal Job As Job) As MonitorEvent
        Dim MonEvent As New MonitorEvent
        Dim Parent As Tuple(Of Int64, Int64)
        Dim Fixed As Int32
        If Marshal.ReadInt16(Record, 4) >= 3 Then
            MonEvent.FRN = New FRN With {.FRN1 = Marshal.ReadInt64(Record, 8), .FRN2 = Marshal.ReadInt64(Record, 16)}
            Parent = Tuple.Create(Marshal.ReadInt64(Record, 24), Marshal.ReadInt64(Record, 32))
            Fixed = 40
        Else
            MonEvent.FRN = New FRN With {.FRN1 = Marshal.ReadInt64(Record, 8), .FRN2 = 0}
            Parent = Tuple.Create(Marshal.ReadInt64(Record, 16), 0L)
            Fixed = 24
        End If
        MonEvent.USN = Marshal.ReadInt64(Record, Fixed)
        MonEvent.EventTimestamp = Marshal.ReadInt64(Record, Fixed + 8)
        MonEvent.USN_ReasonCode = CType(Marshal.ReadInt32(Record, Fixed + 16), MELRADEXEnums.USN_ReasonCodes)
        MonEvent.FileAttributes = CType(Marshal.ReadInt32(Record, Fixed + 28), FileAttributes)
        MonEvent.FileName = Marshal.PtrToStringUni(Record + Marshal.ReadInt16(Record, Fixed + 34), Marshal.ReadInt16(Record, Fixed + 32) \ 2)
        MonEvent.AccessedBy = ""
        If Job IsNot Nothing Then MonEvent.Subfolder = FolderOfFRN(Parent, Job)

        ' A folder that is renamed or deleted changes the paths below it.
        If (MonEvent.FileAttributes And FileAttributes.Directory) <> 0 AndAlso
                (MonEvent.USN_ReasonCode And (MELRADEXEnums.USN_ReasonCodes.RENAME_OLD_NAME Or MELRADEXEnums.USN_ReasonCodes.RENAME_NEW_NAME Or MELRADEXEnums.USN_ReasonCodes.USN_REASON_FILE_DELETE)) <> 0 Then
            m_Folders.Clear()
        End If
        Return MonEvent
    End Function

    ''' <summary>The folder of a file reference number, such as \Data\Sub\, opened by its id.</summary>
    Private Function FolderOfFRN(ByVal FRN As Tuple(Of Int64, Int64), ByVal Job As Job) As String
        If FRNScanMinutes > 0 AndAlso DateTime.UtcNow > m_FoldersSince.AddMinutes(FRNScanMinutes) Then
            m_Folders.Clear()
            m_FoldersSince = DateTime.UtcNow
        End If
        Dim Folder As String = Nothing
        If m_Folders.TryGetValue(FRN, Folder) Then Return Folder

        Job.NumFRNLookups += 1
        Dim Id As New FILE_ID_DESCRIPTOR With {.dwSize = Marshal.SizeOf(GetType(FILE_ID_DESCRIPTOR)), .Type = If(FRN.Item2 = 0, 0, 2), .FileId = FRN.Item1, .Reserved = FRN.Item2}
        Using Handle As SafeFileHandle = OpenFileById(m_Handle, Id, 0, MELRADEXEnums.ShareFlags.FILE_SHARE_READ Or MELRADEXEnums.ShareFlags.FILE_SHARE_WRITE, IntPtr.Zero, FileAttributes.BackupSemantics)
            If Handle.IsInvalid Then Return "*"
            Dim Path As New System.Text.StringBuilder(1024)
            If GetFinalPathNameByHandle(Handle, Path, Path.Capacity, VOLUME_NAME_NONE) = 0 Then Return "*"
            Folder = cMELRADEX.MELRADEX_BackslashAtEnd(Path.ToString)
        End Using
        m_Folders(FRN) = Folder
        Return Folder
    End Function
#End Region

    Friend Function GetStatistics() As JrnlVolumeStatistics
        Return New JrnlVolumeStatistics With {.DriveLetter = DriveLetter, .JournalId = m_JournalId, .NumJournalReads = m_NumJournalReads,
                                              .NumRecsRead = m_NumRecsRead, .UsesLocking = UsesLocking}
    End Function

    Friend Sub Dispose() Implements IDisposable.Dispose
        If m_Handle IsNot Nothing Then m_Handle.Dispose()
        m_Handle = Nothing
    End Sub
End Class
