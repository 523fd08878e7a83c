' Runs the file-task actions for SQL Server backup and restore, request forwarding, configuration
' refresh and archive adds on a task request. It also picks the data block size for transfers.
' Every action reads its work from the action paths in m_TaskRequest. Paths still marked Busy are
' the ones left to do, and each outcome is written back as the path's ActionResult. Errors go
' through CreateTaskException, which records them on the request and cancels the task. The SQL
' actions rebuild m_FileCopyStatus under FileCopyProgressLock so that progress readers see a
' consistent record. Each action pushes its routine name on entry and pops the saved id in
' Finally, so the routine stack stays balanced on every exit path.
Imports MELRADEXBrowseLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports AltaNix
Imports MELRADEXComServiceSetLib
Imports MELRADEXEnumLib.MFTEnums
Imports MELRADEXEnumLib.MELRADEXEnums
Imports GalveZo.FileIOService
Imports ZendaTec
Imports ZendaTec.FileIO
Imports ZendaTec.FileTaskRequest
Imports MELRADEXLicenseLib
Imports MELRADEXMsgManager4.MELRADEXMsgManager4
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Permissions
Imports FenraLia.MELRADEXSql
Imports System.ServiceModel
Imports RalveTec
Imports DallaTix

Partial Friend Class FileTask : Implements IDisposable

    ''' <summary>
    ''' Prefix for the routine names that each method pushes, such as ModuleName &amp;
    ''' ".ProcessSqlBackup".
    ''' </summary>
    Private ModuleName As String

    ''' <summary>
    ''' Lower bound of 8192 bytes that SetBlocksize enforces after all other choices, so a small
    ''' service recommendation can never shrink a block below it.
    ''' </summary>
    Private Const m_MinDataBlksize As Integer = &H2000 'smallest byte size transmit across MFT to/from this service
    ''' <summary>
    ''' Upper bound used by SetBlocksize. It is applied before the bandwidth caps, so those caps can
    ''' only lower the result further.
    ''' </summary>
    Private m_MaxDataBlksize As Integer 'Largest byte size transmit across MFT to/from this service

#Region " Module Level Variables "

    'Module level variables
    Private m_FileCopyStatus As FileActionStatus
    ''' <summary>
    ''' Reused by ProcessSqlBackup if it already exists. ProcessSqlRestore always replaces it with a
    ''' new instance.
    ''' </summary>
    Private m_MELRADEXSql As FenraLia.MELRADEXSql

    ''' <summary>
    ''' Swapped to the forward target by ProcessForwardRequest and restored in its Finally block, so
    ''' the value here is only the forward target while a forward is running.
    ''' </summary>
    Private m_ParentAccessName As String
    Private m_ParentServerName As String

    ''' <summary>
    ''' The request being processed. The action paths inside it are both the input and the per-path
    ''' result record for every action in this class.
    ''' </summary>
    Private m_TaskRequest As FileTaskRequest
    ''' <summary>
    ''' Set by ProcessArchiveAdd to the path currently being archived, so other members can see
    ''' which path is in progress.
    ''' </summary>
    Private m_CurActionPath As ActionPath

#End Region

#Region " Shared Funcitons "

    ''' <summary>
    ''' Picks DataBlockSize. A positive JobState.MaxDataBlocksize is used as given. Otherwise the
    ''' smallest RecommendedBlockSize among busy paths on other servers is used, with a default when
    ''' none is found. The result is clamped to the min and max, then capped again by peak
    ''' bandwidth.
    ''' </summary>
    Private Sub SetBlocksize()

        ' A zero or negative job setting means no fixed size. Integer.MaxValue acts as a sentinel
        ' so the first recommendation found always replaces it.
        If JobState.MaxDataBlocksize <= 0 Then
            DataBlockSize = Integer.MaxValue

            If (m_TaskRequest.ActionPaths IsNot Nothing) Then
                For Each AP As ActionPath In m_TaskRequest.ActionPaths
                    If (AP IsNot Nothing) AndAlso AP.ActionResult = ActionPath.ActionResults.Busy Then
                        ' Paths on the request's own server are skipped, so only remote services'
                        ' recommendations can lower the size.
                        If (AP.ComServerNameUpper <> m_TaskRequest.ComServerNameUpper) Then
                            ' A server with no service item found gives a null CSI and adds
                            ' nothing.
                            Dim CSI As ComServiceItem = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(AP.ComServerNameUpper)

                            If (CSI IsNot Nothing) Then
                                Dim BlockSize As Integer = CSI.RecommendedBlockSize
                                If BlockSize < DataBlockSize Then
                                    DataBlockSize = BlockSize
                                End If
                            End If
                        End If
                    End If
                Next
            End If


            ' No recommendation was found. The default is 65536 bytes when IsSureSync7 is set and
            ' 524288 bytes (1024 × 512) otherwise.
            If DataBlockSize = Integer.MaxValue Then
                If cMELRADEX.IsSureSync7 Then
                    DataBlockSize = (&H10000)
                Else
                    DataBlockSize = (&H400) * 512
                End If
            End If

        Else
            DataBlockSize = JobState.MaxDataBlocksize
        End If

        'limit the byte size
        If DataBlockSize > m_MaxDataBlksize Then
            DataBlockSize = m_MaxDataBlksize 'Largest byte size transmit across MFT to/from this service
        ElseIf DataBlockSize < m_MinDataBlksize Then
            DataBlockSize = m_MinDataBlksize
        End If

        ' Bandwidth caps run after the min/max clamp. Every cap is at least 16384, so the 8192
        ' minimum still holds.
        If (JobState.PeakBandwidth > 0) Then

            ' Only an exact zero picks the tiered caps. For example, PeakBandwidth 1000 caps a
            ' 524288 size at 32768, and PeakBandwidth above 2500 adds no cap. A negative or
            ' positive MaxDataBlocksize takes the Else branch and a flat 131072 cap.
            If (JobState.MaxDataBlocksize = 0) Then

                If (JobState.PeakBandwidth <= 750) Then

                    If (DataBlockSize > &H4000) Then
                        DataBlockSize = &H4000
                    End If
                ElseIf (JobState.PeakBandwidth <= 1250) Then

                    If (DataBlockSize > &H8000) Then
                        DataBlockSize = &H8000
                    End If
                ElseIf (JobState.PeakBandwidth <= 2500) Then

                    If (DataBlockSize > &H10000) Then
                        DataBlockSize = &H10000
                    End If
                End If

            Else
                If (DataBlockSize > &H20000) Then
                    DataBlockSize = &H20000
                End If
            End If

        End If

    End Sub

#End Region

    ''' <summary>
    '''   Process Forward request
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ProcessForwardRequest() As Boolean

        ' Saved routine id from the push, restored by the pop in Finally.
        Dim PrevRoutine As Integer

        ' Request identity and parent names are captured before anything changes, so Finally can
        ' put them back whether the forward succeeds, fails or throws.
        Dim SaveSourceId, SaveRequestId As Guid

        Dim SaveParentAccessName As String
        Dim SaveParentServerName As String

        ' False unless the send succeeds and the task was not cancelled.
        ProcessForwardRequest = False

        Try

            PrevRoutine = cMELRADEX.MELRADEX_RoutinePush((Me.ModuleName & ".ProcessForwardRequest"), -2)

            With m_TaskRequest
                SaveSourceId = .SourceId

                SaveRequestId = .RequestId
                SaveParentAccessName = Me.m_ParentAccessName
                SaveParentServerName = Me.m_ParentServerName

                ' While forwarding, the request's target service becomes the parent.
                Me.m_ParentAccessName = .ComServiceAccessName
                Me.m_ParentServerName = .ComServerName

                'Assign the New FileAction
                .FileAction = .ForwardedFileAction
                ' It is necessary to signal this process by using the available flags field.
                .Flags = (.Flags Or RequestFlags.ForwardRequest)
                ' A fresh RequestId is used for the forwarded copy. Finally puts back the caller's
                ' id.
                .RequestId = Guid.NewGuid
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Forwarding request to {0} for FileAction={1}", _
                                                         .ComServerName, _
                                                         .FileAction.ToString), _
                                           True, True)
                End If

                ' Looks up the target service, creating an entry if none exists, and connects to
                ' it directly. Connection failures come back through ex instead of being thrown.
                Dim CSI As ComServiceItem = cFileIOService.ServiceSet.FindOrCreateServiceItem(.ComServerName, .ComServiceAccessName, AgentConfig_Flags.SkipStatusListInEventLog)

                CSI.AttemptDirectConnect = True
                Dim ex As MELRADEXException = Nothing
                CSI.FileIOConnectToService(ex)
                ' Connect failed. The error is recorded, which also cancels actions. Busy paths on
                ' the target server are closed as CompleteEvent, and every other busy path is
                ' marked Forwarded.
                If ex IsNot Nothing Then
                    CreateTaskException(ex)
                    For Each AP As ActionPath In m_TaskRequest.ActionPaths
                        If AP IsNot Nothing AndAlso AP.ActionResult = ActionPath.ActionResults.Busy Then
                            If AP.ComServerName.Equals(m_TaskRequest.ComServerName, StringComparison.InvariantCultureIgnoreCase) Then
                                AP.ActionResult = ActionPath.ActionResults.CompleteEvent
                            Else
                                AP.ActionResult = ActionPath.ActionResults.Forwarded
                            End If
                        End If
                    Next
                Else

                    'Send the forward request
                    If Not cFileIOService.SendRequestToRemotes(m_TaskRequest, ex, Guid.Empty, Nothing, True) Then
                        ' The send failed. Each busy path's error is closed the same way as a
                        ' connect failure. A network error whose message starts with the local
                        ' service name also gets a prefix naming the path's server, so the log
                        ' shows which remote was being reached.
                        For Each AP As ActionPath In m_TaskRequest.ActionPaths
                            If AP IsNot Nothing Then
                                With AP
                                    If .ActionResult = ActionPath.ActionResults.Busy Then
                                        If (.ResultEx IsNot Nothing) AndAlso (.ResultEx.EventCategory = MELRADEXCommon.EventCategory.NETWORK) Then
                                            If .ResultEx.Message.StartsWith(cFileIOService.ServiceSet.LocalServiceItem.DisplayName(False)) Then
                                                .ResultEx.AddMessagePrefix(String.Format(MELRADEX_Msg(5798), .ComServerName))
                                            End If
                                        End If
                                        If .ComServerName.Equals(m_TaskRequest.ComServerName, StringComparison.InvariantCultureIgnoreCase) Then
                                            .ActionResult = ActionPath.ActionResults.CompleteEvent
                                        Else
                                            .ActionResult = ActionPath.ActionResults.Forwarded
                                        End If
                                    End If
                                End With
                            End If
                        Next
                        ' Leaves with the result still False. Finally still restores the saved
                        ' state.
                        Exit Try
                    End If
                    ' A cancel raised during the send also returns False, even though the send
                    ' itself succeeded.
                    If Me.CancelAction Then
                        Exit Try
                    End If
                    ProcessForwardRequest = True

                End If

            End With

        Catch ex As Exception
            ' The error is attached and then rethrown, so the caller handles it. Finally still
            ' runs the restore.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            With m_TaskRequest
                .SourceId = SaveSourceId
                .RequestId = SaveRequestId

                Me.m_ParentAccessName = SaveParentAccessName
                Me.m_ParentServerName = SaveParentServerName

                ' Clears the ForwardRequest flag set above, so later use of this request is not
                ' treated as a forward.
                m_TaskRequest.Flags = m_TaskRequest.Flags And (Not RequestFlags.ForwardRequest)
            End With

            cMELRADEX.MELRADEX_RoutinePop(PrevRoutine)

        End Try

    End Function

    ''' <summary>
    ''' Reloads the agent configuration. Errors are attached and rethrown to the caller, and the
    ''' routine stack is popped in every case.
    ''' </summary>
    Private Sub ProcessRefreshConfig()

        Dim PrevRoutine As Integer
        Try

            PrevRoutine = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessRefreshConfig", -2)
            cFileIOService.RefreshAgentConfig()
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PrevRoutine)
        End Try

    End Sub


    ''' <summary>
    '''   Adds exception data to the task request record structure including event severity and status
    ''' </summary>
    ''' <param name="ex">Add exception to the task context</param>
    ''' <remarks></remarks>
    Private Sub CreateTaskException(ByVal ex As Exception)

        ' Only the first error becomes the task's exception. Later errors are appended to its
        ' message on a new line, so one exception holds the whole error history.
        If m_TaskRequest.ex Is Nothing Then
            ' A non-MELRADEX exception is wrapped. The initializer overrides the constructor's
            ' Alert/DATA with Notification/BUG.
            If TypeOf (ex) Is MELRADEXException Then
                m_TaskRequest.ex = CType(ex, MELRADEXException)
            Else
                'Creates an instance of an MELRADEX Exception in task request record.
                m_TaskRequest.ex = New MELRADEXException(cMELRADEX, ex, 0, "", MELRADEXCommon.EventSeverity.Alert, MELRADEXCommon.EventCategory.DATA, "") With {.EventSeverity = MELRADEXCommon.EventSeverity.Notification, .EventCategory = MELRADEXCommon.EventCategory.BUG}
            End If
        Else
            'adds an auto carriage return/line feed before appending the next message.
            m_TaskRequest.ex.AddMessage(Environment.NewLine & MELRADEXException.MELRADEX_ExceptionMessage(ex))
        End If

        With m_TaskRequest.ex
            ' Fills any unset severity or category with Alert and DATA, so the attach call below
            ' always gets concrete values.
            If .EventSeverity = MELRADEXCommon.EventSeverity.NotSet Then
                .EventSeverity = MELRADEXCommon.EventSeverity.Alert
            End If
            If .EventCategory = MELRADEXCommon.EventCategory.NotSet Then
                .EventCategory = MELRADEXCommon.EventCategory.DATA
            End If
            ' A stack trace is kept only for severity at or above Event, and only when none is
            ' stored yet. The incoming exception's trace is preferred. If it has none, a generated
            ' trace goes into Source instead.
            If (CInt(.EventSeverity) >= CInt(MELRADEXCommon.EventSeverity.Event)) AndAlso (Len(.StackTrace) = 0) Then
                If Len(ex.StackTrace) > 0 Then
                    .SetStackTrace(ex.StackTrace)

                Else
                    m_TaskRequest.ex.Source = MELRADEXCommon.StackTrace(cMELRADEX.DebugMode, 2)
                End If
            End If
        End With

        ' Reports the accumulated task exception.
        cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, MELRADEXCommon.EventSeverity.NotSet, MELRADEXCommon.EventCategory.NotSet, m_TaskRequest.ex, "")

        ' Every call cancels the task's actions, so callers only need to mark paths. Calling this
        ' is enough to stop the task.
        Me.CancelActions()

    End Sub

    ''' <summary>
    '''   Performs a back up of a database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessSqlBackup()

        ' The SQL source and backup destination are chosen from busy paths. A path flagged IsSQLDb
        ' is the source, and any other busy path is the destination. If several paths match, the
        ' last one in order is kept.
        Dim PrevRoutineId As Integer
        Dim sp As ActionPath = Nothing
        Dim dp As ActionPath = Nothing

        Try

            PrevRoutineId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".ProcessSqlBackup", -2)

            For Each AP As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If (AP.ActionResult = ActionPath.ActionResults.Busy) Then
                    If AP.IsSQLDb Then
                        sp = AP
                    Else
                        dp = AP
                    End If
                End If
            Next

            ' Missing source or destination records the error on the request directly, logs it,
            ' cancels busy paths and skips the backup. CreateTaskException is not called here.
            If (sp Is Nothing) Then
                'No Source Db path then abort
                Me.m_TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0, "Cannot perform the backup.  The required source SQL database path not supplied. ", MELRADEXCommon.EventSeverity.Alert, MELRADEXCommon.EventCategory.DATA, "")
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(Me.m_TaskRequest.ex.ToString, True, True)
                End If
                Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
                Exit Try
            End If
            If (dp Is Nothing) Then
                'No destination path then abort
                Dim errMsg As String = MELRADEX_Msg(5799)
                errMsg &= MELRADEX_Msg(5800)

                Me.m_TaskRequest.ex = New MELRADEXException(cMELRADEX, Nothing, 0, errMsg, MELRADEXCommon.EventSeverity.Alert, MELRADEXCommon.EventCategory.DATA, "")
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(Me.m_TaskRequest.ex.ToString, True, True)
                End If
                Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
                Exit Try
            End If


            ' Created once and reused across backups. The progress handler is reattached on every
            ' call.
            If m_MELRADEXSql Is Nothing Then
                m_MELRADEXSql = New FenraLia.MELRADEXSql(cMELRADEX, Nothing)
            End If

            m_MELRADEXSql.PercentCompleteEventHandler = New Microsoft.SqlServer.Management.Smo.PercentCompleteEventHandler(AddressOf Me.SQLProgressEventHandler)

            ' Status is replaced under the lock so that readers of progress never see a
            ' half-filled record.
            SyncLock FileCopyProgressLock
                m_FileCopyStatus = New FileActionStatus
                With m_FileCopyStatus
                    .BytesCopied = 0
                    .BytesTransmitted = 0
                    .FileAction = ActionRequests.SqlBackup
                    .StartTime = Date.UtcNow
                    .SubFolder = m_TaskRequest.Subfolder
                    ' Fixed initial value for the activity check timestamp.
                    .LastActionActivityCheck = New Date(599266080000000000L)
                End With
            End SyncLock

            ' Roots use the form "[server]root", for example "[SRV1]D:\Dumps" for the destination
            ' and "[SQL1]INST" for the source.
            With m_FileCopyStatus
                .Flags = FileActionStatus.FileActionFlags.BUPPR_DB
                .FileName = FullPath(sp)
                .DestRoots = New List(Of String)(New String() _
                                            {String.Format("[{0}]{1}", dp.ComServerName, dp.RootPath)}).ToArray
                .SourceRoot = String.Format("[{0}]{1}", sp.ComServerName, sp.RootPath)
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DB Backup FileCopyStatus: {0}", .ToString), True, True)
                End If

            End With

            ' Runs the backup from the source path's FileName and RootPath into the file built
            ' from the destination's index path. Auth type and backup type are cast from the
            ' path's stored codes. Credentials pass through ProcessValue. SQLActivityCheckHandler
            ' is called back while it runs.
            If Not m_MELRADEXSql.DoBackup(sp.FileName, sp.RootPath, _
                                     CType(sp.SQLAuthType, FenraLia.MELRADEXSql.DBAuthenticationCodes), _
                                     CType(sp.SQLBackupFileType, FenraLia.MELRADEXSql.BackupTypes), m_TaskRequest.FullPath(dp.IdxPath, True), _
                                     AddressOf Me.SQLActivityCheckHandler, _
                                     cFileIOService.ProcessValue(sp.PathUserId), cFileIOService.ProcessValue(sp.PathPassword)) Then

                ' A failed backup is recorded on the source path's ResultEx, not on the task, and
                ' every busy path is cancelled.
                sp.ResultEx = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5803), MELRADEXCommon.EventSeverity.Alert, MELRADEXCommon.EventCategory.DATA, "")
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(sp.ResultEx.ToString, True, True)
                End If
                Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
                Exit Try

            End If

            ' On success an info event is raised on the source path, and both paths are marked
            ' Success by their IdxPath index into ActionPaths.
            CreatePathEvent(Me.m_TaskRequest.ActionPaths(sp.IdxPath), MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.Success, MELRADEX_Msg(5804), Nothing, Integer.MinValue)

            Me.m_TaskRequest.ActionPaths(sp.IdxPath).ActionResult = ActionPath.ActionResults.Success

            Me.m_TaskRequest.ActionPaths(dp.IdxPath).ActionResult = ActionPath.ActionResults.Success

        Catch ex As Exception
            ' Any exception during the backup is recorded on the task, and all still-busy paths
            ' are cancelled.
            Me.CreateTaskException(ex)
            Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
        Finally

            cMELRADEX.MELRADEX_RoutinePop(PrevRoutineId)

        End Try

    End Sub

    ' Performs a restore of a database

    Private Sub ProcessSqlRestore()

        ' Path 0 is the database. Paths after it are backup files applied to that database in
        ' order.
        Dim PrevRoutineId As Integer
        Dim sp As ActionPath = Nothing
        Dim SPIsqlEx As MELRADEXException = Nothing

        Try
            PrevRoutineId = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".ProcessSqlRestore", -2)

            ' A new instance is made for every restore, unlike backup, which reuses the existing
            ' one.
            m_MELRADEXSql = New FenraLia.MELRADEXSql(cMELRADEX, Nothing)

            m_MELRADEXSql.PercentCompleteEventHandler = New Microsoft.SqlServer.Management.Smo.PercentCompleteEventHandler(AddressOf Me.SQLProgressEventHandler)

            SyncLock FileCopyProgressLock
                m_FileCopyStatus = New FileActionStatus
                With m_FileCopyStatus
                    .BytesCopied = 0
                    .BytesTransmitted = 0
                    .FileAction = ActionRequests.SqlRestore
                    .StartTime = Date.UtcNow
                    .SubFolder = m_TaskRequest.Subfolder
                End With
            End SyncLock

            'Assuming that there is only one Db to restore
            sp = m_TaskRequest.ActionPaths(0)

            ' Path 0 must be a SQL database path. Otherwise the task fails before any restore
            ' starts.
            If Not sp.IsSQLDb Then
                SPIsqlEx = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5806), MELRADEXCommon.EventSeverity.Alert, MELRADEXCommon.EventCategory.DATA, "")
                CreateTaskException(SPIsqlEx)
                Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
                Exit Try
            End If

            ' With only the database path, the database is recovered in place using its stored
            ' auth and credentials.
            If (m_TaskRequest.ActionPaths.Count = 1) Then

                ' Restore the original database
                If (sp.Flags And PathFlags.FinalRecover) = 0 Then
                    ' This status has no source root, because no backup file is involved.
                    SyncLock FileCopyProgressLock
                        With m_FileCopyStatus
                            .BytesCopied = 0
                            .BytesTransmitted = 0
                            .Flags = FileActionStatus.FileActionFlags.RSTREQ
                            .FileName = Me.FullPath(sp)
                            .DestRoots = Nothing
                            .DestRoots = New List(Of String)(New String() {String.Format("[{0}]{1}", sp.ComServerName, sp.RootPath)}).ToArray
                            .SourceRoot = Nothing
                            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DB Restore FileCopyStatus: {0}", .ToString), True, True)
                            End If

                        End With
                    End SyncLock

                    SPIsqlEx = Nothing
                    m_MELRADEXSql.RecoverDatabase(sp.FileName, sp.RootPath, _
                                             CType(sp.SQLAuthType, FenraLia.MELRADEXSql.DBAuthenticationCodes), _
                                             SPIsqlEx, _
                                             cFileIOService.ProcessValue(sp.PathUserId), cFileIOService.ProcessValue(sp.PathPassword))
                    ' Recovery errors come back through SPIsqlEx, not as a thrown exception. On
                    ' failure they are raised as an alert on the path and all busy paths are
                    ' cancelled.
                    If (SPIsqlEx IsNot Nothing) Then
                        CreatePathEvent(sp, MELRADEXCommon.EventSeverity.Alert, MELRADEXCommon.EventCategory.DATA, "", SPIsqlEx, Integer.MinValue)
                        sp.ActionResult = ActionPath.ActionResults.Cancel
                        Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)

                    Else
                        CreatePathEvent(sp, MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.Success, MELRADEX_Msg(5807), Nothing, Integer.MinValue)

                    End If
                Else
                    ' FinalRecover needs backup files to apply, so a lone database path with that
                    ' flag is rejected.
                    SPIsqlEx = New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5808), MELRADEXCommon.EventSeverity.Alert, MELRADEXCommon.EventCategory.DATA, "")
                    CreateTaskException(SPIsqlEx)
                    Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
                End If

            Else
                'Restore the following data path to the original database
                For DbIndex As Integer = 1 To m_TaskRequest.ActionPaths.Count - 1
                    Dim dp As ActionPath = m_TaskRequest.ActionPaths(DbIndex)

                    ' Verification is controlled by path 0's DoVerify flag and applies to every
                    ' backup file in the loop.
                    Dim Verifyable As Boolean = CBool((sp.Flags And PathFlags.DoVerify))
                    If Verifyable Then

                        ' During verify the status names the backup file as the source and the
                        ' database as the destination, marked RSTVRFY.
                        SyncLock FileCopyProgressLock
                            With m_FileCopyStatus
                                .BytesCopied = 0
                                .BytesTransmitted = 0
                                .Flags = FileActionStatus.FileActionFlags.RSTVRFY
                                .FileName = Me.FullPath(sp)
                                .DestRoots = Nothing
                                .DestRoots = New List(Of String)(New String() {String.Format("[{0}]{1}", sp.ComServerName, sp.RootPath)}).ToArray
                                .SourceRoot = Nothing
                                .SourceRoot = String.Format("[{0}]{1}", dp.ComServerName, dp.RootPath)
                                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DB Restore FileCopyStatus: {0}", .ToString), True, True)
                                End If
                            End With
                        End SyncLock

                        Dim lastError As String = ""
                        ' Checks the backup file against the database before restoring it. The
                        ' reason for any failure is returned in lastError.
                        If Not m_MELRADEXSql.VerifyBackup(sp.FileName, Me.FullPath(dp), _
                                                     sp.RootPath, CType(sp.SQLAuthType, FenraLia.MELRADEXSql.DBAuthenticationCodes), _
                                                     lastError, _
                                                     AddressOf SQLActivityCheckHandler, _
                                                     cFileIOService.ProcessValue(sp.PathUserId), cFileIOService.ProcessValue(sp.PathPassword)) Then

                            Me.CreatePathEvent(dp, MELRADEXCommon.EventSeverity.Notification, MELRADEXCommon.EventCategory.DATA, _
                                               String.Format("Unable to verify Backup file {2}, for database={0} - {1}", sp.FileName, lastError, FullPath(dp)), Nothing, Integer.MinValue)

                            ' A failed verify cancels this file and all busy paths, and Exit Try
                            ' stops any later files from being applied.
                            dp.ActionResult = ActionPath.ActionResults.Cancel
                            Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
                            Exit Try
                        End If
                    End If

                    SyncLock FileCopyProgressLock
                        'Restore the following data path to the original database

                        With m_FileCopyStatus

                            .BytesCopied = 0
                            .BytesTransmitted = 0

                            ' Same status layout as verify, but marked as a restore request.
                            .Flags = FileActionStatus.FileActionFlags.RSTREQ


                            ' Setting the source file name
                            .FileName = Me.FullPath(sp)
                            '  Evaluating the destination root and setting that variable
                            .DestRoots = Nothing
                            .DestRoots = New List(Of String)(New String() {String.Format("[{0}]{1}", sp.ComServerName, sp.RootPath)}).ToArray
                            ' Evaluating the source root
                            .SourceRoot = Nothing

                            .SourceRoot = String.Format("[{0}]{1}", dp.ComServerName, dp.RootPath)
                            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DB Restore FileCopyStatus: {0}", .ToString), True, True)
                            End If
                        End With
                    End SyncLock

                    ' FinalRecover gives Recovery on the last file and NoRecovery before it,
                    ' Recovery gives NoRecovery, and neither gives Standby. The flags come from
                    ' path 0.
                    Dim RestoreState As FenraLia.MELRADEXSql.RecoveryState = FenraLia.MELRADEXSql.RecoveryState.Recovery
                    If (sp.Flags And PathFlags.FinalRecover) <> 0 Then
                        ' For example, with four paths and FinalRecover set, files 1 and 2 restore
                        ' with NoRecovery and file 3 with Recovery.
                        RestoreState = If(DbIndex = m_TaskRequest.ActionPaths.Count - 1, FenraLia.MELRADEXSql.RecoveryState.Recovery, FenraLia.MELRADEXSql.RecoveryState.NoRecovery)
                    ElseIf (sp.Flags And PathFlags.Recovery) <> 0 Then
                        RestoreState = FenraLia.MELRADEXSql.RecoveryState.NoRecovery
                    Else
                        RestoreState = FenraLia.MELRADEXSql.RecoveryState.Standby
                    End If

                    SPIsqlEx = Nothing

                    ' Restores backup file dp into database sp.FileName. The backup type comes
                    ' from the file's path, while auth, credentials, relocation files and the
                    ' no-recovery, skip-tail-log and overwrite flags come from path 0.
                    m_MELRADEXSql.DoRestore(sp.FileName, CType(dp.SQLBackupFileType, FenraLia.MELRADEXSql.BackupTypes), Me.FullPath(dp), sp.RootPath, CType(sp.SQLAuthType, FenraLia.MELRADEXSql.DBAuthenticationCodes), _
                                           SPIsqlEx, AddressOf Me.SQLActivityCheckHandler, RestoreState, cFileIOService.ProcessValue(sp.PathUserId), cFileIOService.ProcessValue(sp.PathPassword), _
                                           CBool(sp.Flags And PathFlags.SqlNoRecovery), CBool(sp.Flags And PathFlags.SqlSkipTailLogBak), _
                                           sp.SQLRelocationFiles, CBool((sp.Flags And PathFlags.SqlOverWriteDb)))

                    ' The first failed restore stops the loop, cancels all busy paths, and leaves
                    ' files already applied in place.
                    If (SPIsqlEx IsNot Nothing) Then
                        CreatePathEvent(sp, MELRADEXCommon.EventSeverity.Alert, MELRADEXCommon.EventCategory.DATA, "", SPIsqlEx, Integer.MinValue)
                        sp.ActionResult = ActionPath.ActionResults.Cancel
                        Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
                        Exit Try

                    Else
                        ' Each restored file gets its own success event on its path.
                        CreatePathEvent(dp, MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.Success, MELRADEX_Msg(5809), Nothing, Integer.MinValue)

                    End If

                Next

            End If
        Catch ex As Exception

            ' Any thrown error, including an empty or unexpected path list, is recorded and
            ' cancels all busy paths.
            CreateTaskException(ex)
            Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
        Finally

            cMELRADEX.MELRADEX_RoutinePop(PrevRoutineId)

        End Try

    End Sub


    ''' <summary>
    '''     Archive the Disk files with an archive option
    '''  </summary>
    Private Sub ProcessArchiveAdd()

        ' Saved routine id, restored in Finally.
        Dim PrevRoutine As Integer
        Dim sp As ActionPath = Nothing

        Try

            PrevRoutine = cMELRADEX.MELRADEX_RoutinePush(Me.ModuleName & ".ProcessArchiveAdd", -2)
            ' The first non-null path flagged as a source is used, whatever its ActionResult.
            For Each ap As ActionPath In Me.m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If (ap.IsSourcePath) Then
                    sp = ap
                    Exit For
                End If
            Next

            ' Every busy non-source path receives the archived source. One path's failure does not
            ' stop the others, since only a thrown exception ends the loop.
            For Each AP As ActionPath In Me.m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
                If AP.ActionResult = ActionPath.ActionResults.Busy AndAlso Not AP.IsSourcePath Then
                    m_CurActionPath = AP
                    ' Path details for the target, built from its full path and passed to
                    ' ArchiveAddDir.
                    Dim CurrentPathInfo As New MELRADEXPathInfo(Me.FullPath(m_CurActionPath), False, False, 0, False, 0, "")
                    'Archive the source file to this path
                    If Me.ArchiveAddDir(sp, AP, ArchInternalTypes.Others, CurrentPathInfo, False) Then
                        ' A task event is raised only when ArchiveAddDir reports success.
                        Me.CreatePathEvent(AP, MELRADEXCommon.EventSeverity.Info, MELRADEXCommon.EventCategory.TASK, MELRADEX_Msg(2445), Nothing, Integer.MinValue)
                    End If
                End If
            Next
        Catch ex As Exception
            ' A thrown error records the task exception and cancels every path still busy.
            CreateTaskException(ex)
            Me.MarkAllBusyPathsAction(ActionPath.ActionResults.Cancel)
        Finally

            cMELRADEX.MELRADEX_RoutinePop(PrevRoutine)

        End Try

    End Sub

End Class
