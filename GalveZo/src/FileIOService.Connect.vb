Imports System.Data.SqlClient
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports DallaTix
Imports DallaTix.Constants
Imports DallaTix.MELRADEXStorageAgent
Imports DorleTra
Imports DorleTra.MachineName
Imports DorleTra.MELRADEXCommon
Imports ValriRiaLib
Imports AltaNix
Imports AltaNix.MELRADEXComServiceShared
Imports MELRADEXComServiceSetLib
Imports MELRADEXEnumLib
Imports ZendaTec
Imports MELRADEXLicenseLib4
Imports MELRADEXThrottleLib
Imports System.Threading

Partial Public Class FileIOService
    Inherits MELRADEXServiceBase
    Implements IFileIOService
    Implements IUdpFileIOService

#Region "Variables and Properties"

    '---- Maintain state information for each job that we've seen before ----

    '---- Maintain throttling information for each drive/volume we've seen before ----
    Private m_LogicalDriveThrottles As Dictionary(Of String, List(Of PhysicalDiskThrottleInfo))

    '---- Service-level trace and log info ----------------------------------------------------------------------------------
    Private m_ServiceTraceFlags As MELRADEXEnums.LogDetailLevels
    ''' <summary>
    ''' When set, ConnectToService starts the trace log with 1000 as the third LogStart argument
    ''' instead of 0.
    ''' </summary>
    Private m_ServiceUsingWrapTrace As Boolean

    '---- Shared data ------------------------------------------------------------------------------------------------------

#End Region 'Variables and Properties

#Region "IFileIOService Implementation Members"

    ''' <summary>
    ''' Sets up per-job logging, reads the caller's headers and IP address, and fills RetData with
    ''' this agent's product, version, name and public certificate. It rejects clients that are too
    ''' old or from an incompatible product, and checks the caller's IP address. It then saves the
    ''' callback context and creates or refreshes the job state under JobStatesLock. Last, it starts
    ''' background work. Failures are never thrown to the caller; the Catch packs them into
    ''' RetData.ExData, so callers must inspect ExData rather than rely on a fault.
    ''' </summary>
    Public Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) _
            As FileIOConnectData _
            Implements IFileIOService.ConnectToService
        Dim ra_SourceId As Guid
        Dim ra_SessionId As String
        Dim RetData As FileIOConnectData
        Dim TaskKey As Integer
        Dim CallerId As String = ""

        ' Created before the Try so the Catch and Finally blocks can always fill in and log the
        ' same object that is returned.
        RetData = New FileIOConnectData

        Try
            Dim CreatingJobState As Boolean
            Dim CheckService As MELRADEXCommon.MELRADEXProgramIds

            ' The integer is cast without a range check; a value matching no special program id
            ' simply takes the Case Else path when job state is updated below.
            CheckService = CType(Type, MELRADEXProgramIds)

            '---- allows the cloud to correctly identify our log tracing ----------------------------------------------------
            If (CheckService = MELRADEXProgramIds.MelradexCloud OrElse CheckService = MELRADEXProgramIds.VirtualSource) Then JobDisplayId = m_ServiceLogTaskId

            '---- start logging and trace for this system -------------------------------------------------------------------
            If (Len(JobDisplayId) > 0) Then
                ' A JobDisplayId of "J42" names the log files with the prefix "J42 FileIO" and no
                ' leading date, so each job's trace is kept in its own file.
                cMELRADEX.LogTaskId = JobDisplayId
                cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
                cMELRADEX.cMELRADEXLog.LogFileNamePrefix = $"{JobDisplayId} FileIO"

                ' Tracing is started only when the LogDetailTrace bit is set in the service flags;
                ' otherwise the log may stay inactive and every LogIsActive-guarded message below
                ' is skipped.
                If (((CType(m_ServiceTraceFlags, Int32)) And CInt(MELRADEXEnums.LogDetailLevels.LogDetailTrace)) <> 0) Then
                    cMELRADEX.cMELRADEXLog.DetailLevel = m_ServiceTraceFlags
                    If (m_ServiceUsingWrapTrace) Then
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                    Else
                        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                    End If
                ElseIf (CheckService = MELRADEXProgramIds.SureSync) Then
                End If
            Else
                ' An empty JobDisplayId falls back to the service-level task id, so log entries
                ' still carry an identifier.
                cMELRADEX.LogTaskId = m_ServiceLogTaskId
            End If

            '---- track for exceptions -------------------------------------------------------------------------------------
            TaskKey = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.ConnectToService")

            Dim ActualMachineName As String = ""
            Dim SessionId As String = ""
            Dim NewService As ComServiceItem

            '---- make sure we have proper credentials ------------------------------------------------------------------
            NewService = ExtractHeaderValues(ra_SourceId, SessionId, ActualMachineName)

            ' This runs before any validation, so rejected connection attempts are still traced
            ' with their header and client values.
            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"SourceMachine={ActualMachineName}, SourceId={ra_SourceId}, SessionId={SessionId}{Environment.NewLine}" &
                                       $"Type={CheckService.ToString()}, AccessName={AccessName}, JobId={JobId.ToString()}, JobDisplayId={JobDisplayId}{Environment.NewLine}" &
                                       $"ClientData with MELRADEXComServiceSetLib Version: {Environment.NewLine}{ClientData.ToString()}")
            End If

            '---- validate connection attributes ------------------------------------------------------------------------
            Dim CallerIP As String = ""
            ' Later paired with CallerIP so the sender's address can be checked against the name
            ' the client claims.
            Dim CallerName As String

            '---- get the caller data ------------------------------------------------------------------------------------
            If (OperationContext.Current IsNot Nothing) Then
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg($"Callback Channel.State={OperationContext.Current.Channel.State}")

                ' Only Opened or Opening channels are accepted; Closed, Faulted and the other
                ' states throw, which ends in the Catch and is returned as ExData.
                If ((OperationContext.Current.Channel.State <> CommunicationState.Opened) AndAlso (OperationContext.Current.Channel.State <> CommunicationState.Opening)) Then
                    '---- we cannot hold the caller in the case of callbacks, better to let the server handle things normally ---------------------------
                    Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Unable to process connect request. Callback channel is closed. ",
                                           MELRADEXCommon.EventSeverity.ErrorImmediate, MELRADEXCommon.EventCategory.Connecting)
                Else
                    '---- get the remote endpoint of the caller --------------------------------------------------------------------------
                    Dim EndPoint As RemoteEndpointMessageProperty
                    ' If the remote endpoint property is absent, CallerIP stays empty and the IP
                    ' validation further down is skipped entirely.
                    Dim Props As MessageProperties = OperationContext.Current.IncomingMessageProperties
                    If (Props.Keys.Contains(RemoteEndpointMessageProperty.Name)) Then
                        '---- get the caller IP address --------------------------------------------------------------------
                        EndPoint = CType(Props(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
                        CallerIP = EndPoint.Address

                        If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg($"ConnectToService requested from {CallerIP}:{EndPoint.Port}")
                    End If
                End If
            End If
            ' ClientData is dereferenced unconditionally here, and a missing ComputerName becomes
            ' "", which later counts as missing identification when an IP address is known.
            CallerName = If(ClientData.ComputerName, "")

            '---- return the current agent state information -------------------------------------------------------------------
            With RetData
                .ProductId = cMELRADEX.MELRADEX_ProductId
                .VersionString = MELRADEX_AssemblyFileVersion()
                ' The version string is parsed into bytes and packed by BytesToInt, giving the
                ' same integer form that clients send in ClientData.VersionInt, so versions
                ' compare as plain integers.
                .VersionInt = cMELRADEX.BytesToInt(cMELRADEX.ParseVersionString(.VersionString))
                ' Flags start cleared so only flags raised by the checks below reach the client.
                .Flags = 0
                .PublicCert = ""

                Dim VersionInt As Int32

                ' A client VersionInt of zero or less skips both the minimum-version and
                ' product-compatibility checks.
                If (ClientData.VersionInt > 0) Then
                    VersionInt = cMELRADEX.BytesToInt(New Byte() {8, 0, 1, 1})
                    If (cMELRADEX.IsSureSync7) Then
                        VersionInt = cMELRADEX.BytesToInt(New Byte() {7, 1, 14, 0})
                    End If
                    '---- Upgrade this client and cancel the operation ----
                    If (ClientData.VersionInt < VersionInt) Then
                        ' The flag is set on RetData before throwing, and because the Catch
                        ' returns that same RetData, the client receives ServiceUpgradeRequired
                        ' together with the error data.
                        .Flags = .Flags Or FileIOConnectData.ConnectFlags.ServiceUpgradeRequired
                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, MELRADEX_Msg(5795), MELRADEXCommon.EventSeverity.ErrorImmediate, MELRADEXCommon.EventCategory.AgentVersion)
                    End If

                    '---- confirm that the client and server are using the same major product versions ----
                    If (cMELRADEX.MELRADEX_ProductId = ProductIds.SurePathSync OrElse cMELRADEX.MELRADEX_ProductId = ProductIds.VirtualTarget OrElse cMELRADEX.MELRADEX_ProductId = ProductIds.VirtualSource) Then
                        ' When this agent is one of the three listed products, the client must be
                        ' one of those same three; agents of any other product skip this check.
                        If (ClientData.ProductId <> ProductIds.SurePathSync AndAlso ClientData.ProductId <> ProductIds.VirtualTarget AndAlso ClientData.ProductId <> ProductIds.VirtualSource) Then
                            Throw New MELRADEXException(cMELRADEX, Nothing, 0,
                                                   $"The client product ({cMELRADEX.MELRADEX_ProductNameAndVersionFromId(ClientData.ProductId)}) is not compatible with the agent product ({cMELRADEX.MELRADEX_ProductNameAndVersionFromId(cMELRADEX.MELRADEX_ProductId)}) on {MachineName.LocalMachine.ComputerName}. ",
                                                   MELRADEXCommon.EventSeverity.ErrorImmediate, MELRADEXCommon.EventCategory.AgentVersion)
                        End If
                    End If
                End If

                '---- set after all the checks pass....so the client reports the name -------------------------------------------
                .ComputerName = MachineName.LocalMachine.ComputerName

                ' The public certificate is offered only when ServerCertPrivateKey is non-empty,
                ' which is the same condition ProcessValue and GetSymKey require before they will
                ' decrypt anything.
                If (Len(ServerCertPrivateKey) > 0) Then
                    .PublicCert = ServerCertPublicKey
                End If
            End With

            '---- initialize the job state object for this request -------------------------------------------------------------
            If (Len(CallerIP) > 0) Then
                ' An IP address with no computer name aborts as a security error; when no IP
                ' address was found, neither this check nor the address validation runs.
                If (Len(CallerName) = 0) Then
                    Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Machine identification is missing. ",
                                           MELRADEXCommon.EventSeverity.ErrorAbort, MELRADEXCommon.EventCategory.Security)
                Else
                    '---- ensure that we know and expect this device --------------------------------------------
                    m_ServiceSet.clsValriRia.ValidateSendersIPAddress(CallerName, CallerIP)
                End If
            End If

            ' A zero version leaves the agent version on the service item unchanged.
            If (ClientData.VersionInt <> 0) Then
                '---- set this only when a version is explicitly provided, thus skipping it if using the default key ----------------------------------
                NewService.SetAgentVersion(ClientData.VersionInt)
            End If
            NewService.ClientType = CheckService

            With NewService
                ' Without an OperationContext, no callbacks are dropped or saved, so the client
                ' gets no callback channel.
                If (OperationContext.Current IsNot Nothing) Then
                    '---- save the operation context for this request -----------------------------------------------------------------------------------
                    If ((ClientData.Flags And FileIOConnectData.ConnectFlags.ReuseExistingConnection) = 0 OrElse CheckService = MELRADEXProgramIds.MelradexCloud OrElse CheckService = MELRADEXProgramIds.VirtualSource) Then
                        '---- old behavior drop all the prior connections --------------------------------------------------------------------------------------
                        .FileIODropCallbacksForSourceId(ra_SourceId)
                    End If

                    ' This runs after any drop, so the new context is not discarded; cloud and
                    ' virtual-source clients always drop earlier callbacks regardless of
                    ' ReuseExistingConnection.
                    .SaveOperationContext(OperationContext.Current, ra_SourceId, ClientData.VersionInt)
                End If
            End With

            '---- get the id for local logging ----------------------------------------------------------------------------------------------------------
            ra_SessionId = cMELRADEX.LogTaskId

            ' Clients reporting a version below this fixed threshold, including those that send
            ' zero, get credentials set on a background task, so the connect reply is not delayed.
            ' ra_SessionId is captured after LogTaskId was set above.
            If (ClientData.VersionInt < cMELRADEX.BytesToInt(New Byte() {7, 2, 10, 25})) Then
                Task.Factory.StartNew(Sub() MELRADEXThreadedSetCredentials(ra_SourceId, ra_SessionId))
            End If

            ' MyState remains Nothing for cloud and virtual-source callers; it is only used below
            ' when CreatingJobState is true.
            Dim MyState As JobStateItem = Nothing
            Dim ObsoleteJobState As JobStateItem = Nothing

            ' The lookup, the obsolete-entry removal and the Add all happen under one lock, so two
            ' connects for the same JobId cannot both add an entry; Add would throw on a duplicate
            ' key.
            SyncLock JobStatesLock
                CreatingJobState = False

                '---- update stored info -------------------------------------------------------------------------------------
                Select Case CheckService
                    ' Cloud and virtual-source connections keep no job state, so CreatingJobState
                    ' stays False and no peer sync or disposal follows.
                    Case MELRADEXProgramIds.MelradexCloud
                    Case MELRADEXProgramIds.VirtualSource
                    Case Else
                        ' An existing entry is reused as is; only its JobKey and LastJobReference
                        ' are refreshed further down.
                        If (Not m_JobStates.TryGetValue(JobId, MyState)) Then
                            If (ClientData.JobKey <> Guid.Empty) Then
                                For Each TmpState As JobStateItem In m_JobStates.Values
                                    ' The same non-empty JobKey under a different JobId marks the
                                    ' older entry obsolete. It is removed here inside the lock and
                                    ' disposed later, outside it.
                                    If (TmpState.JobKey = ClientData.JobKey) AndAlso (TmpState.JobId <> JobId) Then
                                        ObsoleteJobState = TmpState
                                        DropJobStateFromList(TmpState.JobId)
                                        ' Leaving the loop right after the removal avoids
                                        ' continuing to enumerate a dictionary that was just
                                        ' changed, and it means at most one obsolete entry is
                                        ' removed per connect.
                                        Exit For
                                    End If
                                Next
                            End If

                            MyState = New JobStateItem(JobId)
                            With MyState
                                .JobDisplayId = JobDisplayId
                                .MaxNetLoad = 100
                                .WinId = Nothing

                                ' Used only for logging: "(not allowed)" when the client did not
                                ' ask for Windows credentials, "(not available)" when it asked but
                                ' no usable identity was found, otherwise the account name.
                                Dim UserName As String = "(not allowed)"

                                If (((CType(ClientData.Flags, Int32)) And CInt(FileIOConnectData.ConnectFlags.UseWindowsCredentials)) <> 0) Then
                                    .UseWindowsCredential = True
                                    UserName = "(not available)"
                                    Try
                                        If (ServiceSecurityContext.Current IsNot Nothing) Then
                                            .WinId = ServiceSecurityContext.Current.WindowsIdentity
                                            If (.WinId IsNot Nothing) Then
                                                ' Anonymous, guest, system and unauthenticated
                                                ' identities are discarded; UseWindowsCredential
                                                ' stays True even though WinId ends up Nothing.
                                                If (.WinId.IsAnonymous OrElse .WinId.IsGuest OrElse .WinId.IsSystem OrElse Not .WinId.IsAuthenticated) Then
                                                    .WinId = Nothing

                                                    If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg("Invalid Windows account passed that will be ignored. ")
                                                Else
                                                    UserName = .WinId.Name
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' A failure reading the identity is recorded but not
                                        ' fatal; the job state is still created, with no Windows
                                        ' identity.
                                        .WinId = Nothing
                                        cMELRADEX.MELRADEX_ErrAttach(0, "Error accessing Windows Identity. ", True, False, -1, False, Nothing, Nothing, ex)
                                    End Try

                                End If

                                ' This is the only place CreatingJobState becomes True, and it
                                ' drives the peer synchronization after the lock is released.
                                CreatingJobState = True
                                m_JobStates.Add(JobId, MyState)
                                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                                    cMELRADEX.cMELRADEXLog.InsertMsg($"Created new JobState. m_JobStates.Count={m_JobStates.Count:n0}, ServerName={CallerName}, RequestersIdentityName={UserName}{Environment.NewLine}{MyState.ToString()}")
                                End If

                            End With
                        Else
                            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg($"JobState already exists for {CallerName}.")
                        End If
                        ' Runs for both new and existing entries, so the latest connect's JobKey
                        ' always wins and LastJobReference holds the UTC time of the most recent
                        ' connect.
                        MyState.JobKey = ClientData.JobKey
                        MyState.LastJobReference = DateTime.UtcNow
                End Select

            End SyncLock

            ' Done outside JobStatesLock so the call to SaveJobInfo does not hold up other
            ' connects; "/" gives a floating-point ratio, for example 100 / 100 = 1.
            If (CreatingJobState) Then
                '---- synchronize this record out to any peers -----------------------------------------------------------------
                MELRADEXThrottle.cMELRADEXThrottle.SaveJobInfo(JobId, JobDisplayId, MyState.PeakBandwidth, MyState.MaxNetLoad / 100, cMELRADEX)
            End If

            If (ObsoleteJobState IsNot Nothing) Then
                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg($"Starting thread to dispose of old JobId={ObsoleteJobState.JobId}")
                ' LongRunning keeps the disposal off the regular thread-pool workers; the task is
                ' not awaited, so the connect returns without waiting for it.
                Dim T = Task.Factory.StartNew(Sub() DisposeOfJobState(ObsoleteJobState), TaskCreationOptions.LongRunning)
            End If

            If (ClientData.ProductId = ProductIds.SurePathSync) Then
                ' The keep-alive task is started only for SurePathSync clients, once per
                ' successful connect.
                Task.Factory.StartNew(AddressOf MELRADEXThreadedKeepAlive)
            End If

        Catch ex As Exception
            '---- log the exception ----------------------------------------------------------------------------------------
            MELRADEX_AssertErrAttach(ex)

            With RetData
                ' Whatever error number or severity the exception carried, the client receives
                ' error number 1010 with Critical severity and the AgentConnect category.
                .ExData = New MELRADEXExceptionData(ex)
                With .ExData
                    .ErrNumber = 1010
                    .EventSeverity = MELRADEXCommon.EventSeverity.Critical
                    .EventCategory = MELRADEXCommon.EventCategory.AgentConnect
                    .Message = $"Exception caught connecting for session {CallerId}. {MELRADEXException.MELRADEX_ExceptionMessage(ex)}"
                End With
            End With
        Finally
            ' Runs on success and failure, so every response, including rejections, is traced.
            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg($"Response with GalveZo Version: {Environment.NewLine}{RetData.ToString()}")
            ' Pairs with the RoutinePush above to keep the routine-tracking stack balanced.
            cMELRADEX.MELRADEX_RoutinePop(TaskKey)
        End Try

        Return RetData
    End Function

#End Region 'IFileIOService Implementation Members

    ''' <summary>
    ''' Values starting with "*7" and at least three characters long are Base64 ciphertext after the
    ''' prefix and are decrypted with the server private key; anything else, including Nothing (Len
    ''' gives 0), "abc" or a bare "*7", is returned unchanged.
    ''' </summary>
    Friend Function ProcessValue(Item As String) As String
        If (Len(Item) < 3) OrElse (Not Item.StartsWith("*7")) Then
            Return Item
        Else
            If (Len(ServerCertPrivateKey) = 0) Then
                ' Encrypted input with no private key loaded is an error rather than being passed
                ' through as plain text.
                Throw New InvalidOperationException(MELRADEX_Msg(5796))
            Else
                ' Substring(2) strips the two-character "*7" marker, leaving only the Base64
                ' payload.
                Dim Data As New MELRADEXCrypto.Data() With {.Base64 = Item.Substring(2)}
                Using C As New MELRADEXCrypto.Asymmetric
                    Return C.Decrypt(Data, ServerCertPrivateKey).Text
                End Using
            End If
        End If
    End Function

    ''' <summary>
    ''' returns the decrypted symmetric key for this encrypted symmetric key block
    ''' </summary>
    ''' <param name="EncryptedSymKey">the encrypted symmetric key information</param>
    Friend Function GetSymKey(EncryptedSymKey As String) As MELRADEXCrypto.Data
        ' A Static local keeps this cache alive across calls on the same service instance, mapping
        ' each encrypted key block to its decrypted key so repeated blocks skip the asymmetric
        ' decrypt.
        Static KeySet As Dictionary(Of String, KeySave) = New Dictionary(Of String, KeySave)(256, StringComparer.OrdinalIgnoreCase)

        Dim RetKey As MELRADEXCrypto.Data = Nothing

        ' Locking the dictionary itself guards the lookup, the insert and the purge together,
        ' because the Static cache is shared by concurrent calls.
        SyncLock KeySet
            Dim MyKeySave As KeySave = Nothing

            '---- return the prior key we created and extend its lifetime -----------
            If (KeySet.TryGetValue(EncryptedSymKey, MyKeySave)) Then
                ' The expiry is sliding: each hit pushes it to four minutes from now, so keys in
                ' steady use never expire.
                MyKeySave.ExpireTime = Date.UtcNow.AddMinutes(4)
                RetKey = MyKeySave.SymKeyData
            Else
                '---- process a new symmetric key block -----------------------------------------------
                If (Len(ServerCertPrivateKey) = 0) Then
                    Throw New InvalidOperationException(MELRADEX_Msg(5796))
                Else
                    '---- decrypt the key using our private key ---------------------------
                    Dim KeyData As New MELRADEXCrypto.Data() With {.Base64 = EncryptedSymKey}
                    Using C As New MELRADEXCrypto.Asymmetric
                        ' The decrypted Data object is cached and returned directly, so later hits
                        ' for the same block return this same instance.
                        RetKey = C.Decrypt(KeyData, ServerCertPrivateKey)
                        MyKeySave = New KeySave With {
                                    .ExpireTime = Date.UtcNow.AddMinutes(4),
                                    .SymKeyData = RetKey
                                }
                        ' Add cannot collide here because TryGetValue failed for this key under
                        ' the same lock.
                        KeySet.Add(EncryptedSymKey, MyKeySave)
                    End Using
                End If

                '---- every 5 minutes, remove all the expired entries -----------------------------------
                Dim ExpireTime As Date = Date.UtcNow
                ' Starting at a far-past time makes the first cache miss run a purge. Purges run
                ' only on misses, at most once every five minutes; a key last used at t=0 expires
                ' at t=4 and is removed by the first miss at or after the next check time.
                Static LastCheckTime As Date = #1/1/1900#

                If (ExpireTime >= LastCheckTime) Then
                    LastCheckTime = ExpireTime.AddMinutes(5)

                    Dim ExpiredItems As List(Of String)
                    ' The expired keys are collected into a list first, because removing entries
                    ' while enumerating a Dictionary throws.
                    ExpiredItems = (From I In KeySet Where (DirectCast(I, KeyValuePair(Of String, KeySave)).Value.ExpireTime < ExpireTime) _
                                   Select DirectCast(I, KeyValuePair(Of String, KeySave)).Key).ToList

                    For Each KeyItem As String In ExpiredItems
                        KeySet.Remove(KeyItem)
                    Next
                End If
            End If
        End SyncLock

        Return RetKey
    End Function

    ''' <summary>
    ''' Records the caller's latency and callback context, and merges any database configuration the
    ''' client sends. For an existing job it then adjusts logging and the Windows identity. It
    ''' returns Nothing on success, or the exception data with a prefixed message on failure; an
    ''' unknown JobId is not an error.
    ''' </summary>
    Public Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData Implements IFileIOService.SetCredentials
        Dim TaskKey As Integer
        Dim ra_SourceId As Guid
        Dim RetVal As MELRADEXExceptionData = Nothing

        Try
            Dim NewClientMember As ComServiceItem

            ' The log task id is switched to the job's display id before RoutinePush, so this
            ' call's entries are attributed to that job.
            cMELRADEX.LogTaskId = Credentials.JobDisplayId
            TaskKey = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SetCredentials")

            Dim CallerId As String = ""
            Dim SessionId As String = ""
            Dim CurrJobState As JobStateItem

            '---- unpack our header info ------------------------------------------------------------------------------------------
            NewClientMember = ExtractHeaderValues(ra_SourceId, SessionId, CallerId)

            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"SourceMachine={CallerId}, SourceId={ra_SourceId}, SessionId={SessionId}" & Environment.NewLine &
                                       $"This File I/O AgentVersion={MELRADEX_AssemblyFileVersion()}" & Environment.NewLine &
                                       Credentials.ToString())
            End If

            NewClientMember.Latency = Credentials.Latency
            ' Unlike ConnectToService, no client version is passed here.
            NewClientMember.SaveOperationContext(OperationContext.Current, ra_SourceId)

            '------below is duplicated in FIOAPI -----------------------------------------------------------------
            If (Len(Credentials.ConnectionDB) > 0) Then
                ' ConnectionDB carries XML that is read into a DBAgentConfig and merged into the
                ' service configuration for the calling machine.
                Dim ClientDB As New DBAgentConfig
                Using X As New StringReader(Credentials.ConnectionDB)
                    ClientDB.ReadXml(X)
                End Using
                m_ServiceSet.clsValriRia.MergeConfiguration(ClientDB, CallerId)
            End If
            '----above is duplicated in FIOAPI -----------------------------------------------------------------

            CurrJobState = Nothing
            ' Read under the same lock ConnectToService uses to add and remove job states; if no
            ' entry exists for the JobId, the remaining steps are skipped.
            SyncLock JobStatesLock
                m_JobStates.TryGetValue(Credentials.JobId, CurrJobState)
            End SyncLock

            If (CurrJobState IsNot Nothing) Then
                ' Logging is stopped unless the job asked for trace or the service trace flag is
                ' set, so ordinary jobs stop writing trace once credentials arrive.
                If (Not CurrJobState.TraceRequestReceived AndAlso ((m_ServiceTraceFlags And MELRADEXEnums.LogDetailLevels.LogDetailTrace) = 0)) Then
                    cMELRADEX.cMELRADEXLog.LogStop()
                End If

                ' Applies the same identity screening as ConnectToService, but to an existing job
                ' state; the Finally block always logs the resulting user name.
                If (((CType(Credentials.Flags, Int32)) And CInt(MELRADEXCredentials.CredentialsFlags.UseWindowsCredentials)) <> 0) Then
                    Dim UserName As String = "(not allowed)"
                    With CurrJobState
                        .UseWindowsCredential = True
                        UserName = "(not available)"
                        Try
                            If (ServiceSecurityContext.Current IsNot Nothing) Then
                                .WinId = ServiceSecurityContext.Current.WindowsIdentity
                                If (.WinId IsNot Nothing) Then
                                    If (.WinId.IsAnonymous OrElse .WinId.IsGuest OrElse .WinId.IsSystem OrElse Not .WinId.IsAuthenticated) Then
                                        .WinId = Nothing

                                        If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg("Invalid Windows account passed that will be ignored. ")
                                    Else
                                        UserName = .WinId.Name
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            .WinId = Nothing
                            cMELRADEX.MELRADEX_ErrAttach(0, "Error accessing Windows Identity. ", True, False, -1, False, Nothing, Nothing, ex)
                        Finally
                            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg($"RequestersIdentityName={UserName}")
                        End Try
                    End With
                End If

                '---- convert to user context credentials ------------------------------------------------------------------------------------
                If (Credentials.Credentials IsNot Nothing) Then
                    For Each CurrCredential In Credentials.Credentials
                        If (CurrCredential.MachineNameUpper = LocalMachine.ComputerNameUpper) Then Exit For
                    Next
                End If

            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            RetVal = New MELRADEXExceptionData(ex)
            With RetVal
                .Message = "SetCredentials request failed. " & .Message
            End With
        Finally
            cMELRADEX.MELRADEX_RoutinePop(TaskKey)
        End Try

        Return RetVal
    End Function

#Region "Throttle Management"

    ''' <summary>
    ''' Initialize the mapping between the drives and physical devices
    ''' </summary>
    Private Sub InitializeDiskThrottling()
        ' Creates a "Disk Transfers/sec" counter for each PhysicalDisk performance instance and
        ' maps every drive letter named in the instance to that shared throttle entry in
        ' m_LogicalDriveThrottles.
        Dim TaskKey As Integer

        Try
            TaskKey = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.InitializeDiskThrottling")

            '---- initialize the connections between the devices and their values -----------------------------------------------------------------------
            Dim LogicalDrives As New HashSet(Of String)

            For Each CurrFile As DriveInfo In DriveInfo.GetDrives
                If ((CurrFile.DriveType = IO.DriveType.Fixed) OrElse (CurrFile.DriveType = DriveType.Removable)) Then
                    LogicalDrives.Add(CurrFile.Name)
                End If
            Next

            Dim DrivePhysicalDisks As New Dictionary(Of String, PhysicalDiskThrottleInfo)(64, StringComparer.OrdinalIgnoreCase)
            Dim CategoryName As String = "PhysicalDisk"

            ' If the PhysicalDisk category does not exist on this machine, no throttle entries are
            ' added.
            If (PerformanceCounterCategory.Exists(CategoryName, LocalMachine.ComputerName)) Then
                Dim ThroughputSet As New PerformanceCounterCategory(CategoryName)

                For Each InstanceName As String In ThroughputSet.GetInstanceNames
                    ' Instance names are split on spaces and the first token is skipped. For
                    ' example, "0 C: D:" maps both "C:" and "D:" to one entry, while "_Total" has
                    ' a single token and is ignored.
                    Dim ItemList As String() = InstanceName.Split({" "c})

                    If (ItemList.Length >= 2) Then
                        Dim LogicalThrottleInfo = New PhysicalDiskThrottleInfo With {
                                .CounterName = InstanceName,
                                .DesiredMsPerIO = 0,
                                .WMICounter = New PerformanceCounter(CategoryName, "Disk Transfers/sec", InstanceName)
                            }
                        ' The first NextValue on a rate counter only sets a baseline, so this read
                        ' primes the counter before throttling uses it.
                        LogicalThrottleInfo.WMICounter.NextValue()

                        ' Marks the start of the first measurement interval for this disk.
                        LogicalThrottleInfo.IntervalStart = cMELRADEX.MELRADEX_TimerValue()

                        For I = 1 To ItemList.Length - 1
                            Dim CurrDriveLetter As String = ItemList(I).ToUpperInvariant

                            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then
                                cMELRADEX.cMELRADEXLog.InsertMsg($"DriveLetter={CurrDriveLetter}, CategoryName={CategoryName}, InstanceName={InstanceName}, CounterName={LogicalThrottleInfo.WMICounter.CounterName} ")
                            End If

                            ' The shared drive map is locked for each update, so concurrent
                            ' readers never see a drive list while it is being created or
                            ' extended.
                            SyncLock (m_LogicalDriveThrottles)
                                Dim PrevItem As List(Of PhysicalDiskThrottleInfo) = Nothing
                                If (Not m_LogicalDriveThrottles.TryGetValue(CurrDriveLetter, PrevItem)) Then
                                    PrevItem = New List(Of PhysicalDiskThrottleInfo)
                                    m_LogicalDriveThrottles.Add(CurrDriveLetter, PrevItem)
                                End If
                                If (Not PrevItem.Contains(LogicalThrottleInfo)) Then
                                    PrevItem.Add(LogicalThrottleInfo)
                                End If
                            End SyncLock
                        Next
                    End If
                Next

            End If

        Catch ex As Exception
            ' Errors are reported but not rethrown, so any drives mapped before the failure remain
            ' in m_LogicalDriveThrottles.
            MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(TaskKey)
        End Try

    End Sub

#End Region 'Throttle Management

End Class
