' Compares and loads file security descriptors for a sync job, feeds file task requests into the
' queue manager and drains its completed requests. QueueFileTaskRequest adjusts delta-copy flags
' across a request's paths and throttles until the queue has room. When the rule copies security,
' it loads source security through LoadSecurity, translates it for each destination and hands the
' request to cQueueMgr. While throttled it calls ProcessCompletedFileTasks, which handles
' completed file tasks and then reconciles completed journal items with the Queue database table
' under the LockTables mutex. CompareSecurity reads the descriptors cached in Hist and records
' destination change flags there. CurJobItem is shared module state that QueueFileTaskRequest
' switches to the request's relation and restores afterward.
Imports SyncCommonLib.SyncCommon
Imports System.IO
Imports DorleTra.MELRADEX_MsgManager
Imports DorleTra
Imports MELRADEXDBLib4
Imports ZendaTec
Imports MELRADEXEnumLib
Imports SyncDBLib
Imports MELRADEXLicenseLib4
Imports SyncQMgrLib
Imports SyncObjSecurityLib
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.DirectoryServices.AccountManagement
Imports MELRADEXWPFLib
Imports QuaroTo
Imports MELRADEXComServiceSetLib
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Security.Principal

Partial Module SyncFiles

  ''' <summary>
  ''' Returns True when the destination's security matches the source or the compare is skipped.
  ''' Returns False when they differ, when the destination descriptor is missing, when translation
  ''' fails or when an exception is caught. On a difference it sets FHDestSecurityChng,
  ''' FHDestAuditChng or FHDestOwnerChng on Hist(iDest), according to which parts the rule copies.
  ''' </summary>
  Private Function CompareSecurity(ByVal iDest As Integer, TriggerRequest As FileTaskRequest) As Boolean
    Const sFn As String = "SyncFiles.CompareSecurity"
    Dim iSts As Integer
    Dim IsSecurityReq As Boolean
    Dim iBytes As Int32
    Dim retvalue As Boolean = False
    Dim SrcSecDesc As CommonSecurityDescriptor = Nothing

    Try
      iSts = cMELRADEX.MELRADEX_RoutinePush(sFn)

      'See if USN says that this scan was limited to security changes
      For Each Path As ActionPath In TriggerRequest.ActionPaths
        ' One nonzero USN on any path is enough to treat the request as journal-driven, so the
        ' loop stops at the first one.
        If Path.USN <> 0 Then
          IsSecurityReq = True
          Exit For
        End If
      Next
      ' For a journal-driven file change between non-NetWare servers, the compare is skipped
      ' unless MonReason carries the 2048 bit named in the log message. Folder scans are not
      ' skipped here.
      If IsSecurityReq AndAlso Not TriggerRequest.IsFolderScan _
      AndAlso Not CurJobItem.Roots.Item(iSrc).Server.IsNetwareNet _
      AndAlso Not CurJobItem.Roots.Item(iDest).Server.IsNetwareNet _
      AndAlso (TriggerRequest.MonReason And 2048US) = 0US Then
        cMELRADEX.cMELRADEXLog.InsertMsg("Security not compared because of lack of USN_REASON_SECURITY_CHANGE flag. ", True)
        retvalue = True
        Return retvalue
      End If

      'Performance optimization: Return if the security descriptor has not changed since our last scan
      If Not CurJobItem.Roots.Item(iSrc).Server.IsVista _
            AndAlso Not CurJobItem.Roots.Item(iDest).Server.IsVista _
            AndAlso Not CurJobItem.Roots.Item(iSrc).Server.IsNetwareNet _
            AndAlso Not CurJobItem.Roots.Item(iDest).Server.IsNetwareNet _
            AndAlso Not CurJobItem.Roots.Item(iSrc).IsArchiveRoot _
            AndAlso Not CurJobItem.Roots.Item(iDest).IsArchiveRoot _
            AndAlso Hist(iSrc).AccessDate <= CurJobItem.ScanSecurDate _
            AndAlso Hist(iDest).AccessDate <= CurJobItem.ScanSecurDate Then
        ' Reached only when neither root is Vista, NetWare or an archive root and both AccessDate
        ' values are no later than ScanSecurDate. All three are FILETIME values, hence
        ' FromFileTimeUtc in the log.
        cMELRADEX.cMELRADEXLog.InsertMsg("Security not compared because of no recent change. " + vbCrLf _
                               + "UTC Rel.ScanSecurDate=" + DateTime.FromFileTimeUtc(CurJobItem.ScanSecurDate).ToString _
                               + ", UTC Source AccessDate=" + DateTime.FromFileTimeUtc(Hist(iSrc).AccessDate).ToString _
                               + ", UTC Dest AccessDate=" + DateTime.FromFileTimeUtc(Hist(iDest).AccessDate).ToString _
                               + ", iDest=" + CStr(iDest), True)
        retvalue = True
        Return retvalue
      Else
        ' Otherwise the cached source descriptor is needed. With none loaded there is nothing to
        ' compare, so the result is treated as a match.
        SrcSecDesc = Hist(iSrc).SecurityDescriptor
        If SrcSecDesc Is Nothing Then
          retvalue = True
          Return retvalue
        End If
      End If

      Dim PermissionMask As RuleItem.PermissionMaskEnum
      ' The rule's bits decide which descriptor parts are compared, and archive roots override
      ' them to copy everything.
      PermissionMask = CurJobItem.Rules(ActnRuleNum).PermissionMask

      'If Archive root, use RuleCopyAllSecurityObj
      If CurJobItem.Roots.Item(iSrc).IsArchiveRoot OrElse CurJobItem.Roots.Item(iDest).IsArchiveRoot Then
        PermissionMask = RuleItem.PermissionMaskEnum.RuleCopyAllSecurityObj
      End If
      ' SecurInfo is built from the mask. For example, RuleCopyOwner plus RuleCopyPermissions
      ' gives OWNER_SECURITY_INFORMATION Or DACL_SECURITY_INFORMATION and leaves the SACL out of
      ' the compare.
      Dim SecurInfo As WinAPIs.SECURITY_INFORMATION = 0
      If (PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing) <> 0 Then
        SecurInfo = SecurInfo Or WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
      End If
      If (PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner) <> 0 Then
        SecurInfo = SecurInfo Or WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
      End If
      If (PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions) <> 0 Then
        SecurInfo = SecurInfo Or WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
      End If

      ' For copy-if-newer and copy-if-different rules, the source descriptor is first translated
      ' against the destination root's service and server, so the compare sees the translated
      ' form. UseNewOwnerForSystem is added here but not in the translation done in
      ' QueueFileTaskRequest.
      If CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.CopyToIfNewer OrElse CurJobItem.Rules(ActnRuleNum).Method = RuleMethods.CopyToIfDifferent Then
        Dim NewSrcSecDesc As CommonSecurityDescriptor = Nothing
        Dim outflags As MELRADEXEnums.SIDTransform_Flags = MELRADEXEnums.SIDTransform_Flags.OverrideDNSDomainNotInDestForest Or MELRADEXEnums.SIDTransform_Flags.OverrideDNSDomainNotInSourceForest Or MELRADEXEnums.SIDTransform_Flags.OverrideSourceServerName Or MELRADEXEnums.SIDTransform_Flags.UseNewOwnerForSystem
        If MigratePro.TranslateSecurity(CurJobItem.Roots.Item(iDest).ComService, CurJobItem.Roots.Item(iDest).Server, _
            CurJobItem.Roots.Item(iSrc).ComService, CurJobItem.Roots.Item(iSrc).Server, _
            CurJobItem.Rules(ActnRuleNum), SrcSecDesc, _
            NewSrcSecDesc, iBytes, outflags) = True Then
          SrcSecDesc = NewSrcSecDesc
        Else
          ' TranslateSecurity can set IgnoreSecurityError in outflags. In that case the
          ' destination is flagged as changed and False is returned instead of throwing
          ' MELRADEX_Msg(4340).
          If outflags And MELRADEXEnums.SIDTransform_Flags.IgnoreSecurityError Then
            'In Options - Rules, can use flag NoTransSecur so that we complete the compare rather than aborting below
            retvalue = False
            Hist(iDest).Flags = Hist(iDest).Flags Or ActionPath.FileHistoryFlags.FHDestSecurityChng
          Else
            Throw New Exception(MELRADEX_Msg(4340))
          End If
          Return retvalue
        End If
      End If
      ' A missing destination descriptor counts as a difference, but no change flags are set for
      ' it.
      If Hist(iDest).SecurityDescriptor Is Nothing Then Return False

      'Compare security
      Dim DestSecurFile As New MELRADEXSecurityDescriptor
      DestSecurFile.SecurityDescriptor = Hist(iDest).SecurityDescriptor
      ' SecInfo carries the parts chosen above into the comparison.
      DestSecurFile.SecInfo = SecurInfo

      ' Descriptor dumps are written only at debug detail level.
      If cMELRADEX.cMELRADEXLog.DetailLevel And MELRADEXDefs.LogLevelDebug Then
        cMELRADEX.cMELRADEXLog.InsertMsg("Source SD: ", True)
        cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(SrcSecDesc), True)
        cMELRADEX.cMELRADEXLog.InsertMsg("Destination SD: ", True)
        cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(DestSecurFile.SecurityDescriptor), True)
      End If
      retvalue = DestSecurFile.CompareSecurity(SrcSecDesc)
      ' Each change flag is set only for a part the rule copies. For example, a mask with only
      ' RuleCopyPermissions sets FHDestSecurityChng alone.
      If retvalue = False Then
        If PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyPermissions Then
          Hist(iDest).Flags = Hist(iDest).Flags Or ActionPath.FileHistoryFlags.FHDestSecurityChng
        End If
        If PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyAuditing Then
          Hist(iDest).Flags = Hist(iDest).Flags Or ActionPath.FileHistoryFlags.FHDestAuditChng
        End If
        If PermissionMask And RuleItem.PermissionMaskEnum.RuleCopyOwner Then
          Hist(iDest).Flags = Hist(iDest).Flags Or ActionPath.FileHistoryFlags.FHDestOwnerChng
        End If
      End If
    Catch ex As Exception
      ' Exceptions are reported but not rethrown, so the caller receives retvalue as it stood,
      ' which is False unless it was set earlier.
      AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.Exclamation)
    Finally
      ' Runs on every exit, including the early Returns, so any False result is logged as a
      ' difference.
      If Not retvalue AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Security values differ. ", True)
      cMELRADEX.MELRADEX_RoutinePop(iSts)
    End Try

    Return retvalue
  End Function


  ''' <summary>
  ''' Reads the security of the current file at root iRoot for the requested SecurityFlags and
  ''' caches it in Hist(iRoot).SecurityDescriptor. Returns False if the path or its security can't
  ''' be read.
  ''' </summary>
  Private Function LoadSecurity(ByVal iRoot As Integer, ByVal SecurityFlags As WinAPIs.SECURITY_INFORMATION) As Boolean
    Const sFn As String = "SyncFiles.LoadSecurity"
    Dim iSts As Integer
    Dim Fd As MELRADEXFindDataMember = Nothing
    Dim sPath As String = ""

    Try
      iSts = cMELRADEX.MELRADEX_RoutinePush(sFn)
      If CurJobItem.Roots(iRoot).IsArchiveRoot Then
        ' Archive roots hold versions under built names, so the path is the root path, SubDir and
        ' the archived name for the selected version and type.
        sPath = CurJobItem.Roots(iRoot).Path & CurJobItem.SubDir _
          & ArchiveBuildName(ActnFileName, Hist(iRoot).ArchiveSelVer, Hist(iRoot).ArchiveType)
      Else
        ' Other roots use the item path from the root with any trailing backslash removed.
        sPath = cMELRADEX.MELRADEX_NoBackslashAtEnd(CurJobItem.Roots(iRoot).PathFromRoot(True, True, False))
      End If

      Dim sts As Integer
      'Don't want to follow link on directories with reparse points
      sts = CurJobItem.Roots(iRoot).GetFindData(sPath, Fd, True, SecurityFlags)
      ' A nonzero status is attached as the current error. For non-job sync objects, statuses 2
      ' and 3 are logged as warnings and any other status as a stopped, critical path error that
      ' also carries the PathErrors alert filter.
      If sts Then
        cMELRADEX.MELRADEX_ErrClear()
        cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, sts)
        If SyncObjType <> MELRADEXEnums.SyncObjectTypes.Jobs Then
          If sts = 2 OrElse sts = 3 Then
            cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Warning, MELRADEXCommon.EventCategory.Operations, MELRADEX_Msg(514), #1900-01-01#, sPath, , CurJobItem.Roots(iRoot).ComServiceName, , 0, 0, CurJobItem.Id, , True, -1, CurJobItem.Roots(iRoot).PathNum)
          Else
            cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Stopped Or MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.Operations, MELRADEX_Msg(514), #1900-01-01#, sPath, , CurJobItem.Roots(iRoot).ComServiceName, , 0, 0, CurJobItem.Id, , True, -1, CurJobItem.Roots(iRoot).PathNum, CurJobItem.CurrentNodeItem(True, True), "[" & CurJobItem.Roots(iRoot).ComService.DisplayName & "]" & sPath, MFTEnums.AlertFilter_FilterTypes.PathErrors)
          End If
        End If
        Return False
      End If
      ' A separate SecurityError in the returned data also fails the load, but without logging an
      ' event.
      If Fd.SecurityError <> 0 Then
        cMELRADEX.MELRADEX_ErrClear()
        cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, sts)
        Return False
      End If

      ' The container flag follows the directory attribute. When no security bytes came back, the
      ' cache keeps its prior value and True is still returned.
      If Not Fd.Security Is Nothing Then Hist(iRoot).SecurityDescriptor = New CommonSecurityDescriptor((Fd.dwFileAttributes And IO.FileAttributes.Directory) <> 0, (Fd.dwFileAttributes And IO.FileAttributes.Directory) <> 0, Fd.Security, 0)
      Return True

    Catch ex As Exception
      ' Unlike CompareSecurity, this function rethrows exceptions after notifying.
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iSts)
    End Try

  End Function


  ''' <summary>
  ''' Molds incoming requests to be compatible downstream, and transfers the request to the QMgr to be queued
  ''' </summary>
  ''' <param name="request"></param>
  Private Sub QueueFileTaskRequest(ByVal request As FileTaskRequest, Optional ByVal ForceQueue As Boolean = False)
    Const sFn As String = "SyncFiles.QueueFileTaskRequest"
    Dim iSts As Integer
    Dim StatusMsg As Boolean
    Dim DelayCopyWarn As Boolean
    Dim iBytes As Int32
    ' The caller's job item is saved so it can be paused during queuing and restored in Finally,
    ' since the request may belong to another relation.
    Dim PriorJobItem As JobItem = CurJobItem

    Try
      iSts = cMELRADEX.MELRADEX_RoutinePush(sFn & " ForceQueue=" & ForceQueue)

      With request
        'Adjust delta settings to the lowest denominator during a multi-source folder copy
        If .IsCopyAction AndAlso .FileAction <> FileTaskRequest.ActionRequests.UpdateOf Then
          Dim MinRDCVersion As Integer = -1
          Dim MinAgentVersion As Integer = -1
          ' Agents older than this packed minimum version disable deltas for the whole request.
          Dim MinFileSvcDLLVersion As Integer = cMELRADEX.BytesToInt(7, 2, 7, 10)
          Dim SvrCom As ComServiceItem
          Dim RDCVersion As Integer
          Dim MinimumRDCVersion As Integer
          For Each Path As ActionPath In .ActionPaths
            If Path.ActionResult = ActionPath.ActionResults.Success AndAlso ((Path.OpenFlags And MELRADEXFileRequest.MELRADEX_File_Request_Flags.FileRDCWanted) <> 0 OrElse Path.IsSourcePath) Then
              SvrCom = ServiceSet.FindServiceByComputerName(Path.ComServerName)
              RDCVersion = SvrCom.RDCVersion
              MinimumRDCVersion = SvrCom.MinimumRDCVersion

              ' The first qualifying path seeds both minimums. MinAgentVersion then tracks the
              ' highest MinimumRDCVersion any server demands.
              If MinRDCVersion < 0 Then
                MinRDCVersion = RDCVersion
                MinAgentVersion = MinimumRDCVersion
              End If
              If SvrCom.AgentVersion < MinFileSvcDLLVersion Then
                If SvrCom.AgentVersion = 0 Then
                  cMELRADEX.cMELRADEXLog.InsertMsg("Deltas suppressed because Agent Version is not available.", True)
                Else
                  cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deltas suppressed because AgentVersion={0} is not supported on {1}.", SvrCom.FileSvcDLLVersion, SvrCom.DisplayName), True)
                End If
                MinRDCVersion = 0
                Exit For
              ElseIf RDCVersion = 0 Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Deltas suppressed because RDC is not available on all paths.", True)
                MinRDCVersion = 0
                Exit For
              Else
                ' Example: path A has RDCVersion 3 and minimum 1, which gives MinRDC 3 and
                ' MinAgent 1. Path B has RDCVersion 2 and minimum 3, which lowers MinRDC to 2 and
                ' raises MinAgent to 3. Since 2 is below 3, deltas are dropped.
                If RDCVersion < MinRDCVersion Then MinRDCVersion = RDCVersion
                If RDCVersion < MinAgentVersion Then
                  cMELRADEX.cMELRADEXLog.InsertMsg("Deltas suppressed because RDC is not of the sufficient version on all paths.", True)
                  MinRDCVersion = 0
                  Exit For
                ElseIf MinimumRDCVersion > MinAgentVersion Then
                  MinAgentVersion = MinimumRDCVersion
                  If MinRDCVersion < MinAgentVersion Then
                    MinRDCVersion = 0
                    cMELRADEX.cMELRADEXLog.InsertMsg("Deltas suppressed because RDC is not of the sufficient version on all paths.", True)
                    Exit For
                  End If
                End If
              End If
            End If
          Next
          ' Zero means deltas are suppressed, so FileRDCWanted is cleared on each successful path.
          If MinRDCVersion = 0 Then
            For Each Path As ActionPath In .ActionPaths
              If Path.ActionResult = ActionPath.ActionResults.Success Then
                Path.OpenFlags = Path.OpenFlags And Not MELRADEXFileRequest.MELRADEX_File_Request_Flags.FileRDCWanted
              End If
            Next
          End If
        End If
      End With

      If PriorJobItem IsNot Nothing Then
        PriorJobItem.ScanPause()            'pause manual scans for file free time
      End If
      ' Throttling is bypassed when ForceQueue is set. dtDelayCopiesUntil is Static, so it
      ' persists across calls and holds copy requests back for one second after any call that had
      ' to delay a copy.
      If Not ForceQueue Then
        'Delay copies while deletes and renames still active. Otherwise, might have sharing problems, 
        '  do incorrect deletion, conflict during populate with incorrect delete, or copy to incorrect location during rename
        Static dtDelayCopiesUntil As Date = #1900-01-01#

        'Prevent flooding of the CompletedJrnlQueue by temp copies, which have priority
        Dim dtQueueWaitEnd As Date = Date.UtcNow.AddMinutes(10)
        Dim PrevStatusMsgState As Boolean
        ' The loop waits at most ten minutes and then queues anyway. Each pass blocks for up to
        ' one second on CompletedRequestReady.
        While Date.UtcNow <= dtQueueWaitEnd
          ' Cancellation abandons the request without queuing it, and Finally still restores the
          ' job item.
          If IsJobCanceling(SyncStsTypes.Completed) Then Return

          ' This records that some paths were invalid. On the first pass after they are all valid
          ' again, the loop exits and queues without the checks below.
          If CurJobItem.Roots.Count <> CurJobItem.Roots.NumValidPaths Then
            PrevStatusMsgState = True   'we know that we are paused due to dismounted volumes
          ElseIf PrevStatusMsgState Then
            Exit While
          End If

          Dim DelayRequest As Boolean = False
          ' With global copy delaying on and busy requests present, a copy waits if any successful
          ' path's service asks for delayed copies.
          If g_DelayFileCopies AndAlso request.IsCopyAction AndAlso cQueueMgr.NumBusyRequests > 0 Then
            For Each Path As ActionPath In request.ActionPaths
              If Path.ActionResult = ActionPath.ActionResults.Success AndAlso ServiceSet.FindServiceByComputerName(Path.ComServerNameUpper).DelayFileCopies Then
                DelayRequest = True
                DelayCopyWarn = True
                Exit For
              End If
            Next
          End If
          ' The request is queued when fewer than 50 are queued, it is not delayed, either fewer
          ' than 30 non-temp requests are delayed or fewer than 20 are queued, no queued folder
          ' delete affects it, and no copy hold is active. External-event requests and a folder
          ' trigger with FullQueue go through regardless.
          If cQueueMgr.RequestQueueCount < 50 AndAlso Not DelayRequest _
          AndAlso ((cQueueMgr.DelayedRequestCountForNonTemp < 30 OrElse cQueueMgr.RequestQueueCount < 20) AndAlso Not cQueueMgr.IsFolderDeleteQueued(request, False) _
              AndAlso (Not request.IsCopyAction OrElse Date.UtcNow >= dtDelayCopiesUntil)) _
          OrElse CBool(request.Flags And FileTaskRequest.RequestFlags.FTrbExternalEvent) _
          OrElse (g_TriggerRequest IsNot Nothing AndAlso g_TriggerRequest.IsFolder AndAlso g_TriggerRequest.ChangeEvent = MELRADEXEnums.MonitorChangeEvents.FullQueue) Then
            Exit While
          Else
            ' The progress message and queue diagnostics are emitted once per call. A
            ' delay-specific message is used when DelayRequest caused the wait.
            If Not StatusMsg Then
              If DelayRequest Then cProgress.StartInitTask(MELRADEX_Msg(6708)) Else cProgress.StartInitTask(MELRADEX_Msg(4508))
              StatusMsg = True
              If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RequestQueueCount={0:n0}, DelayRequest={1}, DelayedRequestCountForNonTemp={2:n0}", cQueueMgr.RequestQueueCount, DelayRequest, cQueueMgr.DelayedRequestCountForNonTemp) + vbCrLf _
                           & String.Format("IsFolderDeleteQueued={0}, IsCopyAction={1}, DelayCopiesUntil={2}", cQueueMgr.IsFolderDeleteQueued(request, False), request.IsCopyAction, dtDelayCopiesUntil.ToLocalTime), True)
            End If
            ' Processing completed tasks while waiting is what drains the queue. On timeout, paths
            ' are rechecked for validity instead.
            If cQueueMgr.CompletedRequestReady.WaitOne(1000) Then
              ProcessCompletedFileTasks(CurJobItem.CurrentNodeItem.NodeItemId)
            Else
              cSyncWatch.CheckAllRelationsForInvalidPaths()
            End If
          End If
        End While
        If DelayCopyWarn Then dtDelayCopiesUntil = Date.UtcNow.AddSeconds(1)
      End If

      With request
        ' CurJobItem is switched to the request's relation so the security steps below use its
        ' roots and rules.
        CurJobItem = JobSet(.IdxRel, False)

        'Do additional preprocessing if Security is applied
        If .RuleNum > 0 AndAlso CurJobItem.Rules(.RuleNum).PermissionMask Then
          If CurJobItem.Rules(.RuleNum).Method = RuleMethods.CopyToIfNewer _
          OrElse CurJobItem.Rules(.RuleNum).Method = RuleMethods.CopyToIfDifferent Then
            Select Case .FileAction
              Case FileTaskRequest.ActionRequests.SyncCopy, FileTaskRequest.ActionRequests.MigrateCopy, FileTaskRequest.ActionRequests.SimpSync
                ' The rule's PermissionMask is used directly as the SECURITY_INFORMATION passed to
                ' LoadSecurity.
                Dim PermissionMask As WinAPIs.SECURITY_INFORMATION = CurJobItem.Rules(.RuleNum).PermissionMask
                Dim iSourceRoot As Integer

                'Make sure we have source security if we need it
                With .ActionPaths(.SourcePathIdx)
                  iSourceRoot = .RootIndex

                  'Load it if necessary
                  If Hist(.RootIndex).SecurityDescriptor Is Nothing Then
                    ' The source descriptor is loaded only if it isn't already cached. If loading
                    ' fails, the request is dropped without being queued.
                    If Not LoadSecurity(iSourceRoot, PermissionMask) Then Return    'NOTIFICATION
                  End If
                End With

                'Translate security & convert to binary form for shipment to the service
                For Each Path As ActionPath In .ActionPaths
                  ' Each successful destination gets its own translated descriptor, in binary
                  ' form, in SuperOpenParams. A failed translation throws, the exception is caught
                  ' below, and the request is not queued.
                  If Path.ActionResult = ActionPath.ActionResults.Success AndAlso Not Path.IsSourcePath Then
                    Dim DestSecDesc As CommonSecurityDescriptor = Nothing
                    Dim flags As MELRADEXEnums.SIDTransform_Flags = MELRADEXEnums.SIDTransform_Flags.OverrideDNSDomainNotInDestForest Or MELRADEXEnums.SIDTransform_Flags.OverrideDNSDomainNotInSourceForest Or MELRADEXEnums.SIDTransform_Flags.OverrideSourceServerName
                    If Not MigratePro.TranslateSecurity(CurJobItem.Roots.Item(Path.RootIndex).ComService, CurJobItem.Roots.Item(Path.RootIndex).Server, _
                      CurJobItem.Roots.Item(iSourceRoot).ComService, CurJobItem.Roots.Item(iSourceRoot).Server, _
                      CurJobItem.Rules(request.RuleNum), Hist(iSourceRoot).SecurityDescriptor, _
                      DestSecDesc, iBytes, flags) Then Throw New Exception(MELRADEX_Msg(4340))
                    ReDim Path.SuperOpenParams.SecurityDescriptor(DestSecDesc.BinaryLength)
                    DestSecDesc.GetBinaryForm(Path.SuperOpenParams.SecurityDescriptor, 0)
                  End If
                Next
            End Select
          End If
        End If
      End With

      'Queue the request
      cQueueMgr.QueueFileTaskRequest(request)
    Catch ex As Exception
      ' Failures are notified without rethrowing, so the caller doesn't receive exceptions from
      ' this body.
      AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
    Finally
      'Dont restore pause state until after completing queue, to prevent spurious entries in history on next scan
      If PriorJobItem IsNot Nothing Then PriorJobItem.ScanResume()
      ' Restores the caller's job item after the switch made for the request.
      CurJobItem = PriorJobItem

      cMELRADEX.MELRADEX_RoutinePop(iSts)
    End Try
  End Sub


#Region "Run One Copy Completion"

  ''' <summary>
  ''' First drains all completed file tasks, then handles each completed journal item. For each one
  ''' it updates or removes the item's Queue row, checkpoints the item and releases it.
  ''' </summary>
  Public Sub ProcessCompletedFileTasks(ByVal CurNodeItemId As String)
    Dim iSts As Integer
    Const sFn As String = "SyncFiles.ProcessCompletedFileTasks"
    Dim FlushRequest As FileTaskRequest

    Try
      iSts = cMELRADEX.MELRADEX_RoutinePush(sFn)
      'Force out all completed requests
      FlushRequest = cQueueMgr.GetCompletedFileTskReq
      ' The loop runs until the queue manager returns Nothing.
      While Not FlushRequest Is Nothing
        ProcessCompletedFileTask(FlushRequest, CurNodeItemId)
        FlushRequest = cQueueMgr.GetCompletedFileTskReq
      End While
      cSyncWatch.CheckAllRelationsForInvalidPaths()

      While True
        Dim CJItem As FileTaskRequest = cQueueMgr.FindCompletedJrnlItem

        ' Leaves the endless loop once no completed journal items remain.
        If CJItem Is Nothing Then GoTo ExitPt

        ' Items whose relation is no longer in JobSet are only logged. They are neither
        ' checkpointed nor released here.
        If JobSet(CJItem.IdxRel, False) Is Nothing Then
          If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Ignoring completed journal item for a prior relation. " & vbCrLf _
                     & CJItem.ToString, True)
        Else
          With CJItem
            If .InQueueTable Then
              Try
                ' The shared LockTables mutex serialises Queue table access. The inner Finally
                ' releases it even when an update throws.
                cSyncCommon.LockTables.WaitOne()
                Dim DBQueueRow As DBTables.QueueRow = cSyncDBAccess.Tables.Queue.FindByQID(CJItem.QID.ToString)

                ' Requeued items, and relations with invalid paths, keep their row but get a
                ' far-future QRunTime. The cached row is updated if it is loaded, otherwise SQL
                ' updates the row by QID.
                If (.Flags And FileTaskRequest.RequestFlags.Requeued) _
                OrElse JobSet(CJItem.IdxRel, False).Roots.Count <> JobSet(CJItem.IdxRel, False).Roots.NumValidPaths Then
                  cMELRADEX.cMELRADEXLog.InsertMsg("Preserving request in database. ", True)
                  If Not DBQueueRow Is Nothing Then
                    DBQueueRow.QRunTime = #2100-01-01#
                    cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
                  Else
                    cAdoNet.ExecuteCmd("Update Queue Set QRunTime=" & cAdoNet.SQLDateTime(#2100-01-01#) _
                                       & " Where QID='" & CJItem.QID.ToString & "'")
                  End If
                Else
                  Dim RecsAffected As Integer
                  ' A cached row is deleted only when its QRunTime is earlier than now plus 20
                  ' seconds. Otherwise a SQL delete with the same time bound runs, and Jet needs
                  ' the Delete * form.
                  Dim OldTime As DateTime = Date.UtcNow.AddSeconds(20)
                  If Not DBQueueRow Is Nothing AndAlso DBQueueRow.QRunTime < OldTime Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting completed journal record from database, QID={0}.", DBQueueRow.QID.ToString), True)
                    DBQueueRow.Delete()
                    RecsAffected = cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Queue)
                  Else
                    'Orphaned? row, must clean it up in case we are launch repairing or the Owner job finishes but a DupResource work item needs longer to complete
                    If cAdoNet.IsJet Then
                      RecsAffected = cAdoNet.ExecuteCmd("Delete * from Queue Where QID='" & CJItem.QID.ToString & "' and QRunTime < " & cAdoNet.SQLDateTime(OldTime))
                    Else
                      RecsAffected = cAdoNet.ExecuteCmd("Delete Queue Where QID='" & CJItem.QID.ToString & "' and QRunTime < " & cAdoNet.SQLDateTime(OldTime))
                    End If
                  End If
                  ' Any deletion changes the retry count shown in progress.
                  If RecsAffected > 0 Then cProgress.RetryCountChanged()
                End If
              Catch ex As Exception
                Throw
              Finally
                cSyncCommon.LockTables.ReleaseMutex()  '***** Unlock Mutex *****
              End Try
            End If
          End With

          ' The item is checkpointed before it is released, while it is still held.
          cSyncWatch.CheckpointRequest(CJItem)
          cQueueMgr.ReleaseJrnlWorkItem(CJItem)    'must release the data reference
        End If
      End While

ExitPt:
      ' Retry totals are recomputed after every drain, even when no journal items were found.
      cProgress.ComputeNumQueuedForRetry()

    Catch ex As Exception
      ' Unlike QueueFileTaskRequest, this routine passes errors to its caller after attaching
      ' them.
      MELRADEX_AssertErrAttach(ex)
      Throw
    Finally
      cMELRADEX.MELRADEX_RoutinePop(iSts)
    End Try

  End Sub

#End Region

End Module
