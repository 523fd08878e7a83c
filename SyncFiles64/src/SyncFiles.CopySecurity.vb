' Handles the security and shutdown steps of a file sync job. CanCopySecurity decides whether
' security may move between two roots. FileCopySecurity sends a security descriptor to the
' destination root's service as a copy or merge request. GetMultiWaySourcePath picks which root of
' a multi-way rule acts as the source, and TerminateSyncProg tears down the job's shared objects.
' The routines share module state (CurJobItem, the Hist entries indexed by root number,
' ActnRuleNum, ActnFileName and ActnFlags), so callers must have set up the current item first.
' CanCopySecurity writes its decision into the destination's Hist entry, and FileCopySecurity
' loads the source descriptor only when Hist holds none yet.
#Region "Namespace Imports"

Imports System.Math
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncDBLib
Imports SyncQMgrLib
Imports SyncUtilLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports MELRADEXLicenseLib4
Imports MELRADEXEnumLib.MFTEnums
Imports SyncCommonLib.SyncCommon
Imports QuaroTo
Imports MELRADEXDBLib4
Imports Microsoft.Win32
Imports MELRADEXComServiceSetLib
Imports ZendaTec
Imports SyncObjSecurityLib
Imports MELRADEXWPFLib

#End Region

Partial Module SyncFiles

    ''' <summary>
    ''' Set by the first TerminateSyncProg call and never cleared here, so later calls return
    ''' without repeating the teardown.
    ''' </summary>
    Private m_TerminateStarted As Boolean

#Region "Private Routines"

    ''' <summary>
    ''' Returns True when the request was sent, even if the remote action failed and was only
    ''' logged, and also when there is no descriptor to send. Returns False when the source security
    ''' could not be loaded or when any exception was caught and logged.
    ''' </summary>
    Private Function FileCopySecurity(ByVal iSrc As Integer, ByVal iDest As Integer, _
                                ByVal DstPath As String, ByVal SecurityFlags As WinAPIs.SECURITY_INFORMATION, _
                                Optional ByVal IgnoreDestArchive As Boolean = False) As Boolean

        Dim Request As FileTaskRequest
        Dim Request2 As FileTaskRequest
        Dim ThisRtn As Integer

        Dim ArchiveRoot As Boolean
        Dim ActionResult As Integer
        Dim SDCopy As System.Security.AccessControl.CommonSecurityDescriptor
        Dim NewSD As System.Security.AccessControl.CommonSecurityDescriptor
        Dim ActnPath As ActionPath
        Dim iResult As Integer
        Dim tForm As SIDTransform_Flags

        Try
            ' The Finally pops this entry on every path, including the Exit Try taken on a source
            ' security error.
            ThisRtn = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.FileCopySecurity", RoutinePriorities.ProfileLevel12)

            ' IgnoreDestArchive lets the caller treat an archive destination as an ordinary one,
            ' which turns the request below from MergeSecurity into CopySecurity and leaves
            ' SecFlags unset.
            ArchiveRoot = CurJobItem.Roots(iDest).IsArchiveRoot And Not IgnoreDestArchive

            ' When either side is an archive, the caller's SecurityFlags are replaced by owner,
            ' DACL and SACL together, so these three parts are always loaded and sent.
            If CurJobItem.Roots(iSrc).IsArchiveRoot OrElse ArchiveRoot Then
                SecurityFlags = WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or _
                                WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or _
                                WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
            End If
            ' The descriptor is loaded once per item and only while m_SourceSecurityError is
            ' clear. A failed load sets the flag, and while it stays set this and later calls exit
            ' early and return False.
            If Hist(iSrc).SecurityDescriptor Is Nothing Then
                If Not m_SourceSecurityError Then
                    m_SourceSecurityError = Not LoadSecurity(iSrc, SecurityFlags)
                End If
            End If
            If m_SourceSecurityError Then
                Exit Try
            End If

            ' By default the untranslated source descriptor is sent; only the two security-sync
            ' rule methods replace it with a translated one.
            SDCopy = Hist(iSrc).SecurityDescriptor
            'Need to translate SD individually for each folder/file sync'd because we dont know the source folder name otherwise
            If CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.SyncFoldersAndSecurity Or _
               CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.SyncFilesByContentAndAttributesAndSecurity Then
                NewSD = Nothing
                tForm = SIDTransform_Flags.SourceInheritDeny Or _
                        SIDTransform_Flags.SourceInheritOnly Or _
                        SIDTransform_Flags.SourceDefaultEnabled

                ' The transform flags, rule and both roots' services and servers go to the
                ' translation. A False result raises the generic security error, which the Catch
                ' logs before returning False; a True result may still leave NewSD as Nothing,
                ' which the check below handles.
                If MigratePro.TranslateSecurity(CurJobItem.Roots(iDest).ComService, CurJobItem.Roots(iDest).Server, _
                                      CurJobItem.Roots(iSrc).ComService, CurJobItem.Roots(iSrc).Server, _
                                      CurJobItem.Rules(ActnRuleNum), Hist(iSrc).SecurityDescriptor, _
                                      NewSD, iResult, tForm) Then
                    SDCopy = NewSD
                Else
                    Throw New Exception(MELRADEX_Msg(MsgNums.SecurityError))
                End If

            End If

            ' A missing descriptor counts as nothing to do rather than a failure, so callers carry
            ' on as if security were written.
            If SDCopy Is Nothing Then       'May be unable to read from or xlate to this server
                Return True
            End If

            ' The request carries a single path. Archive destinations get MergeSecurity instead of
            ' CopySecurity.
            Request = New FileTaskRequest(1)
            With Request
                .FileAction = ZendaTec.FileTaskRequest.ActionRequests.CopySecurity
                If ArchiveRoot Then
                    .FileAction = ZendaTec.FileTaskRequest.ActionRequests.MergeSecurity
                End If
            End With
            With Request.ActionPaths(0)
                .ActionResult = ActionPath.ActionResults.NotPerformed
                .ComServiceAccessName = CurJobItem.Roots(iDest).ComServiceName
                .ComServerName = CurJobItem.Roots(iDest).ComService.ComServerName
                .SuperOpenParams = New ZendaTec.MELRADEXFileRequest2
                ' Path flags start as Dir and gain UseChangeJournal and ReadOnly from the
                ' destination root's settings, so the service opens the path the same way the root
                ' is configured.
                .Flags = ActionPath.ActionPathFlags.Dir
                If CurJobItem.Roots(iDest).UseChangeJournal Then .Flags = .Flags Or ActionPath.ActionPathFlags.UseChangeJournal
                If (CurJobItem.Roots(iDest).Flags And &H40000) <> 0 Then .Flags = .Flags Or ActionPath.ActionPathFlags.ReadOnly
                ' Agent registration values and path credentials all come from the destination
                ' root, because the request runs on that root's service.
                .AgentReg1 = CurJobItem.Roots(iDest).AgentServer.AgentReg1S
                .AgentReg2 = CurJobItem.Roots(iDest).AgentServer.AgentReg2S
                .PathUserId = CurJobItem.Roots(iDest).PathUserId
                .PathPassword = CurJobItem.Roots(iDest).PathPassword
            End With
            With Request.ActionPaths(0).SuperOpenParams
                .SecInfo = SecurityFlags
                If ArchiveRoot Then
                    ' Only archive destinations set SecFlags: backup disk and tape archives mark
                    ' the DACL as backup, and every other archive type marks it as clean.
                    Select Case Hist(iDest).ArchiveType
                        Case MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes.BackupDisk, MELRADEXEnumLib.MELRADEXEnums.ArchInternalTypes.BackupTape
                            .SecFlags = MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_DACL_IS_BACKUP
                        Case Else
                            .SecFlags = MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags.MELRADEX_DACL_IS_CLEAN
                    End Select
                End If

                'NTFS ACLs
                ReDim .SecurityDescriptor(SDCopy.BinaryLength)
                ' The descriptor is serialized into the request's byte array from offset 0, sized
                ' from BinaryLength.
                SDCopy.GetBinaryForm(.SecurityDescriptor, 0)
            End With

            ' The reply reports failure either as a live exception in ex or as serialized data in
            ' exData. Either one is rethrown, so transport errors reach the Catch and are logged
            ' there.
            Request2 = CurJobItem.Roots(iDest).ComService.FileIOFileTaskRequest(Request, True)
            If Not Request2.ex Is Nothing Then
                Throw Request2.ex
            ElseIf Not Request2.exData Is Nothing Then
                Throw Request2.exData.CreateMELRADEXException(cMELRADEX)
            End If
            ActionResult = Request2.ActionPaths(0).ActionResult
            ' A non-success result is logged, not thrown. A missing file or path is a warning; any
            ' other error is an action failure with node details and the Security alert filter.
            ' Both cases still return True.
            If ActionResult <> ActionPath.ActionResults.Success Then
                ActnPath = Request2.ActionPaths(0)
                Select Case ActnPath.ResultEx.ErrNumber
                    Case FILE_Exceptions.FILE_NOTFOUND, FILE_Exceptions.FILE_PATHNOTFOUND
                        cSyncCommon.LogEvent(EventSeverity.Warning, EventCategory.SyncFailure, _
                                MELRADEX_Msg(MsgNums.NoSecurityChangeOnSkip), #1/1/1900#, _
                                CurJobItem.Roots(iDest).PathFromRoot(True, True, False, True), , CurJobItem.Roots(iDest).ComServiceName, _
                                , , , CurJobItem.Id, False, , , _
                                CurJobItem.Roots(iDest).PathNum)
                    Case Else
                        cSyncCommon.LogEvent(EventSeverity.ActionFailure, EventCategory.SyncFailure, _
                                MELRADEX_Msg(MsgNums.NoSecurityChangeOnSkip), #1/1/1900#, _
                                CurJobItem.Roots(iDest).PathFromRoot(True, True, False, True), , CurJobItem.Roots(iDest).ComServiceName, _
                                , , , CurJobItem.Id, False, , , _
                                CurJobItem.Roots(iDest).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                                "[" & CurJobItem.Roots(iDest).ComService.DisplayName(False) & "]" & CurJobItem.Roots(iDest).PathFromRoot(True, True, False, False), _
                                AlertFilter_FilterTypes.Security)
                End Select

            End If
            Return True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)

            ' Exceptions from anything in the Try, including the translation and the service call,
            ' are logged with the FileCopy alert filter, then control falls through to Return
            ' False.
            cSyncCommon.LogEvent(EventSeverity.ActionException, EventCategory.SyncException, _
                    MELRADEX_Msg(MsgNums.NoSecurityChangeOnException), #1/1/1900#, _
                    CurJobItem.Roots(iDest).PathFromRoot(True, True, False, True), , CurJobItem.Roots(iDest).ComServiceName, _
                    , , , CurJobItem.Id, False, , , _
                    CurJobItem.Roots(iDest).PathNum, CurJobItem.CurrentNodeItem(True, True), _
                    "[" & CurJobItem.Roots(iDest).ComService.DisplayName(False) & "]" & CurJobItem.Roots(iDest).PathFromRoot(True, True, False, False), _
                    AlertFilter_FilterTypes.FileCopy)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Tears down in a fixed order: raise TerminateProg, cancel the queued job, release the locking
    ''' controller, stop the watch, then save history and complete the job set. After that it sends
    ''' pending alerts, disposes the queue manager, progress, service set, volumes and server set,
    ''' and last the archive rules and the database connection. Each disposed object is set to
    ''' Nothing so that Nothing checks see it as gone.
    ''' </summary>
    Private Sub TerminateSyncProg()

        Dim ThisRtn As Integer
        Dim JobName As String
        Dim dictRelationNames As Dictionary(Of Integer, String)
        Dim xServer As QuaroTo.MELRADEXServerItem

        Try
            ThisRtn = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.TerminateSyncProg", RoutinePriorities.ProfileLevel12)

            ' The flag is set before any work, so a second call returns at once even if the
            ' first failed part way; Exit Sub still runs Finally and pops ThisRtn.
            If m_TerminateStarted Then Exit Sub
            m_TerminateStarted = True

            ' TerminateProg is set while holding the write queue lock, when the watch exists,
            ' so writers under that lock see a consistent value.
            If Not cSyncWatch Is Nothing Then cSyncWatch.WriteQueueCollectionLock.WaitOne()
            TerminateProg = True
            If Not cSyncWatch Is Nothing Then cSyncWatch.WriteQueueCollectionLock.ReleaseMutex()

            If Not cQueueMgr Is Nothing Then
                ' Queued work is cancelled before the locking controller and the watch are torn
                ' down.
                cQueueMgr.CancelJob(False, True)
            End If

            If Not g_LockingController Is Nothing Then
                ' PendingLocksChanged is signalled before Dispose so that anything waiting on that
                ' event wakes up before the controller goes away.
                g_LockingController.PendingLocksChanged.Set()
                g_LockingController.Dispose()
                g_LockingController = Nothing
            End If

            If Not cSyncWatch Is Nothing Then
                cSyncWatch.TerminateSyncWatch()
            End If

            ' Empty defaults let the alert step below run even when no job set exists.
            JobName = ""
            dictRelationNames = New Dictionary(Of Integer, String)
            If Not JobSet Is Nothing Then
                JobName = JobSet.Name
                dictRelationNames = JobSet.RelationNames
                'If job stops before Schedule runs, cAdoNet is Nothing
                If Not cAdoNet Is Nothing Then
                    ' History is saved while the job set still exists, before Completed and
                    ' Dispose.
                    SaveHistoryTables(True, True, 0)
                End If
                JobSet.Completed()

                JobSet.Dispose()
                JobSet = Nothing
                cSyncCommon.ServerLogAgent = Nothing
            End If
            ' Gather-collect and preview runs send no pending alerts.
            If SyncRunMode <> SyncRunModes.GatherCollect And
               SyncRunMode <> SyncRunModes.Preview Then
                cSyncCommon.cAlertMessage.SendPendingAlerts(True, JobName, dictRelationNames)
            End If

            If Not cQueueMgr Is Nothing Then
                cQueueMgr.Dispose()
                cQueueMgr = Nothing
            End If

            If Not ServiceSet Is Nothing Then
                ' cProgress is disposed only inside this block, so it stays alive when ServiceSet
                ' is already Nothing.
                If Not cProgress Is Nothing Then
                    cProgress.Dispose()
                    cProgress = Nothing
                End If
                ServiceSet.Dispose()
                ServiceSet = Nothing
            End If

            If Not ServerSet Is Nothing Then
                ' Each server's Volumes is cast to VolumeSet and disposed before the server set
                ' itself.
                For Each xServer In ServerSet.Servers
                    If Not xServer.Volumes Is Nothing Then
                        CType((xServer.Volumes), VolumeSet).Dispose()
                    End If
                Next
                ServerSet.Dispose()
                ServerSet = Nothing
            End If

            'In case error is in include files, which are closed later.
            Try

                ' Failures in this inner block are only attached and do not reach the outer Catch,
                ' so the remaining teardown result and the routine pop are unaffected.
                If Not cArchiveRuleSet Is Nothing Then
                    cArchiveRuleSet.Dispose()
                    cArchiveRuleSet = Nothing
                End If

                CurJobItem = Nothing
                cRuleSet = Nothing
                JobSet = Nothing

                If Not cAdoNet Is Nothing Then
                    If Not cSyncCommon Is Nothing Then
                        cSyncCommon.LogEvent()  'Clear last event
                    End If

                    cAdoNet.Dispose()
                    cAdoNet = Nothing
                End If
                Exit Try
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
                Exit Try
            End Try

            Exit Try
        Catch ex As Exception
            ' With no database connection left to log into, the error is shown as a critical
            ' notification; otherwise a debug notification is used.
            If cAdoNet Is Nothing Then
                MELRADEX_AssertNotify(ex, , , MsgBoxStyle.Critical)
            Else
                AssertDebugNotify(ex)
            End If
            Exit Try
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when both volumes preserve case and the destination root does not ignore
    ''' case; if any of the three fails it returns False. The ByRef arguments are only read.
    ''' </summary>
    Private Function CompareCase(ByRef RootSource As Integer, ByRef RootDest As Integer) As Boolean

        'determine whether to send FileMessageFlags.IgnoreCase to SPIFileIO

        If Not CurJobItem.Roots(RootSource).Volume.CasePreserved OrElse _
           Not CurJobItem.Roots(RootDest).Volume.CasePreserved OrElse _
           CurJobItem.Roots(RootDest).IgnoreCase Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Decides whether security should be written from Src to Dst under the current rule, returning
    ''' the answer and, unless IgnoreMask is set, storing it in Hist(Dst).WriteSecurity.
    ''' WriteSecurityAfter is set to True on every call and can be lowered only for archive
    ''' destinations. Encrypted source items qualify only when the destination is an archive.
    ''' Example: two non-archive roots on servers where IsNetwareNet is False, with a rule mask
    ''' other than RuleCopyNoSecurity, give True when both volumes have PersistentACLs.
    ''' </summary>
    Friend Function CanCopySecurity(ByVal Src As Integer, ByVal Dst As Integer, _
                                Optional ByVal IgnoreMask As Boolean = False, Optional ByVal RealFolder As Boolean = False) As Boolean

        Dim WriteSec As Boolean

        WriteSec = False
        Hist(Dst).WriteSecurityAfter = True
        If CurJobItem.Roots(Dst).Permissions Then
            If (Hist(Src).Attr And FileAttributes.Encrypted) = 0 OrElse _
             CurJobItem.Roots(Dst).IsArchiveRoot Then

                ' For an archive destination, WriteSecurityAfter becomes the inverse of
                ' PersistentACLs. WriteSec follows CopySecurityToArchive, and for a real folder it
                ' additionally needs one of the two folder archive flags.
                If CurJobItem.Roots(Dst).IsArchiveRoot Then
                    If Not IgnoreMask Then
                        Hist(Dst).WriteSecurityAfter = Not CurJobItem.Roots(Dst).Volume.PersistentACLs
                    End If
                    WriteSec = CBool(CurJobItem.Rules(ActnRuleNum).Flags And RuleFlags.CopySecurityToArchive)
                    If RealFolder Then
                        If WriteSec Then 'get rid of warning when no change
                            WriteSec = CBool(CurJobItem.Rules(ActnRuleNum).Flags And (RuleFlags.CopyFolderSecurityToArchive Or RuleFlags.CopyFolderSecurityFromArchive))
                        End If
                    End If
                ElseIf CurJobItem.Roots(Src).IsArchiveRoot Then
                    ' Needs a destination with persistent ACLs or with IsNetwareNet set. The
                    ' expression groups as (CopySecurityFromArchive And Not RealFolder) OrElse
                    ' Restore, so a restore run copies security even for real folders and without
                    ' the rule flag.
                    If CurJobItem.Roots(Dst).Volume.PersistentACLs Or CurJobItem.Roots(Dst).Server.IsNetwareNet Then
                        WriteSec = CBool(CurJobItem.Rules(ActnRuleNum).Flags And RuleFlags.CopySecurityFromArchive) And Not RealFolder OrElse _
                                   SyncRunMode = SyncRunModes.Restore
                    End If
                ElseIf CurJobItem.Roots(Src).Server.IsNetwareNet Or _
                        CurJobItem.Roots(Dst).Server.IsNetwareNet Then 'for posix permissions
                    ' When only one side has IsNetwareNet set, WriteSec stays False; both sides
                    ' need it, plus either IgnoreMask or the CopySecurityFromUnix rule flag.
                    If (CurJobItem.Roots(Src).Server.IsNetwareNet And CurJobItem.Roots(Dst).Server.IsNetwareNet) AndAlso _
                     (IgnoreMask Or CBool(CurJobItem.Rules(ActnRuleNum).Flags And RuleFlags.CopySecurityFromUnix)) Then
                        If Not IgnoreMask Then
                            Hist(Dst).WriteSecurityAfter = True
                        End If
                        WriteSec = True
                    End If
                Else
                    ' IgnoreMask overrides a RuleCopyNoSecurity mask, so a forced check still
                    ' copies between two roots with persistent ACLs.
                    If Not (CurJobItem.Rules(ActnRuleNum).PermissionMask = RuleItem.PermissionMaskEnum.RuleCopyNoSecurity And Not IgnoreMask) Then
                        If CurJobItem.Roots(Src).Volume.PersistentACLs And CurJobItem.Roots(Dst).Volume.PersistentACLs Then
                            If Not IgnoreMask Then
                                Hist(Dst).WriteSecurityAfter = True
                            End If
                            WriteSec = True
                        End If
                    End If
                End If
            End If
        End If

        If Not IgnoreMask Then Hist(Dst).WriteSecurity = WriteSec
        Return WriteSec

    End Function

    ''' <summary>
    ''' Returns the root index to use as the source among the rule's destination roots, or 0 when no
    ''' root is chosen. It gathers per-root evidence: date changes, the newest date, attribute and
    ''' name changes, size differences and trigger timing. Fixed precedence rules then turn that
    ''' evidence into one index.
    ''' </summary>
    Private Function GetMultiWaySourcePath(ByVal Rule As RuleItem, _
                                           ByVal TriggerRequest As ZendaTec.FileTaskRequest, _
                                           ByRef NewFileName As String) As Integer

        Dim Index1 As Integer
        Dim Index2 As Integer
        Dim HistDate As Long
        Dim NewDate As Integer
        Dim BuildDateNum As Integer
        Dim NumDelChanges As Integer
        Dim NumAddChanges As Integer
        Dim DateChgPath As Integer
        Dim NewFileNum As Integer
        Dim NewAttrNum As Integer
        Dim HighDateSize As Long
        Dim SmallFileName As Integer
        Dim SizeVaries As Boolean
        Dim CaseChgPath As Integer
        Dim UseFileMatch As Boolean

        GetMultiWaySourcePath = 0

        Try
            'Set source as path that first detected the change
            If Len(NewFileName) > 0 AndAlso TriggerRequest.TriggerPathIdx >= 0 Then

                GetMultiWaySourcePath = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).RootIndex
                Exit Try

            End If

            Dim PreferTriggerPath As Boolean
            ' Only non-folder-scan triggers start as preferred, and the journal check below can
            ' withdraw that preference.
            PreferTriggerPath = Not TriggerRequest.IsFolderScan

            'Need to set change journal case with highest index and no date changes also
            For Index1 = 1 To Rule.NumDestRoots
                ' Rule(Index1) maps a rule position to a root index. Only roots with a valid
                ' folder take part, and archive roots take part only for CleanupArchive.
                Index2 = Rule(Index1)
                If CurJobItem.Roots(Index2).IsFolderValid Then
                    If ActnMethod = RuleMethods.CleanupArchive OrElse _
                       Not CurJobItem.Roots(Index2).IsArchiveRoot Then
                        ' A date change is a file whose AlterDate differs from OrigDate, or a
                        ' folder that appeared or vanished (exactly one of the two dates is zero).
                        ' Deletes and DateChgPath are tracked only for SyncMirror, so DateChgPath
                        ' holds the last such root; additions are counted for every method.
                        If (((Hist(Index2).Attr And FileAttributes.Directory) = 0 AndAlso _
                            CompareFT(Hist(Index2).AlterDate, Hist(Index2).OrigDate) <> 0) OrElse _
                            ((Hist(Index2).Attr And FileAttributes.Directory) <> 0 AndAlso _
                             ((Hist(Index2).AlterDate = 0 AndAlso Hist(Index2).OrigDate <> 0) OrElse _
                              (Hist(Index2).AlterDate <> 0 AndAlso Hist(Index2).OrigDate = 0)))) Then
                            BuildDateNum = BuildDateNum + 1
                            If ActnMethod = RuleMethods.SyncMirror Then
                                If Hist(Index2).AlterDate = 0 Then NumDelChanges = NumDelChanges + 1
                                DateChgPath = Index2
                            End If
                            If Hist(Index2).AlterDate <> 0 AndAlso Hist(Index2).OrigDate = 0 Then
                                NumAddChanges = NumAddChanges + 1
                            End If
                        End If
                        If Hist(Index2).AlterDate <> 0 Then
                            ' Only on all-NTFS jobs: the first file's size is kept and SizeVaries
                            ' records any different size. SmallFileName moves to the root whose
                            ' AccessDate is later after integer division by 1000000.
                            If ((Hist(Index2).Attr And FileAttributes.Directory) = 0) AndAlso CurJobItem.AllNTFSVolumes Then
                                If HighDateSize = 0 Then
                                    HighDateSize = Hist(Index2).FileSize
                                    SmallFileName = Index2
                                Else
                                    If Hist(Index2).FileSize <> HighDateSize Then SizeVaries = True
                                    If Hist(Index2).AccessDate \ 1000000 > Hist(SmallFileName).AccessDate \ 1000000 Then
                                        SmallFileName = Index2
                                    End If
                                End If
                            End If
                            ' When CompareFT returns 1 the root becomes the newest so far.
                            ' UseFileMatch is set when a later file's date differs from the newest
                            ' one seen, and also when a root lacks the item (AlterDate is 0).
                            NewDate = CompareFT(Hist(Index2).AlterDate, HistDate)
                            If NewDate <> 0 AndAlso HistDate <> 0 AndAlso _
                               (Hist(Index2).Attr And FileAttributes.Directory) = 0 Then UseFileMatch = True
                            If NewDate = 1 Then
                                NewFileNum = Index2
                                HistDate = Hist(Index2).AlterDate
                            End If
                            ' Changes in the ReadOnly, Hidden, System or Directory bits mark
                            ' NewAttrNum unless the rule forces attributes for that item kind.
                            ' Folders also need Directory in IncludeAttr.
                            If Hist(Index2).OrigDate <> 0 Then  'Attr not updated in Mark
                                If Hist(Index2).Attr And FileAttributes.Directory Then
                                    If ((Rule.IncludeAttr And FileAttributes.Directory)) AndAlso _
                                        ((Hist(Index2).Attr Xor Hist(Index2).OrigAttr) And (FileAttributes.ReadOnly Or FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Directory)) And _
                                        Not (Rule.FolderForceAttrOn Or Rule.FolderForceAttrOff) Then
                                        NewAttrNum = Index2
                                    End If
                                ElseIf ((Hist(Index2).Attr Xor Hist(Index2).OrigAttr) And (FileAttributes.ReadOnly Or FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.Directory)) And _
                                    Not (Rule.ForceAttrOn Or Rule.ForceAttrOff) Then
                                    NewAttrNum = Index2
                                End If
                                ' A root whose stored name, or ActnFileName when none is stored,
                                ' differs from HistoricalFileName is remembered as CaseChgPath.
                                If Len(HistoricalFileName) > 0 Then
                                    If Len(Hist(Index2).FileName) > 0 Then
                                        If Hist(Index2).FileName <> HistoricalFileName Then
                                            CaseChgPath = Index2
                                        End If
                                    Else
                                        If ActnFileName <> HistoricalFileName Then
                                            CaseChgPath = Index2
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            UseFileMatch = True
                        End If
                        If TriggerRequest.TriggerPathIdx >= 0 Then
                            'Dont sync other roots during folder scan during Journal sync 1 path/folder
                            If PreferTriggerPath AndAlso _
                               TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).RootIndex = Index2 AndAlso _
                              Not CurJobItem.SavesHistory Then
                                Dim RootItem As VolumeInfo
                                RootItem = CurJobItem.Roots(TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).RootIndex).Volume
                                If Not RootItem Is Nothing Then
                                    If (Hist(Index2).CreateDate > RootItem.LastJournalEventTime OrElse _
                                            Hist(Index2).AlterDate > RootItem.LastJournalEventTime) Then
                                        PreferTriggerPath = False
                                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("File {0} modified or created after trigger journal entry.", Hist(Index2).FileName), True)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Example for SyncMirror: root 2 deleted and root 3 changed give BuildDateNum 2,
            ' NumDelChanges 1 and DateChgPath 3. Because 2 > 1 and NewFileNum is set, NewFileNum
            ' wins. With only root 2 deleted, BuildDateNum is 1 and no add, so DateChgPath 2
            ' stands.
            GetMultiWaySourcePath = DateChgPath
            If BuildDateNum > 1 AndAlso NewFileNum <> 0 AndAlso BuildDateNum > NumDelChanges Then
                GetMultiWaySourcePath = NewFileNum
            End If
            If BuildDateNum = 1 AndAlso NumAddChanges = 1 AndAlso NewFileNum <> 0 Then
                GetMultiWaySourcePath = NewFileNum
            End If

            ' History jobs fall back only when nothing is chosen yet, in this order: newest file,
            ' attribute change, preferred trigger, name change, differing size. Jobs without
            ' history ignore the date-change result and choose by preferred trigger, newest file
            ' or differing size.
            If CurJobItem.SavesHistory Then
                If GetMultiWaySourcePath = 0 Then
                    If UseFileMatch Then
                        GetMultiWaySourcePath = NewFileNum
                    ElseIf NewAttrNum <> 0 Then
                        GetMultiWaySourcePath = NewAttrNum
                    ElseIf TriggerRequest.TriggerPathIdx >= 0 AndAlso PreferTriggerPath Then
                        GetMultiWaySourcePath = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).RootIndex
                    ElseIf CaseChgPath <> 0 Then
                        GetMultiWaySourcePath = CaseChgPath
                    ElseIf SizeVaries Then
                        GetMultiWaySourcePath = SmallFileName
                    Else
                        GetMultiWaySourcePath = 0
                    End If
                End If
            Else
                If TriggerRequest.TriggerPathIdx >= 0 AndAlso PreferTriggerPath Then
                    GetMultiWaySourcePath = TriggerRequest.ActionPaths(TriggerRequest.TriggerPathIdx).RootIndex
                ElseIf UseFileMatch Then
                    GetMultiWaySourcePath = NewFileNum
                ElseIf SizeVaries Then
                    GetMultiWaySourcePath = SmallFileName
                Else
                    GetMultiWaySourcePath = 0
                End If
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            ' Runs on the exception path as well, and logs only when a root was actually selected.
            If cMELRADEX.cMELRADEXLog.LogIsActive AndAlso GetMultiWaySourcePath > 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Selected RootIdx={0}, Root={1}", GetMultiWaySourcePath, CurJobItem.Roots(GetMultiWaySourcePath).Item(False)) & vbCrLf & _
                  String.Format("TriggerPathIdx={0}, HiDateIdx={1}, NumDateChanges={2}, NumDelChanges={3}, NumAddChanges={4}, DateChgPath={5}, HiDateVaries={6}, CaseChgPath={7}", _
                                TriggerRequest.TriggerPathIdx, NewFileNum, BuildDateNum, NumDelChanges, NumAddChanges, DateChgPath, UseFileMatch, CaseChgPath), True)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Sets FileAction on every root's Hist entry and ORs in HistFlag; with SkipInvalidPaths, roots
    ''' without a valid folder are left alone. The default HistFlag adds no bits, and the ByRef
    ''' arguments are only read.
    ''' </summary>
    Private Sub SetFileActionAll(ByRef Action As SyncActions, _
                 Optional ByRef HistFlag As ActionPath.FileHistoryFlags = Nothing, _
                 Optional ByRef SkipInvalidPaths As Boolean = False)

        Dim Index2 As Integer

        With CurJobItem
            For Index2 = 1 To .Roots.Count
                If .Roots(Index2).IsFolderValid OrElse Not SkipInvalidPaths Then
                    Hist(Index2).FileAction = Action
                    Hist(Index2).Flags = Hist(Index2).Flags Or HistFlag
                End If
            Next Index2
        End With

    End Sub

    ''' <summary>
    ''' ORs ArchiveDeleteOldVers into the shared ActnFlags when a valid archive root with
    ''' ArchiveClean still holds the item. Several matching roots set the same bit once, and the bit
    ''' is never cleared here. Nothing is marked for jobs with a restore rule, without archive
    ''' roots, or whose rule set has subfolder references.
    ''' </summary>
    Private Sub MarkDeletesToCleanArchive()
        Dim ThisRtn As Integer
        Dim Index1 As Integer

        Try
            ThisRtn = cMELRADEX.MELRADEX_RoutinePush("SyncFiles.MarkDeletesToCleanArchive", RoutinePriorities.ProfileLevel12)

            If CurJobItem.HasRestoreRule OrElse Not CurJobItem.HasArchiveRoots Then Exit Try
            If cRuleSet.HasSubfolderReferences Then Exit Try

            For Index1 = 1 To CurJobItem.Roots.Count
                With CurJobItem.Roots(Index1)
                    If .IsArchiveRoot Then
                        If .ArchiveClean Then
                            If .IsFolderValid AndAlso Hist(Index1).AlterDate <> 0 Then
                                ActnFlags = ActnFlags Or FileTaskRequest.FileActionsFlags.ArchiveDeleteOldVers
                                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Marking Archive item to delete because no rule applies. Path={0}", CurJobItem.SubDir & ActnFileName), True)
                            End If
                        End If
                    End If
                End With
            Next Index1

            Exit Try
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(ThisRtn)
        End Try

    End Sub

#End Region

End Module
