Option Explicit On

Friend Class LockingController
    Implements IDisposable
    Private Const ModuleName As String = "LockingController"

#Region "Member variables"

    ''' <summary>
    ''' One entry per LockId. The same object is referenced from m_LockedFiles, under its PathKey,
    ''' and from m_LockedFilesById. Both must be updated together.
    ''' </summary>
    Private Class LockedFile
        Friend RelationIndex As Integer 'Index to relationship in JobSet
        Friend LockedRootIndex As Integer 'Index into JobSet(RelationId).Roots
        Friend SubFolder As String 'Folder of locked file
        Friend FileName As String 'File name of locked file
        Friend LockOwner As String 'Login of user who locked file
        Friend LockingServiceComputerUpper As String 'Name of the service computer that has locked the file
        Friend ServiceItem As MELRADEXComServiceSetLib.ComServiceItem 'ServiceItem for the ComputerName
        Friend BlockedUsers() As String 'Sync user queued for update with file locked by this user
        Friend WhenLocked As DateTime 'Time file was locked
        Friend FileCloseReceived As Boolean 'If True, Journal agent has reported file has been closed and subsequently released
        ''' <summary>
        ''' For entries built from agent reports this default is overwritten with the agent's
        ''' LockId.
        ''' </summary>
        Friend LockId As Guid = Guid.NewGuid() 'LockId for the lock
        Friend LastUpdateTime As DateTime ' Time the lock was last reported by the journal agent

        Private _PathKey As String 'PathKey is a key combination of RelationId + SubFolder + FileName
        ''' <summary>
        ''' Returns value that identifies function path as "relid|subpath"
        ''' </summary>
        Friend ReadOnly Property PathKey As String
            Get
                If _PathKey Is Nothing Then
                    ' The key is cached on first read, so later changes to RelationIndex,
                    ' SubFolder or FileName are not reflected. For example, Id 7 with "Docs\" and
                    ' "a.txt" gives "7|DOCS\A.TXT".
                    _PathKey = JobSet(RelationIndex).Id.ToString() & "|" & (SubFolder & FileName).ToUpperInvariant()
                End If
                Return _PathKey
            End Get
        End Property

        ''' <summary>
        ''' ServiceItem must be set, because its ComServerName is read here.
        ''' </summary>
        Public Overloads Function ToString(Indent As Integer) As String
            Dim sb As New Text.StringBuilder(2048)
            Dim spaces As String = ""
            If Indent > 0 Then
                spaces = New String(" "c, Indent)
            End If

            With sb
                'PathKey
                .AppendFormat(spaces & "PathKey={0}", PathKey)
                .Append(vbNewLine)

                'RelationIndex, LockedRootIndex, SubFolder, FileName
                .AppendFormat(spaces & "RelationIndex={0}, LockedRootIndex={1}, SubFolder={2}, FileName={3}", RelationIndex, LockedRootIndex, SubFolder, FileName)
                .Append(vbNewLine)

                'LockOwner, Service Computer returning Lock Info, BlockedUsers, LockingServiceComputerUpper
                .AppendFormat(spaces & "LockOwner={0}, ComServerName={1}, BlockedUsers={2}, LockingServiceComputerUpper={3}", LockOwner, ServiceItem.ComServerName, DorleTra.MELRADEXCommon.DisplayArray(BlockedUsers, True), LockingServiceComputerUpper)
                .Append(vbNewLine)

                'WhenLocked, FileCloseReceived, LockId, LastUpdateTime
                .AppendFormat(spaces & "WhenLocked={0}, FileCloseReceived={1}, LockId={2}, LastUpdateTime={3}", WhenLocked, FileCloseReceived, LockId.ToString(), LastUpdateTime)
            End With

            Return sb.ToString()
        End Function

        Public Overrides Function ToString() As String
            Return ToString(0)
        End Function
    End Class

    'Dictionary holds locked files. Key=RelationId|SubFolder+FileName
    Private m_LockedFiles As New Dictionary(Of String, List(Of LockedFile))(StringComparer.OrdinalIgnoreCase)

    'Dictionary contains references to same objects referenced by m_LockedFiles
    Private m_LockedFilesById As New Dictionary(Of Guid, LockedFile)

    'Synclock protects m_LockedFiles and m_LockListChanged
    Private m_LockLockedFiles As New Object()

    'Set True when ever m_LockedFiles changes
    Private m_LockListChanged As Boolean

    'When event is signaled at least one LockStatus is pending. Worker thread should transmit
    Friend PendingLocksChanged As New Threading.ManualResetEvent(False)

    'Worker thread that transmits pending lock lists
    Private m_Thread As Threading.Thread = Nothing

#End Region

#Region "Public"

    '*********************************************************************************
    '* LockRelease
    '*
    '* This routine releases a lock associated with a particular file.
    '* No return codes should be returned.
    '* If ForceRelease is True, lock is removed immediately
    '* If ForceRelease is False, then the journal agent service is informed that a lock release is
    '* requested. When the journal agent service confirms the file has been closed, the lock will be
    '* removed.
    '*
    Friend Sub LockRelease(RelationId As Integer, Subpath As String, ForceRelease As Boolean)
        Dim hMELRADEX_RoutinePush As Integer
        Dim ServiceList As List(Of MELRADEXComServiceSetLib.ComServiceItem)
        Dim LogMsg As Boolean
        Dim Reload As Boolean
        Dim PendingChanged As Boolean = False
        Dim NumLockedFiles As Integer
        Dim PendingList As List(Of ZendaTec.LockStatus)

        Try
            hMELRADEX_RoutinePush = cMELRADEX.MELRADEX_RoutinePush("LockingController.LockRelease")
            ' The agent list is a snapshot taken before the lock.
            ServiceList = ServiceSet.CloneAgentList

            PendingList = New List(Of ZendaTec.LockStatus)

            SyncLock m_LockLockedFiles
                Dim PathKey As String
                ' This key must match the LockedFile.PathKey format. Subpath is SubFolder and
                ' FileName joined, and the lookup ignores case.
                PathKey = RelationId & "|" & Subpath.ToUpperInvariant()
                Dim LockList As List(Of LockedFile) = Nothing
                If m_LockedFiles.TryGetValue(PathKey, LockList) = True Then
                    Reload = True
                    Dim I As Integer
                    ' The loop runs backwards because RemoveAt shifts later items.
                    For I = LockList.Count - 1 To 0 Step -1
                        Dim LockFile As LockedFile
                        LockFile = LockList(I)
                        ' An open lock is kept unless the release is forced. The Reload flag then
                        ' logs it as re-locked.
                        If LockFile.FileCloseReceived = True OrElse ForceRelease = True Then
                            'Don't relock when file closed. Lock not real
                            'Can't tell from Init/release events if retransmitted after restart of agent
                            m_LockedFilesById.Remove(LockFile.LockId)
                            LockList.RemoveAt(I)
                            m_LockListChanged = True

                            LogMsg = True

                            Dim Lock As New ZendaTec.LockStatus
                            With Lock
                                ' An empty ComputerName marks a deletion. LockListFromService
                                ' treats it the same way, and SendLockLists keeps such entries
                                ' when rebuilding a full list.
                                .ComputerName = ""
                                .FileName = LockFile.FileName
                                .Flags = ZendaTec.LockStatus.LockStatus_Flags.FileOpened + ZendaTec.LockStatus.LockStatus_Flags.Delete
                                .Folder = LockFile.SubFolder
                                .JobKey = ServiceSet.JobKey
                                .LockingServiceSID = LockFile.LockingServiceComputerUpper
                                .LockId = LockFile.LockId
                                .LockOwner = ""
                                .LockStartTime = LockFile.WhenLocked
                                .RelationId = JobSet(LockFile.RelationIndex).Id
                                .RootIndex = LockFile.LockedRootIndex
                                PendingList.Add(Lock)
                            End With
                        End If
                    Next I

                    ' Empty lists are removed, so m_LockedFiles.Count is the number of paths
                    ' holding at least one lock.
                    If LockList.Count = 0 Then
                        m_LockedFiles.Remove(PathKey)
                    End If
                End If

                'Transmit pendinglist
                For Each Service As MELRADEXComServiceSetLib.ComServiceItem In ServiceList
                    For Each Lock As ZendaTec.LockStatus In PendingList
                        Service.PendingLockStatus.Add(Lock)
                        PendingChanged = True
                    Next Lock
                Next Service

                NumLockedFiles = m_LockedFiles.Count
            End SyncLock

            'If there are updates, wake up the worker thread
            If PendingChanged = True Then
                ' The event is signalled outside the lock. The worker thread then runs
                ' SendLockLists.
                PendingLocksChanged.Set()
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                If LogMsg = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Lock queued for release for RelationId={0}, Subpath={1}, NumLockedFiles={2:n0}", RelationId, Subpath, NumLockedFiles), True)
                ElseIf Reload = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Lock was not released because it was re-locked for RelationId={0}, Subpath={1}, NumLockedFiles={2:n0}", RelationId, Subpath, NumLockedFiles), True)
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to release lock because it was not found for RelationId={0}, Subpath={1}, NumLockedFiles={2:n0}", RelationId, Subpath, NumLockedFiles), True)
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            ' The exception is rethrown after its data is attached, and Finally still pops the
            ' routine.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hMELRADEX_RoutinePush)
        End Try
    End Sub

    '*********************************************************************************
    '* DisplayAllLocks
    '*
    '* This routine returns a crude dump of the locked file table and is for development use only
    '*
    '* Inputs
    '*     None
    '*
    '* Returns
    '*     Formatted report
    Private Function DisplayAllLocks() As String
        Dim Report As New Text.StringBuilder(4096)
        SyncLock m_LockLockedFiles
            Report.AppendFormat("m_LockedFiles.Count={0:n0}, m_LockedFilesById.Count={1:n0}, m_LockListChanged={2}", m_LockedFiles.Count, m_LockedFilesById.Count, m_LockListChanged)
            For Each Kvp As KeyValuePair(Of String, List(Of LockedFile)) In m_LockedFiles
                Report.Append(vbNewLine)
                Report.Append("Key=")
                Report.Append(Kvp.Key)
                For Each File As LockedFile In Kvp.Value
                    Report.Append(vbNewLine)
                    Report.Append(File.ToString(4))
                Next File
            Next Kvp
        End SyncLock

        Return Report.ToString()
    End Function

    '*********************************************************************************
    '* GetLockStatus
    '*
    '* This routine handles a client request for a lock status. The request specifies
    '* whether all locks are to be returned or only those blocked.
    '*
    '* Inputs
    '*     LockList - List to be returned
    '*     AllLocks - If True, return info on all locks
    '*                If False, return only those with blocked sync users
    '*     RefreshList - If True, always returns the list. Does not calculate change
    '*
    '* Returns
    '*     Count of locked files. 
    Friend Function GetLockStatus(ByRef LockList As Dictionary(Of Guid, ZendaTec.LockStatus), AllLocks As Boolean, RefreshList As Boolean) As Integer
        Dim LockCount As Integer

        SyncLock m_LockLockedFiles
            LockCount = m_LockedFiles.Count
            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetLockStatus AllLocks={0}, RefreshList={1}, m_LockedFiles.Count={2:n0}", AllLocks, RefreshList, m_LockedFiles.Count), True)
            End If
            ' When nothing changed and no refresh was asked for, LockList comes back as Nothing
            ' and the caller must read that as "unchanged". The count is the number of locked
            ' paths, not the number of locks.
            If m_LockListChanged = False AndAlso RefreshList = False Then
                LockList = Nothing
                Return LockCount
            Else
                ' The change flag is shared, so whichever caller reads it first consumes the
                ' change for everyone.
                m_LockListChanged = False

                LockList = New Dictionary(Of Guid, ZendaTec.LockStatus)

                For Each LockList1 As List(Of LockedFile) In m_LockedFiles.Values
                    For Each LockFile As LockedFile In LockList1
                        If AllLocks = True OrElse (LockFile.BlockedUsers IsNot Nothing AndAlso LockFile.BlockedUsers.Length > 0) Then
                            Dim Lock As New ZendaTec.LockStatus
                            With Lock
                                If LockFile.BlockedUsers Is Nothing Then
                                    .BlockedUsers = Nothing
                                Else
                                    ' The array is copied so the returned status does not share it
                                    ' with the table.
                                    .BlockedUsers = CType(LockFile.BlockedUsers.Clone, String())
                                End If
                                .ComputerName = LockFile.ServiceItem.DisplayName
                                .FileName = LockFile.FileName
                                ' Folder here is the full root path plus SubFolder. Deletion
                                ' statuses carry SubFolder only.
                                .Folder = JobSet(LockFile.RelationIndex).Roots(LockFile.LockedRootIndex).Path & LockFile.SubFolder
                                .JobKey = ServiceSet.JobKey
                                .LockingServiceSID = LockFile.LockingServiceComputerUpper
                                .LockId = LockFile.LockId
                                .LockOwner = LockFile.LockOwner
                                .LockStartTime = LockFile.WhenLocked
                                .NextLockTestTime = LockFile.LastUpdateTime
                                .Flags = ZendaTec.LockStatus.LockStatus_Flags.None
                                .RelationId = JobSet(LockFile.RelationIndex).Id
                                .RootIndex = LockFile.LockedRootIndex
                                ' Add would throw ArgumentException on a repeated LockId.
                                ' Assignment keeps the last entry instead.
                                If LockList.ContainsKey(.LockId) = True Then
                                    'Duplicate locks seem to occasionally get created. There there is a coding error somewhere but have been unable to find it
                                    LockList(.LockId) = Lock
                                Else
                                    LockList.Add(.LockId, Lock)
                                End If
                            End With
                        End If
                    Next LockFile
                Next LockList1
            End If
        End SyncLock

        Return LockCount
    End Function

    '*********************************************************************************
    '* IsFileLocked
    '*
    '* This routine determines whether a file is locked
    '*
    '* Inputs
    '*     RelationId - Relationship Id containing the file to check lock
    '*     Subpath - Folder+Filename to check
    Friend Function IsFileLocked(RelationId As Integer, Subpath As String) As Boolean
        SyncLock m_LockLockedFiles
            Dim LockList As List(Of LockedFile) = Nothing
            If m_LockedFiles.TryGetValue(RelationId & "|" & Subpath.ToUpperInvariant, LockList) = False Then
                Return False
            Else
                ' A path whose entries all have a close reported counts as unlocked even while it
                ' stays in the table.
                Return (From Lock In LockList Where Lock.FileCloseReceived = False).Any()
            End If
        End SyncLock
    End Function

    '*********************************************************************************
    '* LockListFromService
    '*
    '* This routine handles receipt of a full lock list from a journal agent
    '* service. The current centralized locked file table is updated. If any locks
    '* are no longer present, sync queue entries are created
    '*
    '* Inputs
    '*     LockList - List received from service
    Friend Sub LockListFromService(LockList As ZendaTec.LockList)
        Dim hMELRADEX_RoutinePush As Integer

        Dim ServiceList As List(Of MELRADEXComServiceSetLib.ComServiceItem)
        Dim PendingChanged As Boolean = False
        Dim AddList As New List(Of ZendaTec.LockStatus)
        Dim DeleteList As New List(Of ZendaTec.LockStatus)
        Dim ChangeList As New List(Of ZendaTec.LockStatus)
        Dim NumLockedFiles As Integer
        Dim Service As MELRADEXComServiceSetLib.ComServiceItem

        Try
            hMELRADEX_RoutinePush = cMELRADEX.MELRADEX_RoutinePush("LockingController.LockListFromService")
            ServiceList = ServiceSet.CloneAgentList

            ' Both checks throw into the Catch below, which logs without rethrowing. The caller
            ' sees no error, and Finally still signals the sync watcher.
            If LockList.JobKey <> ServiceSet.JobKey Then
                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Events received for incorrect JobKey={0}", LockList.JobKey) & vbNewLine & LockList.ToString, True)
                End If
                Throw New DorleTra.MELRADEXException(cMELRADEX, String.Format("Events received for incorrect JobKey={0}", LockList.JobKey))
            End If


            With LockList
                If ServiceSet.TryGetValue(.ComServiceId, Service) = False Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find ComServiceId={0}", .ComServiceId.ToString) & vbNewLine & LockList.ToString, True)
                    End If
                    Throw New DorleTra.MELRADEXException(cMELRADEX, String.Format("Failed to find ComServiceId={0}", .ComServiceId.ToString))
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Lock list received from: {0}", Service.DisplayTraceName) & vbNewLine & LockList.ToString, True)
                End If

                SyncLock m_LockLockedFiles
                    ' A truncated list from the agent makes the next SendLockLists pass send that
                    ' agent the full table.
                    If (.Flags And ZendaTec.LockList.LockList_Flags.ListTruncated) <> 0 Then
                        Service.NeedFullLockList = True
                    End If

                    'If full list, do a removal of any locked file that was not returned
                    If (.Flags And ZendaTec.LockList.LockList_Flags.IsFullList) <> 0 Then
                        ' A full list replaces everything this agent reported before. Every entry
                        ' owned by the sending agent is dropped and a deletion is queued for the
                        ' other agents. Locks the agent still holds come back in .Locks below and
                        ' are re-added under the same LockId.
                        For I As Integer = m_LockedFiles.Count - 1 To 0 Step -1
                            ' Values(I) and Keys(I) are positional reads through LINQ, and each
                            ' one walks the dictionary. Going from the last index down means a
                            ' removed key does not move entries that are still to be visited.
                            Dim FileList As List(Of LockedFile) = m_LockedFiles.Values(I)
                            For J As Integer = FileList.Count - 1 To 0 Step -1
                                If FileList(J).ServiceItem Is Service Then
                                    Dim LockFile As LockedFile = FileList(J)
                                    FileList.RemoveAt(J)
                                    m_LockedFilesById.Remove(LockFile.LockId)
                                    m_LockListChanged = True
                                    Dim Lock As New ZendaTec.LockStatus
                                    With Lock
                                        .ComputerName = ""
                                        .LockOwner = ""
                                        .FileName = LockFile.FileName
                                        .Flags = ZendaTec.LockStatus.LockStatus_Flags.FileOpened + ZendaTec.LockStatus.LockStatus_Flags.Delete
                                        .Folder = LockFile.SubFolder
                                        .JobKey = ServiceSet.JobKey
                                        .LockingServiceSID = LockFile.LockingServiceComputerUpper
                                        .LockId = LockFile.LockId
                                        .LockStartTime = LockFile.WhenLocked
                                        .RelationId = JobSet(LockFile.RelationIndex).Id
                                        .RootIndex = LockFile.LockedRootIndex
                                        DeleteList.Add(Lock)
                                    End With '(Lock)
                                End If
                            Next J

                            If FileList.Count = 0 Then
                                m_LockedFiles.Remove(m_LockedFiles.Keys(I))
                            End If
                        Next I
                    End If

                    For Each UpdatedLock As ZendaTec.LockStatus In .Locks
                        Dim Changed As Boolean = False

                        'Can lock be located?
                        Dim KnownFile As Boolean = False
                        Dim LockFile As LockedFile = Nothing
                        ' A LockId not yet in the table is either a deletion of something never
                        ' recorded, which is skipped, or a new lock. KnownFile is True only for a
                        ' lock first seen in this list.
                        If m_LockedFilesById.TryGetValue(UpdatedLock.LockId, LockFile) = False Then
                            If Len(UpdatedLock.ComputerName) = 0 Then
                                'Locked file not known and lock has been deleted
                                Continue For
                            Else
                                KnownFile = True
                            End If

                            LockFile = New LockedFile
                            With LockFile
                                .BlockedUsers = Nothing
                                .FileCloseReceived = False
                                .FileName = UpdatedLock.FileName
                                .LockedRootIndex = UpdatedLock.RootIndex
                                .LockId = UpdatedLock.LockId
                                ' RelationIndex, SubFolder and FileName must be set before PathKey
                                ' is read at the Add below, because PathKey is cached on its first
                                ' read.
                                .RelationIndex = JobSet.FindRelIndexFromId(UpdatedLock.RelationId)
                                .SubFolder = UpdatedLock.Folder
                                .ServiceItem = Service
                                .WhenLocked = UpdatedLock.LockStartTime

                                ' Add cannot meet a duplicate here because TryGetValue just failed
                                ' under the same lock.
                                m_LockedFilesById.Add(.LockId, LockFile)
                                Changed = True

                                'There could conceivably be duplicate lock requests pending for the same pathkey
                                'Adding to PathKey dictionary
                                Dim PathKeyList As List(Of LockedFile) = Nothing
                                ' Several entries with different LockIds can share one PathKey.
                                ' The list holds all of them.
                                If m_LockedFiles.TryGetValue(.PathKey, PathKeyList) = False Then
                                    'Don't have any locks for this file, create containers
                                    PathKeyList = New List(Of LockedFile)
                                    m_LockedFiles.Add(.PathKey, PathKeyList)
                                End If
                                PathKeyList.Add(LockFile)
                            End With
                        End If

                        With LockFile
                            ' Blocked users are only ever merged, never removed, and Contains
                            ' compares case-sensitively. For example, {"a"} merged with {"a","b"}
                            ' gives {"a","b"}. When the entry has none yet, the incoming array
                            ' itself is stored.
                            If UpdatedLock.BlockedUsers IsNot Nothing Then
                                If .BlockedUsers Is Nothing Then
                                    .BlockedUsers = UpdatedLock.BlockedUsers
                                    Changed = True
                                Else
                                    For Each NewUser As String In UpdatedLock.BlockedUsers
                                        If .BlockedUsers.Contains(NewUser) = False Then
                                            ReDim Preserve .BlockedUsers(UBound(.BlockedUsers) + 1)
                                            .BlockedUsers(UBound(.BlockedUsers)) = NewUser
                                            Changed = True
                                        End If
                                    Next NewUser
                                End If
                            End If

                            'UpdatedLock has Subject LockingServiceSID & BlockedUsers cleared but no other changes detected previously in this routine
                            .LockingServiceComputerUpper = UpdatedLock.LockingServiceSID

                            ' The outgoing status carries the merged list, so other agents receive
                            ' the union.
                            UpdatedLock.BlockedUsers = .BlockedUsers    'All returned the same
                            .LockOwner = UpdatedLock.LockOwner

                            ' This is UTC. GetLockStatus reports it as NextLockTestTime.
                            .LastUpdateTime = Date.UtcNow

                            ' Only the agent that reported the lock can delete it or change its
                            ' close state. Reports from other agents only merge blocked users and
                            ' update owner, SID and update time.
                            If .ServiceItem Is Service Then
                                'If computername name is empty, remove lock because agent has indicator the lock is no longer valid
                                If Len(UpdatedLock.ComputerName) = 0 Then
                                    ' A deletion removes every entry on this PathKey from both
                                    ' dictionaries, not just this LockId.
                                    For Each Lock As LockedFile In m_LockedFiles(.PathKey)
                                        m_LockedFilesById.Remove(Lock.LockId)
                                    Next Lock

                                    m_LockedFiles.Remove(.PathKey)
                                    Changed = True
                                End If

                                'If either FileClosing or FileClosed
                                If (UpdatedLock.Flags And ZendaTec.LockStatus.LockStatus_Flags.FileClosed) <> 0 OrElse ((UpdatedLock.Flags And ZendaTec.LockStatus.LockStatus_Flags.FileClosing) <> 0 AndAlso KnownFile = True) Then
                                    ' A sync is queued the first time a close is seen for an
                                    ' entry, or on every report for a newly added entry.
                                    ' SuppressSync records the close without queuing.
                                    If .FileCloseReceived = False OrElse KnownFile = True Then
                                        .FileCloseReceived = True
                                        If (UpdatedLock.Flags And ZendaTec.LockStatus.LockStatus_Flags.SuppressSync) = 0 Then
                                            AddList.Add(UpdatedLock)
                                        End If
                                    End If
                                Else
                                    ' Any report without a close flag marks the file as open
                                    ' again, so IsFileLocked counts it once more.
                                    .FileCloseReceived = False
                                End If
                            End If
                        End With

                        ' Changed is set only for a new entry, a new blocked user or a path
                        ' deletion. Owner, SID and time updates alone are not forwarded to other
                        ' agents.
                        If Changed = True Then
                            m_LockListChanged = True
                            ChangeList.Add(UpdatedLock)
                        End If

                        ' Deletions are forwarded even when Changed is False, so other agents drop
                        ' the lock as well.
                        If Len(UpdatedLock.ComputerName) = 0 Then
                            DeleteList.Add(UpdatedLock)
                        End If
                    Next UpdatedLock

                    NumLockedFiles = m_LockedFiles.Count

                    'Transmit message to all services except the Service that sent the list
                    For Each ServiceX As MELRADEXComServiceSetLib.ComServiceItem In ServiceList
                        ' The sending agent is skipped, since these statuses came from it.
                        If ServiceX IsNot Service Then
                            'Should the new lock info be transmitted?
                            For Each Lock As ZendaTec.LockStatus In DeleteList
                                ServiceX.PendingLockStatus.Add(Lock)
                                PendingChanged = True
                            Next Lock
                            For Each Lock As ZendaTec.LockStatus In ChangeList
                                ServiceX.PendingLockStatus.Add(Lock)
                                PendingChanged = True
                            Next Lock
                        End If
                    Next ServiceX

                End SyncLock
            End With

            If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} files locked. ", NumLockedFiles), True)
            End If

            If PendingChanged = True Then
                PendingLocksChanged.Set()
            End If

            ' The delay is at least one second. For example, an EventDelay of 0.25 becomes 1, so
            ' the sync is due one second from now.
            Dim EventDelay As Double = JobSet.PriorityDefs.EventDelay(PriorityIdx)
            If EventDelay < 1 Then
                EventDelay = 1
            End If
            Dim EventTime As DateTime = Date.UtcNow.AddSeconds(EventDelay)
            ' Sync items are queued after the lock is released.
            For Each AddLock As ZendaTec.LockStatus In AddList
                'Create sync queue entry

                Dim NewItem As ZendaTec.FileTaskRequest = cSyncWatch.CreateJrnlWorkItem(JobSet(JobSet.FindRelIndexFromId(AddLock.RelationId)),
                               AddLock.RootIndex, AddLock.Folder, AddLock.FileName, False, EventTime,
                               Date.UtcNow, MELRADEXEnumLib.MELRADEXEnums.USN_ReasonCodes.USN_REASON_CLOSE,
                               0, New ZendaTec.FRN(), 0, Guid.NewGuid(),
                               True, AddLock.RuleIndex, 0)
                Dim AlreadySynced As Boolean
                cQueueMgr.QueueJrnlWork(NewItem, AlreadySynced, False)

            Next AddLock

            'Launch retry
            For Each ChangedLock As ZendaTec.LockStatus In DeleteList
                RetryQueuedLocks(ChangedLock.RelationId, ChangedLock.Folder & ChangedLock.FileName)
            Next ChangedLock

        Catch ex As Exception
            ' Errors are logged and not rethrown.
            MELRADEX_AssertErrAttach(ex)
            cSyncCommon.LogEvent(DorleTra.MELRADEXCommon.EventSeverity.Error, DorleTra.MELRADEXCommon.EventCategory.FileSystemInterface, "Unexpected error in LockListFromService")
        Finally
            ' The sync watcher is signalled even after an error.
            cSyncWatch.SignalWorkIsReady()
            cMELRADEX.MELRADEX_RoutinePop(hMELRADEX_RoutinePush)
        End Try
    End Sub

#End Region

#Region "Private methods"

    '*********************************************************************************
    '* SendLockLists
    '*
    '* This routine sends LockList to all journal agents that need it. 
    '* It may reply event transmitted. It also is responsible for removing locks that are
    '* no longer valid based on informaiton returned from the agent service.
    '*
    '* Inputs:
    '*   None
    '*
    '* Outputs:
    '*   LockInfo messages may be sent to agents
    '*********************************************************************************
    Private Sub SendLockLists()
        Dim hMELRADEX_RoutinePush As Integer
        Dim ServiceList As List(Of MELRADEXComServiceSetLib.ComServiceItem)

        Try
            hMELRADEX_RoutinePush = cMELRADEX.MELRADEX_RoutinePush("LockingController.SendLockLists")
            ServiceList = ServiceSet.CloneAgentList

            'Clear event on assumption that is nothing left to do when this method exits
            PendingLocksChanged.Reset()

            For Each Service As MELRADEXComServiceSetLib.ComServiceItem In ServiceList
                ' A disconnected agent keeps its queued statuses. It is flagged so that, once
                ' connected, it receives the full table.
                If Service.JrnlConnected = False Then
                    'Don't add unless service connected

                    'Ensure full list is sent when agent is connected
                    Service.NeedFullLockList = True
                Else
                    Dim LockList As ZendaTec.LockList = Nothing
                    SyncLock m_LockLockedFiles
                        If Service.PendingLockStatus.Count > 0 OrElse Service.NeedFullLockList = True Then
                            LockList = New ZendaTec.LockList
                            With LockList

                                'Fill in Lock Info
                                .ComServiceId = Service.ComServerGuid
                                .Flags = ZendaTec.LockList.LockList_Flags.None
                                If Service.NeedFullLockList = True Then
                                    'NOTE: if full list, only overwrite entries from the Service. Preserve entries from other computers seen
                                    .Flags = .Flags Or ZendaTec.LockList.LockList_Flags.IsFullList

                                    'Clear all entries submitted by this Service
                                    For I As Integer = Service.PendingLockStatus.Count - 1 To 0 Step -1
                                        ' When the full table is about to be re-added, queued
                                        ' entries that carry a ComputerName are dropped because
                                        ' they would duplicate it. Deletions, which have an empty
                                        ' ComputerName, stay queued.
                                        If Len(Service.PendingLockStatus(I).ComputerName) > 0 Then
                                            Service.PendingLockStatus.RemoveAt(I)
                                        End If
                                    Next I

                                    'Add all entries that were sent by this Service
                                    For Each ListX As List(Of LockedFile) In m_LockedFiles.Values
                                        For Each LockFile As LockedFile In ListX
                                            Dim Lock As New ZendaTec.LockStatus
                                            With Lock
                                                .BlockedUsers = LockFile.BlockedUsers
                                                .ComputerName = LockFile.ServiceItem.DisplayName
                                                .FileName = LockFile.FileName
                                                .Flags = ZendaTec.LockStatus.LockStatus_Flags.FileOpened
                                                .Folder = LockFile.SubFolder
                                                .JobKey = ServiceSet.JobKey
                                                .LockingServiceSID = LockFile.LockingServiceComputerUpper
                                                .LockId = LockFile.LockId
                                                .LockOwner = LockFile.LockOwner
                                                .LockStartTime = LockFile.WhenLocked
                                                ' NextLockTestTime is set two seconds ahead of the
                                                ' send.
                                                .NextLockTestTime = Date.UtcNow.AddSeconds(2)

                                                .RelationId = JobSet(LockFile.RelationIndex).Id
                                                .RootIndex = LockFile.LockedRootIndex

                                                Service.PendingLockStatus.Add(Lock)
                                            End With
                                        Next LockFile
                                    Next ListX
                                End If

                                .JobKey = ServiceSet.JobKey
                                ' The queue is handed to the outgoing list and replaced, so
                                ' statuses queued once the lock is released go into the next pass.
                                .Locks = Service.PendingLockStatus
                                'Problem here. JrnlSendLock is asynchronous, yet we have reset PendingLockStatus
                                Service.PendingLockStatus = New List(Of ZendaTec.LockStatus)
                            End With
                        End If
                    End SyncLock

                    If LockList IsNot Nothing Then
                        Try
                            Dim LockList2 As New ZendaTec.LockList
                            With LockList2
                                .ComServiceId = LockList.ComServiceId
                                .Flags = LockList.Flags
                                .JobKey = LockList.JobKey
                            End With

                            Dim NumLocks As Integer = LockList.Locks.Count
                            ' The loop runs at least once while IsFullList is set, so an empty
                            ' full list is still sent when the table holds no locks. Each chunk is
                            ' limited to half of (DefaultMaxBuffSize - 2048). For example, a value
                            ' of 65,536 gives 31,744.
                            Do While LockList.Locks.Count > 0 OrElse (LockList2.Flags And ZendaTec.LockList.LockList_Flags.IsFullList) <> 0
                                LockList.MoveLockStatus(LockList2, (ValriRiaLib.ServiceConfig.DefaultMaxBuffSize - 2048) >> 1)

                                Service.JrnlSendLockList(LockList2)
                                If cMELRADEX.cMELRADEXLog.LogIsActive = True Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("{0:n0} of {1:n0} locks sent to {2}. {3:n0} locks remaining to be sent.", LockList2.Locks.Count, NumLocks, Service.DisplayTraceName, LockList.Locks.Count), True)
                                    cMELRADEX.cMELRADEXLog.InsertMsg(LockList2.ToString(), True)
                                End If

                                'Do not signal full list again
                                LockList2.Flags = LockList2.Flags And Not ZendaTec.LockList.LockList_Flags.IsFullList

                                Service.NeedFullLockList = False
                            Loop

                        Catch ex As Exception
                            ' A failed send flags the agent, so the next pass builds a full list
                            ' for it.
                            Service.NeedFullLockList = True
                        End Try
                    End If

                End If
            Next Service


        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hMELRADEX_RoutinePush)

        End Try
    End Sub

#End Region
    '*********************************************************************************
    '* WorkerThread
    '*
    '* This routine transmits any wait messages pending in the service set
    '*
    '* Inputs
    '*     None
    Private Sub WorkerThread()
        Dim hMELRADEX_RoutinePush As Integer

        Try
            ' A thread name can be set only once, so it is set only while empty.
            If Len(Threading.Thread.CurrentThread.Name) = 0 Then
                m_Thread.Name = "LockController"
            End If
            hMELRADEX_RoutinePush = cMELRADEX.MELRADEX_RoutinePush("LockingController.WorkerThread")
            Do While TerminateProg = False AndAlso cMELRADEX.MELRADEX_TerminateProgram = False
                'Do not loop while there are no pending lock requests
                PendingLocksChanged.WaitOne()

                If TerminateProg = True OrElse cMELRADEX.MELRADEX_TerminateProgram = True Then
                    Exit Do
                End If

                'Transmit pending lock requests
                SendLockLists()

            Loop
        Catch ex As Exception
            MELRADEX_AssertNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hMELRADEX_RoutinePush)
        End Try
    End Sub

#Region "Interface handlers"

    '*********************************************************************************
    '* Dispose
    '*
    '* This routine is called when the object is being deleted. It is designed to
    '* perform deinitialization functions required prior to deletion.
    '*
    '* Inputs
    '*     None

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        Dim hMELRADEX_RoutinePush As Integer

        If Me.disposedValue = False Then
            If disposing Then
                Try
                    hMELRADEX_RoutinePush = cMELRADEX.MELRADEX_RoutinePush("LockingController.Dispose")
                    ' The wait is at most ten seconds. A thread still running is only logged, not
                    ' stopped.
                    If m_Thread.Join(TimeSpan.FromSeconds(10)) = False Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Worker thread failed to terminate. ", True)
                        cMELRADEX.cMELRADEXLog.DumpWrapTrace(False)
                    End If
                Catch ex As Exception
                    MELRADEX_AssertNotify(ex)
                Finally
                    cMELRADEX.MELRADEX_RoutinePop(hMELRADEX_RoutinePush)
                End Try
            End If
        End If
        ' This is set even when disposing is False.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    '*********************************************************************************
    '* New
    '*
    '* This routine is called when the object is being created. It is designed to
    '* perform initialization functions required prior to usage.
    '*
    '* Inputs
    '*     None
    Public Sub New()
        Dim hMELRADEX_RoutinePush As Integer
        Try
            hMELRADEX_RoutinePush = cMELRADEX.MELRADEX_RoutinePush("LockingController.New")
            ' The worker starts in the constructor as a foreground thread, so it keeps the process
            ' alive until it exits.
            m_Thread = New Threading.Thread(AddressOf WorkerThread)
            m_Thread.Start()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hMELRADEX_RoutinePush)
        End Try
    End Sub

#End Region

    Friend ReadOnly Property NumActiveLocks As Integer
        Get
            SyncLock m_LockLockedFiles
                ' This is the number of locked paths, not the number of LockIds.
                Return m_LockedFiles.Count
            End SyncLock
        End Get
    End Property

    Friend Function ReleaseLockById(LockId As Guid) As DorleTra.MELRADEXExceptionData
        Dim hMELRADEX_RoutinePush As Integer

        Dim ExceptionData As DorleTra.MELRADEXExceptionData = Nothing

        Try
            hMELRADEX_RoutinePush = cMELRADEX.MELRADEX_RoutinePush("LockingController.ReleaseLockById")
            Dim ServiceList As List(Of MELRADEXComServiceSetLib.ComServiceItem)
            ServiceList = ServiceSet.CloneAgentList

            Dim Lock As ZendaTec.LockStatus
            SyncLock m_LockLockedFiles

                Dim LockFile As LockedFile = Nothing
                ' An unknown LockId returns information-level exception data instead of throwing.
                ' That Return still passes through Finally.
                If m_LockedFilesById.TryGetValue(LockId, LockFile) = False Then
                    ExceptionData = New DorleTra.MELRADEXExceptionData(1010, MELRADEX_Msg(6137), DorleTra.MELRADEXCommon.EventSeverity.Information, DorleTra.MELRADEXCommon.EventCategory.Security)
                    Return ExceptionData
                Else
                    m_LockedFilesById.Remove(LockId)

                    'Find the lock in array of locks on same file
                    Dim LockList As List(Of LockedFile) = Nothing
                    ' By this point the entry is already gone from m_LockedFilesById, so this
                    ' throw leaves the two dictionaries out of step.
                    If m_LockedFiles.TryGetValue(LockFile.PathKey, LockList) = False Then
                        Throw New ApplicationException("Failed to find lock by path to release. ")
                    End If

                    For I As Integer = LockList.Count - 1 To 0 Step -1
                        If LockList(I).LockId = LockId Then
                            LockList.RemoveAt(I)
                            Exit For
                        End If
                    Next I
                    If LockList.Count = 0 Then
                        m_LockedFiles.Remove(LockFile.PathKey)
                    End If

                    Lock = New ZendaTec.LockStatus
                    With Lock
                        .ComputerName = ""
                        .FileName = LockFile.FileName
                        ' A forced release is marked CloseCanceled as well as Delete, and is
                        ' queued to every agent, including the one that reported the lock.
                        .Flags = ZendaTec.LockStatus.LockStatus_Flags.FileOpened + ZendaTec.LockStatus.LockStatus_Flags.CloseCanceled + ZendaTec.LockStatus.LockStatus_Flags.Delete
                        .Folder = LockFile.SubFolder
                        .JobKey = ServiceSet.JobKey
                        .LockingServiceSID = LockFile.LockingServiceComputerUpper
                        .LockId = LockFile.LockId
                        .LockOwner = ""
                        .LockStartTime = LockFile.WhenLocked
                        .RelationId = JobSet(LockFile.RelationIndex).Id
                        .RootIndex = LockFile.LockedRootIndex
                        For Each Service In ServiceList
                            Service.PendingLockStatus.Add(Lock)
                        Next Service
                    End With
                    m_LockListChanged = True
                End If

            End SyncLock

            ' Lock is set on every path that reaches here, because the not-found case returned
            ' above. The sync is due immediately.
            With Lock
                Dim Item As ZendaTec.FileTaskRequest
                Item = cSyncWatch.CreateJrnlWorkItem(JobSet(JobSet.FindRelIndexFromId(.RelationId)),
                    .RootIndex, .Folder, .FileName, False, Date.UtcNow,
                    Date.UtcNow, MELRADEXEnumLib.MELRADEXEnums.USN_ReasonCodes.USN_REASON_CLOSE, 0,
                    New ZendaTec.FRN, 0, Guid.NewGuid(),
                    False, .RuleIndex, 0)
                Dim AlreadySynced As Boolean
                cQueueMgr.QueueJrnlWork(Item, AlreadySynced, False)
            End With
            ' The worker is woken only after the sync item is queued.
            PendingLocksChanged.Set()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(hMELRADEX_RoutinePush)
        End Try

        Return ExceptionData
    End Function

End Class
