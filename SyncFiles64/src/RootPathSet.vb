Option Explicit On
Option Strict On

Imports SyncCommonLib.SyncCommon
Imports MELRADEXEnumLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports SyncObjSecurityLib.SyncCommonObjSecurity
Imports ZendaTec
Imports ZendaTec.MELRADEXEnums
Imports MELRADEXComServiceSetLib
Imports QuaroTo
Imports FenraLia.MELRADEXSql
Imports SyncDBLib
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports SyncFiles64.User_Partner_Functions

''' <summary>
''' Holds the roots of one job in a 1-based RootArray, together with a Map from root number to array
''' slot.
''' </summary>
Friend Class RootPathSet : Implements IDisposable

   Private Const ModuleName As String = "RootPathSet"

   Private Const ArrayIncr As Integer = 20
   ' ********************************************************************************
   '   This class maintains the list of source and destination root paths.
   '
   ' ********************************************************************************
   Private m_Initialized As Boolean

   Private m_RelItem As JobItem

   ''' <summary>
   ''' Entries for root numbers that were never loaded stay 0.
   ''' </summary>
   Private Map() As Short
   Friend Property RootArray() As RootPathItem()
   Private m_BackupRoots As New Dictionary(Of Short, DBTables.RootPathsRow)
   Public Property clsThinBackups As ThinBackups
   Public Property SQLProtectSourceRoot As RootPathItem = Nothing
   Public Property SQLProtectDestRoot As RootPathItem = Nothing

   ' ********************************************************************************
   ' Build upto two paths source and destination
   ' ********************************************************************************
   Public Sub BuildPathList(RelationItem As JobItem)
      Dim ThisRootPath As DBTables.RootPathsRow
      Dim ChangesMade As Boolean = False
      Dim UseMyServerItem As Boolean
      Dim ThisRootPaths() As DBTables.RootPathsRow

      Dim NumRoots As Integer
      Dim LastRowCount As Integer
      Dim ValidRootCount As Integer
      Dim ValidRelationRulePaths() As DBTables.RelationRulePathsRow
      Dim HasValidRule As Boolean
      Dim AgentReg1 As String
      Dim BackupRootPath As String
      Dim cServiceItem As ComServiceItem
      Dim FileIOEx As MELRADEXException
      Dim Indx As Integer
      Dim ServerCount As Integer
      Dim RoutineLevel As Integer

      Try
         RoutineLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".BuildPathList", -2)

         ' Rebuilding on the same instance first releases the previous roots. Destructor also
         ' clears m_RelItem, so the new job item is assigned after it.
         If Count > 0 Then
            Destructor()
         End If
         m_RelItem = RelationItem
         CurJobItem = m_RelItem
         iSrc = 0
         UseMyServerItem = True

         ' ToDictionary throws on a duplicate RootNumber among backup roots; the outer Catch then
         ' tears the whole set down.
         m_BackupRoots = (From r In cSyncDBAccess.Tables.RootPaths Where r.RelationId = m_RelItem.Id AndAlso r.IsBackupRoot Select r).ToDictionary(Of Short)(Function(x) x.RootNumber)

         ' Get all of the root paths, source and destination for this Relation
         ThisRootPaths = (From r In cSyncDBAccess.Tables.RootPaths
                          Where r.RelationId = m_RelItem.Id AndAlso Not r.IsBackupRoot
                          Order By r.RootNumber
                          Select r).ToArray

#Disable Warning
         ' Remove rows not needed from this specific sync notification item
         NumRoots = 0
         ' The first pass counts the roots that will be loaded (NumRoots) so the array can be sized.
         ' It deletes roots with no qualifying rule. Roots flagged FileSecurSet are neither counted
         ' nor deleted here, and the second pass skips them too.
         For Each ThisRootPath In ThisRootPaths
            If (ThisRootPath.Flags And CInt(RootPathFlags.FileSecurSet)) = 0 Then
               ValidRelationRulePaths = CType(cSyncDBAccess.Tables.RelationRulePaths.Select("RootNumber=" & ThisRootPath.RootNumber & " and RelationId=" & RelationItem.Id.ToString),
                                              DBTables.RelationRulePathsRow())
               If ValidRelationRulePaths.Length = 0 Then
                  ThisRootPath.Delete()
                  Continue For
               End If

               HasValidRule = False
               For Each DBRecord As DBTables.RelationRulePathsRow In ValidRelationRulePaths
                  ' A SQL update or backup rule qualifies the root on its own; Continue For moves
                  ' on to the next rule of this root, not the next root.
                  If DBRecord.Action = CInt(RuleActionTypes.SQLUpdate) OrElse DBRecord.Action = CInt(RuleActionTypes.SQLBackupConfig) OrElse DBRecord.Action = CInt(RuleActionTypes.SQLUpdateNoRestart) Then
                     HasValidRule = True
                     If (ThisRootPath.Flags And CInt(RootPathFlags.SQLProtectionPath)) <> 0 Then
                        CurJobItem.SQLSouceDataBase = ThisRootPath.ConnectionName2
                     End If
                     Continue For
                  End If

                  ' Any other rule qualifies the root only when it is flagged DestPath; a root
                  ' with neither kind is deleted.
                  If (DBRecord.Flags And CInt(RuleIncludeRootFlags.IncludeAsDestination)) <> 0 Then
                     HasValidRule = True
                  End If
               Next

               If Not HasValidRule Then
                  ThisRootPath.Delete()
               Else
                  NumRoots += 1
               End If
            End If
         Next
#Enable Warning

         cSyncDBAccess.Tables.RelationRulePaths.AcceptChanges()


         Dim vRules As New DataView(cSyncDBAccess.Tables.RelationRules, "RelationId=" & m_RelItem.Id, "RuleNumber", DataViewRowState.CurrentRows)
         If vRules.Count = 0 Then
            Throw New Exception(String.Format(MELRADEX_Msg(5670), m_RelItem.Name))
         End If

         LastRowCount = cSyncDBAccess.Tables.RootPaths.Rows.Count
         ' AcceptChanges turns the rows deleted above into detached rows, so they leave the
         ' in-memory table and no later DataAdapterUpdate sends them to the database as deletions.
         cSyncDBAccess.Tables.RootPaths.AcceptChanges()

         ' The row count drops only when rows were deleted; the old array would still hold those
         ' detached rows, so it is reselected in root number order.
         If cSyncDBAccess.Tables.RootPaths.Rows.Count <> LastRowCount Then
            ' Refresh row variable after accepting changes from above delete code
            ThisRootPaths = (From r In cSyncDBAccess.Tables.RootPaths
                             Where r.RelationId = m_RelItem.Id AndAlso Not r.IsBackupRoot
                             Order By r.RootNumber
                             Select r).ToArray

         End If

         ' Should never hit this condition
         If ThisRootPaths.Length = 0 Then
            Throw New ApplicationException(MELRADEX_Msg(5671))
         End If

         ' Slot 0 is never filled; the counted roots go in slots 1 to NumRoots. With NumRoots = 2
         ' the array is RootArray(0 To 2) and Count is 2.
         ReDim RootArray(NumRoots)

         If SyncObjType <> MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.SQLDB Then
            ServerSet.ClearServerPrivileges()
         End If

         For Each ThisRootPath In ThisRootPaths
            If IsJobCanceling(SyncStsTypes.CancelioHard) Then Exit For

            ' This must stay the same test as in the first pass, or the number of loaded roots
            ' would not match the size NumRoots.
            If (ThisRootPath.Flags And CInt(RootPathFlags.FileSecurSet)) = 0 Then
               ValidRootCount += 1
               ' Set up the RootPath data
               RootArray(ValidRootCount) = New RootPathItem()

               ' Load the array up with constant values
               With RootArray(ValidRootCount)
                  .RelItem = m_RelItem
                  .AgentServer = Nothing
                  .PathNum = ThisRootPath.RootNumber
                  .CreateRoot = (ThisRootPath.Flags And CInt(RootPathFlags.CreateRoot)) <> 0
                  .NoDates = (ThisRootPath.Flags And CInt(RootPathFlags.NoDates)) <> 0
                  .IgnoreCase = (ThisRootPath.Flags And CInt(RootPathFlags.IgnoreCase)) <> 0
                  .Permissions = (ThisRootPath.Flags And CInt(RootPathFlags.Permissions)) <> 0
                  .SuprsVolCheck = (ThisRootPath.Flags And CInt(RootPathFlags.SuprsVolCheck)) <> 0
                  .DateCreated = (ThisRootPath.Flags And CInt(RootPathFlags.DateCreated)) <> 0
                  .PathFirstUse = (ThisRootPath.Flags And CInt(RootPathFlags.FirstUse)) <> 0
                  .IsArchiveRoot = (ThisRootPath.Flags And CInt(RootPathFlags.ArchiveRoot)) <> 0
                  .ArchiveClean = (ThisRootPath.Flags And CInt(RootPathFlags.ArchiveCleanURFiles)) <> 0
                  .FtpPathIsAbsolute = (ThisRootPath.Flags And CInt(RootPathFlags.FtpPathIsAbsolute)) <> 0

                  .IsSQLProtectionPath = (ThisRootPath.Flags And CInt(RootPathFlags.SQLProtectionPath)) <> 0
                  .IsSQLProtectSource = False
                  .SqlAuthorizationType = DBAuthenticationCodes.None

                  ' This is reset for every root so one root's backup path never carries over to
                  ' the next.
                  BackupRootPath = ""
                  .BackupRetention = ThisRootPath.BackupRetention

                  If ThisRootPath.BackupRootPathId <> 0 Then
                     Dim drRootItem As DBTables.RootPathsRow = Nothing

                     ' BackupRootPathId is matched against the RootNumber of a backup root. When
                     ' none matches, the root keeps its own retention and gets an empty backup
                     ' path; this is logged only while the log is active.
                     If Me.m_BackupRoots.TryGetValue(CShort(ThisRootPath.BackupRootPathId), drRootItem) Then
                        BackupRootPath = drRootItem.RootPath
                        ' The backup root's retention replaces the value read from this root a few
                        ' lines above.
                        .BackupRetention = drRootItem.BackupRetention
                        .BackupPathReg1 = drRootItem.FtpRegister1
                        .BackupPathReg2 = drRootItem.FtpRegister2
                     ElseIf cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Backup root path {0} not found for {1}", ThisRootPath.BackupRootPathId, ThisRootPath.RootPath), True, True)
                     End If
                  End If

                  If .IsSQLProtectionPath Then
                     If (ThisRootPath.Flags And CInt(RootPathFlags.SqlIntegratedSecurity)) <> 0 Then
                        .SqlAuthorizationType = DBAuthenticationCodes.WindowsAuth
                     ElseIf (ThisRootPath.Flags And CInt(RootPathFlags.SqlUserNamePassword)) <> 0 Then
                        .SqlAuthorizationType = DBAuthenticationCodes.SQLAuth
                     End If
                  End If

                  .Flags = CType(ThisRootPath.Flags, RootPathFlags)
                  .SqlServerName = ThisRootPath.ConnectionName ' SQL Server name to use to access the directory/database
                  .SqlDbName = ThisRootPath.ConnectionName2  ' SQL Data base name
                  ' Credentials are used only when the user field is longer than 2 characters;
                  ' otherwise both are cleared, which also skips ConnectToPath further down.
                  If Len(ThisRootPath.FtpRegister1) > 2 Then
                     .PathUserId = ThisRootPath.FtpRegister1
                     .PathPassword = ThisRootPath.FtpRegister2
                  Else
                     .PathUserId = ""
                     .PathPassword = ""
                  End If
                  .LastVolumeSerial = ThisRootPath.LastVolumeSerial
                  .LastVolumeName = ThisRootPath.LastVolumeName
                  .FtpProfileId = ThisRootPath.FtpProfileID

                  If ThisRootPath.EnableMonitoring = False Then
                     If (JobSet.SchedFlags And SchedulesFlags.MultiWaySync) <> 0 OrElse m_RelItem.HasMultiWayRule Then
                        ' This changes the database row itself; it is written only if a later
                        ' DataAdapterUpdate on RootPaths runs.
                        ThisRootPath.EnableMonitoring = True
                     End If
                  End If

                  ' Archive roots and mirror runs never monitor, even when monitoring was forced
                  ' on above.
                  If Not .IsArchiveRoot AndAlso SyncRunMode <> SyncRunModes.MirrorRunning Then
                     .MonitorDir = ThisRootPath.EnableMonitoring
                  Else
                     .MonitorDir = False
                  End If

                  .OriginalMonitorDir = .MonitorDir

                  ' For SQLsync a root with a SQLUpdate rule becomes the protect source and any
                  ' other root the destination; with several of either, the last one loaded wins.
                  If cMELRADEX.ProductCategory = ProductCategories.SQLsync Then
                     Dim rrp = From p In cSyncDBAccess.Tables.RelationRulePaths
                               Where p.RelationId = m_RelItem.Id And
                                     p.RootNumber = .PathNum And
                                     p.Action = CShort(RuleActionTypes.SQLUpdate)
                               Select p

                     If rrp.FirstOrDefault IsNot Nothing Then
                        .IsSQLProtectSource = True
                        SQLProtectSourceRoot = RootArray(ValidRootCount)
                     Else
                        SQLProtectDestRoot = RootArray(ValidRootCount)
                     End If
                  End If

                  Dim AgentReg2 As String     ' Password to use to access the agent scheduler

                  AgentReg1 = ""                   ' User to use to access the agent scheduler
                  ' AgentId 0 means the local server. When more than one server has a scheduler,
                  ' the local one is ambiguous, so the job is soft-cancelled. The return leaves
                  ' the array partly filled.
                  If ThisRootPath.AgentId = 0 Then
                     ServerCount = 0
                     For Each Svr As MELRADEXServerItem In ServerSet.Servers
                        If Svr.HasScheduler Then
                           ServerCount += 1
                        End If
                     Next

                     If ServerCount > 1 Then
                        cMELRADEX.MELRADEX_ErrClear()
                        cSyncCommon.LogEvent(EventSeverity.Unknown, EventCategory.Operations,
                                             MELRADEX_Msg(4783) &
                                             String.Format(MELRADEX_Msg(4784), ThisRootPath.RootPath, RootArray(ValidRootCount).RelItem.Name),
                                             #1/1/1900#, "", False, "", False, 0, 0, m_RelItem.Id, False, AlertFilterId:=MFTEnums.AlertFilter_FilterTypes.Configuration)
                        cSyncCommon.SyncStatus = SyncStsTypes.CancelioSoft : Return
                     End If

                     ValidRelationRulePaths = CType(cSyncDBAccess.Tables.RelationRulePaths.Select(
                                       $"RelationId={RelationItem.Id} and RootNumber={RootArray(ValidRootCount).PathNum}"),
                                                    DBTables.RelationRulePathsRow())

                     ' A locally run destination root cannot be combined with another root on a
                     ' remote agent; that also soft-cancels the job.
                     For Each rp As DBTables.RelationRulePathsRow In ValidRelationRulePaths
                        If (rp.Flags And CInt(RuleIncludeRootFlags.IncludeAsDestination)) <> 0 Then
                           For Each toRoot In ThisRootPaths
                              If toRoot.RootNumber <> RootArray(ValidRootCount).PathNum AndAlso toRoot.AgentId <> 0 Then
                                 cMELRADEX.MELRADEX_ErrClear()
                                 cSyncCommon.LogEvent(EventSeverity.Unknown, EventCategory.Operations,
                                                      MELRADEX_Msg(4785) & MELRADEX_Msg(4786) &
                                                      String.Format(MELRADEX_Msg(4784), ThisRootPath.RootPath, RootArray(ValidRootCount).RelItem.Name), #1/1/1900#, "", False, "", False, 0, 0, m_RelItem.Id, False, True, -1, RootArray(ValidRootCount).PathNum, 0, RootArray(ValidRootCount)(False), MFTEnums.AlertFilter_FilterTypes.Configuration)

                                 cSyncCommon.SyncStatus = SyncStsTypes.CancelioSoft
                                 Return
                              End If
                           Next
                        End If
                     Next
                  End If

                  If ThisRootPath.AgentId <> 0 Then
                     RootArray(ValidRootCount).AgentServer = ServerSet(ThisRootPath.AgentId)
                     If Len(AgentReg1) = 0 Then
                        AgentReg1 = RootArray(ValidRootCount).AgentServer.AgentReg1S
                        AgentReg2 = RootArray(ValidRootCount).AgentServer.AgentReg2S
                     End If
                  Else
                     RootArray(ValidRootCount).AgentServer = ServerSet.LocalServer
                     If Len(AgentReg1) = 0 Then
                        AgentReg1 = RootArray(ValidRootCount).AgentServer.AgentReg1S
                        AgentReg2 = RootArray(ValidRootCount).AgentServer.AgentReg2S
                     End If
                  End If
               End With

               RootArray(ValidRootCount).Validated = True
               cServiceItem = RootArray(ValidRootCount).AgentServer.ComService
               FileIOEx = Nothing

               cProgress.StartInitTask(String.Format(MELRADEX_Msg(4464),
                                                     "[" & RootArray(ValidRootCount).AgentServer.ComService.DisplayName(False) & "]" & ThisRootPath.RootPath), True, True)
               ' Call the File I/O service to insure that it is attached
               ' to the agent. This could take a minute or so depending on how
               ' busy the agent is. Call only once per Agent. This will insure that we
               ' are connected and can update charter if needed when the
               ' ValidateAgents method is called.
               If cServiceItem.FileIOConnectToService(FileIOEx) Then
                  RootArray(ValidRootCount).Validated = True
               Else
                  RootArray(ValidRootCount).Validated = False
               End If

               ' Only events above Information are logged. A failed connection that reports no
               ' exception just leaves the root invalid.
               If FileIOEx IsNot Nothing AndAlso FileIOEx.EventSeverity > EventSeverity.Information Then
                  cMELRADEX.MELRADEX_ErrClear()
                  cSyncCommon.LogEvent(FileIOEx.EventSeverity, FileIOEx.EventCategory, MELRADEXException.MELRADEX_ExceptionMessage(FileIOEx), #1/1/1900#, ThisRootPath.RootPath, False,
                                       cServiceItem.DisplayName(False), False, 0, 0, m_RelItem.Id, False, True, -1, RootArray(ValidRootCount).PathNum, 0, ThisRootPath.RootPath)
               End If
               RootArray(ValidRootCount).IsValid = RootArray(ValidRootCount).Validated
               RootArray(ValidRootCount).IsFtp = False        ' Until proven FTP

               If RootArray(ValidRootCount).IsValid Then
                  ' Send the config data to the service
                  SendConfigToAgent(cServiceItem, RootArray(ValidRootCount).AgentServer)

                  Dim Credentials As New MELRADEXCredentials()
                  If cMELRADEX.ProductCategory = ProductCategories.DRsync AndAlso cServiceItem Is ServiceSet.LocalServiceItem Then
                     Credentials.Flags = Credentials.Flags Or MELRADEXCredentials.CredentialsFlags.LocalHostDRsync
                  End If

                  ' Send the credentials to the service
                  cServiceItem.FileIOSetCredentials(Credentials)

                  ' Once some root has used the local service, it has already received config and
                  ' credentials, so the call after the loop is skipped.
                  If cServiceItem Is ServiceSet.LocalServiceItem Then
                     UseMyServerItem = False
                  End If
               End If

               'Map the path number to the array index.
               Indx = MapElementGet(RootArray(ValidRootCount).PathNum)
               Map(Indx) = CShort(ValidRootCount)

               ' ********************************************************************************************
               ' Load the path and server sets - Only if validated false by default - this can change
               ' ********************************************************************************************
               With RootArray(ValidRootCount)
                  .RootPathParts_NetType = 0

                  ' UNC, URL and DFS paths are served by the server named in the path; local paths
                  ' are served by the agent's own server.
                  If .RootPathInfo.IsUNC OrElse .RootPathInfo.IsURL OrElse .RootPathInfo.IsDFS = True Then
                     .Server = ServerSet.FindOrAddServer(.RootPathInfo.ServerName(False),
                                                         0, "", Nothing, cServiceItem, .RootPathInfo.IsURL, True, False)
                  Else
                     .Server = .AgentServer
                  End If

                  ' Finish the initialization
                  .FinishRootPathInit(ValidRootCount, m_RelItem, ThisRootPath.RootPath,
                                      ThisRootPath.AltRootPath, BackupRootPath, .Server, cServiceItem)

                  If .IsSQLProtectionPath Then
                     .GetSQLDatabase()
                  End If

                  ' The path is reparsed only with a connected file I/O service. Because expansion
                  ' can change the server part, the server is looked up again.
                  If cServiceItem.FileIOConnected Then
                     ' Expand any slops, ~ in the path
                     .ReparsePath()
                     ' reload the server in case any slops changed our root path
                     If .RootPathInfo.IsUNC OrElse .RootPathInfo.IsURL OrElse .RootPathInfo.IsDFS = True Then
                        .Server = ServerSet.FindOrAddServer(.RootPathInfo.ServerName(False),
                                                            0, "", Nothing, cServiceItem, .RootPathInfo.IsURL, True, False)
                     Else
                        .Server = .AgentServer
                     End If

                     ' A ServerId correction is written to the database at once. ChangesMade also
                     ' triggers the license check after the loop.
                     If ThisRootPath.ServerId <> .Server.ServerId Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                           cMELRADEX.cMELRADEXLog.InsertMsg($"Correcting ServiceId from {ThisRootPath.ServerId} to {.Server.ServerId} for {ThisRootPath.RootPath}", True, True)
                        End If
                        ThisRootPath.ServerId = .Server.ServerId
                        ThisRootPath.AlterDate = Date.UtcNow
                        ThisRootPath.AlterUser = "System"
                        ChangesMade = True
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.RootPaths)
                     End If

                     ' Connect to the server or attempt to instantiate it. This need only be done on the first initialization
                     ' of the file I/O service or if it is closed and we re-open it. Every time your application initializes,
                     ' this Sub is entered.
                     .RootPathParts_NetType = .Server.NetType
                     If .RootPathInfo.IsURL Then
                        .Server.Flags = .Server.Flags Or QuaroTo.MELRADEXServerItem.ServersFlags.UseFTPProfile
                        .LoadFTPProfile()
                     End If
                     ' Pass an instance of the FileIO service for this server to use. The idea
                     ' is for objects to share a single instance of services and if they need more
                     ' they can ask for more. Each service is a separate exe file. This is
                     ' accomplished with System.Runtime.Remoting.

                     ChangesMade = .Server.UseServer(.ComService) OrElse ChangesMade OrElse m_RelItem.FirstUse

                     ' A void server invalidates the root but leaves it in the array, so Count
                     ' still includes it.
                     If .Server.ServerVoid Then
                        .Validated = False
                        .IsValid = False
                        .ReportedAsOffline = True
                        cSyncCommon.LogEvent(.Server.ServerVoidReason, .ComService.DisplayName(False),
                                             "", False, 0, 0, m_RelItem.Id, -1, .PathNum, 0, RootArray(ValidRootCount)(False))
                     End If

                     .RootPathParts_ServerName = .Server.ServerName
                     ' Connect to a unc path if supplied a credential
                     If Not .Server.ServerVoid AndAlso Len(.PathUserId) > 0 AndAlso Len(.PathPassword) > 0 Then
                        If Not .ConnectToPath() Then
                           If .InvalidateRequested Then
                              .Validated = False
                           End If
                        End If
                     End If
                  End If

                  'Normally there must be a validated Path on me before adding to my VolumeSet.
                  'In this case it is being validated and we need to do early on so the regular monitor proc can be used.
                  If .Server.Volumes Is Nothing Then
                     .Server.Volumes = New VolumeSet
                  End If

                  'Find existing disk volume
                  If .Volume Is Nothing Then
                     .Volume = CType(.Server.Volumes, VolumeSet).Add(RootArray(ValidRootCount))
                  End If

                  If .Volume.HasVolumeInfo = False Then
                     .Volume.Refresh(RootArray(ValidRootCount).Validated, RootArray(ValidRootCount))
                  End If

               End With
            End If
         Next

         ' When no valid root used the local service, it still receives config and credentials.
         If UseMyServerItem Then
            SendConfigToAgent(ServiceSet.LocalServiceItem, ServerSet.LocalServer)

            Dim Credentials As New MELRADEXCredentials()
            If cMELRADEX.ProductCategory = ProductCategories.DRsync Then
               Credentials.Flags = Credentials.Flags Or MELRADEXCredentials.CredentialsFlags.LocalHostDRsync
            End If

            ServiceSet.LocalServiceItem.FileIOSetCredentials(Credentials)

         End If

         ' DRsync skips the license check. For the others it runs with the table mutex held and
         ' the database closed; the Finally releases the mutex on the early Return too.
         If ServerSet.UpdateDatabase OrElse ChangesMade Then
            If cMELRADEX.ProductCategory <> ProductCategories.DRsync Then
               Try
                  cSyncCommon.LockTables.WaitOne()
                  cAdoNet.CloseDB(False)
                  ' we changed a server name so update the license record
                  If Not cSyncLicense.VerifyLicense(ChangesMade, cAdoNet.JetPath, cAdoNet.SQLServerName, cAdoNet.SQLFailoverPartner, cAdoNet.SQLDBName, cAdoNet.Register1, cAdoNet.Register2, True) Then
                     cMELRADEX.MELRADEX_ErrClear()
                     cSyncCommon.LogEvent(EventSeverity.Shutdown, EventCategory.License,
                                          MELRADEX_Msg(4363) & String.Format(MELRADEX_Msg(6159), SyncObjTypeName), #1/1/1900#, "", False, "", False, 0, 0, m_RelItem.Id, False, AlertFilterId:=MFTEnums.AlertFilter_FilterTypes.UserLicense)
                     cSyncWatch.CancelJob(SyncStsTypes.CancelioSoft) : Return
                  End If
               Catch ex As Exception
                  Throw
               Finally
                  cSyncCommon.LockTables.ReleaseMutex()
               End Try
            End If
         End If
      Catch ex As Exception
         ' The error is not rethrown. Destructor always sets RootArray to Nothing, so callers then
         ' see Count = 0.
         AssertDebugNotify(ex, MELRADEX_Msg(608), "", "", True, MsgBoxStyle.OkOnly)
         Destructor()
      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
      End Try

   End Sub

   ' ********************************************************************************
   '   Connect each root path to the database. When we get here all paths
   '   have been verified: exist, agree with schedule in database.
   ' ********************************************************************************
   Public Sub ConnectRoots()

      Dim cRoot As RootPathItem
      Dim RoutineLevel As Integer

      Try
         RoutineLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ConnectRoots", -2)

         ' Cancellation during BuildPathList can leave trailing slots empty; the first empty slot
         ' ends the scan.
         For Index As Integer = 1 To Count
            cRoot = Me.RootArray(Index)
            If cRoot Is Nothing Then Exit Sub
            With cRoot
               If cRoot.IsFtp Then
                  m_RelItem.FTPPathPresent = True
               End If
               If .IsArchiveRoot Then
                  m_RelItem.HasArchiveRoots = True
               End If
            End With
         Next

         ' Insure the the roots are validated to the extent possible. we need
         ' to be close to the event log here.
         m_Initialized = GetRootInfo()
         ' ThinBackups is created only once, and only when the job has backup roots.
         If m_BackupRoots.Count > 0 AndAlso clsThinBackups Is Nothing Then
            clsThinBackups = New ThinBackups(Me, m_RelItem.Id)
         End If

      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
      End Try

   End Sub


   ' ********************************************************************************
   '   Returns the number of entries in the array. Zero entries is a possibility.
   '   This tells us just how many root paths we have: 1 source & 1 destination
   ' ********************************************************************************
   Public ReadOnly Property Count() As Integer
      Get
         If RootArray IsNot Nothing Then
            ' UBound counts the loaded slots from 1 because slot 0 is unused. It includes slots left
            ' empty by cancellation, and a relation with no loaded roots gives 0.
            Return UBound(RootArray)
         Else
            Return 0
         End If
      End Get
   End Property

   Public ReadOnly Property NumValidPaths() As Integer
      Get
         Dim Index As Integer
         Dim Num As Integer
         For Index = 1 To Me.Count
            If RootArray(Index) IsNot Nothing AndAlso RootArray(Index).IsValid Then
               Num += 1
            End If
         Next
         Return Num
      End Get
   End Property

   ' ********************************************************************************
   ' Purpose:   This Prop gives you an array indexes given the path number
   '        For example in a relation you may have 3 root paths A, B, C
   '        in the array they are stored as (1-3) and the root number 1-3 or it
   '        may be different it matter not array index 1-3 maps to Root Index 1-3
   '        But if you delete B and C then the Root Index and array index will not
   '        match. This allows us to convert a Root Index to an array index.
   ' ********************************************************************************
   Public ReadOnly Property RootMap(ByVal Index As Integer) As Integer
      Get
         ' A root number outside Map returns 0. That is also the value of every unmapped entry,
         ' and it is never a filled RootArray slot.
         If Index >= LBound(Map) And Index <= UBound(Map) Then
            RootMap = Map(Index)
         End If
      End Get
   End Property

   Default Public ReadOnly Property Item(Index As Integer) As RootPathItem
      Get
         ' There is no bounds check; index 0 returns Nothing.
         Item = RootArray(Index)
      End Get
   End Property

   Public Sub New()
      ' Map(20) has 21 entries, covering root numbers 0 to 20 before it has to grow.
      ReDim Map(ArrayIncr)
   End Sub

   ' ********************************************************************************
   ' Disposable Pattern Impelementation.
   '   See the page Implementing IDisposable on MSDN.
   '   Do not create a Finalize Sub in this class it will generate an
   '   error.
   ' ********************************************************************************
   Public Sub Dispose() Implements IDisposable.Dispose
      ' False here means the call does not come from a finalizer, so Destructor runs.
      Me.Dispose(False)
      GC.SuppressFinalize(Me)
   End Sub

   Protected Overridable Sub Dispose(FromFinalize As Boolean)
      Try
         If FromFinalize Then
            cMELRADEX.cMELRADEXLog.InsertMsg("RootPathSet.Finalize called", True, True)
         Else
            Dim RoutineLevel As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", -2)

            Destructor()

            cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
         End If
      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         cMELRADEX.MELRADEX_DebugNotify("", vbCritical, False)
      End Try
   End Sub

   Friend Sub Destructor()

      Dim item As Integer
      Dim RoutineLevel As Integer

      Try
         RoutineLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Destructor", -2)

         ' ThinBackups is released before the initialized check, so it is disposed even when the
         ' roots are not.
         If clsThinBackups IsNot Nothing Then
            clsThinBackups.Dispose()
            clsThinBackups = Nothing
         End If

         m_RelItem = Nothing

         ' RootArray is still set to Nothing in Finally on this early exit.
         If RootArray Is Nothing Then Exit Sub

         For item = 1 To UBound(RootArray)
            If RootArray(item) IsNot Nothing Then RootArray(item).Dispose()
            RootArray(item) = Nothing
         Next

      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      Finally
         m_Initialized = False
         RootArray = Nothing
         GC.SuppressFinalize(Me)
         cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
      End Try
   End Sub


   ' ********************************************************************************
   ' Build path and server sets if they are not already built. Insure that
   ' the FileIO existis for each unique server perform one time initialization
   ' that includes detachment of the FileIO service and insuring that the
   ' service is no longer active.
   '      Returns: True if a change was made to the database.
   ' ChangesMade and InitFlg don't need to be true together. The Apm
   ' Path object calls this function  to intitialize itself and changesmade doesn't matter
   ' The Service object calls this function to intitialize itself and changes made matters
   ' so it can update the database with the Agent name.
   ' ********************************************************************************
   Private Function GetRootInfo() As Boolean
      '[0.34]
      Static m_ReportedHasDifPathChar As Boolean
      Dim rootIndx As Integer
      Dim i As Integer
      Dim MaxNameLength As Integer
      Dim RoutineLevel As Integer

      Try
         RoutineLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetRootInfo", -2)
         ' The license test below reads the value this field holds after the roots are validated,
         ' starting from 0.
         m_RelItem.LicServerFlags = 0


         If Count = 0 Then
            cMELRADEX.cMELRADEXLog.InsertMsg("Aborting. There are no root paths defined.", True, True)
            ' Exit Try leaves the function result at its default of False.
            Exit Try
         End If

         For rootIndx = 1 To Count

            If IsJobCanceling(SyncStsTypes.CancelioRequested) Then Exit Try
            cProgress.StartInitTask(String.Format(MELRADEX_Msg(4467), RootArray(rootIndx)(False)), True, True)

            ' ***************************************************************************************
            '   Init the Report bit for this path
            '   Validate the path. May be redundant but, most times it is cached information.
            '   And this is the first good opportunity to insure that the path is accessible and
            '   that if it is a remote path that we have write access to that location for both
            '   this database and the error log. Use the Domain Account to gain access to the
            '   remote path. Note: this does not necessarily open a connection to that remote path.
            '   We merely insure that we do access to be able to open such a connection.
            ' ***************************************************************************************
            If Not RootArray(rootIndx).ValidateRootPath(False) Then
               RootArray(rootIndx).IsValid = False
            End If
         Next

         ' Count the # of servers in the set. If there more than one then there's a problem,
         ' we can't support that with any product
         '[2.13]
         If cMELRADEX.ProductCategory <> ProductCategories.SQLsync AndAlso cSyncLicense.cMELRADEXLicense.LicenseSummary(cMELRADEX.MELRADEX_ProductId).Servers = 0 Then

            If cMELRADEX.ProductCategory = ProductCategories.DataSync Then
               Dim serverCount As Integer
               For Each servr As MELRADEXServerItem In ServerSet.Servers
                  If servr.IsServer Then
                     serverCount += 1
                  End If
               Next

               ' DataSync allows at most two servers in the set; a third hard-cancels the job.
               If serverCount > 2 Then
                  cMELRADEX.MELRADEX_ErrClear()
                  cSyncCommon.LogEvent(EventSeverity.Unknown, EventCategory.License,
                                       MELRADEX_Msg(6698) &
                                       MELRADEX_Msg(6699) &
                                       MELRADEX_Msg(4789),
                                       #1/1/1900#, "", False, "", False, 0, 0, m_RelItem.Id, False, AlertFilterId:=MFTEnums.AlertFilter_FilterTypes.UserLicense)
                  cSyncWatch.CancelJob(SyncStsTypes.CancelioHard) : Return False

               End If
            End If

            ' Anything other than exactly 1 hard-cancels the job.
            If m_RelItem.LicServerFlags <> 1 Then
               cMELRADEX.MELRADEX_ErrClear()
               If cMELRADEX.ProductCategory = ProductCategories.DRsync Then
                  cSyncCommon.LogEvent(EventSeverity.Unknown, EventCategory.License,
                                       MELRADEX_Msg(6700) &
                                       MELRADEX_Msg(6701) &
                                       MELRADEX_Msg(4789), #1/1/1900#, "", False, "", False, 0, 0, m_RelItem.Id, False, AlertFilterId:=MFTEnums.AlertFilter_FilterTypes.UserLicense)
               Else
                  cSyncCommon.LogEvent(EventSeverity.Unknown, EventCategory.License,
                                       MELRADEX_Msg(6702) &
                                       MELRADEX_Msg(6703) &
                                       MELRADEX_Msg(4789), #1/1/1900#, "", False, "", False, 0, 0, m_RelItem.Id, False, AlertFilterId:=MFTEnums.AlertFilter_FilterTypes.UserLicense)
               End If
               cSyncWatch.CancelJob(SyncStsTypes.CancelioHard) : Return False
            End If
         End If

         GetRootInfo = m_RelItem.NumValidPaths > 0

         ' The first valid non-FTP root sets the reference length, and each later one is compared
         ' with every earlier valid non-FTP root. The first mismatch is logged as Information and
         ' ends the check, and the result stays True.
         If GetRootInfo And Not m_ReportedHasDifPathChar Then
            For rootIndx = 1 To UBound(RootArray)

               If RootArray(rootIndx).IsValid And Not RootArray(rootIndx).IsFtp Then
                  ' ********************************************************************************
                  ' Reports if you've specified paths with differnt case on MixedCase volumes ok!
                  ' but if you've specified paths with different path separator then we
                  ' can't allow that case as it will result in multiple monitored paths
                  ' for the same directory which make it a nightmarish to deal with errors.
                  ' *********************************************************************************
                  If MaxNameLength = 0 Then
                     MaxNameLength = RootArray(rootIndx).Volume.MaxNameLength
                  Else
                     For i = 1 To rootIndx - 1
                        If RootArray(i).IsValid And Not RootArray(i).IsFtp Then
                           If RootArray(i).Volume.MaxNameLength <> RootArray(rootIndx).Volume.MaxNameLength Then
                              cSyncCommon.LogEvent(EventSeverity.Information, EventCategory.Files,
                                                   MELRADEX_Msg(613) &
                                                   String.Format(MELRADEX_Msg(3554), RootArray(i).Volume.MaxNameLength, RootArray(rootIndx).Volume.MaxNameLength), #1/1/1900#, "", True, "", False, 0, 0, m_RelItem.Id)
                              m_ReportedHasDifPathChar = True
                              Exit Try
                           End If
                        End If
                     Next
                  End If
               End If
            Next
         End If


      Catch ex As Exception
         MELRADEX_AssertErrAttach(ex, "", "")
         Throw
      Finally
         cMELRADEX.MELRADEX_RoutinePop(RoutineLevel)
      End Try
   End Function

   ' ********************************************************************************
   '   Map a path number to an array index. Extend array if necessary
   ' ********************************************************************************
   Private Function MapElementGet(PathNum As Integer) As Integer
      ' The map grows whenever PathNum reaches the upper bound, so headroom is kept. Root number
      ' 20 with Map(20) grows it to Map(40), and 25 grows it to Map(45).
      If PathNum >= UBound(Map) Then ReDim Preserve Map(PathNum + ArrayIncr)

      ' Array position and root number are the same here.
      MapElementGet = PathNum
   End Function

   ' ********************************************************************************
   '   Map a path number to an array index. Extend array if necessary
   '      [0.93]
   ' ********************************************************************************
   Public ReadOnly Property RootIndexFromRootNumber(RootNum As Integer) As Integer
      Get
         Dim i As Integer
         For i = 1 To UBound(RootArray)
            If RootArray(i).PathNum = RootNum Then Exit For
         Next
         ' After a full loop without a match, i is UBound + 1, which is reported as -1.
         If i > UBound(RootArray) Then i = -1
         RootIndexFromRootNumber = i
      End Get
   End Property

End Class
