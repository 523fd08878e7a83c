' Holds the process-wide state and shared helpers of the file synchronisation program, and handles
' the events raised by its service, server, license and common objects. Main starts the program
' and hands control to cSyncWatch.Mainline. IsJobCanceling, when it runs on the main thread,
' drains the command queue that ServiceSet_StatusCommand fills from service threads; both sides
' lock g_LockCommandQueue. Journal batches from ServiceSet_MonitorEvents go event by event through
' ProcessMonitorEvent, which queues a work request or logs why it ignored the event. Agent
' requests and their responses are matched through m_StartedRequests by request id, and the table
' load, save and history lookup routines run while holding the cSyncCommon.LockTables mutex.
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Security.AccessControl
Imports MELRADEXDBLib4
Imports DorleTra
Imports SyncDBLib.DBTables
Imports SyncDBLib
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXComServiceSetLib
Imports SyncCommonLib
Imports SyncCommonLib.SyncCommon
Imports SyncObjSecurityLib
Imports QuaroTo
Imports ZendaTec
Imports ZendaTec.FileTaskRequest
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXCommon.EventCategory
Imports DorleTra.MELRADEXCommon.EventSeverity
Imports SyncQMgrLib.TaskQueueManager.QueueNames
Imports ValriRiaLib
Imports SyncLicenseLib

Friend Module Globals
  Private Const ModuleName = "Globals"
  ''' <summary>
  ''' Set when the module is first touched, so it holds the id of whichever thread touches Globals
  ''' first. IsJobCanceling compares against this value, while Main records its own thread
  ''' separately in g_MainThreadId.
  ''' </summary>
  Friend MainThreadId As Integer = Thread.CurrentThread.ManagedThreadId

  Friend DifferMask As FileDifferences
  Friend cAdoNet As MELRADEXAdoNet
  Friend cSyncDBAccess As SyncDBAccess
  Friend WithEvents cSyncCommon As SyncCommon
  Friend WithEvents ServiceSet As ComServiceSet
  Friend WithEvents cSyncLicense As SyncLicense
  Friend WithEvents ServerSet As MELRADEXServerSet
  Friend cQueueMgr As SyncQMgrLib.TaskQueueManager
  Friend cTrialRun As TrialRun
  ''' <summary>
  ''' A value type, so assigning it copies every field and later changes to the copy do not reach
  ''' the original.
  ''' </summary>
  Friend Structure ArchiveNativeVersion
    Dim VersionCount As Integer
    Dim FileCacheIdx As Integer
    Dim FileVersionNum As Integer
    Dim SelVerIdx As Integer
    Dim SelVersionNum As Integer
    Dim SelArchiveType As ArchInternalTypes
    Dim SelAttr As Integer
  End Structure
  ''' <summary>
  ''' Each member is a separate bit, so several differences can be stored together and tested with
  ''' And. For example, eSize Or eNewer is &amp;HC, and None0 means no bits are set.
  ''' </summary>
  <Flags()> Friend Enum FileDifferences
    None0 = 0
    eMismatch = &H1
    eMultChanges = &H2
    eSize = &H4
    eNewer = &H8
    eOlder = &H10
    eDeleted = &H20
    eChanged = &H40
    eAttr = &H80
    eCase = &H100
    eDate = &H200
    eSecurity = &H400
    eEncrypted = &H800
    eShare = &H1000
  End Enum
  Private _ActiveNode As NodeItem
  ''' <summary>
  ''' Compares by reference. Assigning a different node clears g_NeedHistoryVerify, so a caller must
  ''' set that flag after choosing the node. Assigning the same node leaves the flag alone.
  ''' </summary>
  Friend Property g_ActiveNode As NodeItem
    Get
      Return _ActiveNode
    End Get
    Set(value As NodeItem)
      If value IsNot _ActiveNode Then
        _ActiveNode = value
        g_NeedHistoryVerify = False
      End If
    End Set
  End Property
  Private _g_NeedHistoryVerify As Boolean
  ''' <summary>
  ''' VerifyHistory does nothing unless this is True, and the g_ActiveNode setter resets it whenever
  ''' the node changes.
  ''' </summary>
  Friend Property g_NeedHistoryVerify As Boolean
    Get
      Return _g_NeedHistoryVerify
    End Get
    Set(value As Boolean)
      _g_NeedHistoryVerify = value
    End Set
  End Property
  ''' <summary>
  ''' The EffectiveRightsReady command reads this with Interlocked.Add(…, 0), an atomic read, and
  ''' stops waiting once it is above 0.
  ''' </summary>
  Friend g_EffectiveRightsReady As Integer
  Friend g_LockingController As LockingController
  Friend g_MainThreadId As Integer

  ''' <summary>
  ''' Per-root working state for the file now being processed. VerifyHistory fills FileHistoryRow in
  ''' each slot, and DeleteDBHistory deletes and clears those rows.
  ''' </summary>
  Friend Structure TFileHistory
    Dim Differ As FileDifferences
    Dim ErrorCount As Integer
    Dim OpenErrorCount As Integer
    Dim ArchiveSelVer As Integer
    Dim ArchiveFileVer As Integer
    Dim ArchiveType As ArchInternalTypes
    Dim WriteSecurity As Boolean
    Dim WriteSecurityAfter As Boolean
    Dim AccessDate As Long
    Dim FileHistoryRow As FileHistoryRow
    Dim ActionCompleted As Boolean
    Dim EntryCreateTime As Date
    Dim FileName As String
    Dim FileAction As SyncActions
    Dim DirAction As SyncActions
    Dim AlterDate As Long
    Dim CreateDate As Long
    Dim FileSize As Long
    Dim Attr As WinAPIs.FileAttributes
    Dim OrigDate As Long
    Dim OrigAttr As WinAPIs.FileAttributes
    Dim OrigFileAction As SyncActions
    Dim OrigDirAction As SyncActions
    Dim Flags As ActionPath.FileHistoryFlags
    Dim NextRelDate As Date
    Dim SecurityDescriptor As CommonSecurityDescriptor
  End Structure
  ''' <summary>
  ''' The loops here index this from 1 to CurJobItem.Roots.Count, so the array must have at least
  ''' Roots.Count + 1 elements before VerifyHistory or DeleteDBHistory runs.
  ''' </summary>
  Friend Hist() As TFileHistory
  Friend HistX As TFileHistory
  Friend JobSet As JobItemsSet
  Friend cRuleSet As RuleSet
  Friend cArchiveRuleSet As ArchiveRuleSet
  Friend optForceFullScan As Boolean
  Friend DirFound As Boolean
  Friend ActnFlags As FileTaskRequest.FileActionsFlags
  Friend AllDirPaths As Boolean
  Friend ActnArchiveVersion As Integer
  Friend HistoricalFileName As String
  Friend ProcessDirsOnly As Boolean
  Friend Destinations() As Integer
  Friend NumDestinations As Integer
  Friend iSrc As Integer
  Friend AllDestPaths As Boolean
  Friend ActnMethod As RuleMethods
  Friend ActnSaveHistory As Boolean
  Friend ActnFileSizeFiltered As Boolean
  Friend NeedIntervalCheck As Boolean
  Friend g_PreviewJobId As Guid

  ''' <summary>
  ''' Maps a request id to the item a caller is waiting on. JrnlMonRequest and JrnlQueryJournal add
  ''' the entry before they send the request, the response handlers look it up, and the sender
  ''' removes it in its Finally block. Every access holds m_LockStartRequests.
  ''' </summary>
  Private m_StartedRequests As New Dictionary(Of Guid, JrnlRequestItem)
  Private m_LockStartRequests As New Object

  Private SQL_QueryCount(95) As Integer
  Private SQL_QueryDuration(95) As Double
  Friend g_CmdSQLNodesForChildNodes As SqlClient.SqlCommand
  Friend g_CmdOleNodesForChildNodes As OleDbCommand
  Friend g_CmdSQLNodesForNodeId As SqlClient.SqlCommand
  Friend g_CmdOleNodesForNodeId As OleDbCommand
  Friend g_CmdSQLActionsForNode As SqlClient.SqlCommand
  Friend g_CmdOleActionsForNode As OleDbCommand
  Friend g_CmdSQLActionsForNodeFile As SqlClient.SqlCommand
  Friend g_CmdOleActionsForNodeFile As OleDbCommand
  Friend g_CmdSQLActionsForFileId As SqlClient.SqlCommand
  Friend g_CmdOleActionsForFileId As OleDbCommand
  Friend g_CmdSQLHistForNode As SqlClient.SqlCommand
  Friend g_CmdOleHistForNode As OleDbCommand
  Friend g_CmdSQLHistForNodeFile As SqlClient.SqlCommand
  Friend g_CmdOleHistForNodeFile As OleDbCommand
  Friend g_CmdSQLHistForFileId As SqlClient.SqlCommand
  Friend g_CmdOleHistForFileId As OleDbCommand


  Friend SchedLockStream As FileStream
  Friend PriorityIdx As Integer
  Friend SchedPriorityIdx As Integer
  Friend MultiWayJob As Boolean

  Friend DailyTermTime As Date
  Friend CancelCopiesAtIntervalEnd As Boolean
  Friend FoldersSkipped As Integer
  Friend PathRetryWait As Double

  Friend g_NumPendingUpdates As Integer
  Friend Const MaxPendingLogMsgs As Integer = 200
  Friend IntervalChanged As Boolean
  Friend ActnFileName As String
  Friend ActnFileActionsRow As FileActionsRow
  Friend RuleDefs As RuleDefinitions
  Friend DirLevel As Integer
  Friend g_BackupThinningActive As Boolean
  Friend cSyncWatch As SyncWatch
  Friend SecurityInherited As Boolean
  Friend DesktopFolderId As Integer
  Friend JobStep As Integer
  Friend ActnRuleNum As Integer
  Friend TerminateProg As Boolean
  Friend SystemShutdown As Boolean
  Friend ReturnToQueue As Boolean
  Friend ReturnToQueueReason As String
  Friend ReturnToQueueRetryReason As EventCategory
  Friend AnyRelationAborted As Boolean
  Friend JobPathsInvalidated As Integer
  Friend cProgress As Progress
  Friend Hidden As HiddenForm
  Friend InternalSyncCall As Boolean

  Friend SyncObjType As MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes
  ''' <summary>
  ''' Returns a message text chosen by SyncObjType: one for Job, one for JobPackage, and a third for
  ''' every other value. The permission-denied messages built in ExecuteCommands use it.
  ''' </summary>
  Friend ReadOnly Property SyncObjTypeName As String
    Get
      Select Case SyncObjType
        Case MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.Job
          Return MELRADEXMsgManager4.MELRADEX_Msg(752)
        Case MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.JobPackage
          Return MELRADEXMsgManager4.MELRADEX_Msg(4715)
        Case Else
          Return MELRADEXMsgManager4.MELRADEX_Msg(4716)
      End Select
    End Get
  End Property
  Friend StandAloneRelId As Integer
  Friend ClientComputer As String
  Friend ServerComputer As String
  Private _CurJobItem As JobItem
  ''' <summary>
  ''' Logs only when a different object is assigned, and writes its Id, RelIndex and Name, or
  ''' (Nothing). ProcessBrowseRequest and ProcessVersionsRequest reassign it as a side effect.
  ''' </summary>
  Friend Property CurJobItem As JobItem
    Get
      Return _CurJobItem
    End Get
    Set(value As JobItem)
      If value IsNot _CurJobItem Then
        _CurJobItem = value
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          If _CurJobItem Is Nothing Then
            cMELRADEX.cMELRADEXLog.InsertMsg("CurJobItem=(Nothing)", True)
          Else
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("CurJobItem Id={0}, RelIndex={1}, Name={2}", _CurJobItem.Id, _CurJobItem.RelIndex, _CurJobItem.Name), True)
          End If
        End If
      End If
    End Set
  End Property
  ''' <summary>
  ''' Returns 0 when there is no current job. ServerSet_LogEvent passes this value as the relation
  ''' id of logged events.
  ''' </summary>
  Friend ReadOnly Property g_CurRelationId As Integer
    Get
      If CurJobItem Is Nothing Then
        Return 0
      Else
        Return CurJobItem.Id
      End If
    End Get
  End Property

  Friend DelToRecycle As Boolean
  Friend ExtAttrInARule As Boolean

  Friend PreviewJobFiles As Integer
  Friend PreviewJobBytes As Long
  Friend PreviewJobScanFiles As Integer

  Friend PerformanceWarns As Integer
  Friend CanceledBy As String
  Friend CanceledFrom As String
  Friend CancelFlags As CommandRequest.CommandFlags
  Friend UserId As String

  Private m_SyncRunMode As SyncRunModes
  ''' <summary>
  ''' Unlike CurJobItem, this logs on every assignment, even when the value does not change.
  ''' </summary>
  Friend Property SyncRunMode As SyncRunModes
    Get
      Return m_SyncRunMode
    End Get
    Set(value As SyncRunModes)
      m_SyncRunMode = value
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("SyncRunMode=" + m_SyncRunMode.ToString, True)
    End Set
  End Property
  Friend DeltaOption As String
  Friend MinFileSizeForDelta As Integer
  Friend Const MaxArchiveThin As Date = #12/31/2099#

  ''' <summary>
  ''' Filled by ServiceSet_StatusCommand on the thread that raises the service event, and emptied by
  ''' ExecuteCommands on the main thread. Both access it only while holding g_LockCommandQueue.
  ''' </summary>
  Private m_CommandQueue As New Queue(Of CommandWrapper)
  Private Class CommandWrapper
    Public ComServiceItem As ComServiceItem
    Public Command As CommandRequest
  End Class
  ''' <summary>
  ''' Returns Nothing when the queue is empty, and ExecuteCommands ends its loop on that value.
  ''' </summary>
  Private Function NextCommandQueueItem() As CommandWrapper
    SyncLock g_LockCommandQueue
      If m_CommandQueue.Count = 0 Then Return Nothing Else Return m_CommandQueue.Dequeue
    End SyncLock
  End Function

  ''' <summary>
  ''' Besides the command queue, this lock also guards the g_PathRecovered and NeedFullLockList
  ''' updates made in the connection handlers.
  ''' </summary>
  Friend g_LockCommandQueue As New Object
  Friend g_DelayFileCopies As Boolean
  Friend g_TriggerRequest As FileTaskRequest
  ''' <summary>
  ''' The value #1/1/1900# means no loss is outstanding. ServiceSet_ConnectionLost records the UTC
  ''' time of the first loss of the local agent. IsJobCanceling clears it once that agent is
  ''' connected again, or aborts the run if it stays lost for more than 10 minutes.
  ''' </summary>
  Friend g_LastLocalAgentConnectionLoss As Date = #1/1/1900#
  ''' <summary>
  ''' Compares names without regard to case. SendConfigToAgent sends nothing while the set is empty.
  ''' </summary>
  Friend g_ServerNameList As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
  Friend g_PathLostOnCurrentJournalItem As Boolean
  Friend g_PathRecovered As Boolean
  Friend MaxPerformanceWarns As Integer = 5
  Friend PerfLimitBytesSec As Integer = 200
  Friend AdjTime As Boolean = True
  Friend OverrideSQLBkupType As Integer = -1
  Friend g_MinTimeToReportPathLoss As Integer = 600

  ''' <summary>
  ''' Fixed queue times far earlier than any real event time. CheckScanOnJob and events whose file
  ''' name starts with "*" use ProcessTime_RootScan in place of a computed time.
  ''' </summary>
  Friend Const ProcessTime_RootScan As Date = #1/2/2002#
  Friend Const ProcessTime_CheckArchive As Date = #2/1/2002#
  Friend Const ProcessTime_SubFolderScan As Date = #3/1/2002#

  Friend Const ProcessTime_OldEvent As Date = #1/2/2010#
  ''' <summary>
  ''' ProcessMonitorEvent uses ProcessTime_OldFolderRename as the queue time for a folder-modify
  ''' event whose computed queue time has already passed.
  ''' </summary>
  Friend Const ProcessTime_OldFolderRename As Date = #1/1/2010#
  Friend Const ProcessTime_DroppedPath As Date = #1/1/2100#

  ''' <summary>
  ''' The date that stands for no date (a log event at this time is logged at the current time),
  ''' under the names the files use.
  ''' </summary>
  Friend Const cDateNull As Date = #1/1/1900#
  Friend Const ZeroDate As Date = cDateNull
  Friend Const s_DateZero As Date = cDateNull
  Friend Const DteMM0 As Date = cDateNull
  ''' <summary>An I/O time earlier than this was never set.</summary>
  Friend Const MinIODate As Date = #1/2/1900#
  ''' <summary>A time that never comes.</summary>
  Friend Const cDateMaxValue As Date = #12/31/9999 11:59:59 PM#

  Friend g_NodeIdsToDelete As New Queue(Of Long)

  ''' <summary>
  ''' Entry point. It names the thread, records g_MainThreadId, and runs the SyncWatch main line
  ''' only if AppInit returns True. Any exception is attached, the wrap trace is dumped, and the
  ''' debug notifier is called, so Main ends normally instead of throwing.
  ''' </summary>
  <System.STAThread()>
  Friend Sub Main()
    Try
      If Thread.CurrentThread.Name Is Nothing Then Thread.CurrentThread.Name = "Main Thread"
      g_MainThreadId = Thread.CurrentThread.ManagedThreadId
      Dim AppInitialize As New AppInitializeSyncFiles
      If AppInitialize.AppInit Then
        cSyncWatch.Mainline()
        cSyncWatch.Dispose()
        cSyncWatch = Nothing
      End If
    Catch ex As Exception
      cMELRADEX.MELRADEX_ErrAttach(0, ,,,,,,, ex)
      cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
      AssertDebugNotify(ex)
    End Try
  End Sub
  ''' <summary>
  ''' Returns a nonzero bit mask when the two attribute sets differ in the compared bits. The
  ''' &amp;H20 bit is compared only when CompareArchive is set and the &amp;H800 bit only when
  ''' CompareCompression is set. For example, with neither option, attributes &amp;H21 and &amp;H01
  ''' differ only in &amp;H20, so the result is 0.
  ''' </summary>
  Friend Function CompareAttr(ByVal Attr1 As WinAPIs.FileAttributes, ByVal Attr2 As WinAPIs.FileAttributes, Optional CompareArchive As Boolean = False, Optional CompareCompression As Boolean = False) As Integer
    Dim result As Integer

    If CompareArchive Then
      If CompareCompression Then
        result = (Attr1 Xor Attr2) And &HFFFF0837
      Else
        result = (Attr1 Xor Attr2) And (&HFFFF0837 - &H800)
      End If
    Else
      If CompareCompression Then
        result = (Attr1 Xor Attr2) And (&HFFFF0837 - &H20)
      Else
        result = (Attr1 Xor Attr2) And (&HFFFF0837 - &H800 - &H20)
      End If
    End If
    ' If Attr2 has the &H40000000 bit and Attr1 does not, the result keeps only its low 16 bits,
    ' so the differing high bits do not count as a difference.
    If (Attr1 And &H40000000) <> (Attr2 And &H40000000) AndAlso (Attr1 And &H40000000) = 0 Then result = result And &HFFFF
    Return result
  End Function
  ''' <summary>
  ''' Keeps only the low 16 bits. For example, &amp;H40000020 becomes &amp;H20. The ByRef argument
  ''' is not changed.
  ''' </summary>
  Friend Function AttrWindowsOnly(ByRef Attr As WinAPIs.FileAttributes) As WinAPIs.FileAttributes
    Dim result As WinAPIs.FileAttributes = CType(Attr And &HFFFF, WinAPIs.FileAttributes)
    Return result
  End Function
  ''' <summary>
  ''' Treats both 0 and -1 (the Win32 invalid handle value) as failure and raises through
  ''' MELRADEX_ApiRaise, passing the negated MELRADEXErr_Number.
  ''' </summary>
  Friend Sub ValidateHandle(ByVal Handle As IntPtr, ByVal ErrSource As String, Optional ByVal ErrDesc As String = "")
    If Handle = IntPtr.Zero OrElse Handle.ToInt64 = -1 Then cMELRADEX.MELRADEX_ApiRaise(-cMELRADEX.MELRADEXErr_Number, ErrSource, ErrDesc)
  End Sub
  ''' <summary>
  ''' Reads Err.LastDllError, so it must be called straight after the API call that failed, before
  ''' any other call can overwrite that value.
  ''' </summary>
  Friend Sub ValidateSuccess(ByVal ReturnCode As Boolean, ByVal ErrSource As String, Optional ByVal ErrDesc As String = "")
    If Not ReturnCode Then cMELRADEX.MELRADEX_ApiRaise(Microsoft.VisualBasic.Err.LastDllError, ErrSource, ErrDesc)
  End Sub
  ''' <summary>
  ''' Two modes. Without SetValue it counts elements equal to Value. With SetValue it sets each
  ''' differing element to Value and counts only the changes. It stops early once the count reaches
  ''' NumValuesSaught, if that is above 0. For example, {True, False, False} with Value False gives
  ''' 2, or 1 when NumValuesSaught is 1.
  ''' </summary>
  Friend Function ScanArrayBOOL(ByVal ArrayBOOL() As Boolean, ByVal Value As Boolean, Optional ByVal NumValuesSaught As Integer = 0, Optional ByVal SetValue As Boolean = False) As Integer
    Dim BoolCount As Integer = 0, BoolNbr As Integer
    For BoolNbr = LBound(ArrayBOOL) To UBound(ArrayBOOL)
      If ArrayBOOL(BoolNbr) = Value And Not SetValue Then
        BoolCount += 1
      ElseIf ArrayBOOL(BoolNbr) <> Value And SetValue Then
        ArrayBOOL(BoolNbr) = Value
        BoolCount += 1
      End If
      If NumValuesSaught > 0 And (NumValuesSaught = BoolCount) Then Exit For
    Next BoolNbr
    Return BoolCount
  End Function
  ''' <summary>
  ''' Archive names end with a fixed 10-character suffix: "~", four digits, a type letter and
  ''' ".~~A". For "report.doc~0012C.~~A" (length 20), the character at 11 is "~" and characters 12
  ''' to 15, "0012", are numeric, so the result is True.
  ''' </summary>
  Friend Function IsArchiveFile(ByRef FileName As String) As Boolean
    Dim Result As Boolean
    If Len(FileName) > 10 AndAlso Right(FileName, 4) = ".~~A" AndAlso Mid(FileName, Len(FileName) - 10 + 1, 1) = "~" Then Result = IsNumeric(Mid(FileName, Len(FileName) - 10 + 2, 4))
    Return Result
  End Function
  ''' <summary>
  ''' Cuts off the 10-character suffix, so "report.doc~0012C.~~A" gives "report.doc". Call it only
  ''' on a name that IsArchiveFile accepted, because Left throws when the length is under 10.
  ''' </summary>
  Friend Function ArchiveExtractName(ByRef FileName As String) As String
    Return Left(FileName, Len(FileName) - 10)
  End Function
  ''' <summary>
  ''' Takes the four digits after the "~", giving 12 for "report.doc~0012C.~~A". CInt throws if
  ''' those characters are not numeric.
  ''' </summary>
  Friend Function ArchiveExtractVersion(ByRef FileName As String) As Integer
    Dim Version As Integer = CInt(Mid(FileName, Len(FileName) - 8, 4))
    Return Version
  End Function
  ''' <summary>
  ''' Reads the letter just before ".~~A". A letter outside the mapped set leaves Version at 0,
  ''' which is returned cast to ArchInternalTypes.
  ''' </summary>
  Friend Function ArchiveExtractType(ByRef FileName As String) As ArchInternalTypes
    Dim Version As Integer
    Select Case Mid(FileName, Len(FileName) - 4, 1)
      Case "F"
        Version = ArchInternalTypes.eFailure
      Case "A"
        Version = ArchInternalTypes.eAddDel
      Case "D"
        Version = ArchInternalTypes.eDelete
      Case "C"
        Version = ArchInternalTypes.eChange
      Case "B"
        Version = ArchInternalTypes.eBefore
      Case "R"
        Version = ArchInternalTypes.eRestore
      Case "P"
        Version = ArchInternalTypes.ePreDelete
    End Select
    Return Version
  End Function
  ''' <summary>
  ''' The inverse of the Extract functions. For example, ("report.doc", 12, eChange) gives
  ''' "report.doc~0012C.~~A". An empty name throws, and an unmapped type gives no letter. Only
  ''' versions up to 9999 fit the four digits that the parsers read.
  ''' </summary>
  Friend Function ArchiveBuildName(ByVal FileName As String, ByVal Version As Integer, ByVal ArchiveCode As ArchInternalTypes) As String
    Dim ArchName As String, CodeLetter As String = ""
    If Len(FileName) = 0 Then Throw New ApplicationException(MELRADEXMsgManager4.MELRADEX_Msg(6664))
    Select Case ArchiveCode
      Case ArchInternalTypes.eFailure
        CodeLetter = "F"
      Case ArchInternalTypes.eAddDel
        CodeLetter = "A"
      Case ArchInternalTypes.eDelete
        CodeLetter = "D"
      Case ArchInternalTypes.eChange
        CodeLetter = "C"
      Case ArchInternalTypes.eBefore
        CodeLetter = "B"
      Case ArchInternalTypes.eRestore
        CodeLetter = "R"
      Case ArchInternalTypes.ePreDelete
        CodeLetter = "P"
    End Select
    ArchName = FileName & "~" & Version.ToString("0000") & CodeLetter & ".~~A"
    Return ArchName
  End Function
  ''' <summary>
  ''' Wraps from 9999, or any higher value, to 1, so the four-digit format of ArchiveBuildName
  ''' holds.
  ''' </summary>
  Friend Function ArchiveNextVersNbr(ByRef CurrVersNbr As Integer) As Integer
    If CurrVersNbr >= 9999 Then Return 1 Else Return CurrVersNbr + 1
  End Function
  ''' <summary>
  ''' Polled to decide whether the run should stop. The code relies on SyncStsTypes being ordered so
  ''' that larger values lie further into cancellation. It returns True when the status is at or
  ''' past StatusToTest. Commands and the cancel or interval work run only when it is called on the
  ''' thread recorded in MainThreadId.
  ''' </summary>
  Friend Function IsJobCanceling(Optional ByVal StatusToTest As SyncStsTypes = SyncStsTypes.StatusCanceling) As Boolean
    Dim JoiningCanceling As Boolean = False
    Dim IsMainThread As Boolean = (MainThreadId = Thread.CurrentThread.ManagedThreadId)
    If cMELRADEX.MELRADEX_TerminateProgram Then
      If cSyncCommon.SyncStatus <> SyncStsTypes.StatusAborted Then
        cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
      End If
    End If
    ' While a loss of the local agent is outstanding, a restored file I/O and status connection
    ' clears it. Otherwise, after 10 minutes the status becomes aborted and the loss is logged.
    If g_LastLocalAgentConnectionLoss <> #1/1/1900# Then
      With ServiceSet.LocalServiceItem
        If .FileIOConnected AndAlso .StatusConnected Then
          g_LastLocalAgentConnectionLoss = #1/1/1900#
        ElseIf (DateTime.UtcNow - g_LastLocalAgentConnectionLoss).TotalMinutes > 10 Then
          cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
          cMELRADEX.MELRADEX_ErrClear()
          cSyncCommon.LogEvent(EventSeverity.ErrorWithoutWarning, EventCategory.MELRADEXServices,
            MELRADEXMsgManager4.MELRADEX_Msg(6665),,,,,,,,, False)
        End If
      End With
    End If
    ' A job package never stays in the softer canceling state: any status at or past
    ' StatusCanceling is raised to StatusAborted.
    If (Not cSyncCommon.SyncStatus < SyncStsTypes.StatusCanceling) AndAlso (SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.JobPackage) Then
      cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
    End If
    ' Queued user commands run here, on the main thread only and only before abort. This is where
    ' a CancelJob command changes SyncStatus before the test below.
    If cSyncCommon.SyncStatus < SyncStsTypes.StatusAborted Then If IsMainThread Then ExecuteCommands()
    If cSyncCommon.SyncStatus >= StatusToTest Then
      JoiningCanceling = True
      If IsMainThread Then cSyncWatch.CancelJob(cSyncCommon.SyncStatus)
    End If
    ' The interval rescan runs only when nothing is canceling, so a cancel is not followed by new
    ' interval work.
    If NeedIntervalCheck AndAlso Not JoiningCanceling Then If IsMainThread Then cSyncWatch.ScanMonitorIntervals(True)
    Return JoiningCanceling
  End Function
  ''' <summary>
  ''' Runs every queued command in arrival order. It first works out the requester's permissions,
  ''' then dispatches on CommandType. Refusals and exceptions are stored in ExData, and each
  ''' command, successful or not, is reported back through StatusSendCommandCompletion.
  ''' </summary>
  Private Sub ExecuteCommands()
    Do
      Dim Item As CommandWrapper = NextCommandQueueItem()
      If Item Is Nothing Then Exit Do
      With Item.Command
        ' Clears any earlier result so that ExData shows only the outcome of this run.
        .ExData = Nothing
        ' In the WebApp product category, a request from this machine or from the server log
        ' agent's machine gets all permissions. Every other request gets the permissions that
        ' cProgress grants to the requester's groups.
        If cMELRADEX.ProductCategory = ProductCategories.WebApp Then
          If String.Equals(.RequestorMachine, MachineName.LocalMachine.ComputerName, StringComparison.InvariantCultureIgnoreCase) _
              OrElse (cSyncCommon.ServerLogAgent IsNot Nothing AndAlso String.Equals(.RequestorMachine, cSyncCommon.ServerLogAgent.ComServerNameUpper, StringComparison.InvariantCultureIgnoreCase)) Then
            .PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.AllPermissions
          Else
            .PermissionsGranted = cProgress.PermissionsGranted(.RequestorGroups)
          End If
        Else
          .PermissionsGranted = cProgress.PermissionsGranted(.RequestorGroups)
        End If
        Try
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("ExecuteCommands: " + .ToString, True)
          Select Case .CommandType
            ' RelationId 0 aborts the whole run. A specific RelationId only moves to
            ' StatusCanceling when it is the job in CurJobItem; otherwise the request is refused
            ' with an informational ExData.
            Case CommandRequest.CommandTypes.CancelJob
              If (.PermissionsGranted And MELRADEXEnums.PermissionGrantedFlags.AbortJob) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("User lacks permissions to cancel Job Package. ", True)
                .ExData = New MELRADEXExceptionData(1010, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4717), SyncObjTypeName) & MELRADEXMsgManager4.MELRADEX_Msg(4718), EventSeverity.ErrorWithoutWarning, EventCategory.SyncSecurity)
                Exit Select
              End If
              If cProgress.WaitingForPreview Then cProgress.WaitingForPreview = False
              ' The change journals are checkpointed before the status changes, with the flag set
              ' only when the run is already in error.
              cSyncWatch.CheckpointChangeJournals(cSyncCommon.SyncStatus = SyncStsTypes.StatusError)
              CanceledBy = String.Format(MELRADEXMsgManager4.MELRADEX_Msg(2046), .RequestorUserId, .RequestorMachine)
              CanceledFrom = ""
              CancelFlags = .Flags
              If .RelationId = 0 Then
                cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
              Else
                If CurJobItem Is Nothing OrElse CurJobItem.Id <> .RelationId Then
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Ignoring request to cancel RelationId={0} because that Job is not busy. ", .RelationId), True)
                  .ExData = New MELRADEXExceptionData(1010, MELRADEXMsgManager4.MELRADEX_Msg(4719) & MELRADEXMsgManager4.MELRADEX_Msg(4718), EventSeverity.InfoLowImportance, EventCategory.ProgramIds)
                  Exit Select
                End If
                cSyncCommon.SyncStatus = SyncStsTypes.StatusCanceling
              End If
            Case CommandRequest.CommandTypes.ServerCommand_FilePreviewSyncOK
              ' The preview is accepted: a dry run's wait for its preview ends, and the run from it goes on.
              cProgress.WaitingForPreview = False
            ' Computes the rights for this schedule with the SyncObjSecurity helper. If the run
            ' aborts first, only ViewJobs is granted.
            Case CommandRequest.CommandTypes.EffectiveRightsReady
              Dim SyncObjSecurity As New SyncObjSecurity(cMELRADEX, cSyncCommon)
              Dim UserGroups As String = SyncObjSecurity.GetUserGroups
              Dim WaitUntil As Date = DateTime.UtcNow.AddSeconds(30)
              ' Polls every 250 ms for at most 30 seconds. It stops early when the rights counter
              ' goes above 0 or the run aborts.
              Do Until DateTime.UtcNow >= WaitUntil OrElse cSyncCommon.SyncStatus >= SyncStsTypes.StatusAborted _
                  OrElse System.Threading.Interlocked.Add(g_EffectiveRightsReady, 0) > 0
                cMELRADEX.MELRADEX_Sleep(250)
              Loop
              If cSyncCommon.SyncStatus >= SyncStsTypes.StatusAborted Then
                .PermissionsGranted = MELRADEXEnums.PermissionGrantedFlags.ViewJobs
              Else
                .PermissionsGranted = SyncObjSecurity.EffectiveRights(DesktopFolderId, cSyncCommon.ScheduleId, 0, cSyncDBAccess.Tables.Security, SecurityInherited, UserGroups)
              End If
              SyncObjSecurity = Nothing
            ' Queues a user-requested rescan for one job, or for every job when RelationId is 0.
            ' It checks abort before each job, then writes the queue table once after the loop.
            Case CommandRequest.CommandTypes.CheckScanOnJob
              If (.PermissionsGranted And MELRADEXEnums.PermissionGrantedFlags.RescanFiles) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("User lacks permissions to rescan files. ", True)
                .ExData = New MELRADEXExceptionData(1010, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4720), SyncObjTypeName) & MELRADEXMsgManager4.MELRADEX_Msg(4721), EventSeverity.ErrorWithoutWarning, EventCategory.SyncSecurity)
                Exit Select
              End If
              For JobIdx = 1 To JobSet.Count
                If JobSet.Item(JobIdx, False) IsNot Nothing AndAlso cSyncCommon.SyncStatus < SyncStsTypes.StatusAborted Then
                  If .RelationId = 0 OrElse (JobSet.Item(JobIdx, False).Id = .RelationId AndAlso cSyncCommon.SyncStatus < SyncStsTypes.StatusAborted) Then
                    Dim QueueTime As Date = ProcessTime_RootScan
                    Dim Subfolder = .CommandText
                    If Len(Subfolder) = 0 Then Subfolder = "\"
                    Dim FileName As String
                    ' CommandText is split into folder and file. "\Docs\" scans the whole folder
                    ' with "*", while "\Docs\a.txt" becomes folder "\Docs\" and file "a.txt". An
                    ' empty text means the root, "\".
                    If Subfolder.EndsWith("\") Then
                      FileName = "*"
                    Else
                      FileName = cMELRADEX.MELRADEX_GetFileFromPath(Subfolder)
                      Subfolder = cMELRADEX.MELRADEX_GetDirFromPath(Subfolder, True)
                    End If
                    Subfolder = ValidateSubfolder(Subfolder)
                    ' Uses ProcessTime_RootScan as the queue time and a zero FRN, and marks the
                    ' request as a subfolder-focused, user-requested action.
                    Dim NewRequest As FileTaskRequest = cSyncWatch.CreateJrnlWorkItem(JobSet.Item(JobIdx, False), 1, Subfolder, FileName, False, QueueTime, DateTime.UtcNow, 0, EventCategory.ProgramIds, New FRN() With {.FRN1 = 0, .FRN2 = 0}, 0, Guid.NewGuid, False,, FileTaskRequest.RequestFlags.FocusIsSubfolder Or FileTaskRequest.RequestFlags.UserRequestedAction)
                    cSyncWatch.QueueRequestToDBQueue(NewRequest, EventCategory.ProgramIds)
                  End If
                End If
              Next JobIdx
              cSyncWatch.WriteQueueTableItems()
            ' Schedules backup thinning to run now for the node named by FileName, or for the root
            ' when it is empty, and wakes the job's thinning thread. Jobs without clsThinBackups
            ' are skipped.
            Case CommandRequest.CommandTypes.CheckTimeThinning
              If (.PermissionsGranted And MELRADEXEnums.PermissionGrantedFlags.RescanFiles) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("User lacks permissions to rescan files. ", True)
                .ExData = New MELRADEXExceptionData(1010, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4720), SyncObjTypeName) & MELRADEXMsgManager4.MELRADEX_Msg(4721), EventSeverity.ErrorWithoutWarning, EventCategory.SyncSecurity)
                Exit Select
              End If
              For JobIdx = 1 To JobSet.Count
                Dim JobItem = JobSet.Item(JobIdx, False)
                If JobItem IsNot Nothing AndAlso cSyncCommon.SyncStatus < SyncStsTypes.StatusAborted AndAlso
                                                 JobItem.Roots.clsThinBackups IsNot Nothing Then
                  If .RelationId = 0 OrElse (JobItem.Id = .RelationId AndAlso cSyncCommon.SyncStatus < SyncStsTypes.StatusAborted) Then
                    Dim Subfolder = .FileName
                    If Len(Subfolder) = 0 Then Subfolder = "\"
                    Dim chosenNode As NodeItem = JobItem.RootNode
                    ' Walks the path one folder at a time. Each missing folder is added as a new
                    ' subnode, so a path that is not yet known still gets a node.
                    If Subfolder <> "\" Then
                      Dim focusText As String = Subfolder.Substring(1)
                      Dim directories() As String = Split(focusText, "\")
                      For Each directoryName In directories
                        Dim foundNode As NodeItem = chosenNode.FindSubNode(directoryName)
                        If foundNode Is Nothing Then chosenNode = chosenNode.AddSubfolder(directoryName) Else chosenNode = foundNode
                      Next
                    End If
                    Dim verifyPlaced As Boolean = chosenNode(True)
                    chosenNode.SetNextBackupThin(DateTime.UtcNow, , True)
                    JobItem.Roots.clsThinBackups.WakeBackupThread()
                  End If
                End If
              Next JobIdx
            ' Tracing is guarded by the RescanFiles permission, just like the scan, browse,
            ' version and lock commands.
            Case CommandRequest.CommandTypes.SetTrace
              If (.PermissionsGranted And MELRADEXEnums.PermissionGrantedFlags.RescanFiles) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("User lacks permissions to alter tracing. ", True)
                .ExData = New MELRADEXExceptionData(1010, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4722), SyncObjTypeName) & MELRADEXMsgManager4.MELRADEX_Msg(4721), EventSeverity.ErrorWithoutWarning, EventCategory.SyncSecurity)
                Exit Select
              End If
              ProcessTraceRequest(Item.Command)
            Case CommandRequest.CommandTypes.AlertsQuery
              cSyncCommon.cAlertMessage.GetAlertStatistics(cSyncCommon.ScheduleId, cSyncCommon.SchedLastStarted)
            Case CommandRequest.CommandTypes.BrowseFolderContent
              ' Requests are refused when ProgramType is not 6 or the RescanFiles permission is
              ' missing.
              If .ProgramType <> 6 OrElse (.PermissionsGranted And MELRADEXEnums.PermissionGrantedFlags.RescanFiles) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("User lacks permissions to browse folders. ", True)
                .ExData = New MELRADEXExceptionData(1010, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4723), SyncObjTypeName) & MELRADEXMsgManager4.MELRADEX_Msg(4721), EventSeverity.ErrorWithoutWarning, EventCategory.SyncSecurity)
                Exit Select
              End If
              ProcessBrowseRequest(Item.Command)
            Case CommandRequest.CommandTypes.QueryJrnlActnVersions
              If .ProgramType <> 6 OrElse (.PermissionsGranted And MELRADEXEnums.PermissionGrantedFlags.RescanFiles) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("User lacks permissions to query archive versions. ", True)
                .ExData = New MELRADEXExceptionData(1010, String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4724), SyncObjTypeName) & MELRADEXMsgManager4.MELRADEX_Msg(4721), EventSeverity.ErrorWithoutWarning, EventCategory.SyncSecurity)
                Exit Select
              End If
              ProcessVersionsRequest(Item.Command)
            ' When there is no locking controller the command does nothing, and no permission
            ' check or error is recorded.
            Case CommandRequest.CommandTypes.ReleaseLocks
              If g_LockingController Is Nothing Then Exit Select
              If (.PermissionsGranted And MELRADEXEnums.PermissionGrantedFlags.RescanFiles) = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("User lacks permissions to release locks. ", True)
                .ExData = New MELRADEXExceptionData(1010, MELRADEXMsgManager4.MELRADEX_Msg(6133) & MELRADEXMsgManager4.MELRADEX_Msg(4721), EventSeverity.ErrorWithoutWarning, EventCategory.SyncSecurity)
                Exit Select
              End If
              g_LockingController.ReleaseLockById(.LockId)
            ' These two types are only completed. Any type not listed here throws, which the Catch
            ' below turns into ExData.
            Case CommandRequest.CommandTypes.CheckMonitorIntervals, CommandRequest.CommandTypes.Disconnected
              'handled automatically. No action needed.
            Case Else
              Throw New ApplicationException("Unexpected command received. ")
          End Select
        Catch ex As Exception
          .ExData = New MELRADEXExceptionData(ex)
        End Try
      End With
      ' A failure to report completion is only attached as an error, and the loop goes on with the
      ' next command.
      Try
        Item.ComServiceItem.StatusSendCommandCompletion(Item.Command)
      Catch ex As Exception
        MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
      End Try
    Loop
  End Sub
  ''' <summary>
  ''' Applies a trace request to ServiceSet and the log. The file I/O and journal bits are added to
  ''' LogDetailLevel unless the request is Stop, the locking-driver bit only switches that trace on,
  ''' and the log's DetailLevel is then synced from ServiceSet. Log start, stop or cycle is acted on
  ''' only when DeferStartStop is set.
  ''' </summary>
  Private Sub ProcessTraceRequest(ByVal Command As CommandRequest)
    Dim ProcEnter As Integer
    Try
      ProcEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.ProcessTraceRequest")
      With Command.RequestTrace
        If (.LogDetailLevel And MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TurnOnFileIO) <> 0 Then
          If .RequestType <> RequestTrace.RequestTypes.Stop Then
            ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or .LogDetailLevel
          End If
          ServiceSet.TraceIOJob = .RequestType
        End If
        ' ElseIf: a request carrying the locking-driver bit skips the journal-logging branch, even
        ' if both bits are set.
        If (.LogDetailLevel And MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TurnOnLockingDriver) <> 0 Then
          ServiceSet.TraceLockDriver = True
        ElseIf (.LogDetailLevel And MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.JrnlIOLogging) <> 0 Then
          If .RequestType <> RequestTrace.RequestTypes.Stop Then
            ServiceSet.LogDetailLevel = ServiceSet.LogDetailLevel Or .LogDetailLevel
          End If
          ServiceSet.TraceJrnlJob = .RequestType
        End If
        cMELRADEX.cMELRADEXLog.DetailLevel = ServiceSet.LogDetailLevel
        ' StartProgOnly passes 1000 as a third LogStart argument, which StartDefault does not.
        ' CycleLogFile restarts the log only if it is already open.
        If (.LogDetailLevel And MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.DeferStartStop) <> 0 Then
          If .RequestType = RequestTrace.RequestTypes.StartDefault Then
            cMELRADEX.cMELRADEXLog.LogStart(True, True)
            If (.LogDetailLevel And MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TurnOnMemoryStats) <> 0 Then cMELRADEX.cMELRADEXLog.MemoryStatsStart()
          ElseIf .RequestType = RequestTrace.RequestTypes.StartProgOnly Then
            cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
            If (.LogDetailLevel And MELRADEXEnumLib.MELRADEXEnums.LogDetailLevels.TurnOnMemoryStats) <> 0 Then cMELRADEX.cMELRADEXLog.MemoryStatsStart()
          ElseIf .RequestType = RequestTrace.RequestTypes.Stop Then
            cMELRADEX.cMELRADEXLog.LogStop()
            cMELRADEX.cMELRADEXLog.MemoryStatsStop()
          ElseIf .RequestType = RequestTrace.RequestTypes.CycleLogFile Then
            If cMELRADEX.cMELRADEXLog.LogIsOpen Then
              cMELRADEX.cMELRADEXLog.LogStop()
              cMELRADEX.cMELRADEXLog.LogStart(True, True)
            End If
          End If
        End If
      End With
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(ProcEnter)
    End Try
  End Sub

  ''' <summary>
  ''' Makes the requested job current, moves it to the requested subfolder, and returns the folder
  ''' listing in Command.FileVerisons. If FindRelIndexFromId does not resolve to a job, CurJobItem
  ''' becomes Nothing and the next call throws, which is attached and rethrown.
  ''' </summary>
  Private Sub ProcessBrowseRequest(ByVal Command As CommandRequest)
    Dim ProcEnter As Integer
    Try
      ProcEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.ProcessBrowseRequest")
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Command.ToString, True)
      CurJobItem = JobSet.Item(JobSet.FindRelIndexFromId(Command.RelationId), False)
      CurJobItem.StartNewSubfolder(Command.FileName)
      cProgress.StartInitTask(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4725), CurJobItem.SubDir))
      Command.FileVerisons = CurJobItem.CurrentNodeItem.BrowseFolderContents(Command).ToArray
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      ' The ready status is restored unless the caller asked to keep it not ready, and this runs
      ' on failure too.
      If (Command.Flags And CommandRequest.CommandFlags.KeepStatusNotReady) = 0 Then
        cProgress.StartInitTask(MELRADEXMsgManager4.MELRADEX_Msg(4726), True)
      End If
      cMELRADEX.MELRADEX_RoutinePop(ProcEnter)
    End Try
  End Sub
  ''' <summary>
  ''' Same flow as ProcessBrowseRequest, but the folder is taken from FileName. A name with a
  ''' backslash uses its directory part, and a bare name uses the root "\".
  ''' </summary>
  Private Sub ProcessVersionsRequest(ByVal Command As CommandRequest)
    Dim ProcEnter As Integer
    Try
      ProcEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.ProcessVersionsRequest")
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Command.ToString, True)
      CurJobItem = JobSet.Item(JobSet.FindRelIndexFromId(Command.RelationId), False)
      If Command.FileName.Contains("\") Then
        CurJobItem.StartNewSubfolder(cMELRADEX.MELRADEX_GetDirFromPath(Command.FileName, True))
      Else
        CurJobItem.StartNewSubfolder("\")
      End If
      cProgress.StartInitTask(String.Format("Loading archive versions for Job={0}, Path={1}", CurJobItem.Name, Command.FileName))
      Command.FileVerisons = CurJobItem.CurrentNodeItem.BrowseFolderContents(Command).ToArray
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      If (Command.Flags And CommandRequest.CommandFlags.KeepStatusNotReady) = 0 Then
        cProgress.StartInitTask(MELRADEXMsgManager4.MELRADEX_Msg(4726), True)
      End If
      cMELRADEX.MELRADEX_RoutinePop(ProcEnter)
    End Try
  End Sub
  ''' <summary>
  ''' Opens the database and binds every data adapter to the current connection, SQL or OLE DB, all
  ''' while holding LockTables. It initialises the adapters once per process, through the static
  ''' TableSetup, and then refills the configuration tables. Errors are reported, not rethrown, so
  ''' callers get no exception.
  ''' </summary>
  Friend Sub LoadDBTables()
    Static TableSetup As Boolean
    Dim i As Integer
    Dim iEnter As Integer
    Try
      iEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.LoadDBTables")
      ' The Return and Throw paths below still reach Finally, which releases this mutex.
      cSyncCommon.LockTables.WaitOne()
      If Not cSyncDBAccess.AllowDBUse Then
        cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
        Return
      End If
      Try
        ' A failed open turns off all further database use before the exception moves to the outer
        ' handler.
        cAdoNet.OpenDatabase("", False, True)
      Catch exOpen As Exception
        cSyncDBAccess.AllowDBUse = False
        Throw
      End Try

      cSyncDBAccess.daSQLSchedules = Hidden.FdaSQLSchedules
      cSyncDBAccess.daSQLRelationRoots = Hidden.FdaSQLRelationRoots
      cSyncDBAccess.daSQLQueue = Hidden.FdaSQLQueue
      cSyncDBAccess.daSQLNodes = Hidden.FdaSQLNodes
      cSyncDBAccess.daSQLFileActions = Hidden.FdaSQLFileActions
      cSyncDBAccess.daSQLFileHistory = Hidden.FdaSQLFileHistory
      cSyncDBAccess.daSQLMELRADEX_Control = Hidden.FdaSQLMELRADEX_Control

      ' Connections are reassigned only when the RelationRoots update command does not already use
      ' the current connection, so a reopened connection rebinds all adapters in one pass.
      If cAdoNet.IsSqlServer Then
        cSyncDBAccess.Tables.Queue.Columns("QItemSubPath").MaxLength = 400
        If Not Object.Equals(cSyncDBAccess.daSQLRelationRoots.UpdateCommand.Connection, cAdoNet.SQLDBConnection) Then
          cSyncDBAccess.daSQLSchedules.SelectCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLSchedules.UpdateCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLSchedules.InsertCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLSchedules.DeleteCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLRelationRoots.SelectCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLRelationRoots.UpdateCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLRelationRoots.InsertCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLRelationRoots.DeleteCommand.Connection = cAdoNet.SQLDBConnection
          With cSyncDBAccess.daSQLQueue
            .SelectCommand.Connection = cAdoNet.SQLDBConnection
            .UpdateCommand.Connection = cAdoNet.SQLDBConnection
            .InsertCommand.Connection = cAdoNet.SQLDBConnection
            .DeleteCommand.Connection = cAdoNet.SQLDBConnection
          End With
          With cSyncDBAccess.daSQLNodes
            .SelectCommand.Connection = cAdoNet.SQLDBConnection
            .UpdateCommand.Connection = cAdoNet.SQLDBConnection
            .InsertCommand.Connection = cAdoNet.SQLDBConnection
            .DeleteCommand.Connection = cAdoNet.SQLDBConnection
          End With
          With cSyncDBAccess.daSQLFileActions
            .SelectCommand.Connection = cAdoNet.SQLDBConnection
            .UpdateCommand.Connection = cAdoNet.SQLDBConnection
            .InsertCommand.Connection = cAdoNet.SQLDBConnection
            .DeleteCommand.Connection = cAdoNet.SQLDBConnection
          End With
          With cSyncDBAccess.daSQLFileHistory
            .SelectCommand.Connection = cAdoNet.SQLDBConnection
            .UpdateCommand.Connection = cAdoNet.SQLDBConnection
            .InsertCommand.Connection = cAdoNet.SQLDBConnection
            .DeleteCommand.Connection = cAdoNet.SQLDBConnection
          End With
          cSyncDBAccess.daSQLMELRADEX_Control.SelectCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLMELRADEX_Control.UpdateCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLMELRADEX_Control.InsertCommand.Connection = cAdoNet.SQLDBConnection
          cSyncDBAccess.daSQLMELRADEX_Control.DeleteCommand.Connection = cAdoNet.SQLDBConnection
        End If
      Else
        ' The OLE DB adapters are built only once, by converting each SQL command. RelationRoots
        ' serves as the marker that they already exist.
        If cSyncDBAccess.daOleRelationRoots Is Nothing Then
          With cSyncDBAccess
            .daOleSchedules = New OleDbDataAdapter
            cAdoNet.OleCmdFromSQLCmd(.daOleSchedules.SelectCommand, .daSQLSchedules.SelectCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleSchedules.UpdateCommand, .daSQLSchedules.UpdateCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleSchedules.InsertCommand, .daSQLSchedules.InsertCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleSchedules.DeleteCommand, .daSQLSchedules.DeleteCommand)

            .daOleRelationRoots = New OleDbDataAdapter
            cAdoNet.OleCmdFromSQLCmd(.daOleRelationRoots.SelectCommand, .daSQLRelationRoots.SelectCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleRelationRoots.UpdateCommand, .daSQLRelationRoots.UpdateCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleRelationRoots.InsertCommand, .daSQLRelationRoots.InsertCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleRelationRoots.DeleteCommand, .daSQLRelationRoots.DeleteCommand)
            ' Wraps the column name Compression in brackets in the select and update texts, unless
            ' brackets are already there.
            If Not .daOleRelationRoots.SelectCommand.CommandText.Contains("[Compression]") Then
              .daOleRelationRoots.SelectCommand.CommandText = Replace(.daOleRelationRoots.SelectCommand.CommandText, "Compression", "[Compression]")
            End If
            If Not .daOleRelationRoots.UpdateCommand.CommandText.Contains("[Compression]") Then
              .daOleRelationRoots.UpdateCommand.CommandText = Replace(.daOleRelationRoots.UpdateCommand.CommandText, "Compression", "[Compression]")
            End If

            .daOleQueue = New OleDbDataAdapter()
            cAdoNet.OleCmdFromSQLCmd(.daOleQueue.SelectCommand, .daSQLQueue.SelectCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleQueue.UpdateCommand, .daSQLQueue.UpdateCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleQueue.InsertCommand, .daSQLQueue.InsertCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleQueue.DeleteCommand, .daSQLQueue.DeleteCommand)

            .daOleNodes = New OleDbDataAdapter()
            cAdoNet.OleCmdFromSQLCmd(.daOleNodes.SelectCommand, .daSQLNodes.SelectCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleNodes.UpdateCommand, .daSQLNodes.UpdateCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleNodes.InsertCommand, .daSQLNodes.InsertCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleNodes.DeleteCommand, .daSQLNodes.DeleteCommand)

            .daOleFileActions = New OleDbDataAdapter()
            cAdoNet.OleCmdFromSQLCmd(.daOleFileActions.SelectCommand, .daSQLFileActions.SelectCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleFileActions.UpdateCommand, .daSQLFileActions.UpdateCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleFileActions.InsertCommand, .daSQLFileActions.InsertCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleFileActions.DeleteCommand, .daSQLFileActions.DeleteCommand)

            .daOleFileHistory = New OleDbDataAdapter()
            cAdoNet.OleCmdFromSQLCmd(.daOleFileHistory.SelectCommand, .daSQLFileHistory.SelectCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleFileHistory.UpdateCommand, .daSQLFileHistory.UpdateCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleFileHistory.InsertCommand, .daSQLFileHistory.InsertCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleFileHistory.DeleteCommand, .daSQLFileHistory.DeleteCommand)

            .daOleMELRADEX_Control = New OleDbDataAdapter()
            cAdoNet.OleCmdFromSQLCmd(.daOleMELRADEX_Control.SelectCommand, .daSQLMELRADEX_Control.SelectCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleMELRADEX_Control.UpdateCommand, .daSQLMELRADEX_Control.UpdateCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleMELRADEX_Control.InsertCommand, .daSQLMELRADEX_Control.InsertCommand)
            cAdoNet.OleCmdFromSQLCmd(.daOleMELRADEX_Control.DeleteCommand, .daSQLMELRADEX_Control.DeleteCommand)
          End With
        End If

        If Not Object.Equals(cSyncDBAccess.daOleRelationRoots.UpdateCommand.Connection, cAdoNet.OleDBConnection) Then
          cSyncDBAccess.daOleSchedules.SelectCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleSchedules.UpdateCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleSchedules.InsertCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleSchedules.DeleteCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleRelationRoots.SelectCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleRelationRoots.UpdateCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleRelationRoots.InsertCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleRelationRoots.DeleteCommand.Connection = cAdoNet.OleDBConnection
          With cSyncDBAccess.daOleQueue
            .SelectCommand.Connection = cAdoNet.OleDBConnection
            .UpdateCommand.Connection = cAdoNet.OleDBConnection
            .InsertCommand.Connection = cAdoNet.OleDBConnection
            .DeleteCommand.Connection = cAdoNet.OleDBConnection
          End With
          With cSyncDBAccess.daOleNodes
            .SelectCommand.Connection = cAdoNet.OleDBConnection
            .UpdateCommand.Connection = cAdoNet.OleDBConnection
            .InsertCommand.Connection = cAdoNet.OleDBConnection
            .DeleteCommand.Connection = cAdoNet.OleDBConnection
          End With
          With cSyncDBAccess.daOleFileActions
            .SelectCommand.Connection = cAdoNet.OleDBConnection
            .UpdateCommand.Connection = cAdoNet.OleDBConnection
            .InsertCommand.Connection = cAdoNet.OleDBConnection
            .DeleteCommand.Connection = cAdoNet.OleDBConnection
          End With
          With cSyncDBAccess.daOleFileHistory
            .SelectCommand.Connection = cAdoNet.OleDBConnection
            .UpdateCommand.Connection = cAdoNet.OleDBConnection
            .InsertCommand.Connection = cAdoNet.OleDBConnection
            .DeleteCommand.Connection = cAdoNet.OleDBConnection
          End With
          cSyncDBAccess.daOleMELRADEX_Control.SelectCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleMELRADEX_Control.UpdateCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleMELRADEX_Control.InsertCommand.Connection = cAdoNet.OleDBConnection
          cSyncDBAccess.daOleMELRADEX_Control.DeleteCommand.Connection = cAdoNet.OleDBConnection
        End If
      End If

      ' Static flag, so DataAdapterInit runs once per process while the fills below run on every
      ' call. The Preview table is limited to this schedule's rows.
      If Not TableSetup Then
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RootPaths, True)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.MonitorIntervals)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRules)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRulePaths)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AlertDefns)
        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobStatistics, True)

        cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Preview, True, , "Select * from Preview where ScheduleId=" & cSyncCommon.ScheduleId)

        TableSetup = True
      End If
      ' Constraints are off while tables fill one by one, so related rows can arrive in any order.
      cSyncDBAccess.Tables.EnforceConstraints = False
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.MELRADEX_Control)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.JobDefinitions)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Security)
      ' RootPaths is read sorted by RelationId and then RootNumber, so its rows arrive in root
      ' order.
      If cAdoNet.IsJet Then
        cSyncDBAccess.daOleRootPaths.SelectCommand.CommandText = "Select * From RootPaths Order By RelationId, RootNumber "
      Else
        cSyncDBAccess.daSQLRootPaths.SelectCommand.CommandText = "Select * From RootPaths Order By RelationId, RootNumber "
      End If
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RootPaths)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRules)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRulePaths)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.PriorityDefinitions)
      cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.AlertDefns)
      Return
    Catch ex As Exception
      Dim s As New StringBuilder
      If cSyncDBAccess.Tables.HasErrors Then
        For Each tab As DataTable In cSyncDBAccess.Tables.Tables
          If tab.HasErrors Then
            Dim rows As DataRow() = tab.GetErrors
            ' Collects at most the first four row errors (indexes 0 to 3) from each table that has
            ' them, to add to the report.
            For i = 0 To rows.GetLength(0) - 1
              If i > 3 Then Exit For
              s.Append(rows(i).RowError)
              s.Append(ControlChars.CrLf)
            Next i
          End If
        Next tab
      End If
      AssertDebugNotify(ex, s.ToString)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iEnter)
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' Writes pending FileActions and FileHistory changes, and about every 15 seconds drops from
  ''' memory the completed or idle rows that no work is using. Writes are deferred while few updates
  ''' are pending. ForceWrites saves now, and ForceHistPurge also forces the purge.
  ''' </summary>
  Friend Sub SaveHistoryTables(Optional ForceHistPurge As Boolean = False, Optional ForceWrites As Boolean = False, Optional ByVal CurrentFileId As Integer = 0)
    Static MaxDeferTime As Date = #1/1/1900#
    Static NextLogRetryCleanup As Date = #1/1/1900#
    Static NextPurgeFiles As Date = #1/1/1900#

    ' The early return needs no force flag, the purge not yet due, and either no pending updates
    ' or fewer than 1000 within the 30 seconds after the last save. For example, 500 pending
    ' updates 10 seconds after a save return here, while 1000 updates do not.
    If (Not ForceHistPurge AndAlso Not ForceWrites AndAlso
           (g_NumPendingUpdates = 0 OrElse (g_NumPendingUpdates < 1000 AndAlso (Date.UtcNow < MaxDeferTime)))) AndAlso
       Date.UtcNow < NextPurgeFiles Then
      If Date.UtcNow > NextLogRetryCleanup Then
        cSyncCommon.LogEvent(,,,,,,,,,,, True,,,,,, MFTEnums.AlertFilter_FilterTypes.None)
        NextLogRetryCleanup = Date.UtcNow.AddSeconds(10)
      End If
      Return
    End If
    ' Whenever a save proceeds for a forced write or a due purge, LogEvent is called with only its
    ' twelfth argument True and no alert filter, and the next call of that kind is pushed 10
    ' seconds out.
    If ForceWrites OrElse Date.UtcNow >= NextPurgeFiles Then
      cSyncCommon.LogEvent(,,,,,,,,,,, True,,,,,, MFTEnums.AlertFilter_FilterTypes.None)
      NextLogRetryCleanup = Date.UtcNow.AddSeconds(10)
    End If
    Dim iEnter As Integer
    Try
      iEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.SaveHistoryTables")
      cSyncCommon.LockTables.WaitOne()
      If Not cSyncDBAccess.AllowDBUse Then
        cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
        Return
      End If
      Try
        cAdoNet.OpenDatabase("", False, True)
      Catch exOpen As Exception
        cSyncDBAccess.AllowDBUse = False
        Throw
      End Try
      ' A transaction is used only when the FileActions adapter writes one row per batch.
      Dim TransactionOK As Boolean = cSyncDBAccess.daSQLFileActions.UpdateBatchSize = 1
      If TransactionOK Then cAdoNet.BeginTransaction()

      ' The caller's EnforceConstraints setting is saved and restored after the updates and purge.
      Dim lastEnforce As Boolean = cSyncDBAccess.Tables.EnforceConstraints

      cSyncDBAccess.Tables.EnforceConstraints = False
      Try
        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileActions)
      Catch ex As SqlException
        ' A duplicate-key failure on the FileActions key gets a readable message listing each
        ' failing file name, a hint when a name has "ß" or "ss", and the database collation when
        ' it can be read. Any other SQL error is rethrown unchanged.
        If ex.Message.Contains("PRIMARY KEY constraint 'PK_FileActions_Rel_NodeId_FileName'") Then
          Dim MELRADEXEx As New MELRADEXException(cMELRADEX, ex, 0,, EventSeverity.FailCommand, EventCategory.FrameworkDatabase)
          Dim Msg As New StringBuilder(512)
          For Each action As FileActionsRow In CType(CType(cSyncDBAccess.Tables.FileActions, DataTable).GetErrors, FileActionsRow())
            Msg.Append(MELRADEXMsgManager4.MELRADEX_Msg(6666))
            Msg.AppendFormat("Problem file={0}. ", action.FileName)
            If action.FileName.Contains("ß") OrElse action.FileName.Contains("ss") Then
              Msg.Append("You may have file names that differ only by the German ß character and 'ss', ")
              Msg.Append("which is not permitted. ")
            End If
            Msg.Append(ControlChars.CrLf)
          Next
          Dim Collation As Object = Nothing
          cAdoNet.ExecuteCmd("SELECT DATABASEPROPERTYEX(@DBName, 'Collation')", CommandType.Text, 600, New Object() {cAdoNet.SQLDBName}, New String() {"@DBName"}, Collation)
          If Collation IsNot Nothing Then
            Msg.AppendFormat("Your current database collating sequence is {0}. ", Collation)
            Msg.Append("We recommend Latin1_General_CI_AS_KS_WS or Latin1_General_100_CI_AS_KS_SC to avoid these errors. ")
            Msg.Append(ControlChars.CrLf)
          End If
          MELRADEXEx.AddMessagePrefix(Msg.ToString)
          Throw MELRADEXEx
        Else
          Throw
        End If
      End Try
      cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.FileHistory)

      ' A purge pass is due every 15 seconds. Each FileActions row in it is a removal candidate
      ' when there is no active node or the row is not flagged complete.
      If ForceHistPurge OrElse Date.UtcNow >= NextPurgeFiles Then
        NextPurgeFiles = Date.UtcNow.AddSeconds(15)
        Dim BusyFileIds As HashSet(Of Integer) = cQueueMgr.BusyFileIds
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Examining {0:n0} FileActions rows", cSyncDBAccess.Tables.FileActions.Rows.Count), True)
        Dim rowsRemoved As Integer
        ' Walks backwards so removing a row does not shift the indexes still to be visited.
        For rowidx = cSyncDBAccess.Tables.FileActions.Rows.Count - 1 To 0 Step -1
          Dim thisAction As FileActionsRow = cSyncDBAccess.Tables.FileActions.Item(rowidx)
          If g_ActiveNode Is Nothing OrElse (thisAction.Flags And ActionPath.FileHistoryFlags.ActionIsComplete) = 0 Then
            ' Rows for files that the queue manager reports busy, or for CurrentFileId, are kept.
            ' Rows on the active node are kept too, unless ProcessDirsOnly is set.
            If Not BusyFileIds.Contains(thisAction.FileId) AndAlso thisAction.FileId <> CurrentFileId Then
              If g_ActiveNode Is Nothing OrElse thisAction.NodeId <> g_ActiveNode(RecNoZeroOK:=True) OrElse ProcessDirsOnly Then
                Dim histRows() As FileHistoryRow = cSyncDBAccess.Tables.FileHistory.Select("RelationId=" & thisAction.RelationId.ToString &
                                                                             " and FileId=" & thisAction.FileId.ToString)
                For Each hist As FileHistoryRow In histRows
                  cSyncDBAccess.Tables.FileHistory.RemoveFileHistoryRow(hist)
                Next
                thisAction = Nothing
                cSyncDBAccess.Tables.FileActions.RemoveFileActionsRow(cSyncDBAccess.Tables.FileActions.Item(rowidx))
                rowsRemoved += 1
              End If
            End If
          End If
        Next
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(rowsRemoved & " FileActions rows removed from memory", True)
      End If

      cSyncDBAccess.Tables.EnforceConstraints = lastEnforce

      If TransactionOK Then cAdoNet.CommitTransaction()
      If ServerSet IsNot Nothing Then ServerSet.UpdateDatabase()
      ' A static timer that starts at the first Jet save. On Jet, every 10 minutes or more, the
      ' connection is closed so the next use reopens it.
      If cAdoNet.IsJet Then
        Static NextJetReset As Date = Date.UtcNow.AddMinutes(10)
        If Date.UtcNow >= NextJetReset Then
          cAdoNet.CloseDB(True)
          NextJetReset = Date.UtcNow.AddMinutes(10)
        End If
      End If
    Catch ex As DBConcurrencyException
      cMELRADEX.cMELRADEXLog.InsertMsg(ex.ToString, True)
      cAdoNet.CommitTransaction()
      cSyncCommon.LogEvent(EventSeverity.InformationAlert, EventCategory.GeneralIO,
                           MELRADEXMsgManager4.MELRADEX_Msg(2924) & ControlChars.CrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex))
      cSyncWatch.CancelJob(SyncStsTypes.StatusAborted)
    Catch ex As Exception
      Dim Msg As New StringBuilder
      Try
        If cSyncDBAccess.Tables.HasErrors Then
          For Each tab As DataTable In cSyncDBAccess.Tables.Tables
            If tab.HasErrors Then
              Dim rows As DataRow() = tab.GetErrors
              Dim idx As Integer
              For idx = 0 To rows.GetLength(0) - 1
                If idx > 3 Then Exit For
                Msg.Append(rows(idx).RowError)
                Msg.Append(ControlChars.CrLf)
              Next
              For Each dr As DataRow In rows
                dr.RejectChanges()
                dr.ClearErrors()
              Next
            End If
          Next tab
        End If
        cSyncDBAccess.Tables.RejectChanges()
        cAdoNet.CommitTransaction()
      Catch exHdlr As Exception
      End Try
      AssertDebugNotify(ex, Msg.ToString)
      If cSyncWatch IsNot Nothing Then cSyncWatch.CancelJob(SyncStsTypes.StatusAborted)
    Finally
      g_NumPendingUpdates = 0
      MaxDeferTime = DateTime.UtcNow.AddSeconds(30)
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("NumNodes={0:n0}, NumActiveFiles={1:n0}", NodeItem.NumNodes, NodeItem.NumActiveFiles), True)
      cMELRADEX.MELRADEX_RoutinePop(iEnter)
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Sub

  ''' <summary>
  ''' Gets the next value of a named control counter while holding LockTables. Each call is logged
  ''' with the item name and the new number.
  ''' </summary>
  Friend Function GetNewControlNum(ByVal ItemName As String, Optional ByVal Increment As Integer = 1) As Integer
    Dim NewId As Integer
    Try
      cSyncCommon.LockTables.WaitOne()
      NewId = cSyncDBAccess.ControlNumIncrement(ItemName, Increment)
      cMELRADEX.cMELRADEXLog.InsertMsg("ItemName =" & ItemName & ", GetNewControlNum=" & NewId, True)
    Catch ex As Exception
      Throw
    Finally
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
    Return NewId
  End Function
  ''' <summary>
  ''' Returns 0 on SQL Server. On Jet, only the main thread increments the "Token" counter; other
  ''' threads get the last value issued, which is 0 before the first increment.
  ''' </summary>
  Friend Function GetNewTokenID() As Integer
    Static ControlNo_Token As Integer
    If cAdoNet.IsSqlServer Then Return 0
    If Thread.CurrentThread.ManagedThreadId <> g_MainThreadId Then Return ControlNo_Token
    Try
      cSyncCommon.LockTables.WaitOne()
      ControlNo_Token = cSyncDBAccess.ControlNumIncrement("Token")
    Catch ex As Exception
      Throw
    Finally
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
    Return ControlNo_Token
  End Function
  ''' <summary>
  ''' Deletes the FileActions row and each root's FileHistory row for the current file, then forces
  ''' a write. It returns True when the rows are gone or there was none, and False when it is
  ''' blocked or fails; errors are reported, not thrown.
  ''' </summary>
  Friend Function DeleteDBHistory(Optional ByVal Force As Boolean = False) As Boolean
    Dim iEnter As Integer
    Try
      iEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.DeleteDBHistory")
      cSyncCommon.LockTables.WaitOne()
      If ActnFileActionsRow Is Nothing Then Return True

      ' Without Force, history is kept when any root path is invalid.
      If CurJobItem.Roots.NumValidPaths <> CurJobItem.Roots.Count AndAlso Not Force Then
        cMELRADEX.cMELRADEXLog.InsertMsg("Cannot delete history for file because not all root paths are active. ", True)
        Exit Function
      End If

      If cQueueMgr.FileInUse(CurJobItem.CurrentNodeItem.NodeItemId, ActnFileActionsRow.FileName) Then
        cMELRADEX.cMELRADEXLog.InsertMsg("A VSS copy must be active and source has been deleted. History will not be deleted. ", True)
        Exit Function
      End If

      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting FileActions and FileHistory for FileId={0}, {1}", ActnFileActionsRow.FileId, CurJobItem.SubDir & ActnFileActionsRow.FileName), True)
      ' Reloads the rows for ActnFileName first, so the deletes below act on the rows that belong
      ' to the current node. VerifyHistory and SaveHistoryTables take LockTables again on this
      ' same thread, which a mutex allows, and each wait is matched by its own release.
      VerifyHistory()
      ActnFileActionsRow.Delete()
      ActnFileActionsRow = Nothing
      For RootIdx As Integer = 1 To CurJobItem.Roots.Count
        If Hist(RootIdx).FileHistoryRow IsNot Nothing Then
          Hist(RootIdx).FileHistoryRow.Delete()
          Hist(RootIdx).FileHistoryRow = Nothing
        End If
      Next RootIdx
      SaveHistoryTables(ForceHistPurge:=False, ForceWrites:=True)
      Return True
    Catch ex As Exception
      AssertDebugNotify(ex)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iEnter)
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Function
  ''' <summary>
  ''' Finds the current file's FileActions row and the FileHistory row of each root, and stores them
  ''' in ActnFileActionsRow and Hist. It searches memory first and loads from the database only when
  ''' the row is missing.
  ''' </summary>
  Friend Sub VerifyHistory()
    Dim PEnter As Integer
    Dim NumRows As Integer
    ' Returns without change when no verify is pending, there is no file name, or the active
    ' node's default property, with RecNoZeroOK, gives 0.
    If Not g_NeedHistoryVerify OrElse Len(ActnFileName) = 0 OrElse g_ActiveNode Is Nothing OrElse g_ActiveNode(RecNoZeroOK:=True) = 0 Then Return
    Try
      PEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.VerifyHistory")

      cSyncCommon.LockTables.WaitOne()
      ActnFileActionsRow = Nothing
      For RootIdx As Integer = 1 To CurJobItem.Roots.Count
        Hist(RootIdx).FileHistoryRow = Nothing
      Next
      ' Names are compared in memory with invariant upper-casing, so "A.TXT" finds a row stored as
      ' "a.txt".
      Dim FileUpper As String = ActnFileName.ToUpperInvariant
      Dim FileActionsRows = From c As FileActionsRow In cSyncDBAccess.Tables.FileActions
                            Where c.RelationId = CurJobItem.Id And c.NodeId = g_ActiveNode(RecNoZeroOK:=True) AndAlso
                              c.FileName.ToUpperInvariant = FileUpper
                            Select c
      ActnFileActionsRow = FileActionsRows.FirstOrDefault
      ' The database is queried by exact name with Jet's "?" or SQL Server's named parameters,
      ' appending to the in-memory table. When no row comes back, ActnFileActionsRow stays
      ' Nothing.
      If ActnFileActionsRow Is Nothing Then
        If cAdoNet.IsJet Then
          cAdoNet.FillDataTable("Select * from FileActions Where RelationId=? And NodeId=? and FileActions.FileName=?",,,,
           New Object() {CurJobItem.Id, g_ActiveNode(RecNoZeroOK:=True), ActnFileName},
           New String() {"@RelationId", "@NodeId", "@FileName"}, True, cSyncDBAccess.Tables.FileActions, NumRows)
        Else
          cAdoNet.FillDataTable("Select * from FileActions Where RelationId=@RelationId And NodeId=@NodeId and FileActions.FileName=@FileName",,,,
           New Object() {CurJobItem.Id, g_ActiveNode(RecNoZeroOK:=True), ActnFileName},
           New String() {"@RelationId", "@NodeId", "@FileName"}, True, cSyncDBAccess.Tables.FileActions, NumRows)
        End If
        If NumRows = 0 Then Return
        FileActionsRows = From c As FileActionsRow In cSyncDBAccess.Tables.FileActions
                          Where c.RelationId = CurJobItem.Id And c.NodeId = g_ActiveNode(RecNoZeroOK:=True) AndAlso
                          c.FileName.ToUpperInvariant = FileUpper
                          Select c
        ActnFileActionsRow = FileActionsRows.FirstOrDefault
        If ActnFileActionsRow Is Nothing Then Return
        If cAdoNet.IsJet Then
          cAdoNet.FillDataTable("Select FileHistory.* from FileHistory Where FileHistory.RelationId=? and FileHistory.FileId=? ",,,,
           New Object() {CurJobItem.Id, ActnFileActionsRow.FileId},
           New String() {"@RelationId", "@FileId"}, True, cSyncDBAccess.Tables.FileHistory)
        Else
          cAdoNet.FillDataTable("Select FileHistory.* from FileHistory Where FileHistory.RelationId=@RelationId and FileHistory.FileId=@FileId ",,,,
           New Object() {CurJobItem.Id, ActnFileActionsRow.FileId},
           New String() {"@RelationId", "@FileId"}, True, cSyncDBAccess.Tables.FileHistory)
        End If

      End If
      ' Each history row goes into the Hist slot that matches its RootNumber, so the slots follow
      ' the root order, not the order of the rows.
      Dim FHRows = cSyncDBAccess.Tables.FileHistory.Where(Function(h) h.RelationId = CurJobItem.Id And h.FileId = ActnFileActionsRow.FileId) _
                .Select(Function(h) h).ToList
      For Each HistRow As FileHistoryRow In FHRows
        Hist(CurJobItem.Roots.RootIndexFromRootNumber(HistRow.RootNumber)).FileHistoryRow = HistRow
      Next
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(PEnter)
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' Invalidates each root of the current job that has InvalidateRequested set, for example after
  ''' ProcessMonitorEvent receives an exception from that root.
  ''' </summary>
  Friend Sub CheckForInvalidPaths()
    Dim RootNum As Integer
    With CurJobItem
      For RootNum = 1 To .Roots.Count
        If .Roots.Item(RootNum).InvalidateRequested Then .InvalidatePath(RootNum)
      Next RootNum
    End With
  End Sub

  ''' <summary>
  ''' Merges the server set's event into one exception. It creates the exception when none came,
  ''' keeps the higher of the two severities, fills in a missing category, and appends the
  ''' description before logging under the current relation.
  ''' </summary>
  Private Sub ServerSet_ServerSet_LogEvent(ByVal EventSeverity As EventSeverity, ByVal EventCategory As EventCategory, ByVal EventDesc As String, ByVal FileName As String, ByVal ForceEntry As Boolean, ByVal AgentName As String, ByVal MELRADEXException As MELRADEXException) Handles ServerSet.ServerSet_LogEvent
    If MELRADEXException Is Nothing Then
      MELRADEXException = New MELRADEXException(cMELRADEX, MELRADEXException,, EventDesc, EventSeverity, EventCategory)
    Else
      If MELRADEXException.EventSeverity < EventSeverity Then MELRADEXException.EventSeverity = EventSeverity
      If MELRADEXException.EventCategory = 0 Then MELRADEXException.EventCategory = EventCategory
      If Len(EventDesc) > 0 Then MELRADEXException.AddMessage(EventDesc)
    End If
    cSyncCommon.LogEvent(MELRADEXException, AgentName, FileName, ForceEntry,,, g_CurRelationId,,,, FileName)
  End Sub

  ''' <summary>
  ''' Uses MELRADEX_AssertNotify when cSyncCommon does not exist yet, such as during startup;
  ''' otherwise it uses cSyncCommon.DebugNotify.
  ''' </summary>
  Friend Sub AssertDebugNotify(Optional ByVal Exception As Exception = Nothing, Optional ByVal OptMsg As String = "", _
      Optional ByVal AgentName As String = "", Optional ByVal FileName As String = "", Optional ByVal CallErrAttach As Boolean = True, Optional OptIcon As MsgBoxStyle = MsgBoxStyle.OkOnly)
    If cSyncCommon Is Nothing Then MELRADEXMsgManager4.MELRADEX_AssertNotify(Exception, ,, OptIcon) Else cSyncCommon.DebugNotify(OptMsg, OptIcon, CallErrAttach, AgentName, FileName, Exception)
  End Sub

  ''' <summary>
  ''' Counts each logged event in the progress error totals by severity.
  ''' </summary>
  Private Sub cSyncCommon_EventLogged(ByVal EventSeverity As EventSeverity, ByVal EventCategory As EventCategory, ByVal CallingProgram As String) Handles cSyncCommon.EventLogged
    Dim aEnter As Integer
    Try
      aEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.cSyncCommon_EventLogged")
      If cProgress IsNot Nothing Then cProgress.IncrementErrors(EventSeverity)
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex,,, MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(aEnter)
    End Try
  End Sub
  ''' <summary>
  ''' Leaves a run that is already canceling alone. Otherwise it sets abort directly when there is
  ''' no SyncWatch, or cancels through SyncWatch.
  ''' </summary>
  Private Sub cSyncCommon_JobFailed(ByVal Sender As SyncCommon, ByVal Severity As EventSeverity) Handles cSyncCommon.JobFailed
    Dim Enter As Integer
    Try
      Enter = cMELRADEX.MELRADEX_RoutinePush("Globals.cSyncCommon_JobFailed")
      If cSyncCommon.SyncStatus >= SyncStsTypes.StatusCanceling Then
        'do nothing if already canceling
      ElseIf cSyncWatch Is Nothing Then
        cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
      Else
        cSyncWatch.CancelJob(SyncStsTypes.StatusAborted)
      End If
    Catch ex As Exception
      cMELRADEX.MELRADEX_ErrAttach(0,,,,,,,, ex)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Enter)
    End Try
  End Sub
  ''' <summary>
  ''' A reconnected service makes every invalid root on that service eligible for retry now. If any
  ''' root was waiting, the path is marked recovered and the service is asked for its full lock
  ''' list.
  ''' </summary>
  Private Sub ServiceSet_ConnectionEstablished(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem) Handles ServiceSet.ConnectionEstablished
    If JobSet Is Nothing OrElse cSyncWatch Is Nothing Then Exit Sub
    Dim Enter As Integer
    Try
      Enter = cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_ConnectionEstablished")
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("The connection established to {0}. ", ServiceItem.DisplayTraceName), True)
      Dim anyJobPath As Boolean
      For JobNum = 1 To JobSet.Count
        If JobSet.Item(JobNum, False) IsNot Nothing AndAlso JobSet.Item(JobNum, False).Roots IsNot Nothing Then
          For RootNum = 1 To JobSet.Item(JobNum, False).Roots.Count
            If JobSet.Item(JobNum, False).Roots.Item(RootNum) IsNot Nothing Then
              With JobSet.Item(JobNum, False).Roots.Item(RootNum)
                If Not .IsValid AndAlso .ComService Is ServiceItem Then
                  anyJobPath = True
                  .NextPathRetryTime = DateTime.UtcNow
                  cSyncWatch.TriggerPathRetry(JobSet.Item(JobNum, False).Roots.Item(RootNum))
                End If
              End With
            End If
          Next RootNum
        End If
      Next JobNum
      If anyJobPath Then 'some path necessary for one of our jobs was lost. Resync the lock state.
        ' Setting PendingLocksChanged wakes the locking controller so it requests the full lock
        ' list.
        SyncLock g_LockCommandQueue
          g_PathRecovered = True
          If g_LockingController IsNot Nothing Then
            ServiceItem.NeedFullLockList = True
            g_LockingController.PendingLocksChanged.Set()
          End If
        End SyncLock
      End If
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex,,, MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Enter)
    End Try
  End Sub
  ''' <summary>
  ''' Marks every root served by the lost service for invalidation and cancels its active requests.
  ''' Loss of the local status service is only recorded. The job list mutex is held throughout.
  ''' </summary>
  Private Sub ServiceSet_ConnectionLost(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, exMELRADEX As MELRADEXException, ServiceName As String) Handles ServiceSet.ConnectionLost
    If TerminateProg OrElse cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub 'we abort job anyway so skip this step
    If JobSet Is Nothing Then Exit Sub
    Dim Enter As Integer
    Try
      Enter = cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_ConnectionLost")
      JobSet.LockJobList.WaitOne()
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        If exMELRADEX IsNot Nothing Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection loss detected by {0} on {1}. ", ServiceName, ServiceItem.DisplayTraceName) + ControlChars.CrLf + exMELRADEX.ToString, True)
        Else
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Connection loss detected by {0} on {1}. ", ServiceName, ServiceItem.DisplayTraceName), True)
        End If
      End If
      g_PathLostOnCurrentJournalItem = True
      ' Only the first loss of the local agent is timed, so the 10-minute limit in IsJobCanceling
      ' counts from that first loss.
      If g_LastLocalAgentConnectionLoss = #1/1/1900# Then
        If ServiceItem Is ServiceSet.LocalServiceItem Then g_LastLocalAgentConnectionLoss = DateTime.UtcNow
      End If
      If ServiceName.EndsWith(ServiceConfig.ServiceName_StatusService) _
          AndAlso ServiceItem Is ServiceSet.LocalServiceItem Then
        'ignore connection loss to status agent 
      Else
        For JobIdx = 1 To JobSet.Count
          If JobSet.Item(JobIdx, False) IsNot Nothing Then
            With JobSet.Item(JobIdx, False)
              If .Roots IsNot Nothing Then
                For RootIdx = 1 To .Roots.Count
                  If .Roots.Item(RootIdx) IsNot Nothing AndAlso .Roots.Item(RootIdx).ComService Is ServiceItem Then
                    .Roots.Item(RootIdx).InvalidateForConnectionLoss = True
                  End If
                Next RootIdx
              End If
            End With
          End If
        Next JobIdx
        ' Setting JrnlWorkQueued wakes the journal worker so it sees the canceled requests.
        cQueueMgr.CancelActiveRequests(ServiceItem)
        cQueueMgr.JrnlWorkQueued.Set()
      End If
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex,,, MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Enter)
      JobSet.LockJobList.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' Unlike ConnectionEstablished, this marks every root on the service invalid, valid or not, and
  ''' retries it right away, so each path is checked again after recovery.
  ''' </summary>
  Private Sub ServiceSet_ConnectionRecovered(ServiceItem As MELRADEXComServiceSetLib.ComServiceItem, ServiceName As String) Handles ServiceSet.ConnectionRecovered
    If JobSet Is Nothing OrElse cSyncWatch Is Nothing Then Exit Sub
    Dim Enter As Integer
    Try
      Enter = cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_ConnectionRecovered")
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("The connection to {0} for the service {1} was signaled as recovered. ", ServiceItem.DisplayTraceName, ServiceName), True)
      For JobIdx = 1 To JobSet.Count
        If JobSet.Item(JobIdx, False) IsNot Nothing AndAlso JobSet.Item(JobIdx, False).Roots IsNot Nothing Then
          For RootNum = 1 To JobSet.Item(JobIdx, False).Roots.Count
            If JobSet.Item(JobIdx, False).Roots.Item(RootNum) IsNot Nothing Then
              With JobSet.Item(JobIdx, False).Roots.Item(RootNum)
                If .ComService Is ServiceItem Then
                  .NextPathRetryTime = DateTime.UtcNow
                  JobSet.Item(JobIdx, False).Roots.Item(RootNum).IsValid = False
                  cSyncWatch.TriggerPathRetry(JobSet.Item(JobIdx, False).Roots.Item(RootNum))
                End If
              End With
            End If
          Next RootNum
        End If
      Next JobIdx
      SyncLock g_LockCommandQueue
        g_PathRecovered = True
        If g_LockingController IsNot Nothing Then
          ServiceItem.NeedFullLockList = True
          g_LockingController.PendingLocksChanged.Set()
        End If
      End SyncLock
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex,,, MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Enter)
    End Try
  End Sub
  ''' <summary>
  ''' The global delay flag is on while any service asks for delay. One service asking turns it on,
  ''' and it turns off only when no service in ServiceSet still asks. Either change makes the queue
  ''' manager retest its delayed requests.
  ''' </summary>
  Private Sub ServiceSet_DelayFileCopiesChanged(ComService As MELRADEXComServiceSetLib.ComServiceItem) Handles ServiceSet.DelayFileCopiesChanged
    If ComService.DelayFileCopies = g_DelayFileCopies Then Exit Sub
    Dim AnyServerStatus As Boolean
    If ComService.DelayFileCopies Then
      g_DelayFileCopies = True
    Else
      For Each item In ServiceSet.Values
        If item.DelayFileCopies Then
          AnyServerStatus = True
          Exit For
        End If
      Next item
      If Not AnyServerStatus Then g_DelayFileCopies = False
    End If
    cQueueMgr.TestDelayedRequestQueue = True
    cQueueMgr.CompletedRequestReady.Set()
  End Sub
  ''' <summary>
  ''' Lock lists are dropped while the program terminates, before a controller exists, or after
  ''' abort.
  ''' </summary>
  Private Sub ServiceSet_LockListFromService(LockList As LockList) Handles ServiceSet.LockListFromService
    If TerminateProg OrElse cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub 'we abort job anyway so skip this step
    If g_LockingController Is Nothing Then Exit Sub 'not yet valid
    If cSyncCommon.SyncStatus >= SyncStsTypes.StatusAborted Then Exit Sub 'queue no requests while canceling by user
    g_LockingController.LockListFromService(LockList)
  End Sub
  ''' <summary>
  ''' Processes one batch of journal events from a service and decides, through SendMoreEvents,
  ''' whether the service should send the next batch. It holds the job list mutex and turns on line
  ''' buffering for the batch. A batch for another JobId or an unknown service is logged and then
  ''' rejected through the Catch.
  ''' </summary>
  Private Sub ServiceSet_MonitorEvents(ByVal ResponseMon As ResponseMonitorEvents, ByRef SendMoreEvents As Boolean) Handles ServiceSet.MonitorEvents
    If TerminateProg OrElse cMELRADEX.MELRADEX_TerminateProgram Then Exit Sub 'we abort job anyway so skip this step
    Dim PEnter As Integer
    Dim ServiceName As String = ""
    SendMoreEvents = False
    Try
      cMELRADEX.cMELRADEXLog.BufferedLinesMax = 30
      PEnter = cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_MonitorEvents")
      JobSet.LockJobList.WaitOne()
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(ResponseMon.ToString(False), True)
      If ResponseMon.JobId <> ServiceSet.JobId Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          Dim str As New StringBuilder(4096)
          str.AppendFormat(MELRADEXMsgManager4.MELRADEX_Msg(6668), ResponseMon.JobId)
          str.Append(ControlChars.CrLf)
          For Each mon As ZendaTec.MonitorEvent In ResponseMon.Events
            str.AppendLine(mon.ToString)
          Next mon
          cMELRADEX.cMELRADEXLog.InsertMsg(str.ToString, True)
        End If
        Throw New MELRADEXException(cMELRADEX, String.Format("Events received for incorrect JobId={0}", ResponseMon.JobId))
      End If

      Dim SendEventQueueArrived As Boolean = True 'only goes to False for gated DB queue

      Dim ComService As MELRADEXComServiceSetLib.ComServiceItem
      With ResponseMon
        ' A batch from a service id not in ServiceSet ends with an exception, so none of its
        ' events are queued.
        If Not ServiceSet.ContainsKey(.ComServiceId) Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then
            Dim str As New StringBuilder(4096)
            str.AppendFormat("Failed to find ComServiceId={0}", .ComServiceId.ToString)
            str.Append(ControlChars.CrLf)
            For Each mon As ZendaTec.MonitorEvent In ResponseMon.Events
              str.AppendLine(mon.ToString)
            Next mon
            cMELRADEX.cMELRADEXLog.InsertMsg(str.ToString, True)
          End If
          If SyncObjType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.JobPackage Then
            Throw New MELRADEXException(cMELRADEX, String.Format("Failed to find ComServiceId={0}", .ComServiceId.ToString))
          Else
            Throw New MELRADEXException(cMELRADEX, String.Format("Failed to find ComServiceId={0}", .ComServiceId.ToString))
          End If
        Else
          ComService = ServiceSet.Item(.ComServiceId)
        End If
        ' Records counts for the service. For example, 50 records read and 30 returned give 20
        ' skipped.
        ComService.JrnlNumItemsReturned = .NumRecsReturned
        ComService.JrnlNumItemsSkipped = .NumRecsRead - .NumRecsReturned
        ServiceName = ComService.DisplayName
        If .Events IsNot Nothing Then
          For Each mon As ZendaTec.MonitorEvent In .Events
            ' Stops queuing once the run aborts. Exit Sub still runs Finally, which releases the
            ' mutex.
            If cSyncCommon.SyncStatus >= SyncStsTypes.StatusAborted Then Exit Sub 'no need to queue more events on cancel
            ProcessMonitorEvent(mon, ComService, SendEventQueueArrived)
          Next mon
        End If
      End With

      ' For a job run, the journal counts as changed unless a root of the current job on this
      ' service has not reached its stop USN or its flush. Reaching the stop USN while flushing
      ' marks the volume flushed and wakes the worker.
      If SyncObjType <> MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.JobPackage Then
        Dim JournalStatusChanged As Boolean = True 'will stop auto-requeue
        If cSyncWatch.FlushingChangeJournal Then JournalStatusChanged = False
        For JobIdx = 1 To JobSet.Count
          If JobSet.Item(JobIdx, False) IsNot Nothing AndAlso JobSet.Item(JobIdx, False) Is CurJobItem Then
            Dim JobItem = JobSet.Item(JobIdx, False)
            For RootIdx = 1 To JobItem.Roots.Count
              If JobItem.Roots.Item(RootIdx) IsNot Nothing Then
                With JobItem.Roots.Item(RootIdx)
                  If .ComService Is ComService Then
                    If Not .Volume.StopJrnlUSNReached Then
                      JournalStatusChanged = False
                    ElseIf cSyncWatch.FlushingChangeJournal Then
                      .Volume.JournalFlushed = True
                      cSyncWatch.SignalWorkIsReady()
                    End If
                    If Not .Volume.JournalFlushed Then JournalStatusChanged = False
                  End If
                End With
              End If
            Next RootIdx
          End If
        Next JobIdx
        ' More events are requested only while fewer than 40 journal work items are queued and an
        ' interval is active. A job run also needs the journal not to be flushing or changed.
        SendMoreEvents = cQueueMgr.JrnlWorkQueueCount < 40 AndAlso Not JournalStatusChanged AndAlso Not cSyncWatch.FlushingChangeJournal _
            AndAlso cSyncWatch.ActiveInterval > 0
      Else
        SendMoreEvents = cQueueMgr.JrnlWorkQueueCount < 40 AndAlso cSyncWatch.ActiveInterval > 0
      End If
      ' ProcessMonitorEvent clears SendEventQueueArrived when the database queue is gated, which
      ' blocks more events, as do an aborted or canceled status.
      If Not SendEventQueueArrived OrElse cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted OrElse
         cSyncCommon.SyncStatus = SyncStsTypes.StatusCanceled Then SendMoreEvents = False

      ' When reading pauses, each root on this service is flagged so its journal is read again
      ' later.
      If Not SendMoreEvents Then
        For JobIdx = 1 To JobSet.Count
          If JobSet.Item(JobIdx, False) Is Nothing Then Continue For
          With JobSet.Item(JobIdx, False)
            If .Roots IsNot Nothing Then
              For RootIdx = 1 To .Roots.Count
                With .Roots.Item(RootIdx)
                  If .ComService Is ComService Then .Volume.NeedJournalRead = True
                End With
              Next RootIdx
            End If
          End With
        Next JobIdx
      End If
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
      cSyncCommon.LogEvent(70, 23, "Unexpected error in MonitorEvents. ")
    Finally
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ServiceName={0}, SendMoreEvents={1}", ServiceName, SendMoreEvents), True)
      cMELRADEX.MELRADEX_RoutinePop(PEnter)
      JobSet.LockJobList.ReleaseMutex()
      cMELRADEX.cMELRADEXLog.BufferedLinesMax = 0
    End Try
  End Sub
  ''' <summary>
  ''' Hands the journal query response to the thread waiting in JrnlQueryJournal and sets its event.
  ''' A response with no waiting request is only logged.
  ''' </summary>
  Private Sub ServiceSet_QueryJournal(ResponseQuery As ResponseQueryJournal) Handles ServiceSet.QueryJournal
    Dim Item As JrnlRequestItem = Nothing
    SyncLock m_LockStartRequests
      If m_StartedRequests.TryGetValue(ResponseQuery.RequestId, Item) Then
        Item.ResponseQuery = ResponseQuery
        Item.CompletionEvent.Set()
      Else
        cMELRADEX.cMELRADEXLog.InsertMsg("*** Matching RequestId was not found. ", True)
        cMELRADEX.cMELRADEXLog.InsertMsg(ResponseQuery.ToString, True)
      End If
    End SyncLock
  End Sub
  ''' <summary>
  ''' Same matching as QueryJournal, but stores the response for JrnlMonRequest.
  ''' </summary>
  Private Sub ServiceSet_Response(ResponseReq As ResponseToRequest) Handles ServiceSet.Response
    Dim Item As JrnlRequestItem = Nothing
    SyncLock m_LockStartRequests
      If m_StartedRequests.TryGetValue(ResponseReq.RequestId, Item) Then
        Item.ResponseReq = ResponseReq
        Item.CompletionEvent.Set()
      Else
        cMELRADEX.cMELRADEXLog.InsertMsg("*** Matching RequestId was not found. ", True)
        cMELRADEX.cMELRADEXLog.InsertMsg(ResponseReq.ToString, True)
      End If
    End SyncLock
  End Sub
  ''' <summary>
  ''' Queues a command from a service for the main thread and wakes the worker. It also watches for
  ''' repeated cancel-all commands, so a run that ignores a cancel is forced down.
  ''' </summary>
  Private Sub ServiceSet_StatusCommand(CommandRequest As CommandRequest, ComServiceId As Guid) Handles ServiceSet.StatusCommand
    Static m_ReceiptTCommand As Date = #1/1/1900#
    Dim Enter As Integer
    Try
      Enter = cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_StatusCommand")
      SyncLock g_LockCommandQueue
        ' In ReportAlerts mode, an interval check resets any status below canceling to NotSet and
        ' stops the preview wait before the command is queued.
        If CommandRequest.CommandType = CommandRequest.CommandTypes.CheckMonitorIntervals AndAlso SyncRunMode = SyncRunModes.ReportAlerts Then
          If cSyncCommon.SyncStatus < SyncStsTypes.StatusCanceling Then cSyncCommon.SyncStatus = SyncStsTypes.NotSet
          cProgress.WaitingForPreview = False
        End If
        Dim NewCmd As New CommandWrapper
        NewCmd.ComServiceItem = ServiceSet.Item(ComServiceId)
        NewCmd.Command = CommandRequest
        m_CommandQueue.Enqueue(NewCmd)
        ' A cancel-all arriving more than 15 seconds after the previous one escalates. If
        ' termination is already set the process exits at once; otherwise the run is aborted and
        ' termination is set. The time is refreshed on every cancel-all, so each new one is
        ' measured from the one before.
        If CommandRequest.CommandType = CommandRequest.CommandTypes.CancelJob _
                AndAlso CommandRequest.RelationId = 0 Then
          If m_ReceiptTCommand > #1/1/1900# Then
            If DateTime.UtcNow > m_ReceiptTCommand.AddSeconds(15) Then
              If cMELRADEX.MELRADEX_TerminateProgram Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Forcing termination. ", True)
                cMELRADEX.cMELRADEXLog.FlushBufferedLinesAllThreads()
                Environment.Exit(0)
              Else
                cMELRADEX.cMELRADEXLog.InsertMsg("Prior cancel was unresponsive. Forcing termination. ", True)
                cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
                cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
                cMELRADEX.MELRADEX_TerminateProgram = True
              End If
            End If
          End If
          m_ReceiptTCommand = DateTime.UtcNow
        End If
      End SyncLock
      cSyncWatch.SignalWorkIsReady()
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex,,, MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Enter)
    End Try
  End Sub
  ''' <summary>
  ''' Only enters and leaves the routine trace; object changes are not acted on here.
  ''' </summary>
  Private Sub ServiceSet_StatusObjectChange(ObjectChange As ObjectChange, ComServiceId As Guid) Handles ServiceSet.StatusObjectChange
    Dim Enter As Integer
    Try
      Enter = cMELRADEX.MELRADEX_RoutinePush("Globals.ServiceSet_StatusObjectChange")
      'handled in the separate service
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertNotify(ex,,, MsgBoxStyle.Critical)
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Enter)
    End Try
  End Sub

  ''' <summary>
  ''' Forwards only requests addressed to the local service to cProgress.
  ''' </summary>
  Private Sub ServiceSet_StatusPublisherRequest(StatusNeedChangeInfo As PublisherRequest) Handles ServiceSet.StatusPublisherRequest
    'Event handler for Progress Counters changed and to allow requests from program to service
    If StatusNeedChangeInfo.ComServiceId = ServiceSet.LocalServiceItem.ComServerGuid Then
      If cProgress IsNot Nothing Then cProgress.StatusPublisherRequest(StatusNeedChangeInfo)
    End If
  End Sub

  ''' <summary>
  ''' Turns one journal event into a queued work request, or records why it was ignored. It computes
  ''' the event's queue time from priority delays and rounds it to the minute. The Finally block
  ''' logs ignored events and, when allowed, marks their USN as processed.
  ''' </summary>
  Private Sub ProcessMonitorEvent(ByVal MonEvent As MonitorEvent, ByVal ServiceItem As ComServiceItem, ByRef AllowMoreEvents As Boolean)
    ' Static, set one second before the first call. Events stamped earlier than that use their own
    ' time as queue time, with no delay added.
    Static m_AdjTime As Date = DateTime.UtcNow.AddSeconds(-1)
    Dim ManualLog As String = ""
    Dim Ignored As String = ""
    Dim FullQuiesence As Boolean = False
    Dim JobItem As JobItem = Nothing
    Try
      With MonEvent
        JobItem = JobSet.Item(JobSet.FindRelIndexFromId(.RelationId), False)
        If JobItem Is Nothing Then
          Ignored = MELRADEXMsgManager4.MELRADEX_Msg(6669)
          If cMELRADEX.cMELRADEXLog.LogIsActive Then ManualLog = .ToString
          Exit Sub
        ElseIf JobItem.Roots Is Nothing OrElse JobItem.Roots.Item(.RootIndex) Is Nothing OrElse JobItem.Roots.Item(.RootIndex).Volume Is Nothing Then
          Ignored = "Job is partially disposed. "
          If cMELRADEX.cMELRADEXLog.LogIsActive Then ManualLog = .ToString
          Exit Sub
        End If

        ' The volume's next read position moves forward even for events that are ignored below.
        If .NextUSN <> 0 Then JobItem.Roots.Item(.RootIndex).Volume.NextUSNtoRead = .NextUSN

        Dim QueueTime As Date
        ' Any flag in the &HFF0000 range means the service is asking for a scan, not reporting a
        ' file change. Reading stops, the volume is flagged for a reread, and a full scan is
        ' generated unless the mapped flags are exactly FocusIsSubfolder.
        If (.Flags And &HFF0000) <> 0 Then
          Ignored = "Scan triggered. "
          If cMELRADEX.cMELRADEXLog.LogIsActive Then ManualLog = .ToString
          Dim ScanFlags As FileTaskRequest.RequestFlags
          Select Case (.Flags And &HFF0000)
            Case CommandRequest.CommandFlags.RescanTestSuspect : ScanFlags = FileTaskRequest.RequestFlags.RescanFileSuspect Or FileTaskRequest.RequestFlags.UserRequestedAction Or FileTaskRequest.RequestFlags.EventScan
            Case CommandRequest.CommandFlags.RescanChildIsSourceFocus : ScanFlags = FileTaskRequest.RequestFlags.FocusIsSubfolder Or FileTaskRequest.RequestFlags.EventScan
            Case CommandRequest.CommandFlags.RescanSuspect : ScanFlags = FileTaskRequest.RequestFlags.RescanFileSuspect Or FileTaskRequest.RequestFlags.UserRequestedAction
            Case CommandRequest.CommandFlags.RescanSubfolder : ScanFlags = FileTaskRequest.RequestFlags.FocusIsSubfolder Or FileTaskRequest.RequestFlags.UserRequestedAction
            Case CommandRequest.CommandFlags.RescanEventSuspect : ScanFlags = FileTaskRequest.RequestFlags.RescanFileSuspect Or FileTaskRequest.RequestFlags.EventScan
            Case Else : ScanFlags = FileTaskRequest.RequestFlags.NormalReason
          End Select
          AllowMoreEvents = False
          JobItem.Roots.Item(.RootIndex).Volume.NeedJournalRead = True
          If ScanFlags <> FileTaskRequest.RequestFlags.FocusIsSubfolder Then cSyncWatch.GenerateNeededFullScan(JobItem, ScanFlags)
          Exit Sub
        End If

        ' An exception from the agent sets the root for invalidation, which CheckForInvalidPaths
        ' performs, and is logged against the root's path with the MustHandlePathOff filter.
        If .MELRADEXEx IsNot Nothing Then

          Ignored = "Exception Returned. "
          JobItem.Roots.Item(.RootIndex).InvalidateRequested = True
          Try
            .MELRADEXEx.CreateMELRADEXException(cMELRADEX)
            cSyncCommon.LogEvent(.MELRADEXEx.CreateMELRADEXException(cMELRADEX), JobItem.Roots.Item(.RootIndex).ComServiceName, JobItem.Roots.Item(.RootIndex).Path,,,, JobItem.Id,, JobItem.Roots.Item(.RootIndex).PathNum,, JobItem.Roots.Item(.RootIndex)(False), MFTEnums.AlertFilter_FilterTypes.MustHandlePathOff)
          Catch ex As Exception
            MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
          End Try
          Exit Sub
        End If

        If JobItem.Roots.Item(.RootIndex).InvalidateRequested OrElse Not JobItem.Roots.Item(.RootIndex).IsValid Then
          Ignored = "Root Path is offline. "
          Exit Sub
        End If

        'adjust the event time for the clock difference of the reporting server
        Dim EventTime As Date = Date.FromFileTimeUtc(cMELRADEX.ValidFileTime(.EventTimestamp))
        ' Removes the service's clock offset from the event time and writes the corrected time
        ' back into the event. For example, a server 5 seconds fast has 5 seconds subtracted.
        If ServiceItem.ServerTimeDiff.Ticks <> 0 AndAlso EventTime > #1/1/1900# Then
          EventTime -= ServiceItem.ServerTimeDiff
          .EventTimestamp = EventTime.ToFileTimeUtc
        End If
        JobItem.Roots.Item(.RootIndex).Volume.LastJournalEventTime = .EventTimestamp

        ' Names starting with "*" go to the root-scan queue time. Every other event waits for the
        ' priority's event delay, at least 1 second.
        If .FileName.StartsWith("*") Then
          QueueTime = ProcessTime_RootScan
        Else
          Dim QueueDelay As Double = JobSet.PriorityDefs.EventDelay(PriorityIdx)
          If QueueDelay < 1 Then QueueDelay = 1
          ' A close event that is not for a new file waits at least 30 seconds. For example, a
          ' 5-second priority delay becomes 30.
          If (.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.NewFileMask) = 0 AndAlso (.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.FileClosed) _
            AndAlso QueueDelay < 30.0 Then QueueDelay = 30.0
          If (.FileAttributes And WinAPIs.FileAttributes.Directory) <> 0 AndAlso (.USN_ReasonCode And MELRADEXEnums.USN_ReasonCodes.FolderModify) Then FullQuiesence = True

          If EventTime < m_AdjTime Then
            QueueTime = EventTime
          Else
            QueueTime = EventTime.AddSeconds(QueueDelay)
          End If
          ' Unless the job is multi-way without history, a past queue time is cut to the minute,
          ' so 10:02:45 becomes 10:02:00. A time at least 3 minutes ahead gets one minute added
          ' and is then cut, so 10:09:10 becomes 10:10:00. A past folder-modify time becomes
          ' ProcessTime_OldFolderRename instead.
          If Not JobItem.HasMultiWayRule OrElse JobItem.SavesHistory Then
            If QueueTime < Date.UtcNow Then
              QueueTime = CDate(QueueTime.ToString("yyyy/MM/dd HH:mm"))
              If FullQuiesence Then QueueTime = ProcessTime_OldFolderRename
            Else
              Dim NowPlusDelay As Date = Date.UtcNow.AddMinutes(3)
              If QueueTime >= NowPlusDelay AndAlso Not FullQuiesence Then
                QueueTime = CDate(QueueTime.AddMinutes(1.0).ToString("yyyy/MM/dd HH:mm"))
              End If
            End If
          End If
        End If
        If cMELRADEX.cMELRADEXLog.LogIsActive Then ManualLog = String.Format("Root={0}{1}, QueueTime.ToLocalTime={2}, JobName={3}", ServiceItem.DisplayName(True), JobItem.Roots.Item(.RootIndex).Path, QueueTime.ToLocalTime, JobItem.Name) + ControlChars.CrLf + .ToString
        ' While idle or in error the event time is taken one second earlier before it sets the
        ' self-generated filter purge time and the filter search.
        If cSyncCommon.SyncStatus = SyncStsTypes.StatusIdle OrElse cSyncCommon.SyncStatus = SyncStsTypes.StatusError _
             Then EventTime -= TimeSpan.FromSeconds(1)
        JobItem.Roots.Item(.RootIndex).SelfGenFilterPurgeTime = EventTime
        ' Except in Scanning mode and run modes 1 and 4, an event that matches an event filter is
        ' ignored as a busy file. A stop position still counts as reached.
        If SyncRunMode <> SyncRunModes.Scanning AndAlso SyncRunMode <> 1 AndAlso
            SyncRunMode <> 4 AndAlso
            cQueueMgr.SearchEventFilter(JobItem.RelIndex, .RootIndex, .Subfolder & .FileName, EventTime, .USN_ReasonCode) Then
          If cSyncWatch.FlushingChangeJournal Then
            Ignored = "Event for busy file while flushing journal. "
          Else
            Ignored = "Event for busy file. "
          End If
          AllowMoreEvents = True
          If (.Flags And CommandRequest.CommandFlags.CheckpointStop) <> 0 OrElse .USN >= JobItem.Roots.Item(.RootIndex).Volume.StopJournalUSN Then
            JobItem.Roots.Item(.RootIndex).Volume.StopJrnlUSNReached = True
            Ignored += "USN Stop position encountered. "
            cSyncWatch.SignalWorkIsReady()
          End If
          Exit Sub
        End If
        If cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted OrElse cSyncCommon.SyncStatus = SyncStsTypes.StatusCanceled Then
          Ignored = String.Format("{0} has finished. ", SyncObjTypeName)
          Exit Sub
        End If

        ' Reaching the stop USN, by flag or position, ends the journal read for this root and
        ' wakes the worker so it can act on that.
        If (.Flags And CommandRequest.CommandFlags.CheckpointStop) <> 0 OrElse .USN >= JobItem.Roots.Item(.RootIndex).Volume.StopJournalUSN Then
          JobItem.Roots.Item(.RootIndex).Volume.StopJrnlUSNReached = True
          Ignored = "USN Stop position encountered. "
          AllowMoreEvents = True
          cSyncWatch.SignalWorkIsReady()
          Exit Sub
        End If

        If (.Flags And CommandRequest.CommandFlags.CheckpointPresent) <> 0 Then
          Ignored = "USN Checkpoint entry. "
          AllowMoreEvents = True
          cSyncWatch.SignalWorkIsReady()
          Exit Sub
        End If

        If .Subfolder.EndsWith(cQueueMgr.SureSyncTempFolder & "\") Then
          'ignore events triggered while copying to the temp folder
          Ignored = "Event for temporary folder. "
          AllowMoreEvents = True
          cSyncWatch.SignalWorkIsReady()
          Exit Sub
        End If

        ' A rule that filters by date or size is detached from the event by setting RuleIndex to
        ' 0. Date limits count as set when they fall inside 2/1/1900 to 12/1/2099.
        If .RuleIndex Then
          With JobItem.Rules.Item(.RuleIndex)
            If .DateRelative OrElse .DateLow > #2/1/1900#.ToFileTime OrElse .DateHigh < #12/1/2099#.ToFileTime OrElse .FilterFileSize <> 0 _
              Then MonEvent.RuleIndex = 0
          End With
        End If

        ' For a local service, events on the program's own Jet database files are ignored. An .LDB
        ' or .MDB path is skipped when it has the same length as SyncDBDirAndFile and matches it
        ' except for the last four characters. For example, "D:\DB\SYNC.LDB" matches
        ' "D:\DB\SYNC.MDB".
        If Len(cSyncWatch.SyncDBDirAndFile) AndAlso ServiceItem.OnLocalMachine AndAlso JobSet.Count > 0 Then
          Dim FileNameUpper As String = (JobItem.Roots.Item(.RootIndex).Path & .Subfolder & .FileName).ToUpperInvariant
          Dim FileExtUpper = Right(FileNameUpper, 4)
          If FileExtUpper = ".LDB" OrElse FileExtUpper = ".MDB" Then
            If Len(FileNameUpper) = Len(cSyncWatch.SyncDBDirAndFile) AndAlso FileNameUpper.StartsWith(cSyncWatch.SyncDBDirAndFile.Substring(0, FileNameUpper.Length - 4)) _
              Then
              Ignored = "Event for Jet database. "
              AllowMoreEvents = True
              Exit Sub
            End If
          ElseIf (.FileAttributes And WinAPIs.FileAttributes.Directory) <> 0 AndAlso FileNameUpper = cSyncWatch.SyncDBFolder Then
            Ignored = "Event for Jet database folder. "
            AllowMoreEvents = True
            Exit Sub
          End If
        End If

        ' Only the high flag bits in the &HFF0000 range carry over as request flags.
        Dim requestFlags As FileTaskRequest.RequestFlags = CType(.Flags And &HFF0000, FileTaskRequest.RequestFlags)
        Dim NewItem As FileTaskRequest = cSyncWatch.CreateJrnlWorkItem(JobItem, .RootIndex, .Subfolder, .FileName, (.FileAttributes And WinAPIs.FileAttributes.Directory) <> 0, QueueTime, EventTime, .USN_ReasonCode,, .FRN, .NextUSN, Guid.NewGuid,, .RuleIndex, requestFlags)

        ' Events with a file reference number go to the in-memory journal queue. A refusal there
        ' means a duplicate or a merge into a rename, and the item is dropped but the next process
        ' time is still noted.
        If .FRN.FRN1 OrElse .FRN.FRN2 Then
          Dim directoryMergeFailed As Boolean
          If cQueueMgr.QueueJrnlWork(NewItem, directoryMergeFailed) Then
            cSyncWatch.NewJournalItemAdded(NewItem.WhenToProcess)
          Else
            If directoryMergeFailed Then Ignored = "Merged Rename New into Rename Old. " Else Ignored = "Duplicate event. "
            cSyncWatch.NewJournalItemAdded(NewItem.WhenToProcess)
            NewItem = Nothing
            AllowMoreEvents = True
          End If
        Else
          ' Events without a reference number are dropped while flushing. Otherwise they go to the
          ' database queue and also to the in-memory queue, whose result is ignored.
          If cSyncWatch.FlushingChangeJournal Then
            'ignore all events that come in without FRN numbers while flushing the journal
            Ignored = "Event without FRN while Flushing Journal. "
            NewItem = Nothing
            AllowMoreEvents = True
          Else
            cSyncWatch.QueueRequestToDBQueue(NewItem, EventCategory.GeneralIO)
            ManualLog += " (to database)"
            Dim UNUSED As Boolean
            cQueueMgr.QueueJrnlWork(NewItem, UNUSED)
          End If
        End If
      End With
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
      AllowMoreEvents = False
      cMELRADEX.MELRADEX_LogEvent(MELRADEXMsgManager4.MELRADEX_Msg(6670) & ControlChars.CrLf & MELRADEXException.MELRADEX_ExceptionMessage(ex))
      Ignored += "Exception thrown. "
    Finally
      ' For an ignored event that allows more events and has a next USN, the USN is marked
      ' processed, outside Scanning mode and when the root still exists. Checkpoint events pass
      ' relation index 0 and wake the worker.
      If Len(Ignored) Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("-->Ignoring Event. " & Ignored + ControlChars.CrLf + ManualLog, True)
        If AllowMoreEvents AndAlso SyncRunMode <> SyncRunModes.Scanning AndAlso MonEvent.NextUSN <> 0 _
            AndAlso JobItem IsNot Nothing AndAlso JobItem.Roots IsNot Nothing _
            AndAlso JobItem.Roots.Item(MonEvent.RootIndex) IsNot Nothing AndAlso JobItem.Roots.Item(MonEvent.RootIndex).Volume IsNot Nothing Then
          With JobItem.Roots.Item(MonEvent.RootIndex).Volume
            If (MonEvent.Flags And (CommandRequest.CommandFlags.CheckpointStop Or CommandRequest.CommandFlags.CheckpointPresent)) <> 0 Then
              .USNProcessingComplete(0, MonEvent.NextUSN, Date.FromFileTime(MonEvent.EventTimestamp))
              cSyncWatch.SignalWorkIsReady()
            Else
              .USNProcessingComplete(JobItem.RelIndex, MonEvent.NextUSN, Date.FromFileTime(MonEvent.EventTimestamp))
            End If
          End With
        End If
      Else
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("--->Queuing " & ManualLog, True)
      End If
    End Try
  End Sub
  ''' <summary>
  ''' Sends a monitor request and blocks up to 5 minutes for the response that ServiceSet_Response
  ''' delivers. On timeout it drops the service connection and throws. The pending entry is always
  ''' removed and disposed.
  ''' </summary>
  Friend Function JrnlMonRequest(ByVal ComService As ComServiceItem, ByVal MonRequest As RequestMonitor) As ResponseToRequest
    'sends a command request, waits for response, returns response data. 
    Dim Req As JrnlRequestItem = Nothing
    Dim BaseResp As ResponseToRequest = Nothing
    Try
      MonRequest.ComServiceId = ComService.ComServerGuid
      Req = New JrnlRequestItem(MonRequest.RequestId)
      SyncLock m_LockStartRequests
        ' The entry is registered before the request is sent, so a fast response still finds its
        ' waiter.
        m_StartedRequests.Add(MonRequest.RequestId, Req)
      End SyncLock
      ComService.JrnlQueueMonRequest(MonRequest)
      ' The wait is 5 × 60 × 1000 = 300000 ms, passed with a 500 ms polling value.
      If Not DorleTra.MELRADEXCommon.EnabledEventWait(Req.CompletionEvent, 5 * 60 * 1000, 500) Then
        ComService.JrnlDropConnection()
        Throw New MELRADEXException(cMELRADEX, Nothing, , _
               "No response received from the BravaDor Communication Service. " & _
              String.Format("{0} RequestType={1}, Root Path={2}", ComService.DisplayName, MonRequest.RequestType, MonRequest.RootPath))
      End If
      BaseResp = Req.ResponseReq
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(BaseResp.ToString, True)
    Catch ex As Exception
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      If Req IsNot Nothing Then
        SyncLock m_LockStartRequests
          m_StartedRequests.Remove(MonRequest.RequestId)
        End SyncLock
        Req.Dispose()
        Req = Nothing
      End If
    End Try
    Return BaseResp
  End Function
  ''' <summary>
  ''' Builds a query request for one volume and waits like JrnlMonRequest. Failures are returned,
  ''' never thrown: a timeout or exception becomes a ResponseQueryJournal, new if needed, whose
  ''' ExData holds the error.
  ''' </summary>
  Friend Function JrnlQueryJournal(ByVal ComService As ComServiceItem, ByVal VolumeLetter As String, _
                                   ByVal ReturnAgeOldest As Boolean) As ResponseQueryJournal
    'sends a command request, waits for response, returns response data. 
    Dim Req As JrnlRequestItem = Nothing
    Dim MonRequest As New RequestMonitor
    Dim BaseResp As ResponseQueryJournal = Nothing
    Try
      With MonRequest
        .ComServiceId = ComService.ComServerGuid
        .Flags = 0
        If ReturnAgeOldest Then .Flags = .Flags Or RequestMonitor.RequestFlags.ReturnAgeLimit
        .JobDisplayId = ServiceSet.JobDisplayId
        .JobId = ServiceSet.JobId
        .RelationId = 0
        .RequestType = RequestMonitor.RequestTypes.QueryJournal
        .RootIndex = 0
        .RootPath = VolumeLetter
        .Rules = Nothing
        .StartUSN = 0
        .StopUSN = 0
      End With
      Req = New JrnlRequestItem(MonRequest.RequestId)
      SyncLock m_LockStartRequests
        m_StartedRequests.Add(MonRequest.RequestId, Req)
      End SyncLock
      ComService.JrnlQueueQueryJournal(MonRequest)
      If Not DorleTra.MELRADEXCommon.EnabledEventWait(Req.CompletionEvent, 5 * 60 * 1000, 500) Then
        ComService.JrnlDropConnection()
        Throw New MELRADEXException(cMELRADEX, Nothing, ,
                               "No response was received from the BravaDor Communication Service for a Change Journal request. ")
      End If
      BaseResp = Req.ResponseQuery
    Catch ex As Exception
      If BaseResp Is Nothing Then BaseResp = New ResponseQueryJournal
      BaseResp.ExData = New MELRADEXExceptionData(ex)
    Finally
      If Req IsNot Nothing Then
        SyncLock m_LockStartRequests
          m_StartedRequests.Remove(MonRequest.RequestId)
        End SyncLock
        Req.Dispose()
        Req = Nothing
      End If
      If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso BaseResp IsNot Nothing Then cMELRADEX.cMELRADEXLog.InsertMsg(BaseResp.ToString, True)
    End Try
    Return BaseResp
  End Function

  ''' <summary>
  ''' Shows progress text naming the server, using a message from the message table.
  ''' </summary>
  Private Sub cSyncLicense_GettingServerInfo(ServerName As String) Handles cSyncLicense.GettingServerInfo
    'notification that the license object is connecting to the named remote server for load balancing info.
    cProgress.StartInitTask(String.Format(MELRADEXMsgManager4.MELRADEX_Msg(4727), ServerName))
  End Sub
#Region "Main Line Processing"
  ''' <summary>
  ''' Runs at most every 30 seconds and collects only above a moving limit, which starts at 20 MB.
  ''' After a collection the limit becomes the remaining memory plus 20 MB, so 50 MB falling to 30
  ''' MB sets the next limit at 50 MB. It returns True only when it collected.
  ''' </summary>
  Friend Function GarbageCollect() As Boolean
    Static m_NextGarbColl As Date = DateTime.UtcNow
    Static GarbCollLimit As Long = 20 * 1024 * 1024
    Dim bResult As Boolean = False
    If DateTime.UtcNow > m_NextGarbColl Then
      Dim ManagedMemory As Long = GC.GetTotalMemory(False)
      If ManagedMemory > GarbCollLimit Then
        ' CompactOnce makes this collection also compact the large object heap, and the runtime
        ' then resets the setting.
        Runtime.GCSettings.LargeObjectHeapCompactionMode = Runtime.GCLargeObjectHeapCompactionMode.CompactOnce
        GC.Collect() 'Used to harvest LOH fragments.
        bResult = True
        Dim NewManagedMem As Long = GC.GetTotalMemory(True)
        GarbCollLimit = NewManagedMem + 20 * 1024 * 1024
        If cMELRADEX.cMELRADEXLog.LogIsActive Then _
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("---- Garbage collected {0:n0}K, Total Managed Memory= {1:n0}K", _
                                                 (ManagedMemory - NewManagedMem) \ 1024, NewManagedMem \ 1024),
                                   True)
      End If
      m_NextGarbColl = DateTime.UtcNow.AddSeconds(30)
    End If
    Return bResult
  End Function
  ''' <summary>
  ''' Closes the connection while holding LockTables, so it cannot close in the middle of a load or
  ''' save.
  ''' </summary>
  Public Sub CloseDatabase()
    Try
      cSyncCommon.LockTables.WaitOne()
      cAdoNet.CloseDB()
    Catch ex As Exception
      Throw
    Finally
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' A failed open turns off database use and aborts the run before rethrowing.
  ''' </summary>
  Public Sub OpenDatabase()
    Try
      cSyncCommon.LockTables.WaitOne()
      cAdoNet.OpenDatabase("", False, True)
    Catch ex As Exception
      cSyncDBAccess.AllowDBUse = False
      cSyncCommon.SyncStatus = SyncStsTypes.StatusAborted
      Throw
    Finally
      cSyncCommon.LockTables.ReleaseMutex()
    End Try
  End Sub
  ''' <summary>
  ''' Holds queue ids waiting on a lock, keyed by relation id and the upper-cased path, for example
  ''' "12|\DOCS\A.TXT". Keys are compared without regard to case.
  ''' </summary>
  Private m_LockRetryRecords As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase) 'key=RelationId|path, val=list of QIDs
  ''' <summary>
  ''' The key joins the four QItemSubPath parts, so RetryQueuedLocks must pass the same full path to
  ''' find it. A path saved again adds another QID to its list.
  ''' </summary>
  Public Sub SaveLockRetryRecord(QueueRec As QueueRow)
    With QueueRec
      Dim Key As String = .RelationId & "|" & (.QItemSubPath & .QItemSubPath2 & .QItemSubPath3 & .QItemSubPath4).ToUpperInvariant
      If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SaveLockRetryRecord Key={0}", Key), True)
      If Not m_LockRetryRecords.ContainsKey(Key) Then
        Dim QidList As New List(Of String)
        QidList.Add(.QID)
        m_LockRetryRecords.Add(Key, QidList)
      Else
        m_LockRetryRecords(Key).Add(.QID)
      End If
    End With
  End Sub
  ''' <summary>
  ''' When a lock on the path is released, each queue entry saved for it is set to run now. Each
  ''' entry is updated in memory when loaded, or in the database otherwise. Any update wakes the
  ''' worker and moves the database queue's low date to now.
  ''' </summary>
  Public Sub RetryQueuedLocks(RelationId As Integer, Path As String)
    If m_LockRetryRecords.Count = 0 Then Exit Sub
    Dim Key As String = RelationId & "|" & Path.ToUpperInvariant
    Dim QidList As List(Of String) = Nothing
    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RetryQueuedLocks Key={0}, m_LockRetryRecords.Count={1:n0}", Key, m_LockRetryRecords.Count), True)
    If m_LockRetryRecords.TryGetValue(Key, QidList) Then
      ' The key is removed before the updates, so each saved entry is retried only once, even if
      ' an update fails.
      m_LockRetryRecords.Remove(Key)
      Try
        cSyncCommon.LockTables.WaitOne()
        For Each qid As String In QidList
          Dim RetryRec As QueueRow = cSyncDBAccess.Tables.Queue.FindByQID(qid)
          Dim Updates As Integer = 0
          If RetryRec IsNot Nothing Then
            RetryRec.QRunTime = DateTime.UtcNow
            Try
              Updates = cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
            Catch ex As Exception
              MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex)
            End Try
          Else 'record is not in memory. Just update in db.
            ' Jet gets positional "?" parameters and SQL Server gets named ones; both set QRunTime
            ' for one QID.
            If cAdoNet.IsJet Then
              Updates = cAdoNet.ExecuteCmd("Update Queue Set QRunTime=? Where QID=?", CommandType.Text, 600,
                                           New Object() {DateTime.UtcNow, qid}, New String() {"@QRunTime", "@QID"}, Nothing, False)
            Else
              Updates = cAdoNet.ExecuteCmd("Update Queue Set QRunTime=@QRunTime from Queue Where QID=@QID", CommandType.Text, 600,
                                           New Object() {DateTime.UtcNow, qid}, New String() {"@QRunTime", "@QID"}, Nothing, False)
            End If
          End If
          If Updates > 0 Then
            cProgress.RetryCountChanged()
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RetryQueuedLocks updated queue entry for immediate retry for QID={0}", qid), True)
            cSyncWatch.DBQueueLowDate = DateTime.UtcNow
            cSyncWatch.SignalWorkIsReady()
          End If
        Next qid
      Catch ex As Exception
        Throw
      Finally
        cSyncCommon.LockTables.ReleaseMutex()
      End Try
    End If
  End Sub
#End Region


#Region "Historical File Lookup"
  ''' <summary>
  ''' Discards obsolete event filters for every root of every loaded job, up to each root's
  ''' SelfGenFilterPurgeTime. ForceScan is passed through.
  ''' </summary>
  Friend Sub PurgeSelfGenFilters(Optional ForceScan As Boolean = False)
    With JobSet
      For JobNum = 1 To .Count
        If .Item(JobNum, False) IsNot Nothing AndAlso .Item(JobNum, False).Roots IsNot Nothing Then
          With .Item(JobNum, False).Roots
            For RootNum = 1 To .Count
              cQueueMgr.DiscardObsoleteEventFilters(.Item(RootNum).SelfGenFilterPurgeTime, JobNum, RootNum, ForceScan)
            Next RootNum
          End With
        End If
      Next JobNum
    End With
  End Sub
  ''' <summary>
  ''' Returns the server name alone when both names match without regard to case. Otherwise it adds
  ''' the access name in braces, so ("SRV1", "ALIAS") gives "SRV1{ALIAS}".
  ''' </summary>
  Friend Function AgentDisplayName(ServerName As String, AccessName As String) As String
    If ServerName.Equals(AccessName, StringComparison.InvariantCultureIgnoreCase) Then Return ServerName
    Return ServerName & "{" & AccessName & "}"
  End Function
#End Region
  ''' <summary>
  ''' An empty input means the root "\". Otherwise the value is trimmed, passed through
  ''' MELRADEX_BackslashAtEnd and given a leading backslash if it lacks one.
  ''' </summary>
  Private Function ValidateSubfolder(ByVal Subfolder As String) As String
    If Len(Subfolder) = 0 Then
      Return "\"
    Else
      Dim NewFocus As String = cMELRADEX.MELRADEX_BackslashAtEnd(Trim(Subfolder), "\")
      If Not NewFocus.StartsWith("\") Then NewFocus = "\" & NewFocus
      Dim InvalidChars() As Char = Path.GetInvalidFileNameChars
      ' Backslashes become "-" only for this test, because they are invalid in file names but are
      ' the separators here. Any other invalid character throws.
      If Replace(NewFocus, "\", "-").IndexOfAny(InvalidChars) >= 0 Then Throw New MELRADEXException(cMELRADEX, Nothing, , MELRADEXMsgManager4.MELRADEX_Msg(6671) & "Subfolder=" & NewFocus, , EventCategory.ProgramIds)
      Return NewFocus
    End If
  End Function
  ''' <summary>
  ''' Merges the configuration built from the server item's registry values and g_ServerNameList
  ''' into the service. Nothing is sent while the list is empty.
  ''' </summary>
  Friend Sub SendConfigToAgent(ServiceItem As ComServiceItem, ServerItem As MELRADEXServerItem)
    If g_ServerNameList.Count > 0 Then
      Dim ClonedConfig As String = ServiceConfig.CloneDBtoXML(ServerItem.AgentReg1S, ServerItem.AgentReg2S, g_ServerNameList)
      ServiceItem.StatusMergeConfig(ClonedConfig)
    End If
  End Sub
End Module
