Option Explicit On
Option Strict On

Imports System.Text

Public Class MELRADEXLog
    Implements IDisposable
    Private Const ModuleName As String = "MELRADEXLog"

    ''' <summary>Reference to the MELRADEXCommon object for this instance</summary>
    Private m_cMELRADEX As MELRADEXCommon

    Private m_LogFolder As String = ""
    Private m_LogFileNamePrefix As String
    Private m_LogFileNameExtension As String
    Private m_LogFullPath As String

    Private m_LogWriter As LogWriter

    ''' <summary>
    ''' Taken again in nested calls (LogStart into OpenLogFile, LogStop into
    ''' FlushBufferedLinesAllThreads, CloseLogFile and InsertMsg). A Mutex is re-entrant for the
    ''' thread that owns it, so each WaitOne needs a matching ReleaseMutex on the same thread. The
    ''' Finally blocks provide that.
    ''' </summary>
    Private m_LogLock As New Threading.Mutex(False)
    Private m_IncludeTimeStamp As Boolean
    Private m_IncludeDurations As Boolean
    ''' <summary>
    ''' Characters written so far, with each line adding its length plus 2 for the line break. It is
    ''' reset whenever the file closes.
    ''' </summary>
    Private m_LogFileSize As Decimal
    ''' <summary>
    ''' 104857600 is 100 x 1024 x 1024. It is compared with a character count, so the size on disk
    ''' depends on the writer's encoding.
    ''' </summary>
    Private Const m_MaxLogFileSize As Decimal = 104857600

    Private m_TraceMemory As Boolean ' True if current tracing memory
    Private m_WrapTrace() As String
    Private m_WrapTraceStart As Integer ' Point to first element in Array for next Dump, since can wrap
    ''' <summary>
    ''' Ring rules: -1 means no ring exists, and Start = Next means the ring is empty. One slot
    ''' always stays free, so a ring of N slots keeps at most N-1 lines.
    ''' </summary>
    Private m_WrapTraceNext As Integer = -1 ' Pointer to next entry to fill. -1 if no wrap trace, location not open yet.
    Private m_GenerateInfoLines As Boolean = True ' True to include info lines when starting or stopping log, new day comes along. False to generate minimum lines needed
    Private m_LastDateDisplayed As Date ' Last Date.Today we displayed
    Private m_NumWrapTraces As Integer ' Counts number of time DumpWrapTrace called to periodically switch to log file so do not forget to even dump

    ' Thread specific and other State that a thread can manipulate subject to its being separate for each thread
    Private Class ThreadOptions  ' Variables must all be Public
        Public ThreadBufferedLines As Queue(Of String)
        Public ThreadBufferedLinesMax As Integer ' Max lines to buffer before deal with them
        Public LastTimeStamp As Double
    End Class ' ThreadOptions

    Private m_ThreadLogging As Dictionary(Of Integer,Boolean) = Nothing ' Dictionary of Thread.ManagedThreadId to true if currently saving trace information to log, false if not
    Private m_ThreadLoggingLock As New Object ' Lock to serialize access to static m_ThreadLogging variable
    Private Shared s_DefaultLogFolder As String
    Friend ReadOnly Property ClassGuid() As Guid
        Get
            Return _ClassGuid
        End Get
    End Property ' ClassGuid
    Private _ClassGuid As Guid = Guid.NewGuid ' Guid for this class

    Private m_ThreadOptionList As New Dictionary(Of Integer, ThreadOptions)
    ''' <summary>
    ''' Shared, so turning it on affects every instance.
    ''' </summary>
    Public Shared Property LogHandleCount() As Boolean

    ''' <summary>Bits of DetailLevel.</summary>
    <Flags>
    Public Enum MELRADEXLogDetailLevel
        ''' <summary>Trace what routines read and write in full.</summary>
        TraceRoutine = &H100
    End Enum

    Private _DetailLevel As Integer
    Public Property DetailLevel() As Integer
        Get
            Return _DetailLevel
        End Get
        Set(value As Integer)
            _DetailLevel = value
        End Set
    End Property

    ''' <summary>True to add date/time so log name starts with date information (for each new log). False to start file name with LogFileNamePrefix so names always start the same to make them easier to find.  Default is True (date first).</summary>
    Public Property StartFileNameWithDate() As Boolean = True

    ''' <summary>Folder used to write trace information</summary>
    Public Property LogFolder() As String
        Get
            ' A lone "\" reads back as empty, meaning no folder is set.
            If m_LogFolder = "\" Then
                Return ""
            End If
            Return m_LogFolder
        End Get
        Set(ByVal value As String)
            value = Trim(value)
            If Len(value) > 0 Then
                value = m_cMELRADEX.MELRADEX_BackslashAtEnd(value, "\")
                ' The first non-empty folder set by any instance becomes the process-wide default
                ' for later instances created without a folder.
                If Len(s_DefaultLogFolder) = 0 Then
                    s_DefaultLogFolder = value
                End If
            End If
            If value <> m_LogFolder Then ' New folder
                ' Changing the folder while a file is open closes the file and opens a new one in
                ' the new folder, with a message in each. LogStart(True) resets the timestamp,
                ' duration and info-line options to their defaults.
                If LogIsOpen() Then
                    InsertMsg("Closing trace to change to new trace folder: " & value)
                    LogStop()
                    Dim o As String = m_LogFolder
                    m_LogFolder = value
                    LogStart(True)
                    InsertMsg("Trace folder changed from: " & o)
                Else ' Log not open
                    m_LogFolder = value
                End If
            End If
        End Set
    End Property ' LogFolder

    ''' <summary>Prefix string to put before date for log files</summary>
    Public Property LogFileNamePrefix() As String
        Get
            Return m_LogFileNamePrefix
        End Get
        Set(ByVal value As String)
            m_LogFileNamePrefix = m_cMELRADEX.ForceValidFileName(value)
        End Set
    End Property

    Public Property LogFileNameExtension() As String
        Get
            Return m_LogFileNameExtension
        End Get
        Set(ByVal value As String)
            m_LogFileNameExtension = m_cMELRADEX.ForceValidFileName(value)
            ' Guarantees a leading dot, e.g. "log" becomes ".log".
            If Not m_LogFileNameExtension.StartsWith(".") Then
                m_LogFileNameExtension = "." & m_LogFileNameExtension
            End If
        End Set
    End Property

    '===================== Core Save Debug Information To File =============================
    ''' <summary>True if currently some sort of log active, so lines should be inserted</summary>
    Public ReadOnly Property LogIsActive() As Boolean
        Get
            ' Active means a file is open or a ring is allocated.
            Return m_LogWriter IsNot Nothing OrElse m_WrapTraceNext >= 0
        End Get
    End Property

    ''' <summary>Start logging to a file, or to a wrap trace, without time stamps or durations.</summary>
    ''' <param name="GenerateInfoLines">False to suppress generation of lines that are not required. Usually true gives high level indemnification info. When true gives more details but still very terse.</param>
    ''' <param name="WrapTraceSize">If non-zero then code will enable debug wrap trace to cache last X lines in an array instead of a file. Negative one means leave cache size as is (initailizing to zero if not set previously).</param>
    ''' <returns>True if file has now been started, false if not open</returns>
    Public Overloads Function LogStart(ByVal GenerateInfoLines As Boolean, _
                                      ByVal WrapTraceSize As Integer _
                                      ) As Boolean
        Return LogStart(False, False, GenerateInfoLines, WrapTraceSize)
    End Function ' LogStart

    ''' <summary>Start logging to a file, or to a wrap trace</summary>
    ''' <param name="IncludeTimeStamp">If true then time stamps added to each line, and if True IncludeDurations has effect</param>
    ''' <param name="IncludeDurations">If True then duration times are shown with each line since the last line to show how long it took. Usually if include durations, also include timestamp</param>
    ''' <param name="WrapTraceSize">If negative one then write to standard log file unless wrap trace active, in which case keep it active. 0 or more disable wrap trace and open standard log file. Actual Wrap trace size is always set by the user, never by code</param>
    ''' <returns>True if trace is active, false if not open</returns>
    Public Overloads Function LogStart(Optional ByVal IncludeTimeStamp As Boolean = True, _
                           Optional ByVal IncludeDurations As Boolean = True, _
                           Optional ByVal WrapTraceSize As Integer = 0 _
                           ) As Boolean
        Return LogStart(IncludeTimeStamp, IncludeDurations, True, WrapTraceSize)
    End Function ' LogStart

    ''' <summary>Start logging to a file, or to a wrap trace</summary>
    ''' <param name="IncludeTimeStamp">If true then time stamps added to each line, and if True IncludeDurations has effect</param>
    ''' <param name="IncludeDurations">If True then duration times are shown with each line since the last line to show how long it took. Usually if include durations, also include timestamp</param>
    ''' <param name="GenerateInfoLines">False to suppress generation of lines that are not required. Usually true gives high level indemnification info. When true gives more details but still very terse.</param>
    ''' <param name="WrapTraceSize">If non-zero then code will enable debug wrap trace to cache last X lines in an array instead of a file. Negative one means leave cache size as is (initailizing to zero if not set previously).</param>
    ''' <returns>True if file has now been started, false if not open</returns>
    Public Overloads Function LogStart(ByVal IncludeTimeStamp As Boolean, _
                                       ByVal IncludeDurations As Boolean, _
                                       ByVal GenerateInfoLines As Boolean, _
                                       ByVal WrapTraceSize As Integer _
                                       ) As Boolean
        Dim LogStarted As Boolean = False
        Try
            m_LogLock.WaitOne()

            ' Already writing to a file, so the passed options are ignored. Exit Try still runs
            ' Finally, which releases the mutex.
            If m_LogWriter IsNot Nothing Then ' Already writing file
                LogStarted = True
                Exit Try
            End If

            ' Trace not is active and at this point we now not to write to file
            m_IncludeTimeStamp = IncludeTimeStamp
            m_IncludeDurations = IncludeDurations
            m_GenerateInfoLines = GenerateInfoLines

            ' A positive size only allocates when no ring exists. Calling again with another size
            ' keeps the current ring and its lines.
            If WrapTraceSize > 0 Then
                If m_WrapTraceNext = -1 Then
                    ReDim m_WrapTrace(WrapTraceSize - 1)
                    m_WrapTraceStart = 0
                    m_WrapTraceNext = 0
                End If
            Else ' Not wrap trace
                ' The writer was checked to be Nothing above, so being active here means a wrap
                ' trace exists. Its lines are dumped to a new file, which stays open for later
                ' lines.
                If LogIsActive Then
                    DumpWrapTrace(True)
                Else ' Not active
                    OpenLogFile()
                End If
            End If

            LogStarted = LogIsActive
            Exit Try
        Catch ex As Exception
            Try
                LogStop()
                ' Warn user if problem creating log
                m_cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4107), m_LogFullPath) & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex), MsgBoxStyle.Critical, "", MsgBoxResult.Cancel)
            Catch ex2 As Exception
            End Try
        Finally
            m_LogLock.ReleaseMutex()
        End Try
        Return LogStarted
    End Function ' LogStart

    ''' <summary>Start new log file</summary>
    Private Sub OpenLogFile()
        Try
            m_LogLock.WaitOne()
            If m_LogWriter IsNot Nothing Then Exit Sub ' Already open

            ' With no folder set, one is chosen here and stored, so later opens reuse it.
            If Len(LogFolder) = 0 Then
                If m_cMELRADEX.NoUserInterface Then
                    ' Server applications
                    m_LogFolder = m_cMELRADEX.SharedDataFolderForProductVersion & "Traces\"
                Else
                    ' Determine Major Version Number of UI to match up folder (so multiple products each use the same log for ease of use)
                    Dim iUIVersion As Integer
                    ' Only the major part of ProductVersion is used: "7.2.1" gives 7, which is
                    ' appended to the folder name. A part that does not parse leaves 0, and no
                    ' number is added.
                    Integer.TryParse(m_cMELRADEX.ProductVersion.Split(New Char() {"."c})(0), iUIVersion)
                    If iUIVersion = 0 Then
                        m_LogFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & m_cMELRADEX.BaseFolderForProduct & "\Traces\"
                    Else
                        m_LogFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & m_cMELRADEX.BaseFolderForProduct & iUIVersion.ToString & "\Traces\"
                    End If
                End If
            End If

            ' Make sure Folders are present
            If Not IO.Directory.Exists(m_LogFolder) Then
                ' Current folder not present.
                Try
                    ' If creation fails, the code falls back to the unversioned folder under My
                    ' Documents. A failure there reaches the outer Catch, and no log is opened.
                    IO.Directory.CreateDirectory(m_LogFolder)
                Catch ex As Exception
                    ' We may be running within App-V or similar, try using MyDocuments instead
                    m_LogFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & m_cMELRADEX.BaseFolderForProduct & "\Traces\"
                    ' Make sure this folder is present
                    If Not IO.Directory.Exists(m_LogFolder) Then
                        IO.Directory.CreateDirectory(m_LogFolder)
                    End If
                End Try
            End If

            If StartFileNameWithDate Then
                ' Default way, date first
                Dim sFullLogFilePrefix As String = String.Format("{0}{1:yyMMdd HHmmss} {2} {3}", m_LogFolder, Now, m_LogFileNamePrefix, MachineName.LocalMachine.ComputerName)
                m_LogFullPath = sFullLogFilePrefix & m_LogFileNameExtension
                Dim iCounter As Integer = 0
                ' Two opens in the same second would collide, so a counter ("-1", "-2", ...) goes
                ' before the extension until the name is free.
                Do While IO.File.Exists(m_LogFullPath)
                    iCounter += 1
                    m_LogFullPath = sFullLogFilePrefix & "-" & iCounter.ToString & m_LogFileNameExtension
                Loop
            Else
                ' Date last to sort by name version
                Dim sFullLogFilePrefix As String = String.Format("{0}{1} {2} {3:yyMMdd HHmmss}", m_LogFolder, m_LogFileNamePrefix, MachineName.LocalMachine.ComputerName, Now)
                m_LogFullPath = sFullLogFilePrefix & m_LogFileNameExtension
                Dim iCounter As Integer = 0
                Do While IO.File.Exists(m_LogFullPath)
                    iCounter += 1
                    m_LogFullPath = sFullLogFilePrefix & "-" & iCounter.ToString & m_LogFileNameExtension
                Loop
            End If
            m_LogWriter = New LogWriter(m_LogFullPath)
            m_LogFileSize = 0
            If m_GenerateInfoLines Then
                m_LogWriter.WriteLine(vbCrLf & String.Format("TraceLog for {0}, {1}, Product={2} {3}", m_cMELRADEX.ProductName, m_cMELRADEX.MELRADEX_ProgramName, m_cMELRADEX.MELRADEX_ProductNameFromId(m_cMELRADEX.MELRADEX_ProductId), m_cMELRADEX.ProductVersion) & ", PublishedVersion=" & m_cMELRADEX.MELRADEX_PublishedVersion() & ", AssemblyVersion=" & m_cMELRADEX.AssemblyVersion & vbCrLf & "Interactive=" & Environment.UserInteractive & ", Process ID=" & MELRADEXCommon.GetCurrentProcessId() & ", UserId=" & Environment.UserDomainName & "\" & m_cMELRADEX.MELRADEX_GetLogonId() & ", Machine=" & MachineName.LocalMachineName & ", Cluster=" & MachineName.LocalMachineClusterName & vbCrLf & "TraceFile='" & m_LogFullPath & "', CultureName=" & Threading.Thread.CurrentThread.CurrentCulture.Name & ", UICultureName=" & Threading.Thread.CurrentThread.CurrentUICulture.Name & vbCrLf & "OS Version=" & Environment.OSVersion.VersionString & ", " & m_cMELRADEX.OperatingSystemName & ", Processor Count=" & Environment.ProcessorCount & ", x64 mode=" & m_cMELRADEX.Is_x64Mode & ", .Net Ver=" & Environment.Version.ToString & vbCrLf & "CommandLine=" & Environment.CommandLine & vbCrLf & "Local times displayed. ")
            End If
            ' Forces the date and thread header before the first line of every new file.
            m_LastDateDisplayed = #1/1/1900# ' Cause new date to be handled on next insert
        Catch ex As Exception
            ' On failure the wrap trace is switched off too, so LogIsActive turns False and
            ' InsertMsg stops trying.
            m_WrapTraceNext = -1 ' Stop trying to write to file
            m_LogFileSize = 0
            CloseLogFile()
            Try
                ' Warn user if problem creating log
                m_cMELRADEX.MELRADEXMsgBox(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4107), m_LogFullPath) & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex), MsgBoxStyle.Critical, "", MsgBoxResult.Cancel)
            Catch ex2 As Exception
            End Try
        Finally
            m_LogLock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>Close the log file regardless of settings.</summary>
    Private Sub CloseLogFile()
        Try
            m_LogLock.WaitOne()
            If m_LogWriter IsNot Nothing Then m_LogWriter.Dispose()
        Catch
        Finally
            ' Cleared in Finally so a failing Dispose still leaves the instance closed.
            m_LogWriter = Nothing
            m_LogFileSize = 0
            m_LogLock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>End logging immediately: close file and stop insert lines</summary>
    Public Sub LogStop()
        Try
            m_LogLock.WaitOne()
            ' Buffered lines from all threads are written before the writer goes away. This also
            ' empties the per-thread list, so every thread's buffering limit and last time stamp
            ' are lost.
            FlushBufferedLinesAllThreads() ' Make sure all avaialble active here
            ' Clear all buffered lines
            BufferedLinesMax = 0
            m_ThreadOptionList.Clear()
            m_LogFileSize = 0

            ' Wrap trace lines are discarded here, not dumped. Call DumpWrapTrace first to keep
            ' them.
            If m_WrapTraceNext <> -1 Then
                ReDim m_WrapTrace(-1) ' Free up memory when not active
                m_WrapTraceStart = 0
                m_WrapTraceNext = -1
            End If

            If m_LogWriter Is Nothing Then Exit Sub ' Check if file open
            If m_GenerateInfoLines Then
                ' Goes through InsertMsg while this thread already holds m_LogLock, relying on the
                ' mutex being re-entrant.
                InsertMsg("Log closed.")
                m_LogWriter.WriteLine(Today.ToString("d") & " " & StrDup(60, "="c))
            End If

            CloseLogFile()
        Catch
            CloseLogFile()
            ReDim m_WrapTrace(-1)
            m_WrapTraceStart = 0
            m_WrapTraceNext = -1
        Finally
            m_LogFileSize = 0
            m_LogLock.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>Insert the specified message in the debug file with the current time (in milliseconds) if an debug file is currently open.</summary>
    ''' <param name="Message">Message to append to the debug file</param>
    ''' <param name="AutoIndent">True to automatically indent message based on current call stack level. False to start message in column 0.</param>
    ''' <param name="AllowWrap">If true then allow current line to be wrapped. If false, line must go away.</param>
    Public Sub InsertMsg(ByVal Message As String, _
           Optional ByVal AutoIndent As Boolean = True, _
           Optional ByVal AllowWrap As Boolean = True)
        Dim ThreadOptions As ThreadOptions
        If Not LogIsActive Then Exit Sub
        ' Thread filtering applies only to file output. While only the wrap trace is active, every
        ' thread's lines are recorded.
        If Not LogIsOpen() OrElse WriteLogForThread Then ' Wrap trace active or this thread is being logged
            Try
                m_LogLock.WaitOne()

                ThreadOptions = Nothing
                If Not m_ThreadOptionList.TryGetValue(Threading.Thread.CurrentThread.ManagedThreadId, ThreadOptions) Then
                    ThreadOptions = New ThreadOptions
                    m_ThreadOptionList.Add(Threading.Thread.CurrentThread.ManagedThreadId, ThreadOptions)
                End If

                ' Note this resets m_LogFileSize so we don't end up with a big file here
                If m_LogFileSize > m_MaxLogFileSize Then ' If log file gets too long, Notepad will not open it well
                    Dim iThreadBufferedLinesMax As Integer = ThreadOptions.ThreadBufferedLinesMax
                    m_LogWriter.WriteLine("=== Splitting log due to large size ===")

                    LogStop()
                    ' Force new start
                    m_LastDateDisplayed = #1/1/1900# ' Cause new date to be handled on next insert
                    LogStart(True)
                    ' LogStop cleared the per-thread options list, so the buffering limit read
                    ' before the split is put back on this thread's options object, which is
                    ' added to the list again.
                    ThreadOptions.ThreadBufferedLinesMax = iThreadBufferedLinesMax ' Preserve 
                    m_ThreadOptionList(Threading.Thread.CurrentThread.ManagedThreadId) = ThreadOptions
                End If

                ' Start each line with proper indentation, current system time (High Res format) and the message itself	
                Static msg As New StringBuilder(8192), MemoryLast As Long, WorkingSetLast As Long
                msg.Clear()
                If m_TraceMemory Then
                    ' Mark memory changes in log file
                    Dim MemoryNow As Long = GC.GetTotalMemory(False)
                    ' Shifting right by 10 divides by 1024. For example, growth of 40,000 bytes
                    ' gives 39K, and a drop of 100 bytes gives -1K because the shift rounds down.
                    Dim MemoryChange As Long = (MemoryNow - MemoryLast) >> 10  ' Shift out to convert to K for output below
                    Dim WorkingSetNow As Long = Environment.WorkingSet
                    Dim WorkingSetChange As Long = (WorkingSetNow - WorkingSetLast) >> 10  ' Shift out to convert to K for output below
                    ' Log at most every 32K or if workingset changes by 64k or more
                    If Math.Abs(MemoryChange) >= &H20 OrElse Math.Abs(WorkingSetChange) >= &H40 Then
                        If Math.Abs(MemoryChange) >= &H100 Then
                            msg.Append(vbCrLf)
                        End If
                        msg.AppendFormat("---- Managed Memory Change={0:+#,##0;(#,##0)}K, Managed Memory={1:n0}K, WorkingSet Change={2:+#,##0;(#,##0)}K, WorkingSet={3:n0}K", MemoryChange, MemoryNow >> 10, WorkingSetChange, WorkingSetNow >> 10)
                        msg.Append(vbCrLf)
                        MemoryLast = MemoryNow
                        WorkingSetLast = WorkingSetNow
                    ElseIf MemoryNow <> MemoryLast Then
                        ' GC inserts may cause changes so this is a general way to show changes here
                        msg.AppendFormat("---- Managed Memory Change={0:+#,##0;(#,##0)}, Managed Memory={1:n0}", MemoryNow - MemoryLast, MemoryNow)
                        msg.Append(vbCrLf)
                        MemoryLast = MemoryNow
                        WorkingSetLast = WorkingSetNow
                    End If
                End If
                If LogHandleCount Then
                    ' Starts at 0, so the first line after LogHandleCount is turned on always logs
                    ' the counts.
                    Static LastHandleCount As Integer
                    Dim CurProcess As Process = Process.GetCurrentProcess, StaticProcess As Process = CurProcess
                    If CurProcess.HandleCount <> LastHandleCount Then
                        LastHandleCount = CurProcess.HandleCount
                        msg.AppendFormat("---- HandleCount={0:n0}, Threads.Count={1:n0}", StaticProcess.HandleCount, StaticProcess.Threads.Count)
                        msg.Append(vbCrLf)
                    End If
                    StaticProcess = Nothing
                End If
                Dim iIndent As Integer = 2
                ' Four spaces per stack entry plus a 2-column margin, e.g. 3 entries give 14
                ' spaces.
                If AutoIndent Then iIndent = m_cMELRADEX.MELRADEX_StackEntries * 4 + 2
                Dim CurrentTime As Double = MELRADEXCommon.HighResTimer()
                Dim iTimeStampLen As Integer
                If m_IncludeTimeStamp Then
                    If m_IncludeDurations Then
                        ' 21 characters: "HH:mm:ss.fff" is 12, plus a space and an 8-wide
                        ' duration. The first line pads "    0.000" to the same width.
                        ' Continuation lines of multi-line messages use this width to align.
                        iTimeStampLen = 21
                        ' param time stamp for each line
                        If ThreadOptions.LastTimeStamp = 0 Then
                            ' Initial form of time
                            msg.AppendFormat("{0:HH:mm:ss.fff}", Now)
                            msg.Append("    0.000")
                        Else ' Inside trace, deal with possible time going backwards
                            ' A LastTimeStamp of zero means no earlier line on this thread,
                            ' including after a flush or LogStop cleared the per-thread list. That
                            ' case took the "0.000" branch above.
                            Dim iDuration As Double = CurrentTime - ThreadOptions.LastTimeStamp
                            ' A negative duration adds a warning line but is still printed, since
                            ' it also passes the 9000 test below.
                            If iDuration < 0 Then
                                msg.AppendFormat("** Unexpected timer change ** LastTime={0}, NewTime={1}", ThreadOptions.LastTimeStamp, CurrentTime)
                                msg.Append(vbCrLf)
                            End If
                            msg.AppendFormat("{0:HH:mm:ss.fff}", Now)
                            ' Up to 9000 the value fits the 8-character column as 0.000. Longer
                            ' gaps show as a TimeSpan with milliseconds stripped, e.g. 75432
                            ' becomes 00:01:15.
                            If iDuration <= 9000 Then ' deal with 9 sec due to 8 character display width
                                msg.AppendFormat(" {0,8:0.000}", iDuration)
                            Else ' Past 9 else, show in time span
                                Dim iTimeSpan As TimeSpan = TimeSpan.FromMilliseconds(iDuration)
                                iTimeSpan -= TimeSpan.FromMilliseconds(iTimeSpan.Milliseconds) ' Remove milliseconds
                                msg.AppendFormat(" {0,8}", iTimeSpan.ToString) ' Convert to a string and append
                            End If
                        End If
                    Else
                        iTimeStampLen = 8
                        ' Do current version
                        msg.AppendFormat("{0:HH:mm:ss} ", TimeOfDay)
                    End If
                End If
                ' Updated for every line, even with timestamps off.
                ThreadOptions.LastTimeStamp = CurrentTime
                If m_GenerateInfoLines Then
                    ' We are generating info lines, proceed as normal
                    msg.Append(New String(" "c, iIndent))
                    ' Continuation lines are indented past the timestamp column and the indent so
                    ' they line up under the first line's text. This happens only with info lines
                    ' on; otherwise the message is written as given.
                    msg.Append(Replace(Message, vbCrLf, vbCrLf & New String(" "c, iIndent + iTimeStampLen)))
                Else ' We are not generating info lines, we will only add what we need
                    msg.Append(Message)
                End If

                WriteLineToOutput(msg.ToString, AllowWrap, ThreadOptions)

                ' Now, see if we should flush buffered lines
                '   If we get here we are still not writing this thread's lines straight away
                If ThreadOptions.ThreadBufferedLines IsNot Nothing AndAlso ThreadOptions.ThreadBufferedLines.Count >= ThreadOptions.ThreadBufferedLinesMax Then
                    FlushBufferedLines()
                End If
            Catch ex As ObjectDisposedException
                ' File may have closed due to rename
                CloseLogFile()
            Catch ex As Exception
                ' File may have closed due to rename
                LogStop()
            Finally
                m_LogLock.ReleaseMutex()
            End Try
        End If ' Log is open
    End Sub

    ''' <summary>Start displaying memory information in the high res trace (space between trace lines)</summary>
    Public Sub MemoryStatsStart()
        m_LogLock.WaitOne()
        m_TraceMemory = True
        m_LogLock.ReleaseMutex()
    End Sub

    ''' <summary>Stop displaying memory information in the high res trace (space between trace lines)</summary>
    Public Sub MemoryStatsStop()
        m_LogLock.WaitOne()
        m_TraceMemory = False
        m_LogLock.ReleaseMutex()
    End Sub

    ''' <summary>True if debug traces are being written to a file, false if not. IF false, the trace may be being saved to the wrap trace</summary>
    Public Function LogIsOpen() As Boolean
        Return (m_LogWriter IsNot Nothing)
    End Function ' LogIsOpen

    ' Wrap trace support
    ''' <summary>Dump all pending trace information collected at the current location if WrapTraceSize had been set (by calling LogStart with WrapTraceSize parameter). If wrap trace is not active then nothing is dumped.</summary>
    ''' <param name="ContinueTrace">If True then do not close log file and keep it open to save time instead of just dumping active wrap trace lines. Normally set False to allow application to be terminated anytime, but set True if logging is happening at a fast pace and it is preferred to save trace continuously (application must call LogStop to end trace)</param>
    Public Sub DumpWrapTrace(Optional ByVal ContinueTrace As Boolean = False)
        ' With a file open there is no ring to dump; only buffered lines are written.
        If LogIsOpen() Then ' Write any leftover lines in buffer
            FlushBufferedLinesAllThreads()
            Exit Sub
        End If
        ' m_LogLock is Nothing after Dispose, so a late call does nothing.
        If m_LogLock IsNot Nothing Then
            ' Handle case were we are getting it during a Class_Terminate
            Try
                m_LogLock.WaitOne()
                FlushBufferedLinesAllThreads()
                ' Turns file logging back on for the calling thread, since the dump goes to a
                ' file.
                WriteLogForThread = True

                If m_WrapTraceNext = -1 Then Exit Sub ' No wrap value to show...

                ' Counts dumps since the last date change (reset in WriteLineToOutput). From the
                ' 100th dump on, the file is kept open and the wrap trace ends, so frequent dumps
                ' stop creating a new file each time.
                m_NumWrapTraces += 1
                If m_NumWrapTraces >= 100 Then
                    ContinueTrace = True
                End If
                ' Each dump opens a new file with a new time-stamped name.
                OpenLogFile()
                If m_GenerateInfoLines AndAlso Not ContinueTrace Then
                    m_LogWriter.WriteLine("--Wrap trace of saved events--")
                End If
                Dim i As Integer
                i = m_WrapTraceStart
                ' Walks from the oldest line to the newest. An empty ring writes only the blank
                ' line.
                Do While i <> m_WrapTraceNext
                    m_LogWriter.WriteLine(m_WrapTrace(i))
                    i = CalcNextWrapIndex(i)
                Loop
                m_LogWriter.WriteLine("")
                ' The ring is emptied but stays allocated, so wrap tracing continues after the
                ' file closes.
                m_WrapTraceStart = 0
                m_WrapTraceNext = 0

                ' Now prepare for next time
                If ContinueTrace Then
                    ReDim m_WrapTrace(-1) ' Save memory while wrap trace inactive
                    m_WrapTraceStart = 0
                    m_WrapTraceNext = -1
                Else
                    CloseLogFile()
                End If
            Catch ex As Exception
                CloseLogFile()
                m_WrapTraceNext = -1
                m_LogFileSize = 0
                ReDim m_WrapTrace(-1)

                ' A NullReferenceException is dropped without a message box; other failures show
                ' two.
                If Not TypeOf (ex) Is NullReferenceException Then
                    Try
                        m_cMELRADEX.MELRADEXMsgBox(MELRADEXMsgManager4.MELRADEX_Msg(4108) & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex), MsgBoxStyle.Critical, "", MsgBoxResult.Cancel)
                        m_cMELRADEX.MELRADEXMsgBox("The following error occurred attempting make an entry into the file: " & vbCrLf & m_LogFullPath & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex), MsgBoxStyle.Critical, "", MsgBoxResult.Cancel)
                    Catch ex2 As Exception
                    End Try
                End If
            Finally
                If m_LogLock IsNot Nothing Then
                    m_LogLock.ReleaseMutex()
                End If
            End Try
        End If ' Dump wrap trace
    End Sub ' DumpWrapTrace

    Private Function CalcNextWrapIndex(ByVal CurIndex As Integer) As Integer
        CalcNextWrapIndex = CurIndex + 1
        If CalcNextWrapIndex > UBound(m_WrapTrace) Then
            CalcNextWrapIndex = 0
        End If
    End Function ' CalcNextWrapIndex

    ''' <summary>Do not call from ordinary code. Called to dispose of the object. It closes files, releases references to other objects. It is dangerous to call this outside of this module</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' False means a direct call, which does the full cleanup; True does nothing.
        Dispose(False) ' We can't have clean up races because we had a current reference so call early clean up
        GC.SuppressFinalize(Me)
    End Sub ' Dispose

    ''' <summary>Called to dispose of the object. It closes files, releases references to other objects. It is dangerous to call this outside of this module</summary>
    ''' <param name="FromFinalize">True will not do anything because a finalize (garbage collection) is underway so don't do anything</param>
    Protected Overridable Sub Dispose(ByVal FromFinalize As Boolean)
        Try
            If Not FromFinalize AndAlso m_LogLock IsNot Nothing Then
                ' LogStop runs while the mutex still exists. WaitOne then waits for any thread
                ' holding the mutex before it is disposed.
                LogStop()
                If m_LogLock IsNot Nothing Then
                    m_LogLock.WaitOne()
                    m_LogLock.Dispose()
                    m_LogLock = Nothing
                End If
                m_ThreadLogging = Nothing
                m_ThreadOptionList = Nothing
            End If
        Catch
        End Try
    End Sub ' Dispose

    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, _
                   Optional ByVal Folder As String = "", _
                   Optional ByVal FileNamePrefix As String = "AppLog", _
                   Optional ByVal FileNameExtension As String = ".MELRADEX_Log")
        ' Must be set before the LogFolder setter, which calls into it.
        m_cMELRADEX = cMELRADEX
        If Len(Folder) = 0 Then
            ' An empty folder takes the shared default, the first non-empty folder given to any
            ' instance in this process. If that is still empty, OpenLogFile picks a folder.
            LogFolder = s_DefaultLogFolder
        Else
            LogFolder = Folder
        End If
        LogFileNamePrefix = FileNamePrefix
        LogFileNameExtension = FileNameExtension
    End Sub

    ''' <summary>Use this constructor to get a unique date/time log file name in every process: has date and time in name so normal sorting shows newest file last (sort ascending by Date Modified or Name)</summary>
    ''' <param name="cMELRADEX">MELRADEXCommon object for information</param>
    ''' <param name="Folder">Log folder to save logs. If empty then Users MyDocuments folder is used.</param>
    ''' <param name="FileNamePrefix">File name prefix</param>
    ''' <param name="FileNameExtension">Extension for the log files.</param>
    ''' <param name="StartFileNameWithDate">If True then start FileName with date and time for each new log file so sorting by name shows newest files last. If False then start file name with FileNamePrefix and end with date and time to show latest files first in a sort by name.</param>
    Public Sub New(ByVal cMELRADEX As MELRADEXCommon, _
                   ByVal Folder As String, _
                   ByVal FileNamePrefix As String, _
                   ByVal FileNameExtension As String, _
                   ByVal StartFileNameWithDate As Boolean)
        m_cMELRADEX = cMELRADEX
        LogFolder = Folder
        LogFileNamePrefix = FileNamePrefix
        LogFileNameExtension = FileNameExtension
        Me.StartFileNameWithDate = StartFileNameWithDate
    End Sub

    Public ReadOnly Property MemoryStatsActive() As Boolean
        Get
            m_LogLock.WaitOne()
            MemoryStatsActive = m_TraceMemory
            m_LogLock.ReleaseMutex()
        End Get
    End Property

    ''' <summary>Set or get state if current thread is to be written to the log file. True (the default) to write to the log, False to stop logging for this thread leaving effect intact on thread buffers.</summary>
    Public Property WriteLogForThread() As Boolean
        Get
            SyncLock m_ThreadLoggingLock
                WriteLogForThread = True ' Default to True (log everything)
                If m_ThreadLogging Is Nothing Then Exit Property
                Dim IsLogging As Boolean = True
                If m_ThreadLogging.TryGetValue(Threading.Thread.CurrentThread.ManagedThreadId, IsLogging) Then
                    WriteLogForThread = IsLogging
                End If
            End SyncLock
        End Get
        Set(value As Boolean) ' Set/Clear flag to indicate thread that should also write log.
            SyncLock m_ThreadLoggingLock
                ' Only threads switched off are stored, and a missing entry means logging is on.
                ' The dictionary is created on the first False, so setting True on a fresh
                ' instance allocates nothing.
                If m_ThreadLogging Is Nothing AndAlso Not value Then ' Create list if we are modifying it to change last state of True to False
                    m_ThreadLogging = New Dictionary(Of Integer, Boolean)
                End If
                If m_ThreadLogging IsNot Nothing Then
                    ' Turn Logging on or off for this thread. Note: if value is true we remove an exception so we default to on, else we add an exception for this thread to indicate it is off
                    Dim ThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
                    If m_ThreadLogging.ContainsKey(ThreadId) Then
                        m_ThreadLogging.Remove(ThreadId) ' Remove any prior version, True or False
                    End If
                    ' The entry was removed above, so each thread has at most one entry. Setting
                    ' True just leaves it removed.
                    If Not value Then ' If we don't log the thread add it to the list that is being tracked
                        m_ThreadLogging.Add(ThreadId, value)
                    End If
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>BufferedLinesMax shows the number of lines to buffer before they are displayed. UnBuffered (Max = 0) shows lines directly in time order but slightly slows the process and messes up log file order. If LineMax is reset with a smaller size the buffer is flushed immediately.</summary>
    ''' <remarks>Default is to show unbuffered lines</remarks>
    Public Property BufferedLinesMax() As Integer
        Get
            Try
                m_LogLock.WaitOne()

                Dim ThreadOptions As ThreadOptions = Nothing
                If m_ThreadOptionList.TryGetValue(Threading.Thread.CurrentThread.ManagedThreadId, ThreadOptions) Then
                    Return ThreadOptions.ThreadBufferedLinesMax
                Else ' No info
                    ' Threads without options are unbuffered.
                    Return 0
                End If
            Catch ex As Exception
                Throw
            Finally
                m_LogLock.ReleaseMutex()
            End Try
        End Get
        ' Max Count of how many messages to buffer or flush lines if buffering. If 0 then flush unbuffered lines
        Set(value As Integer)
            Try
                m_LogLock.WaitOne()

                ' See if thread being handled
                Dim ThreadOptions As ThreadOptions = Nothing
                ' Lowering the limit to or below the current queue length flushes at once. A limit
                ' of 0 writes every later line directly.
                If m_ThreadOptionList.TryGetValue(Threading.Thread.CurrentThread.ManagedThreadId, ThreadOptions) Then ' Already had list (if we already had options then we should have a list available)
                    If ThreadOptions.ThreadBufferedLines Is Nothing Then ' No queue built
                        ' Options created by InsertMsg have no queue, so one is made here.
                        ' Queue(Of String) rejects a negative capacity with
                        ' ArgumentOutOfRangeException.
                        ThreadOptions.ThreadBufferedLines = New Queue(Of String)(value)
                    End If
                    ThreadOptions.ThreadBufferedLinesMax = value

                    ' Now, see if we should flush buffered lines
                    If value <= ThreadOptions.ThreadBufferedLines.Count Then
                        FlushBufferedLines()
                    End If
                ElseIf value > 0 Then ' Need to add to list
                    ThreadOptions = New ThreadOptions
                    ThreadOptions.ThreadBufferedLines = New Queue(Of String)(value)
                    ThreadOptions.ThreadBufferedLinesMax = value
                    m_ThreadOptionList.Add(Threading.Thread.CurrentThread.ManagedThreadId, ThreadOptions)
                Else ' No list and value to set is 0 so no problem: no need to build list
                End If
            Catch ex As Exception
                Throw
            Finally
                m_LogLock.ReleaseMutex()
            End Try
        End Set
    End Property ' BufferedLinesMax

    ''' <summary>Flush all buffered lines for all threads (to get all lines that are buffered for other threads, called if log is too big)</summary>
    Public Sub FlushBufferedLinesAllThreads()
        Try
            m_LogLock.WaitOne()
            For Each ThreadOptionList As KeyValuePair(Of Integer, ThreadOptions) In m_ThreadOptionList
                Dim ThreadOptions As ThreadOptions = ThreadOptionList.Value ' Find current thread settings
                If ThreadOptions.ThreadBufferedLines IsNot Nothing Then
                    Do While ThreadOptions.ThreadBufferedLines.Count > 0
                        Dim OutputString As String = ThreadOptions.ThreadBufferedLines.Dequeue()
                        ' Lines dequeued while no log is active are lost.
                        If LogIsActive Then
                            ' Passing Nothing for options makes WriteLineToOutput write the line
                            ' instead of queueing it again. The key keeps the original thread id
                            ' in headers.
                            WriteLineToOutput(OutputString, True, Nothing, ThreadOptionList.Key)
                        End If
                    Loop
                    ThreadOptions = Nothing
                End If
            Next ' For each Thread

            ' Every thread's options are dropped, so buffering must be turned on again per thread.
            m_ThreadOptionList.Clear()

        Catch
            CloseLogFile()
        Finally
            m_LogLock.ReleaseMutex()
        End Try
    End Sub ' FlushBufferedLinesAllThreads

    ''' <summary>Flush all buffered lines for the CURRENT thread</summary>
    Public Sub FlushBufferedLines()
        Try
            m_LogLock.WaitOne()

            ' See if thread being handled
            Dim ThreadOptions As ThreadOptions = Nothing
            If m_ThreadOptionList.TryGetValue(Threading.Thread.CurrentThread.ManagedThreadId, ThreadOptions) Then ' Already had list (if we already had options then we should have a list available)
                If ThreadOptions.ThreadBufferedLines IsNot Nothing Then
                    Do While ThreadOptions.ThreadBufferedLines.Count > 0
                        Dim OutputString As String = ThreadOptions.ThreadBufferedLines.Dequeue()
                        If LogIsActive Then
                            ' Nothing for options, so the line is written rather than re-queued.
                            ' The entry stays in the list with its limit.
                            WriteLineToOutput(OutputString, True, Nothing)
                        End If
                    Loop
                End If
            End If
        Catch
            CloseLogFile()
        Finally
            m_LogLock.ReleaseMutex()
        End Try
    End Sub ' FlushBufferedLines

    ''' <summary>
    ''' Callers must hold m_LogLock. The Static fields below belong to this instance and are shared
    ''' by every thread that calls it.
    ''' </summary>
    Private Sub WriteLineToOutput(ByVal OutputString As String, _
                                  ByVal AllowWrap As Boolean, _
                                  ByVal ThreadOptions As ThreadOptions, _
                                  Optional ByVal ThreadId As Integer = 0)

        ' Keep old info to reduce redisplay of information if possible
        Static PrevSessionInfo As String = "" ' Last MelradexSessionId displayed, to add info here if this changes
        Static PrevTaskInfo As String = "" ' Last FlowTaskInfo displayed, to add info here if this changes
        Static LastThread As Integer ' ThreadId of previous line, to see if it changes
        Dim Descriptor As Boolean ' True to add a descriptor header because something changed

        Try
            ' A buffering thread only queues. Headers and size counting happen when the queue is
            ' flushed.
            If ThreadOptions IsNot Nothing AndAlso ThreadOptions.ThreadBufferedLines IsNot Nothing AndAlso ThreadOptions.ThreadBufferedLinesMax > 0 Then
                ' Queueing this specific thread
                ThreadOptions.ThreadBufferedLines.Enqueue(OutputString)
                Exit Try
            End If

            ' Check if change of date
            If Today <> m_LastDateDisplayed Then
                m_LastDateDisplayed = Today
                Descriptor = True ' Do descriptor line when date changes
                m_NumWrapTraces = 0 ' So we do mapping to log file easier
            End If

            Dim SessionId As String = m_cMELRADEX.ThreadSessionId
            ' A session id of exactly one space drops the line when writing to a file. With only
            ' the wrap trace active, the line is still kept.
            If SessionId = " " Then
                If LogIsOpen() Then
                    Exit Try
                End If
            End If

            ' Find current ThreadId then if the session or value changed, update and display it if we have set the session
            If ThreadId = 0 Then
                ThreadId = Threading.Thread.CurrentThread.ManagedThreadId
            End If
            ' A header is added when the thread changes (with no session id), when the session id
            ' changes, or when a non-empty task id changes.
            If (Len(SessionId) = 0 AndAlso ThreadId <> LastThread) OrElse
               SessionId <> PrevSessionInfo Then
                Descriptor = True
                LastThread = ThreadId
                PrevSessionInfo = SessionId
            End If

            Dim FlowTaskId As String = m_cMELRADEX.LogTaskId
            If Len(FlowTaskId) > 0 AndAlso
               FlowTaskId <> PrevTaskInfo Then
                Descriptor = True
                PrevTaskInfo = FlowTaskId
            End If

            ' See if we need to add a descriptor such as date, thread id, thread name, session etc.
            If Descriptor AndAlso m_GenerateInfoLines Then ' Just switched date so put out date header
                Static DescString As New StringBuilder(2048) ' Descriptor string to output if it changes
                DescString.Clear()
                ' If we have timers then we should have space to display date here, else we need to force it in
                If m_IncludeDurations Then
                    DescString.AppendFormat(vbCrLf & "-- Time --     ms dur  --- {0:d} ", m_LastDateDisplayed)
                ElseIf m_IncludeTimeStamp Then
                    DescString.AppendFormat(vbCrLf & "-- Time --     {0:d} ", m_LastDateDisplayed)
                End If
                DescString.AppendFormat("UTC {0} ", TimeZone.CurrentTimeZone.GetUtcOffset(Now()))
                If Len(FlowTaskId) > 0 Then
                    DescString.AppendFormat("LogTaskId={0} ", FlowTaskId)
                End If
                If Len(SessionId) = 0 Then
                    Dim CurThread As Threading.Thread = Threading.Thread.CurrentThread
                    DescString.AppendFormat("ThreadId={0}", LastThread)
                    If Len(CurThread.Name) > 0 Then
                        DescString.AppendFormat(", {0}", CurThread.Name)
                    End If
                    If CurThread.IsThreadPoolThread Then
                        DescString.Append(", IsThreadPoolThread")
                    End If
                    CurThread = Nothing
                    DescString.Append(" ")
                Else ' We are in a session so we know the line length
                    DescString.AppendFormat("Session={0} ", PrevSessionInfo)
                End If
                DescString.Append(StrDup(30, "-"c) & vbCrLf)

                If LogIsOpen() Then
                    m_LogWriter.WriteLine(DescString.ToString)
                    m_LogFileSize = m_LogFileSize + Len(DescString.ToString) + 2
                ElseIf m_WrapTraceNext > -1 Then
                    ' Put line into wrap trace
                    m_WrapTrace(m_WrapTraceNext) = DescString.ToString
                    ' With 3 slots, writing a and b leaves Start 0 and Next 2. Writing c moves
                    ' Next to 0, which meets Start, so Start moves to 1 and only b and c remain.
                    m_WrapTraceNext = CalcNextWrapIndex(m_WrapTraceNext)
                    If m_WrapTraceNext = m_WrapTraceStart Then
                        m_WrapTraceStart = CalcNextWrapIndex(m_WrapTraceStart)
                    End If
                End If ' We must either write to log, or to wrap trace
                DescString.Length = 0 ' Clear out 
            End If ' We need to display new info

            If LogIsOpen() Then
                m_LogWriter.WriteLine(OutputString)
                m_LogFileSize = m_LogFileSize + Len(OutputString) + 2
            ElseIf m_WrapTraceNext > -1 Then
                ' Put line into wrap trace
                If AllowWrap Then ' Rotate value if wrap allowed, else discard line
                    ' With AllowWrap False the line is dropped from the wrap trace, but an open
                    ' file always gets it. Header lines ignore AllowWrap.
                    m_WrapTrace(m_WrapTraceNext) = OutputString
                    m_WrapTraceNext = CalcNextWrapIndex(m_WrapTraceNext)
                    If m_WrapTraceNext = m_WrapTraceStart Then
                        m_WrapTraceStart = CalcNextWrapIndex(m_WrapTraceStart)
                    End If
                End If ' Allow wrap
            End If ' We must either write to log, or to wrap trace

        Catch ex As Exception
            ' Any write failure ends all logging, both file and wrap trace.
            LogStop()
        End Try
    End Sub ' WriteLineToOutput

    ''' <summary>If the thread requesting a release has information that is not yet displayed in the log, display it and remove thread from buffer count structure. If thread had no buffered info, nothing happens.</summary>
    ''' <remarks>When adding threads to buffer info you may wish to release the thread later to prevent the total buffered size from getting too big</remarks>
    Friend Sub ThreadRelease()
        Try
            m_LogLock.WaitOne()
            Dim ThreadOptions As ThreadOptions = Nothing
            ' See if thread being handled
            If m_ThreadOptionList.TryGetValue(Threading.Thread.CurrentThread.ManagedThreadId, ThreadOptions) Then ' Already had list (if we already had options then we should have a list available)
                ' Writes this thread's queued lines, then drops its entry so its limit and last
                ' time stamp are lost.
                FlushBufferedLines()

                ' Discard the thread data
                m_ThreadOptionList.Remove(Threading.Thread.CurrentThread.ManagedThreadId)
            End If
        Catch
        Finally
            m_LogLock.ReleaseMutex()
        End Try
    End Sub ' ThreadRelease

End Class
