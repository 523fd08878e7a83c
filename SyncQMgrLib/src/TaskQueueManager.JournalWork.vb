' Manages the journal work queue and the request pump for file sync tasks. Journal entries wait in
' a sorted list with lookup indexes. GetJrnlWork takes due entries and the release and purge
' routines remove them, always under the shared queue lock. File task requests go to the service
' from the PumpRequests thread, which the constructor starts. FileTaskRequestComplete clears the
' folder delete/rename bookkeeping for a finished request, moves delayed requests forward and
' posts the request to the completed queue. Every public method that reads or changes the queues
' first takes that lock with LockQueues and releases it in Finally.
Imports System.Text
Imports System.Threading
Imports DorleTra
Imports MELRADEXEnumLib
Imports ZendaTec
Imports SyncDBLib

Partial Public Class TaskQueueManager
    Implements IDisposable

    Private m_AllowDiskBusyThrottle As Boolean = True
    ''' <summary>
    ''' Folder name with special handling when a folder delete/rename completes: for this name, the
    ''' busy key is the NodeItemId alone, not NodeItemId plus folder name.
    ''' </summary>
    Public SureSyncTempFolder As String = "~~SureSync.tmp"

    ' *******************************************
    ' CQ Variables follow
    ' *******************************************

    Private m_JrnlWorkQueue As New SortedList(Of String, FileTaskRequest)(60, StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    '''   Holds completed journal entries from the RemoveJrnlWork routine until it can be cleaned up by the RemoveJrnlWork_Finished routine
    ''' </summary>
    ''' <remarks>Cannot be in Dictionary because duplicate entries can exist</remarks>
    Private m_CompletedJrnlWork As New LinkedList(Of FileTaskRequest)

    ''' <summary>
    '''   For Journal entries only. <br/> 
    '''   Is the key `&lt;NodeItemId&gt;&lt;PrimaryFileName&gt;` for FileTaskRequests. Refers to the JrnlItemNumber. 
    '''   The resulting `JrnlItemNumber` should always exist in m_JrnlWorkQueue. 
    '''   If it doesn't, something's wrong
    ''' </summary>
    Private m_JrnlWorkQueueIndexes As New Dictionary(Of String, FileTaskRequest)(StringComparer.OrdinalIgnoreCase)


    ''' <summary>
    ''' Signalled by GetJrnlWork while entries remain after a take. Reset when the queue is empty or
    ''' its first entry is not yet due.
    ''' </summary>
    Private m_JrnlWorkQueued As New ManualResetEvent(False)

    ''' <summary>
    ''' File task requests waiting for PumpRequests to hand them to the service.
    ''' </summary>
    Private m_RequestQueue As New SortedDictionary(Of String, FileTaskRequest)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' PumpRequests waits on this event. It is reset when the service is at capacity, so the pump
    ''' sleeps until it is set again.
    ''' </summary>
    Private m_RequestQueued As New ManualResetEvent(False)
    Private m_FileTaskRequestSuffix As Integer = 0
    Private m_DelayedRequestQueue As New LinkedList(Of FileTaskRequest)
    Private m_BusyRequests As New Dictionary(Of Guid, FileTaskRequest)
    ''' <summary>
    ''' Finished requests from FileTaskRequestComplete. Each enqueue also sets
    ''' m_CompletedRequestQueued.
    ''' </summary>
    Private m_CompletedRequestQueue As New Queue(Of FileTaskRequest)(128)
    Private m_CompletedRequestQueued As New ManualResetEvent(False)
    Private m_QueueIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Folder key mapped to the RequestId of a folder delete or rename in progress.
    ''' FileTaskRequestComplete removes the key when that request finishes.
    ''' </summary>
    Private m_BusyFolderDeletesAndRenames As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
    Private m_QueuedFolderDeletes As New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
    Private m_LockQueues As New Mutex(False)
    ''' <summary>
    ''' When either terminating flag is set, ReleaseJrnlWorkItem releases entries even if their QID
    ''' is still in use, and PumpRequests leaves its loop.
    ''' </summary>
    Private m_Terminating As Boolean = False
    Private m_TerminatingRelation As Boolean = False


    ''' <summary>
    '''   Tracks paths in SureSync system that have been renamed so that the file system watcher events generated can be ignored.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_SelfGenEventRoots As New Dictionary(Of Long, SelfGenEventRoot)


    ''' <summary>
    '''   Thread synchronization for the self generated change routines that can be called by RSE
    ''' </summary>
    Private m_SelfGenChangeEventsLock As New Object()

#Region "Disk busy throttle"

    ''' <summary>
    '''   Lets system see when we are using the disk heavily and throttle if necessary to let other applications get a chance
    ''' </summary>
    Private _LatestJrnlEventQueueTime As DateTime = Date.UtcNow
    Private _BusyFileIds As New HashSet(Of Int32)
    Private m_BusyFileIds As New Dictionary(Of Int32, Int32)

#End Region

    ''' <summary>
    ''' Returns the first journal entry if it is due, or any first entry when AllEntries is True.
    ''' Otherwise it returns Nothing and sets NextAvailTime to when the first entry becomes due. A
    ''' returned entry has left the queue and its indexes, and its action is set to PrepareForSync.
    ''' Example: the first entry is due at 10:00:05 and the time is 10:00:00. The function returns
    ''' Nothing with NextAvailTime = 10:00:05.
    ''' </summary>
    Public Function GetJrnlWork(ByRef NextAvailTime As DateTime, Optional ByVal AllEntries As Boolean = False) As FileTaskRequest
        Dim ErrNumber As Integer
        Dim JrnlWorkItem As FileTaskRequest = Nothing

        Try
            Const cRoutine As String = "TaskQueueManager.GetJrnlWork"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)

            LockQueues()
            ' The 1900 date means "no time known". Callers get it back when the queue is empty.
            NextAvailTime = #1/1/1900#

            If m_JrnlWorkQueue.Count > 0 Then
                ' In a SortedList, index 0 is the lowest key. Only that one entry is examined, so
                ' an entry behind a future-dated head is never returned here, even if it is due.
                JrnlWorkItem = m_JrnlWorkQueue.Values(0)
                If AllEntries OrElse
                        JrnlWorkItem.WhenToProcess <= Date.UtcNow Then
                    ' Remove by key should always succeed for a key just read. A failure means the
                    ' list and its keys disagree, so it is raised as an error instead of returning
                    ' an entry that may still be queued.
                    If Not m_JrnlWorkQueue.Remove(m_JrnlWorkQueue.Keys(0)) Then
                        Throw New ApplicationException(MELRADEX_Msg(5485) &
                                                       MELRADEX_Msg(5486) & m_JrnlWorkQueue.Keys(0) & vbNewLine &
                                                       JrnlWorkItem.ToString)
                    End If
                    JrnlWorkItem.JrnlStartTime = Date.UtcNow
                    JrnlWorkItem.FileAction = FileTaskRequest.ActionRequests.PrepareForSync
                    ' Drops the lookup indexes so the same file can be queued again as a fresh
                    ' entry while this one is being processed.
                    ReleaseIndexesForJournalItem(JrnlWorkItem)
                    ' Keeps the event in step with the queue so waiting workers wake only while
                    ' more work exists.
                    If m_JrnlWorkQueue.Count > 0 Then
                        m_JrnlWorkQueued.Set()
                    Else
                        m_JrnlWorkQueued.Reset()
                    End If
                Else

                    ' NextAvailTime was set to the 1900 date just above, so the second test is
                    ' always true here and NextAvailTime always becomes the head entry's time.
                    If JrnlWorkItem.WhenToProcess < NextAvailTime OrElse
                            NextAvailTime = #1/1/1900# Then
                        NextAvailTime = JrnlWorkItem.WhenToProcess
                    End If
                    m_JrnlWorkQueued.Reset()
                    JrnlWorkItem = Nothing
                End If

            Else
                ' Indexes with an empty queue break the rule that every index points at a queued
                ' entry. Each leftover key is logged so the cause can be traced, but the indexes
                ' are not cleared.
                If m_JrnlWorkQueueIndexes.Count <> 0 AndAlso
                        m_JrnlWorkQueue.Count = 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkQueueIndexes exist when no Journal entries exist. ", True, True)
                    For Each JI As KeyValuePair(Of String, FileTaskRequest) In m_JrnlWorkQueueIndexes
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Key={0}, JrnlItemNumber={1}", JI.Key, JI.Value.JrnlItemNumber), True, True)
                    Next
                End If
                m_JrnlWorkQueued.Reset()
                JrnlWorkItem = Nothing
            End If


        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' Logging runs before UnlockQueues, so the log shows the queue state as it was under
            ' the lock.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If JrnlWorkItem IsNot Nothing Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Returning JrnlItemNumber=" & JrnlWorkItem.JrnlItemNumber, True, True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg("NextAvailTime.ToLocalTime=" & NextAvailTime.ToLocalTime(), True, True)
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
            UnlockQueues()
        End Try

        Return JrnlWorkItem

    End Function

    ''' <summary>
    ''' Removes both index forms for one journal entry. The first is the name key NodeItemId &amp;
    ''' upper-case PrimaryFileName. The second is one FRN key per action path with a non-zero FRN,
    ''' shaped "IdxRel~VolumeKey~FRN". Example: IdxRel 3 and VolumeKey "C" give "3~C~" followed by
    ''' the FRN text. Each FRN is then zeroed, so a later call on the same entry skips the FRN keys.
    ''' A missing key is ignored, because Dictionary.Remove just returns False.
    ''' </summary>
    Private Sub ReleaseIndexesForJournalItem(ftRequest As FileTaskRequest)
        With ftRequest
            'Remove JrnlWorkQueueIndexes for this FTRequest
            Dim key As String = .NodeItemId & .PrimaryFileName.ToUpperInvariant()
            m_JrnlWorkQueueIndexes.Remove(key)
            For Each AP As ActionPath In .ActionPaths
                If AP.FRN.FRN1 <> 0 OrElse
                        AP.FRN.FRN2 <> 0 Then
                    Dim sFRNKey As New StringBuilder(256)
                    sFRNKey.Append(ftRequest.IdxRel.ToString)
                    sFRNKey.Append("~"c)
                    sFRNKey.Append(AP.VolumeKey)
                    sFRNKey.Append("~"c)
                    sFRNKey.Append(AP.FRN.ToString)
                    m_JrnlWorkQueueIndexes.Remove(sFRNKey.ToString)
                    AP.FRN = New FRN With {.FRN1 = 0, .FRN2 = 0}
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' Release worker thread memory and remove Journal entry from Queues
    ''' </summary>
    ''' <param name="JrnlWorkItem"></param>
    ''' <remarks> Do not call the JrnlWorkItem.DoAction() method before calling this routine</remarks>
    Public Function ReleaseJrnlWorkItem(ByVal JrnlWorkItem As FileTaskRequest) As Boolean
        ' Public entry point: takes the queue lock, removes the entry from the journal queue, then
        ' decides what happens to a file lock the entry holds. Returns False without touching the
        ' file lock when the entry had to be parked because its QID is still in use.
        Dim ErrNumber As Integer
        Try
            Const cRoutine As String = "TaskQueueManager.ReleaseJrnlWorkItem"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)
            LockQueues()
            ' ActionPaths being Nothing marks an entry that was already disposed. Such an entry
            ' counts as released, so a repeated release does no harm.
            If JrnlWorkItem.ActionPaths Is Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkItem already disposed. " & vbNewLine & JrnlWorkItem.ToString, True, True)
                Return True
            End If

            ' A False result means the entry was parked in m_CompletedJrnlWork. The function then
            ' returns False, its default value, and the Finally block still unlocks.
            If Not ReleaseJrnlWorkItem(JrnlWorkItem, True) Then Exit Function

            'Check requests for file lock held
            If (JrnlWorkItem.Flags And FileTaskRequest.RequestFlags.FileLockHeld) <> 0 Then
                ' If a queued request still targets the same file, the FileLockHeld flag moves to
                ' that request and the lock stays open. Only when no such request exists is the
                ' lock closed here, and then m_PendingLockCloses drops by one.
                Dim ftRequest As FileTaskRequest = FindRequest(JrnlWorkItem.NodeItemId,
                                                 JrnlWorkItem.PrimaryFileName, True)
                If ftRequest IsNot Nothing Then
                    ftRequest.Flags = ftRequest.Flags Or FileTaskRequest.RequestFlags.FileLockHeld
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileLockHeld flag moved to RequestId={0}", ftRequest.RequestId), True, True)
                Else
                    Call ptrReleaseFileLock(JrnlWorkItem)
                    m_PendingLockCloses -= 1
                End If
            End If

            Return True

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
            UnlockQueues()
        End Try
    End Function

    ''' <summary>
    ''' Core release step. The caller must already hold the queue lock, because this overload does
    ''' not take it. While the entry's QID is in use and no termination is under way, the entry goes
    ''' to m_CompletedJrnlWork and the result is False. Otherwise the entry leaves the journal queue
    ''' and its indexes, when asked, and the result is True.
    ''' </summary>
    Private Function ReleaseJrnlWorkItem(JrnlWorkItem As FileTaskRequest, RemoveFromJrnlQueue As Boolean) As Boolean
        Dim ErrNumber As Integer

        Try
            Const cRoutine As String = "TaskQueueManager.ReleaseJrnlWorkItem"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)

            If JrnlWorkItem.ActionPaths Is Nothing Then
                cMELRADEX.cMELRADEXLog.InsertMsg("JrnlWorkItem already disposed. " & vbNewLine & JrnlWorkItem.ToString, True, True)
                Return True
            End If

            ' The QID check is bypassed during either kind of termination, so shutdown never parks
            ' entries.
            If Not m_TerminatingRelation AndAlso
                   Not m_Terminating AndAlso
                   QIDInUse(JrnlWorkItem) Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlItemNumber={0}, QID={1} not released. Placed in CompletedJrnlWork. ", JrnlWorkItem.JrnlItemNumber, JrnlWorkItem.QID.ToString), True, True)
                End If
                ' Kept in a LinkedList because the same entry can be parked more than once, so a
                ' keyed collection would not fit.
                m_CompletedJrnlWork.AddLast(JrnlWorkItem)
                Return False

            Else
                If RemoveFromJrnlQueue Then
                    Dim sRemoveFromJrnlQueue As String = JrnlItemKey(JrnlWorkItem)
                    ' The purge routines remove the entry before calling the public release. In
                    ' that case the key is absent and this step does nothing.
                    If m_JrnlWorkQueue.ContainsKey(sRemoveFromJrnlQueue) Then
                        ReleaseIndexesForJournalItem(JrnlWorkItem)
                        m_JrnlWorkQueue.Remove(sRemoveFromJrnlQueue)
                    End If
                End If

                Return True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
        End Try

    End Function

    ''' <summary>
    ''' True if any journal entry for the relation, queued or parked in m_CompletedJrnlWork, has an
    ''' action path on the given volume with a non-zero USN below the given one. Example: with USN =
    ''' 500, a path at USN 480 gives True, while paths at 0 or 520 do not count. Both collections
    ''' are checked because parked entries are still unfinished.
    ''' </summary>
    Public Function JrnlWorkHasOlderUSN(ByVal RelationIdx As Int32, ByVal VolumeKey As String, ByVal USN As Int64) As Boolean
        Dim ErrNumber As Integer

        Try
            Const cRoutine As String = "TaskQueueManager.JrnlWorkHasOlderUSN"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)

            LockQueues()
            JrnlWorkHasOlderUSN = False
            ' Only the parameter is upper-cased, so the match relies on ActionPath.VolumeKey
            ' already being stored in upper case.
            VolumeKey = VolumeKey.ToUpperInvariant


            For Each JI As KeyValuePair(Of String, FileTaskRequest) In m_JrnlWorkQueue
                Dim JrnlWorkItem As FileTaskRequest = JI.Value
                If JrnlWorkItem.IdxRel = RelationIdx Then
                    ' A disposed entry cannot still be queued, so finding one raises an error
                    ' rather than giving an answer from broken state.
                    If JrnlWorkItem.ActionPaths Is Nothing Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Disposed request found in JrnlWorkQueue. " & vbNewLine & JrnlWorkItem.ToString, True, True)
                        Throw New ApplicationException("Disposed request found in JrnlWorkQueue. ")
                    End If
                    For Each ActionPath As ActionPath In JrnlWorkItem.ActionPaths
                        If ActionPath.VolumeKey = VolumeKey AndAlso
                                ActionPath.USN <> 0 AndAlso
                                ActionPath.USN < USN Then
                            JrnlWorkHasOlderUSN = True
                            ' Exit Function still runs the Finally block, so the lock is released
                            ' on an early True as well.
                            Exit Function
                        End If
                    Next
                End If
            Next

            For Each JrnlWorkItem As FileTaskRequest In m_CompletedJrnlWork
                If JrnlWorkItem.IdxRel = RelationIdx Then
                    If JrnlWorkItem.ActionPaths Is Nothing Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Disposed request found in JrnlWorkQueue. " & vbNewLine & JrnlWorkItem.ToString, True, True)
                        Throw New ApplicationException("Disposed request found in JrnlWorkQueue. ")
                    End If
                    For Each ActionPath As ActionPath In JrnlWorkItem.ActionPaths
                        If ActionPath.VolumeKey = VolumeKey AndAlso
                                ActionPath.USN <> 0 AndAlso
                                ActionPath.USN < USN Then
                            JrnlWorkHasOlderUSN = True
                            Exit Function
                        End If
                    Next
                End If
            Next



        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
            UnlockQueues()
        End Try

    End Function

    ''' <summary>
    ''' Returns the journal queue size. LowJrnlDate receives the first entry's due time, or the 2100
    ''' date when the queue is empty, so callers comparing against it treat an empty queue as
    ''' nothing due. When logging is active it also writes counts for all queues and lists each busy
    ''' folder delete/rename. Unlike the other routines, it has no Try/Finally around the lock.
    ''' </summary>
    Public Function JrnlWorkQueueCount(Optional ByRef LowJrnlDate As DateTime = Nothing) As Integer
        LockQueues()
        JrnlWorkQueueCount = m_JrnlWorkQueue.Count
        LowJrnlDate = #1/1/2100#
        If JrnlWorkQueueCount > 0 Then
            LowJrnlDate = m_JrnlWorkQueue.Values(0).WhenToProcess
        End If
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueue.Count={0:n0}, CompletedJrnlWork.Count={1:n0}, BusyFolderDeletesAndRenames.Count={2:n0}, BusyRequests={3:n0} ",
                                                  m_JrnlWorkQueue.Count, m_CompletedJrnlWork.Count, m_BusyFolderDeletesAndRenames.Count, m_BusyRequests.Count) & vbNewLine &
                                   String.Format("PendingLockCloses={0:n0}, RequestQueue.Count={1:n0}, DelayedRequestQueue.Count={2:n0}, CompletedRequestQueue.Count={3:n0}",
                                                  m_PendingLockCloses, m_RequestQueue.Count, m_DelayedRequestQueue.Count, m_CompletedRequestQueue.Count) & vbNewLine &
                                   String.Format("LowJrnlDate.ToLocalTime={0}, m_QueuedFolderDeletes={1:n0}", LowJrnlDate.ToLocalTime, m_QueuedFolderDeletes.Count) _
                                   , True, True)
            For Each kvp As KeyValuePair(Of String, Guid) In m_BusyFolderDeletesAndRenames
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Busy folder delete/rename active for RequestId={0}, NodeItemId={1}", kvp.Value, kvp.Key), True, True)
            Next

        End If
        UnlockQueues()

    End Function

    ''' <summary>
    ''' Removes journal entries made redundant by a folder request and returns how many were
    ''' removed. For a wildcard request (PrimaryFileName ending in "*"), it removes entries of the
    ''' same relation under the request's subfolder. Otherwise it removes non-wildcard entries with
    ''' the same NodeItemId. The request itself and entries holding a file lock are never removed.
    ''' </summary>
    Public Function JrnlPurgeForFolder(ftRequest As FileTaskRequest) As Integer
        Dim ErrNumber As Integer

        Try
            Const cRoutine As String = "TaskQueueManager.JrnlPurgeForFolder"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)
            LockQueues()
            JrnlPurgeForFolder = 0
            If ftRequest.PrimaryFileName.EndsWith("*") Then
                ' Builds a Like pattern from the subfolder after MELRADEX_RemoveLikeCharacters, so
                ' the only wildcard is the trailing "*". Both sides are upper-cased to match
                ' without regard to case.
                Dim LIKEFolder As String = cMELRADEX.MELRADEX_RemoveLikeCharacters(ftRequest.Subfolder).ToUpperInvariant & "*"
                ' Walks backwards so RemoveAt only shifts entries already visited. Example: with
                ' matches at indexes 3 and 1, removing 3 first leaves index 1 pointing at the same
                ' entry.
                For JrnlQCtr As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                    Dim jrnlWork As FileTaskRequest = m_JrnlWorkQueue.Values(JrnlQCtr)
                    If jrnlWork.IdxRel = ftRequest.IdxRel AndAlso
                            (m_JrnlWorkQueue.Values(JrnlQCtr) IsNot ftRequest) AndAlso
                            jrnlWork.Subfolder.ToUpperInvariant Like LIKEFolder AndAlso
                            (jrnlWork.Flags And FileTaskRequest.RequestFlags.FileLockHeld) = 0 Then
                        Dim ftRequestMatch As FileTaskRequest = m_JrnlWorkQueue.Values(JrnlQCtr)
                        ReleaseIndexesForJournalItem(ftRequestMatch)
                        m_JrnlWorkQueue.RemoveAt(JrnlQCtr)
                        ' The public release runs while this thread already holds the queue lock,
                        ' and it takes the lock again inside. The entry has already left the
                        ' queue, so only the QID and file-lock handling remain.
                        ReleaseJrnlWorkItem(ftRequestMatch)
                        JrnlPurgeForFolder += 1
                    End If
                Next
            Else
                For JrnlQCtr As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                    Dim jrnlWork As FileTaskRequest = m_JrnlWorkQueue.Values(JrnlQCtr)
                    If jrnlWork.NodeItemId = ftRequest.NodeItemId AndAlso
                            (m_JrnlWorkQueue.Values(JrnlQCtr) IsNot ftRequest) AndAlso
                            Not jrnlWork.PrimaryFileName.EndsWith("*") AndAlso
                            (jrnlWork.Flags And FileTaskRequest.RequestFlags.FileLockHeld) = 0 Then
                        Dim ftRequestMatch As FileTaskRequest = m_JrnlWorkQueue.Values(JrnlQCtr)
                        ReleaseIndexesForJournalItem(ftRequestMatch)
                        m_JrnlWorkQueue.RemoveAt(JrnlQCtr)
                        ReleaseJrnlWorkItem(ftRequestMatch)
                        JrnlPurgeForFolder += 1
                    End If
                Next
            End If


        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
            UnlockQueues()
        End Try

    End Function

    ''' <summary>
    ''' Removes every journal entry of the relation whose NodeItemId matches "IdxRel|" followed by
    ''' the upper-cased subfolder, passed through MELRADEX_BackslashAtEnd and
    ''' MELRADEX_RemoveLikeCharacters, and a trailing "*". Returns how many were removed. Unlike
    ''' JrnlPurgeForFolder, entries holding a file lock are removed too.
    ''' </summary>
    Public Function JrnlPurgeSubfolders(ByVal IdxRel As Integer, ByVal Subfolder As String) As Integer
        Dim ErrNumber As Integer

        Try
            Const cRoutine As String = "TaskQueueManager.JrnlPurgeSubfolders"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)

            LockQueues()
            JrnlPurgeSubfolders = 0

            ' The pattern is upper-cased but NodeItemId is not, so matching depends on NodeItemId
            ' values already being in upper case.
            Dim LIKESubfolders As String = IdxRel.ToString & "|" & cMELRADEX.MELRADEX_RemoveLikeCharacters(cMELRADEX.MELRADEX_BackslashAtEnd(Subfolder, "\")).ToUpperInvariant & "*"

            For JrnlQCtr As Integer = m_JrnlWorkQueue.Count - 1 To 0 Step -1
                Dim jrnlWork As FileTaskRequest = m_JrnlWorkQueue.Values(JrnlQCtr)
                If jrnlWork.IdxRel = IdxRel AndAlso
                        jrnlWork.NodeItemId Like LIKESubfolders Then
                    Dim ftRequestMatch As FileTaskRequest = m_JrnlWorkQueue.Values(JrnlQCtr)
                    ReleaseIndexesForJournalItem(ftRequestMatch)
                    m_JrnlWorkQueue.RemoveAt(JrnlQCtr)
                    ReleaseJrnlWorkItem(ftRequestMatch)
                    JrnlPurgeSubfolders += 1
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
            UnlockQueues()
        End Try

    End Function

    ''' <summary>
    ''' Stores the shared MELRADEX object before anything else, because RoutinePush on the next
    ''' lines needs it. The constructor then registers this instance in _cTaskQueueManager and
    ''' starts the PumpRequests thread.
    ''' </summary>
    Sub New(ByVal clsMELRADEX As DorleTra.MELRADEXCommon,
            ByVal ComServiceSet As MELRADEXComServiceSetLib.ComServiceSet,
            Optional ByVal PrivateTracing As Boolean = True)
        cMELRADEX = clsMELRADEX

        Dim ErrNumber As Integer
        Try
            Const cRoutine As String = "TaskQueueManager.New"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)
            _cTaskQueueManager = Me
            ' With MaxThreadPoolSize at 0, PumpRequests finds the service full and dispatches
            ' nothing until the size is raised.
            MaxThreadPoolSize = 0

            m_PrivateTracing = PrivateTracing
            m_ComServiceSet = ComServiceSet

            m_PumpReqThread = New System.Threading.Thread(Sub() PumpRequests())
            m_PumpReqThread.Start()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a request the service finished. It marks lost roots, records the finish time and
    ''' restarts the event filter, all outside the lock. Under the lock, it clears folder
    ''' delete/rename tracking, moves delayed requests forward and posts the request to the
    ''' completed queue. Once the program is terminating the call does nothing.
    ''' </summary>
    Private Sub FileTaskRequestComplete(ByRef Request As FileTaskRequest)

        If cMELRADEX.MELRADEX_TerminateProgram Then
            Exit Sub 'should no longer need to process anything
        End If

        Dim ErrNumber As Integer
        Dim bUnlockQueue As Boolean

        Try
            Const cRoutine As String = "TaskQueueManager.FileTaskRequestComplete"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)

            Dim ftRequest As FileTaskRequest = Request
            ' Clears the caller's ByRef variable, so after this call the caller no longer has the
            ' request.
            Request = Nothing

            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Completed RequestId={0}", ftRequest.RequestId), True, True)

            'Mark Lost paths so I don't try to use the same path for future paths that match it's root
            For Each ActionPath As ActionPath In ftRequest.ActionPaths
                ' An action path that lost its name on the subfolder marks its root as lost, so
                ' later requests under the same root do not reuse that path.
                If ActionPath.ActionResult = ActionPath.ActionResults.LostPathNameOnActionSubfolder Then
                    MarkLostPaths(ftRequest.IdxRel, ActionPath.RootIndex)
                End If
            Next

            ftRequest.TaskFinishTime = Date.UtcNow

            'Restart file watcher event filter timeout
            SetEventFilter(ftRequest, True)


            'Add to completed file task queue
            Call LockQueues()
            ' Records that the lock is held, so Finally unlocks only when LockQueues was reached.
            bUnlockQueue = True
            If ftRequest.IsFolder AndAlso
                    (ftRequest.FileAction = FileTaskRequest.ActionRequests.DeleteFolder OrElse
                    ftRequest.FileAction = FileTaskRequest.ActionRequests.RenameFolder) Then
                Dim ftr As FileTaskRequest = ftRequest
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Completed folder delete/rename with RequestId={0}, NodeItemId={1}, PrimaryFileName={2}", ftr.RequestId, ftr.NodeItemId, ftr.PrimaryFileName), True, True)
                Dim sBusyDeleteFolderKey As String
                ' The temp folder is tracked under its NodeItemId alone. Other folders use
                ' NodeItemId & upper-case name & "\"; for example, NodeItemId "X" and folder "Old"
                ' give "XOLD\". Only the second form is also cleared from m_QueuedFolderDeletes.
                If ftRequest.PrimaryFileName = SureSyncTempFolder Then
                    sBusyDeleteFolderKey = ftRequest.NodeItemId
                Else
                    sBusyDeleteFolderKey = ftRequest.NodeItemId & ftRequest.PrimaryFileName.ToUpperInvariant() & "\"
                    If (m_QueuedFolderDeletes.ContainsKey(sBusyDeleteFolderKey)) Then m_QueuedFolderDeletes.Remove(sBusyDeleteFolderKey)
                End If
                m_BusyFolderDeletesAndRenames.Remove(sBusyDeleteFolderKey)
            End If

            ' Set before RequeueDelayedRequests so delayed requests blocked by the folder that
            ' just finished are looked at again.
            TestDelayedRequestQueue = True

            RequeueDelayedRequests()
            m_CompletedRequestQueue.Enqueue(ftRequest)
            m_CompletedRequestQueued.Set()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
            If bUnlockQueue Then UnlockQueues()
        End Try

    End Sub

    ''' <summary>
    ''' Dispatch loop on its own thread. It sleeps on m_RequestQueued, then under the lock sends at
    ''' most one request per pass while the count sent to the service is below MaxThreadPoolSize. It
    ''' exits when m_Terminating is set, or on an exception, which is reported as critical.
    ''' </summary>
    Private Sub PumpRequests()

        Dim ErrNumber As Integer

        Try
            cMELRADEX.cMELRADEXLog.BufferedLinesMax = 20
            Const cRoutine As String = "TaskQueueManager.PumpRequests"
            ErrNumber = cMELRADEX.MELRADEX_RoutinePush(cRoutine, ContextConstants.MELRADEX_ContextNone)

            ' The 1900 date means no timed wake-up, so the loop waits until the event is
            ' signalled.
            Dim NextWait As DateTime = #1/1/1900#
            While True
                cMELRADEX.cMELRADEXLog.BufferedLinesMax = 20
                If NextWait <> #1/1/1900# Then
                    Dim WaitInterval As TimeSpan = NextWait - Date.UtcNow
                    ' Sets a 500 ms floor, which also covers a NextWait already in the past.
                    ' Example: a NextWait 200 ms away, or one 3 s ago, both wait 500 ms.
                    If WaitInterval.TotalMilliseconds < 500 Then
                        WaitInterval = TimeSpan.FromMilliseconds(500)
                    End If
                    m_RequestQueued.WaitOne(WaitInterval)
                Else

                    m_RequestQueued.WaitOne()


                End If

                If m_Terminating Then Exit While
                LockQueues()
                'Send as many requests to the service as possible
                'The service decides what to do with the requests based on it's ability to handle them.
                '   The worker thread will hold onto threads until they are available to run.
                If m_SentToServiceCount >= MaxThreadPoolSize Then
                    ' At capacity, the event is reset so the loop sleeps until it is set again,
                    ' instead of spinning.
                    m_RequestQueued.Reset()
                    UnlockQueues()
                Else
                    'Add all requests to the queue. Let the service manage that list. It's a queue so we are preserving order from here
                    'If the service doesn't currently have an available thread, no harm done, AddRequest will be called again after the next request completes.
                    Dim ftRequest As FileTaskRequest = GetNextFileTaskRequest(NextWait)
                    If m_Terminating Then
                        UnlockQueues()
                        Exit While
                    End If
                    If ftRequest IsNot Nothing Then
                        ' Interlocked is used because the count is compared against
                        ' MaxThreadPoolSize on this thread.
                        System.Threading.Interlocked.Increment(m_SentToServiceCount)
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Queuing to worker thread: FileAction={0}, RequestId={1}, m_RequestQueue.Count={2:n0}, m_DelayedRequestQueue.Count={3:n0}, m_BusyRequests.Count={4:n0}, m_SentToServiceCount={5:n0}", ftRequest.FileAction.ToString, ftRequest.RequestId.ToString, m_RequestQueue.Count, m_DelayedRequestQueue.Count, m_BusyRequests.Count, m_SentToServiceCount), True, True)
                        ' Setting BufferedLinesMax to 0 before the send; the top of each pass sets
                        ' it back to 20.
                        cMELRADEX.cMELRADEXLog.BufferedLinesMax = 0
                        ' Unlike the other branches, no UnlockQueues follows here, so the lock
                        ' taken above is still held when SendRequestToService runs.
                        SendRequestToService(ftRequest)
                    Else
                        UnlockQueues()
                    End If
                End If

            End While

        Catch ex As Exception
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ErrNumber)
            ' Runs on every exit path, normal termination or exception, so this thread's MELRADEX
            ' state is released.
            cMELRADEX.ThreadRelease()

        End Try

    End Sub

End Class
